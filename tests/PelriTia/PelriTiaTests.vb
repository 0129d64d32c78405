Imports Xunit
Imports AlbeTix

''' <summary>PelriTia's controls as the main program and the pilot language reach them (by ProgID, through the interfaces).</summary>
Public Class PelriTiaTests

    ''' <summary>
    ''' A minimal INSAnalyzeNotify implementation. The subscription test only checks that this exact
    ''' instance appears in, and then leaves, the shared subscriber list, so its members do no work.
    ''' </summary>
    Private Class CNotifee
        Implements INSAnalyzeNotify
        Public ReadOnly Property Name As String Implements INSAnalyzeNotify.Name
            Get
                Return "test"
            End Get
        End Property
        ''' <summary>
        ''' The body is empty, so any vote delivered to this subscriber during a test is dropped.
        ''' </summary>
        Public Sub NotifyVote(sSymbol As String, sCountry As String, sExchange As String, nSymbolType As enuSymbolType, nPeriodicity As enuPeriodicity, nCompression As Short, sProfile As String, sStrategy As String, nCurrentSignal As Integer, nCurrentAdv As Short, nPreviousSignal As Integer, nPreviousAdv As Short, nCurrentSignalUnMasked As Integer, nPreviousSignalUnMasked As Integer) Implements INSAnalyzeNotify.NotifyVote
        End Sub
    End Class

    <Fact>
    Public Sub ControlsAreCreatedByProgIDAndReportTheProgramNotStarted()
        ' The control is made from its ProgID through CreateObject rather than with New. The
        ' assignment to the interface type therefore also checks that the registered class
        ' implements IOTWalkForward.
        Dim oWalkForward As IOTWalkForward = CreateObject("OT2008.CCtrlWalkforward")
        Dim oSignalWatch As IOTSignalWatch = CreateObject("OT2008.CCTRLSignalWatch")
        ' Both flags start as True, so the assertion after OTStatus proves the call wrote False
        ' back. It does not show a default being left in place.
        Dim bInitialized As Boolean = True, bExisting As Boolean = True
        ' OTStatus reports through its arguments, and the test reads bInitialized back after the
        ' call.
        oWalkForward.OTStatus(bInitialized, bExisting)
        Assert.False(bInitialized)
        Assert.False(oSignalWatch.Initialized)
        Assert.Equal(0, oSignalWatch.CommandCount)
        ' Before the main program has started, ReloadAllData throws InvalidOperationException
        ' instead of returning quietly.
        Assert.Throws(Of InvalidOperationException)(Sub() oWalkForward.ReloadAllData())
    End Sub

    <Fact>
    Public Sub SubscriptionGetsAHandleAndEndsWithIt()
        Dim oSignalWatch As IOTSignalWatch = New PelriTia.CCTRLSignalWatch
        ' sHandle starts empty, so the NotEqual check below proves that
        ' SubscribeAnalyzeNotification filled it in.
        Dim oNotifee As New CNotifee, sHandle As String = ""
        oSignalWatch.SubscribeAnalyzeNotification(oNotifee, sHandle)
        Assert.NotEqual("", sHandle)
        ' Subscribers(Of T) is called on the class, not the instance, so registrations are kept in
        ' shared state. The handle from Subscribe is the only thing passed back to remove this
        ' one.
        Assert.Contains(oNotifee, PelriTia.CCTRLSignalWatch.Subscribers(Of INSAnalyzeNotify)())
        oSignalWatch.UnSubscribeAnalyzeNotification(sHandle)
        Assert.DoesNotContain(oNotifee, PelriTia.CCTRLSignalWatch.Subscribers(Of INSAnalyzeNotify)())
        ' A subscriber of the analysis that is also an order listener (the trade plans) is not told of orders: it passes them on to the control.
        Dim oBoth As INSAnalyzeNotify = CFake.Make(Of INSAnalyzeNotify)(Function(s, a) Nothing)
        ' Cleared so the second subscription writes a fresh handle, and the later unsubscribe
        ' removes that one rather than the first.
        sHandle = ""
        oSignalWatch.SubscribeAnalyzeNotification(oBoth, sHandle)
        ' The DirectCast has to succeed for the check to run, so the fake must support both
        ' interfaces. Even so, it does not appear among the order listeners.
        Assert.DoesNotContain(DirectCast(oBoth, IOrderEventsNotify), PelriTia.CCTRLSignalWatch.Subscribers(Of IOrderEventsNotify)())
        ' Removing it leaves the shared subscriber list as it was for other tests.
        oSignalWatch.UnSubscribeAnalyzeNotification(sHandle)
    End Sub

    <Fact>
    Public Sub SignalWatchOpensReadsAndClosesTheProfileOfTheMainProgram()
        ' The main program's command queue and trade periods, as its start makes them; a new profile of its own.
        Dim sProfile As String = "t" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' goIni is global state, so it is saved here, swapped for an INI with a random name in the
        ' temp folder, and put back in the Finally block.
        Dim oSavedIni As OTUtility2008.CIni = OTUtility2008.modMain.goGlobals.goIni
        OTUtility2008.modMain.goGlobals.goIni = New OTUtility2008.CIni(IO.Path.Combine(IO.Path.GetTempPath(), sProfile & ".otd"), "INI")
        AlbeTix.modOTError.InitError(IO.Path.GetTempPath(), "PelriTiaTests.log")
        Dim oCallback As New OTCore2008.COTProcessCallback
        ' The callback is installed globally so the control, which receives no reference to it,
        ' can still reach the main program.
        OTUtility2008.modMain.goOTProcessCallback = oCallback
        StrategyTests.StartObjects()
        Dim oSignalWatch As IOTSignalWatch = New PelriTia.CCTRLSignalWatch
        Try
            ' The profile must exist before OpenProfile can open it. CreateProfile writes its .otp
            ' file under AppPath\Profiles, which the Finally block deletes.
            Assert.True(oCallback.CreateProfile(sProfile))
            Assert.True(oSignalWatch.OpenProfile(sProfile, True))
            Dim tSettings As New TypeAnalyzeSettings
            ' tSettings is filled by the call. Its dMarketDate is compared below with the daily
            ' default trade period at the same compression of 1.
            oSignalWatch.GetAnalyzeSettings(enuPeriodicity.enuPeriodDaily, 1, tSettings)
            Dim oDaily As INSTradePeriodPC = OTUtility2008.modMain.goTradePeriodMgr.DefaultTP(enuPeriodicity.enuPeriodDaily, 1)
            Assert.Equal(oSignalWatch.GetMarketDate(oDaily), tSettings.dMarketDate)
            oSignalWatch.CloseProfile()
            ' CloseProfile must clear both the global profile object and its database, not only
            ' one of them.
            Assert.Null(OTUtility2008.modMain.goProfile)
            Assert.Null(OTUtility2008.modMain.goGlobals.gdbProfile)
        Finally
            IO.File.Delete(IO.Path.Combine(OTUtility2008.modAppUtils.AppPath(), "Profiles", sProfile & ".otp"))
            OTUtility2008.modMain.goOTProcessCallback = Nothing
            OTUtility2008.modMain.goGlobals.goIni = oSavedIni
        End Try
    End Sub

End Class
