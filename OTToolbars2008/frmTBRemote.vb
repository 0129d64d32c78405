Option Strict Off
Option Explicit On

Imports AlbeTix

''' <summary>
''' The mode bar (View > Mode Bar): one button per mode of the Mode menu on the left side of the
''' main window; a click asks the main window to change to that mode (goToolbarExecute.RemoteChangeMode).
''' The button of the current mode is shown pressed.
''' </summary>
Friend Class frmTBRemote
    Inherits frmTBBase

    Friend Shared TOOLBARNAME As String = "Mode Bar"

    Private ReadOnly manModes() As enuMode = {enuMode.REAL_MODE, enuMode.LAB_MODE, enuMode.GAME_MODE, enuMode.AUTO_MODE, enuMode.SIMULATION_MODE, enuMode.REMOTE_MODE}
    Private ReadOnly masModeNames() As String = {"Real", "Lab", "Game", "Auto", "Simulation", "Remote"}
    Private macmdMode() As System.Windows.Forms.CheckBox

    Public Sub New()
        MyBase.New()
        Dim i As Integer
        ReDim macmdMode(manModes.Length - 1)
        For i = 0 To manModes.Length - 1
            macmdMode(i) = New System.Windows.Forms.CheckBox
            macmdMode(i).Appearance = System.Windows.Forms.Appearance.Button
            macmdMode(i).TextAlign = System.Drawing.ContentAlignment.MiddleCenter
            macmdMode(i).Name = "cmdMode" & masModeNames(i)
            macmdMode(i).Text = masModeNames(i)
            macmdMode(i).Tag = manModes(i)
            AddHandler macmdMode(i).Click, AddressOf cmdMode_Click
            Me.Controls.Add(macmdMode(i))
        Next
        MyBase.Name = "frmTBRemote"
    End Sub

    Public Overrides ReadOnly Property TBName() As String
        Get
            Return TOOLBARNAME
        End Get
    End Property

    Public Overrides Sub InitTBControls()
        Dim i As Integer
        Dim fWidth As Single = TB_MODEBAR_SIZE_X * 2 / TB_SIZE_X
        For i = 0 To macmdMode.Length - 1
            moToolBar.SetPos(enuTB_Size.TB_ICON_TEXT, enuTB_Orientation.TB_VERT, macmdMode(i), 0, i * 2.2!, fWidth, 2)
        Next
    End Sub

    Public Overrides Sub ModeChange(ByVal nMode As enuMode)
        For Each oCmd As System.Windows.Forms.CheckBox In macmdMode
            oCmd.Checked = (CType(oCmd.Tag, enuMode) = nMode)
        Next
    End Sub

    Protected Overrides Sub TranslateForm()
        Dim i As Integer
        For i = 0 To macmdMode.Length - 1
            macmdMode(i).Text = TL(masModeNames(i))
        Next
    End Sub

    Private Sub cmdMode_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim sNative As String = String.Empty
        Try
            ' The button shows the mode the main window is in, not the click
            ModeChange(modCallbackToolbar.CallbackMode())
            HideFocus()
            goToolbarExecute.RemoteChangeMode(CType(CType(sender, System.Windows.Forms.Control).Tag, enuMode))
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, True)
        End Try
    End Sub

End Class
