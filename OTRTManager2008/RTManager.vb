Option Strict Off
Option Explicit On

Imports System.Reflection

''' <summary>
''' The real-time manager: creates the data vendor's provider (an IOTRealTimeV2) by its ProgID, advises it
''' and passes its events on to the subscriber (the data server). While paused, events are queued and
''' handed on in order when the pause ends.
''' </summary>
Public Class RTManager
    Implements IOTRealTimeClient

    ''' <summary>
    ''' The provider created by CreateObject; Nothing until then and again after DestroyObject.
    ''' Initialize, OpenSymbol, CloseSymbol, RequestFields and RequestDataEx2 call it without a
    ''' check, so CreateObject must come first.
    ''' </summary>
    Private moProvider As IOTRealTimeV2
    Private moEvents As IRTManagerEvents
    Private mnCookie As Integer
    ''' <summary>
    ''' When False, FlushQueue still dequeues events but drops them instead of passing them on, so
    ''' nothing is kept for later.
    ''' </summary>
    Private mbEnabled As Boolean = True
    Private mbPaused As Boolean
    ''' <summary>
    ''' Each queued event is paired with the time it arrived (the Key, read by OldestQueItem) and a
    ''' call that replays it on the subscriber. Access goes through moLock.
    ''' </summary>
    Private ReadOnly moQueue As New Queue(Of KeyValuePair(Of Date, Action(Of IRTManagerEvents)))
    Private ReadOnly moLock As New Object

    ''' <summary>
    ''' There is only one subscriber, so a later call replaces the earlier one.
    ''' </summary>
    Public Sub EventsSubscribe(ByVal oEvents As IRTManagerEvents)
        moEvents = oEvents
    End Sub

    Public Sub EventsUnsubscribe()
        moEvents = Nothing
    End Sub

    ''' <summary>Creates the provider whose ProgId attribute (or full type name) is sProgID.</summary>
    Public Sub CreateObject(ByVal sProgID As String)
        ' The lookup runs before DestroyObject. If the ProgID is unknown, error 429 is raised and
        ' the current provider stays advised.
        Dim oType As Type = FindProgID(sProgID)
        If oType Is Nothing Then Err.Raise(429, "RTManager.CreateObject", "ActiveX component can't create object: " & sProgID)
        DestroyObject()
        moProvider = CType(Activator.CreateInstance(oType), IOTRealTimeV2)
        ' The cookie Advise returns is kept so that DestroyObject can Unadvise this client.
        mnCookie = moProvider.Advise(Me, -1)
    End Sub

    ''' <summary>
    ''' Assemblies already loaded are searched first. Then every .dll in the base folder whose
    ''' simple name is not yet loaded gets loaded. The first non-abstract IOTRealTimeV2 type whose
    ''' ProgId matches, or whose full name matches (both compared case-insensitively), is returned.
    ''' </summary>
    Private Shared Function FindProgID(ByVal sProgID As String) As Type
        Dim lstAssemblies As New List(Of Assembly)(AppDomain.CurrentDomain.GetAssemblies())
        Dim sFolder As String = AppDomain.CurrentDomain.BaseDirectory
        For Each sFile As String In IO.Directory.GetFiles(sFolder, "*.dll")
            Try
                Dim oName As AssemblyName = AssemblyName.GetAssemblyName(sFile)
                If Not lstAssemblies.Exists(Function(a) a.GetName().Name = oName.Name) Then lstAssemblies.Add(Assembly.Load(oName))
            Catch
                'not a .NET assembly
            End Try
        Next
        For Each oAssembly As Assembly In lstAssemblies
            Dim aoTypes() As Type
            Try
                aoTypes = oAssembly.GetTypes()
            Catch ex As ReflectionTypeLoadException
                ' When some types fail to load, the search continues with those that did load, so
                ' one broken type does not hide a provider in the same assembly.
                aoTypes = Array.FindAll(ex.Types, Function(t) t IsNot Nothing)
            End Try
            For Each oType As Type In aoTypes
                If Not GetType(IOTRealTimeV2).IsAssignableFrom(oType) OrElse oType.IsAbstract Then Continue For
                Dim oProgID As Runtime.InteropServices.ProgIdAttribute = CType(Attribute.GetCustomAttribute(oType, GetType(Runtime.InteropServices.ProgIdAttribute)), Runtime.InteropServices.ProgIdAttribute)
                If (oProgID IsNot Nothing AndAlso String.Compare(oProgID.Value, sProgID, True) = 0) OrElse String.Compare(oType.FullName, sProgID, True) = 0 Then Return oType
            Next
        Next
        Return Nothing
    End Function

    Public Sub DestroyObject()
        If moProvider Is Nothing Then Exit Sub
        ' A cookie of 0 means the provider was never advised, so Unadvise is skipped.
        If mnCookie <> 0 Then moProvider.Unadvise(mnCookie)
        mnCookie = 0
        moProvider = Nothing
    End Sub

    Public ReadOnly Property VendorName() As String
        Get
            If moProvider Is Nothing Then Return ""
            Return moProvider.VendorName
        End Get
    End Property

    Public Property Enabled() As Boolean
        Get
            Return mbEnabled
        End Get
        Set(ByVal bEnabled As Boolean)
            mbEnabled = bEnabled
        End Set
    End Property

    Public Property Paused() As Boolean
        Get
            Return mbPaused
        End Get
        Set(ByVal bPaused As Boolean)
            mbPaused = bPaused
            ' Ending a pause replays the queued events at once, in arrival order, on the thread
            ' that sets the property.
            If Not mbPaused Then FlushQueue()
        End Set
    End Property

    Public ReadOnly Property Connected(ByVal nService As enuService) As Boolean
        Get
            If moProvider Is Nothing Then Return False
            Return moProvider.Connected(nService)
        End Get
    End Property

    Public Sub Initialize(ByVal sHost As String, ByVal sUser As String, ByVal sPassword As String, ByVal nTimeOut As Short)
        moProvider.Initialize(sHost, sUser, sPassword, nTimeOut)
    End Sub

    ''' <summary>
    ''' Events still queued are discarded without being delivered. The provider is neither unadvised
    ''' nor released here.
    ''' </summary>
    Public Sub Terminate()
        If moProvider IsNot Nothing Then moProvider.Terminate()
        SyncLock moLock
            moQueue.Clear()
        End SyncLock
    End Sub

    Public Function OpenSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As Integer
        Return moProvider.OpenSymbol(sSymbol, sCountry, sExchange, nSymbolType)
    End Function

    Public Sub CloseSymbol(ByVal lSymbolHandle As Integer)
        moProvider.CloseSymbol(lSymbolHandle)
    End Sub

    Public Property RequestFields(ByVal lSymbolHandle As Integer) As Integer
        Get
            Return moProvider.RequestFields(lSymbolHandle)
        End Get
        Set(ByVal lFields As Integer)
            moProvider.RequestFields(lSymbolHandle) = lFields
        End Set
    End Property

    Public Function RequestDataEx2(ByVal lSymbolHandle As Integer, ByVal dStartDatetime As Date, ByVal dEndDateTime As Date, ByVal nNumRecs As Integer, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nDownloadCompression As Short, ByVal bDownloadPrePostMarketData As Boolean) As Boolean
        Return moProvider.RequestDataEx2(lSymbolHandle, dStartDatetime, dEndDateTime, nNumRecs, nPeriodicity, nCompression, nDownloadCompression, bDownloadPrePostMarketData)
    End Function

    ''' <summary>Events waiting in the queue.</summary>
    Public ReadOnly Property NumEvents() As Integer
        Get
            SyncLock moLock
                Return moQueue.Count
            End SyncLock
        End Get
    End Property

    ''' <summary>When the oldest queued event came in (Date.MinValue with an empty queue).</summary>
    Public ReadOnly Property OldestQueItem() As Date
        Get
            SyncLock moLock
                ' An empty queue gives Date.MinValue rather than raising on Peek.
                If moQueue.Count = 0 Then Return Date.MinValue
                Return moQueue.Peek().Key
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Every event goes through the queue, even when not paused, so a pause that starts mid-flush
    ''' cannot reorder events. The time stamp is local Now.
    ''' </summary>
    Private Sub Raise(ByVal oEvent As Action(Of IRTManagerEvents))
        SyncLock moLock
            moQueue.Enqueue(New KeyValuePair(Of Date, Action(Of IRTManagerEvents))(Now, oEvent))
        End SyncLock
        If Not mbPaused Then FlushQueue()
    End Sub

    ''' <summary>
    ''' The lock is held only to dequeue each item, and the subscriber is called outside it. This
    ''' lets other threads keep queuing while a handler runs. Paused is checked again before each
    ''' item, so a handler that sets Paused stops the replay and leaves the rest queued.
    ''' </summary>
    Private Sub FlushQueue()
        Dim oItem As KeyValuePair(Of Date, Action(Of IRTManagerEvents))
        Do
            SyncLock moLock
                ' Exit Do from inside SyncLock still releases the lock.
                If moQueue.Count = 0 OrElse mbPaused Then Exit Do
                oItem = moQueue.Dequeue()
            End SyncLock
            If moEvents IsNot Nothing AndAlso mbEnabled Then oItem.Value.Invoke(moEvents)
        Loop
    End Sub

