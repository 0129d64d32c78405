Option Strict Off
Option Explicit On

Imports AlbeTix

''' <summary>
''' The brokerage engine's access to the program's data: data objects through the program's signal watch
''' (GetDataReferenceEx / FreeDataReferenceEx) on behalf of the brokerage's listeners (fulcrum and trade plan
''' managers, clients), data packets through the program's DP manager.
''' </summary>
Public Class CDataManager
    Implements IDataManager

    Private moSignalWatch As IOTSignalWatch
    Private moDPMgr As IOTDPMgr
    Private ReadOnly mlstNotify As New List(Of IOTDataNotify)
    Private ReadOnly mlstNotifyTicks As New List(Of IOTDataNotifyTicks)
    ''' <summary>Data objects held for a listener, by symbol key and listener.</summary>
    Private ReadOnly mcolRefs As New Dictionary(Of String, List(Of KeyValuePair(Of Object, IOTRTData)))(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal oSignalWatch As IOTSignalWatch, ByVal oDPMgr As IOTDPMgr)
        moSignalWatch = oSignalWatch
        moDPMgr = oDPMgr
    End Sub

    ''' <summary>
    ''' Builds the dictionary key by joining symbol, country, exchange and the symbol type's integer
    ''' value with "|". For example, "IBM", "US", "NYSE" with a type of value 1 give
    ''' "IBM|US|NYSE|1". Because mcolRefs compares keys case-insensitively, "ibm|us|nyse|1" finds
    ''' the same entry.
    ''' </summary>
    Private Shared Function Key(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As String
        Return sSymbol & "|" & sCountry & "|" & sExchange & "|" & CInt(nSymbolType)
    End Function

    ''' <summary>
    ''' Records one reference that the signal watch handed out for oListener, so FreeRefs can later
    ''' give it back.
    ''' </summary>
    Private Sub AddRef(ByVal sKey As String, ByVal oListener As Object, ByVal oData As IOTRTData)
        Dim lst As List(Of KeyValuePair(Of Object, IOTRTData)) = Nothing
        ' A Nothing data object is not recorded, so nothing is freed for it later and no empty
        ' list is created.
        If oData Is Nothing Then Exit Sub
        If Not mcolRefs.TryGetValue(sKey, lst) Then
            lst = New List(Of KeyValuePair(Of Object, IOTRTData))
            mcolRefs.Add(sKey, lst)
        End If
        ' Duplicates are kept: calling Notify twice for the same listener and symbol adds two
        ' entries, and each one needs its own UnNotify.
        lst.Add(New KeyValuePair(Of Object, IOTRTData)(oListener, oData))
    End Sub

    ''' <summary>Frees the references oListener holds (on one symbol, or on all when sKey is Nothing).</summary>
    Private Sub FreeRefs(ByVal sKey As String, ByVal oListener As Object)
        ' Walks a copy of the keys, because removing an emptied entry from mcolRefs while
        ' enumerating it directly would throw.
        For Each sRefKey As String In New List(Of String)(mcolRefs.Keys)
            If sKey IsNot Nothing AndAlso StrComp(sRefKey, sKey, CompareMethod.Text) <> 0 Then Continue For
            Dim lst As List(Of KeyValuePair(Of Object, IOTRTData)) = mcolRefs(sRefKey)
            ' Goes backwards so that RemoveAt does not shift entries that have not been visited
            ' yet.
            For i As Integer = lst.Count - 1 To 0 Step -1
                If lst(i).Key Is oListener Then
                    ' The listener is passed in whichever role it implements, and TryCast gives
                    ' Nothing for the other role. This mirrors the arguments that Notify and
                    ' NotifyTicks passed when taking the reference.
                    moSignalWatch.FreeDataReferenceEx(lst(i).Value, TryCast(oListener, IOTDataNotify), TryCast(oListener, IOTDataNotifyTicks))
                    lst.RemoveAt(i)
                    ' With a key, one call frees a single reference, matching one Notify. With
                    ' Nothing, every reference the listener holds under every key is freed.
                    If sKey IsNot Nothing Then Exit For
                End If
            Next
            ' Dropping emptied lists makes ContainsDataObject return False once the last listener
            ' lets go of a symbol.
            If lst.Count = 0 Then mcolRefs.Remove(sRefKey)
        Next
    End Sub

    Public Sub AddNotify(ByVal oDataNotify As IOTDataNotify) Implements IDataManager.AddNotify
        If Not mlstNotify.Contains(oDataNotify) Then mlstNotify.Add(oDataNotify)
    End Sub

    Public Sub AddNotifyTicks(ByVal oDataNotify As IOTDataNotifyTicks) Implements IDataManager.AddNotifyTicks
        If Not mlstNotifyTicks.Contains(oDataNotify) Then mlstNotifyTicks.Add(oDataNotify)
    End Sub

    Public Sub RemoveNotify(ByVal oDataNotify As IOTDataNotify) Implements IDataManager.RemoveNotify
        ' References are freed before the listener leaves the list, because Dispose only walks
        ' listeners that are still in mlstNotify or mlstNotifyTicks.
        FreeRefs(Nothing, oDataNotify)
        mlstNotify.Remove(oDataNotify)
    End Sub

    Public Sub RemoveNotifyTicks(ByVal oDataNotify As IOTDataNotifyTicks) Implements IDataManager.RemoveNotifyTicks
        FreeRefs(Nothing, oDataNotify)
        mlstNotifyTicks.Remove(oDataNotify)
    End Sub

    ''' <summary>oDataNotify is told of the symbol's data changes from now on.</summary>
    Public Sub Notify(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal oDataNotify As IOTDataNotify) Implements IDataManager.Notify
        ' Takes a reference with the listener in the data-change slot and Nothing in the ticks
        ' slot. NotifyTicks below does the reverse.
        AddRef(Key(sSymbol, sCountry, sExchange, nSymbolType), oDataNotify, moSignalWatch.GetDataReferenceEx(sSymbol, sCountry, sExchange, nSymbolType, oDataNotify, Nothing))
    End Sub

    ''' <summary>oDataNotify is told of the symbol's trades from now on.</summary>
    Public Sub NotifyTicks(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal oDataNotify As IOTDataNotifyTicks) Implements IDataManager.NotifyTicks
        AddRef(Key(sSymbol, sCountry, sExchange, nSymbolType), oDataNotify, moSignalWatch.GetDataReferenceEx(sSymbol, sCountry, sExchange, nSymbolType, Nothing, oDataNotify))
    End Sub

    Public Sub UnNotify(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal oDataNotify As IOTDataNotify) Implements IDataManager.UnNotify
        FreeRefs(Key(sSymbol, sCountry, sExchange, nSymbolType), oDataNotify)
    End Sub

    Public Sub UnNotifyTicks(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal oDataNotify As IOTDataNotifyTicks) Implements IDataManager.UnNotifyTicks
        FreeRefs(Key(sSymbol, sCountry, sExchange, nSymbolType), oDataNotify)
    End Sub

    ''' <summary>The symbol's data packet at the periodicity and compression, through the program's DP manager.</summary>
    Public Function GetDP(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As CNSDPBase Implements IDataManager.GetDP
        Dim tDPSymbol As tSymbol
        ' Without a DP manager no packet can be had, and the caller gets Nothing.
        If moDPMgr Is Nothing Then Return Nothing
        ' The manager's result is cast to CNSDPBase, so any other type also comes back as Nothing.
        Return TryCast(moDPMgr.GetDPEx(sSymbol, sCountry, sExchange, nSymbolType, tDPSymbol, nPeriodicity, nCompression, False), CNSDPBase)
    End Function

    ''' <summary>True while a listener of the brokerage holds the symbol's data object.</summary>
    Public Function ContainsDataObject(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As Boolean Implements IDataManager.ContainsDataObject
        Return mcolRefs.ContainsKey(Key(sSymbol, sCountry, sExchange, nSymbolType))
    End Function

    Public Function GetDataObject(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As IOTRTData Implements IDataManager.GetDataObject
        Dim lst As List(Of KeyValuePair(Of Object, IOTRTData)) = Nothing
        ' Any listener's reference is to the symbol's data object, so the first entry's object is
        ' returned.
        If mcolRefs.TryGetValue(Key(sSymbol, sCountry, sExchange, nSymbolType), lst) AndAlso lst.Count > 0 Then Return lst(0).Value
        Return Nothing
    End Function

    ''' <summary>A field of the symbol: real-time when bRealTime, else from its last daily bar. dTimeStamp returns its time.</summary>
    Public Function GetRTFieldValue(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nRTField As enuField, ByVal bRealTime As Boolean, ByRef dTimeStamp As Date) As Double Implements IDataManager.GetRTFieldValue
        Dim oData As IOTRTData = GetDataObject(sSymbol, sCountry, sExchange, nSymbolType)
        ' When no listener holds the symbol, a temporary reference is taken and freed after the
        ' read. This leaves the signal watch's references as they were.
        Dim bOwnReference As Boolean = oData Is Nothing
        Dim dValue As Double
        If bOwnReference Then oData = moSignalWatch.GetDataReference(sSymbol, sCountry, sExchange, nSymbolType, Nothing)
        ' When no data object can be had, the result is 0 and dTimeStamp keeps whatever value the
        ' caller passed in.
        If oData Is Nothing Then Return 0
        dValue = GetRTFieldValueEx(oData, nRTField, bRealTime, dTimeStamp)
        If bOwnReference Then moSignalWatch.FreeDataReference(oData, Nothing)
        Return dValue
    End Function

    Public Function GetRTFieldValueEx(ByVal oRTData As IOTRTData, ByVal nRTField As enuField, ByVal bRealTime As Boolean, ByRef dTimeStamp As Date) As Double Implements IDataManager.GetRTFieldValueEx
        If bRealTime Then
            ' For real-time reads the time stamp is always the last trade time, whichever field is
            ' asked for.
            dTimeStamp = oRTData.GetRTFieldDate(enuField.TradeTime)
            Return oRTData.GetRTFieldDouble(nRTField)
        End If
        ' For end-of-day reads, GetEODSingle itself fills dTimeStamp with the bar's time.
        Return oRTData.GetEODSingle(nRTField, dTimeStamp)
    End Function

    ''' <summary>The last bar of the packet: its record, date and close (-1, Date.MinValue, 0 when it has none).</summary>
    Public Sub GetLastBarInfo(ByVal oDP As CNSDPBase, ByRef nEndRec As Integer, ByRef dEndDate As Date, ByRef dLastClose As Double) Implements IDataManager.GetLastBarInfo
        ' An empty or missing packet yields the documented sentinels, so callers can test nEndRec
        ' < 0 before indexing.
        If oDP Is Nothing OrElse oDP.NumRec = 0 Then
            nEndRec = -1
            dEndDate = Date.MinValue
            dLastClose = 0
            Exit Sub
        End If
        ' The last record is NumRec - 1. For example, a packet with 250 bars gives nEndRec 249,
        ' and its date and close are read at that index.
        nEndRec = oDP.NumRec - 1
        dEndDate = oDP.Date(nEndRec)
        dLastClose = oDP.Close(nEndRec)
    End Sub

    ''' <summary>Frees every data object held for the listeners.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only listeners registered through AddNotify or AddNotifyTicks are walked here. Each list
        ' is copied before the loop.
        For Each oListener As Object In New List(Of Object)(mlstNotify.ToArray())
            FreeRefs(Nothing, oListener)
        Next
        For Each oListener As Object In New List(Of Object)(mlstNotifyTicks.ToArray())
            FreeRefs(Nothing, oListener)
        Next
        ' The lists are cleared only after all their references have been freed.
        mlstNotify.Clear()
        mlstNotifyTicks.Clear()
    End Sub

    Public Function ResolveSymbol(ByRef tSymbolToResolve As tSymbol, ByRef tRefSymbol As tSymbol, ByRef tSymbolResolved As tSymbol) As Boolean Implements IDataManager.ResolveSymbol
        ' As with GetDP, having no DP manager means no symbol can be resolved.
        If moDPMgr Is Nothing Then Return False
        Return moDPMgr.ResolveSymbol(tSymbolToResolve, tRefSymbol, tSymbolResolved)
    End Function

End Class
