' Asks whether to enter the CD-key for a newly found systems library, and lets the user opt out of
' future prompts. Initialize builds the translated prompt and checkbox texts from the library
' name, and TranslateForm copies them onto the controls. Initialize therefore has to run first, or
' the labels lack the name. Each checkbox click updates a flag that callers read through
' DoNotAskAgain.
Option Strict Off
Option Explicit On

Imports AlbeTix.modOTError
Imports AlbeTix.modLocalize

Friend Class frmCDKeys
    Inherits AlbeTix.frmBase

    Private mbDoNotAskAgain As Boolean
    Private mbEnterCDKeys As Boolean

    Private msLblCDKeysText As String
    Private msChkAskTest As String

    Public Sub Initialize(ByVal sName As String)
        ' sName fills the %1 placeholder in both strings.
        msLblCDKeysText = TL("A new systems library has been found (%1). Would you like to enter the CD-key?", sName)
        msChkAskTest = TL("Do not ask me again about %1 CD-Key.", sName)
	End Sub

	Private Sub chkAsk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkAsk.Click
        Dim sNativeErrorInfo As String = String.Empty

        Try
            ' The flag is copied on every click, so it follows the checkbox's final state.
            mbDoNotAskAgain = chkAsk.Checked
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True)
        End Try
    End Sub

    Public ReadOnly Property DoNotAskAgain() As Boolean
        Get
            ' Stays False unless the checkbox was clicked.
            DoNotAskAgain = mbDoNotAskAgain
        End Get
    End Property

    Protected Overloads Overrides Sub TranslateForm()
        cmdNo.Text = TL("&No")
        cmdYes.Text = TL("&Yes")
        Me.Text = TL("New Library Found")
        ' These texts were already translated in Initialize, so they are not passed through TL
        ' again.
        lblCDkeys.Text = msLblCDKeysText
        chkAsk.Text = msChkAskTest
    End Sub
End Class
