Option Strict Off
Option Explicit On

''' <summary>
''' Adds or edits one cash transaction of an account (deposit, withdrawal, fee, interest). A
''' withdrawal or fee may not take more than the account's cash; no transaction may be dated before
''' the opening balance; the opening balance itself stays a deposit.
''' </summary>
Public Class frmCash
    Inherits frmBase

    ''' <summary>
    ''' Each of the seven controls is laid out and captioned in the constructor; only cmdOK has a
    ''' handler in this class.
    ''' </summary>
    Friend WithEvents cmbType As New ComboBox
    Friend WithEvents dtpDate As New DateTimePicker
    Friend WithEvents txtAmount As New TextBox
    Friend WithEvents txtMemo As New TextBox
    Friend WithEvents lblCash As New Label
    Friend WithEvents cmdOK As New Button
    Friend WithEvents cmdCancel As New Button

    ''' <summary>
    ''' Entry i of this array is the type behind entry i of cmbType, so the two lists must keep the
    ''' same order. Initialize maps a stored type to a combo index through Array.IndexOf, and
    ''' GetValues and ValidateInput map the index back.
    ''' </summary>
    Private ReadOnly manTypes() As IAccount.enuTransactionType = {IAccount.enuTransactionType.enuDeposit, IAccount.enuTransactionType.enuWithdrawal, IAccount.enuTransactionType.enuFee, IAccount.enuTransactionType.cashInterest}

    ''' <summary>
    ''' Cash passed in by Initialize and shown in lblCash; ValidateInput uses it as the ceiling for
    ''' withdrawals and fees.
    ''' </summary>
    Private mdCurrentCash As Double
    Private mdMinDate As Date
    Private mbOpeningBalance As Boolean
    ''' <summary>
    ''' The transaction as passed to Initialize. ValidateInput reads its type and amount to give an
    ''' edited withdrawal or fee its old amount back.
    ''' </summary>
    Private mtOriginal As IAccount.TypeAccountTransaction
    Private mbEdit As Boolean

    Public Sub New()
        MyBase.New()
        ' Running top edge for the rows. Each AddRow moves it down 30, so five rows leave it at
        ' 162 and the buttons sit at 170, inside the 210-pixel client height.
        Dim nTop As Integer = 12
        FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        MaximizeBox = False : MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Drawing.Size(330, 210)
        AddRow(TL("Type:"), cmbType, nTop)
        AddRow(TL("Date:"), dtpDate, nTop)
        AddRow(TL("Amount:"), txtAmount, nTop)
        AddRow(TL("Memo:"), txtMemo, nTop)
        AddRow(TL("Available Cash:"), lblCash, nTop)
        cmbType.DropDownStyle = ComboBoxStyle.DropDownList
        cmbType.Items.AddRange(New Object() {TL("Deposit"), TL("Withdrawal"), TL("Fee"), TL("Interest")})
        cmdOK.Text = TL("OK") : cmdOK.SetBounds(150, nTop + 8, 80, 26)
        cmdCancel.Text = TL("Cancel") : cmdCancel.SetBounds(238, nTop + 8, 80, 26)
        ' Cancel closes the dialog through its DialogResult alone. OK has none, so only
        ' cmdOK_Click closes it, and only after validation passes.
        cmdCancel.DialogResult = Windows.Forms.DialogResult.Cancel
        Controls.Add(cmdOK) : Controls.Add(cmdCancel)
        AcceptButton = cmdOK : CancelButton = cmdCancel
    End Sub

    ''' <summary>
    ''' The label goes at x 12, 3 pixels lower than the control so the texts line up, and the
    ''' control goes at x 118. Because nTop is ByRef, the caller's counter moves on for the next
    ''' row.
    ''' </summary>
    Private Sub AddRow(ByVal sLabel As String, ByVal oControl As Control, ByRef nTop As Integer)
        Dim lbl As New Label With {.Text = sLabel, .AutoSize = False}
        lbl.SetBounds(12, nTop + 3, 100, 20)
        oControl.SetBounds(118, nTop, 200, 22)
        Controls.Add(lbl) : Controls.Add(oControl)
        nTop += 30
    End Sub

    ''' <summary>
    ''' Shows uTrans (bEdit) or a new deposit; dCurrentCash bounds withdrawals, dMinDate (the opening
    ''' balance's date) bounds the date.
    ''' </summary>
    Public Sub Initialize(ByVal uTrans As IAccount.TypeAccountTransaction, ByVal dCurrentCash As Double, ByVal bEdit As Boolean, ByVal bIsOpeningBalance As Boolean, ByVal dMinDate As Date)
        mtOriginal = uTrans
        mdCurrentCash = dCurrentCash
        mbEdit = bEdit
        mbOpeningBalance = bIsOpeningBalance
        mdMinDate = dMinDate
        Text = TL(CStr(IIf(bEdit, "Edit Cash Transaction", "New Cash Transaction")))
        lblCash.Text = Format(dCurrentCash, "#,##0.00")
        If bEdit Then
            ' IndexOf gives -1 for a type not in manTypes, and Math.Max turns that into 0, so the
            ' combo shows Deposit.
            cmbType.SelectedIndex = Math.Max(0, Array.IndexOf(manTypes, uTrans.nTransType))
            ' Date.MinValue is treated as "no date" and replaced by the current date and time.
            dtpDate.Value = CDate(IIf(uTrans.dTransDate = Date.MinValue, Now, uTrans.dTransDate))
            ' The amount is shown without sign; GetValues reads it back as the positive number
            ' typed.
            txtAmount.Text = CStr(Math.Abs(uTrans.dAmount))
            txtMemo.Text = uTrans.sMemo
        Else
            cmbType.SelectedIndex = 0
            dtpDate.Value = Now
        End If
        ' Locking the combo keeps the index chosen above. For an edited opening balance, that is
        ' its stored type.
        cmbType.Enabled = Not bIsOpeningBalance
    End Sub

    ''' <summary>
    ''' Needs Initialize to have set cmbType.SelectedIndex, since a -1 index would fail on manTypes.
    ''' It is meant to run after OK, when ValidateInput has already required a positive amount.
    ''' </summary>
    Public Sub GetValues(ByRef uTrans As IAccount.TypeAccountTransaction)
        uTrans.nTransType = manTypes(cmbType.SelectedIndex)
        uTrans.dTransDate = dtpDate.Value
        uTrans.dAmount = Val(txtAmount.Text)
        uTrans.sMemo = txtMemo.Text
    End Sub

    ''' <summary>A positive amount, within the cash for money taken out, not before the opening balance.</summary>
    Friend Function ValidateInput() As Boolean
        Dim sError As String = String.Empty
        ' Math.Max maps an empty selection (-1) to Deposit so the array lookup cannot fail.
        Dim nType As IAccount.enuTransactionType = manTypes(Math.Max(0, cmbType.SelectedIndex))
        Dim dAvailable As Double = mdCurrentCash

        ' An edited withdrawal or fee gives its old amount back before the new one is taken.
        If mbEdit AndAlso (mtOriginal.nTransType = IAccount.enuTransactionType.enuWithdrawal Or mtOriginal.nTransType = IAccount.enuTransactionType.enuFee) Then dAvailable += Math.Abs(mtOriginal.dAmount)
        ' The checks run in order and only the first failing one is reported. A non-numeric or
        ' zero amount is caught before the cash check can run.
        If Not IsNumeric(txtAmount.Text) OrElse Val(txtAmount.Text) <= 0 Then
            sError = TL("Enter an amount greater than zero.")
        ElseIf (nType = IAccount.enuTransactionType.enuWithdrawal Or nType = IAccount.enuTransactionType.enuFee) AndAlso Val(txtAmount.Text) > dAvailable Then
            sError = TL("The amount is more than the available cash.")
        ElseIf Not mbOpeningBalance AndAlso dtpDate.Value < mdMinDate Then
            sError = TL("The date cannot be before the opening balance.")
        End If
        If sError.Length = 0 Then Return True
        ' During automated testing no message box is shown; the method just returns False.
        If Not AlbeTix.modMain.gbAutoTesting Then MsgBox(sError, MsgBoxStyle.Exclamation, Text)
        Return False
    End Function

    ''' <summary>
    ''' An invalid entry leaves the dialog open with the user's input intact.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        If ValidateInput() Then
            DialogResult = Windows.Forms.DialogResult.OK
            Close()
        End If
    End Sub

End Class
