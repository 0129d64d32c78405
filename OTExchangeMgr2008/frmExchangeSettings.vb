Imports System.Windows.Forms

''' <summary>
''' Edit > Exchange info: the exchanges the trade-period manager knows, with their session hours
''' and time zones, and the default country and exchange. Edit > Holiday info uses the same
''' window with the holiday list of the default exchange.
''' </summary>
Friend Class frmExchangeSettings
    Inherits Form

    Private WithEvents lstExchanges As New ListBox
    Private WithEvents txtCountry As New TextBox
    Private WithEvents txtExchange As New TextBox
    Private WithEvents dtpOpen As New DateTimePicker
    Private WithEvents dtpClose As New DateTimePicker
    Private WithEvents cboZone As New ComboBox
    Private WithEvents cmdAdd As New Button
    Private WithEvents cmdDefault As New Button
    Private WithEvents lstHolidays As New ListBox
    Private WithEvents dtpHoliday As New DateTimePicker
    Private WithEvents cmdAddHoliday As New Button
    Private WithEvents cmdRemoveHoliday As New Button
    Private WithEvents cmdOK As New Button
    Private WithEvents cmdCancel As New Button

    Private moMgr As CTradePeriodMgr
    Private mbHolidays As Boolean
    Private mcolExchanges As New List(Of CExchangeInfo)
    Private msDefaultCountry As String
    Private msDefaultExchange As String

    Friend Sub New(ByVal oMgr As CTradePeriodMgr, ByVal bHolidays As Boolean)
        moMgr = oMgr
        mbHolidays = bHolidays
        Me.Text = If(bHolidays, "Holiday Info", "Exchange Info")
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Drawing.Size(460, 300)

        ' The list fills the left column; in both modes the editors share the right column from
        ' x=220, and only one set is added to the form below.
        lstExchanges.SetBounds(8, 8, 200, 250)
        Dim nTop As Integer = 8
        ' Seven controls are stacked 30 pixels apart from top 8, so they sit at 8, 38, 68 and so
        ' on up to 188. That leaves room for OK and Cancel at 268.
        For Each oCtl As Control In New Control() {txtCountry, txtExchange, dtpOpen, dtpClose, cboZone, cmdAdd, cmdDefault}
            oCtl.SetBounds(220, nTop, 230, 24)
            nTop += 30
        Next
        dtpOpen.Format = DateTimePickerFormat.Time : dtpOpen.ShowUpDown = True
        dtpClose.Format = DateTimePickerFormat.Time : dtpClose.ShowUpDown = True
        cboZone.DropDownStyle = ComboBoxStyle.DropDownList
        ' The zone list holds system time zone Ids. Selecting an exchange selects its Zone.Id, and
        ' Add turns the chosen Id back into a TimeZoneInfo with FindSystemTimeZoneById.
        For Each oZone As TimeZoneInfo In TimeZoneInfo.GetSystemTimeZones()
            cboZone.Items.Add(oZone.Id)
        Next
        cmdAdd.Text = "Add / Update exchange"
        cmdDefault.Text = "Make default"
        lstHolidays.SetBounds(220, 8, 230, 190)
        dtpHoliday.SetBounds(220, 204, 230, 24)
        dtpHoliday.Format = DateTimePickerFormat.Short
        cmdAddHoliday.SetBounds(220, 234, 110, 24) : cmdAddHoliday.Text = "Add"
        cmdRemoveHoliday.SetBounds(340, 234, 110, 24) : cmdRemoveHoliday.Text = "Remove"
        cmdOK.SetBounds(290, 268, 76, 26) : cmdOK.Text = "OK"
        cmdCancel.SetBounds(374, 268, 76, 26) : cmdCancel.Text = "Cancel"
        Me.AcceptButton = cmdOK
        Me.CancelButton = cmdCancel

        ' Holiday mode adds only the holiday controls. The exchange editors are still filled on
        ' each selection, but they are not on the form.
        If bHolidays Then
            Me.Controls.AddRange(New Control() {lstExchanges, lstHolidays, dtpHoliday, cmdAddHoliday, cmdRemoveHoliday, cmdOK, cmdCancel})
        Else
            Me.Controls.AddRange(New Control() {lstExchanges, txtCountry, txtExchange, dtpOpen, dtpClose, cboZone, cmdAdd, cmdDefault, cmdOK, cmdCancel})
        End If

        ' The window edits copies; OK hands them back to the manager.
        msDefaultCountry = oMgr.DefaultCountry
        msDefaultExchange = oMgr.DefaultExchange
        oMgr.GetExchange(msDefaultCountry, msDefaultExchange)
        For Each oExchange As CExchangeInfo In oMgr.Exchanges
            ' Every field is carried over, including TickSize, which this window never edits.
            ' Without it, SetExchanges on OK would receive the copy without its tick size.
            Dim oCopy As New CExchangeInfo(oExchange.Country, oExchange.Exchange) With {.OpenMinute = oExchange.OpenMinute, .CloseMinute = oExchange.CloseMinute, .TickSize = oExchange.TickSize, .Zone = oExchange.Zone}
            oCopy.Holidays.UnionWith(oExchange.Holidays)
            mcolExchanges.Add(oCopy)
        Next
        ShowExchanges()
    End Sub

    Private ReadOnly Property Selected() As CExchangeInfo
        Get
            If lstExchanges.SelectedIndex < 0 Then Return Nothing
            Return mcolExchanges(lstExchanges.SelectedIndex)
        End Get
    End Property

    Private Sub ShowExchanges()
        ' This is read before Items.Clear, which drops the selection. The first call, with nothing
        ' selected yet (-1), gives 0.
        Dim nSelect As Integer = Math.Max(0, lstExchanges.SelectedIndex)
        lstExchanges.Items.Clear()
        For i As Integer = 0 To mcolExchanges.Count - 1
            Dim oExchange As CExchangeInfo = mcolExchanges(i)
            ' The match is case-insensitive on both names, the same test cmdAdd_Click uses to find
            ' an existing entry.
            Dim bDefault As Boolean = String.Compare(oExchange.Country, msDefaultCountry, True) = 0 AndAlso String.Compare(oExchange.Exchange, msDefaultExchange, True) = 0
            lstExchanges.Items.Add(oExchange.Country & " / " & oExchange.Exchange & If(bDefault, " (default)", ""))
            ' In holiday mode the default exchange wins over the previous selection, so the window
            ' opens on its holidays.
            If bDefault AndAlso mbHolidays Then nSelect = i
        Next
        ' The index is clamped to the last item. Setting SelectedIndex raises
        ' SelectedIndexChanged, which refills the editors and the holiday list.
        If lstExchanges.Items.Count > 0 Then lstExchanges.SelectedIndex = Math.Min(nSelect, lstExchanges.Items.Count - 1)
    End Sub

    Private Sub lstExchanges_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lstExchanges.SelectedIndexChanged
        Dim oExchange As CExchangeInfo = Selected
        If oExchange Is Nothing Then Exit Sub
        txtCountry.Text = oExchange.Country
        txtExchange.Text = oExchange.Exchange
        ' Minutes since midnight become a time of day; OpenMinute 570 shows as 09:30.
        dtpOpen.Value = Today.AddMinutes(oExchange.OpenMinute)
        dtpClose.Value = Today.AddMinutes(oExchange.CloseMinute)
        cboZone.SelectedItem = oExchange.Zone.Id
        lstHolidays.Items.Clear()
        ' Holidays are listed oldest first as short-date text. cmdRemoveHoliday_Click parses that
        ' same text back with CDate.
        For Each dHoliday As Date In oExchange.Holidays.OrderBy(Function(d) d)
            lstHolidays.Items.Add(dHoliday.ToShortDateString)
        Next
    End Sub

    Private Sub cmdAdd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdAdd.Click
        Dim sCountry As String = txtCountry.Text.Trim, sExchange As String = txtExchange.Text.Trim
        If sCountry.Length = 0 OrElse sExchange.Length = 0 Then Exit Sub
        ' The close time must be strictly later on the same day, so a session from 22:00 to 02:00,
        ' or one that opens and closes at the same time, is rejected.
        If dtpClose.Value.TimeOfDay <= dtpOpen.Value.TimeOfDay Then
            MsgBox("The session must close after it opens.", MsgBoxStyle.Exclamation, Me.Text)
            Exit Sub
        End If
        ' A match updates the existing entry in place and keeps that entry's original spelling of
        ' the names. Without a match, a new entry is appended.
        Dim oExchange As CExchangeInfo = mcolExchanges.Find(Function(x) String.Compare(x.Country, sCountry, True) = 0 AndAlso String.Compare(x.Exchange, sExchange, True) = 0)
        If oExchange Is Nothing Then
            oExchange = New CExchangeInfo(sCountry, sExchange)
            mcolExchanges.Add(oExchange)
        End If
        ' TimeOfDay gives 09:30 as 570 minutes, the form that lstExchanges_SelectedIndexChanged
        ' turns back into a time.
        oExchange.OpenMinute = CInt(dtpOpen.Value.TimeOfDay.TotalMinutes)
        oExchange.CloseMinute = CInt(dtpClose.Value.TimeOfDay.TotalMinutes)
        ' With no zone chosen, Zone is left as it is.
        If cboZone.SelectedItem IsNot Nothing Then oExchange.Zone = TimeZoneInfo.FindSystemTimeZoneById(CStr(cboZone.SelectedItem))
        ShowExchanges()
    End Sub

    ''' <summary>
    ''' A new default changes only the local copies. It reaches the manager only through OK.
    ''' </summary>
    Private Sub cmdDefault_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdDefault.Click
        If Selected Is Nothing Then Exit Sub
        msDefaultCountry = Selected.Country
        msDefaultExchange = Selected.Exchange
        ShowExchanges()
    End Sub

    Private Sub cmdAddHoliday_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdAddHoliday.Click
        If Selected Is Nothing Then Exit Sub
        ' Only the date part is stored, so the picker's time of day plays no part. The handler is
        ' then called directly to redraw the sorted list.
        Selected.Holidays.Add(dtpHoliday.Value.Date)
        lstExchanges_SelectedIndexChanged(Nothing, EventArgs.Empty)
    End Sub

    Private Sub cmdRemoveHoliday_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdRemoveHoliday.Click
        If Selected Is Nothing OrElse lstHolidays.SelectedItem Is Nothing Then Exit Sub
        Selected.Holidays.Remove(CDate(lstHolidays.SelectedItem))
        lstExchanges_SelectedIndexChanged(Nothing, EventArgs.Empty)
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        ' The edited copies and defaults go back only here. Cancel just closes, so every change
        ' made in the window is dropped.
        moMgr.SetExchanges(mcolExchanges, msDefaultCountry, msDefaultExchange)
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

End Class
