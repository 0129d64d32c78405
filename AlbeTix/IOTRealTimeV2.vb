' Declares the contract for a real-time data vendor. Initialize receives host, user, password and
' timeout, and OpenSymbol returns an Integer symbol handle. RequestData, RequestFields and
' CloseSymbol take that handle. Advise registers an IOTRealTimeClient sink and returns an Integer
' cookie, which Unadvise takes.
Imports System.Runtime.InteropServices

<Guid("798577D6-BF4E-45C1-A485-8CF19509D8AA")> Public Interface IOTRealTimeV2
   ReadOnly Property VendorName() As String
   ''' <summary>
   ''' Being Default, vendor(service) reports whether that service is connected.
   ''' </summary>
   Default ReadOnly Property Connected(ByVal nService As enuService) As Boolean
   Sub Initialize(ByVal sHost As String, ByVal sUser As String, ByVal sPassword As String, ByVal nTimeOut As Short)
   Sub Terminate()
   Function OpenSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As Integer
   Function RequestData(ByVal lSymbolHandle As Integer, ByVal dStartDateTime As Date, ByVal dEndDateTime As Date, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean
   Property RequestFields(ByVal lSymbolHandle As Integer) As Integer
   Sub CloseSymbol(ByVal lSymbolHandle As Integer)
   Function VendorSymbol(ByVal sOTSymbol As String, ByVal sCountry As String, ByVal sOTExchange As String, ByVal nSymbolType As enuSymbolType) As String
   ''' <summary>
   ''' oRTClient is ByRef, and lAdvEventMask is an Integer bit mask passed with it.
   ''' </summary>
   Function Advise(ByRef oRTClient As IOTRealTimeClient, ByVal lAdvEventMask As Integer) As Integer
   Sub Unadvise(ByVal lCookie As Integer)
   ''' <summary>
   ''' Adds nNumRecs to the RequestData parameters. RequestDataEx2 then adds a download compression
   ''' and a pre/post-market flag.
   ''' </summary>
   Function RequestDataEx(ByVal lSymbolHandle As Integer, ByVal dStartDatetime As Date, ByVal dEndDateTime As Date, ByVal nNumRecs As Integer, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean
   ReadOnly Property EnableFastNotify() As Boolean
   Function RequestDataEx2(ByVal lSymbolHandle As Integer, ByVal dStartDatetime As Date, ByVal dEndDateTime As Date, ByVal nNumRecs As Integer, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nDownloadCompression As Short, ByVal bDownloadPrePostMarketData As Boolean) As Boolean
End Interface
