Option Strict Off
Option Explicit On

''' <summary>
''' The program's own globals (the main window and the objects the start creates), the INI names the main window
''' reads, and the Windows calls the files make (HtmlHelp, ShellExecute, MakeChildWindow, ShowTitleBar) in managed form.
''' </summary>
Module modGlobals

    ''' <summary>The main window, set by mdiMain.Initialize and cleared by mdiMain.CloseVB6.</summary>
    Friend gmdiMain As mdiMain

    ''' <summary>The File menu lists this many recent profiles (mnuFileRecentProfile1-10).</summary>
    Friend Const NUMRECENTPROFILES As Integer = 10

    ' INI sections and items the main window reads (application INI, goGlobals.goIni)
    Friend Const INI_SECT_PROFILES As String = "Profiles"
    Friend Const INI_ITEM_MRU_ As String = "MRU"
    Friend Const INI_SECT_PROCESS As String = "Process"
    Friend Const INI_ITEM_LOG As String = "Log"


    ' The application INI's Options section and items, as frmOptions names them (the main window's Edit menu writes them too).
    Friend Const INI_SECT_OPTIONS As String = frmOptions.INI_SECT_OPTIONS
    Friend Const INI_ITEM_DEFAULTCOUNTRY As String = frmOptions.INI_ITEM_DEFAULTCOUNTRY
    Friend Const INI_ITEM_DEFAULTEXCHANGENAME As String = frmOptions.INI_ITEM_DEFAULTEXCHANGENAME

    ' The chart's colours (Windows colour values, &HBBGGRR)
    Friend Const BLACK As Integer = &H0
    Friend Const DARKGREY As Integer = &H808080
    Friend Const MEDIUMGREY As Integer = &HC0C0C0
    Friend Const BRIGHTRED As Integer = &HFF
    Friend Const MEDIUMRED As Integer = &HC0
    Friend Const BRIGHTGREEN As Integer = &HFF00
    Friend Const MEDIUMGREEN As Integer = &HC000
    Friend Const DARKGREEN As Integer = &H8000
    Friend Const BRIGHTBLUE As Integer = &HFF0000
    Friend Const MEDIUMBLUE As Integer = &HC00000
    Friend Const BRIGHTYELLOW As Integer = &HFFFF
    Friend Const LIGHTYELLOW As Integer = &HC0FFFF

    ' ShellExecute's show command for a normal window
    Friend Const conSwNormal As Integer = 1

    ' HtmlHelp commands the Help menu sends
    Private Const HH_DISPLAY_TOC As Short = &H1S
    Private Const HH_DISPLAY_INDEX As Short = &H2S
    Private Const HH_DISPLAY_SEARCH As Short = &H3S

    ''' <summary>Opens a help file (.chm) at its contents, index or search page.</summary>
    Friend Function HtmlHelp(ByVal hWnd As Integer, ByVal sHelpFile As String, ByVal nCommand As Short, ByVal nData As Integer) As Integer
        ' Help.ShowHelp shows nothing under Mono: there the help file opens as a document (and a missing one says so).
        If Type.GetType("Mono.Runtime") IsNot Nothing Then Return ShellExecute(hWnd, "open", sHelpFile, vbNullString, vbNullString, conSwNormal)
        Dim oParent As System.Windows.Forms.Control = System.Windows.Forms.Control.FromHandle(New IntPtr(hWnd))
        Select Case nCommand
            Case HH_DISPLAY_INDEX
                System.Windows.Forms.Help.ShowHelpIndex(oParent, sHelpFile)
            Case HH_DISPLAY_SEARCH
                System.Windows.Forms.Help.ShowHelp(oParent, sHelpFile, System.Windows.Forms.HelpNavigator.Find, "")
            Case Else
                System.Windows.Forms.Help.ShowHelp(oParent, sHelpFile, System.Windows.Forms.HelpNavigator.TableOfContents)
        End Select
        Return 0
    End Function

    ''' <summary>Opens a help file (.chm) at a topic page.</summary>
    Friend Function HtmlHelpTopic(ByVal hWnd As Integer, ByVal sHelpFile As String, ByVal nCommand As Short, ByVal sTopic As String) As Integer
        If Type.GetType("Mono.Runtime") IsNot Nothing Then Return HtmlHelp(hWnd, sHelpFile, nCommand, 0)
        System.Windows.Forms.Help.ShowHelp(System.Windows.Forms.Control.FromHandle(New IntPtr(hWnd)), sHelpFile, System.Windows.Forms.HelpNavigator.Topic, sTopic)
        Return 0
    End Function

    ''' <summary>Opens a document with the program the system gives it; like the shell call, above 32 means done, and the user is told why not.</summary>
    Friend Function ShellExecute(ByVal hWnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer
        Dim oStart As New System.Diagnostics.ProcessStartInfo(lpFile)
        oStart.UseShellExecute = True
        If Len(lpOperation) > 0 Then oStart.Verb = lpOperation
        If Len(lpParameters) > 0 Then oStart.Arguments = lpParameters
        If Len(lpDirectory) > 0 Then oStart.WorkingDirectory = lpDirectory
        Try
            If Not System.IO.File.Exists(lpFile) Then Throw New System.IO.FileNotFoundException(AlbeTix.TL("The file %1 is not installed.", lpFile), lpFile)
            System.Diagnostics.Process.Start(oStart)
            Return 33
        Catch ex As System.ComponentModel.Win32Exception
            MsgBox(AlbeTix.TL("%1 cannot be opened: %2", lpFile, ex.Message), MsgBoxStyle.Exclamation)
            Return 31 ' no program for it
        Catch ex As System.IO.FileNotFoundException
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            Return 2 ' file not found
        End Try
    End Function

    ''' <summary>Shows frmChild inside the window hWndParent (the main window: as its MDI child).</summary>
    Friend Sub MakeChildWindow(ByVal frmChild As System.Windows.Forms.Form, ByVal hWndParent As IntPtr)
        Dim oParent As System.Windows.Forms.Control = System.Windows.Forms.Control.FromHandle(hWndParent)
        If oParent Is Nothing Then Exit Sub
        If TypeOf oParent Is System.Windows.Forms.Form AndAlso DirectCast(oParent, System.Windows.Forms.Form).IsMdiContainer Then
            frmChild.MdiParent = DirectCast(oParent, System.Windows.Forms.Form)
        Else
            frmChild.TopLevel = False
            frmChild.Parent = oParent
        End If
    End Sub

    ''' <summary>Shows or hides a window's title bar (and its sizing border).</summary>
    Friend Sub ShowTitleBar(ByVal frmWindow As System.Windows.Forms.Form, ByVal bShow As Boolean)
        frmWindow.FormBorderStyle = IIf(bShow, System.Windows.Forms.FormBorderStyle.Sizable, System.Windows.Forms.FormBorderStyle.None)
    End Sub

End Module
