' STAND-IN: replaces the data vendors' real-time providers (outside code). Created by the program's real-time
' manager through its ProgID "OTRTReplay.Provider" (the login settings' ProgID selects it); the host name of the
' login is the tick file on this machine, one trade a line: "yyyy-MM-dd HH:mm:ss,SYMBOL,price,size".
' Opening a symbol and asking for its fields replays that symbol's trades (last, size, time) in file order;
' a data request answers with bars built from the symbol's trades in the requested period.

Imports System.IO
Imports System.Globalization
Imports System.Runtime.InteropServices

Namespace RTProvider

    <ProgId("OTRTReplay.Provider")>
    Public Class CTickReplay
        Implements IOTRealTimeV2

        Private Structure TypeTick
            Public dTime As Date
            Public sSymbol As String
            Public fPrice As Single
            Public fSize As Single
        End Structure

        Private moClient As IOTRealTimeClient
        Private mlstTicks As New List(Of TypeTick)
        Private mbConnected As Boolean
        Private ReadOnly mcolSymbols As New Dictionary(Of Integer, String)
        Private ReadOnly mcolFields As New Dictionary(Of Integer, Integer)
        Private mnLastHandle As Integer

        Public ReadOnly Property VendorName() As String Implements IOTRealTimeV2.VendorName
            Get
                Return "Tick Replay"
            End Get
        End Property

        Public ReadOnly Property Connected(ByVal nService As enuService) As Boolean Implements IOTRealTimeV2.Connected
            Get
                Return mbConnected
            End Get
        End Property

        Public ReadOnly Property EnableFastNotify() As Boolean Implements IOTRealTimeV2.EnableFastNotify
            Get
                Return False
            End Get
        End Property

        Public Function Advise(ByRef oRTClient As IOTRealTimeClient, ByVal lAdvEventMask As Integer) As Integer Implements IOTRealTimeV2.Advise
            moClient = oRTClient
            Return 1
        End Function

        Public Sub Unadvise(ByVal lCookie As Integer) Implements IOTRealTimeV2.Unadvise
            moClient = Nothing
        End Sub

        ''' <summary>Reads the tick file sHost; logs on when it can be read.</summary>
        Public Sub Initialize(ByVal sHost As String, ByVal sUser As String, ByVal sPassword As String, ByVal nTimeOut As Short) Implements IOTRealTimeV2.Initialize
            mlstTicks.Clear()
            If Not File.Exists(sHost) Then
                moClient.OnLogon(enuErrorCode.enuErrorInvalidHostAddress)
                Exit Sub
            End If
            For Each sLine As String In File.ReadAllLines(sHost)
                Dim asFields() As String = sLine.Split(","c)
                If asFields.Length < 4 Then Continue For
                mlstTicks.Add(New TypeTick With {.dTime = Date.ParseExact(asFields(0).Trim, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture),
                    .sSymbol = UCase(asFields(1).Trim), .fPrice = Single.Parse(asFields(2), CultureInfo.InvariantCulture), .fSize = Single.Parse(asFields(3), CultureInfo.InvariantCulture)})
            Next
            mbConnected = True
            moClient.OnLogon(enuErrorCode.RTS_NOERROR)
            moClient.OnConnect()
        End Sub

        Public Sub Terminate() Implements IOTRealTimeV2.Terminate
            If mbConnected AndAlso moClient IsNot Nothing Then moClient.OnDisconnect(enuErrorCode.enuSuccess)
            mbConnected = False
            mcolSymbols.Clear()
        End Sub

        Public Function OpenSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As Integer Implements IOTRealTimeV2.OpenSymbol
            SyncLock mcolSymbols
                mnLastHandle += 1
                mcolSymbols.Add(mnLastHandle, UCase(sSymbol))
                Return mnLastHandle
            End SyncLock
        End Function

        Public Sub CloseSymbol(ByVal lSymbolHandle As Integer) Implements IOTRealTimeV2.CloseSymbol
            SyncLock mcolSymbols
                mcolSymbols.Remove(lSymbolHandle)
            End SyncLock
        End Sub

        ''' <summary>Setting fields for an open symbol replays its trades.</summary>
        Public Property RequestFields(ByVal lSymbolHandle As Integer) As Integer Implements IOTRealTimeV2.RequestFields
            Get
                Dim nFields As Integer
                mcolFields.TryGetValue(lSymbolHandle, nFields)
                Return nFields
            End Get
            Set(ByVal nFields As Integer)
                Dim bStart As Boolean = nFields <> 0 AndAlso RequestFields(lSymbolHandle) = 0
                mcolFields(lSymbolHandle) = nFields
                If bStart Then Threading.ThreadPool.QueueUserWorkItem(Sub(o) Replay(lSymbolHandle))
            End Set
        End Property

        Private Sub Replay(ByVal lSymbolHandle As Integer)
            Dim sSymbol As String = Nothing
            If Not mcolSymbols.TryGetValue(lSymbolHandle, sSymbol) Then Exit Sub
            For Each tTick As TypeTick In mlstTicks.ToArray()
                If tTick.sSymbol <> sSymbol Then Continue For
                If Not mbConnected OrElse Not mcolSymbols.ContainsKey(lSymbolHandle) OrElse moClient Is Nothing Then Exit Sub
                Dim anFields() As enuField = {enuField.Last, enuField.TradeSize, enuField.TradeTime}
                Dim aoValues() As Object = {tTick.fPrice, tTick.fSize, tTick.dTime}
                moClient.OnFieldChange(lSymbolHandle, 3, anFields, aoValues, False)
            Next
        End Sub

        Public Function VendorSymbol(ByVal sOTSymbol As String, ByVal sCountry As String, ByVal sOTExchange As String, ByVal nSymbolType As enuSymbolType) As String Implements IOTRealTimeV2.VendorSymbol
            Return UCase(sOTSymbol)
        End Function

        Public Function RequestData(ByVal lSymbolHandle As Integer, ByVal dStartDateTime As Date, ByVal dEndDateTime As Date, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean Implements IOTRealTimeV2.RequestData
            Return RequestDataEx2(lSymbolHandle, dStartDateTime, dEndDateTime, 0, nPeriodicity, nCompression, nCompression, False)
        End Function

        Public Function RequestDataEx(ByVal lSymbolHandle As Integer, ByVal dStartDatetime As Date, ByVal dEndDateTime As Date, ByVal nNumRecs As Integer, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean Implements IOTRealTimeV2.RequestDataEx
            Return RequestDataEx2(lSymbolHandle, dStartDatetime, dEndDateTime, nNumRecs, nPeriodicity, nCompression, nCompression, False)
        End Function

        ''' <summary>Answers with bars (minutes x compression, else days) built from the symbol's trades between the dates.</summary>
        Public Function RequestDataEx2(ByVal lSymbolHandle As Integer, ByVal dStartDatetime As Date, ByVal dEndDateTime As Date, ByVal nNumRecs As Integer, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nDownloadCompression As Short, ByVal bDownloadPrePostMarketData As Boolean) As Boolean Implements IOTRealTimeV2.RequestDataEx2
            Dim sSymbol As String = Nothing
            Dim colBars As New SortedList(Of Date, Single())
            If Not mcolSymbols.TryGetValue(lSymbolHandle, sSymbol) Then Return False
            For Each tTick As TypeTick In mlstTicks
                If tTick.sSymbol <> sSymbol OrElse tTick.dTime < dStartDatetime OrElse tTick.dTime > dEndDateTime Then Continue For
                Dim dBar As Date
                If nPeriodicity = enuPeriodicity.enuPeriodMinutes Then
                    Dim nMinutes As Integer = CInt(Math.Max(1, nCompression))
                    dBar = tTick.dTime.Date.AddMinutes(Math.Floor(tTick.dTime.TimeOfDay.TotalMinutes / nMinutes) * nMinutes)
                Else
                    dBar = tTick.dTime.Date
                End If
                Dim afBar() As Single = Nothing
                If Not colBars.TryGetValue(dBar, afBar) Then
                    colBars.Add(dBar, New Single() {tTick.fPrice, tTick.fPrice, tTick.fPrice, tTick.fPrice, tTick.fSize})
                Else
                    afBar(1) = Math.Max(afBar(1), tTick.fPrice) : afBar(2) = Math.Min(afBar(2), tTick.fPrice)
                    afBar(3) = tTick.fPrice : afBar(4) += tTick.fSize
                End If
            Next
            Dim n As Integer = colBars.Count
            Dim adDate(n - 1) As Double, afO(n - 1) As Single, afH(n - 1) As Single, afL(n - 1) As Single, afC(n - 1) As Single, afV(n - 1) As Single, afOI(n - 1) As Single
            For i As Integer = 0 To n - 1
                adDate(i) = colBars.Keys(i).ToOADate()
                afO(i) = colBars.Values(i)(0) : afH(i) = colBars.Values(i)(1) : afL(i) = colBars.Values(i)(2) : afC(i) = colBars.Values(i)(3) : afV(i) = colBars.Values(i)(4)
            Next
            moClient.OnDataChange(lSymbolHandle, nPeriodicity, nCompression, n, adDate, afO, afH, afL, afC, afV, afOI, True, False)
            Return True
        End Function

    End Class

End Namespace
