Imports Xunit
Imports AlbeTix
Imports OTTradePlanEngine2008
Imports System.Windows.Forms

''' <summary>
''' Round-trips templates through ToBinary and FromBinary. TwoStepPlan also supplies the plans the
''' engine tests below trade.
''' </summary>
Public Class TradePlanTemplateTests

    ''' <summary>A long plan: step 1 (flat) buys 100% at a limit and goes to step 2; step 2 (holding 100%) sells all on a stop and ends.</summary>
    Friend Shared Function TwoStepPlan() As ITradePlan
        ' Step 0 enters with a good-till-cancelled limit buy 0.5 points below the close. Step 1
        ' exits with a stop 2 points below the entry, flagged UseOutOfSession.
        Dim oPlan As ITradePlan = New CTradePlan
        Dim oEntry As ITradeStep = New CTradeStep
        Dim oExit As ITradeStep = New CTradeStep
        Dim oBuy As ITradeCondition = New CTradeCondition
        oBuy.ConditionType = ITradeCondition.enuConditionType.Enter
        oBuy.OrderAction = IOrder.enuOrderAction.enuBuy
        oBuy.OrderType = IOrder.enuOrderType.enuLimit
        oBuy.OrderTIF = IOrder.enuTimeInForce.enuGTC
        oBuy.LimitOffset = 0.5
        oBuy.LimitOffsetUnit = IOrder.enuOffsetUnit.enuOffsetUnitPoints
        oBuy.LimitOffsetDirection = IOrder.enuOffsetDirection.enuBelowClose
        oBuy.QuantityPercent = 100
        ' NextStep is a zero-based step index: 1 is oExit, the second step added. The engine test
        ' sees CurrentStep 1 once this buy fills.
        oBuy.NextStep = 1
        Dim oSell As ITradeCondition = New CTradeCondition
        oSell.ConditionType = ITradeCondition.enuConditionType.Enter
        oSell.OrderAction = IOrder.enuOrderAction.enuSell
        oSell.OrderType = IOrder.enuOrderType.enuStopMarket
        oSell.OrderTIF = IOrder.enuTimeInForce.enuGTC
        oSell.StopOffset = 2
        oSell.StopOffsetUnit = IOrder.enuOffsetUnit.enuOffsetUnitPoints
        oSell.StopOffsetDirection = IOrder.enuOffsetDirection.enuBelowEntry
        oSell.QuantityPercent = 100
        ' In the engine tests, a fill of this stop leaves no active plan, so 0 here ends the plan
        ' rather than going back to the entry step.
        oSell.NextStep = 0
        oSell.UseOutOfSession = True
        oEntry.IsLong = True
        oEntry.AddCondition(oBuy)
        oExit.IsLong = True
        ' Only the exit step sets its own QuantityPercent (100, the whole position). The entry
        ' step keeps its default.
        oExit.QuantityPercent = 100
        oExit.AddCondition(oSell)
        oPlan.AddTradeStep(oEntry)
        oPlan.AddTradeStep(oExit)
        ' When CreateTradePlanAuto is given quantity 0, the entry order takes this
        ' InitialQuantity, so it is for 100.
        oPlan.InitialQuantity = 100
        oPlan.TradePlanBase = "Swing"
        Return oPlan
    End Function

    <Fact>
    Public Sub TemplateSavedAndLoadedBackIsTheSame()
        Dim oTemplate As ITradePlanTemplate = New CTradePlanTemplate
        oTemplate.TemplateName = "Swing"
        oTemplate.LongPlan = TwoStepPlan()
        oTemplate.ShortPlan = TwoStepPlan()
        Dim oStream As New IO.MemoryStream
        oTemplate.ToBinary(New IO.BinaryWriter(oStream))
        ' Rewound so FromBinary reads from the first byte ToBinary wrote.
        oStream.Position = 0

        Dim oLoaded As ITradePlanTemplate = New CTradePlanTemplate
        ' All context arguments are empty, zero or Undefined. Only the reader carries data in this
        ' round trip.
        oLoaded.FromBinary("", "", "", "", enuSymbolType.Undefined, enuPeriodicity.Undefined, 0, New SortedList, Nothing, New IO.BinaryReader(oStream))

        ' The reader stops exactly at the stream's end, so FromBinary consumes every byte ToBinary
        ' wrote, no more and no fewer.
        Assert.Equal(oStream.Length, oStream.Position)
        Dim oSaved As New IO.MemoryStream
        oLoaded.ToBinary(New IO.BinaryWriter(oSaved))
        ' Writing the loaded template again gives identical bytes, so nothing is lost or changed
        ' on load. The asserts after spot-check the stop exit and the entry's next-step index.
        Assert.Equal(oStream.ToArray(), oSaved.ToArray())
        Dim oSell As ITradeCondition = oLoaded.LongPlan.Steps(1).Conditions(0)
        Assert.Equal(IOrder.enuOrderType.enuStopMarket, oSell.OrderType)
        Assert.Equal(2.0, oSell.StopOffset)
        Assert.True(oSell.UseOutOfSession)
        Assert.Equal(1, oLoaded.LongPlan.Steps(0).Conditions(0).NextStep)
    End Sub

    ''' <summary>A step that holds a condition row whose type was never chosen is saved without it, and the template loads back whole.</summary>
    <Fact>
    Public Sub StepWithAnUnsetConditionSavesAndLoadsBack()
        Dim oTemplate As ITradePlanTemplate = New CTradePlanTemplate
        oTemplate.TemplateName = "Unset"
        oTemplate.LongPlan = TwoStepPlan()
        ' A fresh CTradeCondition with no type chosen, appended after the limit buy in the long
        ' plan's first step.
        oTemplate.LongPlan.Steps(0).AddCondition(New CTradeCondition)
        oTemplate.ShortPlan = TwoStepPlan()
        Dim oStream As New IO.MemoryStream
        oTemplate.ToBinary(New IO.BinaryWriter(oStream))
        oStream.Position = 0

        Dim oLoaded As ITradePlanTemplate = New CTradePlanTemplate
        oLoaded.FromBinary("", "", "", "", enuSymbolType.Undefined, enuPeriodicity.Undefined, 0, New SortedList, Nothing, New IO.BinaryReader(oStream))

        ' The whole stream is still consumed even though the saved template held an unset
        ' condition.
        Assert.Equal(oStream.Length, oStream.Position)
        ' Only the limit buy comes back: the unset condition was dropped on save.
        Assert.Equal(1, oLoaded.LongPlan.Steps(0).NumConditions)
        ' Both plans' second steps still read their 2-point stop, so dropping the condition did
        ' not shift anything written after it.
        Assert.Equal(2.0, oLoaded.LongPlan.Steps(1).Conditions(0).StopOffset)
        Assert.Equal(2.0, oLoaded.ShortPlan.Steps(1).Conditions(0).StopOffset)
    End Sub

