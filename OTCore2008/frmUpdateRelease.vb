''' <summary>
''' Shows a modal, always-on-top prompt offering to run the updater for a new release or
''' pre-release, then hands the user's answer and a reminder delay back to the caller. UpdateRelease
''' fills in the localized caption and message, resets the answer, and blocks in ShowDialog. After
''' the dialog closes, it reads the two fields that the button handlers wrote while the dialog was
''' open.
''' </summary>
<ComClass(frmUpdateReleaseClassID, frmUpdateReleaseInterfaceID)> Public Class frmUpdateRelease

#Region "Control Variable Declarations"
    ''' <summary>
    ''' Reset to False before each showing, so an answer from an earlier call does not carry over.
    ''' </summary>
    Private mbUpdateNow As Boolean
    ''' <summary>
    ''' This is not reset per call. If the dialog closes without the remind-later click, the index
    ''' kept from an earlier click (or 0 at first) still picks the delay.
    ''' </summary>
    Private mnListIndex As Integer

#End Region


#Region " Interface Classes "
    Public Function UpdateRelease(ByVal sRelease As String, ByVal bPreRelease As Boolean, ByRef nNumDays As Integer) As Boolean
        Dim sNativeStack As String = String.Empty
        Try
            Me.Text = AlbeTix.modLocalize.TL("Update to %1?", sRelease)



            lblReleaseInfo.Text = AlbeTix.modLocalize.TL("A new %1 is available. " & vbCrLf & "Would you like to run the updater to get '%2'?", IIf(bPreRelease, "pre-release", "release"), sRelease)
            mbUpdateNow = False
            ' Preselects index 1, which maps to 7 days below.
            cmbRemindMeLater.SelectedIndex = 1
            OTUtility2008.CUtility.MakeWindowStayOnTop(Me.Handle, True)
            Me.ShowDialog()

            UpdateRelease = mbUpdateNow
            ' Example: index 3 yields 30 days. Any index outside 0 to 3 leaves nNumDays as the
            ' caller passed it.
            Select Case mnListIndex
                Case 0
                    nNumDays = 0
                Case 1
                    nNumDays = 7
                Case 2
                    nNumDays = 14
                Case 3
                    nNumDays = 30
            End Select

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function


#End Region

#Region " Control Event Procedures "

    Private Sub cmdUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUpdate.Click

        Dim sNativeStack As String = String.Empty
        Try
            mbUpdateNow = True

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try

    End Sub

    Private Sub cmdRemindMeLater_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRemindMeLater.Click

        Dim sNativeStack As String = String.Empty
        Try
            mnListIndex = cmbRemindMeLater.SelectedIndex

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try

    End Sub

#End Region

    Protected Overrides Sub TranslateForm()

    End Sub
End Class
