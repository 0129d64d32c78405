' Manages trade plans for one broker client, loading them from the brokerage database and creating
' new ones from chart data. Initialize reads INI options, builds the stop collection and, only
' when a client is supplied, subscribes to order and position events, reloads plans through
' InitTradePlans and starts the update timer. InitTradePlans caches each stored active plan whose
' symbol still has an open order or position, deletes the rest, and registers for ticks per cached
' symbol. CreateTradePlan checks the cache for an existing plan, then either starts a template
' plan automatically or hands off to remote-mode or real-mode creation. Dispose undoes this setup,
' stopping the timer first, and releases every reference.
Option Explicit On

Imports System.IO

Imports AlbeTix
Imports AlbeTix.modLocalize
Imports OTBrokerageUtility2008
Imports OTBrokerageUtility2008.CDBUtils
Imports OTBrokerageUtility2008.COrderUtils
Imports OTBrokerageUtility2008.CLogUtils
Imports OTTradePlanEngine2008.CVBAUtils

Imports OTUtility2008.modDBUtils
Imports OTUtility2008.modMathUtils

Imports dao

#Region " CTradePlanManager "
Partial Public Class CTradePlanManager
	Implements ITradePlanManager
	Implements IOrderEventsNotify
	Implements IPositionEventsNotify
	Implements IOTDataNotifyTicks
	Implements INSAnalyzeNotify
       Implements IDisposable

