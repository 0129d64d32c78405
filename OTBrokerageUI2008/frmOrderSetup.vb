Option Strict Off
Option Explicit On

''' <summary>
''' Places or edits one order of an account: symbol, action, order type, quantity, limit and stop
''' prices and time in force. OK closes the dialog only when the order is complete (ValidateInput).
''' </summary>
Public Class frmOrderSetup
    Inherits frmBase

    Friend WithEvents lblAccount As New Label
    Friend WithEvents txtSymbol As New TextBox
    Friend WithEvents txtCountry As New TextBox
    Friend WithEvents txtExchange As New TextBox
    Friend WithEvents cmbSymbolType As New ComboBox
    Friend WithEvents cmbAction As New ComboBox
    Friend WithEvents cmbOrderType As New ComboBox
    Friend WithEvents txtQuantity As New TextBox
    Friend WithEvents txtLimitPrice As New TextBox
    Friend WithEvents txtStopPrice As New TextBox
    Friend WithEvents cmbTimeInForce As New ComboBox
    Friend WithEvents cmdOK As New Button
    Friend WithEvents cmdCancel As New Button

    ''' <summary>
    ''' Each of these four arrays lines up index by index with the items its combo gets in the
    ''' constructor. Initialize, GetValues, ValidateInput and EnablePrices all convert between combo
    ''' index and value through them.
    ''' </summary>
    Private ReadOnly manActions() As IOrder.enuOrderAction = {IOrder.enuOrderAction.enuBuy, IOrder.enuOrderAction.enuSell, IOrder.enuOrderAction.enuSellShort, IOrder.enuOrderAction.enuCover}
    Private ReadOnly manOrderTypes() As IOrder.enuOrderType = {IOrder.enuOrderType.enuMarket, IOrder.enuOrderType.enuLimit, IOrder.enuOrderType.enuStopMarket, IOrder.enuOrderType.enuStopLimit}
    Private ReadOnly manTimeInForce() As IOrder.enuTimeInForce = {IOrder.enuTimeInForce.enuDay, IOrder.enuTimeInForce.enuGTC}
    Private ReadOnly manSymbolTypes() As enuSymbolType = {enuSymbolType.enuSymbolTypeStock, enuSymbolType.enuSymbolTypeFuture, enuSymbolType.enuSymbolTypeFund, enuSymbolType.enuSymbolTypeForex, enuSymbolType.enuSymbolTypeIndex}

    Private mbEdit As Boolean
    ''' <summary>
    ''' Read by EnablePrices, so the price boxes stay disabled in a read-only dialog when the order
    ''' type changes.
    ''' </summary>
    Private mbReadOnly As Boolean

    Public Sub New()
        MyBase.New()
        ' Eleven rows of 30 leave nTop at 342, so the buttons sit at 350 and end at 376, inside
        ' the 390-pixel client height.
        Dim nTop As Integer = 12
        Text = TL("Order Setup")
        FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        MaximizeBox = False : MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Drawing.Size(330, 390)
        AddRow(TL("Account:"), lblAccount, nTop)
        AddRow(TL("Symbol:"), txtSymbol, nTop)
        AddRow(TL("Country:"), txtCountry, nTop)
        AddRow(TL("Exchange:"), txtExchange, nTop)
        AddRow(TL("Symbol Type:"), cmbSymbolType, nTop)
        AddRow(TL("Action:"), cmbAction, nTop)
        AddRow(TL("Order Type:"), cmbOrderType, nTop)
        AddRow(TL("Quantity:"), txtQuantity, nTop)
        AddRow(TL("Limit Price:"), txtLimitPrice, nTop)
        AddRow(TL("Stop Price:"), txtStopPrice, nTop)
        AddRow(TL("Time in Force:"), cmbTimeInForce, nTop)
        For Each cmb As ComboBox In New ComboBox() {cmbSymbolType, cmbAction, cmbOrderType, cmbTimeInForce}
            cmb.DropDownStyle = ComboBoxStyle.DropDownList
        Next
        cmbSymbolType.Items.AddRange(New Object() {TL("Stock"), TL("Future"), TL("Fund"), TL("Forex"), TL("Index")})
        cmbAction.Items.AddRange(New Object() {TL("Buy"), TL("Sell"), TL("Sell Short"), TL("Buy to Cover")})
        cmbOrderType.Items.AddRange(New Object() {TL("Market"), TL("Limit"), TL("Stop"), TL("Stop Limit")})
        cmbTimeInForce.Items.AddRange(New Object() {TL("Day"), TL("Good till Cancelled")})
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

    ''' <summary>
    ''' Shows oOrder. bEdit: an existing order (symbol and account fixed). bReadOnly: shown only.
    ''' bHideStops: the broker takes market and limit orders only.
    ''' </summary>
    Public Sub Initialize(ByVal oOrder As IOrder, ByVal bEdit As Boolean, ByVal bReadOnly As Boolean, ByVal bHideStops As Boolean)
        mbEdit = bEdit
        mbReadOnly = bReadOnly
        Text = TL(CStr(IIf(bEdit, "Edit Order", "Place Order")))
        With oOrder
            lblAccount.Text = .AccountName
            txtSymbol.Text = .Symbol
            ' An empty country is shown as "US", and GetValues writes that back.
            txtCountry.Text = CStr(IIf(String.IsNullOrEmpty(.Country), "US", .Country))
            txtExchange.Text = .Exchange
            ' Each combo gets the index of the order's value; a value not in its array falls back
            ' to index 0.
            cmbSymbolType.SelectedIndex = Math.Max(0, Array.IndexOf(manSymbolTypes, .SymbolType))
            cmbAction.SelectedIndex = Math.Max(0, Array.IndexOf(manActions, .OrderAction))
            cmbOrderType.SelectedIndex = Math.Max(0, Array.IndexOf(manOrderTypes, .OrderType))
            cmbTimeInForce.SelectedIndex = Math.Max(0, Array.IndexOf(manTimeInForce, .TimeInForce))
            ' A zero or negative quantity or price is shown as a blank box rather than 0.
            txtQuantity.Text = CStr(IIf(.Quantity > 0, .Quantity, ""))
            txtLimitPrice.Text = CStr(IIf(.LimitPrice > 0, .LimitPrice, ""))
            txtStopPrice.Text = CStr(IIf(.StopPrice > 0, .StopPrice, ""))
        End With
        If bHideStops Then
            ' Stop Limit (3) is removed before Stop (2) so the second index is still valid. Market
            ' and Limit keep indexes 0 and 1, so the arrays still line up.
            cmbOrderType.Items.RemoveAt(3) : cmbOrderType.Items.RemoveAt(2)
            ' If the order was a stop type, its entry is gone and the selection with it; Market is
            ' then chosen.
            If cmbOrderType.SelectedIndex < 0 Then cmbOrderType.SelectedIndex = 0
        End If
        ' In edit or read-only mode the symbol, country, exchange and symbol type cannot be
        ' changed.
        txtSymbol.ReadOnly = bEdit Or bReadOnly
        txtCountry.ReadOnly = bEdit Or bReadOnly
        txtExchange.ReadOnly = bEdit Or bReadOnly
        cmbSymbolType.Enabled = Not (bEdit Or bReadOnly)
        ' cmdOK is in the list, so a read-only dialog can only be cancelled.
        For Each oControl As Control In New Control() {cmbAction, cmbOrderType, txtQuantity, txtLimitPrice, txtStopPrice, cmbTimeInForce, cmdOK}
            oControl.Enabled = Not bReadOnly
        Next
        ' This must come after the loop. The loop enables both price boxes when not read-only, and
        ' EnablePrices then disables the one the order type does not use.
        EnablePrices()
    End Sub

    Public Sub GetValues(ByVal oOrder As IOrder)
        With oOrder
            ' The symbol is trimmed and upper-cased; country and exchange are only trimmed.
            .Symbol = Trim(txtSymbol.Text).ToUpper
            .Country = Trim(txtCountry.Text)
            .Exchange = Trim(txtExchange.Text)
            .SymbolType = manSymbolTypes(cmbSymbolType.SelectedIndex)
            .OrderAction = manActions(cmbAction.SelectedIndex)
            .OrderType = manOrderTypes(cmbOrderType.SelectedIndex)
            .TimeInForce = manTimeInForce(cmbTimeInForce.SelectedIndex)
            ' The quantity is stored as a Single. ValidateInput has already required it to be
            ' whole.
            .Quantity = CSng(Val(txtQuantity.Text))
            ' Both prices are read whatever the order type; a blank box gives 0.
            .LimitPrice = Val(txtLimitPrice.Text)
            .StopPrice = Val(txtStopPrice.Text)
        End With
    End Sub

    ''' <summary>
    ''' The order is complete: a symbol, a whole positive quantity, a positive limit price for limit
    ''' orders and a positive stop price for stop orders. Says what is missing when not.
    ''' </summary>
    Friend Function ValidateInput() As Boolean
        ' Math.Max maps a missing selection (-1) to Market.
        Dim nType As IOrder.enuOrderType = manOrderTypes(Math.Max(0, cmbOrderType.SelectedIndex))
        Dim sError As String = String.Empty

        If Trim(txtSymbol.Text).Length = 0 Then
            sError = TL("Enter a symbol.")
        ElseIf Not IsNumeric(txtQuantity.Text) OrElse Val(txtQuantity.Text) <= 0 OrElse Val(txtQuantity.Text) <> Fix(Val(txtQuantity.Text)) Then
            sError = TL("Enter a whole quantity greater than zero.")
        ElseIf (nType = IOrder.enuOrderType.enuLimit Or nType = IOrder.enuOrderType.enuStopLimit) AndAlso (Not IsNumeric(txtLimitPrice.Text) OrElse Val(txtLimitPrice.Text) <= 0) Then
            sError = TL("Enter a limit price greater than zero.")
        ElseIf (nType = IOrder.enuOrderType.enuStopMarket Or nType = IOrder.enuOrderType.enuStopLimit) AndAlso (Not IsNumeric(txtStopPrice.Text) OrElse Val(txtStopPrice.Text) <= 0) Then
            sError = TL("Enter a stop price greater than zero.")
        End If
        If sError.Length = 0 Then Return True
        ' Under automated testing no message is shown and only False is returned.
        If Not AlbeTix.modMain.gbAutoTesting Then MsgBox(sError, MsgBoxStyle.Exclamation, Text)
        Return False
    End Function

    Private Sub EnablePrices()
        ' When the stop types are removed from the combo, the selection can pass through -1.
        ' Math.Max maps that to Market here.
        Dim nType As IOrder.enuOrderType = manOrderTypes(Math.Max(0, cmbOrderType.SelectedIndex))
        ' Limit Price is open only for Limit and Stop Limit, and Stop Price only for Stop and Stop
        ' Limit; both stay closed when read-only.
        txtLimitPrice.Enabled = Not mbReadOnly AndAlso (nType = IOrder.enuOrderType.enuLimit Or nType = IOrder.enuOrderType.enuStopLimit)
        txtStopPrice.Enabled = Not mbReadOnly AndAlso (nType = IOrder.enuOrderType.enuStopMarket Or nType = IOrder.enuOrderType.enuStopLimit)
    End Sub

    ''' <summary>
    ''' Keeps the price boxes in step with the order type while the user changes it.
    ''' </summary>
    Private Sub cmbOrderType_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmbOrderType.SelectedIndexChanged
        EnablePrices()
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        ' An incomplete order leaves the dialog open; ValidateInput has already said what is
        ' missing.
        If ValidateInput() Then
            DialogResult = Windows.Forms.DialogResult.OK
            Close()
        End If
    End Sub

End Class
