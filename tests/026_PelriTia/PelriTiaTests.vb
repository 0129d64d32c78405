Imports Xunit
Imports AlbeTix

''' <summary>026's controls as the main program and the pilot language reach them (by ProgID, through the interfaces).</summary>
Public Class PelriTiaTests

    Private Class CNotifee
        Implements INSAnalyzeNotify
        Public ReadOnly Property Name As String Implements INSAnalyzeNotify.Name
            Get
                Return "test"
            End Get
        End Property
        Public Sub NotifyVote(sSymbol As String, sCountry As String, sExchange As String, nSymbolType As enuSymbolType, nPeriodicity As enuPeriodicity, nCompression As Short, sProfile As String, sStrategy As String, nCurrentSignal As Integer, nCurrentAdv As Short, nPreviousSignal As Integer, nPreviousAdv As Short, nCurrentSignalUnMasked As Integer, nPreviousSignalUnMasked As Integer) Implements INSAnalyzeNotify.NotifyVote
        End Sub
    End Class

    <Fact>
    Public Sub ControlsAreCreatedByProgIDAndReportTheProgramNotStarted()
        Dim oWalkForward As IOTWalkForward = CreateObject("OT2008.CCtrlWalkforward")
        Dim oSignalWatch As IOTSignalWatch = CreateObject("OT2008.CCTRLSignalWatch")
        Dim bInitialized As Boolean = True, bExisting As Boolean = True
        oWalkForward.OTStatus(bInitialized, bExisting)
        Assert.False(bInitialized)
        Assert.False(oSignalWatch.Initialized)
        Assert.Equal(0, oSignalWatch.CommandCount)
        Assert.Throws(Of InvalidOperationException)(Sub() oWalkForward.ReloadAllData())
    End Sub

    <Fact>
    Public Sub SubscriptionGetsAHandleAndEndsWithIt()
        Dim oSignalWatch As IOTSignalWatch = New PelriTia.CCTRLSignalWatch
        Dim oNotifee As New CNotifee, sHandle As String = ""
        oSignalWatch.SubscribeAnalyzeNotification(oNotifee, sHandle)
        Assert.NotEqual("", sHandle)
        Assert.Contains(oNotifee, PelriTia.CCTRLSignalWatch.Subscribers(Of INSAnalyzeNotify)())
        oSignalWatch.UnSubscribeAnalyzeNotification(sHandle)
        Assert.DoesNotContain(oNotifee, PelriTia.CCTRLSignalWatch.Subscribers(Of INSAnalyzeNotify)())
    End Sub

End Class
