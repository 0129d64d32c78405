Option Strict Off
Option Explicit On

Imports AlbeTix
Imports AlbeTix.modOTError
Imports OTUtility2008.modMain
Imports OTUtility2008.modAppUtils
Imports OTProcess2008.modMain
Imports OTToolbars2008.modMain

''' <summary>
''' The rest of mdiMain: its constructor and status event (from mdiMain.vb, whose other members belong to another
''' program and stay out of the build), the status-bar panels, the process stack, window tiling, the menus' enabled
''' state and the menu items that no handler of the other pieces serves.
''' </summary>
Partial Public Class mdiMain

    ''' <summary>What a status-bar panel shows (the panel's Tag).</summary>
    Public Enum enumStatusBarType
        ''' <summary>
        ''' Each panel keeps one of these values in its Tag, and UpdateStatusBar finds panels by
        ''' testing that Tag's type. OTSB_None is 0, so a new panel does not match any case that
        ''' fills in text.
        ''' </summary>
        OTSB_None = 0
        OTSB_ProcessMajor
        OTSB_ProcessMajorPercent
        OTSB_LocalTime
        OTSB_TimeSinceLastUpdate
        OTSB_SymbolsDone
        OTSB_Events
        OTSB_EventsProcessed
        OTSB_EventsUnProcessed
        OTSB_EventsPerSecond
        OTSB_EventsPerSymbolSecond
        OTSB_EventsQueued
        OTSB_Stats
        OTSB_AnalyzeTime
        OTSB_AnalyzeCommandsQueued
    End Enum

    ''' <summary>Index of each tool-pad picture box in mpicToolpad: the same numbers as OTToolbars2008.enuTB_Align.</summary>
    Friend Enum enuToolpadSides
        Top = 1
        Bottom = 2
        Left = 3
        Right = 4
    End Enum

    ''' <summary>Posted to the main window when a finished process asks for the charts to be reloaded.</summary>
    Friend Const WM_RELOADCHARTS As Integer = &H400 + 101

    Private mbProcessError As Boolean
    ''' <summary>
    ''' Read by SetEnabledMenus to enable File &gt; Print Charts.
    ''' </summary>
    Private mbChartHasFocus As Boolean
    ''' <summary>
    ''' Count of nested processes. ProcessStackPop never lets it drop below zero.
    ''' </summary>
    Private mnProcessStackDepth As Integer
    ''' <summary>
    ''' Tile always records this mode, even when it does not lay the windows out, so a later Retile
    ''' uses the mode that was asked for last.
    ''' </summary>
    Private mnTileMode As System.Windows.Forms.MdiLayout = System.Windows.Forms.MdiLayout.Cascade
    Private mbTileLock As Boolean
    ''' <summary>The status-bar panel the user right-clicked (set by sbStatus_MouseUp, read by the mnuSB_ handlers).</summary>
    Private moPanel As Object
    ''' <summary>
    ''' Time of the previous statistics sample, in Timer seconds. Zero means no sample has been
    ''' taken yet, so no rate is shown.
    ''' </summary>
    Private mdLastEventsTime As Double
    ''' <summary>
    ''' Event total from that same sample. It is the other end of the interval used for the
    ''' per-second rates.
    ''' </summary>
    Private mnLastEvents As Integer

    ''' <summary>
    ''' InitializeComponent creates sbStatus, the menus and the tool-pad boxes. Every other member
    ''' of this class assumes they exist, so nothing may touch them before this call.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

#Region " Progress Status Event Functionality "

    Public Event StatusSet(ByVal strInfo As String, ByVal strRefId As String) Implements AlbeTix.IOTProcessStatus.StatusSet

    ' set the current progress status
    Public Sub SetProcessStatus(ByVal entry As String, ByVal strRefId As String) Implements AlbeTix.IOTProcessStatus.SetProcessStatus

        ' RaiseEvent is synchronous. Every StatusSet handler runs on the caller's thread before
        ' SetProcessStatus returns.
        RaiseEvent StatusSet(entry, strRefId)

    End Sub

#End Region

#Region "Status bar"

    ''' <summary>A new, empty status-bar panel of the given type.</summary>
    Private Function NewPanel(ByVal nType As enumStatusBarType) As System.Windows.Forms.ToolStripStatusLabel
        Dim oPanel As New System.Windows.Forms.ToolStripStatusLabel
        oPanel.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All
        oPanel.AutoSize = True
        ' The enum goes in Tag boxed as enumStatusBarType, which is the exact type the TypeOf
        ' checks in UpdateStatusBar test for.
        oPanel.Tag = nType
        oPanel.ToolTipText = PanelDescription(nType)
        Return oPanel
    End Function

    Private Function PanelDescription(ByVal nType As enumStatusBarType) As String
        Select Case nType
            Case enumStatusBarType.OTSB_ProcessMajor : Return "Process"
            Case enumStatusBarType.OTSB_ProcessMajorPercent : Return "Process Percent"
            Case enumStatusBarType.OTSB_LocalTime : Return "Local Time"
            Case enumStatusBarType.OTSB_TimeSinceLastUpdate : Return "Time Since Last Update"
            Case enumStatusBarType.OTSB_SymbolsDone : Return "Symbols Done"
            Case enumStatusBarType.OTSB_Events : Return "Events"
            Case enumStatusBarType.OTSB_EventsProcessed : Return "Events Processed"
            Case enumStatusBarType.OTSB_EventsUnProcessed : Return "Events Unprocessed"
            Case enumStatusBarType.OTSB_EventsPerSecond : Return "Events per Second"
            Case enumStatusBarType.OTSB_EventsPerSymbolSecond : Return "Events per Symbol per Second"
            Case enumStatusBarType.OTSB_EventsQueued : Return "Events Queued"
            Case enumStatusBarType.OTSB_Stats : Return "Statistics"
            Case enumStatusBarType.OTSB_AnalyzeTime : Return "Analyze Time"
            Case enumStatusBarType.OTSB_AnalyzeCommandsQueued : Return "Analyze Commands Queued"
            ' OTSB_None and any unknown value end up here, so those panels get no tooltip.
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>The panel's index in sbStatus, or -1.</summary>
    Private Function FindPanel(ByVal oPanel As Object) As Integer
        If oPanel Is Nothing Then Return -1
        ' IndexOf gives -1 for an item that is no longer in sbStatus. DirectCast throws if the
        ' object is not a ToolStripItem.
        Return sbStatus.Items.IndexOf(DirectCast(oPanel, System.Windows.Forms.ToolStripItem))
    End Function

    ''' <summary>Inserts an empty panel after panel nPanel.</summary>
    Private Sub SB_InsertPanel(ByVal nPanel As Integer)
        ' A missing index means the new panel goes at the end. With 3 items, -1 becomes 2, so the
        ' panel is inserted at 3. A found panel 1 puts the new one at 2.
        If nPanel < 0 Then nPanel = sbStatus.Items.Count - 1
        sbStatus.Items.Insert(nPanel + 1, NewPanel(enumStatusBarType.OTSB_None))
    End Sub

    ''' <summary>Gives the panel its type; the panel that showed a type before gives it up.</summary>
    Private Sub InitializePanel(ByVal oPanel As Object, ByVal nType As enumStatusBarType, ByVal nPanel As Integer)
        Dim oItem As System.Windows.Forms.ToolStripItem = DirectCast(oPanel, System.Windows.Forms.ToolStripItem)
        ' DirectCast of Nothing is Nothing, so an empty moPanel stops here. nPanel <= 0 keeps
        ' panel 0, the cancel indicator, from being retyped.
        If oItem Is Nothing OrElse nPanel <= 0 Then Exit Sub
        oItem.Tag = nType
        ' The old type's text is cleared now, not left showing until the next refresh.
        oItem.Text = ""
        oItem.ToolTipText = PanelDescription(nType)
        ' True makes UpdateStatusBar map the stored panel indexes again, since this panel's type
        ' has changed.
        Call UpdateStatusBar(True)
    End Sub

    ''' <summary>
    ''' Refreshes the panels that show times and counts. With bPanelsChanged the panel indexes that the status
    ''' properties write to are found again from the panels' types.
    ''' </summary>
    Private Sub UpdateStatusBar(ByVal bPanelsChanged As Boolean)
        Dim nPanel As Integer
        Dim nType As enumStatusBarType
        Dim nSymbolsTotal, nEvents, nEventsProcessed, nQueuedEvents As Integer
        Dim bStats As Boolean
        Dim dNow As Double

        If bPanelsChanged Then
            ' Every tracked index is reset first, so a type that no panel shows any more keeps no
            ' stale index. If two panels share a type, the loop keeps the higher index.
            mnProcessMajorID = -1 : mnProcessMajorPercentID = -1 : mnRTTimeSinceLastUpdateID = -1
            mnDebugStatsID = -1 : mnAnalyzeTimeID = -1 : mnAnalyzeCommandsQueued = -1
            ' The loop starts at 1 because panel 0 is the cancel indicator and carries no
            ' statistic.
            For nPanel = 1 To sbStatus.Items.Count - 1
                If TypeOf sbStatus.Items(nPanel).Tag Is enumStatusBarType Then
                    Select Case CType(sbStatus.Items(nPanel).Tag, enumStatusBarType)
                        Case enumStatusBarType.OTSB_ProcessMajor : mnProcessMajorID = nPanel
                        Case enumStatusBarType.OTSB_ProcessMajorPercent : mnProcessMajorPercentID = nPanel
                        Case enumStatusBarType.OTSB_TimeSinceLastUpdate : mnRTTimeSinceLastUpdateID = nPanel
                        Case enumStatusBarType.OTSB_Stats : mnDebugStatsID = nPanel
                        Case enumStatusBarType.OTSB_AnalyzeTime : mnAnalyzeTimeID = nPanel
                        Case enumStatusBarType.OTSB_AnalyzeCommandsQueued : mnAnalyzeCommandsQueued = nPanel
                    End Select
                End If
            Next nPanel
            ' A panel that has just become the process panel shows the current process name at
            ' once instead of staying blank.
            If mnProcessMajorID >= 0 Then sbStatus.Items(mnProcessMajorID).Text = msProcessMajor
        End If

        ' Timer counts seconds since midnight. At midnight it drops back near 0, so the test below
        ' skips that one sample instead of computing a negative rate.
        dNow = Microsoft.VisualBasic.Timer
        For nPanel = 1 To sbStatus.Items.Count - 1
            If TypeOf sbStatus.Items(nPanel).Tag Is enumStatusBarType Then
                nType = CType(sbStatus.Items(nPanel).Tag, enumStatusBarType)
                Select Case nType
                    Case enumStatusBarType.OTSB_LocalTime
                        sbStatus.Items(nPanel).Text = Format(Now, "Long Time")
                    Case enumStatusBarType.OTSB_SymbolsDone, enumStatusBarType.OTSB_Events, enumStatusBarType.OTSB_EventsProcessed,
                         enumStatusBarType.OTSB_EventsUnProcessed, enumStatusBarType.OTSB_EventsPerSecond,
                         enumStatusBarType.OTSB_EventsPerSymbolSecond, enumStatusBarType.OTSB_EventsQueued
                        If goDataServer Is Nothing Then
                            sbStatus.Items(nPanel).Text = ""
                        Else
                            ' The statistics are fetched at most once per call, and every count
                            ' panel shares that one sample.
                            If Not bStats Then
                                goDataServer.GetProcessingStatistics(nSymbolsTotal, nEvents, nEventsProcessed, nQueuedEvents)
                                bStats = True
                            End If
                            Select Case nType
                                Case enumStatusBarType.OTSB_SymbolsDone : sbStatus.Items(nPanel).Text = CStr(nSymbolsTotal)
                                Case enumStatusBarType.OTSB_Events : sbStatus.Items(nPanel).Text = CStr(nEvents)
                                Case enumStatusBarType.OTSB_EventsProcessed : sbStatus.Items(nPanel).Text = CStr(nEventsProcessed)
                                ' The unprocessed count is not reported directly. It is the total
                                ' minus the processed events, for example 500 - 320 gives 180.
                                Case enumStatusBarType.OTSB_EventsUnProcessed : sbStatus.Items(nPanel).Text = CStr(nEvents - nEventsProcessed)
                                Case enumStatusBarType.OTSB_EventsQueued : sbStatus.Items(nPanel).Text = CStr(nQueuedEvents)
                                Case enumStatusBarType.OTSB_EventsPerSecond, enumStatusBarType.OTSB_EventsPerSymbolSecond
                                    ' Worked rate: the last sample was 1000 events at 50.0 s and
                                    ' now there are 1600 at 52.0 s, giving 300.0 per second. With
                                    ' 4 symbols the per-symbol figure is 75.0. On the first sample
                                    ' the panel keeps its previous text.
                                    If dNow > mdLastEventsTime AndAlso mdLastEventsTime > 0 Then
                                        Dim fRate As Double = (nEvents - mnLastEvents) / (dNow - mdLastEventsTime)
                                        ' IIf evaluates both branches, so Math.Max keeps the
                                        ' division well defined even when the symbol total is 0.
                                        If nType = enumStatusBarType.OTSB_EventsPerSymbolSecond Then fRate = IIf(nSymbolsTotal > 0, fRate / Math.Max(nSymbolsTotal, 1), 0)
                                        sbStatus.Items(nPanel).Text = Format(fRate, "0.0")
                                    End If
                            End Select
                        End If
                End Select
            End If
        Next nPanel
        ' The sample is stored only when statistics were fetched. Without a count panel or a data
        ' server, the next rate is still measured from the last real sample.
        If bStats Then
            mnLastEvents = nEvents
            mdLastEventsTime = dNow
        End If
    End Sub

    ''' <summary>Panel 0 shows whether the running process can be canceled (a click on it cancels).</summary>
    Private Sub UpdateRectangle()
        If sbStatus.Items.Count = 0 Then Exit Sub
        ' A raised border together with the tooltip marks panel 0 as clickable only while the
        ' process can be canceled.
        sbStatus.Items(0).ToolTipText = IIf(mbProcessIsCancelable, "Click to cancel the process", "")
        CType(sbStatus.Items(0), System.Windows.Forms.ToolStripStatusLabel).BorderStyle = IIf(mbProcessIsCancelable, System.Windows.Forms.Border3DStyle.Raised, System.Windows.Forms.Border3DStyle.Flat)
        sbStatus.Invalidate()
    End Sub

    ''' <summary>Right button on a panel opens the panel menu for it; a click on panel 0 cancels a cancelable process.</summary>
    Private Sub sbStatus_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles sbStatus.MouseUp
        Dim sStack As String = String.Empty
        Try
            ' The clicked panel is kept in moPanel because the mnuStatusbar handlers run later and
            ' act on it. If the click hits no item, nothing happens.
            moPanel = sbStatus.GetItemAt(e.Location)
            If moPanel Is Nothing Then Exit Sub
            If e.Button = System.Windows.Forms.MouseButtons.Right Then
                ' Remove is disabled for panel 0 and for a panel that cannot be found. The remove
                ' handler also refuses panel 0.
                mnuSB_RemovePanel.Enabled = (FindPanel(moPanel) > 0)
                mnuStatusbar.Show(sbStatus, e.Location)
            ElseIf FindPanel(moPanel) = 0 AndAlso ProcessIsCancelable Then
                Call CancelProcess()
            End If
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try
    End Sub

#End Region

#Region "Process stack"

    ''' <summary>A process that polls for a cancel: once the user canceled, it is ended by an exception its top level catches.</summary>
    Public Sub ProcessThrowTopIfCanceled() Implements IOTProcessStatus.ProcessThrowTopIfCanceled
        If ProcessIsCanceled Then
            ' The exception carries the current process name as its message.
            Throw New OperationCanceledException(msProcessMajor)
        End If
    End Sub

    ''' <summary>One more process begins inside the running one.</summary>
    Private Sub ProcessStackPush()
        mnProcessStackDepth = mnProcessStackDepth + 1
    End Sub

    ''' <summary>A process ends; True when it was the outermost one.</summary>
    Private Function ProcessStackPop() As Boolean
        ' Two pushes followed by pops give False, then True. An extra pop leaves the depth at 0
        ' and returns True again.
        If mnProcessStackDepth > 0 Then mnProcessStackDepth = mnProcessStackDepth - 1
        Return (mnProcessStackDepth = 0)
    End Function

#End Region

#Region "Windows"

    ''' <summary>Arrange automatically: every Retile lays the chart windows out again in the current tile mode.</summary>
    Public Property TileLock() As Boolean
        Get
            Return mbTileLock
        End Get
        Set(ByVal bLock As Boolean)
            mbTileLock = bLock
            ' The menu check mark and the flag are set together, so they always agree.
            mnuWindowArrangeAutomatically.Checked = bLock
        End Set
    End Property

    ''' <summary>Lays the chart windows out in nTileMode, which becomes the mode Retile uses.</summary>
    Public Sub Tile(ByVal nTileMode As System.Windows.Forms.MdiLayout, ByVal bUserRequest As Boolean, ByVal bForce As Boolean)
        mnTileMode = nTileMode
        ' A user request or a forced call always lays the windows out. Otherwise the layout
        ' happens only when automatic arranging is on.
        If bUserRequest OrElse bForce OrElse mbTileLock Then
            Me.LayoutMdi(nTileMode)
        End If
    End Sub

    ''' <summary>Lays the chart windows out again after a size change, when arranged automatically (or forced).</summary>
    Public Sub Retile(ByVal bForce As Boolean, ByVal bRedraw As Boolean)
        ' Laying out while the form is minimized would size the windows to the minimized client
        ' area.
        If Me.WindowState = System.Windows.Forms.FormWindowState.Minimized Then Exit Sub
        If mbTileLock OrElse bForce Then
            Me.LayoutMdi(mnTileMode)
        End If
        If bRedraw Then Me.Refresh()
    End Sub

    ''' <summary>In simulation mode the portfolio simulation (a child window of the MDI area) fills that area.</summary>
    Private Sub SimulationModeResize()
        Dim oClient As System.Drawing.Rectangle
        If goSimulation Is Nothing Then Exit Sub
        If Me.WindowState = System.Windows.Forms.FormWindowState.Minimized Then Exit Sub
        ' The MDI area is the MdiClient control among the form's controls. If none is found,
        ' oClient stays empty and the simulation is sized 0 by 0.
        For Each oControl As System.Windows.Forms.Control In Me.Controls
            If TypeOf oControl Is System.Windows.Forms.MdiClient Then oClient = oControl.ClientRectangle
        Next oControl
        goSimulation.Move(0, 0)
        goSimulation.Size(oClient.Width, oClient.Height)
    End Sub

    ''' <summary>Redraws the toolbars and every chart window.</summary>
    Private Sub Redraw()
        If goToolBars IsNot Nothing Then goToolBars.Redraw()
        For Each oChild As System.Windows.Forms.Form In Me.MdiChildren
            ' The children are refreshed before the frame, so the frame's repaint comes last.
            oChild.Refresh()
        Next oChild
        Me.Refresh()
    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' &H400 is WM_USER, so this message is 1125. It is handled here and not passed to the base
        ' WndProc.
        If m.Msg = WM_RELOADCHARTS Then
            If goOTProcessCallback IsNot Nothing Then goOTProcessCallback.ChartBookReload(True, String.Empty)
            Exit Sub
        End If
        MyBase.WndProc(m)
    End Sub

#End Region

#Region "Menus"

    ''' <summary>Sets the menus' enabled, checked and visible state from the profile, the mode and the INI.</summary>
    Private Sub SetEnabledMenus()
        Dim sStack As String = String.Empty
        Dim bProfile As Boolean
        Try
            ' bProfile says whether a profile is open. It gates the items that need one.
            bProfile = Not goProfile Is Nothing
            mnuFileCopy.Enabled = bProfile
            mnuFileDelete.Enabled = True
            mnuFilePrintCharts.Enabled = mbChartHasFocus
            mnuFilePrintReports.Enabled = bProfile
            ' AndAlso keeps IsTestProfile from being read when no profile is open.
            mnuFileImportDataFile.Visible = bProfile AndAlso goProfile.IsTestProfile
            ' The recent-profile list and the symbol-list items are rebuilt on every call, so the
            ' menus pick up INI and folder changes.
            Call LoadRecentProfiles()
            Call LoadSymbolListItems()

            mnuEditDataSettings.Enabled = bProfile
            mnuEditBrokerage.Enabled = bProfile
            mnuEditStrategy.Enabled = bProfile
            mnuEditDataPeriods.Enabled = bProfile
            mnuEditPatterns.Enabled = bProfile

            If goOTProcessCallback IsNot Nothing Then mnuViewFL.Checked = goOTProcessCallback.FLVisible
            If goToolBars IsNot Nothing Then mnuViewModeBar.Checked = goToolBars.ModeBarVis

            mnuModeReal.Checked = (goGlobals.Mode = enuMode.REAL_MODE)
            mnuModeRemote.Checked = (goGlobals.Mode = enuMode.REMOTE_MODE)
            mnuModeGame.Checked = (goGlobals.Mode = enuMode.GAME_MODE)
            mnuModeLab.Checked = (goGlobals.Mode = enuMode.LAB_MODE)
            mnuModeAuto.Checked = (goGlobals.Mode = enuMode.AUTO_MODE)
            mnuModeSimulation.Checked = (goGlobals.Mode = enuMode.SIMULATION_MODE)

            ' Close All is enabled only while at least one child window is open.
            mnuWindowCloseAll.Enabled = (Me.MdiChildren.Length > 0)
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Sub

    ''' <summary>File menu items 1-10: the profiles last opened (INI [Profiles] MRU1..MRU10), hidden when empty.</summary>
    Private Sub LoadRecentProfiles()
        Dim nIndex As Integer
        Dim sProfile As String
        Dim oItem As System.Windows.Forms.ToolStripItem
        Dim bAny As Boolean
        For nIndex = 1 To NUMRECENTPROFILES
            ' Items are looked up by name. Each index up to NUMRECENTPROFILES needs a matching
            ' designer item.
            oItem = mnuFile.DropDownItems("mnuFileRecentProfile" & nIndex)
            sProfile = goGlobals.goIni.LoadData(INI_SECT_PROFILES, INI_ITEM_MRU_ & CStr(nIndex), "")
            ' The leading & makes the number an access key. For example MRU2 = "Demo" shows as "&2
            ' Demo" and is reached with Alt+2.
            oItem.Text = "&" & nIndex & " " & sProfile
            oItem.Visible = (Len(sProfile) > 0)
            bAny = bAny Or oItem.Visible
        Next nIndex
        ' The divider is shown only when at least one recent profile is visible.
        mnuFileDivider2.Visible = bAny
    End Sub

    ''' <summary>File > Import > Symbol List: one item per list shipped in AppPath\Lists\US (*.otp).</summary>
    Private Sub LoadSymbolListItems()
        Dim sFolder As String = AppPath & "\Lists\US"
        Dim oItem As System.Windows.Forms.ToolStripMenuItem
        Dim nIndex As Integer

        ' Walking backward lets RemoveAt run without skipping items. Only items with a String Tag,
        ' the ones this method adds, are removed, so repeated calls do not pile up duplicates.
        For nIndex = mnuFileImportSymbolList.DropDownItems.Count - 1 To 0 Step -1
            If TypeOf mnuFileImportSymbolList.DropDownItems(nIndex).Tag Is String Then
                mnuFileImportSymbolList.DropDownItems.RemoveAt(nIndex)
            End If
        Next nIndex
        ' Without the folder the submenu keeps only its fixed items.
        If Not System.IO.Directory.Exists(sFolder) Then Exit Sub
        For Each sFile As String In System.IO.Directory.GetFiles(sFolder, "*.otp")
            oItem = New System.Windows.Forms.ToolStripMenuItem(System.IO.Path.GetFileNameWithoutExtension(sFile))
            ' The String Tag marks the item as generated so that the next call removes it.
            oItem.Tag = System.IO.Path.GetFileNameWithoutExtension(sFile)
            AddHandler oItem.Click, AddressOf mnuFileImportListGeneric
            mnuFileImportSymbolList.DropDownItems.Add(oItem)
        Next sFile
    End Sub

    Private Sub mnuFileRecentProfile_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sStack As String = String.Empty
        Try
            ' The profile number is the suffix of the item's name. "mnuFileRecentProfile3" is read
            ' from position 21, giving "3", so profile 3 is opened. "…10" gives 10. Any item wired
            ' to this handler must follow that naming.
            Call mnuFileSelection_Click(CInt(Mid(DirectCast(sender, System.Windows.Forms.ToolStripItem).Name, Len("mnuFileRecentProfile") + 1)))
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try
    End Sub

    ''' <summary>Symbol lists of an older installation: the user picks its folder, then as the listed installations.</summary>
    Private Sub mnuFileImportSymbolListBrowse_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuFileImportSymbolListBrowse.Click
        Dim sStack As String = String.Empty
        Dim sPath As String
        Try
            Using oDialog As New System.Windows.Forms.FolderBrowserDialog
                oDialog.Description = "Select the folder of the installation whose symbol lists are imported"
                ' Cancel leaves without importing. The Using block disposes the dialog on either
                ' path.
                If oDialog.ShowDialog(Me) <> System.Windows.Forms.DialogResult.OK Then Exit Sub
                sPath = oDialog.SelectedPath
            End Using
            ' A trailing separator is added so that "Profiles" is appended as a subfolder of the
            ' chosen folder.
            If Not sPath.EndsWith("\") AndAlso Not sPath.EndsWith("/") Then sPath = sPath & "\"
            ' The second argument is True when the path does not contain the literal in the InStr
            ' call. InStr is case-sensitive here.
            Call goOTProcessCallback.ImportSymbolListByPath(sPath & "Profiles", (InStr(sPath, "VisualTrader") = 0))
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try
    End Sub

    ''' <summary>Tools > Options: frmOptions loads and saves its own INI values.</summary>
    Private Sub mnuToolsOptions_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuToolsOptions.Click
        Dim sStack As String = String.Empty
        Try
            Using oOptions As New frmOptions
                oOptions.ShowDialog(Me)
            End Using
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try
    End Sub

    ''' <summary>Window > Close All: the chart book's charts, then any other child window.</summary>
    Private Sub mnuWindowCloseAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuWindowCloseAll.Click
        Dim sStack As String = String.Empty
        Try
            ' The chart book closes its charts first. MdiChildren returns an array, so closing
            ' forms inside the loop does not disturb the iteration.
            If goOTProcessCallback IsNot Nothing Then goOTProcessCallback.CloseAllCharts()
            For Each oChild As System.Windows.Forms.Form In Me.MdiChildren
                oChild.Close()
            Next oChild
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try
    End Sub

#End Region

End Class
