Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008
Imports OTUtility2008.modMain

''' <summary>
''' Mode > Simulation: the portfolio simulation (goSimulation) fills the main window's client area over the open
''' profile; its window holds the settings dialog, the run and the statistics of each position-sizing method.
''' </summary>
Partial Public Class COTProcessCallback

    Private Const SIMULATION_SYMBOL As String = "Equity"

    ''' <summary>
    ''' Opens the portfolio simulation on the open profile: the profile's time frames (the strategy manager's data
    ''' periods), its strategies, the focus list's lists and symbols and the simulation accounts of the brokerage, and one
    ''' equity chart per method and one for the summary, each with the template a new chart takes and over a data object
    ''' of its own that the run fills with the method's equity.
    ''' </summary>
    Private Sub OpenPortfolioSimulation()
        Dim asAccounts() As String = Nothing
        Dim asStrategies() As String
        Dim colPeriods As New List(Of CPeriod)
        Dim aoChart() As IOTGraph
        Dim oDPMgr As IOTDPMgr = New OTProcess2008.CDPMgr
        Dim tSymbol As New tSymbol

        Call ClosePortfolioSimulation()
        If Not goVote Is Nothing Then
            For nPeriod As Integer = 0 To goVote.NumPeriods - 1
                colPeriods.Add(goVote.Period(nPeriod))
            Next nPeriod
        End If
        If colPeriods.Count = 0 Then colPeriods.Add(New CPeriod(enuPeriodicity.enuPeriodDaily, 1))
        If Not goBrokerManager Is Nothing Then goBrokerManager.GetSimulationAccounts(asAccounts)
        If asAccounts Is Nothing Then asAccounts = New String() {}
        asStrategies = goProfile.GetEnabledStrategies()
        If asStrategies Is Nothing Then asStrategies = New String() {}
        ' The focus list's lists and symbols, for the trade sources List and Single.
        Dim asLists() As String = New String() {}
        If Not DordaZa.modMain.goSymbolListManager Is Nothing AndAlso DordaZa.modMain.goSymbolListManager.IsInitialized Then asLists = DordaZa.modMain.goSymbolListManager.GetLists(False, "").Cast(Of DordaZa.CSymbolList)().Select(Function(oList) oList.ListName).ToArray()

        goSimulation = New CPortfolioSimulation
        tSymbol.sSymbol = SIMULATION_SYMBOL
        ReDim aoChart(goSimulation.NumSimulationMethods())
        For nChart As Integer = 0 To aoChart.Length - 1
            Dim oChart As New CChart
            Dim oDP As New OTVotingEngine2008.CDP
            oDP.Initialize(SIMULATION_SYMBOL, "", "", enuSymbolType.Stock, 0.01, colPeriods(0).Periodicity, colPeriods(0).Compression, goTradePeriodMgr(colPeriods(0).Periodicity, colPeriods(0).Compression), oDPMgr, Nothing, Nothing)
            oChart.Template = CChartTemplateMgr.GetChartTemplate()
            oChart.Initialize(Nothing, oDP, Nothing, tSymbol, tSymbol, colPeriods(0).Periodicity, colPeriods(0).Compression)
            aoChart(nChart) = oChart
        Next nChart
        goSimulation.Initialize(goGlobals.gdbProfile.Name, goProfile.Name, asAccounts, asStrategies, asLists, FocusListSymbols().ToArray(), colPeriods.ToArray(), oDPMgr, New PelriTia.CCTRLSignalWatch, aoChart, Nothing, gmdiMain, If(gmdiMain Is Nothing, IntPtr.Zero, gmdiMain.Handle), 0, 0, 640, 480, False)
    End Sub

    Private Sub ClosePortfolioSimulation()
        If goSimulation Is Nothing Then Exit Sub
        goSimulation.Hide()
        goSimulation = Nothing
    End Sub

End Class
