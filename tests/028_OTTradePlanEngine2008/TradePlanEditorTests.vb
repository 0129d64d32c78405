Imports Xunit
Imports AlbeTix
Imports System.Reflection
Imports System.Windows.Forms
Imports OTTradePlanEngine2008

''' <summary>The trade-plan editor, as Edit > Tradeplans > New shows it: checking an order type in its orders grid sets the condition's order type.</summary>
Public Class TradePlanEditorTests

    <Fact>
    Public Sub CheckingAnOrderTypeSetsTheConditionsOrderType()
        AlbeTix.modOTError.InitError(IO.Path.GetTempPath(), "TradePlanEditorTests.log")
        AlbeTix.modOTError.SilentReport = True
        OTUtility2008.modUtility.VerifyDBEngine()
        ' The brokerage folder beside the program, as the program's start makes it (the editor keeps its settings there).
        IO.Directory.CreateDirectory(IO.Path.Combine(OTUtility2008.modAppUtils.AppPath(), "Brokerage"))
        Dim oPlan As ITradePlan = New CTradePlan
        Dim oFirst As ITradeStep = New CTradeStep
        Dim oCondition As ITradeCondition = New CTradeCondition
        oCondition.ConditionType = ITradeCondition.enuConditionType.Independent
        oCondition.OrderType = IOrder.enuOrderType.LimitMarket
        oCondition.OrderAction = IOrder.enuOrderAction.Buy
        oCondition.QuantityPercent = 100
        oFirst.AddCondition(oCondition)
        oPlan.AddTradeStep(oFirst)
        oPlan.AddTradeStep(New CTradeStep)
        oPlan.InitialQuantity = 100
        Dim oSupport As IOrderSupport = OTBrokerageUtility2008.COrderUtils.GetBaseOrderSupport()

        Dim oEditor As New ctlTradePlanEditor
        Dim oForm As New Form
        oForm.Controls.Add(oEditor)
        oForm.Show()
        Try
            Dim nFlags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
            GetType(ctlTradePlanEditor).GetMethod("Initialize", nFlags).Invoke(oEditor, New Object() {oSupport, New SortedList, 0.0R, Nothing})
            GetType(ctlTradePlanEditor).GetMethod("EditTradePlan", nFlags).Invoke(oEditor, New Object() {oPlan, 0, 0, False})
            Application.DoEvents()

            ' The user ticks the Enabled box of the Market row in the orders grid.
            Dim oGrid As C1.Win.C1TrueDBGrid.C1TrueDBGrid = CType(oEditor.Controls.Find("tdbOrders", True)(0), C1.Win.C1TrueDBGrid.C1TrueDBGrid)
            Dim oView As DataGridView = FindGrid(oGrid)
            Dim nMarket As Integer = -1
            For nRow As Integer = 0 To oView.Rows.Count - 1
                If CInt(oGrid.Columns("TypeValue").CellValue(nRow)) = IOrder.enuOrderType.enuMarket Then nMarket = nRow
            Next
            Assert.True(nMarket >= 0)
            Dim nCol As Integer = -1
            For Each oCol As DataGridViewColumn In oView.Columns
                If nCol < 0 AndAlso TypeOf oCol Is DataGridViewCheckBoxColumn Then nCol = oCol.Index
            Next
            Assert.True(nCol >= 0)
            oView.CurrentCell = oView.Rows(nMarket).Cells(nCol)
            GetType(DataGridView).GetMethod("OnCellContentClick", nFlags).Invoke(oView, New Object() {New DataGridViewCellEventArgs(nCol, nMarket)})
            oView.EndEdit()
            oView.CurrentCell = oView.Rows(If(nMarket = 0, 1, 0)).Cells(nCol + 1)
            Application.DoEvents()

            Assert.Equal(IOrder.enuOrderType.enuMarket, oPlan.Steps(0).Conditions(0).OrderType)
            Assert.True(oSupport.IsOrderTypeSupported(oPlan.Steps(0).Conditions(0).OrderType))
        Finally
            oForm.Close()
        End Try
    End Sub

    Private Shared Function FindGrid(ByVal oParent As Control) As DataGridView
        For Each oChild As Control In oParent.Controls
            If TypeOf oChild Is DataGridView Then Return CType(oChild, DataGridView)
            Dim oFound As DataGridView = FindGrid(oChild)
            If oFound IsNot Nothing Then Return oFound
        Next
        Return Nothing
    End Function

End Class
