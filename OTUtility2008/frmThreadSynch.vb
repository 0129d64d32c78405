''' <summary>
''' Forces the window handle to be created without a visible flash: Initialize shows and hides the
''' form while it is fully transparent, then raises the opacity again so later shows are visible.
''' </summary>
Public Class frmThreadSynch

#Region "Class Methods"

    Public Sub Initialize()

        Const sPROCEDURE_NAME As String = "Initialize"
        Dim sNativeStackTrace As String = String.Empty
        
        Try
            Me.Opacity = 0.0#
            Me.Show()
            Me.Hide()
            Me.Opacity = 100.0#

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStackTrace)
            
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
        
        End Try

    End Sub

#End Region

End Class
