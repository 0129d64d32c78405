Imports System.Runtime.InteropServices

''' <summary>
''' The Guid pins this interface's COM identity. Unmanaged sinks bind to it and to the member order,
''' so neither should change.
''' </summary>
<Guid("805D74FC-BC20-4BBC-B08A-9B37D30AA221")> Public Interface IOTRealTimeClient
   'Sinks for the IOTRealTime interface. Not all sinks need to be implemented.
   Sub OnLogon(ByVal nErrCode As enuErrorCode)
   Sub OnDisconnect(ByVal nErrCode As enuErrorCode)
   Sub OnConnect()
   ''' <summary>
   ''' nNumFields says how many entries of anArrFields and aoArrvalues are filled. The field and the
   ''' value at the same index belong together.
   ''' </summary>
   Sub OnFieldChange(ByVal lSymbolHandle As Integer, ByVal nNumFields As Short, ByRef anArrFields() As enuField, ByRef aoArrvalues() As Object, ByVal bCorrection As Boolean)
   ''' <summary>
   ''' Timestamps arrive as Double rather than Date, beside one Single array per price column.
   ''' nNumRecs entries of each are valid.
   ''' </summary>
   Sub OnDataChange(ByVal lSymbolHandle As Integer, ByVal nPeriodicity As enuPeriodicity, nCompression As Short, ByVal nNumRecs As Integer, ByRef adArrDateTime() As Double, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single, ByVal bEndOfData As Boolean, ByVal bCorrection As Boolean)
   '<CATEGORY> Symbol connect/disconnect
   Sub OnSymbolError(ByVal lSymbolHandle As Integer, ByVal nErrCode As enuErrorCode)
   Sub OnStatusMessage(ByVal sMessage As String)
   Sub OnUserMessage(ByVal sMessage As String) 'UserMessage is to be displayed as is by clients
   Sub OnError(ByVal nErrCode As enuErrorCode, ByVal sErrDesc As String, ByVal sSource As String)
   Sub OnTimeSinceLastUpdate(ByVal lNumSeconds As Integer)
End Interface
