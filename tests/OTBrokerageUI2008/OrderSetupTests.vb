Imports AlbeTix
Imports OTBrokerageUI2008
Imports Xunit

Public Class OrderSetupTests

    <Fact>
    Public Sub OrderSetup_Validation()
        AlbeTix.modMain.gbAutoTesting = True
        Dim oOrder As IOrder = New OTBrokerageUtility2008.COrder
        oOrder.AccountName = "Paper"
        Using frm As New frmOrderSetup
            ' The order carries only an account name, so the form starts with no symbol.
            frm.Initialize(oOrder, False, False, False)
            Assert.False(frm.ValidateInput())                 ' no symbol
            frm.txtSymbol.Text = "IBM"
            frm.txtQuantity.Text = "1.5"
            Assert.False(frm.ValidateInput())                 ' not a whole quantity
            ' With a symbol and a whole quantity, the default order type passes without any price.
            frm.txtQuantity.Text = "100"
            Assert.True(frm.ValidateInput())                  ' market order
            frm.cmbOrderType.SelectedIndex = 3                ' stop limit
            ' A stop limit order needs both prices. With only the stop price set, validation fails
            ' until the limit price is filled in.
            frm.txtStopPrice.Text = "95"
            Assert.False(frm.ValidateInput())                 ' no limit price
            frm.txtLimitPrice.Text = "94.5"
            Assert.True(frm.ValidateInput())
        End Using
    End Sub

End Class
