' Partial part of the main MDI form that reports the progress of long-running work and drives
' timers and File menu commands. Callers mark work as started or finished through ProcessIsDone,
' which keeps a nesting stack, so that only the outermost start resets the flags. Each finish that
' the stack accepts ends with a final status message. The percent, timing and debug setters write
' into status-bar panels whose indices start at -1, which means no panel, and they skip writing
' until a real index is set. Timers animate the connection icon, run periodic checks and pump the
' command queue, and most menu handlers cancel the current process before they queue a command.
Option Compare Text
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Threading
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Runtime.InteropServices
Imports AlbeTix.modOTError
Imports AlbeTix.modFileUtils
Imports AlbeTix.modFileConst
Imports AlbeTix.modCallbackServer
Imports AlbeTix.modUtility
Imports AlbeTix.modINIFileConst
Imports AlbeTix.modINIFileUtility
Imports OTProcess2008.modGameList
Imports OTProcess2008.modCallbackTwo
Imports OTProcess2008.modCallbackDataServer
Imports OTProcess2008.modCallbackProfile
Imports OTProcess2008.modCallbackQuote
Imports OTToolbars2008.modCallbackToolbar
Imports OTProcess2008.modCallbackGameList
Imports OTProcess2008.modGameConst
Imports AlbeTix
Imports AlbeTix.modVersionUtility
Imports OTProcess2008.modVersionConst
Imports OTProcess2008.modCallbackAnalyze
Imports OTUtility2008.modProfileUtility
Imports AlbeTix.modFileUtility
Imports AlbeTix.modColorConst
Imports OTUtility2008.modOTMessageLog
Imports OTProcess2008.modProcessCallback
Imports OTUtility2008.modWindowUtility
Imports OTProcess2008.modSettingsCallback
Imports OTUtility2008.modTimeUtility
Imports OTUtility2008.modStopWatch
Imports OTVotingEngine2008.modGlobals
Imports OTUtility2008.modMain
Imports OTUtility2008.modAppUtils
Imports OTProcess2008.modMain
Imports OTToolbars2008.modMain

