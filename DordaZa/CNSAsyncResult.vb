Option Strict On
Option Explicit On 

Imports OTUtility2008

''' <summary>
''' Completion of work that finishes on another thread. CheckForError rethrows whatever Exception
''' holds at that moment, so the completing side sets Exception before SignalCompletion; a waiter
''' woken earlier could check before the failure is recorded. Waiters use AsyncWaitHandle or poll
''' IsCompleted.
''' </summary>
Friend Class CNSAsyncResult
    Implements IAsyncResult

#Region "Private members"

    Private moState As Object
    Private moCallback As AsyncCallback
    Private mbCompleted As Boolean
    ''' <summary>
    ''' A ManualResetEvent stays signalled once Set, so a wait that starts after completion returns
    ''' at once instead of blocking.
    ''' </summary>
    Private moWaitHandle As System.Threading.ManualResetEvent
    Private moException As Exception
    Private moSyncLock As CNSLock

#End Region

    Public Sub New(ByVal oState As Object, ByVal oCallback As AsyncCallback)
        moCallback = oCallback
        moState = oState
        moSyncLock = New CNSLock("", "NSAsyncResult", 10000)
        moSyncLock.AcquireWriterLock()
        Try
            ' Created unsignalled, so any wait on AsyncWaitHandle blocks until SignalCompletion
            ' calls Set.
            moWaitHandle = New System.Threading.ManualResetEvent(False)
            mbCompleted = False
        Finally
            moSyncLock.ReleaseWriterLock()
        End Try
    End Sub

    Public ReadOnly Property AsyncState() As Object Implements IAsyncResult.AsyncState
        Get
            Return moState
        End Get
    End Property

    Public ReadOnly Property AsyncWaitHandle() As System.Threading.WaitHandle Implements IAsyncResult.AsyncWaitHandle
        Get
            Dim oHandle As System.Threading.WaitHandle
            moSyncLock.AcquireReaderLock()
            oHandle = moWaitHandle
            moSyncLock.ReleaseReaderLock()
            Return oHandle
        End Get
    End Property

    Public ReadOnly Property IsCompleted() As Boolean Implements IAsyncResult.IsCompleted
        Get
            Dim bCompleted As Boolean
            moSyncLock.AcquireReaderLock()
            bCompleted = mbCompleted
            moSyncLock.ReleaseReaderLock()
            Return bCompleted
        End Get
    End Property

    Public ReadOnly Property CompletedSynchronously() As Boolean Implements IAsyncResult.CompletedSynchronously
        Get
            ' Always False: completion is reported only through SignalCompletion, never as part of
            ' the call that started the work.
            Return False
        End Get
    End Property

    Public Sub SignalCompletion()
        ' The flag and the event change under one writer lock, so a reader holding the reader lock
        ' never sees IsCompleted True while the handle is still unsignalled.
        moSyncLock.AcquireWriterLock()
        mbCompleted = True
        moWaitHandle.Set()
        moSyncLock.ReleaseWriterLock()
    End Sub

    Public Property Exception() As Exception
        Get
            moSyncLock.AcquireWriterLock()
            Exception = moException
            moSyncLock.ReleaseWriterLock()
        End Get
        Set(ByVal value As Exception)
            moSyncLock.AcquireWriterLock()
            moException = value
            moSyncLock.ReleaseWriterLock()
        End Set
    End Property

    Public Sub CheckForError()
        moSyncLock.AcquireReaderLock()
        Try
            If moException IsNot Nothing Then
                Throw moException
            End If
        Finally
            moSyncLock.ReleaseReaderLock()
        End Try
    End Sub

    ''' <summary>
    ''' Runs the callback on the calling thread with no lock held and passes this object, so the
    ''' callback can read AsyncState and call CheckForError; a Nothing callback is skipped.
    ''' </summary>
    Public Sub InvokeCallback()
        If moCallback IsNot Nothing Then
            moCallback.Invoke(Me)
        End If
    End Sub


End Class
