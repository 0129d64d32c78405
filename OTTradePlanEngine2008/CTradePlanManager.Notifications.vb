' Connects the trade plan dialogs, broker order and position events, real-time ticks and analysis
' votes to the trade plan engine. Dialog events read a plan from the setup or remote dialog, then
' validate, clone, load a template into it or start it. Order and position events first update the
' matching trade plan, then pass the event on to moOTUtility. Ticks (NotifyTrades) and strategy
' votes (NotifyVote) look up the symbol's plan in moActiveCache and send it through
' PreProcessPlan, which either runs ProcessPlan or drops a finished plan from the cache and its
' tick subscription. ProcessPlan shares mbPlanInProgress and mbDisposing with the other entry
' points.
Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTBrokerageUtility2008

Partial Public Class CTradePlanManager
    Implements ITradePlanManager
    Implements IOTDataNotifyTicks
    Implements INSAnalyzeNotify
    Implements IOrderEventsNotify
    Implements IPositionEventsNotify

    ''' <summary>
    ''' Re-entrancy guard for ProcessPlan. While it is set, any other ProcessPlan call from a tick
    ''' or a vote returns at once, so that price update is dropped for the plan. ProcessPlan clears
    ''' it before its own recursive call and again in its Finally block.
    ''' </summary>
    Private mbPlanInProgress As Boolean


    ''' <summary>
    ''' Passes validation to ValidateTradePlan with the fourth argument fixed to True, and returns
    ''' the outcome through the ByRef nError and sError. If an exception is caught, both keep
    ''' whatever values they had when the failure occurred.
    ''' </summary>
    Private Sub moTradePlanSetup_OnValidateTradePlan(ByVal oTradePlan As ITradePlan, ByVal oOrderSupport As IOrderSupport, ByVal bRequireBrokerStop As Boolean, ByRef nError As ITradePlan.enuValidationError, ByRef sError As String) Handles moTradePlanSetup.OnValidateTradePlan
        Dim sNativeError As String = String.Empty

        Try
            Call ValidateTradePlan(oTradePlan, oOrderSupport, bRequireBrokerStop, True, nError, sError)
        Catch exGen As System.Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeError)
            Call modOTError.LogError(exGen, Err.Number, Err.Description, exGen.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, True)
        End Try

    End Sub
    ''' <summary>
    ''' GetValues fills oTradePlan ByRef from the setup dialog's current entries, and that plan is
    ''' then started as submitted. No validation happens in this handler.
    ''' </summary>
    Private Sub moTradePlanSetup_SubmitPlan() Handles moTradePlanSetup.OnSubmitPlan
        Dim sNativeError As String = String.Empty
        Dim oTradePlan As ITradePlan

        Try
            Call moTradePlanSetup.GetValues(oTradePlan)
            Call StartTradePlan(oTradePlan)

        Catch exGen As System.Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeError)
            Call modOTError.LogError(exGen, Err.Number, Err.Description, exGen.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, True)

        End Try

    End Sub
    ''' <summary>
    ''' Redraws the chart for the symbol, country, exchange and symbol type currently selected in
    ''' the setup dialog.
    ''' </summary>
    Private Sub moTradePlanSetup_RefreshChart() Handles moTradePlanSetup.OnRefreshChart
        Dim sNativeError As String = String.Empty

        Try
            Call moOTUtility.RefreshChart(moTradePlanSetup.Symbol, moTradePlanSetup.Country, moTradePlanSetup.Exchange, moTradePlanSetup.SymbolType)

        Catch exGen As System.Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeError)
            Call modOTError.LogError(exGen, Err.Number, Err.Description, exGen.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, True)

        End Try

    End Sub
    ''' <summary>
    ''' Loads a template into the setup dialog. The long or short half is picked by bLong, adjusted
    ''' for the dialog's symbol type and last close, and pushed back into the dialog. bCopyLongPlan
    ''' is reported to the caller through ByRef and is also passed to SetupTradePlan.
    ''' </summary>
    Private Sub moTradePlanSetup_LoadTemplate(ByVal sTemplate As String, ByVal sProfile As String, ByVal bLong As Boolean, ByVal dLastClose As Double, ByRef bCopyLongPlan As Boolean) Handles moTradePlanSetup.OnLoadTemplate
        Dim sNativeError As String = String.Empty
        Dim oTradePlans As ITradePlanTemplate
        Dim oPlan As ITradePlan

        Try
            Call modMain.goMouse.Busy()

            ' InStr with CompareMethod.Text matches case-insensitively and returns a 1-based
            ' position. Both "Signal:Trend" (position 1) and "my signal:x" (position 4) therefore
            ' take the signal branch.
            If InStr(sTemplate, "Signal:", CompareMethod.Text) > 0 Then
                ' Signal templates are built per symbol and bar size, so the dialog's current plan
                ' is read here only to supply symbol, country, exchange, type, periodicity and
                ' compression.
                Call moTradePlanSetup.GetValues(oPlan)
                oTradePlans = LoadSignalTemplate(sProfile, oPlan.Symbol, oPlan.Country, oPlan.Exchange, oPlan.SymbolType, oPlan.Periodicity, oPlan.Compression)
            Else
                oTradePlans = LoadTemplate(sTemplate)
            End If

            bCopyLongPlan = oTradePlans.CopyLongPlan(mcolAllStops, moOTUtility)

            If bLong = True Then
                oPlan = oTradePlans.LongPlan
            Else
                oPlan = oTradePlans.ShortPlan
            End If

            ' The dialog's symbol type replaces the template's before translation and the
            ' price-unit adjustment, so both steps work on the symbol type being set up.
            oPlan.SymbolType = moTradePlanSetup.SymbolType
            Call TranslatePlan(oPlan)
            Call EnsureActualPriceUnit(oPlan, dLastClose)
            Call moTradePlanSetup.SetupTradePlan(oPlan, False, bCopyLongPlan)

            Call moOTUtility.RefreshChart(oPlan.Symbol, oPlan.Country, oPlan.Exchange, oPlan.SymbolType)

            modMain.goMouse.Done()

        Catch exGen As System.Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeError)
            Call modOTError.LogError(exGen, Err.Number, Err.Description, exGen.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, True)

        End Try

    End Sub
    ''' <summary>
    ''' bApplied is reset first, so the caller sees False if DoPositionCheck does not set it or
    ''' fails before doing so.
    ''' </summary>
    Private Sub moTradePlanSetup_OnPositionCheck(ByVal dDataEndDate As Date, ByRef oTradePlan As ITradePlan, ByRef bApplied As Boolean) Handles moTradePlanSetup.OnPositionCheck
        Dim sNativeError As String = String.Empty

        Try
            bApplied = False
            Call DoPositionCheck(oTradePlan, dDataEndDate, bApplied)

        Catch exGen As System.Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeError)
            Call modOTError.LogError(exGen, Err.Number, Err.Description, exGen.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, True)

        End Try

    End Sub
    ''' <summary>
    ''' The clone is made with the shared stop collection and utility object. If cloning fails,
    ''' oClone keeps the value the caller passed in.
    ''' </summary>
    Private Sub moTradePlanSetup_OnCloneTradePlan(ByVal oSourcePlan As ITradePlan, ByRef oClone As ITradePlan) Handles moTradePlanSetup.OnCloneTradePlan
        Dim sNativeError As String = String.Empty

        Try
            oClone = oSourcePlan.Clone(mcolAllStops, moOTUtility)

        Catch exGen As System.Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeError)
            Call modOTError.LogError(exGen, Err.Number, Err.Description, exGen.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, True)

        End Try

    End Sub
    ''' <summary>
    ''' Closes the setup session and redraws the chart for the symbol the setup dialog was using.
    ''' </summary>
    Private Sub moTradePlanSetup_SessionClosed() Handles moTradePlanSetup.OnSessionClosed
        Dim sNativeError As String = String.Empty
        Dim nPeriodicity As enuPeriodicity
        Dim nSymbolType As enuSymbolType
        Dim nCompression As Short
        Dim sSymbol As String
        Dim sCountry As String
        Dim sExchange As String

        Try
            ' The symbol details must be read before Shutdown and before the reference is cleared,
            ' because the refresh at the end needs them and the dialog is gone by then.
            Call moTradePlanSetup.GetSymbolPC(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression)
            Call moTradePlanSetup.Shutdown()
            Call moTradePlanEditor.Shutdown()
            moTradePlanEditor = Nothing
            moTradePlanSetup = Nothing
            Call moOTUtility.RefreshChart(sSymbol, sCountry, sExchange, nSymbolType)

        Catch exGen As System.Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeError)
            Call modOTError.LogError(exGen, Err.Number, Err.Description, exGen.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, True)

        End Try

    End Sub
    ''' <summary>
    ''' Shows the template manager modally, then reloads the template names so the setup dialog's
    ''' list shows any templates added or removed while the manager was open. Nothing happens while
    ''' the manager is being disposed.
    ''' </summary>
    Private Sub moTradePlanSetup_OnManageTemplates() Handles moTradePlanSetup.OnManageTemplates
        Dim sNativeError As String = String.Empty
        Dim colTemplates As Specialized.StringCollection
        Dim oWinInfo As IWindowInfo

        Try
            If mbDisposing = True Then Exit Sub

            Call TemplateNames(colTemplates)

            ' The main window's handle is passed to both forms as their owner window.
            Call moOTUtility.MainWindowDetails(oWinInfo)

            moTemplateManager = New frmTemplateManager
            moTemplateEditor = New frmTemplateEditor

            moTemplateManager.StartPosition = FormStartPosition.CenterScreen
            ' The editor gets order support for the setup dialog's symbol type, plus the shared
            ' stop collection and the current template names.
            Call moTemplateEditor.Initialize(moClient.OrderSupport(moTradePlanSetup.SymbolType), mcolAllStops, colTemplates, False, "", oWinInfo.Handle, Nothing)
            Call moTemplateManager.Initialize(moTemplateEditor, False, oWinInfo.Handle)
            Call moTemplateManager.UpdateTemplateList(colTemplates, msDefaultTemplate)
            ' ShowDialog blocks until the manager closes, so the name reload below sees the final
            ' set of templates.
            Call moTemplateManager.ShowDialog()
            Call TemplateNames(colTemplates)
            Call moTradePlanSetup.UpdateTemplateList(colTemplates)

        Catch exGen As System.Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeError)
            Call modOTError.LogError(exGen, Err.Number, Err.Description, exGen.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, True)

        End Try
    End Sub
    ''' <summary>
    ''' When the remote dialog is closed with OK, a copy of its plan with the entered quantity is
    ''' validated and started only if validation reports etpNONE; otherwise the error is shown in a
    ''' message box. In every case the dialog reference is released and the chart redrawn for the
    ''' plan's symbol.
    ''' </summary>
    Private Sub moTradePlanRemote_OnSessionClosed(ByVal bRequireBrokerStop As Boolean) Handles moTradePlanRemote.OnSessionClosed
        Dim sNativeError As String = String.Empty
        Dim nQty As Single
        Dim oPlan As ITradePlan
        Dim oVerbosePlan As ITradePlan
        Dim nError As ITradePlan.enuValidationError
        Dim sError As String

        Try
            ' Quantity and plan are captured before the reference is cleared, because oPlan is
            ' still needed for the chart refresh below.
            Call moTradePlanRemote.GetValues(nQty, oPlan)

            If moTradePlanRemote.DialogResult = DialogResult.OK Then
                ' The quantity is applied to a clone, so the plan object held by the dialog is not
                ' modified.
                oVerbosePlan = oPlan.Clone(mcolAllStops, moOTUtility)
                oVerbosePlan.InitialQuantity = nQty
                Call moTradePlanEditor_OnValidateTradePlan(oVerbosePlan, moClient.OrderSupport(oVerbosePlan.SymbolType), bRequireBrokerStop, nError, sError)

                If nError = ITradePlan.enuValidationError.etpNONE Then
                    Call StartTradePlan(oVerbosePlan)
                Else
                    MsgBox(sError, MsgBoxStyle.Information, TL("Invalid Trade Plan"))
                End If
            End If

            moTradePlanRemote = Nothing
            Call moOTUtility.RefreshChart(oPlan.Symbol, oPlan.Country, oPlan.Exchange, oPlan.SymbolType)

        Catch exGen As System.Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeError)
            Call modOTError.LogError(exGen, Err.Number, Err.Description, exGen.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, True)

        End Try

    End Sub
    ''' <summary>
    ''' Replaces the remote dialog's plan with the long or short half of a template while keeping
    ''' the identity of the plan being traded.
    ''' </summary>
    Private Sub moTradePlanRemote_OnTemplateLoad(sTemplate As String, sProfileName As String, bLong As Boolean) Handles moTradePlanRemote.OnTemplateLoad
        Dim sNativeError As String = String.Empty
        Dim oTradePlans As ITradePlanTemplate
        Dim oPlan As ITradePlan
        Dim oThisPlan As ITradePlan

        Try
            Call modMain.goMouse.Busy()
            oThisPlan = moTradePlanRemote.TradePlan

            If InStr(sTemplate, "Signal:", CompareMethod.Text) > 0 Then
                oTradePlans = LoadSignalTemplate(sProfileName, oThisPlan.Symbol, oThisPlan.Country, oThisPlan.Exchange, oThisPlan.SymbolType, oThisPlan.Periodicity, oThisPlan.Compression)
            Else
                oTradePlans = LoadTemplate(sTemplate)
            End If

            If bLong = True Then
                oPlan = oTradePlans.LongPlan
            Else
                oPlan = oTradePlans.ShortPlan
            End If

            ' The template supplies only the plan's steps and settings. The account becomes the
            ' client's default account, and the symbol, exchange, type and bar size are copied
            ' from the dialog's current plan, so loading a template never switches instrument or
            ' timeframe.
            oPlan.AccountName = moClient.DefaultAccount.AccountName
            oPlan.Symbol = oThisPlan.Symbol
            oPlan.Country = oThisPlan.Country
            oPlan.Exchange = oThisPlan.Exchange
            oPlan.SymbolType = oThisPlan.SymbolType
            oPlan.Periodicity = oThisPlan.Periodicity
            oPlan.Compression = oThisPlan.Compression
            moTradePlanRemote.TradePlan = oPlan

            Call moOTUtility.RefreshChart(oPlan.Symbol, oPlan.Country, oPlan.Exchange, oPlan.SymbolType)

            modMain.goMouse.Done()

        Catch exGen As System.Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeError)
            Call modOTError.LogError(exGen, Err.Number, Err.Description, exGen.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, True)

        End Try
    End Sub

#Region "IOrderEventNotify"

''' <summary>
''' Fixed name under which this object is registered for order events.
''' </summary>
Private ReadOnly Property IOrderEventsNotify_Name As String Implements AlbeTix.IOrderEventsNotify.Name
    Get
        Return "CTradePlanManager"
    End Get
