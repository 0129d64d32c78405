Option Explicit On

Imports AlbeTix

''' <summary>
''' Sets up a new trade plan for a chart's symbol: template, side, quantity, a view of the plan's
''' steps and conditions, Edit (the trade plan editor on a copy), Manage Templates and Submit
''' (validated by the manager, then OnSubmitPlan). Built in code.
''' </summary>
Friend Class frmTradePlanSetup
    Inherits System.Windows.Forms.Form

    Friend Event OnValidateTradePlan(ByVal oTradePlan As ITradePlan, ByVal oOrderSupport As IOrderSupport, ByVal bRequireBrokerStop As Boolean, ByRef nError As ITradePlan.enuValidationError, ByRef sError As String)
    Friend Event OnSubmitPlan()
    Friend Event OnRefreshChart()
    ''' <summary>
    ''' A listener may change bCopyLongPlan, and LoadTemplate stores the new value back in
    ''' mbCopyLongPlan.
    ''' </summary>
    Friend Event OnLoadTemplate(ByVal sTemplate As String, ByVal sProfile As String, ByVal bLong As Boolean, ByVal dLastClose As Double, ByRef bCopyLongPlan As Boolean)
    Friend Event OnPositionCheck(ByVal dDataEndDate As Date, ByRef oTradePlan As ITradePlan, ByRef bApplied As Boolean)
    ''' <summary>
    ''' A listener fills oClone. If it stays Nothing, cmdEdit_Click opens no editor.
    ''' </summary>
    Friend Event OnCloneTradePlan(ByVal oSourcePlan As ITradePlan, ByRef oClone As ITradePlan)
    Friend Event OnSessionClosed()
    Friend Event OnManageTemplates()

    Private WithEvents cboTemplates As New ComboBox
    Private WithEvents optLong As New RadioButton
    Private WithEvents optShort As New RadioButton
    Private txtQuantity As New NumericUpDown
    Private lblSymbol As New Label
    Private lstPlan As New ListBox
    Private WithEvents cmdEdit As New Button
    Private WithEvents cmdTemplates As New Button
    Private WithEvents cmdSubmit As New Button
    Private WithEvents cmdCancel As New Button

    ''' <summary>
    ''' The shared editor window is supplied by Initialize. It is shown by cmdEdit_Click and queried
    ''' by GetCurrentSelections.
    ''' </summary>
    Private WithEvents moEditor As frmTradePlanEditor
    Private moTradePlan As ITradePlan
    Private moOrderSupport As IOrderSupport
    Private moOTUtility As IOTUtility
    Private moDP As CNSDPBase
    Private msBroker As String
    Private msProfile As String
    Private mdEntryPrice As Double
    Private mdLastDate As Date
    Private mbCopyLongPlan As Boolean
    Private mbEdit As Boolean
    ''' <summary>
    ''' Set only after validation passes, just before OnSubmitPlan.
    ''' </summary>
    Private mbPlanSubmitted As Boolean
    ''' <summary>
    ''' While True, LoadTemplate does nothing. This lets code set the template list and side buttons
    ''' without loading a template over the current plan.
    ''' </summary>
    Private mbLoading As Boolean
    Private mbShutdown As Boolean
    ''' <summary>
    ''' True only while FormClosing raises OnSessionClosed, so a Shutdown call from that listener
    ''' does not call Close a second time.
    ''' </summary>
    Private mbClosing As Boolean
    Private mnPeriodicity As enuPeriodicity
    Private mnCompression As Short

    Public Sub New()
        Me.Text = TL("Trade Plan Setup")
        Me.ClientSize = New Size(460, 420)
        Me.ShowInTaskbar = False
        cboTemplates.DropDownStyle = ComboBoxStyle.DropDownList
        optLong.Text = TL("Long")
        optShort.Text = TL("Short")
        ' Minimum stays at the NumericUpDown default of 0 with no decimals, so quantities are
        ' whole numbers from 0 to 100000000.
        txtQuantity.Maximum = 100000000
        cmdEdit.Text = TL("&Edit Plan...")
        cmdTemplates.Text = TL("&Templates...")
        cmdSubmit.Text = TL("&Submit")
        cmdCancel.Text = TL("&Cancel")
        cmdEdit.Width = 90 : cmdTemplates.Width = 90

        Dim oTop As New TableLayoutPanel
        oTop.Dock = DockStyle.Top
        oTop.ColumnCount = 2
        oTop.AutoSize = True
        ' Each call adds a label and then its control. With two columns, every call fills exactly
        ' one row.
        Dim AddRow = Sub(sLabel As String, oControl As Control)
                         Dim oLabel As New Label
                         oLabel.Text = sLabel
                         oLabel.AutoSize = True
                         oTop.Controls.Add(oLabel)
                         oTop.Controls.Add(oControl)
                     End Sub
        AddRow(TL("Symbol"), lblSymbol)
        AddRow(TL("Plan"), cboTemplates)
        Dim oSide As New FlowLayoutPanel
        oSide.AutoSize = True
        oSide.Controls.AddRange(New Control() {optLong, optShort})
        AddRow(TL("Side"), oSide)
        AddRow(TL("Quantity"), txtQuantity)
        lstPlan.Dock = DockStyle.Fill
        lstPlan.HorizontalScrollbar = True
        Dim oButtons As New FlowLayoutPanel
        oButtons.Dock = DockStyle.Bottom
        oButtons.Height = 34
        oButtons.Controls.AddRange(New Control() {cmdEdit, cmdTemplates, cmdSubmit, cmdCancel})
        ' The list is added first so it is docked last and fills the space between the top table
        ' and the bottom buttons.
        Me.Controls.Add(lstPlan)
        Me.Controls.Add(oTop)
        Me.Controls.Add(oButtons)
    End Sub

    Friend Sub Initialize(ByVal colTemplates As Specialized.StringCollection, ByVal oOrderSupport As IOrderSupport, ByVal oOTUtility As IOTUtility, _
                          ByVal sBroker As String, ByVal oEditor As frmTradePlanEditor, ByVal oDP As CNSDPBase, ByVal oSymbol As INSSymbol, _
                          ByVal oTradePlan As ITradePlan, ByVal dEntryPrice As Double, ByVal nDefaultQuantity As Integer, ByVal nActiveChartHandle As Integer, _
                          ByVal dLastDate As Date, ByVal bCopyLongPlan As Boolean, ByVal bEdit As Boolean, ByVal sProfile As String)
        ' Stays True until the side buttons are set. Setting SelectedIndex and Checked below
        ' raises events that would otherwise load a template over the plan passed in.
        mbLoading = True
        moOrderSupport = oOrderSupport
        moOTUtility = oOTUtility
        msBroker = sBroker
        moEditor = oEditor
        moDP = oDP
        mdEntryPrice = dEntryPrice
        mdLastDate = dLastDate
        mbCopyLongPlan = bCopyLongPlan
        mbEdit = bEdit
        msProfile = sProfile
        moTradePlan = oTradePlan
        mnPeriodicity = oTradePlan.Periodicity
        mnCompression = oTradePlan.Compression

        ' UpdateTemplateList saves and restores mbLoading, so it is still True after this call.
        UpdateTemplateList(colTemplates)
        ' If the plan's template is not in the list, IndexOf gives -1 and nothing is selected.
        ' LoadTemplate also ignores a -1 index.
        cboTemplates.SelectedIndex = cboTemplates.Items.IndexOf(oTradePlan.TradePlanBase)
        lblSymbol.Text = oTradePlan.Symbol & " (" & sBroker & ")"
        ' A stored quantity wins. Otherwise a negative default is raised to 0, so a default of -5
        ' shows 0, which Submit then rejects.
        If oTradePlan.InitialQuantity > 0 Then
            txtQuantity.Value = CDec(oTradePlan.InitialQuantity)
        Else
            txtQuantity.Value = Math.Max(0, nDefaultQuantity)
        End If

        ' An open position of the symbol takes the plan over (the manager adapts it).
        Dim bApplied As Boolean
        RaiseEvent OnPositionCheck(dLastDate, moTradePlan, bApplied)

        ' Read from moTradePlan after the position check, so the buttons reflect a plan the
        ' listener may have replaced.
        optLong.Checked = moTradePlan.IsLong
        optShort.Checked = Not moTradePlan.IsLong
        mbLoading = False
        ' Called after mbLoading is cleared, and it lists the plan as it stands after the position
        ' check.
        RefreshPlanView()
    End Sub

    Friend ReadOnly Property Symbol() As String
        Get
            Return moTradePlan.Symbol
        End Get
    End Property
    Friend ReadOnly Property Country() As String
        Get
            Return moTradePlan.Country
        End Get
    End Property
    Friend ReadOnly Property Exchange() As String
        Get
            Return moTradePlan.Exchange
        End Get
    End Property
    Friend ReadOnly Property SymbolType() As enuSymbolType
        Get
            Return moTradePlan.SymbolType
        End Get
    End Property
    Friend ReadOnly Property IsLong() As Boolean
        Get
            ' Comes from the radio buttons, not from the plan, so it shows the side the user has
            ' chosen.
            Return optLong.Checked
        End Get
    End Property
    Friend ReadOnly Property CopyLongPlan() As Boolean
        Get
            Return mbCopyLongPlan
        End Get
    End Property
    Friend ReadOnly Property PlanSubmitted() As Boolean
        Get
            Return mbPlanSubmitted
        End Get
    End Property

    Friend Function SymbolMatch(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As Boolean
        If moTradePlan Is Nothing Then Return False
        Return StrComp(moTradePlan.Symbol, sSymbol, CompareMethod.Text) = 0 AndAlso StrComp(moTradePlan.Country, sCountry, CompareMethod.Text) = 0 _
            AndAlso StrComp(moTradePlan.Exchange, sExchange, CompareMethod.Text) = 0 AndAlso moTradePlan.SymbolType = nSymbolType
    End Function

    Friend Sub GetSymbolPC(ByRef sSymbol As String, ByRef sCountry As String, ByRef sExchange As String, ByRef nSymbolType As enuSymbolType, _
                           ByRef nPeriodicity As enuPeriodicity, ByRef nCompression As Short)
        sSymbol = moTradePlan.Symbol
        sCountry = moTradePlan.Country
        sExchange = moTradePlan.Exchange
        nSymbolType = moTradePlan.SymbolType
        nPeriodicity = moTradePlan.Periodicity
        nCompression = moTradePlan.Compression
    End Sub

    ''' <summary>The plan as set up: with the quantity of the window and the symbol's timeframe.</summary>
    Friend Sub GetValues(ByRef oTradePlan As ITradePlan)
        ' Writes the window's quantity into the plan as a side effect, converting Decimal to
        ' Single. cmdSubmit_Click relies on this so the plan it validates carries the entered
        ' quantity.
        moTradePlan.InitialQuantity = CSng(txtQuantity.Value)
        oTradePlan = moTradePlan
    End Sub

    ''' <summary>Takes a plan (from a template or the editor) for the window's symbol.</summary>
    Friend Sub SetupTradePlan(ByVal oTradePlan As ITradePlan, ByVal bEdited As Boolean, ByVal bCopyLongPlan As Boolean)
        If oTradePlan Is Nothing Then Exit Sub
        Dim oOld As ITradePlan = moTradePlan
        ' A different plan object takes the account, symbol and timeframe of the current one, so a
        ' loaded template stays on this window's symbol. The initial order level is kept from the
        ' old plan unless the new plan was edited.
        If oOld IsNot Nothing AndAlso Not oTradePlan Is oOld Then
            oTradePlan.AccountName = oOld.AccountName
            oTradePlan.Symbol = oOld.Symbol
            oTradePlan.Country = oOld.Country
            oTradePlan.Exchange = oOld.Exchange
            oTradePlan.SymbolType = oOld.SymbolType
            oTradePlan.Periodicity = oOld.Periodicity
            oTradePlan.Compression = oOld.Compression
            If Not bEdited Then oTradePlan.InitialOrderLevel = oOld.InitialOrderLevel
        End If
        moTradePlan = oTradePlan
        mbCopyLongPlan = bCopyLongPlan
        ' Setting the side buttons here would otherwise call LoadTemplate and replace the plan
        ' that was just taken.
        mbLoading = True
        optLong.Checked = oTradePlan.IsLong
        optShort.Checked = Not oTradePlan.IsLong
        mbLoading = False
        RefreshPlanView()
        RaiseEvent OnRefreshChart()
    End Sub

    Friend Sub RefreshPlanView()
        ' BeginUpdate and EndUpdate hold repainting until the whole list is rebuilt.
        lstPlan.BeginUpdate()
        lstPlan.Items.Clear()
        If moTradePlan IsNot Nothing Then
            For nStep As Integer = 0 To moTradePlan.NumSteps - 1
                Dim oStep As ITradeStep = moTradePlan.Steps(nStep)
                ' A completed step shows only "completed", even if it was also started. An
                ' untouched step shows just "Step 1".
                lstPlan.Items.Add(TL("Step %1", nStep + 1) & If(oStep.Completed, " - " & TL("completed"), If(oStep.Started, " - " & TL("started"), "")))
                Dim nCondition As Integer = 0
                For Each oCondition As ITradeCondition In oStep.Conditions
                    Dim sText As String = CType(oCondition, ITradePlanOrder).OrderDescription(msBroker)
                    Dim sRule As String = oCondition.ConditionDescription
                    ' A rule "Close > 50" with order text "Buy 100" shows as "Close > 50: Buy
                    ' 100". An empty rule leaves only the order text, and an empty order text
                    ' leaves only the rule.
                    If sRule <> "" Then sText = sRule & If(sText <> "", ": " & sText, "")
                    lstPlan.Items.Add("    " & CStr(nCondition + 1) & ". " & sText)
                    nCondition += 1
                Next
            Next
        End If
        lstPlan.EndUpdate()
    End Sub

    Friend Sub UpdateCondition(ByVal nStep As Integer, ByVal nCondition As Integer)
        ' The step and condition arguments are ignored, and the whole view is rebuilt.
        RefreshPlanView()
    End Sub

    Friend Sub GetCurrentSelections(ByRef nStep As Integer, ByRef nCondition As Integer)
        ' Callers get -1 and -1 when there is no editor or it is hidden.
        nStep = -1
        nCondition = -1
        If moEditor IsNot Nothing AndAlso moEditor.Visible Then moEditor.GetCurrentSelections(nStep, nCondition)
    End Sub

    Friend Sub AddTemplate(ByVal sTemplate As String)
        If Not cboTemplates.Items.Contains(sTemplate) Then cboTemplates.Items.Add(sTemplate)
    End Sub

    Friend Sub RemoveTemplate(ByVal sTemplate As String)
        cboTemplates.Items.Remove(sTemplate)
    End Sub

    Friend Sub UpdateTemplateList(ByVal colTemplates As Specialized.StringCollection)
        ' The selection is kept by value. If the old template is gone from the new list, IndexOf
        ' gives -1 and the selection is cleared.
        Dim oSelected As Object = cboTemplates.SelectedItem
        Dim bLoading As Boolean = mbLoading
        ' Forced to True so that clearing and reselecting items does not load a template. It is
        ' then restored to the caller's value.
        mbLoading = True
        cboTemplates.Items.Clear()
        If colTemplates IsNot Nothing Then
            For Each sTemplate As String In colTemplates
                cboTemplates.Items.Add(sTemplate)
            Next
        End If
        If oSelected IsNot Nothing Then cboTemplates.SelectedIndex = cboTemplates.Items.IndexOf(oSelected)
        mbLoading = bLoading
    End Sub

    Friend Sub Shutdown()
        mbShutdown = True
        ' During FormClosing a close is already under way, so Close is not called again.
        If Not mbClosing AndAlso Not Me.IsDisposed Then Me.Close()
    End Sub

    Private Sub LoadTemplate()
        If mbLoading OrElse cboTemplates.SelectedIndex < 0 Then Exit Sub
        Dim dLastClose As Double = mdEntryPrice
        ' Uses the close of the last data record. The entry price is used when there is no data
        ' provider or no records.
        If moDP IsNot Nothing AndAlso moDP.NumRec > 0 Then dLastClose = moDP.Close(moDP.NumRec - 1)
        Dim bCopyLongPlan As Boolean = mbCopyLongPlan
        RaiseEvent OnLoadTemplate(CStr(cboTemplates.SelectedItem), msProfile, optLong.Checked, dLastClose, bCopyLongPlan)
        mbCopyLongPlan = bCopyLongPlan
    End Sub

    Private Sub cboTemplates_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboTemplates.SelectedIndexChanged
        LoadTemplate()
    End Sub

    Private Sub optLong_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles optLong.CheckedChanged
        ' Switching sides raises CheckedChanged on both buttons, so only the newly checked one
        ' loads the template. This avoids loading it twice.
        If optLong.Checked Then LoadTemplate()
    End Sub

    Private Sub optShort_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles optShort.CheckedChanged
        If optShort.Checked Then LoadTemplate()
    End Sub

    ''' <summary>The editor works on a copy; OK in the editor hands it back through SetupTradePlan.</summary>
    Private Sub cmdEdit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdEdit.Click
        If moEditor Is Nothing OrElse moTradePlan Is Nothing Then Exit Sub
        Dim oClone As ITradePlan = Nothing
        RaiseEvent OnCloneTradePlan(moTradePlan, oClone)
        If oClone Is Nothing Then Exit Sub
        moEditor.EditTradePlan(oClone, 0, 0, False)
        moEditor.Show()
        moEditor.BringToFront()
    End Sub

    Private Sub cmdTemplates_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdTemplates.Click
        RaiseEvent OnManageTemplates()
    End Sub

    Private Sub cmdSubmit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdSubmit.Click
        ' Negative values cannot be entered, so this rejects a quantity of 0.
        If txtQuantity.Value <= 0 Then
            MessageBox.Show(Me, TL("The given quantity is invalid.  Please re-enter."), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        Dim oPlan As ITradePlan = Nothing
        ' Runs first so the plan being validated carries the quantity from the window.
        GetValues(oPlan)
        Dim bRequireBrokerStop As Boolean = True
        Dim oIni As New OTUtility2008.CIni(OTBrokerageUtility2008.CDBUtils.BrokerageDBPath, OTBrokerageUtility2008.CDBUtils.INITableName)
        Try
            ' The brokerage option decides whether validation must require a broker stop. The INI
            ' store is disposed in Finally, even if loading fails.
            bRequireBrokerStop = oIni.LoadData("Brokerage Options", "RequireBrokerStopForIntegratedBrokerage", True)
        Finally
            oIni.Dispose()
        End Try
        Dim nError As ITradePlan.enuValidationError = ITradePlan.enuValidationError.enuNoError
        Dim sError As String = ""
        RaiseEvent OnValidateTradePlan(oPlan, moOrderSupport, bRequireBrokerStop, nError, sError)
        If nError <> ITradePlan.enuValidationError.enuNoError AndAlso nError <> 0 Then
            MessageBox.Show(Me, sError, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        ' Set before the event, so OnSubmitPlan listeners already see PlanSubmitted as True.
        mbPlanSubmitted = True
        RaiseEvent OnSubmitPlan()
        ' If a submit listener has shut this window down, the session is not reported closed a
        ' second time.
        If Not mbShutdown Then RaiseEvent OnSessionClosed()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
        RaiseEvent OnSessionClosed()
    End Sub

    ''' <summary>Closing the window ends the session (the manager shuts both windows down).</summary>
    Private Sub frmTradePlanSetup_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' A close from Shutdown passes through without raising OnSessionClosed.
        If mbShutdown Then Exit Sub
        mbClosing = True
        RaiseEvent OnSessionClosed()
        mbClosing = False
        ' The close is cancelled unless the OnSessionClosed listener called Shutdown. For example,
        ' when Shutdown runs, mbShutdown becomes True, e.Cancel becomes False and the window
        ' closes.
        e.Cancel = Not mbShutdown
    End Sub

End Class