#Region " Member Variables "

       ''' <summary>
       ''' Section name used in two places: with the brokerage database INI for the override flag in
       ''' Initialize, and with the profile INI for the auto-enter option in CreateTradePlan.
       ''' </summary>
       Friend Const INI_SECTION_OPTIONS As String = "Brokerage Options"
       Private Const INI_SECTION_TRADEPLANS As String = "TradePlans"
       Private Const INI_ITEM_STOP_MARKET_CONVERT As String = "Convert to Stop Market"
       Private Const INI_ITEM_AUTO_ENTER As String = "Auto Enter Trade"
       ''' <summary>
       ''' The value under this key is loaded into msDefaultTemplate and passed to DetermineTemplate
       ''' when a plan is entered automatically.
       ''' </summary>
       Private Const INI_ITEM_DEFAULT_PLAN As String = "DefaultPlan"

       Private Const INI_ITEM_ORDER_CONVERT As String = "Order Conversion"
       Private Const INI_ITEM_CONVERT_QUERY As String = "Ask for Order conversion"

       Private Const INI_ITEM_IGNORE_PAPER_WARNINGS As String = "Ignore Paper Broker Warnings"

       ''' <summary>
       ''' Milliseconds, since System.Timers.Timer takes its interval in milliseconds, so
       ''' moUpdateDBTimer elapses twice a second.
       ''' </summary>
       Private Const UPDATE_DB_INTERVAL As Integer = 500

       Private Const TRADE_PLAN_TABLE As String = "TradePlans"
       Private Const TEMPLATES_TABLE As String = "Templates"

       Private moClient As IBrokerClient
       Private moDataManager As IDataManager
       Private moAnalyzeManager As IAnalyzeManager
       Private moFulcrumManager As IFulcrumManager
       Private moOTUtility As IOTUtility
       ''' <summary>
       ''' Holds plans keyed by symbol, country, exchange and symbol type; CreateTradePlan allows
       ''' only one active plan per key. It is created only when Initialize receives a client.
       ''' </summary>
       Private moActiveCache As CTradePlanCache

       Private moBrokerageDB As Database

       ''' <summary>
       ''' Filled by UpdateSDKCollections before any plan is loaded, and handed to each
       ''' CTradePlan.FromBinary call.
       ''' </summary>
       Private mcolAllStops As SortedList

       Private WithEvents moTradePlanSetup As frmTradePlanSetup
       Private WithEvents moTradePlanRemote As frmTradePlanSetupRemote
       Private WithEvents moTradePlanEditor As frmTradePlanEditor
       Private WithEvents moTemplateManager As frmTemplateManager
       Private WithEvents moTemplateEditor As frmTemplateEditor

       ''' <summary>
       ''' Set at the very start of Dispose; CreateTradePlan returns False immediately while it is
       ''' set.
       ''' </summary>
       Private mbDisposing As Boolean
       Private mbKeepTradeCondition As Boolean

       Private msDefaultTemplate As String
       Private mbOverrideBrokerStopRequirement As Boolean

       ''' <summary>
       ''' These two handles go to AdviseOrderEvents and AdvisePositionEvents in Initialize, and the
       ''' same values are passed back to the Unadvise calls in Dispose.
       ''' </summary>
       Private msOrderHandle As String
       Private msPositionHandle As String

       Private moOTWeb As COTWeb

       Private WithEvents moUpdateDBTimer As System.Timers.Timer

       ''' <summary>
       ''' Values are IOTGraph plots; Dispose calls Terminate on each one before dropping the list.
       ''' </summary>
       Private mcolTradePlanPlots As SortedList

       Private moVendorUtils As CVendorUtils

#End Region
       Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
           ' Raised before anything is released, so a CreateTradePlan call during teardown returns
           ' at once instead of touching fields being cleared.
           mbDisposing = True

           ' The timer is stopped and released before plans are flushed and fields are set to
           ' Nothing, so it does not keep elapsing against a half-disposed object.
           If Not moUpdateDBTimer Is Nothing Then
               moUpdateDBTimer.Stop()
               moUpdateDBTimer.Close()
               moUpdateDBTimer.Dispose()
               moUpdateDBTimer = Nothing
           End If

           'Make sure we are not editing a plan before closing
           EnsurePlansAreUpdated()

           'Clear objects...
           Dim oPlan As IOTGraph
           ' Each plot is terminated explicitly; simply dropping the list would not end them.
           If Not mcolTradePlanPlots Is Nothing Then
               For Each oPlan In mcolTradePlanPlots.Values
                   oPlan.Terminate()
               Next
               mcolTradePlanPlots = Nothing
           End If

           If Not moFulcrumManager Is Nothing Then
               moFulcrumManager.Dispose()
               moFulcrumManager = Nothing
           End If

           'Close all windows...
           If Not moTradePlanSetup Is Nothing Then
               moTradePlanSetup.Close()
               moTradePlanSetup = Nothing
           End If
           If Not moTradePlanRemote Is Nothing Then
               moTradePlanRemote.Close()
               moTradePlanRemote = Nothing
           End If
           If Not moTradePlanEditor Is Nothing Then
               ' The editor and template windows are ended with Shutdown, while the two setup
               ' forms above are closed with Close.
               moTradePlanEditor.Shutdown()
               moTradePlanEditor = Nothing
           End If
           If Not moTemplateManager Is Nothing Then
               moTemplateManager.Shutdown()
               moTemplateManager = Nothing
           End If
           If Not moTemplateEditor Is Nothing Then
               moTemplateEditor.Shutdown()
               moTemplateEditor = Nothing
           End If

           ' Removes the tick and analysis subscriptions that InitTradePlans registered.
           If Not moDataManager Is Nothing Then
               moDataManager.RemoveNotifyTicks(Me)
           End If

           If Not moAnalyzeManager Is Nothing Then
               moAnalyzeManager.UnNotify(Me)
           End If

           ' Unadvises using the handles from Initialize; both calls are skipped when no client
           ' was ever supplied.
           If Not moClient Is Nothing Then
               moClient.UnadviseOrderEvents(msOrderHandle)
               moClient.UnadvisePositionEvents(msPositionHandle)
           End If

           If Not moOTWeb Is Nothing Then
               moOTWeb.Dispose()
               moOTWeb = Nothing
           End If

           If Not moVendorUtils Is Nothing Then
               moVendorUtils.Dispose()
               moVendorUtils = Nothing
           End If

           moActiveCache = Nothing
           moClient = Nothing
           moDataManager = Nothing
           moAnalyzeManager = Nothing
           moOTUtility = Nothing
           moBrokerageDB = Nothing
           mcolAllStops = Nothing

           ' Dispose already did the cleanup, so the finalizer is not needed.
           GC.SuppressFinalize(Me)
       End Sub
       ''' <summary>
       ''' Without a client, only the collaborators, INI options, template directory and stop
       ''' collection are set up. The fulcrum manager, plan cache, event subscriptions, plan loading
       ''' and timer all depend on oClient not being Nothing.
       ''' </summary>
       Private Sub Initialize(ByVal oClient As IBrokerClient, ByVal oDataManager As IDataManager, ByVal oAnalyzeManager As IAnalyzeManager, ByVal oOTUtility As IOTUtility, ByVal oBrokerageDB As Database)
           Dim oIni As New OTUtility2008.CIni(CDBUtils.BrokerageDBPath(), INITableName())
           Dim oTradePlansDirectory As New DirectoryInfo(CTradePlanUtils.TemplatePath)

           mcolAllStops = New SortedList()
           mcolTradePlanPlots = New SortedList()

           moClient = oClient
           moDataManager = oDataManager
           moAnalyzeManager = oAnalyzeManager
           moOTUtility = oOTUtility
           moBrokerageDB = oBrokerageDB

           If Not moClient Is Nothing Then
               moFulcrumManager = New CFulcrumManager(moClient, Me, moOTUtility, moDataManager, moAnalyzeManager, CDBUtils.BrokerageDBPath())
           End If

           '*******************************************************
           'Load default ini options
           msDefaultTemplate = oIni.LoadData(INI_SECTION_TRADEPLANS, INI_ITEM_DEFAULT_PLAN, "")
           ' Read from the brokerage database INI rather than a profile; it defaults to False when
           ' the key is absent.
           mbOverrideBrokerStopRequirement = oIni.LoadData(INI_SECTION_OPTIONS, "OmniPilotOverrideRequirements", False)
           oIni.Dispose()
           ' Creates the template folder if it is missing.
           If Not oTradePlansDirectory.Exists Then oTradePlansDirectory.Create()
           '*******************************************************

           'Collection of stops from NeoTicker (id to stop type)
           UpdateSDKCollections()

           'Only if we have a valid client
           If Not moClient Is Nothing Then
               'Broker Order Cache
               moActiveCache = New CTradePlanCache()

               ' Order and position events are advised before InitTradePlans loads plans into the
               ' cache, and the timer is started only after loading has finished.
               moClient.AdviseOrderEvents(Me, msOrderHandle)
               moClient.AdvisePositionEvents(Me, msPositionHandle)

               InitTradePlans()

               moUpdateDBTimer = New System.Timers.Timer(UPDATE_DB_INTERVAL)
               moUpdateDBTimer.Start()
           End If
       End Sub