End Property

''' <summary>
''' The order events below that change order state first update the owning trade plan, then forward
''' the event to moOTUtility.
''' </summary>
Private Sub OrderAcknowledged(ByVal oOrder As AlbeTix.IOrder) Implements AlbeTix.IOrderEventsNotify.OrderAcknowledged
    Call UpdateTradePlanFromOrder(oOrder)
    Call moOTUtility.OrderAcknowledged(oOrder)
End Sub
Private Sub OrderExecuted(ByVal oOrder As AlbeTix.IOrder) Implements AlbeTix.IOrderEventsNotify.OrderExecuted
    Call UpdateTradePlanFromOrder(oOrder)
    Call moOTUtility.OrderExecuted(oOrder)
End Sub
Private Sub OrderReplacePlaced(ByVal oOrder As AlbeTix.IOrder) Implements AlbeTix.IOrderEventsNotify.OrderReplacePlaced
    Call UpdateTradePlanFromOrder(oOrder)
    Call moOTUtility.OrderReplacePlaced(oOrder)
End Sub
''' <summary>
''' A rejected replace is only forwarded, so the trade plan is not updated from it.
''' </summary>
Private Sub OrderReplaceRejected(ByVal oOrder As AlbeTix.IOrder) Implements AlbeTix.IOrderEventsNotify.OrderReplaceRejected
    Call moOTUtility.OrderReplaceRejected(oOrder)
End Sub
Private Sub OrderRemoved(ByVal oOrder As AlbeTix.IOrder) Implements AlbeTix.IOrderEventsNotify.OrderRemoved
    Call UpdateTradePlanFromOrder(oOrder)
    Call moOTUtility.OrderRemoved(oOrder)
End Sub
Private Sub OrderSubmitted(ByVal oOrder As AlbeTix.IOrder) Implements AlbeTix.IOrderEventsNotify.OrderSubmitted
    Call UpdateTradePlanFromOrder(oOrder)
    Call moOTUtility.OrderSubmitted(oOrder)
End Sub

Private Sub OrderSubmissionError(ByVal oOrder As AlbeTix.IOrder, ByVal sError As String) Implements AlbeTix.IOrderEventsNotify.OrderSubmissionError
    ' Do nothing
End Sub
''' <summary>
''' History additions and removals are only forwarded, so the trade plan is not updated from them.
''' </summary>
Private Sub OrderHistoryAdded(ByVal oOrder As AlbeTix.IOrder) Implements AlbeTix.IOrderEventsNotify.OrderHistoryAdded
    Call moOTUtility.OrderHistoryAdded(oOrder)
