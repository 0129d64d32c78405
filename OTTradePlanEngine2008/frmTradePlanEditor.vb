Option Explicit On

Imports AlbeTix

''' <summary>
''' Window around ctlTradePlanEditor for one trade plan (from the setup window, or alone to edit a
''' running plan). OK asks OnValidateTradePlan and then raises OnUpdateTradePlan; Cancel raises
''' OnCancelEdit. Built in code.
''' </summary>
Friend Class frmTradePlanEditor
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Handlers report a failure through the ByRef nError and sError. cmdOK_Click treats any nError
    ''' other than enuNoError and 0 as invalid and shows sError.
    ''' </summary>
    Friend Event OnValidateTradePlan(ByVal oTradePlan As ITradePlan, ByVal oOrderSupport As IOrderSupport, ByVal bRequireBrokerStop As Boolean, ByRef nError As ITradePlan.enuValidationError, ByRef sError As String)
    Friend Event OnCancelEdit()
    Friend Event OnUpdateTradePlan()
    Friend Event OnRefreshChart()
    Friend Event OnCreateStop(ByRef oStop As CStopBase, ByVal sName As String)

    ''' <summary>
    ''' Does the actual editing inside this window. This form forwards its OnRefreshChart and
    ''' OnCreateStop events unchanged to its own listeners.
    ''' </summary>
    Private WithEvents moEditor As New ctlTradePlanEditor
    Private WithEvents cmdOK As New Button
    Private WithEvents cmdCancel As New Button
    Private moTradePlan As ITradePlan
    Private mcolStops As SortedList
    Private mbStandalone As Boolean
    ''' <summary>
    ''' Set once by Shutdown. It lets FormClosing pass the close through, and it stops the OK and
    ''' Cancel handlers from hiding a window that is being shut down.
    ''' </summary>
    Private mbShutdown As Boolean
    ''' <summary>
    ''' True only while OK or Cancel raise their events, so a close requested by a listener during
    ''' that time is not turned into a second cancel.
    ''' </summary>
    Private mbClosing As Boolean

    Public Sub New()
        Me.Text = TL("Trade Plan Editor")
        Me.ClientSize = New Size(760, 520)
        Me.ShowInTaskbar = False
        moEditor.Dock = DockStyle.Fill
        cmdOK.Text = TL("&OK")
        cmdCancel.Text = TL("&Cancel")
        Dim oButtons As New FlowLayoutPanel
        oButtons.Dock = DockStyle.Bottom
        oButtons.FlowDirection = FlowDirection.RightToLeft
        oButtons.Height = 34
        ' With right-to-left flow the first control added sits at the right edge, so Cancel is
        ' rightmost and OK is to its left.
        oButtons.Controls.AddRange(New Control() {cmdCancel, cmdOK})
        ' The fill control is added first so it is docked last and takes only the space left above
        ' the bottom button panel.
        Me.Controls.Add(moEditor)
        Me.Controls.Add(oButtons)
    End Sub

    ''' <summary>bStandalone: True when a running plan is edited without the setup window.</summary>
    Friend Sub Initialize(ByVal oOrderSupport As IOrderSupport, ByVal colStops As SortedList, ByVal dCurrentPrice As Double, _
                          ByVal bStandalone As Boolean, ByVal nActiveChartHandle As Integer)
        mcolStops = colStops
        mbStandalone = bStandalone
        moEditor.Initialize(oOrderSupport, colStops, dCurrentPrice, Nothing)
    End Sub

    Friend Sub EditTradePlan(ByRef oTradePlan As ITradePlan, ByVal nSelectedStep As Integer, ByVal nSelectedCondition As Integer, ByVal bReapply As Boolean)
        ' GetValues later hands back this same reference, so the caller gets the plan object the
        ' editor control was given.
        moTradePlan = oTradePlan
        Me.Text = TL("Trade Plan Editor") & " - " & oTradePlan.Symbol
        moEditor.EditTradePlan(moTradePlan, nSelectedStep, nSelectedCondition, bReapply)
    End Sub

    Friend Sub GetValues(ByRef oTradePlan As ITradePlan)
        oTradePlan = moTradePlan
    End Sub

    Friend Sub GetCurrentSelections(ByRef nStep As Integer, ByRef nCondition As Integer)
        Dim bLocked As Boolean
        ' The editor's locked state is read but not passed on to callers.
        moEditor.GetCurrentSelections(nStep, nCondition, bLocked)
    End Sub

    Friend Sub UpdateCondition(ByVal nStep As Integer, ByVal nCondition As Integer)
        moEditor.ConditionDataChanged(nStep, nCondition)
    End Sub

    Friend Sub UpdateSDKCollections(ByVal colStops As SortedList, ByVal oOTUtility As IOTUtility)
        mcolStops = colStops
    End Sub

    Friend Function SymbolMatch(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As Boolean
        If moTradePlan Is Nothing Then Return False
        ' Symbol, country and exchange are compared without regard to case, and the symbol type
        ' must be equal. A window with no plan loaded never matches.
        Return StrComp(moTradePlan.Symbol, sSymbol, CompareMethod.Text) = 0 AndAlso StrComp(moTradePlan.Country, sCountry, CompareMethod.Text) = 0 _
            AndAlso StrComp(moTradePlan.Exchange, sExchange, CompareMethod.Text) = 0 AndAlso moTradePlan.SymbolType = nSymbolType
    End Function

    Friend Sub Shutdown()
        ' Set before anything else, so the Close below passes through FormClosing instead of being
        ' turned into a cancel.
        mbShutdown = True
        Dim oIni As New OTUtility2008.CIni(OTBrokerageUtility2008.CDBUtils.BrokerageDBPath, OTBrokerageUtility2008.CDBUtils.INITableName)
        ' The INI store is disposed in Finally, even when Terminate throws.
        Try
            moEditor.Terminate(oIni)
        Finally
            oIni.Dispose()
        End Try
        If Not Me.IsDisposed Then Me.Close()
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        If moTradePlan Is Nothing Then Exit Sub
        Dim nError As ITradePlan.enuValidationError = ITradePlan.enuValidationError.enuNoError
        Dim sError As String = ""
        ' The broker-stop requirement is always True here. The setup window reads it from the
        ' brokerage options instead.
        RaiseEvent OnValidateTradePlan(moTradePlan, moEditor.OrderSupport, True, nError, sError)
        If nError <> ITradePlan.enuValidationError.enuNoError AndAlso nError <> 0 Then
            MessageBox.Show(Me, sError, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        ' Guards the OnUpdateTradePlan listeners, so a close they trigger is not treated as a user
        ' cancel.
        mbClosing = True
        RaiseEvent OnUpdateTradePlan()
        ' The window is hidden, not closed, so it can be reused. This is skipped when a listener
        ' has already shut it down or disposed it.
        If Not mbShutdown AndAlso Not Me.IsDisposed Then Me.Hide()
        mbClosing = False
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
        mbClosing = True
        RaiseEvent OnCancelEdit()
        If Not mbShutdown AndAlso Not Me.IsDisposed Then Me.Hide()
        mbClosing = False
    End Sub

    ''' <summary>Closing the window by the user is a cancel; the window stays for the setup window to reuse.</summary>
    Private Sub frmTradePlanEditor_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' A close from Shutdown, or one started while OK or Cancel is running, is allowed to
        ' proceed unchanged.
        If mbShutdown OrElse mbClosing Then Exit Sub
        ' Only a close by the user is cancelled and routed through Cancel. Closes for other
        ' reasons go ahead.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            cmdCancel_Click(Me, EventArgs.Empty)
        End If
    End Sub

    Private Sub moEditor_OnRefreshChart() Handles moEditor.OnRefreshChart
        RaiseEvent OnRefreshChart()
    End Sub

    Private Sub moEditor_OnCreateStop(ByRef oStop As CStopBase, ByVal sName As String) Handles moEditor.OnCreateStop
        ' oStop is passed ByRef in both directions, so a stop created by a listener reaches the
        ' editor control.
        RaiseEvent OnCreateStop(oStop, sName)
    End Sub

End Class
