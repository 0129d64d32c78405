' Shows edition and version text on a 450 by 300 splash form; callers use Initialize to set it,
' and on load the form moves up, logging any failure that FilterNativeException accepts.
Option Strict On
Option Explicit On
Imports AlbeTix.modOTError

Friend Class frmSplash

    Public Sub Initialize(ByVal sEdition As String, ByVal sVersion As String)

        Size = New Size(450, 300)

        lblEdition.Text = sEdition
        lblVersion.Text = sVersion

    End Sub

    Private Sub frmSplash_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim sStackTrace As String = String.Empty

        Try
            ' Shifts the form 100 pixels above its load-time position.
            Me.Top = Me.Top - 100
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
            ' The log entry joins the managed stack trace with whatever sStackTrace holds after
            ' the filter has run.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try

    End Sub
End Class
