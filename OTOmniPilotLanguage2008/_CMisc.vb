Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports AlbeTix
Imports OTUtility2008

''' <summary>
''' General script commands (imported into every pilot script): start and stop the main program,
''' open a profile. The main program runs in this process: StartOT loads it (the setting
''' [OmniPilot] OTPath of OmniPilot.ini, by default OTCore2008.exe beside this program), runs its
''' start on a thread of its own and waits for its signal-watch and walk-forward controls.
''' </summary>
<CLSCompliant(False)>
Public Class _CMisc

    Public Enum enuLogImportance
        enuInformation = 0
        Low = 0
        Medium = 1
        High = 2
        enuCritical = 3
    End Enum

    Private Const OT_PROGID_SIGNALWATCH As String = "OT2008.CCTRLSignalWatch"
    Private Const OT_PROGID_WALKFORWARD As String = "OT2008.CCtrlWalkforward"
    Private Const OT_DEFAULT_EXE As String = "OTCore2008.exe"
    ''' <summary>Milliseconds StartOT waits for the main program to come up.</summary>
    Private Const OT_START_TIMEOUT As Integer = 120000

    Private Shared moOTThread As Thread

    ''' <summary>The main program's executable (setting [OmniPilot] OTPath in OmniPilot.ini).</summary>
    Public Shared Function OTPath() As String
        Dim sPath As String = CIni.LoadStringFromIni(AppPath() & "\OmniPilot.ini", "OmniPilot", "OTPath", "")
        If Len(sPath) = 0 Then sPath = AppPath() & "\" & OT_DEFAULT_EXE
        Return sPath
    End Function

    ''' <summary>
    ''' Starts the main program when it does not run yet and hands its controls to the pilot
    ''' language (_SetOTObjects). True when it runs.
    ''' </summary>
    Public Shared Function StartOT() As Boolean
        If OTStarted() Then Return True
        Dim bInitialized As Boolean, bExisting As Boolean
        Dim oWalkForward As IOTWalkForward = TryCast(CreateObject(OT_PROGID_WALKFORWARD), IOTWalkForward)
        If oWalkForward IsNot Nothing Then oWalkForward.OTStatus(bInitialized, bExisting)
        If Not bInitialized AndAlso (moOTThread Is Nothing OrElse Not moOTThread.IsAlive) Then
            Dim sPath As String = OTPath()
            If Not File.Exists(sPath) Then
                _LogActionOP(TL("StartOT: the main program was not found: %1", sPath), enuLogImportance.enuCritical)
                Return False
            End If
            Dim oAssembly As [Assembly] = [Assembly].LoadFrom(sPath)
            moOTThread = New Thread(Sub() RunEntryPoint(oAssembly))
            moOTThread.SetApartmentState(ApartmentState.STA)
            moOTThread.IsBackground = True
            moOTThread.Start()
        End If
        Dim dStop As Date = Now.AddMilliseconds(OT_START_TIMEOUT)
        Do While Not bInitialized AndAlso Now < dStop
            Thread.Sleep(250)
            If oWalkForward Is Nothing Then oWalkForward = TryCast(CreateObject(OT_PROGID_WALKFORWARD), IOTWalkForward)
            If oWalkForward IsNot Nothing Then oWalkForward.OTStatus(bInitialized, bExisting)
        Loop
        If Not bInitialized Then
            _LogActionOP(TL("StartOT: the main program did not start."), enuLogImportance.enuCritical)
            Return False
        End If
        _SetOTObjects(CreateObject(OT_PROGID_SIGNALWATCH), oWalkForward, TryCast(OTUtility2008.modMain.goBrokerManager, INSBrokerage))
        _LogActionOP(TL("StartOT: the main program runs."), enuLogImportance.enuInformation)
        Return True
    End Function

    Private Shared Sub RunEntryPoint(ByVal oAssembly As [Assembly])
        Dim oEntry As MethodInfo = oAssembly.EntryPoint
        If oEntry.GetParameters().Length = 0 Then
            oEntry.Invoke(Nothing, Nothing)
        Else
            oEntry.Invoke(Nothing, New Object() {New String() {}})
        End If
    End Sub

    ''' <summary>Closes the main program (bForce: also when the profile is busy) with the given shutdown method.</summary>
    Public Shared Sub _KillOT(ByVal bForce As Boolean, ByVal nMethod As enumShutdownMethod)
        If Not OTStarted() Then Exit Sub
        If bForce AndAlso goSignalWatch.ProcessIsCancellable() Then goSignalWatch.CancelProcess()
        Dim oWalkForward As IOTWalkForward = goWalkForward
        _OTClosing(False)
        oWalkForward.CloseOT(nMethod)
    End Sub

    ''' <summary>Opens a profile in the main program (starting it first). True when it is open.</summary>
    Public Shared Function OpenProfile(ByVal sProfile As String) As Boolean
        If Not StartOT() Then Return False
        If StrComp(goWalkForward.ProfileName, sProfile, CompareMethod.Text) = 0 Then Return True
        Return goWalkForward.OpenProfile(sProfile)
    End Function

    ''' <summary>Lets go of the main program's data references.</summary>
    Public Shared Sub _TerminateNSData()
        If OTStarted() Then goWalkForward.FreeDataReference()
    End Sub

    Public Shared Sub _CollectGarbage()
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

End Class