#Region " Trade Plan Initialization "
       Private Sub InitTradePlans()
           Dim bHasOpenOrder As Boolean
           Dim bHasOpenPosition As Boolean

           Dim sSQL As String

           Dim nPeriodicity As enuPeriodicity
           Dim nSymbolType As enuSymbolType
           Dim nCompression As Short

           Dim sAccountName As String
           Dim sSymbol As String
           Dim sCountry As String
           Dim sExchange As String

           Dim sTradePlanName As String

           Dim dbRS As Recordset

           Dim oOrder As IOrder
           Dim oPosition As IPosition = Nothing

           Dim oBR As BinaryReader

           Dim oTradePlan As ITradePlan
           Dim oProcess As IOTProcessStatus

           oProcess = goProcess
           ' Progress text shown during loading; it is cleared at the end of the method.
           oProcess.ProcessMajor = TL("Initializing Trade Plans for '%1'", moClient.Name)

           ' The general tick registration comes first; each plan that is loaded then adds its own
           ' symbol through NotifyTicks.
           Call moDataManager.AddNotifyTicks(Me)

           ' Selects only active plans for this client's brokerage. The name goes through SQLFixup
           ' because it is concatenated into the SQL text.
           sSQL = "Select [AccountName], [Symbol], [Country], [Exchange], [SymbolType], " & _
                                       "       [Periodicity], [Compression], [TradePlanData] " & _
                               "From [TradePlans] " & _
                               "Where [TradePlans].[Brokerage] = '" & SQLFixup(moClient.Name) & "' AND " & _
                                       "      [TradePlans].[Active] = True"

           ' A dynaset is opened so orphaned rows can be deleted in place while the loop walks the
           ' recordset.
           dbRS = moBrokerageDB.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)

           Do While Not dbRS.EOF
               sAccountName = CStr(dbRS.Fields("AccountName").Value)
               sSymbol = CStr(dbRS.Fields("Symbol").Value)
               sCountry = CStr(dbRS.Fields("Country").Value)
               sExchange = CStr(dbRS.Fields("Exchange").Value)
               nSymbolType = CType(dbRS.Fields("SymbolType").Value, enuSymbolType)
               nPeriodicity = CType(dbRS.Fields("Periodicity").Value, enuPeriodicity)
               nCompression = CShort(dbRS.Fields("Compression").Value)

               ' Positions are matched on the same five-part key as the table row: account,
               ' symbol, country, exchange and symbol type.
               If moClient.OpenPositionCollection.ContainsPosition(sAccountName, sSymbol, sCountry, sExchange, nSymbolType) Then
                   oPosition = moClient.OpenPositionCollection.Position(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)
               End If

               bHasOpenOrder = moClient.OpenOrderCollection.ContainsOrderEx(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)
               ' A position counts as open if any of its aggregate, closeable, pending buy or
               ' pending sell quantities is nonzero. For example, aggregate 0 with pending buy 100
               ' still keeps the plan.
               bHasOpenPosition = Not oPosition Is Nothing AndAlso Not (oPosition.AggregateQuantity = 0 And oPosition.CloseableQuantity = 0 And oPosition.PendingBuyQuantity = 0 And oPosition.PendingSellQuantity = 0)

               If bHasOpenOrder = True Or bHasOpenPosition = True Then
                   ' If ReadBinaryData returns Nothing, the row is neither cached nor deleted and
                   ' simply remains in the table.
                   oBR = ReadBinaryData(dbRS.Fields("TradePlanData"))

                   If Not oBR Is Nothing Then
                       oTradePlan = New CTradePlan()
                       ' The plan is rebuilt from the row's key fields, periodicity and
                       ' compression plus the shared stop collection.
                       Call oTradePlan.FromBinary(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, mcolAllStops, moOTUtility, oBR)
                       oBR.Close()

                       ' A compile failure only shows a message; the plan is still cached and
                       ' registered for ticks.
                       If Not CompilePlan(moOTUtility.Mode, oTradePlan, sTradePlanName) Then
                           MsgBox(TL("A compiler error was encountered with your VBA Script: '%1'", sTradePlanName), MsgBoxStyle.Information, TL("VBA Compiler Error"))
                       End If

                       CType(moActiveCache, CTradePlanCache).Add(sSymbol, sCountry, sExchange, nSymbolType, oTradePlan)

                       Call moDataManager.NotifyTicks(sSymbol, sCountry, sExchange, nSymbolType, Me)
                   End If
               Else
                   ' Logs a snapshot of every open position and order so the reason for the
                   ' deletion can be checked later.
                   Call LogIt(String.Format("------------------------------------"), CLogUtils.enuLogFrequency.Normal)
                   Call LogIt(String.Format("{0}, {1}: Trade Plan deleted as there is no existing position or open order!", sSymbol, sExchange), CLogUtils.enuLogFrequency.Normal)
                   Call LogIt(String.Format("The current open positions are:"), CLogUtils.enuLogFrequency.Normal)
                   ' This loop reuses oPosition, which is one reason it is reset after each row.
                   For Each oPosition In moClient.OpenPositionCollection.Positions
                       Call LogIt(String.Format("'{0}','{1}','{2}','{3}',{4}", oPosition.AccountName, oPosition.Symbol, oPosition.Country, oPosition.Exchange, oPosition.SymbolType), CLogUtils.enuLogFrequency.Normal)
                   Next
                   Call LogIt(String.Format("The current open orders are:"), CLogUtils.enuLogFrequency.Normal)
                   For Each oOrder In moClient.OpenOrderCollection.Orders
                       Call LogIt(String.Format("'{0}','{1}','{2}','{3}',{4}", oOrder.AccountName, oOrder.Symbol, oOrder.Country, oOrder.Exchange, oOrder.SymbolType), CLogUtils.enuLogFrequency.Normal)
                   Next
                   Call LogIt(String.Format("------------------------------------"), CLogUtils.enuLogFrequency.Normal)

                   'Orphaned trade plan - delete...
                   dbRS.Delete()
               End If

               ' Clearing these prevents the next row from seeing the previous row's position when
               ' that row has no position of its own.
               oPosition = Nothing
               bHasOpenOrder = False
               dbRS.MoveNext()
           Loop

           dbRS.Close()

           ' After the loop, all inactive plans for this brokerage are purged in one statement.
           sSQL = "Delete From [TradePlans] " & _
                  "Where [Brokerage] = '" & SQLFixup(moClient.Name) & "' AND " & _
                        "      [Active] = False"

           moBrokerageDB.Execute(sSQL)

           Call moAnalyzeManager.Notify(Me)

           'Synch all connected trade plans
           Call SynchTradePlans()

           ' Clears the progress text set at the start.
           goProcess.ProcessMajor = ""
       End Sub
