Option Strict Off
Option Explicit On

Imports System.IO
Imports OTOmniPilotLanguage2008
Imports OTVBA2008

''' <summary>
''' The pilot-script IDE: the scripts of VBA\OmniPilot (list and editor), Build / Run / main-program
''' menus, and the Build and Runtime message tabs.
''' </summary>
Friend Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The values equal the tab indexes, since the Build page is added first (0) and Runtime second
    ''' (1); SwitchToTab relies on this.
    ''' </summary>
    Friend Enum enuSwitchToTab
        enuBuild = 0
        enuRuntime = 1
    End Enum

    ''' <summary>
    ''' The procedure Run Script calls, and the one New Script writes into each new script.
    ''' </summary>
    Friend Const RUN_METHOD As String = "Main"

    Private WithEvents moMenu As New MenuStrip
    Private WithEvents lstScripts As New ListBox
    Private WithEvents txtScript As New TextBox
    Private WithEvents tabMessages As New TabControl
    Private txtBuild As New TextBox
    Private txtRuntime As New TextBox
    ''' <summary>The control on whose thread the scripts' broker calls run (goUserControl).</summary>
    Private moHost As New UserControl
    ''' <summary>
    ''' Full path of the script in the editor, or empty when none is open. SaveCurrent and Run
    ''' Script do nothing while it is empty.
    ''' </summary>
    Private msCurrentFile As String = ""

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Text = "OmniPilot"
        ClientSize = New Size(900, 620)
        StartPosition = FormStartPosition.CenterScreen

        Dim mnuFile As New ToolStripMenuItem("&File")
        mnuFile.DropDownItems.Add("&New Script...", Nothing, AddressOf mnuFileNew_Click)
        mnuFile.DropDownItems.Add("&Save", Nothing, AddressOf mnuFileSave_Click)
        mnuFile.DropDownItems.Add("E&xit", Nothing, AddressOf mnuFileExit_Click)
        Dim mnuBuild As New ToolStripMenuItem("&Build")
        mnuBuild.DropDownItems.Add("&Build All", Nothing, AddressOf mnuBuildAll_Click)
        mnuBuild.DropDownItems.Add("Build &Settings...", Nothing, AddressOf mnuBuildSettings_Click)
        Dim mnuRun As New ToolStripMenuItem("&Run")
        mnuRun.DropDownItems.Add("&Run Script", Nothing, AddressOf mnuRunScript_Click)
        mnuRun.DropDownItems.Add("&Stop Scripts", Nothing, AddressOf mnuRunStop_Click)
        Dim mnuOT As New ToolStripMenuItem("&Main Program")
        mnuOT.DropDownItems.Add("&Start", Nothing, AddressOf mnuOTStart_Click)
        mnuOT.DropDownItems.Add("&Close", Nothing, AddressOf mnuOTClose_Click)
        moMenu.Items.AddRange(New ToolStripItem() {mnuFile, mnuBuild, mnuRun, mnuOT})

        lstScripts.Dock = DockStyle.Left
        lstScripts.Width = 200
        txtScript.Multiline = True
        txtScript.ScrollBars = ScrollBars.Both
        txtScript.WordWrap = False
        txtScript.AcceptsTab = True
        txtScript.Font = New Font(FontFamily.GenericMonospace, 9.0!)
        txtScript.Dock = DockStyle.Fill
        For Each oText As TextBox In New TextBox() {txtBuild, txtRuntime}
            oText.Multiline = True
            oText.ReadOnly = True
            oText.ScrollBars = ScrollBars.Both
            oText.WordWrap = False
            oText.Dock = DockStyle.Fill
        Next
        Dim oBuildPage As New TabPage("Build")
        oBuildPage.Controls.Add(txtBuild)
        Dim oRuntimePage As New TabPage("Runtime")
        oRuntimePage.Controls.Add(txtRuntime)
        tabMessages.TabPages.AddRange(New TabPage() {oBuildPage, oRuntimePage})
        tabMessages.Dock = DockStyle.Bottom
        tabMessages.Height = 200
        moHost.Visible = False

        Controls.Add(txtScript)
        Controls.Add(lstScripts)
        Controls.Add(tabMessages)
        Controls.Add(moHost)
        Controls.Add(moMenu)
        MainMenuStrip = moMenu
    End Sub

    Friend ReadOnly Property ScriptDirectory() As String
        Get
            ' The two strings are joined as they are, with no separator added between them.
            Return OTUtility2008.modAppUtils.AppPath() & CIDEOuterloop.VBA_DIRECTORY
        End Get
    End Property

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' Set first, so log entries written during the rest of the start already reach the Runtime
        ' tab. Both queues are created before CIDEOuterloop, which receives them.
        CUtil.mfrmMain = Me
        Directory.CreateDirectory(ScriptDirectory)
        goScriptQueueControl = New CScriptQueue
        goScriptQueueOTEvents = New CScriptQueue
        goShutdownDetection = New System.Windows.Forms.Timer With {.Interval = 2000}
        goIDE = New CIDEOuterloop(Me, moHost, goScriptQueueControl, goScriptQueueOTEvents)
        goShutdownDetection.Enabled = True
        LoadScriptList()
        goIDE.CompileAll()
    End Sub

    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' goIDE is Nothing when the teardown has already run, so closing twice does nothing.
        If goIDE Is Nothing Then Exit Sub
        SaveCurrent()
        ' The detection timer is turned off before the IDE releases the main program, so its tick
        ' does not report that release as the main program closing by itself.
        goShutdownDetection.Enabled = False
        goIDE.StopScript()
        goIDE.ReleaseOT()
        goIDE.TerminateVBA()
        goIDE.Dispose()
        goIDE = Nothing
    End Sub

    Friend Sub SwitchToTab(ByVal nTab As enuSwitchToTab)
        tabMessages.SelectedIndex = CInt(nTab)
    End Sub

    ''' <summary>Shows sMessage on the Build tab (added to what is there with bAppend, else in its place).</summary>
    Friend Sub ShowBuildMessage(ByVal sMessage As String, ByVal bAppend As Boolean)
        ShowMessage(txtBuild, sMessage, bAppend)
    End Sub

    Friend Sub ShowRuntimeMessage(ByVal sMessage As String, ByVal bAppend As Boolean)
        ShowMessage(txtRuntime, sMessage, bAppend)
    End Sub

    Private Shared Sub ShowMessage(ByVal oText As TextBox, ByVal sMessage As String, ByVal bAppend As Boolean)
        ' Line breaks are unified by turning CRLF into LF and then every LF into CRLF. For
        ' example, "a" CRLF "b" and "a" LF "b" both become "a" CRLF "b", with no doubled CR.
        ' Nothing becomes empty text.
        sMessage = If(sMessage, "").Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
        If bAppend Then
            oText.AppendText(sMessage)
        Else
            oText.Text = sMessage
        End If
    End Sub

    Private Sub LoadScriptList()
        lstScripts.Items.Clear()
        ' The list holds file names only; the extension is lowercased before it is compared with
        ' CIDE's two script extensions.
        For Each sFile As String In Directory.GetFiles(ScriptDirectory)
            Dim sExt As String = Path.GetExtension(sFile).ToLower()
            If sExt = CIDE.VBA_EXTENSION OrElse sExt = CIDE.VBNET_EXTENSION Then lstScripts.Items.Add(Path.GetFileName(sFile))
        Next
    End Sub

    Private Sub SaveCurrent()
        ' Writes only when a file is open and the editor text has changed; clearing Modified lets
        ' the next save skip an unchanged file.
        If Len(msCurrentFile) > 0 AndAlso txtScript.Modified Then
            File.WriteAllText(msCurrentFile, txtScript.Text)
            txtScript.Modified = False
        End If
    End Sub

    Private Sub lstScripts_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lstScripts.SelectedIndexChanged
        If lstScripts.SelectedItem Is Nothing Then Exit Sub
        ' Saves while msCurrentFile still names the previous script, so its edits go to that file
        ' before the editor text is replaced.
        SaveCurrent()
        msCurrentFile = Path.Combine(ScriptDirectory, CStr(lstScripts.SelectedItem))
        txtScript.Text = File.ReadAllText(msCurrentFile)
        ' Setting Text from code counts as a change, so Modified is cleared after loading.
        txtScript.Modified = False
    End Sub

    Private Sub mnuFileNew_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim sName As String = CIDE.ScriptNameFix(InputBox("Script name:", "New Script"))
        ' A cancelled or empty input gives an empty name here and stops.
        If Len(sName) = 0 Then Exit Sub
        Dim sFile As String = Path.Combine(ScriptDirectory, sName & CIDE.VBA_EXTENSION)
        ' An existing file is never overwritten, only selected. A new one gets the script
        ' directive and an empty Main.
        If Not File.Exists(sFile) Then
            File.WriteAllText(sFile, CIDE.GetScriptDirective(AlbeTix.enumVBAScriptType.enuOmniPilot) & vbCrLf & "Sub " & RUN_METHOD & "()" & vbCrLf & vbCrLf & "End Sub" & vbCrLf)
        End If
        LoadScriptList()
        ' Selecting the item raises SelectedIndexChanged, which opens the file in the editor.
        lstScripts.SelectedItem = Path.GetFileName(sFile)
    End Sub

    Private Sub mnuFileSave_Click(ByVal sender As Object, ByVal e As EventArgs)
        SaveCurrent()
    End Sub

    Private Sub mnuFileExit_Click(ByVal sender As Object, ByVal e As EventArgs)
        Close()
    End Sub

    Private Sub mnuBuildAll_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Saves first so the build sees the text that is in the editor.
        SaveCurrent()
        goIDE.CompileAll()
    End Sub

    Private Sub mnuBuildSettings_Click(ByVal sender As Object, ByVal e As EventArgs)
        goIDE.ShowBuildSettings()
    End Sub

    ''' <summary>Runs the selected script's Main.</summary>
    Private Sub mnuRunScript_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Len(msCurrentFile) = 0 Then Exit Sub
        SaveCurrent()
        SwitchToTab(enuSwitchToTab.enuRuntime)
        Try
            ' False means the built scripts have no Main for this file.
            If Not goIDE.RunScript(msCurrentFile, RUN_METHOD) Then
                CUtil.LogActionOP(TL("%1 has no %2 to run (build first).", Path.GetFileName(msCurrentFile), RUN_METHOD), _CMisc.enuLogImportance.enuCritical)
            End If
        Catch ex As Exception
            ' The inner exception is shown when there is one, since the script's own error may
            ' arrive wrapped by the call that ran it.
            Dim oInner As Exception = If(ex.InnerException, ex)
            CUtil.LogActionOP(Path.GetFileName(msCurrentFile) & ": " & oInner.Message, _CMisc.enuLogImportance.enuCritical)
        End Try
    End Sub

    Private Sub mnuRunStop_Click(ByVal sender As Object, ByVal e As EventArgs)
        goIDE.StopScript()
        CUtil.LogActionOP(TL("Script events stopped."), _CMisc.enuLogImportance.enuInformation)
    End Sub

    Private Sub mnuOTStart_Click(ByVal sender As Object, ByVal e As EventArgs)
        SwitchToTab(enuSwitchToTab.enuRuntime)
        _CMisc.StartOT()
    End Sub

    Private Sub mnuOTClose_Click(ByVal sender As Object, ByVal e As EventArgs)
        _CMisc._KillOT(False, AlbeTix.enumShutdownMethod.enuIDEClose)
    End Sub

End Class