Partial Public Class mdiMain
	Inherits System.Windows.Forms.Form
	Implements IOTProcessStatus

    ''' <summary>
    ''' Frame index into ImageListAnimation. Values 0–11 are the spinning frames, and 12 is the
    ''' still image shown when updates are not flowing or the process can be canceled.
    ''' </summary>
    Dim mnAnimationFrame As Integer
    ''' <summary>
    ''' DateTime ticks (100 ns units) at the moment the ProcessIsCanceled getter last pumped
    ''' messages.
    ''' </summary>
    Dim mlLastDoEventsTicks As Long
    ''' <summary>
    ''' Value of Microsoft.VisualBasic.Timer, in seconds since midnight, at the last analyze-status
    ''' check. It throttles that check to about once a second.
    ''' </summary>
    Dim mdLastAnalyzeCheck As Double
    ''' <summary>
    ''' Timer value at the last forced collection, which limits ForceGC to about once every 10
    ''' seconds.
    ''' </summary>
    Dim mdLastForceGC As Double


    ''' <summary>
    ''' Not part of IOTProcessStatus. Starting a top-level process clears it, and when a process
    ''' finishes it suppresses the "Process Completed" text.
    ''' </summary>
    Public Property ProcessIsInError() As Boolean
        Get
            Dim sNativeStack As String = String.Empty
            Try
                ProcessIsInError = mbProcessError
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal bProcessError As Boolean)
            mbProcessError = bProcessError
        End Set
    End Property

    Private mnLastWindowState As Integer

    ''' <summary>
    ''' The getter returns an empty string, and the setter discards its value. Anyone reading
    ''' through IOTProcessStatus therefore gets an empty symbol whatever was assigned.
    ''' </summary>
    Public Property GameSymbol() As String Implements IOTProcessStatus.GameSymbol
        Get
            Dim sNativeStack As String = String.Empty
            Try
                GameSymbol = ""
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal sSymbol As String)
        End Set
    End Property

    ''' <summary>
    ''' Built from a five-slot array of Nothing (upper bound 4), so indices 0–4 already exist.
    ''' Initialize can then assign each toolpad side by enuToolpadSides index without calling Add.
    ''' </summary>
    Private mpicToolpad As New List(Of PictureBox)(New PictureBox(4) {})

    ''' <summary>
    ''' A close for any reason other than Application.Exit is canceled and sent to FileExit instead,
    ''' so every user, system or task-manager close goes through one shutdown path.
    ''' </summary>
    Private Sub mdiMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs)
        Dim sNativeStack As String = String.Empty
        Try
            Log("goMain.MDIForm_FormClosing: " & CloseReason(e.CloseReason), New Object() {})

            ' On a task-manager close, logs are submitted before anything else, while the process
            ' is still alive.
            If e.CloseReason = Windows.Forms.CloseReason.TaskManagerClosing Then
                Log(vbNewLine & "TaskManager exit", New Object() {})
                goOTProcessCallback.SubmitLogs()
            End If

            ' Only an ApplicationExitCall close may proceed here. Without this check, closing the
            ' window would skip FileExit.
            If e.CloseReason <> System.Windows.Forms.CloseReason.ApplicationExitCall Then
                e.Cancel = True
                FileExit()
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' The toolbar object can be Nothing before startup finishes, so the move event is ignored
    ''' until it exists.
    ''' </summary>
    Private Sub mdiMain_Move(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sNativeStack As String = String.Empty
        Try
            If goToolBars IsNot Nothing Then goToolBars.CheckPosition()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' SimulationModeResize runs before the guard below, so it happens even while Mode is 0 or the
    ''' form is disabled. The toolbar redraw and retile then run only in a fully active state.
    ''' </summary>
    Private Sub mdiMain_Resize(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sNativeStack As String = String.Empty
        Try
            If goGlobals.Mode = NUMRECENTPROFILES Then
                Call SimulationModeResize()
            End If

            ' Mode can be zero when being initialized (or doing shutdown)
            If goGlobals.Mode = 0 Or Not Me.Enabled Then Exit Sub

            Call goToolBars.Redraw()
            Call Retile(False, False)

            ' Records the state after a normal resize. The periodic timer also sets this field to
            ' Minimized, so the field keeps up even when no resize event arrives.
            mnLastWindowState = WindowState

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    Public Sub CallbackInit()
        Dim sNativeStack As String = String.Empty
        Try

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    Public Sub CallbackTerm()
        Dim sNativeStack As String = String.Empty
        Try

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub


    ''' <summary>
    ''' While the process can be canceled, the still image 12 is shown. Otherwise the frame advances
    ''' modulo 12, so 11 goes to 0. If the frame was forced to 12, the next tick gives (12+1) Mod 12
    ''' = 1 and the animation resumes.
    ''' </summary>
    Private Sub tmrAnimation_Timer(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim sNativeStack As String = String.Empty
        Try
            If Me.ProcessIsCancelable Then
                Me.sbStatus.Items(0).Image = Me.ImageListAnimation.Images(12)
            Else
                mnAnimationFrame = (mnAnimationFrame + 1) Mod 12

                If Not goDataServer Is Nothing Then
                    ' Or does not short-circuit, so both RTConnected and Paused are evaluated.
                    ' Either a lost connection or a pause freezes the icon on image 12.
                    If Not goDataServer.RTConnected(65535) Or goDataServer.Paused Then
                        mnAnimationFrame = 12
                    End If
                End If

                ' Indicate whether charts will get real-time updates
                Me.sbStatus.Items(0).Image = Me.ImageListAnimation.Images(mnAnimationFrame)
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Repeats the simulation-mode layout on a timer, so it stays correct even without a Resize
    ''' event.
    ''' </summary>
    Private Sub tmrSimulationMode_Timer(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim sNativeStack As String = String.Empty
        Try
            If goGlobals.Mode = NUMRECENTPROFILES Then Call SimulationModeResize()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    Private Sub tmrTesting_Timer(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim sNativeStack As String = String.Empty
        Try

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Housekeeping run on each tick: data-server timeouts, the status bar, the minimized-state
    ''' record, a throttled analyze check and a throttled collection.
    ''' </summary>
    Private Sub tmrPeriodicTasks_Timer(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim sNativeStack As String = String.Empty
        Try
            ' CheckTimeouts needs to be called every now and then if Paused
            If Not goDataServer Is Nothing Then goDataServer.CheckTimeouts()

            Call UpdateStatusBar(True)

            If WindowState = System.Windows.Forms.FormWindowState.Minimized Then
                mnLastWindowState = System.Windows.Forms.FormWindowState.Minimized
            End If

            ' And does not short-circuit, but both operands are plain Nothing tests. IsRTProfile
            ' is only read once both objects exist.
            If Not goProfile Is Nothing And Not goAnalyzeServer Is Nothing Then
                ' Periodically check analyzing
                If goProfile.IsRTProfile Then
                    ' Timer counts seconds since midnight and wraps to 0. The second test catches
                    ' the wrap, for example last = 86399.5 and now = 0.3, so the check runs at
                    ' once instead of waiting almost a day.
                    If Microsoft.VisualBasic.Timer - mdLastAnalyzeCheck > 1 Or Microsoft.VisualBasic.Timer < mdLastAnalyzeCheck Then
                        goAnalyzeServer.CheckAnalyzeStatus(-1, -1)
                        mdLastAnalyzeCheck = Microsoft.VisualBasic.Timer
                    End If
                End If
            End If

            ' Same wrap-safe throttle as the analyze check, with a 10-second interval.
            If Microsoft.VisualBasic.Timer - mdLastForceGC >= 10 Or Microsoft.VisualBasic.Timer < mdLastForceGC Then
                goVotingEngineLib.ForceGC()
                mdLastForceGC = Microsoft.VisualBasic.Timer
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Recomputes which File menu items are enabled each time the menu is clicked open.
    ''' </summary>
    Private Sub mnuFile_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        Dim sNativeStack As String = String.Empty
        Try
            Call SetEnabledMenus()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Any running process is canceled first, and then the command is queued with the prEnd,
    ''' prCommit and prBusy requirement flags combined by Or. Open, Copy and Import follow the same
    ''' pattern.
    ''' </summary>
    Private Sub mnuFileNew_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        Dim sNativeStack As String = String.Empty
        Try
            Call CancelProcess()
            Call goOTProcessCallback.CmdRequest(enuCommandId.cidNewStrategy, Nothing, enuProcessRequire.prEnd Or enuProcessRequire.prCommit Or enuProcessRequire.prBusy)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    Private Sub mnuFileOpen_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        Dim sNativeStack As String = String.Empty
        Try
            Call CancelProcess()
            Call goOTProcessCallback.CmdRequest(enuCommandId.cidOpenStrategy, Nothing, enuProcessRequire.prEnd Or enuProcessRequire.prCommit Or enuProcessRequire.prBusy)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    Private Sub mnuFileCopy_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        Dim sNativeStack As String = String.Empty
        Try
            Call CancelProcess()
            Call goOTProcessCallback.CmdRequest(enuCommandId.cidCopyStrategy, Nothing, enuProcessRequire.prEnd Or enuProcessRequire.prCommit Or enuProcessRequire.prBusy)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the other File commands, this one shows the delete dialog directly, without canceling
    ''' the current process or going through CmdRequest.
    ''' </summary>
    Private Sub mnuFileDelete_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        Dim sNativeStack As String = String.Empty
        Try
            Call goOTProcessCallback.ShowDeleteProfile()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    Private Sub mnuFileImport_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        Dim sNativeStack As String = String.Empty
        Try
            Call CancelProcess()
            Call goOTProcessCallback.CmdRequest(enuCommandId.cidImportStrategy, Nothing, enuProcessRequire.prEnd Or enuProcessRequire.prCommit Or enuProcessRequire.prBusy)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Shared handler for menu items whose Tag holds a base folder. Under Option Compare Text,
    ''' InStr ignores case, so bIsOTP is True whenever the path does not contain "VisualTrader" in
    ''' any casing.
    ''' </summary>
    Private Sub mnuFileImportSymbolListBrowseGeneric(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sNativeStack As String = String.Empty
        Try
            Dim bIsOTP As Boolean
            Dim pmi As Windows.Forms.ToolStripMenuItem
            Dim sPath As String

            pmi = DirectCast(sender, Windows.Forms.ToolStripMenuItem)
            sPath = CStr(pmi.Tag)

            bIsOTP = (InStr(sPath, "VisualTrader") = 0)

            ' Mid("\Profiles", 2) yields "Profiles" with no separator, so the Tag must end with a
            ' backslash. For example, "C:\Data\" becomes "C:\Data\Profiles".
            Call goOTProcessCallback.ImportSymbolListByPath(sPath & Mid("\Profiles", 2), bIsOTP)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub


    ''' <summary>
    ''' The menu Tag names a bundled list. For example, Tag "SP500" gives
    ''' AppPath\Lists\US\SP500.otp, which is imported into the custom scan list only if
    ''' ValidProfileToImport accepts it.
    ''' </summary>
    Private Sub mnuFileImportListGeneric(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sNativeStack As String = String.Empty
        Try
            Dim pmi As Windows.Forms.ToolStripMenuItem
            Dim sFilename As String

            pmi = DirectCast(sender, Windows.Forms.ToolStripMenuItem)

            sFilename = AppPath & "\Lists\US\" & CStr(pmi.Tag) & ".otp"

            If goOTProcessCallback.ValidProfileToImport(sFilename, True) Then
                Call goOTProcessCallback.ImportSymbols(sFilename, enuScanList.slCustom, "")
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub


    ''' <summary>
    ''' Must run before the status setters are used. It registers this form as the global main
    ''' window and sets every panel index to -1, so that those setters write nothing until real
    ''' panel indices are assigned.
    ''' </summary>
    Public Sub Initialize()
        Dim sNativeStack As String = String.Empty
        Try
            gmdiMain = Me
            OTUtility2008.modMain.goMainWindow = Me
            ' A step of 1 turns off the rounding done in the percent setters.
            mnProcessPercentDoneSteps = 1

            mnProcessMinorID = -1
            mnProcessMajorID = -1
            mnProcessMajorPercentID = -1
            mnRTTimeSinceLastUpdateID = -1
            mnDebugStatsID = -1
            mnAnalyzeTimeID = -1
            mnPatternsTimeID = -1
            mnAnalyzeCommandsQueued = -1

            ' Starts in the done state, so the first ProcessIsDone = False sees depth 0 and resets
            ' the process flags.
            mbProcessIsDone = True

            goGlobals.MainPeriodicity = enuPeriodicity.DAILY
            goGlobals.MainCompression = 1

            ' Reads the process-log switch from the INI file, with False as the default when the
            ' entry is absent.
            mbProcessLog = goGlobals.goIni.LoadData(INI_SECT_PROCESS, INI_ITEM_LOG, False)


            ' Setup toolbar line array
            mpicToolpad(enuToolpadSides.Left) = Me.picToolpadLeft
            mpicToolpad(enuToolpadSides.Right) = Me.picToolpadRight
            mpicToolpad(enuToolpadSides.Top) = Me.picToolpadTop
            mpicToolpad(enuToolpadSides.Bottom) = Me.picToolpadBottom

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub


    Private mbProcessCancelable As Boolean
    Private mbProcessIsCanceled As Boolean
    Private mbProcessIsDone As Boolean
    Private mbProcessChartsWhenDone As Boolean


    Private msProcessMajor As String
    Private mnProcessMajorPercent As Integer
    Private mnProcessMinorPercentDone As Integer
    Private mnProcessPercentDoneSteps As Integer
    ''' <summary>
    ''' The setter exits when no panel is assigned, and mnProcessMajorPercent is then left
    ''' unchanged, so the getter can return an older value.
    ''' </summary>
    Public Property ProcessPercent() As Single Implements IOTProcessStatus.ProcessPercent
        Get
            ProcessPercent = mnProcessMajorPercent
        End Get
        Set(ByVal nPercentDone As Single)

            If mnProcessMajorPercentID < 0 Then Exit Property
            ' Rounds down to a multiple of the step. With a step of 5, 37.8 becomes CInt 38, then
            ' 38 \ 5 = 7, then 7 * 5 = 35.
            If mnProcessPercentDoneSteps > 1 Then
                nPercentDone = (CInt(nPercentDone) \ mnProcessPercentDoneSteps) * mnProcessPercentDoneSteps
            End If

            If mnProcessMajorPercentID >= 0 Then
                ' The named format "Percent" multiplies by 100, so the value is scaled by 0.01
                ' first. For example, 35 is shown as "35.00%".
                Me.sbStatus.Items(mnProcessMajorPercentID).Text = Format((0.01 * nPercentDone), "Percent")
            End If

            If mnProcessMajorPercent <> nPercentDone Then
                mnProcessMajorPercent = CInt(nPercentDone)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The minor percent has no panel of its own. It is shown as a suffix on the major text, and
    ''' only changes in the rounded value update the display.
    ''' </summary>
    Public Property ProcessMinorPercent() As Single Implements IOTProcessStatus.ProcessMinorPercent
        Get
            ProcessMinorPercent = mnProcessMinorPercentDone
        End Get
        Set(ByVal nPercentDone As Single)
            Dim sTmp As String
            If mnProcessPercentDoneSteps > 1 Then
                nPercentDone = (CInt(nPercentDone) \ mnProcessPercentDoneSteps) * mnProcessPercentDoneSteps
            End If
            If mnProcessMinorPercentDone <> nPercentDone Then
                mnProcessMinorPercentDone = CInt(nPercentDone)
                ' msProcessMajor is restored after ProcessMajor is set, so the base text stays
                ' without the suffix. With "Loading" and 40, the display reads "Loading (40%)" and
                ' the stored text stays "Loading", so later updates don't pile up suffixes.
                sTmp = msProcessMajor
                If nPercentDone > 0 Then
                    ProcessMajor = msProcessMajor & " (" & Format(mnProcessMinorPercentDone, "") & "%)"
                    msProcessMajor = sTmp
                Else
                    ' At zero the stored text is cleared and the saved base text is written back
                    ' through ProcessMajor, which removes the suffix from the display.
                    msProcessMajor = ""
                    ProcessMajor = sTmp
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' False marks a start and True marks a finish. Nested starts are counted on the process stack,
    ''' and only the first start at depth 0 resets the cancel, error and text state.
    ''' </summary>
    Public Property ProcessIsDone() As Boolean Implements IOTProcessStatus.ProcessIsDone
        Get
            ProcessIsDone = mbProcessIsDone
        End Get
        Set(ByVal bNewValue As Boolean)
            Try
                If bNewValue Then
                    ' When ProcessStackPop returns False, the finish is ignored and none of the
                    ' done work below runs.
                    If Not ProcessStackPop() Then
                        Exit Property
                    End If
                    mbProcessIsDone = True

                    ProcessMajor = ""
                    ProcessPercent = 0
                    ProcessMinorPercent = 0
                    ProcessIsCancelable = False
                    ' The final message depends on the state. Canceled wins over error. In the
                    ' error case the major text stays empty, and "Process Completed" appears only
                    ' when neither flag is set.
                    If ProcessIsCanceled Then
                        ProcessMajor = "Process Canceled"
                    ElseIf Not ProcessIsInError Then
                        ProcessMajor = "Process Completed"
                    End If
                    If mbProcessChartsWhenDone Then
                        mbProcessChartsWhenDone = False
                        ' Posted rather than sent, so the chart reload runs from the message loop
                        ' after this setter returns, and only once per requested reload.
                        Call OTToolbars2008.modDLL.PostMessage(Me.Handle.ToInt32, WM_RELOADCHARTS, 0, 0)
                    End If

                Else
                    ' The stack is pushed on every start, but the flags are reset only at depth 0,
                    ' so a nested start cannot clear a cancel or error raised by the outer
                    ' process.
                    If mnProcessStackDepth = 0 Then
                        mbProcessIsDone = False
                        ProcessIsCancelable = True
                        ProcessIsCanceled = False
                        ProcessIsInError = False
                        ProcessMajor = ""
                    End If
                    ProcessStackPush()
                End If
            Finally
            End Try

        End Set
    End Property
    ''' <summary>
    ''' Refresh repaints the panel at once, which lets the value appear even while long work keeps
    ''' the message loop busy. PatternsTime, DebugStats and RTTimeSinceLastUpdate use the same
    ''' pattern.
    ''' </summary>
    Public Sub AnalyzeTime(ByVal nNumMiliSeconds As Integer) Implements IOTProcessStatus.AnalyzeTime
        If mnAnalyzeTimeID >= 0 Then
            Me.sbStatus.Items(mnAnalyzeTimeID).Text = nNumMiliSeconds & " ms"
            Me.sbStatus.Refresh()
        End If
    End Sub

    Private mnRTTimeSinceLastUpdateID As Integer
    Private mnDebugStatsID As Integer
    Private mnProcessMinorID As Integer
    Private mnProcessMajorID As Integer
    Private mnProcessMajorPercentID As Integer
    Private mnProcessCancelID As Integer
    Private mnAnalyzeTimeID As Integer
    Private mnPatternsTimeID As Integer
    Private mbProcessLog As Boolean
    Public Sub PatternsTime(ByVal nNumMiliSeconds As Integer) Implements IOTProcessStatus.PatternsTime
        If mnPatternsTimeID >= 0 Then
            Me.sbStatus.Items(mnPatternsTimeID).Text = nNumMiliSeconds & " ms"
            Me.sbStatus.Refresh()
        End If
    End Sub

    Public Sub DebugStats(ByVal sStats As String) Implements IOTProcessStatus.DebugStats
        If mnDebugStatsID >= 0 Then
            Me.sbStatus.Items(mnDebugStatsID).Text = sStats
            Me.sbStatus.Refresh()
        End If
    End Sub
    Private mbProcessIsCancelable As Boolean
    Private mnAnalyzeCommandsQueued As Integer
    ''' <summary>
    ''' UpdateRectangle runs only when the value actually changes, so repeated assignments of the
    ''' same value cost nothing.
    ''' </summary>
    Public Property ProcessIsCancelable() As Boolean Implements IOTProcessStatus.ProcessIsCancelable
        Get
            ProcessIsCancelable = mbProcessIsCancelable
        End Get
        Set(ByVal bCancelable As Boolean)
            If mbProcessIsCancelable <> bCancelable Then
                mbProcessIsCancelable = bCancelable
                Call UpdateRectangle()

            End If
        End Set
    End Property

    ''' <summary>
    ''' Reading this property pumps pending window messages, so a Cancel click can set the flag
    ''' while a loop polls it. Event handlers, including menu clicks, can run again inside that
    ''' call.
    ''' </summary>
    Public Property ProcessIsCanceled() As Boolean Implements IOTProcessStatus.ProcessIsCanceled
        Get
            Dim lTicks As Long
            Dim lDifference As Single
            lTicks = Now.Ticks

            ' Ticks are 100 ns units, so the threshold of 50 is 5 microseconds. In practice,
            ' almost every read calls Application.DoEvents.
            lDifference = Math.Abs(lTicks - mlLastDoEventsTicks)
            If lDifference > 50 Then
                mlLastDoEventsTicks = lTicks
                Application.DoEvents()


            End If

            ProcessIsCanceled = mbProcessIsCanceled
        End Get
        Set(ByVal bCanceled As Boolean)
            ' Setting True also replaces the major text with "Canceling Process". The finish path
            ' in ProcessIsDone later turns that into "Process Canceled".
            mbProcessIsCanceled = bCanceled
            If bCanceled Then
                ProcessMajor = "Canceling Process"
            End If
        End Set
    End Property


    Public Sub PauseQueue(ByVal bPause As Boolean) Implements IOTProcessStatus.PauseQueue
    End Sub


    Public Sub DoEvents(ByVal bPauseQueue As Boolean) Implements IOTProcessStatus.DoEvents
    End Sub
    Public Sub PauseDataServer(ByVal bPause As Boolean) Implements IOTProcessStatus.PauseDataServer
    End Sub

    Public Sub RTTimeSinceLastUpdate(ByVal nNumSecond As Integer) Implements IOTProcessStatus.RTTimeSinceLastUpdate
        If mnRTTimeSinceLastUpdateID >= 0 Then
            Me.sbStatus.Items(mnRTTimeSinceLastUpdateID).Text = nNumSecond & " sec"
            Me.sbStatus.Refresh()
        End If
    End Sub


    Private sGameSymbol As String

    ''' <summary>
    ''' Pumps the command queue from a timer. It differs from tmrProcessCmds only in passing True
    ''' rather than False as the second argument to ProcessCommands.
    ''' </summary>
    Private Sub tmrProcessSymbol_Timer(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim sNativeStack As String = String.Empty
        Try
            Call goOTProcessCallback.ProcessCommands(True, True)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    Private Sub tmrProcessCmds_Timer(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim sNativeStack As String = String.Empty
        Try
            Call goOTProcessCallback.ProcessCommands(True, False)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    Private Sub tmrGame_Timer(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim sNativeStack As String = String.Empty
        Try

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub
End Class