End Sub
Private Sub OrderHistoryRemoved(ByVal oOrder As AlbeTix.IOrder) Implements AlbeTix.IOrderEventsNotify.OrderHistoryRemoved
    Call moOTUtility.OrderHistoryRemoved(oOrder)
End Sub

#End Region

#Region "IPositionEventNotify"

''' <summary>
''' Updates the plan with the removal flag False. The event is forwarded to moOTUtility only for
''' paper-based clients.
''' </summary>
Private Sub PositionAdded(ByVal oPosition As AlbeTix.IPosition) Implements AlbeTix.IPositionEventsNotify.PositionAdded
    Call UpdateTradePlanFromPosition(oPosition, False)
    If moClient.PaperBased = True Then
        Call moOTUtility.PositionAdded(oPosition)
    End If
End Sub
''' <summary>
''' Same as PositionAdded, but with the removal flag True.
''' </summary>
Private Sub PositionRemoved(ByVal oPosition As AlbeTix.IPosition) Implements AlbeTix.IPositionEventsNotify.PositionRemoved
    Call UpdateTradePlanFromPosition(oPosition, True)
    If moClient.PaperBased = True Then
        Call moOTUtility.PositionRemoved(oPosition)
    End If
End Sub
''' <summary>
''' Forwarded only while the position still has a closeable quantity above zero. A fully closed
''' position updates the plan but is not passed on.
''' </summary>
Private Sub PositionUpdated(ByVal oPosition As AlbeTix.IPosition) Implements AlbeTix.IPositionEventsNotify.PositionUpdated
    Call UpdateTradePlanFromPosition(oPosition, False)
    If oPosition.CloseableQuantity > 0 Then
        Call moOTUtility.PositionUpdated(oPosition)
    End If
End Sub
''' <summary>
''' Position history events are only forwarded, so no trade plan is updated from them.
''' </summary>
Private Sub PositionHistoryAdded(ByVal oPosition As AlbeTix.IPosition) Implements AlbeTix.IPositionEventsNotify.PositionHistoryAdded
    Call moOTUtility.PositionHistoryAdded(oPosition)
