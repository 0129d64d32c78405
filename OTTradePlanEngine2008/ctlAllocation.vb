Option Explicit On

Imports AlbeTix

''' <summary>
''' The trade calculator's body (frmAllocation): the trade size of each money-management method
''' of the profile (CTradeSize.LoadTradeSizeDetails) and the manual size (shares or percent of
''' equity, rounding, leverage). The chosen method becomes the default; GetValues gives its
''' quantity. Built in code.
''' </summary>
Friend Class ctlAllocation
    Inherits ctlBase

    Private Const INI_SECTION As String = "AllocationControl"

    Private WithEvents lvwMethods As New ListView
    Private WithEvents txtManualSize As New NumericUpDown
    Private WithEvents chkPercent As New CheckBox
    Private WithEvents chkRound As New CheckBox
    Private WithEvents txtLeverage As New NumericUpDown
    Private lblEquity As New Label
    Private lblQuantity As New Label

    ''' <summary>
    ''' moDP, moTradeSize and mtParams stay Nothing until Initialize runs, and ManualChanged checks
    ''' moTradeSize so that it does nothing before then.
    ''' </summary>
    Private moDP As CNSDPBase
    Private moTradeSize As CTradeSize
    Private mtParams As CTradeSize.TypeTradeSizeParameters
    Private matDetails() As CTradeSize.TypeTradeSizeDetails
    ''' <summary>
    ''' True while code fills the controls or the list, so the change handlers do not rewrite
    ''' mtParams or the default method in the middle of a load.
    ''' </summary>
    Private mbLoading As Boolean

    Public Sub New()
        MyBase.New()
        With lvwMethods
            .Dock = DockStyle.Fill
            .View = View.Details
            .FullRowSelect = True
            .MultiSelect = False
            .HideSelection = False
            .Columns.Add(TL("Method"), 180)
            .Columns.Add(TL("Equity"), 100)
            .Columns.Add(TL("Trade Size"), 100)
        End With
        ' This limit is the upper bound Initialize clamps the saved manual size to.
        txtManualSize.Maximum = 100000000
        txtManualSize.DecimalPlaces = 2
        txtLeverage.Minimum = 1
        txtLeverage.Maximum = 1000
        chkPercent.Text = TL("Percent of equity")
        chkPercent.AutoSize = True
        chkRound.Text = TL("Round to 100")
        chkRound.AutoSize = True
        lblEquity.AutoSize = True
        lblQuantity.AutoSize = True
        Dim oManual As New FlowLayoutPanel
        oManual.Dock = DockStyle.Bottom
        oManual.Height = 60
        Dim oSizeLabel As New Label
        oSizeLabel.Text = TL("Manual size")
        oSizeLabel.AutoSize = True
        Dim oLeverageLabel As New Label
        oLeverageLabel.Text = TL("Leverage")
        oLeverageLabel.AutoSize = True
        oManual.Controls.AddRange(New Control() {oSizeLabel, txtManualSize, chkPercent, chkRound, oLeverageLabel, txtLeverage, lblEquity, lblQuantity})
        Me.Controls.Add(lvwMethods)
        ' Docking lays out the later-added control first, so the bottom panel takes its 60-pixel
        ' strip and the list fills what is left.
        Me.Controls.Add(oManual)
    End Sub

    ''' <summary>Sizes itself over the placeholder and joins the placeholder's form.</summary>
    Public Shadows Sub SetControlSize(ByVal lblPlaceHolder As Control)
        MyBase.SetControlSize(lblPlaceHolder)
        ' The control joins the placeholder's parent only when it has no parent yet, so a repeated
        ' call does not add it twice.
        If Me.Parent Is Nothing AndAlso lblPlaceHolder.Parent IsNot Nothing Then lblPlaceHolder.Parent.Controls.Add(Me)
    End Sub

    Friend Sub Initialize(ByVal oDP As CNSDPBase, ByVal oTradeSize As CTradeSize, ByVal tTradeSizeParams As CTradeSize.TypeTradeSizeParameters, ByVal oBrokerageIni As OTUtility2008.CIni)
        moDP = oDP
        moTradeSize = oTradeSize
        mtParams = tTradeSizeParams
        ' Setting the controls below raises their change events. The flag stops ManualChanged from
        ' copying half-loaded values into mtParams and rebuilding the list once per control.
        mbLoading = True
        ' NumericUpDown throws when Value is outside Minimum..Maximum, so the saved size is
        ' clamped first: 150000000 becomes 100000000, and -5 becomes 0.
        txtManualSize.Value = CDec(Math.Max(0, Math.Min(tTradeSizeParams.dManualSize, 100000000)))
        chkPercent.Checked = tTradeSizeParams.bManualPercent
        chkRound.Checked = tTradeSizeParams.bRound
        txtLeverage.Value = Math.Max(1, Math.Min(tTradeSizeParams.nLeverage, 1000))
        ' Leveraged instruments are sized manually, in contracts.
        Dim bLeveraged As Boolean = OTBrokerageUtility2008.CSymbolUtils.LeveragedInstrument(oDP.SymbolType)
        chkPercent.Enabled = Not bLeveraged
        lblEquity.Text = TL("Equity") & ": " & Format(oTradeSize.Equity, "#,##0.00")
        mbLoading = False
        LoadMethods()
    End Sub

    Private Sub LoadMethods()
        mbLoading = True
        lvwMethods.Items.Clear()
        ' The manual row is always first. Its Text is translated, but its Tag keeps the
        ' untranslated constant, which is what the default-method match compares.
        Dim oManual As ListViewItem = lvwMethods.Items.Add(TL(CTradeSize.MANUAL_METHOD))
        oManual.Tag = CTradeSize.MANUAL_METHOD
        oManual.SubItems.Add(Format(moTradeSize.Equity, "#,##0.00"))
        oManual.SubItems.Add(Format(moTradeSize.CalculateManualQuantity(mtParams, moDP), "#,##0"))
        ' For leveraged instruments only the manual row is listed.
        If Not OTBrokerageUtility2008.CSymbolUtils.LeveragedInstrument(moDP.SymbolType) Then
            Dim nMethods As Integer = moTradeSize.LoadTradeSizeDetails(moDP, mtParams, matDetails)
            For nIndex As Integer = 0 To nMethods - 1
                With matDetails(nIndex)
                    Dim oItem As ListViewItem = lvwMethods.Items.Add(.sName)
                    oItem.Tag = .sName
                    oItem.SubItems.Add(Format(.dEquity, "#,##0.00"))
                    oItem.SubItems.Add(Format(.dTradeSize, "#,##0"))
                    ' A disabled method is still listed and can be selected. It is only greyed
                    ' out.
                    If Not .bEnabled Then oItem.ForeColor = SystemColors.GrayText
                End With
            Next
        End If
        For Each oItem As ListViewItem In lvwMethods.Items
            ' The comparison ignores case, so "manual" matches the constant.
            If StrComp(CStr(oItem.Tag), mtParams.sDefaultMethod, CompareMethod.Text) = 0 Then oItem.Selected = True
        Next
        ' When the saved default matches no row, for example a method missing for a leveraged
        ' symbol, the manual row is selected instead.
        If lvwMethods.SelectedItems.Count = 0 Then oManual.Selected = True
        mbLoading = False
        ' Selection events were ignored during the load, so the label is refreshed here.
        ShowQuantity()
    End Sub

    Private Function SelectedQuantity() As Single
        If lvwMethods.SelectedItems.Count = 0 Then Return 0
        ' This reads the displayed Trade Size column and strips its separators: "1,250" becomes
        ' 1250. The result is therefore the whole number the grid shows.
        Return CSng(Val(lvwMethods.SelectedItems(0).SubItems(2).Text.Replace(",", "")))
    End Function

    Private Sub ShowQuantity()
        lblQuantity.Text = TL("Quantity") & ": " & Format(SelectedQuantity(), "#,##0")
    End Sub

    Private Sub ManualChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtManualSize.ValueChanged, chkPercent.CheckedChanged, chkRound.CheckedChanged, txtLeverage.ValueChanged
        ' The check on moTradeSize keeps events raised before Initialize from doing anything.
        If mbLoading OrElse moTradeSize Is Nothing Then Exit Sub
        mtParams.dManualSize = CDbl(txtManualSize.Value)
        mtParams.bManualPercent = chkPercent.Checked
        mtParams.bRound = chkRound.Checked
        mtParams.nLeverage = CInt(txtLeverage.Value)
        ' The rebuild recalculates every row. It reselects the row named in sDefaultMethod.
        LoadMethods()
    End Sub

    Private Sub lvwMethods_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lvwMethods.SelectedIndexChanged
        ' If a click clears the selection, the previous default and the label are kept.
        If mbLoading OrElse lvwMethods.SelectedItems.Count = 0 Then Exit Sub
        ' This default is what Terminate saves and what the next LoadMethods reselects.
        mtParams.sDefaultMethod = CStr(lvwMethods.SelectedItems(0).Tag)
        ShowQuantity()
    End Sub

    ''' <summary>Saves the settings (default method, manual size) for the brokerage and the profile.</summary>
    Friend Sub Terminate(ByVal oBrokerageIni As OTUtility2008.CIni, ByVal oProfileIni As OTUtility2008.CIni)
        ' The same parameters go to each store that is given, under INI_SECTION.
        If oBrokerageIni IsNot Nothing Then moTradeSize.SaveParameters(oBrokerageIni, INI_SECTION, moDP, mtParams)
        If oProfileIni IsNot Nothing Then moTradeSize.SaveParameters(oProfileIni, INI_SECTION, moDP, mtParams)
    End Sub

    Friend Sub GetValues(ByRef fQuantity As Single)
        ' The quantity is 0 when no row is selected.
        fQuantity = SelectedQuantity()
    End Sub

End Class
