Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008
Imports OTUtility2008.modMain

''' <summary>
''' The Strategy Finder's side of the main program: the walk-forward control's portfolio-simulation step, and the hot
''' strategy finder, which is a mode of the program (enuMode.HOT_STRATEGY_FINDER_MODE) with its window in the main window.
''' </summary>
Partial Public Class COTProcessCallback

    Private moHotStrategyFinder As CHotStrategyFinder

    ''' <summary>
    ''' Enters the hot strategy finder on a copy of the open profile: its window over a chart of the profile's first
    ''' timeframe (whose trade period gives the dates of the result bins). Without a profile with strategies it stays in
    ''' Real mode.
    ''' </summary>
    Private Sub OpenHotStrategyFinder()
        Dim oChart As IOTGraph = NewEquityChart(New OTProcess2008.CDPMgr)
        Dim anSettings() As Byte = Nothing
        Dim hWnd As IntPtr
        Dim bProcessing As Boolean = mbProcessing
        Call CloseHotStrategyFinder()
        moHotStrategyFinder = New CHotStrategyFinder
        ' The finder opens its copy of the profile bypassing the queue (IOTSignalWatch.OpenProfile): the commands run
        ' while this one does.
        mbProcessing = False
        Try
            If goProfile Is Nothing OrElse Not moHotStrategyFinder.Initialize(ProfileFolder(), goProfile.Name, New PelriTia.CCTRLSignalWatch, New CUtility, oChart, anSettings, gmdiMain, If(gmdiMain Is Nothing, IntPtr.Zero, gmdiMain.Handle), 0, 0, 640, 480, hWnd) Then
                moHotStrategyFinder = Nothing
                goGlobals.Mode = enuMode.REAL_MODE
            End If
        Finally
            mbProcessing = bProcessing
        End Try
    End Sub

    Private Sub CloseHotStrategyFinder()
        If moHotStrategyFinder Is Nothing Then Exit Sub
        moHotStrategyFinder.Hide()
        moHotStrategyFinder = Nothing
    End Sub

    ''' <summary>
    ''' Runs the portfolio simulation of the open profile with its equity parameters, over one equity data object per method
    ''' and one for the summary (as the simulation window makes them); the statistics go to the results database.
    ''' </summary>
    Private Sub RunPortfolioSimulation()
        Dim oEquity As New OTReportingEngine2008.CEquity
        Dim oDPMgr As IOTDPMgr = New OTProcess2008.CDPMgr
        Dim aoChart(oEquity.SimulationMethods.Count) As IOTGraph
        If goProfile Is Nothing Then Exit Sub
        For nChart As Integer = 0 To aoChart.Length - 1
            aoChart(nChart) = NewEquityChart(oDPMgr)
        Next nChart
        Call New CPortfolioSimulation().RunAnalysis(goGlobals.gdbProfile.Name, goProfile.Name, oDPMgr, New PelriTia.CCTRLSignalWatch, aoChart, Nothing)
    End Sub

    ''' <summary>A chart (with the template a new chart takes) over an empty data object of the profile's first timeframe, which a simulation fills with equity.</summary>
    Private Function NewEquityChart(ByVal oDPMgr As IOTDPMgr) As IOTGraph
        Dim oPeriod As CPeriod = If(goVote Is Nothing OrElse goVote.NumPeriods = 0, New CPeriod(enuPeriodicity.enuPeriodDaily, 1), goVote.Period(0))
        Dim oChart As New CChart
        Dim oDP As New OTVotingEngine2008.CDP
        Dim tSymbol As New tSymbol
        tSymbol.sSymbol = SIMULATION_SYMBOL
        oDP.Initialize(SIMULATION_SYMBOL, "", "", enuSymbolType.Stock, 0.01, oPeriod.Periodicity, oPeriod.Compression, goTradePeriodMgr(oPeriod.Periodicity, oPeriod.Compression), oDPMgr, Nothing, Nothing)
        oChart.Template = CChartTemplateMgr.GetChartTemplate()
        oChart.Initialize(Nothing, oDP, Nothing, tSymbol, tSymbol, oPeriod.Periodicity, oPeriod.Compression)
        Return oChart
    End Function

End Class
