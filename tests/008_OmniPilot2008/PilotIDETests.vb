Imports Xunit
Imports AlbeTix
Imports OTOmniPilotLanguage2008

''' <summary>The pilot IDE's event path: the main program's notification becomes a queued call of the script's routine.</summary>
Public Class PilotIDETests

    Private Shared Sub OnSignal(ByVal oSymbol As SymbolObject, ByVal oSignal As SignalObject)
    End Sub

    <Fact>
    Public Sub VoteOfTheMainProgramQueuesTheSubscribedScriptRoutine()
        Dim oQueue As New OmniPilot2008.CScriptQueue
        Dim oNotify As New OmniPilot2008.CNotify(oQueue)
        Dim oAnalyze As INSAnalyzeNotify = oNotify
        oAnalyze.NotifyVote("MSFT", "US", "NASDAQ", enuSymbolType.Stock, enuPeriodicity.enuPeriodDaily, 1, "Default", "S1", 1, 2, 0, 0, 1, 0)
        Assert.Equal(0, oQueue.Count)
        oNotify.SubscribeOnSignal(True, AddressOf OnSignal)
        oAnalyze.NotifyVote("MSFT", "US", "NASDAQ", enuSymbolType.Stock, enuPeriodicity.enuPeriodDaily, 1, "Default", "S1", 1, 2, 0, 0, 1, 0)
        Assert.Equal(1, oQueue.Count)
        oNotify.UnsubscribeEvents()
        Assert.Equal(0, oQueue.Count)
        oQueue.Dispose()
    End Sub

End Class
