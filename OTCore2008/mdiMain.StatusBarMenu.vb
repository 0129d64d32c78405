Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.ComponentModel
Imports System.Runtime.InteropServices.Marshal

Imports AlbeTix
Imports OTToolbars2008
Imports OTPatternEngine2008
Imports OTProcess2008
Imports OTUtility2008
Imports OTEditor2008
Imports OTGraphs2008
Imports OTReportingEngine2008

Partial Public Class mdiMain
    Inherits System.Windows.Forms.Form
    Implements IOTProcessStatus
#Region "Subs"
    ''' <summary>
    ''' Reachable through IOTProcessStatus as well as directly on the form.
    ''' </summary>
    Public Sub FileExit() Implements IOTProcessStatus.FileExit
        Const sPROC As String = "FileExit"
        Dim sStack As String = String.Empty

        Try
            Call Log("mdiMain." & sPROC, New Object() {})

            ' The order is cancel, disable the data server, then request shutdown. If
            ' CancelProcess throws and the filter accepts the exception, the later two steps are
            ' skipped and the error is only logged.
            Call CancelProcess()
            goDataServer.Enabled = False
            goOTProcessCallback.CmdRequest(enuCommandId.PROC_SHUTDOWN, Nothing, enuProcessRequire.PROCESS_APPMESSAGE)
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            ' The When filter runs before the stack unwinds, which is why the native exception
            ' pointers are read there. If FilterNativeException returns False, the exception is
            ' not caught here and travels on to the caller. Every handler below uses the same
            ' pattern.
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Inside this class the name CloseReason refers to this function. The enum type must therefore
    ''' be written fully qualified in the parameter and in each Case. Assigning to CloseReason sets
    ''' the return value.
    ''' </summary>
    Private Function CloseReason(ByVal nCloseReason As System.Windows.Forms.CloseReason) As String
        'CloseReason
        Select Case nCloseReason
            Case System.Windows.Forms.CloseReason.ApplicationExitCall
                CloseReason = "ApplicationExitCall"
            Case System.Windows.Forms.CloseReason.FormOwnerClosing
                CloseReason = "FormOwnerClosing"
            Case System.Windows.Forms.CloseReason.MdiFormClosing
                CloseReason = "MdiFormClosing"
            Case System.Windows.Forms.CloseReason.None
                CloseReason = "None"
            Case System.Windows.Forms.CloseReason.TaskManagerClosing
                CloseReason = "TaskManagerClosing"
            Case System.Windows.Forms.CloseReason.UserClosing
                CloseReason = "UserClosing"
            Case System.Windows.Forms.CloseReason.WindowsShutDown
                CloseReason = "WindowsShutDown"
            Case Else
                ' Values not listed fall back to the enum's own ToString, so the result is never
                ' empty.
                CloseReason = nCloseReason.ToString
        End Select
    End Function

    Public Sub CloseVB6()
        Const sPROC As String = "CloseVB6"
        Dim sStack As String = String.Empty

        Try
            ' The global reference is cleared before Hide. Any code that runs while the form is
            ' hiding and reads gmdiMain already sees Nothing. Hide keeps this form object and its
            ' window; it does not close the form.
            gmdiMain = Nothing

            Me.Hide()

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Sub

    Public Sub SaveFormPosition()
        Const sPROC As String = "SaveFormPosition"
        Dim sStack As String = String.Empty

        Try
            ' In server mode nothing is saved.
            If goGlobals.Mode <> enuMode.MODE_SERVER Then
                goGlobals.goIni.SaveFormPosition(Me)
            End If
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Sub

    Public Sub FormSizeAndPositionRestore()
        Const sPROC As String = "FormSizeAndPositionRestore"
        Dim sStack As String = String.Empty

        Try
            ' Unlike SaveFormPosition there is no mode check here, so restore also runs in server
            ' mode. The point and size passed are (0, 0) and 800 by 600.
            goGlobals.goIni.RestoreFormPosition(Me, New Point(0, 0), New Size(800, 600))
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Sub

    Private Sub mnuDebugPatternManagerTool_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDebugPatternManagerTool.Click
        Const sPROC As String = "SC_mnuDebugPatternManagerTool"
        Dim sStack As String = String.Empty
        Try
            Dim oForm As IOTWalkForward
            Dim oSignalWatch As IOTSignalWatch

            ' CreateObject binds by ProgID at run time and fails if that name is not registered
            ' for COM. If the first call fails, the second object is not created and
            ' LoadPatternManager is not called. Option Strict Off lets the returned Object be
            ' assigned to the interface variable without a cast; an object that does not implement
            ' the interface fails at that assignment.
            oForm = CreateObject("OT2008.CCtrlWalkforward")
            oSignalWatch = CreateObject("OT2008.CCTRLSignalWatch")

            goPatternTool.LoadPatternManager(oForm, oSignalWatch)
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try
    End Sub

    Private Sub mnuDebugStrategyModified_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDebugStrategyModified.Click
        Const sPROC As String = "SC_mnuDebugStrategyModified"
        Dim sStack As String = String.Empty
        Dim sStratIds() As String
        Dim lCount As Integer
        Dim l As Integer
        Dim oStrat As INSStrategyBlock
        Dim sText As String
        Try
            ' GetStrategyNames fills sStratIds and returns how many entries to read, and only
            ' indexes 0 to lCount - 1 are used. A count of 0 skips the loop, and the box then
            ' shows only the summary lines.
            lCount = goVote.GetStrategyNames(sStratIds)
            For l = 0 To lCount - 1
                oStrat = goVote.GetStrategyByUniqueId(sStratIds(l))
                ' sText starts as Nothing. The & operator treats Nothing as an empty string, so
                ' the first pass needs no initial value.
                sText = sText & oStrat.SettingsDate & ": " & vbTab & sStratIds(l) & vbNewLine
            Next
            sText = sText & goVote.SettingsDate & ": " & vbTab & "Strategy Voting" & vbNewLine
            sText = sText & "---" & vbNewLine
            sText = sText & goVote.SettingsDate & ": " & vbTab & "Last modified" & vbNewLine
            sText = sText & goProfile.ChangedBackTest & ": " & vbTab & "BT settings" & vbNewLine
            ' MsgBox is modal, so this handler returns only after the box is closed.
            MsgBox(sText)
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try

    End Sub

    Private Sub mnuDebugForceGC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDebugForceGC.Click
        Const sPROC As String = "SC_mnuDebugForceGC"
        Dim sStack As String = String.Empty

        Try
            goVotingEngineLib.ForceGC()

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' There is no Handles clause, so this runs only for controls attached to it with AddHandler.
    ''' Only the right button opens the toolbars form; other buttons are ignored.
    ''' </summary>
    Private Sub mpicToolpadGeneric_MouseUp(ByVal sender As System.Object,
                                           ByVal e As System.Windows.Forms.MouseEventArgs)
        Const sPROC As String = "Gen_mpicToolpadGeneric_MouseUp"
        Dim sStack As String = String.Empty

        Try
            If e.Button = Windows.Forms.MouseButtons.Right Then
                goToolBars.ShowToolbarsForm()
            End If
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)

        End Try
    End Sub

    ''' <summary>
    ''' Inserts a panel next to the clicked one, then shifts the stored major-process indexes so
    ''' they still point at the same panels. FindPanel must read moPanel before it is cleared; after
    ''' that only nPanel is used.
    ''' </summary>
    Private Sub mnuSB_InsertPanel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSB_InsertPanel.Click
        '*********************************************************************************
        ' Description:  Insert a new panel and ititialize it as empty so the users can
        '               decide what to put there.
        ' Parameters:
        ' Returns:
        ' Created:      4/13/20001
        ' Modified:
        '*********************************************************************************
        Const sPROC As String = "mnuSB_InsertPanel_Click"
        Dim sStack As String = String.Empty
        Dim nPanel As Integer

        Try
            ' Find the index of the current panel.
            nPanel = FindPanel(moPanel)
            ' Remove reference to control.
            moPanel = Nothing

            ' Insert a new panel at the specified index.
            Call SB_InsertPanel(nPanel)

            ' New index is relative panel index + 1.
            nPanel = nPanel + 1

            ' nPanel now holds the new panel's index. When the clicked panel is 0, the new index
            ' is 1, which this test excludes, so that panel is left as SB_InsertPanel made it.
            If ((nPanel > 1) And (nPanel <= sbStatus.Items.Count())) Then
                ' Initialize the newly inserted panel to empty.
                InitializePanel(sbStatus.Items.Item(nPanel), enumStatusBarType.OTSB_None, nPanel)
            End If

            ' Keep reference to Major Process panel if it's pushed down.
            If (nPanel <= mnProcessMajorID) Then
                ' Major Process panel is pushed down.
                mnProcessMajorID = mnProcessMajorID + 1
            End If
            ' Worked example: the clicked panel is found at 2, so the new panel sits at 3. A major
            ' ID of 5 becomes 6 and a percent ID of 2 stays 2. Any found panel gives nPanel of at
            ' least 1 here, so an ID of -1, set when its panel was removed, is never shifted back
            ' into range.
            If (nPanel <= mnProcessMajorPercentID) Then
                ' Major Process Percent%.
                mnProcessMajorPercentID = mnProcessMajorPercentID + 1
            End If

            ' Update the status bar so new panel is visible during
            ' processing.
            Call UpdateStatusBar(True)

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)

        End Try
    End Sub

    ''' <summary>
    ''' Removes the clicked panel, except panel 0. It keeps mnProcessMajorID and
    ''' mnProcessMajorPercentID pointing at the same panels, and -1 marks a tracked panel that has
    ''' been removed.
    ''' </summary>
    Private Sub mnuSB_RemovePanel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSB_RemovePanel.Click
        '*********************************************************************************
        ' Description:  Remove the selected panel. The panel is found then removed from
        '               the StatusBar.
        ' Parameters:
        ' Returns:
        ' Created:      4/13/20001
        ' Modified:
        '*********************************************************************************
        Const sPROC As String = "mnuSB_RemovePanel_Click"
        Dim sStack As String = String.Empty
        Dim nPanel As Integer

        Try

            ' Find the panel index.
            nPanel = FindPanel(moPanel)

            ' Keep reference to Major Process panel if its removed.
            If (nPanel = mnProcessMajorID) And (nPanel > 0) Then
                ' Removing this panel is the Processing Panel.
                mnProcessMajorID = -1
            End If
            ' Both resets run before the check on panel 0. An ID that points at the first panel is
            ' left as it is, since that panel is kept.
            If (nPanel = mnProcessMajorPercentID) And (nPanel > 0) Then
                '' Removing this panel is the Processing Percent Panel.
                mnProcessMajorPercentID = -1
            End If

            ' Do not let the user remove the first panel.
            If (nPanel > 0) Then
                ' Remove the panel from the collection.
                sbStatus.Items.Remove(DirectCast(moPanel, ToolStripItem))
                ' Check that we have panels to manipulate.
                If sbStatus.Items.Count() > 1 Then
                    ' Spring all the panels so text is evenly distributed.
                    CType(sbStatus.Items(1), ToolStripStatusLabel).Spring = True
                End If

                ' Keep reference to Major Process panel if it's pulled up.
                If (nPanel < mnProcessMajorID) Then
                    ' Major Process panel is pulled up.
                    mnProcessMajorID = mnProcessMajorID - 1
                End If
                ' This is the insert shift in reverse: IDs above the removed index move down by
                ' one. Worked example: removing panel 2 turns a major ID of 5 into 4. Inside this
                ' block nPanel is above 0, so an ID already set to -1 is never decremented.
                If (nPanel < mnProcessMajorPercentID) Then
                    ' Major Process Percent is pulled up.
                    mnProcessMajorPercentID = mnProcessMajorPercentID - 1
                End If
            End If

            ' Refresh, clearing moPanel and UpdateStatusBar run whether or not a panel was
            ' removed.
            sbStatus.Refresh()

            ' Remove reference to Panel.
            moPanel = Nothing

            ' And obviously update the new statusbar.
            Call UpdateStatusBar(True)

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)

        End Try
    End Sub

    ''' <summary>
    ''' Every panel-type handler below uses the same order. FindPanel and InitializePanel both read
    ''' moPanel, so it is cleared only after both have run. These handlers pass False to
    ''' UpdateStatusBar, while insert and remove pass True.
    ''' </summary>
    Private Sub mnuSB_LocalTime_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSB_LocalTime.Click
        Const sPROC As String = "mnuSB_LocalTime_Click"
        Dim sStack As String = String.Empty
        Dim nPanel As Integer

        Try
            ' Find the panel index.
            nPanel = FindPanel(moPanel)
            ' Initialize the panel.
            InitializePanel(moPanel, enumStatusBarType.OTSB_LocalTime, nPanel)

            ' Update the Status bar.
            Call UpdateStatusBar(False)
            ' Remove references to Panel.      
            moPanel = Nothing

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)

        End Try
    End Sub

    ''' <summary>
    ''' This handler does not change mnProcessMajorID or mnProcessMajorPercentID. Here only the
    ''' insert and remove handlers shift those indexes.
    ''' </summary>
    Private Sub mnuSB_ProcessMajor_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSB_ProcessMajor.Click
        '*********************************************************************************
        ' Description:  Initialize the text panel to display the major Processing step
        '               for the data processing task.
        ' Parameters:
        ' Returns:
        ' Created:      4/13/2001
        ' Modified:
        '*********************************************************************************
        Const sPROC As String = "mnuSB_ProcessMajor_Click"
        Dim sStack As String = String.Empty
        Dim nPanel As Integer

        Try
            ' Find the panel index.
            nPanel = FindPanel(moPanel)

            ' Initialize the panel.
            InitializePanel(moPanel, enumStatusBarType.OTSB_ProcessMajor, nPanel)

            ' Update the Status bar.
            Call UpdateStatusBar(False)

            ' Remove references to Panel.      
            moPanel = Nothing

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)

        End Try
    End Sub

    Private Sub mnuSB_ProcessMajorPercent_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSB_ProcessMajorPercent.Click
        '*********************************************************************************
        ' Description:  Initialize the Status Bar panel to display the Percent completed
        '               of the current Major process step.
        ' Parameters:
        ' Returns:
        ' Created:      4/13/2001
        ' Modified:
        '*********************************************************************************
        Const sPROC As String = "mnuSB_ProcessMajorPercent_Click"
        Dim sStack As String = String.Empty
        Dim nPanel As Integer

        Try
            ' Find the panel index.
            nPanel = FindPanel(moPanel)

            ' Initialize the panel.
            InitializePanel(moPanel, enumStatusBarType.OTSB_ProcessMajorPercent, nPanel)

            ' Update the Status bar.
            Call UpdateStatusBar(False)

            ' Remove references to Panel.      
            moPanel = Nothing

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)

        End Try
    End Sub

    Private Sub mnuSB_SymbolsDone_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSB_SymbolsDone.Click
        '*********************************************************************************
        ' Description:  Initializes the status panel to display the numb of symbols done
        '               in terms of the total number of symbols..
        ' Parameters:
        ' Returns:
        ' Created:      4/13/2001
        ' Modified:
        '*********************************************************************************
        Const sPROC As String = "mnuSB_SymbolsDone_Click"
        Dim sStack As String = String.Empty
        Dim nPanel As Integer

        Try
            ' Find the panel index.
            nPanel = FindPanel(moPanel)

            ' Initialize the panel.
            InitializePanel(moPanel, enumStatusBarType.OTSB_SymbolsDone, nPanel)

            ' Update the Status bar.
            Call UpdateStatusBar(False)

            ' Remove references to Panel.      
            moPanel = Nothing

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)

        End Try
    End Sub

    Private Sub mnuSB_Events_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSB_Events.Click
        '*********************************************************************************
        ' Description:  Intialized the Status Panel to display the total number of Events
        '               generated by the Voting Engine, for the current minor Processing
        '               step.
        ' Parameters:
        ' Returns:
        ' Created:      4/13/2001
        ' Modified:
        '*********************************************************************************
        Const sPROC As String = "mnuSB_Events_Click"
        Dim sStack As String = String.Empty
        Dim nPanel As Integer

        Try
            ' Find the panel index.
            nPanel = FindPanel(moPanel)

            ' Initialize the panel.
            InitializePanel(moPanel, enumStatusBarType.OTSB_Events, nPanel)

            ' Update the Status bar.
            Call UpdateStatusBar(False)

            ' Remove references to Panel.      
            moPanel = Nothing

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)

        End Try
    End Sub

    Private Sub mnuSB_EventsProcessed_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSB_EventsProcessed.Click
        '*********************************************************************************
        ' Description:  Initialize the Status Bar Panel to display the Number of Events
        '               Processed of the current minor processing task.
        ' Parameters:
        ' Returns:
        ' Created:      4/13/2001
        ' Modified:
        '*********************************************************************************
        Const sPROC As String = "mnuSB_EventsProcessed_Click"
        Dim sStack As String = String.Empty
        Dim nPanel As Integer

        Try
            ' Find the panel index.
            nPanel = FindPanel(moPanel)

            ' Initialize the panel.
            InitializePanel(moPanel, enumStatusBarType.OTSB_EventsProcessed, nPanel)

            ' Update the Status bar.
            Call UpdateStatusBar(False)

            ' Remove references to Panel.      
            moPanel = Nothing

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)

        End Try
    End Sub

    Private Sub mnuSB_EventsUnProcessed_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSB_EventsUnProcessed.Click
        '*********************************************************************************
        ' Description:  Initialize the Status Bar Panel, to display the remaining number of
        '               events yet to be processed.
        ' Parameters:
        ' Returns:
        ' Created:      4/13/2001
        ' Modified:
        '*********************************************************************************
        Const sPROC As String = "mnuSB_EventsUnProcessed_Click"
        Dim sStack As String = String.Empty
        Dim nPanel As Integer

        Try
            ' Find the panel index.
            nPanel = FindPanel(moPanel)

            ' Initialize the panel.
            InitializePanel(moPanel, enumStatusBarType.OTSB_EventsUnProcessed, nPanel)

            ' Update the Status bar.
            Call UpdateStatusBar(False)

            ' Remove references to Panel.      
            moPanel = Nothing

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)

        End Try
    End Sub

    Private Sub mnuSB_EventsPerSecond_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSB_EventsPerSecond.Click
        '*********************************************************************************
        ' Description:  Initializes the Status bar Panel to display the Number of events
        '               Processed per second. (Events from the Voting Engine).
        ' Parameters:
        ' Returns:
        ' Created:      4/13/2001
        ' Modified:
        '*********************************************************************************
        Const sPROC As String = "mnuSB_EventsPerSecond_Click"
        Dim sStack As String = String.Empty
        Dim nPanel As Integer

        Try
            ' Find the panel index.
            nPanel = FindPanel(moPanel)

            ' Initialize the panel.
            InitializePanel(moPanel, enumStatusBarType.OTSB_EventsPerSecond, nPanel)

            ' Update the Status bar.
            Call UpdateStatusBar(False)

            ' Remove references to Panel.      
            moPanel = Nothing

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)

        End Try
    End Sub

    Private Sub mnuSB_EventsQueued_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSB_EventsQueued.Click
        '*********************************************************************************
        ' Description:  Initialize the Status Bar panel to display the Number of Queued
        '               jobs from the Voting Engine. The idea is to provide a sudo
        '               status on how fast the Voting Engine is running, enabling you
        '               to adjust the number of threads to suit the apps performance.
        ' Parameters:
        ' Returns:
        ' Created:      4/13/2001
        ' Modified:
        '*********************************************************************************
        Const sPROC As String = "mnuSB_EventsQueued_Click"
        Dim sStack As String = String.Empty
        Dim nPanel As Integer

        Try
            ' Find the panel index.
            nPanel = FindPanel(moPanel)

            ' Initialize the panel.
            InitializePanel(moPanel, enumStatusBarType.OTSB_EventsQueued, nPanel)

            ' Update the Status bar.
            Call UpdateStatusBar(False)

            ' Remove references to Panel.      
            moPanel = Nothing

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)

        End Try
    End Sub

    Private Sub mnuSB_EventsPerSymbolSecond_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSB_EventsPerSymbolSecond.Click
        '*********************************************************************************
        ' Description:  Initialize the Panel to display the number (of Voting Engine)
        '               Processed per Symbol Second. This is calculated by the total
        '               number of Symbols the engine is expected to process, this
        '               figure is then devided across the "Events Processed per second"
        '               to give this figure.
        ' Parameters:
        ' Returns:
        ' Created:      4/13/2001
        ' Modified:
        '*********************************************************************************
        Const sPROC As String = "mnuSB_EventsPerSymbolSecond_Click"
        Dim sStack As String = String.Empty
        Dim nPanel As Integer

        Try
            ' Find the panel index.
            nPanel = FindPanel(moPanel)

            ' Initialize the panel.
            InitializePanel(moPanel, enumStatusBarType.OTSB_EventsPerSymbolSecond, nPanel)

            ' Update the Status bar.
            Call UpdateStatusBar(False)

            ' Remove references to Panel.      
            moPanel = Nothing

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)

        End Try
    End Sub

    Private Sub mnuSB_TimeSinceLastUpdate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSB_TimeSinceLastUpdate.Click
        '*********************************************************************************
        ' Description:  Displays how long it has been since their was an "Event update"
        '               from the Voting Engine.
        ' Parameters:
        ' Returns:
        ' Created:      4/13/2001
        ' Modified:
        '*********************************************************************************
        Const sPROC As String = "mnuSB_TimeSinceLastUpdate_Click"
        Dim sStack As String = String.Empty
        Dim nPanel As Integer

        Try
            ' Find the panel index.
            nPanel = FindPanel(moPanel)

            ' Initialize the panel.
            InitializePanel(moPanel, enumStatusBarType.OTSB_TimeSinceLastUpdate, nPanel)

            ' Update the Status bar.
            Call UpdateStatusBar(False)

            ' Remove references to Panel.      
            moPanel = Nothing

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)

        End Try
    End Sub

    Private Sub mnuSB_AnalyzeTime_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSB_AnalyzeTime.Click
        '*********************************************************************************
        ' Description:  Initialize the Status Bar panel to display the estimated amount of
        '               time it will take the Analyze MetaStockBlocks to build a complete
        '               VML file.
        ' Parameters:
        ' Returns:
        ' Created:      4/13/2001
        ' Modified:
        '*********************************************************************************
        Const sPROC As String = "mnuSB_AnalyzeTime_Click"
        Dim sStack As String = String.Empty
        Dim nPanel As Integer

        Try
            ' Find the panel index.
            nPanel = FindPanel(moPanel)

            ' Initialize the panel.
            InitializePanel(moPanel, enumStatusBarType.OTSB_AnalyzeTime, nPanel)

            ' Update the Status bar.
            Call UpdateStatusBar(False)

            ' Remove references to Panel.      
            moPanel = Nothing

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)

        End Try
    End Sub

    Private Sub mnuSB_AnalyzeCommandsQueued_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSB_AnalyzeCommandsQueued.Click
        '*********************************************************************************
        ' Description:  Intialize the status bar to display the number of outstanding
        '               analyze metastockblocks to be processed. This allows a process
        '               to see what the server is upto.
        ' Parameters:
        ' Returns:
        ' Created:      4/13/2001
        ' Modified:
        '*********************************************************************************
        Const sPROC As String = "mnuSB_AnalyzeCommandsQueued_Click"
        Dim sStack As String = String.Empty
        Dim nPanel As Integer

        Try
            ' Find the panel index.
            nPanel = FindPanel(moPanel)

            ' Initialize the panel.
            InitializePanel(moPanel, enumStatusBarType.OTSB_AnalyzeCommandsQueued, nPanel)

            ' Update the Status bar.
            Call UpdateStatusBar(False)

            ' Remove references to Panel.      
            moPanel = Nothing

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)

        End Try
    End Sub

    Private Sub mnuSB_Stats_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSB_Stats.Click
        '*********************************************************************************
        ' Description:  Displays the current operation as a percent of total script complete.
        '               This is of course an estimate based on Timing tests.
        ' Parameters:
        ' Returns:
        ' Created:      4/13/2001
        ' Modified:
        '*********************************************************************************
        Const sPROC As String = "mnuSB_Stats_Click"
        Dim sStack As String = String.Empty
        Dim nPanel As Integer

        Try
            ' Find the panel index.
            nPanel = FindPanel(moPanel)

            ' Initialize the panel.
            InitializePanel(moPanel, enumStatusBarType.OTSB_Stats, nPanel)

            ' Update the Status bar.
            Call UpdateStatusBar(False)

            ' Remove references to Panel.      
            moPanel = Nothing

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)

        End Try
    End Sub

#End Region

#Region "Properties"

    Public Property ChartHasFocus() As Boolean
        Get
            Const sPROC As String = "Get ChartHasFocus"
            Dim sStack As String = String.Empty

            Try
                ChartHasFocus = mbChartHasFocus

            Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)

            End Try

        End Get
        '*********************************************************************************
        'Description:   Sets mbChartHasFocus
        '
        'Parameters:    This Property needs to be set after creating a New Chart
        '               or Processing Current Form_Activate
        '
        'Modified:      12/12/2002
        '*********************************************************************************
        Set(ByVal bChartHasFocus As Boolean)
            ' Set through the property, not the field, so that mnuFilePrintCharts follows the
            ' flag. Writing mbChartHasFocus directly leaves the print menu out of step.
            mbChartHasFocus = bChartHasFocus

            mnuFilePrintCharts.Enabled = mbChartHasFocus
        End Set
    End Property

    ''' <summary>
    ''' Creates one CToolPadMDI per alignment and stores it in aoToolPads at the index of that
    ''' alignment value. aoToolPads and mpicToolpad must both have an entry for every value from
    ''' TB_ALIGN_TOP to TB_ALIGN_RIGHT.
    ''' </summary>
    Public Sub InitToolPads(ByRef aoToolPads() As INSToolPad)
        Const sPROC As String = "InitToolPads"
        Dim sStack As String = String.Empty

        Dim eAlign As enuTB_Align
        Dim oPad As CToolPadMDI

        Try

            ' The loop visits every side from TB_ALIGN_TOP to TB_ALIGN_RIGHT (top, bottom, left, right).
            ' If one Initialize call fails, the pads already stored stay in the array and the
            ' later slots are not filled.
            For eAlign = enuTB_Align.TB_ALIGN_TOP To enuTB_Align.TB_ALIGN_RIGHT
                oPad = New CToolPadMDI
                oPad.Initialize(mpicToolpad.Item(eAlign))
                ' Only elements are assigned here, never the array variable itself, so the caller
                ' sees the new pads in its own array.
                aoToolPads(eAlign) = oPad
            Next eAlign

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)

        End Try
    End Sub

#End Region

End Class
