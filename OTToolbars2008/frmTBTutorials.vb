' Tutorials toolbar with a small and a large button, and both start the same tutorials program.
' Icon-only layouts use the small button in both orientations. With icon and text, the horizontal
' layout uses the large button and the vertical layout falls back to the small one. A click builds
' the program path from modAppUtils.AppPath and the relative path field. It starts the program
' without waiting if the file exists and otherwise shows a warning.
#Region " Imports "
Imports System
Imports System.Diagnostics
Imports System.Windows.Forms
Imports AlbeTix

Imports OTUtility2008
Imports VB = Microsoft.VisualBasic
#End Region

Friend Class frmTBTutorials
    Inherits frmTBBase
    ''' <summary>
    ''' Joined to modAppUtils.AppPath by plain concatenation, so the path includes its own leading
    ''' backslash.
    ''' </summary>
    Private TUTORIALSFLASHPATH As String = "\Tutorials\Education_Series.exe"

#Region " Windows Form Designer generated code "
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub
#End Region

    Friend Shared TOOLBARNAME As String = "Tutorials"

#Region " Toolbar Base Class Implementation "
    Public Overrides ReadOnly Property TBName() As String
        Get
            TBName = TOOLBARNAME
        End Get
    End Property

    Public Overrides Sub InitTBControls()
        'Set transparency on the toolbar buttons...
        MakeTransparent(cmdEducationSmall, System.Drawing.ColorTranslator.FromWin32(&HFFFFFF))
        MakeTransparent(cmdEducationLarge, System.Drawing.ColorTranslator.FromWin32(&HFFFFFF))
        moToolBar.SetPos(enuTB_Size.TB_ICON_ONLY, enuTB_Orientation.TB_HORIZ, cmdEducationSmall, 0, 0, 2, 2)
        moToolBar.SetPos(enuTB_Size.TB_ICON_ONLY, enuTB_Orientation.TB_VERT, cmdEducationSmall, 0, 0, 2, 2)
        moToolBar.SetPos(enuTB_Size.TB_ICON_TEXT, enuTB_Orientation.TB_HORIZ, cmdEducationLarge, 0, 0, 6.5, 2)
        moToolBar.SetPos(enuTB_Size.TB_ICON_TEXT, enuTB_Orientation.TB_VERT, cmdEducationSmall, 0, 0, 2, 2)

        moToolBar.Allow(enuMode.ANALYSIS, "RTB")
        moToolBar.Allow(enuMode.DECISIONMAKING, "RTB")
        moToolBar.Allow(enuMode.PLAN, "T")
        moToolBar.Allow(enuMode.RESULTS, "RTB")
    End Sub

    Public Overrides Sub SyncMenuEnabled(ByVal bEnabled As Boolean)
        cmdEducationSmall.Enabled = bEnabled
        cmdEducationLarge.Enabled = bEnabled
    End Sub

    Public Overrides Sub ResizeTB()

    End Sub

    Public Overrides Sub HideControl(ByVal oCtrl As Control, ByRef bSkip As Boolean)
        MyBase.HideControl(oCtrl, bSkip)
    End Sub

    ''' <summary>
    ''' A mode change does not touch the buttons' enabled state; only SyncMenuEnabled changes it.
    ''' </summary>
    Public Overrides Sub ModeChange(ByVal nMode As AlbeTix.enuMode)
    End Sub

    Protected Overrides Sub TranslateForm()

        ' Both buttons get the same translated text in Tag, since they do the same thing.
        cmdEducationLarge.Tag = TL("View tutorials.")
        cmdEducationSmall.Tag = TL("View tutorials.")

    End Sub
#End Region

#Region " Event handlers "
    Private Sub cmdEducationSmall_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdEducationSmall.Click
        Const sPROC As String = "cmdEducationSmall_Click"
        Dim sError As String = String.Empty

        Try

            ' Value 1 is AppWinStyle.NormalFocus: the program opens in a normal window that takes
            ' focus.
            Const nWindowStyleNormal As Short = 1
            Dim sTutorialsPath As String

            sTutorialsPath = modAppUtils.AppPath & TUTORIALSFLASHPATH

            ' Checking that the file exists first means a missing install shows a message instead
            ' of making Shell throw.
            If System.IO.File.Exists(sTutorialsPath) Then
                ' Wait is False, so the click returns as soon as the program starts; the -1
                ' timeout matters only when waiting.
                Shell(sTutorialsPath, nWindowStyleNormal, False, -1)
            Else
                MsgBox("The tutorials cannot be found. Please install them from the CD.", MsgBoxStyle.Exclamation, "Tutorials missing")
            End If

            ' Runs after either the launch or the warning.
            HideFocus()

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sError)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, True)
        End Try

    End Sub

    ''' <summary>
    ''' Same as the small button's handler, except that the warning title also shows the path that
    ''' was checked.
    ''' </summary>
    Private Sub cmdEducationLarge_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdEducationLarge.Click
        Const sPROC As String = "cmdEducationLarge_Click"
        Dim sError As String = String.Empty

        Try

            Const nWindowStyleNormal As Short = 1
            Dim sTutorialsPath As String

            sTutorialsPath = modAppUtils.AppPath & TUTORIALSFLASHPATH

            If System.IO.File.Exists(sTutorialsPath) Then
                Shell(sTutorialsPath, nWindowStyleNormal, False, -1)
            Else
                MsgBox("The tutorials cannot be found. Please install them from the CD.", MsgBoxStyle.Exclamation, "Tutorials missing: " & sTutorialsPath)
            End If

            HideFocus()

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sError)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, True)
        End Try

    End Sub
#End Region

End Class
