' Defines a toolbar form whose single command, offered as a small icon button and a wider
' icon-and-text button, calls goToolbarExecute.FOLIOfnDisplay. InitTBControls registers each
' button with moToolBar for every size and orientation. SyncMenuEnabled and TranslateForm keep
' both buttons in step. Either click runs the same command and then HideFocus.
Imports AlbeTix

Partial Friend Class frmTBFOLIOfn
	Friend Shared TOOLBARNAME As String = "FOLIOfn"

#Region "Standard Toolbar Controls"

	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

		'Add any initialization after the InitializeComponent() call

	End Sub

    Public Overrides ReadOnly Property TBName() As String
        Get
            Return TOOLBARNAME
        End Get
    End Property

	Public Overrides Sub InitTBControls()
		' Both buttons get the same transparency colour so their images render alike.
		MakeTransparent(Me.cmdFOLIOfnSmall, ColorTranslator.FromWin32(12632256))
		MakeTransparent(Me.cmdFOLIOfnLarge, ColorTranslator.FromWin32(12632256))

		moToolBar.SetPos(enuTB_Size.TB_ICON_ONLY, enuTB_Orientation.TB_HORIZ, cmdFOLIOfnSmall, 0, 0, 2, 2)
		moToolBar.SetPos(enuTB_Size.TB_ICON_ONLY, enuTB_Orientation.TB_VERT, cmdFOLIOfnSmall, 0, 0, 2, 2)

		' Only the horizontal icon-and-text layout uses the large button, in a slot 6.25 wide
		' instead of 2; the vertical layout below reuses the small button.
		moToolBar.SetPos(enuTB_Size.TB_ICON_TEXT, enuTB_Orientation.TB_HORIZ, cmdFOLIOfnLarge, 0, 0, 6.25, 2)
		moToolBar.SetPos(enuTB_Size.TB_ICON_TEXT, enuTB_Orientation.TB_VERT, cmdFOLIOfnSmall, 0, 0, 2, 2)
		' The toolbar is allowed in Excel and Outlook modes only, with the same "RTB" argument for
		' each.
		moToolBar.Allow(enuMode.EXCEL, "RTB")
		moToolBar.Allow(enuMode.OUTLOOK, "RTB")
	End Sub

	Public Overrides Sub SyncMenuEnabled(ByVal bEnabled As Boolean)
		Me.cmdFOLIOfnSmall.Enabled = bEnabled
		Me.cmdFOLIOfnLarge.Enabled = bEnabled
	End Sub

    Public Overrides Sub ResizeTB()

	End Sub

    Public Overrides Sub HideControl(ByVal oCtrl As System.Windows.Forms.Control, ByRef bSkip As Boolean)
        MyBase.HideControl(oCtrl, bSkip)
    End Sub

    Public Overrides Sub ModeChange(ByVal nMode As enuMode)
        ' nothing to do here
    End Sub

	''' <summary>
	''' Translates the tooltips based on language
	''' </summary>
	''' <remarks></remarks>
	Protected Overrides Sub TranslateForm()
		' Tag holds the translated tooltip text; both buttons share one string.
		Me.cmdFOLIOfnLarge.Tag = TL("Show the FOLIOfn window.")
		Me.cmdFOLIOfnSmall.Tag = TL("Show the FOLIOfn window.")
	End Sub

#End Region

	Private Sub cmdFOLIOfnSmall_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdFOLIOfnSmall.Click
		Dim sNativeInfo As String = String.Empty
		Try
			goToolbarExecute.FOLIOfnDisplay()
			Me.HideFocus()
		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
		End Try
	End Sub

	Private Sub cmdFOLIOfnLarge_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdFOLIOfnLarge.Click
		Dim sNativeInfo As String = String.Empty
		Try
			goToolbarExecute.FOLIOfnDisplay()
			Me.HideFocus()
		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
		End Try
	End Sub

End Class
