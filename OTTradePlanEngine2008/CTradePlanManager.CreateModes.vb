' Builds and shows the trade plan setup window for a chart's data series in one of two modes, a
' local one (CreateTradePlanRealMode) and a remote one (CreateTradePlanRemoteMode); either mode
' reuses its window if one is already open. Both paths get symbol information and obtain a
' template from DetermineTemplate, which tries a plan stored in the symbol's strategy file before
' the named default template. They then pick the long or short plan by comparing the entry price
' with the bar close, prepare it with SetupTradePlan and initialize the form. The remaining
' helpers refresh plans on a timer, check Forex symbols against broker settings, cancel orders
' while a shared flag is briefly set, and choose when a plan step may start.
Imports AlbeTix
Imports System.IO
Imports OTUtility2008
Imports OTReportingEngine2008
Imports OTBrokerageUtility2008
Imports OTEditor2008
Imports System.Timers

Partial Public Class CTradePlanManager
    Implements ITradePlanManager
    Implements IOrderEventsNotify
    Implements IPositionEventsNotify
    Implements IOTDataNotifyTicks
    Implements INSAnalyzeNotify

#Region "Dimensions"

#End Region

    ''' <summary>
    ''' Returns True once the window is shown. When the class is disposing, oDP is Nothing, oDP has
    ''' no records, or an existing window is brought forward, the result stays at the Boolean
    ''' default False and sError is left unchanged.
    ''' </summary>
    Private Function CreateTradePlanRealMode(ByVal oDP As CNSDPBase, ByVal nEntryRec As Integer, ByVal dEntryPrice As Double, ByVal nOrderAction As IOrder.enuOrderAction, ByVal bEdit As Boolean, ByVal sProfile As String, ByVal bDragging As Boolean, ByRef sError As String) As Boolean
        Dim oTradePlanTemplate As ITradePlanTemplate
        Dim bLongPlan As Boolean
        Dim oOSupport As IOrderSupport
        Dim colAccountNames As Specialized.StringCollection
        Dim nDefaultQty As Integer
        Dim oSymbol As INSSymbol

        If mbDisposing = True Then Exit Function

        If Not oDP Is Nothing Then
            If oDP.NumRec > 0 Then
                ' Only one local setup window exists at a time, so a second request restores and
                ' raises the open one.
                If Not moTradePlanSetup Is Nothing Then
                    ' Already shown
                    moTradePlanSetup.WindowState = System.Windows.Forms.FormWindowState.Normal
                    moTradePlanSetup.BringToFront()
                Else
                    ' GetSymbolInfo fills oSymbol, and the setup form needs it. Series with no
                    ' symbol record stop here.
                    If Not moOTUtility.GetSymbolInfo(oDP.Symbol, oDP.Country, oSymbol) Then
                        sError = TL("Could not obtain symbol information for the symbol. " & vbCrLf & "Ensure this is not a composite chart or custom symbol of some kind.")
                        CreateTradePlanRealMode = False
                        Exit Function
                    End If
                    oTradePlanTemplate = DetermineTemplate(msDefaultTemplate, sProfile, oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType, oDP.Periodicity, oDP.Compression)
                    If Not oTradePlanTemplate Is Nothing Then
                        goMouse.Busy()
                        ' The Boolean this returns is handed to the setup form as bLongPlan.
                        bLongPlan = oTradePlanTemplate.CopyLongPlan(mcolAllStops, moOTUtility)

                        ' Determine value for entry record...could have been passed-in or may need to be looked-up
                        If dEntryPrice <= 0 Then
                            ' Any entry price of zero or below means none was passed, so the close
                            ' of the entry bar is used.
                            dEntryPrice = oDP.Close(nEntryRec)
                        End If

                        Dim oPlan As ITradePlan

                        ' The long plan is chosen only for a Buy whose entry is at or above the
                        ' tick-rounded close, within 0.00001. For example, if the close rounds to
                        ' 10.00, a Buy at 10.00 gets the long plan and a Buy at 9.99 gets the
                        ' short plan. Every other order action gets the short plan.
                        If nOrderAction = IOrder.enuOrderAction.Buy AndAlso ModMathUtils.CompareDoubles(dEntryPrice, COrderUtils.RoundPrice(oDP.Close(nEntryRec), oDP.TickSize), 0.00001) >= 0 Then
                            oPlan = oTradePlanTemplate.LongPlan
                        Else
                            oPlan = oTradePlanTemplate.ShortPlan
                        End If

                        SetupTradePlan(oPlan, oDP, bDragging, dEntryPrice, nOrderAction)

                        oOSupport = moClient.OrderSupport(oDP.SymbolType)
                        ' TemplateNames fills the list. The plan's own base name is added if it is
                        ' absent, so the form can always show the current plan without a
                        ' duplicate.
                        TemplateNames(colAccountNames)

                        If Not colAccountNames.Contains(oPlan.TradePlanBase) Then
                            colAccountNames.Add(oPlan.TradePlanBase)
                        End If

                        ' The editor is created first because the setup form's Initialize receives
                        ' it.
                        moTradePlanEditor = New frmTradePlanEditor
                        moTradePlanSetup = New frmTradePlanSetup

                        ' Only the final ByRef argument, nDefaultQty, is used here; it becomes the
                        ' form's default quantity.
                        moOTUtility.CurrentOrderDetails(oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType, oDP.Periodicity, oDP.Compression, , , nDefaultQty)
                        moTradePlanEditor.Initialize(oOSupport, mcolAllStops, dEntryPrice, False, moOTUtility.ActiveChartHandle)

                        ' The date passed is that of the last bar (NumRec - 1, zero based), not
                        ' the entry bar.
                        moTradePlanSetup.Initialize(colAccountNames, oOSupport, moOTUtility, moClient.Broker, moTradePlanEditor, oDP, oSymbol, oPlan, dEntryPrice, nDefaultQty, moOTUtility.ActiveChartHandle, oDP.Date(oDP.NumRec - 1), bLongPlan, bEdit, sProfile)
                        ' The busy cursor is cleared before Show so that the visible form does not
                        ' keep it.
                        goMouse.Done()
                        moTradePlanSetup.Show()
                    Else
                        sError = TL("Could not load default trade plan template '%1'. " & vbCrLf & "Go to Edit-->Trade Plans and select a new default template.", msDefaultTemplate)
                        Return False
                    End If
                    Return True
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Unlike the local mode, this path dereferences oDP without checking it and does not check
    ''' mbDisposing, so callers must pass a series that holds nEntryRec. It returns True once a
    ''' window is handled, even if nothing new is shown.
    ''' </summary>
    Private Function CreateTradePlanRemoteMode(ByVal oDP As CNSDPBase, ByVal nEntryRec As Integer, ByVal dEntryPrice As Double, ByVal nOrderAction As IOrder.enuOrderAction, ByVal bEdit As Boolean, ByVal sProfile As String, ByVal bDragging As Boolean, ByRef sError As String) As Boolean
        Dim oTradePlanTemplate As ITradePlanTemplate
        Dim oTradePlan As ITradePlan
        Dim colAccountNames As Specialized.StringCollection
        Dim nDefaultQty As Integer
        Dim oSymbol As INSSymbol
        Dim dDefaultQty As Single
        Dim oTradeSize As CTradeSize
        Dim oParms As CTradeSize.TypeTradeSizeParameters
        Dim oIni As CIni
        Dim oWindow As IWindowInfo

        If Not moTradePlanRemote Is Nothing Then
            ' Already shown
            moTradePlanRemote.WindowState = System.Windows.Forms.FormWindowState.Normal
            moTradePlanRemote.BringToFront()
        Else
            If Not moOTUtility.GetSymbolInfo(oDP.Symbol, oDP.Country, oSymbol) Then
                sError = TL("Could not obtain symbol information for the symbol. " & vbCrLf & "Ensure this is not a composite chart or custom symbol of some kind.")
                CreateTradePlanRemoteMode = False
                Exit Function
            End If

            oTradePlanTemplate = DetermineTemplate(msDefaultTemplate, sProfile, oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType, oDP.Periodicity, oDP.Compression)
            If oTradePlanTemplate Is Nothing Then
                sError = TL("Could not load default trade plan template '%1'. " & vbCrLf & "Go to Edit-->Trade Plans and select a new default template.", msDefaultTemplate)
                Return False
            End If

            ' Determine value for entry record...could have been passed-in or may need to be looked-up
            If dEntryPrice <= 0 Then dEntryPrice = oDP.Close(nEntryRec)

            ' This uses the unrounded close and a double-to-single comparison, whereas the local
            ' mode rounds the close to the tick size first. A Buy exactly at the close still gets
            ' the long plan.
            If nOrderAction = IOrder.enuOrderAction.Buy AndAlso ModMathUtils.CompareDoubleToSingle(dEntryPrice, oDP.Close(nEntryRec), 0.00001) >= 0 Then
                oTradePlan = oTradePlanTemplate.LongPlan
            Else
                oTradePlan = oTradePlanTemplate.ShortPlan
            End If

            TemplateNames(colAccountNames)
            If Not colAccountNames.Contains(oTradePlan.TradePlanBase) Then
                colAccountNames.Add(oTradePlan.TradePlanBase)
            End If

            ' The plan is stamped with the default account and the chart's identity before setup,
            ' so it trades the series it was opened from.
            oTradePlan.AccountName = moClient.DefaultAccount.AccountName
            oTradePlan.Symbol = oDP.Symbol
            oTradePlan.Country = oDP.Country
            oTradePlan.Exchange = oDP.Exchange
            oTradePlan.SymbolType = oDP.SymbolType
            oTradePlan.Periodicity = oDP.Periodicity
            oTradePlan.Compression = oDP.Compression

            ' The window is built only when the plan's first step has at least one condition.
            ' Otherwise the function returns True and no window appears.
            If oTradePlan.NumSteps > 0 AndAlso oTradePlan.Steps(0).NumConditions > 0 Then
                SetupTradePlan(oTradePlan, oDP, bDragging, dEntryPrice, nOrderAction)

                moOTUtility.CurrentOrderDetails(oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType, oDP.Periodicity, oDP.Compression, , , nDefaultQty)

                ' The trade size uses the entry bar's date and price. The account must be set
                ' before the allocation parameters are loaded, because the default quantity
                ' depends on both.
                oTradeSize = New CTradeSize(oSymbol, oDP.Date(nEntryRec), dEntryPrice, nDefaultQty, moClient.OrderSupport(oDP.SymbolType), sProfile)
                oTradeSize.UpdateAccount(moClient.DefaultAccount.AccountName)

                oIni = New CIni(CDBUtils.BrokerageDBPath(), CDBUtils.INITableName())
                ' The parameters come from the "AllocationControl" section of the brokerage INI
                ' table. The INI object is disposed straight after the read.
                oParms = oTradeSize.LoadParameters(oIni, "AllocationControl", oDP)
                oIni.Dispose()
                dDefaultQty = oTradeSize.GetDefaultMethodQuantity(oDP, oParms)

                ' MainWindowDetails fills oWindow. Its bounds are passed on so the remote form can
                ' place itself relative to the main window.
                moOTUtility.MainWindowDetails(oWindow)
                moTradePlanRemote = New frmTradePlanSetupRemote
                moTradePlanRemote.Initialize(colAccountNames, oTradePlan.TradePlanBase, oTradePlan, dDefaultQty, moOTUtility.ActiveChartHandle, oWindow.Left, oWindow.Top, oWindow.Width, oWindow.Height, sProfile)

                ' The chart is refreshed for the plan's symbol before the form is shown.
                moOTUtility.RefreshChart(oTradePlan.Symbol, oTradePlan.Country, oTradePlan.Exchange, oTradePlan.SymbolType)

                moTradePlanRemote.Show()
                moTradePlanRemote.BringToFront()
            End If
            Return True
        End If
    End Function

    ''' <summary>
    ''' Reads "Use Signal Plan" (default True). When it is on, a strategy-based template is tried
    ''' first, and if that gives Nothing the named default template is loaded. The result can still
    ''' be Nothing, which both callers report as an error.
    ''' </summary>
    Private Function DetermineTemplate(ByVal sDefaultTemplate As String, ByVal sProfile As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As ITradePlanTemplate
        Dim oTradePlanTemplate As ITradePlanTemplate = Nothing
        Dim oIni As CIni
        Dim bUseSignal As Boolean

        oIni = New CIni(CDBUtils.BrokerageDBPath(), CDBUtils.INITableName())
        bUseSignal = oIni.LoadData("Trade Plan Settings", "Use Signal Plan", True)
        oIni.Dispose()

        If bUseSignal = True Then
            oTradePlanTemplate = LoadSignalTemplate(sProfile, sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression)
        End If

        If oTradePlanTemplate Is Nothing Then
            oTradePlanTemplate = LoadTemplate(sDefaultTemplate)
        End If

        Return oTradePlanTemplate
    End Function

    ''' <summary>
    ''' Finds a strategy name, either the global best strategy or the symbol's entry in the profile
    ''' database. It then opens that strategy's .ots file and, when the voting tree starts at a
    ''' TradePlans section, builds a template from the binary TradePlanData. Any missing piece makes
    ''' it return Nothing.
    ''' </summary>
    Private Function LoadSignalTemplate(ByVal sProfile As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As ITradePlanTemplate
        Dim oTradePlanTemplate As ITradePlanTemplate = Nothing

        Dim oIni As CIni
        Dim sStartSection As String
        Dim oDB As DAO.Database
        Dim sStrategy As String
        Dim sField As String
        Dim sPrefix As String
        Dim oBReader As BinaryReader = Nothing
        Dim oTPRS As DAO.Recordset
        Dim oDB2 As DAO.Database
        Dim sSQL As String

        If goVote.BestStrategy = "" Then
            ' The column name depends on the period, e.g. the prefix for the chart's periodicity
            ' and compression followed by "Strategy". A profile without that column yields no
            ' strategy.
            sPrefix = CPeriod.FieldPrefix(nPeriodicity, nCompression)
            sField = sPrefix & "Strategy"

            oDB = goDBEngine.OpenDatabase(AppPath() & "\Profiles\" & sProfile & ".otp")
            If DAOFieldExists(oDB, "FocusList_All Strategies", sField) Then
                sSQL = "Select [" & sField & "] From [FocusList_All Strategies] Where [Symbol] = '" & SQLFixup(sSymbol) & "' AND " & _
                       "      [Country] = '" & SQLFixup(sCountry) & "' AND " & _
                       "      [ExchangeName] = '" & SQLFixup(sExchange) & "' AND " & _
                       "      [Type] = " & nSymbolType

                ' Only the first matching row is read, and a Null value becomes an empty string.
                oTPRS = oDB.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenForwardOnly, DAO.RecordsetOptionEnum.dbReadOnly)
                If oTPRS.EOF = False Then
                    sStrategy = ScreenForNull(oTPRS.Fields(sField).Value, "")
                End If
                oTPRS.Close()
            End If
            oDB.Close()
        Else
            sStrategy = goVote.BestStrategy
        End If

        ' With no strategy name the function returns Nothing, which lets DetermineTemplate fall
        ' back to the default template.
        If Not sStrategy Is Nothing AndAlso sStrategy.Length > 0 Then
            ' If the raw name has no file, the cleaned form of the name is tried. If neither
            ' exists, nothing is loaded.
            If File.Exists(AppPath() & "\Strategies\" & sStrategy & ".ots") = False Then
                sStrategy = CUtility.CleanStrategyNameEx(sStrategy)
            End If
            If File.Exists(AppPath() & "\Strategies\" & sStrategy & ".ots") Then
                oIni = New CIni(AppPath() & "\Strategies\" & sStrategy & ".ots", "_VotingTree")
                sStartSection = oIni.LoadData("Start", "Section", "")
                oIni.Dispose()
                ' InStr with text comparison matches "TradePlans" anywhere in the start section
                ' name, ignoring case.
                If InStr(sStartSection, "TradePlans", CompareMethod.Text) > 0 Then
                    oDB2 = goDBEngine.OpenDatabase(AppPath() & "\Strategies\" & sStrategy & ".ots")
                    oTPRS = Nothing
                    ' Finally closes the reader, the recordset and the strategy database even if
                    ' reading or FromBinary throws.
                    Try
                        sSQL = "Select * From [" & sStartSection & "_Data]"
                        oTPRS = oDB2.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)
                        If oTPRS.EOF = False Then
                            oBReader = CDBUtils.ReadBinaryData(oTPRS.Fields("TradePlanData"))
                        End If

                        If Not oBReader Is Nothing Then
                            oTradePlanTemplate = New CTradePlanTemplate
                            ' NOTE: currently we don't initialize any stops within a signal...this was
                            ' done with an expectation that this could happen later (but has not happened
                            ' yet). Instead, we're just adding redudant parms into the binary data...i.e.,
                            ' symbol, periodicity, etc. because the loading code is expecting it..
                            oTradePlanTemplate.FromBinary("", "", "", "", -1, 255, 0, mcolAllStops, moOTUtility, oBReader)
                            ' Just give the strategy name as a way to uniquely identify the explicit source of the
                            ' signal.
                            oTradePlanTemplate.LongPlan.TradePlanBase = "Signal:" & sStrategy
                            oTradePlanTemplate.ShortPlan.TradePlanBase = "Signal:" & sStrategy
                        End If
                    Finally
                        If Not oBReader Is Nothing Then oBReader.Close()
                        If Not oTPRS Is Nothing Then oTPRS.Close()
                        oDB2.Close()
                    End Try
                End If
            End If
        End If
        Return oTradePlanTemplate
    End Function

    ''' <summary>
    ''' Skips work once disposal has begun, and otherwise brings plans up to date on each timer
    ''' tick.
    ''' </summary>
    Private Sub moUpdateDBTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles moUpdateDBTimer.Elapsed
        Dim sNativeStack As String

        sNativeStack = String.Empty

        Try
            If mbDisposing Then
                ' Looks like we're shutting down
                Return
            End If

            EnsurePlansAreUpdated()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Every non-Forex symbol passes. A Forex symbol must parse, and its spot/forward code is
    ''' checked before its contributor, so a symbol wrong in both reports the spot code error.
    ''' nError and sError are reset first, so callers see None and an empty string on success.
    ''' </summary>
    Private Function ValidateSymbol(ByVal oTradePlan As ITradePlan, ByVal oClient As IBrokerClient, ByRef nError As ITradePlan.enuValidationError, ByRef sError As String) As Boolean
        Dim sMainSymbol As String
        Dim sAlternateSymbol As String
        Dim sBroker As String
        Dim sContributor As String

        nError = ITradePlan.enuValidationError.None
        sError = ""

        If oTradePlan.SymbolType <> enuSymbolType.Forex Then Return True

        If moVendorUtils.ParseForexSymbol(oTradePlan.Symbol, sMainSymbol, sAlternateSymbol, sContributor, sBroker) = False Then
            nError = ITradePlan.enuValidationError.ForexSymbol
            sError = TL("Invalid Forex symbol.")
            Return False
        End If

        ' Blank parts count as "Default". The comparisons ignore case, so a symbol without a
        ' broker part passes when the client's spot code is "default".
        If sBroker = "" Then sBroker = "Default"
        If sContributor = "" Then sContributor = "Default"

        If String.Compare(sBroker, oClient.ForexSpotCode, True) <> 0 Then
            nError = ITradePlan.enuValidationError.ForexSymbol
            sError = TL("You can't trade this Spot/Forward rate code. Please use the Spot/Forward rate code that is specified in the broker settings (%1)", oClient.ForexSpotCode)
            Return False
        ElseIf String.Compare(sContributor, oClient.ForexContributor, True) <> 0 Then
            nError = ITradePlan.enuValidationError.ForexSymbol
            sError = TL("You can't trade this Forex contributor. Please use the Forex contributor that is specified in the broker settings (%1)", oClient.ForexContributor)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' mbKeepTradeCondition holds the caller's choice only while the client cancels. Finally resets
    ''' it to False even if the cancel throws, so it never stays set for later calls.
    ''' </summary>
    Private Function CancelAllOrders(ByVal bKeepTradeCondition As Boolean, ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByRef sError As String) As Boolean
        Try
            mbKeepTradeCondition = bKeepTradeCondition
            Return moClient.CancelAllOrders(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, sError)
        Finally
            mbKeepTradeCondition = False
        End Try
    End Function

    ''' <summary>
    ''' Returns the date from which a plan step may begin processing.
    ''' </summary>
    Private Function DetermineStepStartDate(ByVal oTradePeriod As INSTradePeriodPC, ByVal dDataEndDate As Date) As Date
        Dim dTimeStamp As Date

        dTimeStamp = Now
        ' In simulation the last data date is used as it is.
        If moOTUtility.SimMode Then
            ' In sim mode, don't start procesisng until the last record in the set of DPs...index is zero based
            Return dDataEndDate
        ElseIf oTradePeriod.Periodicity >= enuPeriodicity.Daily Then
            ' As a convenience to the user, we shouldn't trigger a bar until it completes. This way
            ' we're using a "partial" baryet in case the user performed some finer grain
            ' backtesting that spawned a trade.
            If dTimeStamp >= oTradePeriod.MakeCloseDate(dDataEndDate).AddMinutes(15) Then
                Return oTradePeriod.NextTradeDate(dDataEndDate)
            Else
                Return dDataEndDate
            End If
        Else
            ' Intraday periodicities always start at the last data date.
            Return dDataEndDate
        End If
    End Function
End Class
