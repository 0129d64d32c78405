Option Strict Off
Option Explicit On

Imports System.Windows.Forms
Imports AlbeTix.modLocalize
Imports OTUtility2008
Imports OTProcess2008.modMain

''' <summary>
''' Edit > Data Settings: the open profile's data settings that the data server reads (goDataServer: the data
''' source and its path, the bars saved per symbol, pre- and post-market data; goGlobals.OnDemand).
''' </summary>
Public Class frmDataSettings
    Inherits AlbeTix.frmBase

    Private ReadOnly cmbSource As New ComboBox
    Private ReadOnly txtPath As New TextBox
    Private ReadOnly txtBars As New TextBox
    Private ReadOnly chkOnDemand As New CheckBox
    Private ReadOnly chkPrePost As New CheckBox

    ''' <summary>
    ''' Lays the dialog out as five label and control rows followed by OK and Cancel. The two check
    ''' boxes take an empty label so they line up with the text boxes in the control column.
    ''' </summary>
    Public Sub New()
        Text = TL("Data Settings")
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New System.Drawing.Size(340, 190)
        cmbSource.DropDownStyle = ComboBoxStyle.DropDownList
        AddRow(0, TL("Data source:"), cmbSource)
        AddRow(1, TL("Data path:"), txtPath)
        AddRow(2, TL("Bars saved:"), txtBars)
        AddRow(3, "", chkOnDemand)
        AddRow(4, "", chkPrePost)
        chkOnDemand.Text = TL("Load data on demand")
        chkPrePost.Text = TL("Pre- and post-market data")
        AddButtons(Me, 340, 190)
    End Sub

    Private Sub AddRow(ByVal nRow As Integer, ByVal sLabel As String, ByVal oControl As Control)
        Dim oLabel As New Label
        oLabel.Text = sLabel
        ' Each label sits 3 pixels below its control so the text lines up with the control's text.
        ' For example, row 2 puts its label at y 69 and its control at y 66, and each row is 28
        ' pixels below the previous one.
        oLabel.SetBounds(10, 13 + nRow * 28, 90, 20)
        oControl.SetBounds(105, 10 + nRow * 28, 225, 20)
        Controls.AddRange(New Control() {oLabel, oControl})
    End Sub

    ''' <summary>OK and Cancel at the foot of a dialog of this size.</summary>
    Friend Shared Sub AddButtons(ByVal oForm As Form, ByVal nWidth As Integer, ByVal nHeight As Integer)
        Dim oOK As New Button, oCancel As New Button
        oOK.Text = TL("&OK")
        oOK.DialogResult = DialogResult.OK
        ' Both buttons are placed from the dialog's right and bottom edges. For 340 by 190, OK
        ' goes at x 170 and Cancel at x 255, both at y 158, which leaves 10 pixels on the right
        ' (255 + 75 = 330).
        oOK.SetBounds(nWidth - 170, nHeight - 32, 75, 24)
        oCancel.Text = TL("&Cancel")
        oCancel.DialogResult = DialogResult.Cancel
        oCancel.SetBounds(nWidth - 85, nHeight - 32, 75, 24)
        oForm.Controls.AddRange(New Control() {oOK, oCancel})
        ' With these set, Enter and Esc press OK and Cancel, and their DialogResult values end
        ' ShowDialog with that result.
        oForm.AcceptButton = oOK
        oForm.CancelButton = oCancel
    End Sub

    ''' <summary>Shows the data server's settings; on OK they are set and kept in the profile's INI. True on OK.</summary>
    Public Function DisplayForm(ByVal asSources() As String, ByVal oIni As CIni) As Boolean
        cmbSource.Items.AddRange(asSources)
        ' If the server's current source is not among asSources, Array.IndexOf gives -1. Math.Max
        ' then turns that into 0, so the first source is selected.
        cmbSource.SelectedIndex = Math.Max(0, Array.IndexOf(asSources, goDataServer.DataSource))
        txtPath.Text = goDataServer.DataPath
        txtBars.Text = CStr(goDataServer.MaxBarsSaved)
        chkOnDemand.Checked = OTUtility2008.modMain.goGlobals.OnDemand
        chkPrePost.Checked = goDataServer.RequestPrePostMarketData
        ' The dialog is shown again until the bar count is valid or the user cancels. Nothing is
        ' written to goDataServer inside the loop, so Cancel leaves every setting as it was.
        Do
            If ShowDialog() <> DialogResult.OK Then Return False
            ' The count must be numeric and not negative. For example, "-5" fails and shows the
            ' message, while "500" passes and is stored through CInt below.
            If IsNumeric(txtBars.Text) AndAlso Val(txtBars.Text) >= 0 Then Exit Do
            MsgBox(TL("'%1' is not a valid number of bars.", txtBars.Text), MsgBoxStyle.Exclamation, TL("Invalid data"))
        Loop
        ' The values are assigned only after validation. SaveSettings is then given the INI once
        ' every value has been set.
        goDataServer.DataSource = cmbSource.Text
        goDataServer.DataPath = Trim(txtPath.Text)
        goDataServer.MaxBarsSaved = CInt(txtBars.Text)
        goDataServer.RequestPrePostMarketData = chkPrePost.Checked
        OTUtility2008.modMain.goGlobals.OnDemand = chkOnDemand.Checked
        goDataServer.SaveSettings(oIni)
        Return True
    End Function

