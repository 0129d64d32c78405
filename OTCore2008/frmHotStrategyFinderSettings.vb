Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

''' <summary>
''' The hot strategy finder's settings (CHotStrategyFinder.EditSettings): the strategies to test (a check each), the
''' test period, trade type, data period, the statistic the strategies are ranked by, the number of bins and how many of
''' the best are plotted. OK hands back the settings and the strategies' table (columns Strategy, Test).
''' </summary>
Public Class frmHotStrategyFinderSettings
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The grid shows mdtStrategies once Initialize binds it. Adding and deleting rows is turned
    ''' off, so the table keeps exactly one row for each strategy handed in.
    ''' </summary>
    Private WithEvents grdStrategies As New System.Windows.Forms.DataGridView
    ''' <summary>
    ''' The four lists are set to drop-down only in New, so they cannot hold typed text. The index
    ''' of cmbTestPeriod is used as the enuSimulationPeriod value in both directions (Initialize and
    ''' GetValues), so its item order must follow that enum.
    ''' </summary>
    Private ReadOnly cmbTestPeriod As New System.Windows.Forms.ComboBox
    Private ReadOnly cmbTradeType As New System.Windows.Forms.ComboBox
    Private ReadOnly cmbPeriod As New System.Windows.Forms.ComboBox
    Private ReadOnly cmbRankBy As New System.Windows.Forms.ComboBox
    Private ReadOnly nudBins As New System.Windows.Forms.NumericUpDown
    Private ReadOnly nudPlotTop As New System.Windows.Forms.NumericUpDown
    ''' <summary>
    ''' cmdOK has no DialogResult of its own, so the form closes only after cmdOK_Click's check
    ''' passes. cmdCancel closes with Cancel without running any code.
    ''' </summary>
    Private WithEvents cmdOK As New System.Windows.Forms.Button
    Private ReadOnly cmdCancel As New System.Windows.Forms.Button

    ''' <summary>
    ''' GetValues starts from these settings, so fields that the form does not show keep the values
    ''' they had in Initialize.
    ''' </summary>
    Private mtSettings As TypeHotStrategyFinderSettings
    ''' <summary>
    ''' These periods are in the order cmbPeriod lists them. GetValues maps the chosen list index
    ''' back into this array, so the two must stay in step.
    ''' </summary>
    Private maoPeriods() As CPeriod
    Private mdtStrategies As DataTable

    Public Sub New()
        MyBase.New()
        Me.Text = TL("Hot Strategy Finder Settings")
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.ClientSize = New System.Drawing.Size(520, 360)
        grdStrategies.SetBounds(8, 8, 250, 344)
        grdStrategies.AllowUserToAddRows = False
        grdStrategies.AllowUserToDeleteRows = False
        Me.Controls.Add(grdStrategies)
        ' Each label and its control are placed 30 pixels below the previous pair, starting at 8.
        ' The six pairs land at tops 8, 38, 68, 98, 128 and 158, and each label sits 3 pixels
        ' lower so it lines up with the control's text.
        Dim nTop As Integer = 8
        For Each oPair As KeyValuePair(Of String, System.Windows.Forms.Control) In New List(Of KeyValuePair(Of String, System.Windows.Forms.Control)) From {
                New KeyValuePair(Of String, System.Windows.Forms.Control)(TL("Test period"), cmbTestPeriod),
                New KeyValuePair(Of String, System.Windows.Forms.Control)(TL("Trades"), cmbTradeType),
                New KeyValuePair(Of String, System.Windows.Forms.Control)(TL("Data period"), cmbPeriod),
                New KeyValuePair(Of String, System.Windows.Forms.Control)(TL("Rank by"), cmbRankBy),
                New KeyValuePair(Of String, System.Windows.Forms.Control)(TL("Bins"), nudBins),
                New KeyValuePair(Of String, System.Windows.Forms.Control)(TL("Plot the top"), nudPlotTop)}
            Dim oLabel As New System.Windows.Forms.Label
            oLabel.Text = oPair.Key
            oLabel.SetBounds(268, nTop + 3, 90, 20)
            oPair.Value.SetBounds(360, nTop, 150, 21)
            Me.Controls.Add(oLabel)
            Me.Controls.Add(oPair.Value)
            nTop += 30
        Next oPair
        For Each oCmb As System.Windows.Forms.ComboBox In New System.Windows.Forms.ComboBox() {cmbTestPeriod, cmbTradeType, cmbPeriod, cmbRankBy}
            oCmb.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Next oCmb
        ' nudBins allows 1 to 100 and nudPlotTop allows 0 to 1000. Initialize clamps the saved
        ' values into these ranges.
        nudBins.Minimum = 1 : nudBins.Maximum = 100
        nudPlotTop.Minimum = 0 : nudPlotTop.Maximum = 1000
        cmdOK.Text = TL("OK")
        cmdOK.SetBounds(352, 324, 75, 25)
        cmdCancel.Text = TL("Cancel")
        cmdCancel.SetBounds(435, 324, 75, 25)
        cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Controls.Add(cmdOK)
        Me.Controls.Add(cmdCancel)
        ' Pressing Enter triggers cmdOK, so it goes through the same at-least-one-strategy check
        ' as a click.
        Me.AcceptButton = cmdOK
        Me.CancelButton = cmdCancel
    End Sub

    ''' <summary>The strategies with their check (bStrategies, Nothing = all unchecked), the statistics to rank by, the periods and the settings.</summary>
    Public Sub Initialize(ByVal atStrategies() As TypeStrategyRecord, ByVal abStrategies() As Boolean, ByVal asStatFields() As String,
                          ByVal aoPeriods() As CPeriod, ByVal tSettings As TypeHotStrategyFinderSettings, ByVal oIni As CIni)
        mtSettings = tSettings
        maoPeriods = aoPeriods

        ' The table is built fresh on each call and has two columns: the strategy name and a
        ' Boolean Test check.
        mdtStrategies = New DataTable("Strategies")
        mdtStrategies.Columns.Add("Strategy", GetType(String))
        mdtStrategies.Columns.Add("Test", GetType(Boolean))
        If Not atStrategies Is Nothing Then
            For nIndex As Integer = 0 To atStrategies.Length - 1
                ' Test is True only when abStrategies exists, reaches this index and holds True
                ' there. For example, 5 strategies with flags {True, False, True} check rows 0 and
                ' 2 and leave rows 1, 3 and 4 unchecked.
                mdtStrategies.Rows.Add(atStrategies(nIndex).sName, Not abStrategies Is Nothing AndAlso nIndex < abStrategies.Length AndAlso abStrategies(nIndex))
            Next nIndex
        End If
        ' Binding the table makes the grid generate its columns from it, with a check box column
        ' for the Boolean Test.
        grdStrategies.DataSource = mdtStrategies

        cmbTestPeriod.Items.AddRange(New Object() {TL("Back test"), TL("Forward test"), TL("Back and forward test")})
        ' The saved value is clamped to the three items. A saved 3 shows as the third item, and a
        ' negative value shows as the first.
        cmbTestPeriod.SelectedIndex = Math.Min(Math.Max(CInt(tSettings.nTestPeriod), 0), 2)
        cmbTradeType.Items.AddRange([Enum].GetNames(GetType(enuTradeTypes)))
        ' Setting Text to an enum name selects the item with that name. If no item matches,
        ' nothing is selected, and GetValues then keeps nTradeType as it was.
        cmbTradeType.Text = tSettings.nTradeType.ToString()
        If Not aoPeriods Is Nothing Then
            For Each oPeriod As CPeriod In aoPeriods
                cmbPeriod.Items.Add(oPeriod.Description)
                ' Each period matching both the periodicity and the compression selects its own
                ' item, so the last match wins. If none matches, nothing is selected and GetValues
                ' keeps the timeframe unchanged.
                If oPeriod.Periodicity = tSettings.nPeriodicity AndAlso oPeriod.Compression = tSettings.nCompression Then cmbPeriod.SelectedIndex = cmbPeriod.Items.Count - 1
            Next oPeriod
        End If
        If Not asStatFields Is Nothing Then cmbRankBy.Items.AddRange(asStatFields)
        cmbRankBy.Text = tSettings.sRankBy
        ' NumericUpDown.Value throws outside Minimum..Maximum, so the saved counts are clamped
        ' first. A saved 0 bins becomes 1, and 250 becomes 100.
        nudBins.Value = Math.Min(Math.Max(tSettings.nNumBins, CInt(nudBins.Minimum)), CInt(nudBins.Maximum))
        nudPlotTop.Value = Math.Min(Math.Max(tSettings.nPlotTop, CInt(nudPlotTop.Minimum)), CInt(nudPlotTop.Maximum))
    End Sub

    ''' <summary>The settings as the form holds them and the strategies' table.</summary>
    Public Sub GetValues(ByRef tSettings As TypeHotStrategyFinderSettings, ByRef dtStrategies As DataTable)
        Dim asTest As New List(Of String)
        tSettings = mtSettings
        ' The list index is cast directly to enuSimulationPeriod, using the order set in
        ' Initialize.
        tSettings.nTestPeriod = CType(cmbTestPeriod.SelectedIndex, enuSimulationPeriod)
        ' The item text is an enuTradeTypes name, so Enum.Parse turns it back into the value.
        If cmbTradeType.SelectedIndex >= 0 Then tSettings.nTradeType = CType([Enum].Parse(GetType(enuTradeTypes), cmbTradeType.Text), enuTradeTypes)
        If cmbPeriod.SelectedIndex >= 0 Then
            ' The selected index points into maoPeriods, because both were filled in the same
            ' order.
            tSettings.nPeriodicity = maoPeriods(cmbPeriod.SelectedIndex).Periodicity
            tSettings.nCompression = maoPeriods(cmbPeriod.SelectedIndex).Compression
        End If
        ' Unlike the trade type and the period, the ranking statistic is taken from the list's
        ' text with no selection check.
        tSettings.sRankBy = cmbRankBy.Text
        tSettings.nNumBins = CInt(nudBins.Value)
        tSettings.nPlotTop = CInt(nudPlotTop.Value)
        ' The checked strategies are collected in the table's row order.
        For Each oRow As DataRow In mdtStrategies.Rows
            If CBool(oRow("Test")) Then asTest.Add(CStr(oRow("Strategy")))
        Next oRow
        ' The array and its count are set together, so they always agree.
        tSettings.asStrategiesToTest = asTest.ToArray()
        tSettings.nNumStrategiesToTest = asTest.Count
        dtStrategies = mdtStrategies
    End Sub

    ''' <summary>At least one strategy must be tested.</summary>
    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        ' EndEdit commits a check box that is still being edited. Without it, the last click in
        ' the grid would not yet be in the table that the Select below reads.
        grdStrategies.EndEdit()
        mdtStrategies.AcceptChanges()
        ' If no row has Test checked, the user is told, and the form stays open with no
        ' DialogResult set.
        If mdtStrategies.Select("Test = True").Length = 0 Then
            MsgBox(TL("Please select at least one strategy to test."), MsgBoxStyle.Information, Me.Text)
            Exit Sub
        End If
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

End Class
