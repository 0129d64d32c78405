Option Strict Off
Option Explicit On

Imports AlbeTix

''' <summary>Subscribes the brokerage's listeners to the program's analysis notifications (through IOTUtility).</summary>
Public Class CAnalyzeManager
    Implements IAnalyzeManager

    Private moOTUtility As IOTUtility
    ''' <summary>
    ''' Maps each subscribed listener to the handle its subscription returned. UnNotify and Dispose
    ''' pass that handle back to end the subscription. A listener is held at most once.
    ''' </summary>
    Private ReadOnly mcolHandles As New Dictionary(Of INSAnalyzeNotify, String)

    Public Sub New(ByVal oOTUtility As IOTUtility)
        moOTUtility = oOTUtility
    End Sub

    Public Sub Notify(ByVal oNotify As INSAnalyzeNotify) Implements IAnalyzeManager.Notify
        Dim sHandle As String = ""
        ' A listener that is already mapped is not subscribed again, so repeated Notify calls
        ' leave a single subscription.
        If mcolHandles.ContainsKey(oNotify) Then Exit Sub
        ' sHandle, as it stands after this call, is stored as the listener's handle.
        moOTUtility.SubscribeAnalyzeNotification(oNotify, sHandle)
        mcolHandles.Add(oNotify, sHandle)
    End Sub

    Public Sub UnNotify(ByVal oNotify As INSAnalyzeNotify) Implements IAnalyzeManager.UnNotify
        Dim sHandle As String = Nothing
        ' An unknown listener has nothing to undo and is ignored.
        If Not mcolHandles.TryGetValue(oNotify, sHandle) Then Exit Sub
        moOTUtility.UnSubscribeAnalyzeNotification(sHandle)
        mcolHandles.Remove(oNotify)
    End Sub

    ''' <summary>Ends every subscription made through this manager.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each sHandle As String In mcolHandles.Values
            moOTUtility.UnSubscribeAnalyzeNotification(sHandle)
        Next
        ' The map is cleared only after the loop, because changing a Dictionary while enumerating
        ' its Values would throw.
        mcolHandles.Clear()
    End Sub

End Class
