Imports Xunit
Imports AlbeTix
Imports OTOmniPilotLanguage2008

''' <summary>The pilot language's link to the main program, as the pilot IDE (OmniPilot2008) joins it.</summary>
Public Class PilotLanguageTests

    ''' <summary>
    ''' Every logged message is appended here so the test can search it.
    ''' </summary>
    Private msLog As String = ""
    ''' <summary>
    ''' Counts how often OTStartedEvent is raised.
    ''' </summary>
    Private mnStarted As Integer

    Private Sub LogAction(ByVal sMessage As String, ByVal nImportance As _CMisc.enuLogImportance)
        msLog &= sMessage
    End Sub

    Private Sub OnStarted(ByVal oSignalWatch As IOTSignalWatch, ByVal oWalkForward As IOTWalkForward, ByVal oBrokerage As INSBrokerage)
        mnStarted += 1
    End Sub

    <Fact>
    Public Sub BrokerRefusesUntilTheProgramIsHandedInAndTellsTheHost()
        _modOTInteraction._InitializeOmniPilotLanguage(Nothing, AddressOf LogAction)
        AddHandler _modOTInteraction.OTStartedEvent, AddressOf OnStarted
        Try
            ' Before _SetOTObjects, Buy returns False and the log mentions StartOT.
            Assert.False(Broker.Buy(New SymbolObject("MSFT", "US"), "Plan"))
            Assert.Contains("StartOT", msLog)
            _modOTInteraction._SetOTObjects(New PelriTia.CCTRLSignalWatch, New PelriTia.CCTRLWalkForward, Nothing)
            ' Handing in the program objects raises OTStartedEvent exactly once.
            Assert.Equal(1, mnStarted)
            Assert.True(_modOTInteraction.OTStarted())
            Assert.False(_modOTInteraction.ProfileIsOpen())
            _modOTInteraction._UnsubscribeNotifications()
            ' Unsubscribing the notifications makes OTStarted report False again.
            Assert.False(_modOTInteraction.OTStarted())
        Finally
            ' The event belongs to a module, so the handler is removed to keep it from outliving
            ' this instance.
            RemoveHandler _modOTInteraction.OTStartedEvent, AddressOf OnStarted
            _modOTInteraction._TerminateOmniPilotLanguage()
        End Try
    End Sub

    <Fact>
    Public Sub SetDateMovesTheStandInClockNotTheMachinesClock()
        Try
            Assert.True(OS.SetDate(#1/2/2031#))
            ' The date is read back from CSystemClock, which SetDate moved.
            Assert.Equal(#1/2/2031#, SystemClock.CSystemClock.Now.Date)
            ' The machine's clock keeps its own year.
            Assert.NotEqual(2031, Date.Now.Year)
        Finally
            ' Reset restores CSystemClock for any later code.
            SystemClock.CSystemClock.Reset()
        End Try
    End Sub

End Class
