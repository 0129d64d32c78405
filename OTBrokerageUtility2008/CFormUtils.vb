'**********************************************************************
'   Manage Form Utilities
'**********************************************************************
Option Strict On

Imports AlbeTix.modOTError

Public Class CFormUtils

	''' <summary>
	''' Index passed to SetWindowLong so that it replaces the owner window handle of the child
	''' window.
	''' </summary>
	Private Const GWW_HWNDPARENT As Integer = -8

	Private Declare Function SetWindowLong Lib "user32" _
	   Alias "SetWindowLongA" (ByVal hwnd As Integer, _
	   ByVal nIndex As Integer, _
	   ByVal dwNewLong As Integer) As Integer

	Public Shared Function SetParentWindow(ByVal nParentHandle As Integer, _
												ByVal nChildHandle As Integer) As Integer
		Dim sError As String
		sError = String.Empty

		Try
			' Returns SetWindowLong's result, the previous value at that index, or 0 if the
			' handler below catches.
			SetParentWindow = SetWindowLong(nChildHandle, GWW_HWNDPARENT, nParentHandle)
		Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sError)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)
		End Try

	End Function

	Public Shared Function TopMostMessageBox(ByVal sMessage As String, _
															ByVal sTitle As String, _
															ByVal nButtons As MessageBoxButtons) As DialogResult

		Dim oForm As Form
		Dim nResult As DialogResult
		Dim rct As Rectangle
		Dim sError As String
		sError = String.Empty

		Try
			' A 1x1 topmost form, kept out of the taskbar, is shown first and used as the message
			' box's owner, so the dialog is owned by a topmost window.
			oForm = New Form
			rct = New Rectangle
			rct = System.Windows.Forms.SystemInformation.VirtualScreen
			oForm.Size = New Size(1, 1)
			oForm.StartPosition = FormStartPosition.Manual
			oForm.Location = New Point(rct.Bottom + 10, rct.Right + 10)
			oForm.ShowInTaskbar = False
			oForm.Show()
			oForm.Focus()
			oForm.BringToFront()
			oForm.TopMost = True
			' Show blocks until the user answers. The owner form is disposed only afterwards, and
			' the button pressed is returned.
			nResult = System.Windows.Forms.MessageBox.Show(oForm, sMessage, sTitle, nButtons)
			oForm.Dispose()
			TopMostMessageBox = nResult
		Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sError)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)
		End Try
	End Function

End Class
