' Routes market data to listeners and hands out data objects per symbol. Listeners register in two
' flavors, bars through IOTDataNotify and ticks through IOTDataNotifyTicks. Each can register
' either without a symbol through AddNotify or for one symbol through Notify, and each form has
' its matching removal. GetDP returns a data object for a given periodicity and compression, and
' GetDataObject returns the real-time data for a symbol.
Imports System.Runtime.InteropServices

<System.Runtime.InteropServices.Guid("39F8EE79-B436-4761-BCAD-0D6AEB9B962A")> _
Public Interface IDataManager
    Inherits IDisposable
    Sub AddNotify(ByVal oDataNotify As IOTDataNotify)
    Sub AddNotifyTicks(ByVal oDataNotify As IOTDataNotifyTicks)
    Sub RemoveNotify(ByVal oDataNotify As IOTDataNotify)
    Sub RemoveNotifyTicks(ByVal oDataNotify As IOTDataNotifyTicks)
    Sub Notify(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal oDataNotify As IOTDataNotify)
    Sub NotifyTicks(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal oDataNotify As IOTDataNotifyTicks)
    Sub UnNotify(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal oDataNotify As IOTDataNotify)
    Sub UnNotifyTicks(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal oDataNotify As IOTDataNotifyTicks)
    Function GetDP(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, _
    ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As CNSDPBase
    Function ContainsDataObject(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As Boolean
    Function GetDataObject(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As IOTRTData
    ''' <summary>
    ''' GetRTFieldValueEx does the same lookup from a real-time data object already in hand instead
    ''' of the four symbol fields. Both pass the value's time back through dTimeStamp.
    ''' </summary>
    Function GetRTFieldValue(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nRTField As enuField, ByVal bRealTime As Boolean, ByRef dTimeStamp As Date) As Double
    Function GetRTFieldValueEx(ByVal oRTData As IOTRTData, ByVal nRTField As enuField, ByVal bRealTime As Boolean, ByRef dTimeStamp As Date) As Double
    Sub GetLastBarInfo(ByVal oDP As CNSDPBase, ByRef nEndRec As Integer, ByRef dEndDate As Date, ByRef dLastClose As Double)
    Function ResolveSymbol(ByRef tSymbolToResolve As tSymbol, ByRef tRefSymbol As tSymbol, ByRef tSymbolResolved As tSymbol) As Boolean
End Interface
