Option Strict Off
Option Explicit On

Imports System.Collections.Concurrent
Imports AlbeTix
Imports OTOmniPilotLanguage2008

''' <summary>
''' Script calls waiting to run: notifications come on the main program's threads and timers, the
''' script runs one call at a time on the IDE's thread (through goIDE.Invoke, under its lock). While
''' the main program still works through commands (CommandCount), its event calls wait.
''' </summary>
Friend Class CScriptQueue
    Implements IDisposable

    Private Class CScriptCall
        Friend delCallback As [Delegate]
        Friend aoArguments() As Object
    End Class

    Private ReadOnly moQueue As New ConcurrentQueue(Of CScriptCall)
    Private WithEvents moTimer As System.Windows.Forms.Timer
    Private moSignalWatch As IOTSignalWatch
    Private moWalkForward As IOTWalkForward
    Private mbRunning As Boolean

    Friend Sub New()
        moTimer = New System.Windows.Forms.Timer
        moTimer.Interval = 100
        moTimer.Enabled = True
    End Sub

    Friend Sub SetOTObjects(ByVal oSignalWatch As IOTSignalWatch, ByVal oWalkForward As IOTWalkForward)
        moSignalWatch = oSignalWatch
        moWalkForward = oWalkForward
    End Sub

    Friend Sub Add(ByVal delCallback As [Delegate], ByVal ParamArray aoArguments() As Object)
        If delCallback Is Nothing Then Exit Sub
        moQueue.Enqueue(New CScriptCall With {.delCallback = delCallback, .aoArguments = aoArguments})
    End Sub

    Friend ReadOnly Property Count() As Integer
        Get
            Return moQueue.Count
        End Get
    End Property

    Friend Sub Clear()
        Dim oCall As CScriptCall = Nothing
        While moQueue.TryDequeue(oCall)
        End While
    End Sub

    ''' <summary>Runs the waiting calls (the timer does this on the IDE's thread).</summary>
    Friend Sub ProcessQueue()
        If mbRunning Then Exit Sub
        mbRunning = True
        Try
            Dim oCall As CScriptCall = Nothing
            Do
                If moSignalWatch IsNot Nothing AndAlso moSignalWatch.CommandCount > 0 Then Exit Do
                If Not moQueue.TryDequeue(oCall) Then Exit Do
                Try
                    If goIDE Is Nothing OrElse Not goIDE.Invoke(oCall.delCallback, oCall.aoArguments) Then
                        CUtil.LogActionOP(TL("Script call %1 not run: the scripts are not built.", oCall.delCallback.Method.Name), _CMisc.enuLogImportance.enuCritical)
                    End If
                Catch ex As Exception
                    Dim oInner As Exception = If(ex.InnerException, ex)
                    CUtil.LogActionOP(oCall.delCallback.Method.Name & ": " & oInner.Message, _CMisc.enuLogImportance.enuCritical)
                End Try
            Loop
        Finally
            mbRunning = False
        End Try
    End Sub

    Private Sub moTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles moTimer.Tick
        ProcessQueue()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        moTimer.Enabled = False
        moTimer.Dispose()
        Clear()
    End Sub

End Class