#Region " IOTRealTimeClient (the provider's events) "
    Private Sub OnLogon(ByVal nErrCode As enuErrorCode) Implements IOTRealTimeClient.OnLogon
        Raise(Sub(o) o.OnLogon(nErrCode))
    End Sub

    Private Sub OnDisconnect(ByVal nErrCode As enuErrorCode) Implements IOTRealTimeClient.OnDisconnect
        Raise(Sub(o) o.OnDisconnect(nErrCode))
    End Sub

    Private Sub OnConnect() Implements IOTRealTimeClient.OnConnect
        Raise(Sub(o) o.OnConnect())
    End Sub

    Private Sub OnFieldChange(ByVal lSymbolHandle As Integer, ByVal nNumFields As Short, ByRef anArrFields() As enuField, ByRef aoArrvalues() As Object, ByVal bCorrection As Boolean) Implements IOTRealTimeClient.OnFieldChange
        ' Visual Basic lambdas cannot capture ByRef parameters, so the array references are copied
        ' into locals. Only the references are copied; the lambda holds the same arrays the
        ' provider passed.
        Dim anFields() As enuField = anArrFields
        Dim aoValues() As Object = aoArrvalues
        Raise(Sub(o) o.OnFieldChange(lSymbolHandle, nNumFields, anFields, aoValues, bCorrection))
    End Sub

    Private Sub OnDataChange(ByVal lSymbolHandle As Integer, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nNumRecs As Integer, ByRef adArrDateTime() As Double, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single, ByVal bEndOfData As Boolean, ByVal bCorrection As Boolean) Implements IOTRealTimeClient.OnDataChange
        ' With nNumRecs 0, the array bound is -1, which gives an empty array, and the loop does
        ' not run.
        Dim adDates(nNumRecs - 1) As Date
        For i As Integer = 0 To nNumRecs - 1
            ' Each time arrives as an OLE Automation date (days since 12/30/1899, fraction as time
            ' of day). For example, 25569.5 becomes 1/1/1970 12:00. Converting on arrival means
            ' queued events already carry Date values.
            adDates(i) = Date.FromOADate(adArrDateTime(i))
        Next
        Dim afOpens() As Single = afOpen, afHighs() As Single = afHigh, afLows() As Single = afLow, afCloses() As Single = afClose, afVolumes() As Single = afVolume, afOpenInts() As Single = afOpenInt
        ' The replayed call passes the converted dates and the copied array references, so the
        ' subscriber receives Date values, not the provider's doubles.
        Raise(Sub(o) o.OnDataChange(lSymbolHandle, nPeriodicity, nCompression, nNumRecs, adDates, afOpens, afHighs, afLows, afCloses, afVolumes, afOpenInts, bEndOfData, bCorrection))
    End Sub

    Private Sub OnSymbolError(ByVal lSymbolHandle As Integer, ByVal nErrCode As enuErrorCode) Implements IOTRealTimeClient.OnSymbolError
        Raise(Sub(o) o.OnSymbolError(lSymbolHandle, nErrCode))
    End Sub

    Private Sub OnStatusMessage(ByVal sMessage As String) Implements IOTRealTimeClient.OnStatusMessage
        Raise(Sub(o) o.OnStatusMessage(sMessage))
    End Sub

    Private Sub OnUserMessage(ByVal sMessage As String) Implements IOTRealTimeClient.OnUserMessage
        Raise(Sub(o) o.OnUserMessage(sMessage))
    End Sub

    Private Sub OnError(ByVal nErrCode As enuErrorCode, ByVal sErrDesc As String, ByVal sSource As String) Implements IOTRealTimeClient.OnError
        Raise(Sub(o) o.OnError(nErrCode, sErrDesc, sSource))
    End Sub

    Private Sub OnTimeSinceLastUpdate(ByVal lNumSeconds As Integer) Implements IOTRealTimeClient.OnTimeSinceLastUpdate
        Raise(Sub(o) o.OnTimeSinceLastUpdate(lNumSeconds))
    End Sub
#End Region

End Class
