Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

' The piece of CDataServer that holds its collections and creates it with its real-time manager.
Partial Public Class CDataServer

    ''' <summary>Data objects by CProcessUtils.Key.</summary>
    Private mcolRTData As SortedList(Of String, CRTData)
    ''' <summary>Data objects by the provider's symbol handle.</summary>
    Private mcolHandles As SortedList(Of Integer, CRTData)
    ''' <summary>Data objects whose data request has not been answered yet.</summary>
    Private mcolTimeout As SortedList(Of String, CRTData)
    ''' <summary>Data objects held open (KeepReference) whatever their subscribers do.</summary>
    Private mcolKeep As SortedList(Of String, CRTData)

    Public Sub New()
        mcolRTData = New SortedList(Of String, CRTData)
        mcolHandles = New SortedList(Of Integer, CRTData)
        mcolTimeout = New SortedList(Of String, CRTData)
        mcolKeep = New SortedList(Of String, CRTData)
        moPCS = New SortedList(Of String, CPeriod)
        moPaused = New Stack(Of Boolean)
        mnLoginStatus = enuErrorCode.RTS_NOT_INITIALIZED
        moRTProvider = New OTRTManager2008.RTManager
        moRTProvider.EventsSubscribe(Me)
    End Sub

End Class