End Class

''' <summary>The engine with the paper broker, on bars and ticks of one symbol.</summary>
Public Class TradePlanEngineTests
    Implements IDisposable

    ''' <summary>
    ''' The paper broker's database beside the program. The constructor deletes it and rebuilds its
    ''' tables, so each test starts with no orders, positions or plans.
    ''' </summary>
    Private ReadOnly msBrokerage As String = IO.Path.Combine(OTUtility2008.modAppUtils.AppPath(), "Brokerage", "Brokerage.otd")
    Private ReadOnly moDB As dao.Database
    Private ReadOnly moBars As New CTestBars
    Private ReadOnly moClient As IBrokerClient
    Private ReadOnly moUtility As IOTUtility

    Public Sub New()
        AlbeTix.modOTError.InitError(IO.Path.GetTempPath(), "TradePlanEngineTests.log")
        OTUtility2008.modUtility.VerifyDBEngine()
        ' The global process and mouse services are fakes whose every member returns Nothing.
        AlbeTix.modMain.goProcess = CFake.Make(Of IOTProcessStatus)(Function(s, a) Nothing)
        AlbeTix.modMain.goMouse = CFake.Make(Of INSMouse)(Function(s, a) Nothing)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(msBrokerage))
        If IO.File.Exists(msBrokerage) Then IO.File.Delete(msBrokerage)
        ' The tables created next (the order counter, accounts, orders, confirmations, positions
        ' and trade plans) are the ones the paper client reads and writes.
        moDB = New dao.DBEngine().CreateDatabase(msBrokerage, ";LANGID=0x0409;CP=1252;COUNTRY=0")
        moDB.Execute("CREATE TABLE [LastNums] ([OrderNumber] LONG)")
        moDB.Execute("INSERT INTO [LastNums] ([OrderNumber]) VALUES (1)")
        moDB.Execute("CREATE TABLE [Accounts] ([Brokerage] TEXT(255), [AccountNumber] TEXT(255), [AccountData] LONGBINARY)")
        For Each sTable As String In {"OpenOrders", "HistoricalOrders", "OpenConfirmations", "HistoricalConfirmations"}
            moDB.Execute("CREATE TABLE [" & sTable & "] ([Brokerage] TEXT(255), [AccountName] TEXT(255), [OrderNumber] TEXT(50), [Symbol] TEXT(50), [Country] TEXT(50), [Exchange] TEXT(50), [SymbolType] SHORT, [Periodicity] SHORT, [Compression] SHORT, [Date] DATETIME, [Event] SHORT, [OrderData] LONGBINARY)")
        Next
        For Each sTable As String In {"OpenPositions", "HistoricalPositions"}
            moDB.Execute("CREATE TABLE [" & sTable & "] ([Brokerage] TEXT(255), [AccountName] TEXT(255), [Symbol] TEXT(50), [Country] TEXT(50), [Exchange] TEXT(50), [SymbolType] SHORT, [Periodicity] SHORT, [Compression] SHORT, [EntryDate] DATETIME, [PositionData] LONGBINARY)")
        Next
        moDB.Execute("CREATE TABLE [TradePlans] ([Brokerage] TEXT(255), [AccountName] TEXT(255), [Symbol] TEXT(50), [Country] TEXT(50), [Exchange] TEXT(50), [SymbolType] SHORT, [Periodicity] SHORT, [Compression] SHORT, [Active] BIT, [TradePlanData] LONGBINARY)")
        ' Four daily bars as open, high, low, close. The last closes at 12, the price the entry's
        ' 0.5-point limit offset is measured from, giving a limit of 11.5.
        moBars.SetBars({{10, 11, 9, 10}, {10, 12, 10, 11}, {11, 12, 11, 11.5!}, {11.5!, 12.5!, 11.5!, 12}})

        Dim oWindow As IWindowInfo = CFake.Make(Of IWindowInfo)(Function(s, a) Nothing)
        ' The fake utility answers four members: an empty SDK collection, live-update mode,
        ' simulation mode on, and the main window's details. Every other member returns Nothing.
        moUtility = CFake.Make(Of IOTUtility)(
            Function(sName, aoArgs)
                Select Case sName
                    Case "GetSDKCollection" : Return New SortedList
                    Case "get_Mode" : Return enuMode.LiveUpdateMode
                    Case "SimMode" : Return True
                    ' The window is handed back by writing the first argument, so the caller's
                    ' ByRef parameter receives oWindow.
                    Case "MainWindowDetails" : aoArgs(0) = oWindow
                End Select
                Return Nothing
            End Function)
        Dim oAnalyze As IAnalyzeManager = CFake.Make(Of IAnalyzeManager)(Function(s, a) Nothing)
        ' Every client in these tests, including those built after a Dispose, sits over this same
        ' moDB. That is how a saved plan or fulcrum reaches a new client.
        moClient = New MelneRex.CPaperClient(moBars.DataManager(), oAnalyze, moUtility, New OTBrokerageUtility2008.CNotificationManager, moDB, "Paper", enuMode.LiveUpdateMode)
        Dim sError As String = ""
        ' The one account every test trades in. Any failure text goes to sError.
        moClient.AddAccount("Acct", "A1", 10000, Nothing, 0.5, True, sError)
    End Sub

    ''' <summary>
    ''' The client is closed before the database it writes to.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        moClient.Dispose()
        moDB.Close()
    End Sub

    ''' <summary>
    ''' Sends one trade tick to the paper client first, which fills orders, and then to its plan
    ''' manager, which moves plans along.
    ''' </summary>
    Private Sub Tick(ByVal fPrice As Single, ByVal dTime As Date)
        Dim oRT As IOTRTData = moBars.RTData()
        Dim afTicks() As Single = {fPrice}
        Dim adTimes() As Date = {dTime}
        DirectCast(moClient, IOTDataNotifyTicks).NotifyTrades(oRT, afTicks, adTimes)
        DirectCast(moClient.TradePlanManager, IOTDataNotifyTicks).NotifyTrades(oRT, afTicks, adTimes)
    End Sub

    ''' <summary>Saves the two-step plan as a template file and gives its name.</summary>
    Private Function SaveTemplate(ByVal oManager As ITradePlanManager) As String
        ' The GUID suffix gives each test its own template name, so templates saved by different
        ' tests never share a file.
        Dim oTemplate As ITradePlanTemplate = oManager.EmptyTemplate
        oTemplate.TemplateName = "TwoStep" & Guid.NewGuid().ToString("N")
        oTemplate.LongPlan = TradePlanTemplateTests.TwoStepPlan()
        oTemplate.ShortPlan = TradePlanTemplateTests.TwoStepPlan()
        Dim sError As String = ""
        ' SaveTemplate's error text becomes the assert message if saving fails.
        Assert.True(oManager.SaveTemplate(oTemplate, sError), sError)
        Return oTemplate.TemplateName
    End Function

    <Fact>
    Public Sub TwoStepPlanAdvancesOnTicks()
        Dim oManager As ITradePlanManager = moClient.TradePlanManager
        Dim oTemplate As ITradePlanTemplate = oManager.TradePlanTemplate(SaveTemplate(oManager))
        Assert.Equal(2, oTemplate.LongPlan.NumSteps)
        Dim sError As String = ""

        ' AutoBuy enters the template's long plan for 100 shares. The 3 and 12 passed here match
        ' the last bar's index and close.
        Assert.True(oManager.CreateTradePlanAuto(moBars, 3, 12, "", oTemplate.TemplateName, "Acct", IOrder.enuOrderAction.enuOAAutoBuy, 100, False, sError), sError)
        Dim oPlan As ITradePlan = oManager.ActiveTradePlan("Acct", "ABC", "", "", CType(0, enuSymbolType))
        ' The plan starts on step 0, with its limit buy as the only open order.
        Assert.Equal(0, oPlan.CurrentStep)
        Assert.Equal(1, moClient.OpenOrderCollection.NumOrders)

        ' 11.4 is under the 11.5 limit (12 − 0.5), so the buy fills at 11.4 and the plan moves to
        ' step 1, holding 100.
        Tick(11.4!, Now.AddSeconds(1))
        oPlan = oManager.ActiveTradePlan("Acct", "ABC", "", "", CType(0, enuSymbolType))
        Assert.Equal(1, oPlan.CurrentStep)
        Assert.Equal(100.0!, moClient.OpenPositionCollection.Position("Acct", "ABC", "", "", CType(0, enuSymbolType)).AggregateQuantity)
        ' Step 2 put its stop 2 points under the entry (11.4); a tick through it ends the plan flat.
        Assert.Equal(9.4, moClient.OpenOrderCollection.Orders(0).StopPrice, 4)

        ' 9.3 is under the 9.4 stop, so the sell fills and no plan stays active. The realized loss
        ' is (9.3 − 11.4) × 100 = −210, checked to two places.
        Tick(9.3!, Now.AddSeconds(2))
        Assert.Null(oManager.ActiveTradePlan("Acct", "ABC", "", "", CType(0, enuSymbolType)))
        Assert.Equal(0, moClient.OpenPositionCollection.NumPositions)
        Assert.Equal((9.3 - 11.4) * 100, moClient.HistPositionCollection.Positions(0).RealizedPL, 2)
    End Sub


    ''' <summary>
    ''' An entry as the brokerage toolbar makes it (quantity 0: the template's) fills on the next bar, as the portfolio update
    ''' hands the bars to the paper broker and its plans, and the position's profit is taken from that bar's close.
    ''' </summary>
    <Fact>
    Public Sub EntryFillsOnTheNextBarAndItsProfitComesFromTheBars()
        Dim oManager As ITradePlanManager = moClient.TradePlanManager
        Dim sError As String = ""
        ' With quantity 0, the entry order takes the template's InitialQuantity of 100.
        Assert.True(oManager.CreateTradePlanAuto(moBars, 3, 12, "", SaveTemplate(oManager), "Acct", IOrder.enuOrderAction.enuOAAutoBuy, 0, False, sError), sError)
        Assert.Equal(100.0!, moClient.OpenOrderCollection.Orders(0).Quantity)

        ' The next bar dips to the limit (0.5 under the 12 close): bought at 11.5, marked at the 12.1 close.
        moBars.SetBars({{10, 11, 9, 10}, {10, 12, 10, 11}, {11, 12, 11, 11.5!}, {11.5!, 12.5!, 11.5!, 12}, {11.8!, 12.2!, 11.3!, 12.1!}})
        ' The client gets the bar notice before the plan manager, the same order Tick uses for
        ' ticks. Symbol, daily period and compression 1 match the bars.
        For Each oVote As INSAnalyzeNotify In {DirectCast(moClient, INSAnalyzeNotify), DirectCast(oManager, INSAnalyzeNotify)}
            oVote.NotifyVote("ABC", "", "", CType(0, enuSymbolType), enuPeriodicity.eDaily, 1, "", "", 0, 0, 0, 0, 0, 0)
        Next
        Dim oPosition As IPosition = moClient.OpenPositionCollection.Position("Acct", "ABC", "", "", CType(0, enuSymbolType))
        ' The new bar's low of 11.3 reaches the 11.5 limit, so the fill is at the limit. Open
        ' profit is marked from that bar's close: (12.1 − 11.5) × 100 = 60.
        Assert.Equal(11.5, oPosition.EntryPrice)
        Assert.Equal((12.1 - 11.5) * 100, oPosition.CurrentPL, 2)
        Assert.Equal(1, oManager.ActiveTradePlan("Acct", "ABC", "", "", CType(0, enuSymbolType)).CurrentStep)
    End Sub


    ''' <summary>The toolbar's Close on a plan that holds its position and its working stop: the stop is cancelled and the position closed.</summary>
    <Fact>
    Public Sub PlanHoldingAPositionAndItsStopIsClosed()
        Dim oManager As ITradePlanManager = moClient.TradePlanManager
        Dim sError As String = ""
        Assert.True(oManager.CreateTradePlanAuto(moBars, 3, 12, "", SaveTemplate(oManager), "Acct", IOrder.enuOrderAction.enuOAAutoBuy, 100, False, sError), sError)
        ' The entry fills at 11.4, leaving the 9.4 stop as the one open order.
        Tick(11.4!, Now.AddSeconds(1))
        Assert.Equal(1, moClient.OpenOrderCollection.NumOrders)

        ' The stop gives way to the market order that closes the position on the next tick.
        Assert.True(oManager.CloseTradePlan("ABC", "", "", CType(0, enuSymbolType), sError), sError)
        ' After the close there is still exactly one open order, now a market order: the stop was
        ' replaced, not added to.
        Assert.Equal(IOrder.enuOrderType.enuMarket, moClient.OpenOrderCollection.Orders(0).OrderType)
        Assert.Equal(1, moClient.OpenOrderCollection.NumOrders)
        ' The market order fills at 11.6, realizing (11.6 − 11.4) × 100 = 20.
        Tick(11.6!, Now.AddSeconds(2))
        Assert.Equal(0, moClient.OpenPositionCollection.NumPositions)
        Assert.Equal((11.6 - 11.4) * 100, moClient.HistPositionCollection.Positions(0).RealizedPL, 2)
    End Sub

    ''' <summary>The toolbar's entry (no template named) on a new install, which has no default template yet, is refused with the way to make one.</summary>
    <Fact>
    Public Sub EntryWithoutADefaultTemplateSendsTheUserToMakeOne()
        Dim sError As String = ""
        ' No strategy's signal plan is looked for (none is open).
        With New OTUtility2008.CIni(OTBrokerageUtility2008.CDBUtils.BrokerageDBPath(), OTBrokerageUtility2008.CDBUtils.INITableName())
            .SaveData("Trade Plan Settings", "Use Signal Plan", False)
            .Dispose()
        End With
        ' An empty template name, with no default template and the signal plan turned off, fails
        ' with a message naming the Trade Plans editor, and no order is placed.
        Assert.False(moClient.TradePlanManager.CreateTradePlanAuto(moBars, 3, 12, "", "", "Acct", IOrder.enuOrderAction.enuOAAutoBuy, 0, False, sError))
        Assert.Contains("Go to Edit-->Trade Plans", sError)
        Assert.Equal(0, moClient.OpenOrderCollection.NumOrders)
    End Sub

    ''' <summary>
    ''' After the program starts again (a new paper client over the same database), the portfolio update's next bar fills the
    ''' saved plan's entry and the plan goes on to its next step: it is restored before the fill, not removed as a mismatch.
    ''' </summary>
    <Fact>
    Public Sub SavedPlanGoesOnWhenItsEntryFillsAfterTheProgramStartsAgain()
        Dim sError As String = ""
        Assert.True(moClient.TradePlanManager.CreateTradePlanAuto(moBars, 3, 12, "", SaveTemplate(moClient.TradePlanManager), "Acct", IOrder.enuOrderAction.enuOAAutoBuy, 0, False, sError), sError)
        ' The first client is disposed so that only the new one, built over the same database,
        ' handles the next bar.
        moClient.Dispose()
        ' Built from the same bars, utility and database as the constructor's client, as at a
        ' program start.
        Dim oClient As IBrokerClient = New MelneRex.CPaperClient(moBars.DataManager(), CFake.Make(Of IAnalyzeManager)(Function(s, a) Nothing), moUtility, New OTBrokerageUtility2008.CNotificationManager, moDB, "Paper", enuMode.LiveUpdateMode)
        moBars.SetBars({{10, 11, 9, 10}, {10, 12, 10, 11}, {11, 12, 11, 11.5!}, {11.5!, 12.5!, 11.5!, 12}, {11.8!, 12.2!, 11.3!, 12.1!}})
        ' Only the new client gets the bar notice. It fills the restored plan's entry at 11.5 on
        ' the dipping bar, and the plan reaches step 1.
        DirectCast(oClient, INSAnalyzeNotify).NotifyVote("ABC", "", "", CType(0, enuSymbolType), enuPeriodicity.eDaily, 1, "", "", 0, 0, 0, 0, 0, 0)
        Assert.Equal(1, oClient.OpenPositionCollection.NumPositions)
        Assert.Equal(1, oClient.TradePlanManager.ActiveTradePlan("Acct", "ABC", "", "", CType(0, enuSymbolType)).CurrentStep)
        oClient.Dispose()
    End Sub

    ''' <summary>A pilot script's Broker.Sell hands the plan manager IOrder's ActionSell: it enters the template's short plan, as the toolbar's Short does.</summary>
    <Fact>
    Public Sub SellOfAPilotScriptEntersTheShortPlan()
        Dim oManager As ITradePlanManager = moClient.TradePlanManager
        Dim oTemplate As ITradePlanTemplate = oManager.EmptyTemplate
        Dim sError As String = ""
        oTemplate.TemplateName = "Short" & Guid.NewGuid().ToString("N")
        oTemplate.LongPlan = TradePlanTemplateTests.TwoStepPlan()
        oTemplate.ShortPlan = TradePlanTemplateTests.TwoStepPlan()
        ' Only the short plan's entry becomes a short sale, so the order's action shows which of
        ' the two plans was entered.
        oTemplate.ShortPlan.Steps(0).Conditions(0).OrderAction = IOrder.enuOrderAction.enuSellShort
        Assert.True(oManager.SaveTemplate(oTemplate, sError), sError)

        ' ActionSell, not enuOAAutoBuy, selects the template's short plan.
        Assert.True(oManager.CreateTradePlanAuto(moBars, 3, 12, "", oTemplate.TemplateName, "Acct", IOrder.enuOrderAction.ActionSell, 100, False, sError), sError)
        Assert.Equal(IOrder.enuOrderAction.enuSellShort, moClient.OpenOrderCollection.Orders(0).OrderAction)
    End Sub

    ''' <summary>
    ''' Edit > Tradeplans > New, then OK on the new template, which has no name yet: its name is asked as Save As asks it (the
    ''' name dialog is answered as it comes) and the template is saved under that name.
    ''' </summary>
    <Fact>
    Public Sub OkOnANewTemplateAsksItsNameAndSavesIt()
        Dim sName As String = "New" & Guid.NewGuid().ToString("N")
        Dim sError As String = ""
        ' Finds the first button with the given text among the form's top controls and their
        ' direct children.
        Dim fnButton = Function(oForm As Form, sText As String) oForm.Controls.Cast(Of Control)().SelectMany(Function(c) c.Controls.Cast(Of Control)().Concat({c})).OfType(Of Button)().First(Function(b) b.Text = sText)
        ' The most recently opened form whose type has the given name, or Nothing if none is open.
        Dim fnForm = Function(sType As String) Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.GetType().Name = sType)
        ' The timer fills the name dialog while the editor's OK is still inside that modal dialog.
        ' It keeps ticking and does nothing while no frmTemplate is open.
        Dim oTimer As New Timer With {.Interval = 100}
        AddHandler oTimer.Tick, Sub()
                                    Dim oDialog As Form = fnForm("frmTemplate")
                                    If oDialog Is Nothing Then Exit Sub
                                    oDialog.Controls.OfType(Of TextBox)().First().Text = sName
                                    fnButton(oDialog, "&OK").PerformClick()
                                End Sub
        ' ManageTemplates(False) returns with the template manager still open, so the manager is
        ' found among the open forms and closed in the Finally.
        Assert.True(moClient.TradePlanManager.ManageTemplates(False, sError), sError)
        Dim oTemplates As Form = fnForm("frmTemplateManager")
        Try
            fnButton(oTemplates, "&New").PerformClick()
            Dim oEditor As Form = fnForm("frmTemplateEditor")
            oTimer.Start()
            ' OK on a template without a name opens the name dialog, which the timer answers.
            ' After the save, the editor is hidden.
            fnButton(oEditor, "&OK").PerformClick()

            Assert.NotNull(moClient.TradePlanManager.TradePlanTemplate(sName))
            Assert.False(oEditor.Visible)
        Finally
            oTimer.Stop()
            oTemplates.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The name of a template that exists is refused in the name dialog with a message; the new template stays in the
    ''' editor, saves under the next name given, and the existing template's file is not touched.
    ''' </summary>
    <Fact>
    Public Sub NameOfAnExistingTemplateIsRefusedAndTheNextNameSaves()
        Dim sOld As String = SaveTemplate(moClient.TradePlanManager)
        ' The existing template's file, read now to prove afterwards that the refused name did not
        ' touch it.
        Dim sFile As String = OTUtility2008.modAppUtils.AppPath() & "\TradePlans\" & sOld & ".ott"
        Dim abOld() As Byte = IO.File.ReadAllBytes(sFile)
        Dim sName As String = "New" & Guid.NewGuid().ToString("N")
        Dim asShown As New List(Of String)
        Dim fnButton = Function(oForm As Form, sText As String) oForm.Controls.Cast(Of Control)().SelectMany(Function(c) c.Controls.Cast(Of Control)().Concat({c})).OfType(Of Button)().First(Function(b) b.Text = sText)
        Dim fnForm = Function(sType As String) Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.GetType().Name = sType)
        ' The name dialog is given the existing name, then (after the message box) the new one.
        Dim oTimer As Timer = PriceDataTests.AnswerDialogs(New Dictionary(Of Type, Action(Of Form)) From {
            {GetType(Form), Sub(oBox)
                                ' Each plain form that appears records its caption and is closed.
                                asShown.Add(oBox.Text)
                                oBox.Close()
                            End Sub},
            {GetType(CTradePlan).Assembly.GetType("OTTradePlanEngine2008.frmTemplate"), Sub(oDialog)
                                                                                          ' The first answer is the existing name. Once a
                                                                                          ' message has been recorded, the answer is the new
                                                                                          ' name.
                                                                                          oDialog.Controls.OfType(Of TextBox)().First().Text = If(asShown.Count = 0, sOld, sName)
                                                                                          fnButton(oDialog, "&OK").PerformClick()
                                                                                      End Sub}})
        Dim sError As String = ""
        Assert.True(moClient.TradePlanManager.ManageTemplates(False, sError), sError)
        Dim oTemplates As Form = fnForm("frmTemplateManager")
        Try
            fnButton(oTemplates, "&New").PerformClick()
            fnButton(fnForm("frmTemplateEditor"), "&OK").PerformClick()
        Finally
            oTimer.Stop()
            oTemplates.Close()
        End Try
        ' Exactly one message appeared, captioned "Save Template As": the refusal of the existing
        ' name.
        Assert.Equal({"Save Template As"}, asShown)
        Assert.NotNull(moClient.TradePlanManager.TradePlanTemplate(sName))
        ' The old template's file is byte-for-byte unchanged.
        Assert.Equal(abOld, IO.File.ReadAllBytes(sFile))
    End Sub

    ''' <summary>The pilot language's counts (INSBrokerage of the broker manager) follow the paper broker's plan, order and position.</summary>
    <Fact>
    Public Sub BrokerageCountsFollowThePlanItsOrderAndPosition()
        Dim oManager As ITradePlanManager = moClient.TradePlanManager
        Dim sTemplate As String = SaveTemplate(oManager)
        ' A broker manager with the paper client registered as "Paper". The counts below are read
        ' through its INSBrokerage side by broker and account name.
        Dim oBrokers As New OTBrokerageEngine2008.CBrokerManager
        DirectCast(oBrokers, IBrokerManager).BrokerClients.AddClient("Paper", moClient)
        Dim oBrokerage As INSBrokerage = DirectCast(oBrokers, INSBrokerage)
        Dim sError As String = ""

        Assert.True(oManager.CreateTradePlanAuto(moBars, 3, 12, "", sTemplate, "Acct", IOrder.enuOrderAction.enuOAAutoBuy, 100, False, sError), sError)
        ' Right after creation: one active plan, its limit buy open, no position yet.
        Assert.Equal(1, oBrokerage.NumActiveTradeplans("Paper", "Acct"))
        Assert.Equal(1, oBrokerage.NumOpenOrders("Paper", "Acct"))
        Assert.Equal(0, oBrokerage.NumOpenPositions("Paper", "Acct"))

        Tick(11.4!, Now.AddSeconds(1))
        Assert.Equal(1, oBrokerage.NumOpenPositions("Paper", "Acct"))
        Assert.Equal(1, oBrokerage.NumPositionsLong("Paper", "Acct"))
        ' An unknown account or broker counts 0.
        Assert.Equal(0, oBrokerage.NumOpenPositions("Paper", "Other"))
        Assert.Equal(0, oBrokerage.NumActiveTradeplans("Nobody", "Acct"))
    End Sub

    ''' <summary>
    ''' A stored fulcrum (level 12 flat, break above, no cushions) activated on the 11.5 close arms at
    ''' once and fires on the first bar whose high reaches 12, starting its trade plan.
    ''' </summary>
    <Fact>
    Public Sub FulcrumArmsAndFires()
        ' The template is saved and the client disposed before the fulcrum row is written straight
        ' to the database, so the next client loads it when it is built.
        Dim sTemplate As String = SaveTemplate(moClient.TradePlanManager)
        moClient.Dispose()
        Dim oRS As dao.Recordset = moDB.OpenRecordset("Fulcrums", dao.RecordsetTypeEnum.dbOpenDynaset)
        oRS.AddNew()
        ' Every field except FulcrumID gets a blank value by type: empty text, a fixed date or 0.
        ' The named fields below then overwrite theirs.
        For Each oField As dao.Field In oRS.Fields
            If oField.Name <> "FulcrumID" Then oField.Value = If(oField.Type = dao.DataTypeEnum.dbText, CObj(""), If(oField.Type = dao.DataTypeEnum.dbDate, CObj(#1/6/2020#), CObj(0)))
        Next
        ' Level 12 on both prices, break above, always active. When it fires, it starts the saved
        ' template for 100 shares on the "Paper" broker's "Acct".
        Dim colValues As New Dictionary(Of String, Object) From {{"Broker", "Paper"}, {"Symbol", "ABC"}, {"AccountName", "Acct"}, {"State", IFulcrum.enuFulcrumState.enuActive},
                                        {"Periodicity", enuPeriodicity.eDaily}, {"Compression", 1}, {"Date2", #1/7/2020#}, {"Price1", 12}, {"Price2", 12},
                                        {"DateActivated", #1/8/2020#}, {"AlwaysActive", True}, {"TradeCondition", IFulcrum.enuFulcrumTradeCondition.BreakAbove},
                                        {"TradePlan", sTemplate}, {"InitialQuantity", 100}, {"ATRPeriods", 14}}
        For Each oValue As KeyValuePair(Of String, Object) In colValues
            oRS.Fields(oValue.Key).Value = oValue.Value
        Next
        oRS.Update()
        oRS.Close()
        Dim oClient As IBrokerClient = New MelneRex.CPaperClient(moBars.DataManager(), CFake.Make(Of IAnalyzeManager)(Function(s, a) Nothing), moUtility, New OTBrokerageUtility2008.CNotificationManager, moDB, "Paper", enuMode.LiveUpdateMode)
        Dim oFulcrums As IFulcrumManager = oClient.TradePlanManager.FulcrumManager
        ' The one fulcrum the new client loaded.
        Dim oFulcrum As IFulcrum = CType(oFulcrums.Fulcrums.GetByIndex(0), IFulcrum)
        Dim oVote As INSAnalyzeNotify = DirectCast(oFulcrums, INSAnalyzeNotify)

        ' Three bars, the last with high 11.8 and close 11.5, both under 12: the fulcrum arms but
        ' does not fire.
        moBars.SetBars({{10, 11, 9, 10}, {10, 12, 10, 11}, {11, 11.8!, 11, 11.5!}})
        oVote.NotifyVote("ABC", "", "", CType(0, enuSymbolType), enuPeriodicity.eDaily, 1, "", "", 0, 0, 0, 0, 0, 0)
        Assert.Equal(IFulcrum.enuFulcrumState.Armed, oFulcrum.State)

        ' A fourth bar with high 12.5 reaches the 12 level, so the fulcrum fires and the new
        ' client gets an active plan.
        moBars.SetBars({{10, 11, 9, 10}, {10, 12, 10, 11}, {11, 11.8!, 11, 11.5!}, {11.5!, 12.5!, 11.5!, 12}})
        oVote.NotifyVote("ABC", "", "", CType(0, enuSymbolType), enuPeriodicity.eDaily, 1, "", "", 0, 0, 0, 0, 0, 0)
        Assert.Equal(IFulcrum.enuFulcrumState.Fired, oFulcrum.State)
        Assert.NotNull(oClient.TradePlanManager.ActiveTradePlan("Acct", "ABC", "", "", CType(0, enuSymbolType)))
        oClient.Dispose()
    End Sub

    ''' <summary>A fulcrum of a symbol whose broker, account and trade plan are not set yet compares equal to its clone instead of raising.</summary>
    <Fact>
    Public Sub FulcrumWithoutBrokerComparesEqualToItsClone()
        ' CFulcrum is reached by name in the engine assembly and created with non-public
        ' constructors allowed.
        Dim oFulcrum As IFulcrum = CType(Activator.CreateInstance(GetType(CTradePlan).Assembly.GetType("OTTradePlanEngine2008.CFulcrum"), True), IFulcrum)
        oFulcrum.Symbol = "ABC"
        oFulcrum.Country = ""
        oFulcrum.Exchange = ""
        ' Broker, account and trade plan are left unset, and CompareTo against the fulcrum's clone
        ' must return 0.
        Assert.Equal(0, CType(oFulcrum, IComparable).CompareTo(oFulcrum.Clone))
    End Sub

End Class
