' A dialog with one checkbox that turns signal filtering on or off. The caller passes the current
' flag to Initialize before showing the form and reads the result back with GetValues afterwards.
' Only OK sets DialogResult to OK, so the caller should check the dialog result before trusting
' GetValues.
Imports AlbeTix
Imports AlbeTix.modLocalize
Imports System.ComponentModel

Friend Class frmNSPFilter
    Inherits AlbeTix.frmBase

#Region "Form Initialization and Spooling"


    ''' <summary>
    ''' Each caption and tooltip goes through TL so the form shows localized text.
    ''' </summary>
    Protected Overrides Sub TranslateForm()

        Me.Text = TL("NSP-33 Filtering")
        cmdOK.Text = TL("&OK")
        cmdCancel.Text = TL("&Cancel")
        chkNSPFilter.Text = TL("Filter Signals")

        ToolTip1.SetToolTip(cmdOK, TL("Accept the changes."))
        ToolTip1.SetToolTip(cmdCancel, TL("Cancel any changes made."))
        ToolTip1.SetToolTip(chkNSPFilter, TL("Enable internal signal filtering."))

    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim sMsg As String = String.Empty

        Try


            ' DialogResult is set before Close so that ShowDialog returns OK to the caller.
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Dim sMsg As String = String.Empty

        Try

            Me.Close()
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)
        End Try
    End Sub

#End Region

    Friend Sub Initialize(ByVal bNSPFilter As Boolean)

        Me.chkNSPFilter.Checked = bNSPFilter

    End Sub

    Friend Sub GetValues(ByRef bNSPFilter As Boolean)

        bNSPFilter = Me.chkNSPFilter.Checked

    End Sub


End Class
