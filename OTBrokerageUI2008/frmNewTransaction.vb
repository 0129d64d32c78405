Option Strict Off
Option Explicit On

''' <summary>
''' Adds or edits one transaction of a position (frmNewPosition): date, action, order type,
''' quantity, price and commission. GetValues gives the signed quantity (buys positive) and the cash
''' amount of the transaction (buys negative) less the commission.
''' </summary>
Public Class frmNewTransaction
    Inherits frmBase

    Friend WithEvents dtpDate As New DateTimePicker
    Friend WithEvents cmbAction As New ComboBox
    Friend WithEvents cmbOrderType As New ComboBox
    Friend WithEvents txtQuantity As New TextBox
    Friend WithEvents txtPrice As New TextBox
    Friend WithEvents txtCommission As New TextBox
    Friend WithEvents cmdOK As New Button
    Friend WithEvents cmdCancel As New Button

    ''' <summary>
    ''' Index i of this array is entry i of cmbAction, and manOrderTypes below matches cmbOrderType
    ''' in the same way. Reordering a combo's items means reordering its array too.
    ''' </summary>
    Private ReadOnly manActions() As IOrder.enuOrderAction = {IOrder.enuOrderAction.enuBuy, IOrder.enuOrderAction.enuSell, IOrder.enuOrderAction.enuSellShort, IOrder.enuOrderAction.enuCover}
    Private ReadOnly manOrderTypes() As IOrder.enuOrderType = {IOrder.enuOrderType.enuMarket, IOrder.enuOrderType.enuLimit, IOrder.enuOrderType.enuStopMarket, IOrder.enuOrderType.enuStopLimit}

    Public Sub New()
        MyBase.New()
        Dim nTop As Integer = 12
        FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        MaximizeBox = False : MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Drawing.Size(330, 250)
        ' The custom format shows hours and minutes, so the time part of dTransDate can be seen
        ' and changed.
        dtpDate.Format = DateTimePickerFormat.Custom
        dtpDate.CustomFormat = "MM/dd/yyyy HH:mm"
        AddRow(TL("Date:"), dtpDate, nTop)
        AddRow(TL("Action:"), cmbAction, nTop)
        AddRow(TL("Order Type:"), cmbOrderType, nTop)
        AddRow(TL("Quantity:"), txtQuantity, nTop)
        AddRow(TL("Price:"), txtPrice, nTop)
        AddRow(TL("Commission:"), txtCommission, nTop)
        cmbAction.DropDownStyle = ComboBoxStyle.DropDownList
        cmbOrderType.DropDownStyle = ComboBoxStyle.DropDownList
        cmbAction.Items.AddRange(New Object() {TL("Buy"), TL("Sell"), TL("Sell Short"), TL("Buy to Cover")})
        cmbOrderType.Items.AddRange(New Object() {TL("Market"), TL("Limit"), TL("Stop"), TL("Stop Limit")})
        cmdOK.Text = TL("OK") : cmdOK.SetBounds(150, nTop + 8, 80, 26)
        cmdCancel.Text = TL("Cancel") : cmdCancel.SetBounds(238, nTop + 8, 80, 26)
        cmdCancel.DialogResult = Windows.Forms.DialogResult.Cancel
        Controls.Add(cmdOK) : Controls.Add(cmdCancel)
        AcceptButton = cmdOK : CancelButton = cmdCancel
    End Sub

    Private Sub AddRow(ByVal sLabel As String, ByVal oControl As Control, ByRef nTop As Integer)
        Dim lbl As New Label With {.Text = sLabel, .AutoSize = False}
        lbl.SetBounds(12, nTop + 3, 100, 20)
        oControl.SetBounds(118, nTop, 200, 22)
        Controls.Add(lbl) : Controls.Add(oControl)
        nTop += 30
    End Sub

    ''' <summary>Shows typTransaction; bAdd: a new transaction (today, buy, market).</summary>
    Public Sub Initialize(ByVal typTransaction As IPosition.TypePositionTransaction, ByVal bAdd As Boolean)
        Text = TL(CStr(IIf(bAdd, "Add Transaction", "Edit Transaction")))
        With typTransaction
            ' An added transaction always starts at the current date and time. An edited one does
            ' too when its date is Date.MinValue.
            dtpDate.Value = CDate(IIf(bAdd OrElse .dTransDate = Date.MinValue, Now, .dTransDate))
            ' Even when adding, the action and order type come from typTransaction. A value not in
            ' the arrays falls back to index 0, Buy or Market.
            cmbAction.SelectedIndex = Math.Max(0, Array.IndexOf(manActions, .nOrderAction))
            cmbOrderType.SelectedIndex = Math.Max(0, Array.IndexOf(manOrderTypes, .nOrderType))
            ' When adding, the three text boxes keep whatever text they already have.
            If Not bAdd Then
                ' The quantity is shown unsigned; GetValues restores the sign from the chosen
                ' action.
                txtQuantity.Text = CStr(Math.Abs(.fQuantity))
                txtPrice.Text = CStr(.dPrice)
                txtCommission.Text = CStr(.dCommission)
            End If
        End With
    End Sub

    ''' <summary>The transaction as entered, for oPosition (its price factor scales the amount).</summary>
    Public Sub GetValues(ByVal oPosition As IPosition, ByVal oOTUtility As IOTUtility, ByVal oDataManager As IDataManager, ByRef typTransaction As IPosition.TypePositionTransaction)
        Dim dFactor As Double = 1
        Dim nSign As Integer

        ' The factor applies only when a position is given and its PriceFactor is above 1;
        ' otherwise the amount uses a factor of 1.
        If Not oPosition Is Nothing AndAlso oPosition.PriceFactor > 1 Then dFactor = oPosition.PriceFactor
        With typTransaction
            .dTransDate = dtpDate.Value
            .nOrderAction = manActions(cmbAction.SelectedIndex)
            .nOrderType = manOrderTypes(cmbOrderType.SelectedIndex)
            ' Buy and Buy to Cover add shares (+1); Sell and Sell Short remove them (-1).
            nSign = CInt(IIf(.nOrderAction = IOrder.enuOrderAction.enuBuy Or .nOrderAction = IOrder.enuOrderAction.enuCover, 1, -1))
            ' The typed quantity is stored as a Single with the action's sign.
            .fQuantity = nSign * CSng(Val(txtQuantity.Text))
            .dPrice = Val(txtPrice.Text)
            ' A blank commission box gives Val = 0, which ValidateInput allows.
            .dCommission = Val(txtCommission.Text)
            ' Examples: buying 100 at 10.5 with commission 5 gives -100 × 10.5 - 5 = -1055, and
            ' selling the same gives 1050 - 5 = 1045. With a factor of 50, buying 2 at 4000 with
            ' commission 10 gives -400010.
            .dAmount = -.fQuantity * .dPrice * dFactor - .dCommission
        End With
    End Sub

    ''' <summary>A positive quantity and price and a commission not below zero.</summary>
    Friend Function ValidateInput() As Boolean
        Dim sError As String = String.Empty
        ' The checks run in order and only the first failure is shown.
        If Not IsNumeric(txtQuantity.Text) OrElse Val(txtQuantity.Text) <= 0 Then
            sError = TL("Enter a quantity greater than zero.")
        ElseIf Not IsNumeric(txtPrice.Text) OrElse Val(txtPrice.Text) <= 0 Then
            sError = TL("Enter a price greater than zero.")
        ElseIf txtCommission.Text.Trim.Length > 0 AndAlso (Not IsNumeric(txtCommission.Text) OrElse Val(txtCommission.Text) < 0) Then
            sError = TL("The commission cannot be negative.")
        End If
        If sError.Length = 0 Then Return True
        ' Under automated testing the message box is skipped and only False is returned.
        If Not AlbeTix.modMain.gbAutoTesting Then MsgBox(sError, MsgBoxStyle.Exclamation, Text)
        Return False
    End Function

    ''' <summary>
    ''' OK closes the dialog only after ValidateInput passes; Cancel closes it through its
    ''' DialogResult.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        If ValidateInput() Then
            DialogResult = Windows.Forms.DialogResult.OK
            Close()
        End If
    End Sub

End Class
