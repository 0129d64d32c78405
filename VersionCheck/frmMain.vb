Option Strict Off
Option Explicit On

Imports System.IO

''' <summary>
''' The checker's window: on start it checks the files, registry entries and .NET installs that
''' otcln.ini lists and shows the log (otclnlog.txt); "Update INI" writes the versions found back
''' into otcln.ini.
''' </summary>
Public Class frmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblstatus1 As System.Windows.Forms.Label
    Friend WithEvents txtLog As System.Windows.Forms.TextBox
    Friend WithEvents cmdCheck As System.Windows.Forms.Button
    Friend WithEvents cmdUpdate As System.Windows.Forms.Button
    Friend WithEvents cmdClose As System.Windows.Forms.Button

    ''' <summary>The sections whose files are compared, in the order they are checked.</summary>
    Private Shared ReadOnly masFileSections() As String = {INI_SECT_PROD, INI_SECT_PRODDLLS, INI_SECT_PLUGINS, INI_SECT_SYS, _
        INI_SECT_WIN, INI_SECT_TEMP, INI_SECT_ROOT, INI_SECT_ADO, INI_SECT_SYSADO, INI_SECT_DAO}

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        lblstatus1 = New Label
        txtLog = New TextBox
        cmdCheck = New Button
        cmdUpdate = New Button
        cmdClose = New Button
        SuspendLayout()
        lblstatus1.SetBounds(8, 8, 560, 20)
        txtLog.SetBounds(8, 32, 760, 380)
        txtLog.Multiline = True
        txtLog.ReadOnly = True
        txtLog.ScrollBars = ScrollBars.Both
        txtLog.WordWrap = False
        txtLog.Font = New Font(FontFamily.GenericMonospace, 8.25!)
        txtLog.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        cmdCheck.SetBounds(448, 420, 100, 26)
        cmdCheck.Text = "&Check"
        cmdUpdate.SetBounds(556, 420, 100, 26)
        cmdUpdate.Text = "&Update INI"
        cmdClose.SetBounds(664, 420, 100, 26)
        cmdClose.Text = "&Close"
        For Each oButton As Button In New Button() {cmdCheck, cmdUpdate, cmdClose}
            oButton.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Next
        ClientSize = New Size(776, 454)
        Controls.AddRange(New Control() {lblstatus1, txtLog, cmdCheck, cmdUpdate, cmdClose})
        CancelButton = cmdClose
        Text = PRODUCT & " Version Check"
        StartPosition = FormStartPosition.CenterScreen
        ResumeLayout(False)
    End Sub

    ''' <summary>Sets the folders the checks read.</summary>
    Private Sub SetFolders()
        Dim sProductExe As String = "", sProductName As String = "", sProductDir As String = "", sProductINI As String = ""
        gsAppPath = AppPath()
        ' The error log (Logs\VCheck.log) goes into the program's Logs folder.
        Directory.CreateDirectory(Path.Combine(gsAppPath, Path.GetDirectoryName(ERROR_LOG.Replace("\"c, Path.DirectorySeparatorChar))))
        InitError(gsAppPath, ERROR_LOG)
        ' The trailing backslash is trimmed because the checks append "\" themselves.
        gsWinDir = GetWinDir().TrimEnd("\"c)
        gsWinSysDir = Environment.SystemDirectory
        ' The drive root comes from the Windows folder, or from the program folder when none is
        ' found; e.g. C:\Windows gives C:\.
        gsWinDrive = Path.GetPathRoot(If(Len(gsWinDir) > 0, gsWinDir, gsAppPath))
        gsTempDir = Path.GetTempPath().TrimEnd("\"c, "/"c)
        gsCommonDir = Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles)
        ' GetProductInfo also sets the MainVer, VB6MainVer and InteropVer values that
        ' CompareFileVersions substitutes, so SetFolders must run before any comparison.
        GetProductInfo(sProductExe, sProductName, sProductDir, sProductINI)
        ' The App Paths entry names the product's folder; without it the checker's own folder is taken.
        If LCase(sProductDir) = "not found" Or Len(sProductDir) = 0 Then sProductDir = gsAppPath
        gsProductDir = sProductDir
        gsProductINI = sProductINI
    End Sub

    Private Sub RunCheck()
        ' The same file that eLog appends to, in the checker's own folder.
        Dim sLog As String = AppPath() & "\otclnlog.txt"
        Dim nStart As Long = 0
        ' The log's length before this run is noted so only this run's lines are shown; e.g. a
        ' 5000-byte log is shown from byte 5000 on, and a missing log from 0.
        If File.Exists(sLog) Then nStart = New FileInfo(sLog).Length
        ' Folders and product info are read again on every check, so a rerun sees current registry
        ' and INI values.
        SetFolders()
        eLog("VersionCheck " & PRODUCT_VERSION_FULL & " - " & Now())
        ' This window is the top routine: a section that fails (e.g. one otcln.ini lacks) is logged
        ' silently and the check goes on with the next.
        For Each sSection As String In masFileSections
            Try
                ' False makes every compared file write a row to the log.
                CompareFileVersions(sSection, False, Me)
            Catch ex As Exception
                LogError(ex, Err.Number, Err.Description, True, True)
            End Try
        Next
        For Each sSection As String In New String() {INI_SECT_REG, INI_SECT_REGVER}
            Try
                ' Only the REGVER section passes True, which reads each key's default value as a
                ' file path and logs its version.
                GetRegistryValues(sSection, sSection = INI_SECT_REGVER)
            Catch ex As Exception
                LogError(ex, Err.Number, Err.Description, True, True)
            End Try
        Next
        Try
            CheckDotNetVersions()
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True, True)
        End Try
        lblstatus1.Text = "Done"
        ShowLog(sLog, nStart)
    End Sub

    ''' <summary>Shows what the log got from nStart on.</summary>
    Private Sub ShowLog(ByVal sLog As String, ByVal nStart As Long)
        If Not File.Exists(sLog) Then Exit Sub
        ' FileShare.ReadWrite keeps the read from failing if the log is still open for writing
        ' elsewhere.
        Using oStream As New FileStream(sLog, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            oStream.Seek(nStart, SeekOrigin.Begin)
            Using oReader As New StreamReader(oStream)
                ' CRLF is first reduced to LF and every LF then widened to CRLF, so both line
                ' endings show as line breaks in the TextBox.
                txtLog.Text = oReader.ReadToEnd().Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
            End Using
        End Using
    End Sub

    Private Sub frmMain_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' Refresh paints the window before the check, which runs on this thread and keeps the
        ' window busy until it ends.
        Refresh()
        RunCheck()
    End Sub

    Private Sub cmdCheck_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCheck.Click
        RunCheck()
    End Sub

    Private Sub cmdUpdate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdUpdate.Click
        ' The folders are set again here because Update may be clicked without a fresh check.
        SetFolders()
        For Each sSection As String In masFileSections
            Try
                UpdateINIFile(sSection, Me)
            Catch ex As Exception
                LogError(ex, Err.Number, Err.Description, True, True)
            End Try
        Next
        ' Failed sections are only logged, so this text appears even when one of them could not be
        ' written.
        lblstatus1.Text = "otcln.ini updated"
    End Sub

    Private Sub cmdClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Close()
    End Sub

End Class
