' Declares a vendor download session. Initialize takes the credentials, a timeout and retry
' counts, then Connect opens the session and Disconnect closes it. In between, GetHistory fetches
' history for one symbol and GetQuote fetches quotes for several symbols on one date.
Option Strict On
Option Explicit On

<Runtime.InteropServices.Guid("7A95FB93-247A-4FC6-A425-2F5F15AFA665")> _
Public Interface IOTDownload
	Sub Initialize(ByVal sUser As String, ByVal sPassword As String, ByVal nTimeOut As Short, ByVal nReTries As Short, ByVal nLoginRetries As Short)
	Function Connect() As Boolean
	Sub Disconnect()
	''' <summary>
	''' The date and price arrays and nNumRecs are ByRef; nNumRecs is a Short, which limits how many
	''' records it can report.
	''' </summary>
	Function GetHistory(ByVal sOTSymbol As String, ByVal sOTExchange As String, ByVal nSymbolType As enuSymbolType, ByVal dStartDate As Date, ByVal dEndDate As Date, ByRef nNumRecs As Short, ByRef adArrDate() As Date, ByRef afArrOpen() As Single, ByRef afArrHigh() As Single, ByRef afArrLow() As Single, ByRef afArrClose() As Single, ByRef afArrVolume() As Single, ByRef afArrOpenInt() As Single) As Boolean
	''' <summary>
	''' The symbol, exchange and type arrays are parallel inputs indexed up to nNumSymbols, and
	''' abArrSuccess flags each symbol in the parallel output arrays.
	''' </summary>
	Function GetQuote(ByVal nNumSymbols As Short, ByRef asArrOTSymbol() As String, ByRef asArrOTExchange() As String, ByRef anArrOTSymbolType() As enuSymbolType, ByVal dQuoteDate As Date, ByRef abArrSuccess() As Boolean, ByRef afArrOpen() As Single, ByRef afArrHigh() As Single, ByRef afArrLow() As Single, ByRef afArrClose() As Single, ByRef afArrVolume() As Single, ByRef afArrOpenInt() As Single) As Boolean
	ReadOnly Property Connected() As Boolean
	ReadOnly Property VendorName() As String
	ReadOnly Property QuotesSeperate() As Boolean
	Function VendorSymbol(ByVal sOTSymbol As String, ByVal sOTExchange As String, ByVal nSymbolType As enuSymbolType) As String
End Interface
