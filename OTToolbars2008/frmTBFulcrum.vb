' Defines a toolbar form with two commands: one draws a fulcrum through
' goToolbarExecute.DrawCommand, and the other opens the fulcrum list. InitTBControls registers
' both buttons with moToolBar, placing them side by side when horizontal and stacked when
' vertical. Both sizes use the same pair of buttons. SyncMenuEnabled reads the current mode from
' goOTCallBack, so the list button's availability depends on the mode as well as the enabled flag.
' Click handlers run their command, then HideFocus, and log any exception that passes the
' native-exception filter.
Imports AlbeTix

Partial Friend Class frmTBFulcrum
	Friend Shared TOOLBARNAME As String = "Fulcrum"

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
		MakeTransparent(Me.cmdFulcrumDraw, ColorTranslator.FromWin32(255))
		MakeTransparent(Me.cmdFulcrumList, ColorTranslator.FromWin32(255))

		moToolBar.SetPos(enuTB_Size.TB_ICON_ONLY, enuTB_Orientation.TB_HORIZ, cmdFulcrumDraw, 0, 0, 2, 2)
		' The list button sits at offset 2 along the row here and at offset 2 down the column in
		' the vertical layout, directly after the 2-wide draw button.
		moToolBar.SetPos(enuTB_Size.TB_ICON_ONLY, enuTB_Orientation.TB_HORIZ, cmdFulcrumList, 2, 0, 2, 2)
		moToolBar.SetPos(enuTB_Size.TB_ICON_ONLY, enuTB_Orientation.TB_VERT, cmdFulcrumDraw, 0, 0, 2, 2)
		moToolBar.SetPos(enuTB_Size.TB_ICON_ONLY, enuTB_Orientation.TB_VERT, cmdFulcrumList, 0, 2, 2, 2)

		moToolBar.SetPos(enuTB_Size.TB_ICON_TEXT, enuTB_Orientation.TB_HORIZ, cmdFulcrumDraw, 0, 0, 2, 2)
		moToolBar.SetPos(enuTB_Size.TB_ICON_TEXT, enuTB_Orientation.TB_HORIZ, cmdFulcrumList, 2, 0, 2, 2)
		moToolBar.SetPos(enuTB_Size.TB_ICON_TEXT, enuTB_Orientation.TB_VERT, cmdFulcrumDraw, 0, 0, 2, 2)
		moToolBar.SetPos(enuTB_Size.TB_ICON_TEXT, enuTB_Orientation.TB_VERT, cmdFulcrumList, 0, 2, 2, 2)
		moToolBar.Allow(enuMode.EXCEL, "RTB")
		moToolBar.Allow(enuMode.OUTLOOK, "RTB")
		' The toolbar is allowed in four modes, but SyncMenuEnabled still limits the list button
		' to three of them.
		moToolBar.Allow(enuMode.WORD, "RTB")
		moToolBar.Allow(enuMode.POWERPOINT, "RTB")
	End Sub

	Public Overrides Sub SyncMenuEnabled(ByVal bEnabled As Boolean)
		Dim nMode As enuMode
		nMode = goOTCallBack.Mode
		Me.cmdFulcrumDraw.Enabled = bEnabled
        ' For example, with bEnabled True in WORD mode the draw button is enabled but the list
        ' button is disabled. In EXCEL mode both are enabled, and when bEnabled is False both are
        ' disabled whatever the mode.
        Me.cmdFulcrumList.Enabled = bEnabled And (nMode = enuMode.POWERPOINT Or nMode = enuMode.EXCEL Or nMode = enuMode.OUTLOOK)
	End Sub

	Public Overrides Sub ResizeTB()

	End Sub

    Public Overrides Sub HideControl(ByVal oCtrl As System.Windows.Forms.Control, ByRef bSkip As Boolean)
        ' Adds nothing to the base behaviour; bSkip is passed through by reference so the base can
        ' set it.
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
		Me.cmdFulcrumDraw.Tag = TL("Draw a fulcrum.")
		Me.cmdFulcrumList.Tag = TL("Display the fulcrum list.")
	End Sub

#End Region

	Private Sub cmdFulcrumDraw_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdFulcrumDraw.Click
		Dim sNativeInfo As String = String.Empty
		Try
            goToolbarExecute.DrawCommand(enuDrawCommand.INS_FULCRUM)
			Me.HideFocus()
		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
		End Try
	End Sub

	Private Sub cmdFulcrumList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdFulcrumList.Click
		Dim sNativeInfo As String = String.Empty
		Try
			goToolbarExecute.ViewFulcrumList()
			Me.HideFocus()
		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
			' Uses the same logging pattern as the draw handler, so a failed list view does not
			' call HideFocus.
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
		End Try
	End Sub


End Class