End Class

''' <summary>
''' Edit > Data Periods: the open profile's data periods (its PeriodSettings table, which CProfile.LoadPeriods
''' reads): the list, Add (frmDataPeriodsAdd) and Remove; OK keeps them.
''' </summary>
Public Class frmDataPeriods
    Inherits AlbeTix.frmBase

    Private ReadOnly lstPeriods As New ListBox
    ''' <summary>
    ''' This is the working copy of the periods. ShowPeriods lists them in this same order, so a
    ''' list box index is also an index here, which RemovePeriod relies on.
    ''' </summary>
    Private ReadOnly mcolPeriods As New List(Of CPeriod)

    Public Sub New()
        Dim oAdd As New Button, oRemove As New Button
        Text = TL("Data Periods")
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New System.Drawing.Size(340, 220)
        lstPeriods.SetBounds(10, 10, 230, 165)
        oAdd.Text = TL("&Add...")
        oAdd.SetBounds(250, 10, 80, 24)
        ' The buttons are locals rather than WithEvents fields, so their Click handlers are
        ' attached here.
        AddHandler oAdd.Click, AddressOf AddPeriod
        oRemove.Text = TL("&Remove")
        oRemove.SetBounds(250, 40, 80, 24)
        AddHandler oRemove.Click, AddressOf RemovePeriod
        Controls.AddRange(New Control() {lstPeriods, oAdd, oRemove})
        frmDataSettings.AddButtons(Me, 340, 220)
    End Sub

    Private Sub ShowPeriods()
        lstPeriods.Items.Clear()
        For Each oPeriod As CPeriod In mcolPeriods
            ' A row shows the period's description and its MinRecs bars, followed by ", voted"
            ' when Analyze is set.
            lstPeriods.Items.Add(TL("%1, %2 bars", CPeriod.GetDescription(oPeriod.Periodicity, oPeriod.Compression), oPeriod.MinRecs) & If(oPeriod.Analyze, ", " & TL("voted"), ""))
        Next
    End Sub

    Private Sub AddPeriod(ByVal sender As Object, ByVal e As EventArgs)
        Dim oPeriod As New CPeriod, nBars As Integer, bVote As Boolean
        Using oAdd As New frmDataPeriodsAdd
            ' When the user cancels, GetPeriod returns False and nothing is added. The Using block
            ' disposes of the dialog before the duplicate check runs.
            If Not oAdd.GetPeriod(oPeriod, nBars, bVote) Then Exit Sub
        End Using
        ' A period counts as a duplicate when both its Periodicity and its Compression match an
        ' existing one; its bar count and vote flag make no difference.
        If mcolPeriods.Exists(Function(o As CPeriod) o.Periodicity = oPeriod.Periodicity AndAlso o.Compression = oPeriod.Compression) Then
            MsgBox(TL("The profile already has the period %1.", CPeriod.GetDescription(oPeriod.Periodicity, oPeriod.Compression)), MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        oPeriod.MinRecs = nBars
        oPeriod.Analyze = bVote
        ' New periods get LastBars 60, the same default that DisplayForm uses for a null LastBars.
        ' Their description is the upper-case form of GetDescription.
        oPeriod.LastBars = 60
        oPeriod.Description = UCase(CPeriod.GetDescription(oPeriod.Periodicity, oPeriod.Compression))
        mcolPeriods.Add(oPeriod)
        ShowPeriods()
    End Sub

    Private Sub RemovePeriod(ByVal sender As Object, ByVal e As EventArgs)
        If lstPeriods.SelectedIndex < 0 Then Exit Sub
        mcolPeriods.RemoveAt(lstPeriods.SelectedIndex)
        ShowPeriods()
    End Sub

    ''' <summary>Shows the periods of the table; on OK the table holds the periods listed. True on OK.</summary>
    Public Function DisplayForm(ByVal db As dao.Database) As Boolean
        ' Rows are read in Periodicity, then Compression order. Added periods are appended at the
        ' end and are not sorted in.
        Dim rs As dao.Recordset = db.OpenRecordset("SELECT * FROM PeriodSettings ORDER BY Periodicity, Compression", dao.RecordsetTypeEnum.dbOpenDynaset)
        Do While Not rs.EOF
            Dim oPeriod As New CPeriod(rs.Fields("Periodicity").Value, rs.Fields("Compression").Value)
            oPeriod.MinRecs = rs.Fields("Bars").Value
            ' Only a Use value of 1 sets Analyze. SavePeriods writes Use back as either 1 or 0.
            oPeriod.Analyze = (CInt(rs.Fields("Use").Value) = 1)
            ' A null LastBars becomes 60 and a null Description becomes "".
            oPeriod.LastBars = If(IsDBNull(rs.Fields("LastBars").Value), 60, rs.Fields("LastBars").Value)
            oPeriod.Description = If(IsDBNull(rs.Fields("Description").Value), "", rs.Fields("Description").Value)
            mcolPeriods.Add(oPeriod)
            rs.MoveNext()
        Loop
        rs.Close()
        ShowPeriods()
        ' On Cancel the table is left untouched.
        If ShowDialog() <> DialogResult.OK Then Return False
        SavePeriods(db, mcolPeriods)
        Return True
    End Function

    ''' <summary>The table rewritten with the periods, as CProfile.SavePeriods writes it (the voting columns 0).</summary>
    Friend Shared Sub SavePeriods(ByVal db As dao.Database, ByVal colPeriods As List(Of CPeriod))
        ' Every row is deleted and then added back from colPeriods. Afterwards the table holds
        ' exactly the periods listed, in list order.
        db.Execute("DELETE * FROM PeriodSettings")
        Dim rs As dao.Recordset = db.OpenRecordset("PeriodSettings", dao.RecordsetTypeEnum.dbOpenDynaset)
        For Each oPeriod As CPeriod In colPeriods
            rs.AddNew()
            rs.Fields("Periodicity").Value = oPeriod.Periodicity
            rs.Fields("Compression").Value = oPeriod.Compression
            ' The voting columns are always written as 0, whatever the deleted rows held, because
            ' CPeriod does not carry their values here.
            rs.Fields("AdvisorThresholdPct").Value = 0
            rs.Fields("votingTolerance").Value = 0
            rs.Fields("enableGoodSys").Value = 0
            rs.Fields("maxGoodSys").Value = 0
            rs.Fields("MinSigForGoodSys").Value = 0
            rs.Fields("Use").Value = If(oPeriod.Analyze, 1, 0)
            rs.Fields("Bars").Value = oPeriod.MinRecs
            rs.Fields("LastBars").Value = oPeriod.LastBars
            rs.Fields("Description").Value = oPeriod.Description
            ' Update stores the row that AddNew began. Without it the new row would be discarded
            ' when the next AddNew or Close runs.
            rs.Update()
        Next
        rs.Close()
    End Sub

End Class
