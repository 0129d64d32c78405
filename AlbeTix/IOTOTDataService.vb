''' <summary>
''' Implements some common services like DP symbol conversions etc
''' </summary>
<Runtime.InteropServices.Guid("831B9702-26B0-4b0c-8FD2-317B33EC6132")> _
Public Interface IOTOTDataService

	''' <summary>
	''' Two reference symbols go in, and the resolved symbol comes back through the ByRef
	''' tSymbolResolved alongside the Boolean.
	''' </summary>
	Function ResolveSymbol(ByRef tSymbolToResolve As tSymbol, ByRef tRefSymbol As tSymbol, ByRef tSymbolResolved As tSymbol) As Boolean

	''' <summary>
	''' Converts from the online symbol form to the data form, returning the four parts ByRef; the
	''' symbol type is a plain Integer here, not enuSymbolType.
	''' </summary>
	Sub ConvertOnlineSymbolToDPSymbol(
		ByVal sSymbol As String,
		ByVal sCountry As String,
		ByVal sExchange As String,
		ByVal nSymbolType As Integer,
		ByRef sDPSymbol As String,
		ByRef sDPCountry As String,
		ByRef sDPExchange As String,
		ByRef nDPSymbolType As Integer)

	''' <summary>
	''' This is the reverse conversion with the same shape, data form in and online form out through
	''' ByRef parameters.
	''' </summary>
	Sub ConvertDPSymbolToOnlSymbol(
		ByVal sDPSymbol As String,
		ByVal sDPCountry As String,
		ByVal sDPExchange As String,
		ByVal nDPSymbolType As Integer,
		ByRef sSymbol As String,
		ByRef sCountry As String,
		ByRef sExchange As String,
		ByRef nSymbolType As Integer)

End Interface
