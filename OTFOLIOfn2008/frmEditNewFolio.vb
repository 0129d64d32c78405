' Dialog that asks for the name of a new folio and shows how much of the assets remain
' unallocated. The caller passes the allocated percentage to Initialize before showing the form.
' After an OK result, the caller reads the trimmed name through GetValues, which also closes the
' form. Save and the Enter key both run ValidateInput and set DialogResult to OK only when the
' name isn't blank, while Cancel closes the form without setting it.
Option Strict Off
Option Explicit On

Imports AlbeTix.modLocalize
Imports AlbeTix.modOTError

Friend Class frmEditNewFolio

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Fills the caption, the frame and label texts, the button texts and the tooltips with strings
    ''' localized through TL.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        With Me
            .Text = TL("Create New Folio")

            Me.fraFolioInfo.Text = TL("Folio Information")
            Me.fraAssetInfo.Text = TL("Asset Information")

            Me.lblFolioName.Text = TL("Folio Name:")
            Me.lblCurrentAssets.Text = TL("Assets Available (%):")

            Me.cmdCancel.Text = TL("&Cancel")
            Me.cmdSave.Text = TL("&Save")

            Me.ttMain.SetToolTip(Me.lblAssetsAvail, TL("Current percentage of assets available."))
            Me.ttMain.SetToolTip(Me.lblCurrentAssets, TL("Current percentage of assets available."))
            Me.ttMain.SetToolTip(Me.lblFolioName, TL("Name for the new folio."))
            Me.ttMain.SetToolTip(Me.txtFolioName, TL("Name for the new folio."))

            Me.ttMain.SetToolTip(Me.cmdCancel, TL("Cancel adding new folio and close form."))
            Me.ttMain.SetToolTip(Me.cmdSave, TL("Save new folio then close the form."))
        End With
    End Sub

    Public Sub Initialize(ByVal fAssetsAllocated As Single)

        ' Shows the remaining share with two decimals, so an allocation of 37.5 displays as "62.50
        ' %".
        Me.lblAssetsAvail.Text = FormatNumber(100.0! - fAssetsAllocated, 2) & " %"
    End Sub

    Public Sub GetValues(ByRef sFolioName As String)

        ' The name is trimmed the same way ValidateInput trims it, so the caller gets exactly the
        ' text that passed validation.
        sFolioName = Trim(Me.txtFolioName.Text)
        Me.Close()
    End Sub

    Private Sub frmEditNewFolio_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sSource As String
        sSource = ""

        Try
            ' Select places the caret in the name box, so the user can type at once.
            Me.txtFolioName.Select()
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sSource)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, True)
        End Try
    End Sub

    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
        Dim sSource As String
        sSource = ""

        Try
            If ValidateInput Then
                ' Setting DialogResult on a modal form closes it and makes ShowDialog return OK.
                ' If validation fails, the form stays open with the message shown.
                Me.DialogResult = System.Windows.Forms.DialogResult.OK
            End If
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sSource)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, True)
        End Try
    End Sub

    Private Sub cmdCance_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Dim sSource As String
        sSource = ""

        Try
            ' Closing a modal dialog without setting DialogResult gives the caller Cancel.
            Me.Close()
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sSource)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, True)
        End Try
    End Sub

    Private Sub txtFolioName_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtFolioName.KeyDown
        Dim sSource As String
        sSource = ""

        Try
            ' Pressing Enter in the name box follows the same path as the Save button.
            If e.KeyCode = System.Windows.Forms.Keys.Enter Or e.KeyCode = System.Windows.Forms.Keys.Return Then
                If ValidateInput() Then
                    Me.DialogResult = System.Windows.Forms.DialogResult.OK
                End If
            End If
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sSource)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, True)
        End Try
    End Sub

    Private Function ValidateInput() As Boolean
        Dim sFolioName As String

        sFolioName = Trim(Me.txtFolioName.Text)

        ' A name made only of spaces counts as empty here, because it was trimmed first.
        If sFolioName.Length = 0 Then
            MsgBox(TL("No Folio Name was given.  Please enter a Folio Name."), MsgBoxStyle.Information, TL("Invalid Folio Name"))
            ' Exit Function returns the Boolean default of False, so the callers leave
            ' DialogResult unset.
            Exit Function
        End If

        Return True

    End Function

End Class
