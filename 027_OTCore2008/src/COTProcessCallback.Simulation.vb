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

    ''' <summary>Opens the portfolio simulation on the open profile (one equity chart per method and one for the summary).</summary>
    Private Sub OpenPortfolioSimulation()
        Dim asAccounts() As String = Nothing
        Dim asStrategies() As String = Nothing
        Dim asLists() As String = New String() {}
        Dim atSymbols() As tSymbol = New tSymbol() {}
        Dim aoPeriods() As CPeriod
        Dim aoChart() As IOTGraph

        Call ClosePortfolioSimulation()
        goSimulation = New CPortfolioSimulation
        ReDim aoChart(goSimulation.NumSimulationMethods())
        For nChart As Integer = 0 To aoChart.Length - 1
            aoChart(nChart) = New CChart
        Next nChart
        If Not goBrokerManager Is Nothing Then goBrokerManager.GetSimulationAccounts(asAccounts)
        If asAccounts Is Nothing Then asAccounts = New String() {}
        asStrategies = goProfile.GetEnabledStrategies()
        If asStrategies Is Nothing Then asStrategies = New String() {}
        aoPeriods = New CPeriod() {New CPeriod(goProfile.MinPeriodicity, goProfile.MinCompression)}
        goSimulation.Initialize(goGlobals.gdbProfile.Name, goProfile.Name, asAccounts, asStrategies, asLists, atSymbols, aoPeriods, New OTProcess2008.CDPMgr, New PelriTia.CCTRLSignalWatch, aoChart, Nothing, gmdiMain, If(gmdiMain Is Nothing, IntPtr.Zero, gmdiMain.Handle), 0, 0, 640, 480, False)
    End Sub

    Private Sub ClosePortfolioSimulation()
        If goSimulation Is Nothing Then Exit Sub
        goSimulation.Hide()
        goSimulation = Nothing
    End Sub

End Class