End Sub
Private Sub PositionHistoryRemoved(ByVal oPosition As AlbeTix.IPosition) Implements AlbeTix.IPositionEventsNotify.PositionHistoryRemoved
    Call moOTUtility.PositionHistoryRemoved(oPosition)
End Sub
Private Sub PositionHistoryUpdated(ByVal oPosition As AlbeTix.IPosition) Implements AlbeTix.IPositionEventsNotify.PositionHistoryUpdated
    Call moOTUtility.PositionHistoryUpdated(oPosition)
End Sub
Private ReadOnly Property IPositionEventsNotify_Name As String Implements AlbeTix.IPositionEventsNotify.Name
    Get
        Return "CTradePlanManager"
    End Get
End Property


#End Region

#Region "IOTDataNotifyTicks"

''' <summary>
''' Composes the tick-subscriber name from the client name. If that fails, the error is logged
''' without the final True flag the dialog handlers pass, and Nothing is returned because sName was
''' never assigned.
''' </summary>
Public ReadOnly Property Name As String Implements AlbeTix.IOTDataNotifyTicks.Name
    Get
        Dim sNativeError As String = String.Empty
        Dim sName As String

        Try
            sName = moClient.Name & "-TradePlanManager"
        Catch exGen As System.Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeError)
            Call modOTError.LogError(exGen, Err.Number, Err.Description, exGen.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)

        End Try

        Return sName

    End Get
End Property
''' <summary>
''' Runs the symbol's cached plan once for each distinct price in a batch of ticks. Each tick needs
''' a matching time at the same index in adTimes. Nothing happens while disposing, when the client
''' or cache is missing, or when the client does not support the current mode.
''' </summary>
Public Sub NotifyTrades(ByVal oRTData As IOTRTData, ByRef afTicks() As Single, ByRef adTimes() As Date) Implements AlbeTix.IOTDataNotifyTicks.NotifyTrades
    'EXCEPTION HANDLING-SEEMSOK
    Dim sNativeError As String = String.Empty
    Dim oPlan As ITradePlan
    Dim oDB As CNSDPBase
    Dim colNotified As ArrayList
    Dim lPos As Integer

    Try
        If mbDisposing = True Then Exit Sub
        If moClient Is Nothing = True Then Exit Sub
        If moActiveCache Is Nothing = True Then Exit Sub
        If moClient.SupportedMode(moOTUtility.Mode) = False Then Exit Sub

        If moActiveCache.Contains(oRTData.Symbol, oRTData.Country, oRTData.Exchange, oRTData.SymbolType) = True Then
            oPlan = moActiveCache.GetPlan(oRTData.Symbol, oRTData.Country, oRTData.Exchange, oRTData.SymbolType)

            If oPlan Is Nothing = False Then
                If afTicks Is Nothing = False Then
                    If afTicks.Length > 0 Then
                        ' The data series is taken at the plan's own periodicity and compression,
                        ' not at the raw tick level.
                        oDB = oRTData.DP(oPlan.Periodicity, oPlan.Compression)
                        colNotified = New ArrayList
                        ' A repeated price is processed only on its first occurrence, with that
                        ' tick's time. For example, the ticks 10.5, 10.5, 10.6 lead to two
                        ' PreProcessPlan calls, for 10.5 and 10.6.
                        For lPos = 0 To afTicks.Length - 1
                            If colNotified.Contains(afTicks(lPos)) = False Then
                                Call PreProcessPlan(oPlan, oDB, afTicks(lPos), adTimes(lPos), True)
                                Call colNotified.Add(afTicks(lPos))
                            End If
                        Next lPos
                    End If
                End If
            End If
        End If

    Catch exGen As System.Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeError)
        Call modOTError.LogError(exGen, Err.Number, Err.Description, exGen.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)

    End Try
