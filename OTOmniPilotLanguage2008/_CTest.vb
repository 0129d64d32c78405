' Holds manual test routines that drive the OT application through the _CMisc helpers and the
' global goWalkForward and goSignalWatch objects, and also serves as an AlbeTix.INSAnalyzeNotify
' receiver. _HangOT runs a kill, start, open-profile and close sequence, then logs that OT should
' be hung. _CloseProfile and _TestMisc exit early unless OTStarted reports OT as running.
' _TestMisc subscribes a new instance of this class for analyze notifications, which are handled
' through Name and NotifyVote. Every routine traps the exceptions that FilterNativeException
' accepts and logs them with the native info string instead of rethrowing.
Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTBrokerageEngine2008
Imports OTUtility2008

Imports System.Runtime.InteropServices
Imports System.Diagnostics

<CLSCompliant(False)> Public Class _CTest
    Implements AlbeTix.INSAnalyzeNotify

    ''' <summary>
    ''' Shared across all instances; _HangOT points it at the global goSignalWatch.
    ''' </summary>
    Private Shared moSignalWatch As AlbeTix.IOTSignalWatch


    '*******************************************************************************************************************
    '   TESTING: methods
    Public Shared Sub _HangOT(ByVal sProfile As String)

        Dim sNI As String = String.Empty
        Dim bIsError As Boolean
        Dim bIsStopped As Boolean

        ' Killing first means StartOT begins with no running instance. The five-second sleep after
        ' CloseOT gives the shutdown time to take effect before OTStatus is queried into bIsError
        ' and bIsStopped.
        Try

            ' kill OT so we can start from scratch...
            _CMisc._KillOT(True, AlbeTix.enumShutdownMethod.enuMainExitNow)

            ' start OT...
            _CMisc.StartOT()

            ' open the desired profile...
            _CMisc.OpenProfile((sProfile))

            ' jack-in to the global watcher...
            moSignalWatch = goSignalWatch

            ' hang OT...
            goWalkForward.CloseOT(AlbeTix.enumShutdownMethod.enuMainExitNow)

            ' give Windows an opporunity to shut it down...
            System.Threading.Thread.Sleep(5000)

            ' make sure...
            goWalkForward.OTStatus(bIsError, bIsStopped)

            ' clue the user...
            Call _LogActionOP(AlbeTix.modLocalize.TL("_HangOT: OT should now be in a hung state."), _CMisc.enuLogImportance.enuInformation)


        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNI)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf + vbCrLf & "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNI, False)

        End Try

    End Sub

    Public Shared Sub _CloseProfile()

        Dim sNI As String = String.Empty

        Try

            ' The log entry is written before the OTStarted check, so it appears even when OT is
            ' not running and nothing is closed.
            Call _LogActionOP(AlbeTix.modLocalize.TL("CloseProfile:"), _CMisc.enuLogImportance.enuInformation)

            ' be sure OT is started...
            If Not OTStarted() Then Exit Sub

            goSignalWatch.CloseProfile()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNI)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf + vbCrLf & "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNI, False)

        End Try

    End Sub

    Public Shared Sub _TestMisc()

        Dim sNI As String = String.Empty
        Dim bDummy As Boolean

        Try

            ' be sure OT is started...
            If Not OTStarted() Then Exit Sub

            goWalkForward.CloseOpenProfileWindow()

            ' The same bDummy variable is passed for both arguments and is not read afterwards.
            goWalkForward.OTStatus(bDummy, bDummy)

            goSignalWatch.ProcessIsCancellable()
            goSignalWatch.CancelProcess()

            ' Registers a new _CTest under the key "_CTest"; that new instance, not this shared
            ' routine, is the object whose Name and NotifyVote implement the notification
            ' interface.
            goSignalWatch.SubscribeAnalyzeNotification(New _CTest, "_CTest")


        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNI)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf + vbCrLf & "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNI, False)

        End Try

    End Sub


    Public ReadOnly Property Name() As String Implements AlbeTix.INSAnalyzeNotify.Name
        Get
            Dim sNI As String = String.Empty

            Try
                ' A fixed identifier for this receiver; note that it differs from the "_CTest"
                ' string passed at subscription.
                Name = "NSOmniPilotLanguage._CTest"

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNI)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf + vbCrLf & "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNI, False)

            End Try
        End Get
    End Property

    ''' <summary>
    ''' Implements the vote callback of INSAnalyzeNotify; the Try holds no statements, so the
    ''' symbol, strategy and signal arguments are accepted but not used.
    ''' </summary>
    Public Sub NotifyVote(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal sProfile As String, ByVal sStrategy As String, ByVal nCurrentSignal As Integer, ByVal nCurrentAdv As Short, ByVal nPreviousSignal As Integer, ByVal nPreviousAdv As Short, ByVal nCurrentSignalUnMasked As Integer, ByVal nPreviousSignalUnMasked As Integer) Implements AlbeTix.INSAnalyzeNotify.NotifyVote

        Dim sNI As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNI)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf + vbCrLf & "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNI, False)

        End Try

    End Sub
End Class
