' Runs a modal dialog for choosing an existing profile and a new name to copy it to. DisplayForm
' lists the authorized .otp profiles from the Profiles folder, shows the form, and returns the
' chosen source and trimmed destination through its ByRef arguments. The Copy button and Enter in
' the profile combo both close the dialog with OK, but only after ValidData accepts the names. The
' description label follows the combo text through the shared global profile collection, which
' DisplayForm fills with entries for profiles not yet loaded.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.IO
Imports AlbeTix
Imports OTUtility2008
''' <summary>
''' ComClass exposes the form to COM clients under the given class and interface GUIDs, so
''' DisplayForm can be called from outside .NET.
''' </summary>
<ComClass("9599551A-F147-4805-AEA1-8D272CB5B5EB", "BECD86F9-34ED-4f2c-A338-F256DA11DD6B")> _
Public Class frmProfileCopy
    Inherits AlbeTix.frmBase

    Public Function DisplayForm(ByRef sSource As String, ByRef sDestination As String) As Boolean
        Const PROCEDURE_NAME As String = "frmProfileCopy::DisplayForm"
        Dim sNative As String = String.Empty

        Try
            ' allow the user to change the position and size:
            goGlobals.goIni.RestoreFormPosition(Me, Me.Location, Me.Size)

            ' The new profile name is limited to 30 characters.
            Me.txtCopyTo.MaxLength = 30

            Dim sProfiles() As String = System.IO.Directory.GetFiles(AppPath & "\Profiles\", "*.otp", IO.SearchOption.TopDirectoryOnly)
            Dim i As Integer
            Dim oProfile As CProfile
            Dim sName As String
            Dim bCanUseProfile As Boolean
            For i = 0 To sProfiles.Length - 1
                ' The extension is checked again because a three-letter pattern such as "*.otp"
                ' can also match longer extensions. Only an exact ".otp", ignoring case, is kept.
                If StrComp(IO.Path.GetExtension(sProfiles(i)), ".otp", CompareMethod.Text) = 0 Then
                    sName = IO.Path.GetFileNameWithoutExtension(sProfiles(i))
                    ' A profile missing from the global collection is created with just its name
                    ' and added there. Later lookups, including the description handler, then find
                    ' an entry for it.
                    If goGlobals.gcolProfiles.ContainsKey(sName) Then
                        oProfile = DirectCast(goGlobals.gcolProfiles.Item(sName), CProfile)
                    Else
                        oProfile = New CProfile()
                        oProfile.Name = sName
                        goGlobals.gcolProfiles.Add(sName, oProfile)
                    End If
                    bCanUseProfile = goSecurity.AuthorizedProfile(oProfile.ProfileType, oProfile.ProfileMode)
                    ' The profile object is disposed after its authorization is read, unless it is
                    ' the active goProfile.
                    If Not (oProfile Is goProfile) Then oProfile.Dispose()
                    oProfile = Nothing
                    ' Names starting with "_", the listed reserved names, and profiles the user is
                    ' not authorized for are left out of the combo.
                    If bCanUseProfile AndAlso sName.StartsWith("_") = False _
                     AndAlso StrComp(sName, "_GAME", CompareMethod.Text) <> 0 _
                     AndAlso StrComp(sName, "labmode", CompareMethod.Text) <> 0 _
                     AndAlso StrComp(sName, "StrategyFinder", CompareMethod.Text) <> 0 Then
                        Me.cmbProfiles.Items.Add(sName)
                    End If
                End If
            Next i

            Dim bApproved As Boolean
            If goProfile IsNot Nothing Then Me.cmbProfiles.Text = goProfile.Name
            ' ShowDialog blocks until Copy, Enter in the combo, or Cancel sets DialogResult. The
            ' ByRef outputs are filled either way, so callers should check the Boolean result
            ' first.
            bApproved = (Me.ShowDialog() = Windows.Forms.DialogResult.OK)
            sSource = Me.cmbProfiles.Text
            sDestination = Me.txtCopyTo.Text.Trim
            goGlobals.goIni.SaveFormPosition(Me)
            DisplayForm = bApproved
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNative)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, False)
        End Try
    End Function

    ''' <summary>
    ''' This handles TextChanged as well as SelectedIndexChanged, so typing a name also updates the
    ''' description. A name not in the collection clears it.
    ''' </summary>
    Private Sub cmbProfiles_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbProfiles.TextChanged, cmbProfiles.SelectedIndexChanged
        Const PROCEDURE_NAME As String = "frmProfileCopy::cmbProfiles_SelectedIndexChanged"
        Dim sNative As String = String.Empty

        Try
            Dim oProfile As CProfile
            If goGlobals.gcolProfiles.ContainsKey(Me.cmbProfiles.Text) Then
                oProfile = DirectCast(goGlobals.gcolProfiles.Item(Me.cmbProfiles.Text), CProfile)
                Me.lblDescription.Text = oProfile.Description
            Else
                Me.lblDescription.Text = ""
            End If

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNative)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, True)
        End Try
    End Sub

    ''' <summary>
    ''' Pressing Enter in the combo works the same as the Copy button, including validation.
    ''' </summary>
    Private Sub cmbProfiles_EnterEntered(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbProfiles.EnterEntered
        ' this fires when the user pressed ENTER in the combo.
        Const PROCEDURE_NAME As String = "frmProfileCopy::cmbStocks_EnterEntered"
        Dim sNative As String = String.Empty

        Try
            If ValidData() = False Then Exit Sub
            Me.DialogResult = Windows.Forms.DialogResult.OK

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNative)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, True)
        End Try
    End Sub

    Private Sub cmdCopy_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCopy.Click
        Const PROCEDURE_NAME As String = "frmProfileCopy::cmdCopy_Click"
        Dim sNative As String = String.Empty

        Try
            If ValidData() = False Then Exit Sub

            Me.DialogResult = Windows.Forms.DialogResult.OK

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNative)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, True)
        End Try
    End Sub

    Private Sub txtCopyTo_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtCopyTo.KeyPress
        Const PROCEDURE_NAME As String = "frmProfileCopy::txtCopyTo_KeyPress"
        Dim sNative As String = String.Empty

        Try
            ' Quote, double quote, slash, backslash and pipe keystrokes are dropped, since the
            ' name becomes part of a file path. ValidData does not check for these characters
            ' again.
            If (e.KeyChar = "'"c) Or (e.KeyChar = """"c) Or (e.KeyChar = "/"c) Or _
                   (e.KeyChar = "\"c) Or (e.KeyChar = "|"c) Then
                e.Handled = True
            End If

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNative)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, True)
        End Try
    End Sub

    Private Function ValidData() As Boolean
        Dim profileName As String = Me.txtCopyTo.Text.Trim
        ' The destination name is checked before the source, in this order: not blank, no leading
        ' "_", no existing file. For example, "Demo" is rejected when Profiles\Demo.otp already
        ' exists.
        If profileName.Length = 0 Then
            MsgBox(modLocalize.TL("Please enter a name to copy the profile to.", New Object() {}), MsgBoxStyle.Exclamation, modLocalize.TL("Missing profile name", New Object() {}))
            Return False
        ElseIf profileName.StartsWith("_") Then
            MsgBox(modLocalize.TL("Profile names cannot start with a '_' character.", New Object() {}), MsgBoxStyle.Exclamation, modLocalize.TL("Invalid profile name", New Object() {}))
            Return False
        ElseIf Len(Dir(AppPath & "\Profiles\" & profileName & ".otp")) > 0 Then
            MsgBox(modLocalize.TL("A profile with the name '%1' already exists.", New Object() {profileName}), MsgBoxStyle.Exclamation, modLocalize.TL("Invalid profile name", New Object() {}))
            Return False
        Else
            Dim sourceProfile As String = Me.cmbProfiles.Text
            If sourceProfile.Length = 0 Then
                MsgBox(modLocalize.TL("Please select a profile to copy from.", New Object() {}), MsgBoxStyle.Exclamation, modLocalize.TL("No profile has been selected", New Object() {}))
                Return False
            ElseIf Len(Dir(AppPath & "\Profiles\" & sourceProfile & ".otp")) = 0 Then
                MsgBox(modLocalize.TL("The source profile does not exist.", New Object() {}), MsgBoxStyle.Exclamation, modLocalize.TL("Source profile not found!", New Object() {}))
                Return False
            End If
        End If

        Return True
    End Function

    Protected Overrides Sub TranslateForm()
        ' New Object(-1) {} is an empty argument array, used because these captions have no
        ' placeholders.
        Me.Text = AlbeTix.modLocalize.TL("Copy Profile", New Object(-1) {})
        Me.cmdCopy.Text = AlbeTix.modLocalize.TL("Copy", New Object(-1) {})
        Me.cmdCancel.Text = AlbeTix.modLocalize.TL("Cancel", New Object(-1) {})
        Me.lblCopyTo.Text = AlbeTix.modLocalize.TL("Copy to:", New Object(-1) {})
        Me.fraDescription.Text = AlbeTix.modLocalize.TL("Description", New Object(-1) {})
    End Sub

End Class