#End Region

       ''' <summary>
       ''' Returns True only when an automatic entry starts a plan; otherwise it returns the
       ''' remote-mode or real-mode result. It returns False with no sError when disposing, when oDP
       ''' is missing or has no records, when symbol info cannot be found, or when no template is
       ''' determined. sError is set when an active plan already exists or the auto-entry quantity
       ''' is not positive.
       ''' </summary>
       Private Function CreateTradePlan(ByVal oDP As CNSDPBase, ByVal nEntryRec As Integer, ByVal dEntryPrice As Double, ByVal nOrderAction As IOrder.enuOrderAction, ByVal bEdit As Boolean, ByVal sProfile As String, ByVal bDragging As Boolean, ByRef sError As String) As Boolean Implements ITradePlanManager.CreateTradePlan
           'BTO - Buy to Open
           'STO - Short to Open

           Dim bAutoEnterTrade As Boolean

           Dim rQuantity As Single
           Dim oICalc As OTUtility2008.CIni
           Dim oSymbolInfo As AlbeTix.INSSymbol
           Dim oTPT As ITradePlanTemplate
           Dim oTP As ITradePlan

           If mbDisposing Then Exit Function

           If oDP Is Nothing Then Exit Function
           If oDP.NumRec <= 0 Then Exit Function

           ' Snaps the entry price to the tick size; the close used in later comparisons is
           ' rounded the same way.
           dEntryPrice = RoundPrice(dEntryPrice, oDP.TickSize)

           ' When dragging, the profile is not read, so bAutoEnterTrade stays False and the call
           ' always takes the manual path.
           If bDragging = False Then
               oICalc = New OTUtility2008.CIni(CDBUtils.ProfileDBPath(sProfile), INITableName)
               bAutoEnterTrade = oICalc.LoadData(INI_SECTION_OPTIONS, INI_ITEM_AUTO_ENTER, False)

               'Get default quantity...
               If bAutoEnterTrade = True Then
                   If moOTUtility.GetSymbolInfo(oDP.Symbol, oDP.Country, oSymbolInfo) = False Then
                       oICalc.Dispose()
                       Exit Function
                   End If

                   Dim nQuantityType As Integer

                   ' Called to fill nQuantityType, which then selects how CTradeSize computes the
                   ' default quantity.
                   Call moOTUtility.CurrentOrderDetails(oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType, oDP.Periodicity, oDP.Compression, Date.MinValue, Date.MinValue, nQuantityType, Nothing, 0.0F)

                   ' The size is based on the entry bar's date, the entry price, the client's
                   ' order support for this symbol type and the client's default account.
                   Dim oSize As New CTradeSize(oSymbolInfo, oDP.Date(nEntryRec), dEntryPrice, nQuantityType, moClient.OrderSupport(oDP.SymbolType), sProfile)
                   oSize.UpdateAccount(moClient.DefaultAccount.AccountName)

                   Dim oParms As CTradeSize.TypeTradeSizeParameters
                   oParms = oSize.LoadParameters(oICalc, "AllocationControl", oDP)

                   rQuantity = oSize.GetDefaultMethodQuantity(oDP, oParms)
               End If

               oICalc.Dispose()
           End If

           'Verify that a trade plan is not already in place
           If moActiveCache.Contains(oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType) Then
               oTP = moActiveCache.GetPlan(oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType)

               'Cannot start new trade plan as really means it didn't complete...
               If oTP.Active Then
                   sError = TL("An active plan already exists for symbol '%1'.", oDP.Symbol)
                   Exit Function
               Else
                   moActiveCache.Remove(oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType)
               End If
           End If

           'Automatically enter the trade
           If bAutoEnterTrade = True Then
               'Using automatic entry...
               If rQuantity > 0 Then
                   'Determine trade plan template
                   oTPT = DetermineTemplate(msDefaultTemplate, sProfile, oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType, oDP.Periodicity, oDP.Compression)
                   ' If no template is found, nothing is started and the function falls through to
                   ' return False.
                   If Not oTPT Is Nothing Then
                       ' A missing or non-positive entry price falls back to the entry bar's
                       ' close, rounded to the tick size.
                       If dEntryPrice <= 0 Then
                           dEntryPrice = RoundPrice(oDP.Close(nEntryRec), oDP.TickSize)
                       End If

                       ' The long plan is chosen only for a Buy whose entry is at or above the
                       ' rounded close, within a 0.00001 tolerance. For example, with a close of
                       ' 100.25, a Buy at 100.50 gets the long plan, a Buy at 100.00 gets the
                       ' short plan, and any non-Buy action gets the short plan.
                       If nOrderAction = IOrder.enuOrderAction.Buy AndAlso CompareDoubles(dEntryPrice, RoundPrice(oDP.Close(nEntryRec), oDP.TickSize), 0.00001) >= 0 Then
                           oTP = oTPT.LongPlan
                       Else
                           oTP = oTPT.ShortPlan
                       End If

                       Call SetupTradePlan(oTP, oDP, bDragging, dEntryPrice, nOrderAction)

                       ' The quantity is assigned after SetupTradePlan and before the plan is
                       ' started.
                       oTP.InitialQuantity = rQuantity

                       Call StartTradePlan(oTP)
                       Return True
                   End If
               Else
                   sError = TL("The quantity is invalid for trading automatically.  Please setup your trade plan calculator.")
                   Exit Function
               End If
           Else
               ' Remote mode uses its own creation path; every other mode goes to the real-mode
               ' path.
               If moOTUtility.Mode = enuMode.Remote Then
                   'Manual trading paper trading...
                   Return CreateTradePlanRemoteMode(oDP, nEntryRec, dEntryPrice, nOrderAction, bEdit, sProfile, bDragging, sError)
               Else
                   'Manual trading...
                   Return CreateTradePlanRealMode(oDP, nEntryRec, dEntryPrice, nOrderAction, bEdit, sProfile, bDragging, sError)
               End If
           End If
       End Function

   End Class
#End Region
