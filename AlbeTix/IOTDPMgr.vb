' Declares a manager that hands out data objects and trading calendars by symbol, periodicity and
' compression, resolves and converts symbols, and checks list membership. GetDataReference returns
' a data object and also passes out an IOTRTData handle by reference. FreeDataReference takes that
' handle back, so the two calls are used in pairs.
Option Strict On
Option Explicit On

<Runtime.InteropServices.Guid("F47B88C2-772C-44C1-8ED2-3F9BD1C4A26E")> _
Public Interface IOTDPMgr
	''' <summary>
	''' tDPSymbol is ByRef and bUselDP is a flag; this takes the same arguments as GetDataReference
	''' except the handle.
	''' </summary>
	Function GetDPEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByRef tDPSymbol As tSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal bUselDP As Boolean) As IOTDP
	Function GetDataReference(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByRef tDPSymbol As tSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal bUselDP As Boolean, ByRef oRTData As IOTRTData) As IOTDP
	Sub FreeDataReference(ByVal oRTData As IOTRTData)
	Function GetTradePeriod(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As INSTradePeriodPC
    ''' <summary>
    ''' The confirming symbol's four identity parts come back through the ByRef parameters.
    ''' </summary>
    Sub GetConfirmingSymbolOT(ByVal nType As enuDPConfirmation, ByVal sDPSymbol As String, ByVal sDPCountry As String, ByVal sDPExchange As String, ByVal nDPSymbolType As enuSymbolType, ByRef sSymbol As String, ByRef sCountry As String, ByRef sExchange As String, ByRef nSymbolType As enuSymbolType)
	Function GetSymbolObject(ByVal oDP As IOTDP) As INSSymbol
	Function CreateDP(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As IOTDP
	''' <summary>
	''' This has the same signature as ResolveSymbol in IOTOTDataService: two input symbols and a
	''' ByRef resolved one.
	''' </summary>
	Function ResolveSymbol(ByRef tSymbolToResolve As tSymbol, ByRef tRefSymbol As tSymbol, ByRef tSymbolResolved As tSymbol) As Boolean
	Function InList(ByVal sList As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As Boolean
End Interface
