''' <summary>
''' Base of the user controls that a host window hands a parent window handle: Initialize places the
''' control in that window (here the managed control behind the handle), SetPosition moves it,
''' SetFocus gives it the focus.
''' </summary>
Public Class ctlVB6UserControlBase
    Inherits ctlBase

    Public Overridable Sub Initialize(ByVal nWndParent As IntPtr)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oParent As System.Windows.Forms.Control = System.Windows.Forms.Control.FromHandle(nWndParent)
            If oParent IsNot Nothing AndAlso Me.Parent IsNot oParent Then
                oParent.Controls.Add(Me)
            End If
            Me.Visible = True
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overridable Sub SetPosition(ByVal nLeft As Integer, ByVal nTop As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer)
        Me.SetBounds(nLeft, nTop, nWidth, nHeight)
    End Sub

    Public Overridable Sub SetFocus()
        Me.Focus()
    End Sub
End Class
