Imports System.Runtime.InteropServices

''' <summary>
''' The Guid fixes the COM identity that the unmanaged callers mentioned below bind to. Keep it and
''' the member order stable.
''' </summary>
<Guid("22E860FC-F782-4B29-9081-F602CCEA0EC0")> Public Interface IOTProcessStatus
   'These methods can be called from both managed and unmanaged code
   Sub ProcessError(ByVal sErrorMessage As String) 'Fatal error was encountered
   Property ProcessMajor() As String  'This is the major process that is currently active
   Property ProcessPercent() As Single    'This is the percent complete for the current major process
   Property ProcessMinorPercent() As Single 'This is the percent complete for the current Minor process
   Property ProcessIsDone() As Boolean 'Determines if the current process is done
   Property ProcessIsCanceled() As Boolean 'If true, a cancel request was added to the queue, and hence your process should stop
   Property ProcessIsCancelable() As Boolean 'If true, can be canceled
   Sub ProcessThrowTopIfCanceled() 'If a Cancel request was made, this method will notify your process of it
   Sub CancelProcess() 'Puts a top priority request in the queue to cancel; if something has canceled
   'You need to re-initialize your process in order to make sure it is not running in the background
   Property GameSymbol() As String
   Sub PauseQueue(ByVal bPause As Boolean)
   Sub DoEvents(ByVal bPauseQueue As Boolean)
   Sub PauseDataServer(ByVal bPause As Boolean)
   Sub AnalyzeTime(ByVal nNumMiliSeconds As Integer)
   Sub PatternsTime(ByVal nNumMiliSeconds As Integer)
   Sub DebugStats(ByVal sStats As String)
   ''' <summary>
   ''' Takes seconds, the same unit that IOTRealTimeClient.OnTimeSinceLastUpdate receives.
   ''' </summary>
   Sub RTTimeSinceLastUpdate(ByVal nNumSecond As Integer)
    ' Members the implementers in the tree hold (aligned with them).
    Sub FileExit()
    Event StatusSet(ByVal strInfo As String, ByVal strRefId As String)
    Sub SetProcessStatus(ByVal entry As String, ByVal strRefId As String)
End Interface
