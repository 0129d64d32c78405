' Declares callbacks for connection state, status and user messages, errors, time since the last
' update, and data changes, with symbols identified by an integer handle.
Option Strict On
Option Explicit On


<System.Runtime.InteropServices.Guid("B6A52AD4-AFFD-4034-9C1B-8FAB6CACEFAF")> _
Public Interface IRTManagerEvents
    Sub OnLogon(ByVal nErrCode As enuErrorCode)
    Sub OnDisconnect(ByVal nErrCode As enuErrorCode)
    Sub OnConnect()
    Sub OnSymbolError(ByVal lSymbolHandle As Integer, ByVal nErrCode As enuErrorCode)
    Sub OnStatusMessage(ByVal sMessage As String)
    Sub OnUserMessage(ByVal sMessage As String)
    Sub OnError(ByVal nErrCode As enuErrorCode, ByVal sErrDesc As String, ByVal sSource As String)
    Sub OnTimeSinceLastUpdate(ByVal nNumSeconds As Integer)
    ''' <summary>
    ''' Bar data arrives as parallel arrays, one element per record, with nNumRecs passed alongside
    ''' them. Element i of every array belongs to the same bar, while bEndOfData and bCorrection
    ''' apply to the whole batch.
    ''' </summary>
    Sub OnDataChange(ByVal lSymbolHandle As Integer, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nNumRecs As Integer, _
            ByVal adDateTime() As Date, ByVal afOpen() As Single, ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, _
            ByVal afVolume() As Single, ByVal afOpenInt() As Single, ByVal bEndOfData As Boolean, ByVal bCorrection As Boolean)
    ''' <summary>
    ''' anFields and avValues pair up by index; the values are typed Object, so under Option Strict
    ''' each one needs an explicit conversion to the type of its field.
    ''' </summary>
    Sub OnFieldChange(ByVal lSymbolHandle As Integer, ByVal nNumFields As Short, ByVal anFields() As enuField, ByVal avValues() As Object, ByVal bCorrection As Boolean)
    Sub OnMultiFieldChange(ByVal lSymbolHandle As Integer, ByVal nNumFieldChanges As Integer, ByVal atFieldChanges() As t_RTFieldChange)
End Interface
