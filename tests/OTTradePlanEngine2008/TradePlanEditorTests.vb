Imports Xunit
Imports AlbeTix
Imports System.Reflection
Imports System.Windows.Forms
Imports OTTradePlanEngine2008

''' <summary>The trade-plan editor, as Edit > Tradeplans > New shows it: checking an order type in its orders grid sets the condition's order type.</summary>
Public Class TradePlanEditorTests

    ''' <summary>A plan as New makes it: the buy of 100% (no order type yet) in the first step, an empty second step; shown in the editor on oForm.</summary>
    Private Shared Function ShowNewPlan(ByVal oForm As Form, ByRef oPlan As ITradePlan) As ctlTradePlanEditor
        AlbeTix.modOTError.InitError(IO.Path.GetTempPath(), "TradePlanEditorTests.log")
        AlbeTix.modOTError.SilentReport = True
        OTUtility2008.modUtility.VerifyDBEngine()
        ' The brokerage folder beside the program, as the program's start makes it (the editor keeps its settings there).
        IO.Directory.CreateDirectory(IO.Path.Combine(OTUtility2008.modAppUtils.AppPath(), "Brokerage"))
        oPlan = New CTradePlan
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

        Dim oEditor As New ctlTradePlanEditor
        oForm.Controls.Add(oEditor)
        oForm.Show()
        Dim nFlags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
        GetType(ctlTradePlanEditor).GetMethod("Initialize", nFlags).Invoke(oEditor, New Object() {OTBrokerageUtility2008.COrderUtils.GetBaseOrderSupport(), New SortedList, 0.0R, Nothing})
        GetType(ctlTradePlanEditor).GetMethod("EditTradePlan", nFlags).Invoke(oEditor, New Object() {oPlan, 0, 0, False})
        Application.DoEvents()
        Return oEditor
    End Function

    <Fact>
    Public Sub CheckingAnOrderTypeSetsTheConditionsOrderType()
        Dim oForm As New Form
        Dim oPlan As ITradePlan = Nothing
        Try
            Dim oEditor As ctlTradePlanEditor = ShowNewPlan(oForm, oPlan)
            Dim nFlags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public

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
            Assert.True(OTBrokerageUtility2008.COrderUtils.GetBaseOrderSupport().IsOrderTypeSupported(oPlan.Steps(0).Conditions(0).OrderType))
        Finally
            oForm.Close()
        End Try
    End Sub

    ''' <summary>A plan shown anew, as a saved template is loaded, keeps its buy condition's own percent (100) in its row, not its step's (0).</summary>
    <Fact>
    Public Sub APlanShownAnewKeepsItsBuyConditionsPercent()
        Dim oForm As New Form
        Try
            Dim oEditor As ctlTradePlanEditor = ShowNewPlan(oForm, Nothing)
            Dim oGrid As C1.Win.C1TrueDBGrid.C1TrueDBGrid = CType(oEditor.Controls.Find("tdbTPView", True)(0), C1.Win.C1TrueDBGrid.C1TrueDBGrid)
            ' Row 0 is the first step, row 1 its buy condition.
            Assert.Equal(-1, CInt(oGrid.Columns("ConditionNumber").CellValue(0)))
            Assert.Equal(100.0!, CSng(oGrid.Columns("Percent").CellValue(1)))
        Finally
            oForm.Close()
        End Try
    End Sub

    ''' <summary>Insert Step with no row selected appends the step, selects it and leaves the earlier steps' next-step targets as they were.</summary>
    <Fact>
    Public Sub InsertingAStepWithNoRowSelectedAppendsItAndKeepsTheTargets()
        Dim oForm As New Form
        Dim oPlan As ITradePlan = Nothing
        Try
            Dim oEditor As ctlTradePlanEditor = ShowNewPlan(oForm, oPlan)
            Dim nFlags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
            Dim oBack As ITradeCondition = New CTradeCondition
            oBack.NextStep = 1
            oPlan.Steps(1).AddCondition(oBack)
            CType(oEditor.Controls.Find("tdbTPView", True)(0), C1.Win.C1TrueDBGrid.C1TrueDBGrid).SelectedRows.Clear()
            GetType(ctlTradePlanEditor).GetMethod("InsertTradeStep", nFlags).Invoke(oEditor, New Object() {Nothing, EventArgs.Empty})

            Assert.Equal(3, oPlan.NumSteps)
            Assert.Equal(1, oPlan.Steps(1).Conditions(0).NextStep)
            Dim aoSelection() As Object = {0, 0, False}
            GetType(ctlTradePlanEditor).GetMethod("GetCurrentSelections", nFlags).Invoke(oEditor, aoSelection)
            Assert.Equal(2, CInt(aoSelection(0)))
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