End Sub


#End Region

#Region "INSAnalyzeNotify"

''' <summary>
''' Same composed name as the IOTDataNotifyTicks Name, but without exception handling.
''' </summary>
Private ReadOnly Property INSAnalyzeNotify_Name As String Implements AlbeTix.INSAnalyzeNotify.Name
    Get
        Return moClient.Name & "-TradePlanManager"
    End Get
End Property
''' <summary>
''' Runs the symbol's cached plan on a strategy vote, using the last bar's close and time instead of
''' a tick. The vote's signal values are not read here; only its symbol and bar size select the
''' plan.
''' </summary>
Private Sub NotifyVote(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal sProfile As String, ByVal sStrategy As String, ByVal nCurrentSignal As Integer, ByVal nCurrentAdv As Short, ByVal nPreviousSignal As Integer, ByVal nPreviousAdv As Short, ByVal nCurrentSignalUnMasked As Integer, ByVal nPreviousSignalUnMasked As Integer) Implements AlbeTix.INSAnalyzeNotify.NotifyVote
    'EXCEPTION HANDLING-SEEMSOK
    Dim oPlan As ITradePlan
    Dim oDB As CNSDPBase
    Dim lLastBar As Integer
    Dim dLastClose As Double
    Dim dTradeTime As Date

    If mbDisposing = True Then Exit Sub
    ' Periodicities whose enum value is below MINUTE_Renamed are ignored unless the utility is in
    ' sim mode.
    If nPeriodicity < AlbeTix.enuPeriodicity.MINUTE_Renamed _
    AndAlso moOTUtility.SimMode() = False Then Exit Sub
    If moClient.SupportedMode(moOTUtility.Mode) = False Then Exit Sub

    If moActiveCache.Contains(sSymbol, sCountry, sExchange, nSymbolType) = True Then
        oPlan = moActiveCache.GetPlan(sSymbol, sCountry, sExchange, nSymbolType)

        ' A vote for a different bar size than the plan's is ignored. For example, a 5-minute vote
        ' does not drive a 15-minute plan.
        If oPlan.Periodicity <> nPeriodicity _
            Or oPlan.Compression <> nCompression Then Exit Sub
        oDB = moDataManager.GetDP(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression)
        Call moDataManager.GetLastBarInfo(oDB, lLastBar, dTradeTime, dLastClose)
        Call PreProcessPlan(oPlan, oDB, dLastClose, dTradeTime, False)
    End If
