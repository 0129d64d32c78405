Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008
Imports OTUtility2008.modMain

''' <summary>The walk-forward control's To Do steps that the Strategy Finder runs: the portfolio simulation over the open profile's results.</summary>
Partial Public Class COTProcessCallback

    ''' <summary>
    ''' Runs the portfolio simulation of the open profile with its equity parameters, over one equity data object per method
    ''' and one for the summary (as the simulation window makes them); the statistics go to the results database.
    ''' </summary>
    Private Sub RunPortfolioSimulation()
        Dim oEquity As New OTReportingEngine2008.CEquity
        Dim oDPMgr As IOTDPMgr = New OTProcess2008.CDPMgr
        Dim oPeriod As CPeriod = If(goVote Is Nothing OrElse goVote.NumPeriods = 0, New CPeriod(enuPeriodicity.enuPeriodDaily, 1), goVote.Period(0))
        Dim aoChart(oEquity.SimulationMethods.Count) As IOTGraph
        Dim tSymbol As New tSymbol
        If goProfile Is Nothing Then Exit Sub
        tSymbol.sSymbol = SIMULATION_SYMBOL
        For nChart As Integer = 0 To aoChart.Length - 1
            Dim oChart As New CChart
            Dim oDP As New OTVotingEngine2008.CDP
            oDP.Initialize(SIMULATION_SYMBOL, "", "", enuSymbolType.Stock, 0.01, oPeriod.Periodicity, oPeriod.Compression, goTradePeriodMgr(oPeriod.Periodicity, oPeriod.Compression), oDPMgr, Nothing, Nothing)
            oChart.Initialize(Nothing, oDP, Nothing, tSymbol, tSymbol, oPeriod.Periodicity, oPeriod.Compression)
            aoChart(nChart) = oChart
        Next nChart
        Call New CPortfolioSimulation().RunAnalysis(goGlobals.gdbProfile.Name, goProfile.Name, oDPMgr, New PelriTia.CCTRLSignalWatch, aoChart, Nothing)
    End Sub

End Class
