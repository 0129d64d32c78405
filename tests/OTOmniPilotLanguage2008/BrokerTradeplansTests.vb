Imports Xunit
Imports AlbeTix
Imports OTOmniPilotLanguage2008

''' <summary>A pilot script's Broker.Tradeplans() over the host's delegates, as the pilot IDE (OmniPilot2008 CBroker) hands them in.</summary>
Public Class BrokerTradeplansTests

    ''' <summary>
    ''' Discards every log message.
    ''' </summary>
    Private Sub LogAction(ByVal sMessage As String, ByVal nImportance As _CMisc.enuLogImportance)
    End Sub

    <Fact>
    Public Sub TradeplansReturnsTheActivePlansAndLogsAFailureAsItself()
        ' Gives the error log a file in the temp folder, where the failing case below writes.
        AlbeTix.modOTError.InitError(IO.Path.GetTempPath(), "BrokerTradeplansTests.log")
        Dim oHost As New System.Windows.Forms.Control
        ' CreateControl forces the host's window handle to exist before the language is joined to
        ' it.
        oHost.CreateControl()
        Dim oPlan As ITradePlan = New OTTradePlanEngine2008.CTradePlan
        oPlan.Symbol = "MSFT"
        oPlan.Country = "US"
        ' Order used here: join the language to the host, then hand in the program objects, then
        ' set up the brokerage.
        _modOTInteraction._InitializeOmniPilotLanguage(oHost, AddressOf LogAction)
        _modOTInteraction._SetOTObjects(New PelriTia.CCTRLSignalWatch, New PelriTia.CCTRLWalkForward, Nothing)
        Try
            ' Only the positions delegate and the trade-plans delegate are supplied; all other
            ' slots are Nothing.
            Broker._InitializeBrokerage(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                Function() New IPosition() {}, Nothing, Function() New ITradePlan() {oPlan}, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Dim colPlans As TradeplansCollection = Broker.Tradeplans()
            Assert.Equal(1, colPlans.Count)
            ' "msft" matches the plan's "MSFT", so the lookup by symbol ignores case.
            Assert.True(colPlans.Contains("msft", "US"))

            ' A host whose positions fail: the error is logged (the 4-argument LogError) and reaches the script as itself.
            Broker._InitializeBrokerage(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                Function() As IPosition()
                    Throw New InvalidOperationException("The positions could not be read.")
                End Function, Nothing, Function() New ITradePlan() {oPlan}, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            ' Tradeplans fails when the positions delegate throws. GetBaseException unwraps any
            ' wrapping down to the innermost exception, which must be the original
            ' InvalidOperationException.
            Assert.IsType(Of InvalidOperationException)(Assert.ThrowsAny(Of Exception)(Function() Broker.Tradeplans()).GetBaseException())
        Finally
            ' Undone in reverse order of setup, and also when an assertion fails.
            Broker._TerminateBrokerage()
            _modOTInteraction._UnsubscribeNotifications()
            _modOTInteraction._TerminateOmniPilotLanguage()
            oHost.Dispose()
        End Try
    End Sub

End Class