End Sub


#End Region

    ''' <summary>
    ''' Decides whether a plan should be processed or dropped. An active plan that is not being
    ''' adjusted goes to ProcessPlan. An inactive plan is removed from moActiveCache and
    ''' unsubscribed from ticks, unless it completed recently. An active plan under adjustment is
    ''' left untouched.
    ''' </summary>
    Private Sub PreProcessPlan(ByVal oTradePlan As ITradePlan, ByVal oDP As CNSDPBase, ByVal dCurrentClose As Double, ByVal dTradeTime As Date, ByVal bTick As Boolean)
        'EXCEPTION HANDLING - SEEMSFINE
        Dim oLastOrder As ITradePlanOrder
        Dim lChild As Integer
        Dim lParent As Integer
        Dim lLastBar As Integer

        Dim dDate As Date

        Dim dLastClose As Double
        Dim lLastClose As Integer
        Dim lLastCloseDate As Long
        Dim lLastBarDate As Long

        If oTradePlan Is Nothing = True Then Exit Sub
        ' The step count check also guarantees that Steps(0) below exists, which matters because
        ' the And at 449 evaluates both sides.
        If oTradePlan.NumSteps <= 0 Then Exit Sub
        If oDP Is Nothing = True Then Exit Sub
        If oDP.NumRec <= 0 Then Exit Sub

        If oTradePlan.Active = True _
        AndAlso oTradePlan.IsBeingAdjusted() = False Then
            ' PriorOrder fills lChild and lParent ByRef; only the returned order is used here.
            oLastOrder = oTradePlan.PriorOrder(True, lChild, lParent)
            If bTick = True Then
                If oLastOrder Is Nothing = False Then
                    ' A tick older than the last executed order's time is stale for this plan and
                    ' is skipped. Votes (bTick False) are never filtered this way.
                    If oLastOrder.DateExecuted > dTradeTime Then
                        Exit Sub
                    End If
                End If
            End If
            Call ProcessPlan(oTradePlan, oDP, dCurrentClose)

        ElseIf oTradePlan.Active = False Then
            ' A completed plan whose first step had started stays cached for a while after
            ' completion. Every other inactive plan falls through to immediate removal.
            If oTradePlan.Completed = True And oTradePlan.Steps(0).Started = True Then
                ' Finds the bar of the completion date. If that bar or the last bar is not found
                ' (index below zero), the plan is removed at once.
                lLastClose = COrderUtils.FindRecordByDate(oDP, oTradePlan.CompletedDate)
                Call moDataManager.GetLastBarInfo(oDP, lLastBar, dDate, dLastClose)
                If lLastClose >= 0 And lLastBar >= 0 Then
                    lLastCloseDate = CType(oDP, IOTDP).TBO(lLastClose)
                    lLastBarDate = CType(oDP, IOTDP).TBO(lLastBar)
                    ' Compares the TBO values of the completion bar and the last bar. For example,
                    ' 100 and 106 differ by 6, so the plan is removed and unsubscribed; 100 and
                    ' 105 differ by 5, so it stays cached.
                    If (lLastBarDate - lLastCloseDate) > 5 Then
                        Call moActiveCache.Remove(oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType)
                        Call moDataManager.UnNotifyTicks(oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType, Me)
                        Exit Sub
                    End If
                    Exit Sub
                End If
            End If
            Call moActiveCache.Remove(oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType)
            Call moDataManager.UnNotifyTicks(oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType, Me)
        End If

    End Sub
    ''' <summary>
    ''' Evaluates the plan's current step against the latest data, records the step result and
    ''' advances or completes the plan. It saves the plan only if it differs from a snapshot taken
    ''' at entry, and repeats while steps keep applying.
    ''' </summary>
    Private Sub ProcessPlan(ByVal oTradePlan As ITradePlan, ByVal oDP As CNSDPBase, ByVal dCurrentClose As Double)
        'EXCEPTION HANDLING - COMPLETE
        Dim bApplied As Boolean
        Dim bAbort As Boolean
        Dim oNotification As IOrderNotification
        Dim oOrigTradePlan As ITradePlan
        Dim oTradeStep As ITradeStep
        Dim lLastBar As Integer
        Dim dLastBarDate As Date
        Dim lStartBar As Integer
        Dim dLastClose As Double
        Dim dOrderLevel As Double
        Dim lNextStep As Integer
        Dim bPaperBased As Boolean

        If mbDisposing = True Then Exit Sub
        ' Guard against nested or overlapping runs; see mbPlanInProgress. The Exit Sub below lies
        ' inside Try, so Finally still clears the flag.
        If mbPlanInProgress = True Then Exit Sub
        mbPlanInProgress = True

        Try
            If oTradePlan.Completed = True Then Exit Sub

            ' Notification bookkeeping is done only when the client is paper-based and the plan's
            ' account requires notification confirmation.
            bPaperBased = moClient.PaperBased AndAlso moClient.AccountCollection.Account(oTradePlan.AccountName).RequireNotificationConfirmation
            ' Snapshot of the plan before any change, compared at the end to decide whether
            ' UpdateTradePlan is needed.
            oOrigTradePlan = oTradePlan.Clone(mcolAllStops, moOTUtility)
            oTradePlan.Active = True          'This will prevent some recursive stuff.
            Call moDataManager.GetLastBarInfo(oDP, lLastBar, dLastBarDate, dLastClose)

            oNotification = New COrderNotification
            If bPaperBased = True Then
                oNotification.AccountName = oTradePlan.AccountName
                oNotification.Symbol = oTradePlan.Symbol
                oNotification.Country = oTradePlan.Country
                oNotification.Exchange = oTradePlan.Exchange
                oNotification.SymbolType = oTradePlan.SymbolType
                oNotification.Periodicity = oTradePlan.Periodicity
                oNotification.Compression = oTradePlan.Compression
                oNotification.Date = dLastBarDate
            End If

            ' On first processing, the plan's start date is the last bar's date in sim mode,
            ' otherwise the wall-clock time.
            If oTradePlan.Started = False Then
                oTradePlan.Started = True
                If moOTUtility.SimMode() = True Then        'Current close
                    oTradePlan.StartDate = dLastBarDate
                Else
                    oTradePlan.StartDate = Now
                End If
            End If

            'If we're on the current step but we haven't entered it yet.
            oTradeStep = oTradePlan.Steps(oTradePlan.CurrentStep)
            If oTradeStep.Started = False Then
                Call CLogUtils.LogIt(String.Format("{0}, {1}: Trade Plan step ({2}) is now active (Trade Plan: {3}, Long: {4}, BarDate: {5})", _
                                          oTradePlan.Symbol, oTradePlan.Exchange, oTradePlan.CurrentStep, oTradePlan.TradePlanBase, oTradePlan.IsLong, dLastBarDate), CLogUtils.enuLogFrequency.Always)
                ' The step start date comes from the series' trade period at the plan's bar size
                ' and the last bar's date. The bar located from it at 526 becomes the start bar
                ' for condition checks.
                oTradeStep.StartDate = DetermineStepStartDate(oDP.TradePeriod(oTradePlan.Periodicity, oTradePlan.Compression), dLastBarDate)
                oTradeStep.Started = True
            End If


            lStartBar = COrderUtils.FindRecordByDate(oDP, oTradeStep.StartDate)
            dOrderLevel = oTradePlan.GetRecentOrderLevel(oDP, lLastBar)
            ' ProcessConditions reports through its return value whether the step applied, and
            ' fills the ByRef lNextStep, bAbort and, for paper accounts, the notification's stop
            ' levels.
            bApplied = ProcessConditions(oTradePlan, oTradePlan.CurrentStep, oTradePlan.AccountName, _
                                         oTradePlan.InitialQuantity, lStartBar, lLastBar, oTradeStep, _
                                         oDP, oTradePlan.InitialOrderLevel, dOrderLevel, oTradeStep.IsLong, _
                                         Nothing, Nothing, oNotification, dCurrentClose, lNextStep, bAbort)


            If bApplied = True Then
                If bPaperBased = True Then
                    Call moClient.ClearOpenNotifications(oTradePlan.AccountName, oTradePlan.Symbol, oTradePlan.Country, oTradePlan.Exchange, oTradePlan.SymbolType)
                End If
                oTradeStep.Completed = True
                oTradeStep.CompletedDate = dLastBarDate
                ' The current step only moves forward. With current 2 and next 3, PreviousStep
                ' becomes 2 and CurrentStep 3. With a next step of 1, the plan stays on step 2.
                If lNextStep > oTradePlan.CurrentStep Then
                    oTradePlan.PreviousStep = oTradePlan.CurrentStep
                    oTradePlan.CurrentStep = lNextStep
                End If
                ' A next step of zero or less marks the plan completed. The plan is then finalized
                ' as a normal completion, with False as the last argument.
                oTradePlan.Completed = (lNextStep <= 0)
                If oTradePlan.Completed = True Then
                    Call CLogUtils.LogIt(String.Format("{0}, {1}: Trade Plan completed (Trade Plan: {2}, BarDate: {3})", _
                                         oTradePlan.Symbol, oTradePlan.Exchange, oTradePlan.TradePlanBase, dLastBarDate), CLogUtils.enuLogFrequency.Always)
                    CompleteTradePlan(oTradePlan, dLastBarDate, False)
                End If
            Else
                If bPaperBased = True Then
                    ' When no step applied, an open notification is kept only if ProcessConditions
                    ' set a positive loss or profit stop level; otherwise any open notifications
                    ' for the symbol are cleared.
                    If oNotification.LossStopLevel > 0 Or oNotification.ProfitStopLevel > 0 Then
                        moClient.AddOpenNotification(oNotification)
                    Else
                        moClient.ClearOpenNotifications(oTradePlan.AccountName, oTradePlan.Symbol, oTradePlan.Country, oTradePlan.Exchange, oTradePlan.SymbolType)
                    End If
                End If
            End If

            If bAbort = False Then
                ' Saves only when the plan actually changed compared with the entry snapshot.
                If oTradePlan.CompareTo(oOrigTradePlan) <> 0 Then
                    Call UpdateTradePlan(oTradePlan, moClient.Name)
                End If
                ' The guard must be cleared before recursing, or the nested call would exit at
                ' once at the mbPlanInProgress check.
                mbPlanInProgress = False
                ' After an applied step, the next step is evaluated immediately on the same data.
                ' A negative lNextStep also recurses, but the plan is then already completed, so
                ' the nested call returns at the Completed check.
                If bApplied = True And lNextStep <> 0 Then
                    Call ProcessPlan(oTradePlan, oDP, dCurrentClose)
                End If
            Else
                ' An abort finalizes the plan at the current time with True as the last argument,
                ' and skips the save step.
                Call CompleteTradePlan(oTradePlan, Now, True)
            End If
        Finally
            mbPlanInProgress = False
        End Try

    End Sub

End Class
