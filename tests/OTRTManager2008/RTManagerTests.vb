Imports Xunit
Imports AlbeTix
Imports OTRTManager2008

''' <summary>The real-time manager creates the provider its ProgID names and hands on the provider's events (held while paused).</summary>
Public Class RTManagerTests
    Implements IRTManagerEvents

    ''' <summary>
    ''' Each event handler appends one line here, so arrival order can be asserted.
    ''' </summary>
    Private ReadOnly mlstEvents As New List(Of String)

    <Fact>
    Public Sub ReplayProviderIsCreatedByProgIDAndItsEventsArePassedOn()
        ' Each tick line holds time, symbol, price and size.
        Dim sTicks As String = IO.Path.GetTempFileName()
        IO.File.WriteAllLines(sTicks, {"2026-12-14 09:31:00,IBM,100.5,200", "2026-12-14 09:32:00,MSFT,30,10", "2026-12-14 09:33:00,IBM,101.25,300"})
        Dim oMgr As New RTManager
        ' Subscribing comes first so that the logon and connect events are caught.
        oMgr.EventsSubscribe(Me)
        ' An unknown ProgID throws.
        Assert.ThrowsAny(Of Exception)(Sub() oMgr.CreateObject("No.Such.Provider"))
        oMgr.CreateObject("OTRTReplay.Provider")
        oMgr.Initialize(sTicks, "", "", 30)
        ' Logon and connect are the only events before any symbol is opened.
        Assert.Equal({"Logon " & enuErrorCode.RTS_NOERROR.ToString(), "Connect"}, mlstEvents.ToArray())

        Dim nHandle As Integer = oMgr.OpenSymbol("IBM", "US", "NYSE", enuSymbolType.Stock)
        ' Pausing before the fields are requested makes the manager hold the field events.
        oMgr.Paused = True
        oMgr.RequestFields(nHandle) = 1
        Dim dWait As Date = Now.AddSeconds(5)
        ' Waits up to 5 seconds for two held events while none reach the handlers.
        Do While oMgr.NumEvents < 2 AndAlso Now < dWait
            Threading.Thread.Sleep(10)
        Loop
        Assert.Equal(2, mlstEvents.Count)
        oMgr.Paused = False
        ' Unpausing delivers the two IBM ticks in order. The MSFT tick never reaches this handle.
        Assert.Equal({"Field " & nHandle & " 100.5", "Field " & nHandle & " 101.25"}, mlstEvents.GetRange(2, 2).ToArray())

        oMgr.RequestDataEx2(nHandle, #12/14/2026#, #12/15/2026#, 0, enuPeriodicity.enuPeriodDaily, 1, 1, False)
        ' The daily bar from IBM's ticks: open 100.5, high and close 101.25, low 100.5, volume 200
        ' + 300.
        Assert.Equal("Bars 1 100.5 101.25 100.5 101.25 500", mlstEvents(4))
    End Sub

    Private Sub OnLogon(ByVal nErrCode As enuErrorCode) Implements IRTManagerEvents.OnLogon
        mlstEvents.Add("Logon " & nErrCode.ToString())
    End Sub
    Private Sub OnConnect() Implements IRTManagerEvents.OnConnect
        mlstEvents.Add("Connect")
    End Sub
    Private Sub OnFieldChange(ByVal lSymbolHandle As Integer, ByVal nNumFields As Short, ByVal anFields() As enuField, ByVal avValues() As Object, ByVal bCorrection As Boolean) Implements IRTManagerEvents.OnFieldChange
        ' Finds the Last field by its position in anFields. Invariant culture keeps "100.5" from
        ' turning into "100,5".
        mlstEvents.Add("Field " & lSymbolHandle & " " & CSng(avValues(Array.IndexOf(anFields, enuField.Last))).ToString(Globalization.CultureInfo.InvariantCulture))
    End Sub
    Private Sub OnDataChange(ByVal lSymbolHandle As Integer, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nNumRecs As Integer, ByVal adDateTime() As Date, ByVal afOpen() As Single, ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal afVolume() As Single, ByVal afOpenInt() As Single, ByVal bEndOfData As Boolean, ByVal bCorrection As Boolean) Implements IRTManagerEvents.OnDataChange
        ' Only the first bar of the batch is recorded.
        mlstEvents.Add(String.Format(Globalization.CultureInfo.InvariantCulture, "Bars {0} {1} {2} {3} {4} {5}", nNumRecs, afOpen(0), afHigh(0), afLow(0), afClose(0), afVolume(0)))
    End Sub
    Private Sub OnDisconnect(ByVal nErrCode As enuErrorCode) Implements IRTManagerEvents.OnDisconnect
    End Sub
    Private Sub OnSymbolError(ByVal lSymbolHandle As Integer, ByVal nErrCode As enuErrorCode) Implements IRTManagerEvents.OnSymbolError
    End Sub
    Private Sub OnStatusMessage(ByVal sMessage As String) Implements IRTManagerEvents.OnStatusMessage
    End Sub
    Private Sub OnUserMessage(ByVal sMessage As String) Implements IRTManagerEvents.OnUserMessage
    End Sub
    Private Sub OnError(ByVal nErrCode As enuErrorCode, ByVal sErrDesc As String, ByVal sSource As String) Implements IRTManagerEvents.OnError
    End Sub
    Private Sub OnTimeSinceLastUpdate(ByVal nNumSeconds As Integer) Implements IRTManagerEvents.OnTimeSinceLastUpdate
    End Sub
    Private Sub OnMultiFieldChange(ByVal lSymbolHandle As Integer, ByVal nNumFieldChanges As Integer, ByVal atFieldChanges() As t_RTFieldChange) Implements IRTManagerEvents.OnMultiFieldChange
    End Sub

End Class
