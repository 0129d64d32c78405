' Shows one account's open orders in a grid and turns button, context-menu and header clicks into
' events that carry an order number or account name, leaving the order work itself to whoever
' handles those events. Initialize must run first: it builds a table holding the orders of every
' account, binds the grid to a sorted view over that table, and starts a 25 ms timer.
' ChangeAccount then narrows the view to one account. The Add, Update and Remove methods edit the
' table directly and commit each change with AcceptChanges. A removal whose order is not yet in
' the table is queued for the timer to retry, and Terminate stops the timer, saves the grid layout
' and releases the table and view.
Imports AlbeTix.modLocalize
Imports AlbeTix.modOTError
Imports OTUtility2008.modDBUtils
Imports AlbeTix
Imports OTBrokerageUtility2008.COrderUtils
Imports System.Runtime.InteropServices


Friend Class ctlOpenOrders
    Inherits AlbeTix.ctlBase

    ''' <summary>
    ''' Raised with the order number of the first selected row; the handler does the actual cancel.
    ''' </summary>
    Friend Event OnCancelOrder(ByVal sOrderNumber As String)
    Friend Event OnEditOrder(ByVal sOrderNumber As String)
    ''' <summary>
    ''' Carries the account set by ChangeAccount, which is Nothing until ChangeAccount has run.
    ''' </summary>
    Friend Event OnPlaceOrder(ByVal sAccountName As String)
    Friend Event OnCancelAllOrdersByAcct(ByVal sAccountName As String)

    Private Const INI_SECTION_SETTINGS As String = "OpenOrders Control Settings"
    Private Const INI_ITEM_OPEN_ORDERS_SORT As String = "Open Orders Sort"

    Private Const STOP_COLOR As Integer = 13602577
    Private Const BUY_COLOR As Integer = 8454016

    Private WithEvents moGridOpenOrders As OTUtility2008.CGrid

    ''' <summary>
    ''' Holds the open orders of every account; all add, update and remove calls work on this table,
    ''' not on the view.
    ''' </summary>
    Private mdtOpenOrders As DataTable
    ''' <summary>
    ''' Bound to the grid and filtered to the current account. Grid row numbers index into this
    ''' view, not into the table, so they change whenever the filter or sort reorders rows.
    ''' </summary>
    Private mdvOpenOrders As DataView
    Private msAccountName As String

    ''' <summary>
    ''' When set, editing is turned off everywhere: the button is hidden and the menu item stays
    ''' hidden.
    ''' </summary>
    Private mbLiveBroker As Boolean

    ''' <summary>
    ''' Order numbers whose removal found no matching row; the timer keeps retrying them until a row
    ''' appears and is deleted.
    ''' </summary>
    Private mcolOrdersToClean As Specialized.StringCollection
    Private WithEvents moCleanTimer As Timer

    Public Sub New()
        MyBase.New()

        InitializeComponent()

    End Sub

    Protected Overrides Sub TranslateForm()

        cmdPlaceOrder.Text = TL("&Place Order")
        cmdEditOrder.Text = TL("&Edit Order")
        cmdCancelOrder.Text = TL("&Cancel Order")

        ttMain.SetToolTip(tdbOpenOrders, TL("Open Orders"))

    End Sub

    Private Sub moGridOpenOrders_SelectionChanged() Handles moGridOpenOrders.SelectionChanged

        Dim sNativeStack As String = String.Empty

        Try

            ' Edit needs a selection and a broker that is not live, while Cancel needs only a
            ' selection.
            cmdEditOrder.Enabled = tdbOpenOrders.SelectedRows.Count <> 0 And Not mbLiveBroker
            cmdCancelOrder.Enabled = tdbOpenOrders.SelectedRows.Count <> 0

        Catch excep As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            Call LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
            Err.Clear()

        End Try

    End Sub

    Private Sub tdbOpenOrders_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tdbOpenOrders.MouseUp

        Dim sNativeStack As String = String.Empty

        Try

            ' Place Order is left as the designer set it. Cancel All and its separator appear only
            ' when the filtered view has rows, so an empty account shows no bulk action.
            If e.Button = Windows.Forms.MouseButtons.Right Then
                mnuOrdersCancel.Visible = tdbOpenOrders.SelectedRows.Count > 0
                mnuOrdersEdit.Visible = tdbOpenOrders.SelectedRows.Count > 0 And Not mbLiveBroker
                mnuSeparator.Visible = mdvOpenOrders.Count <> 0
                mnuOrdersCancelAllByAcct.Visible = mdvOpenOrders.Count <> 0

                mnuOrders.Show(tdbOpenOrders, New System.Drawing.Point(e.X, e.Y))
            End If

        Catch excep As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            Call LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
            Err.Clear()

        End Try

    End Sub

    Private Sub tdbOpenOrders_HeadClick(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.ColEventArgs) Handles tdbOpenOrders.HeadClick

        Dim sNativeStack As String = String.Empty

        Try

            ' Sorting is turned off in InitializeGrid, so a header click does not reorder rows. It
            ' only passes -1 to SelectRow.
            moGridOpenOrders.SelectRow(-1)

        Catch excep As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            Call LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
            Err.Clear()

        End Try

    End Sub

    Private Sub tdbOpenOrders_FetchRowStyle(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.FetchRowStyleEventArgs) Handles tdbOpenOrders.FetchRowStyle

        Dim sNativeStack As String = String.Empty

        Try

            ' The grid can ask for a row the view no longer holds, for example after the timer or
            ' a removal shrinks the table. Such requests are skipped so the lookup below cannot go
            ' out of range.
            If e.Row < 0 Or e.Row >= mdvOpenOrders.Count Then
                Exit Sub
            End If

            ' Sell, Short and SellShort share one colour. Any action not listed keeps the grid's
            ' default style.
            Select Case CType(mdvOpenOrders.Item(e.Row).Item("Order Action"), enuOrderAction)
                Case enuOrderAction.Buy : e.CellStyle.BackColor = System.Drawing.ColorTranslator.FromOle(BUY_COLOR)
                Case enuOrderAction.Sell, enuOrderAction.Short : e.CellStyle.BackColor = System.Drawing.ColorTranslator.FromOle(STOP_COLOR)
                Case enuOrderAction.SellShort : e.CellStyle.BackColor = System.Drawing.ColorTranslator.FromOle(STOP_COLOR)
                Case enuOrderAction.Unknown : e.CellStyle.BackColor = System.Drawing.Color.Tomato
            End Select

        Catch excep As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            Call LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
            Err.Clear()

        End Try

    End Sub

    Private Sub tdbOpenOrders_FormatText(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.FormatTextEventArgs) Handles tdbOpenOrders.FormatText

        Dim sNativeStack As String = String.Empty

        Try

            Dim dt As Date
            Dim eAction As AlbeTix.IOrder.enuOrderAction
            Dim eType As AlbeTix.IOrder.enuOrderType
            Dim sField As String

            sField = e.Column.DataField

            If e.Row < 0 Or e.Row >= mdvOpenOrders.Count Then
                Exit Sub
            End If

            ' Only the columns set to "FormatText Event" in InitializeGrid reach this handler with
            ' work to do. Other columns fall through and keep their default text.
            If StrComp(sField, "Order Action", CompareMethod.Text) = 0 Then
                eAction = CType(mdvOpenOrders.Item(e.Row).Item(sField), AlbeTix.IOrder.enuOrderAction)
                e.Value = OrderActionToString(eAction)
            ElseIf StrComp(sField, "Order Type", CompareMethod.Text) = 0 Then
                eType = CType(mdvOpenOrders.Item(e.Row).Item(sField), AlbeTix.IOrder.enuOrderType)
                e.Value = OrderTypeToString(eType)
            ElseIf StrComp(sField, "Date", CompareMethod.Text) = 0 Then
                dt = CDate(mdvOpenOrders.Item(e.Row).Item(sField))
                ' A time of exactly 00:00:00 shows the date alone. A time such as 14:30:05 fails
                ' the test, and the default date-and-time text is kept.
                If Hour(dt).CompareTo(0) = 0 And Minute(dt).CompareTo(0) = 0 And Second(dt).CompareTo(0) = 0 Then
                    e.Value = CStr(dt.Date)
                End If
            End If

        Catch excep As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            Call LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
            Err.Clear()

        End Try

    End Sub

    ''' <summary>
    ''' True when a row is selected that the view still holds; the view shrinks when its timer
    ''' clears rows, so a selected row number can be stale.
    ''' </summary>
    Private Function HasSelectedOrder() As Boolean
        Return tdbOpenOrders.SelectedRows.Count > 0 AndAlso tdbOpenOrders.SelectedRows.Item(0) >= 0 AndAlso tdbOpenOrders.SelectedRows.Item(0) < mdvOpenOrders.Count
    End Function

    Private Sub cmdCancelOrder_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancelOrder.Click, mnuOrdersCancel.Click

        Dim sNativeStack As String = String.Empty

        Try

            ' Multi-select is allowed, but only the first selected row is acted on.
            If HasSelectedOrder() Then
                Dim sOrderNumber As String
                Dim nRow As Integer

                nRow = tdbOpenOrders.SelectedRows.Item(0)
                ' The row number is an index into the filtered, sorted view, so the order number
                ' is read from the view rather than from the table.
                sOrderNumber = CStr(mdvOpenOrders.Item(nRow).Item("Order Number"))
                RaiseEvent OnCancelOrder(sOrderNumber)
            Else
                MsgBox(TL("Select an order to cancel."), MsgBoxStyle.Information, TL("Cancel Order"))
            End If

        Catch excep As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            Call LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
            Err.Clear()

        End Try

    End Sub

    Private Sub cmdPlaceOrder_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdPlaceOrder.Click, mnuOrdersPlace.Click

        Dim sNativeStack As String = String.Empty

        Try

            RaiseEvent OnPlaceOrder(msAccountName)

        Catch excep As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            Call LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
            Err.Clear()

        End Try

    End Sub

    Private Sub cmdEditOrder_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdEditOrder.Click, mnuOrdersEdit.Click

        Dim sNativeStack As String = String.Empty

        Try

            If HasSelectedOrder() Then
                Dim sOrderNumber As String
                Dim nRow As Integer

                nRow = tdbOpenOrders.SelectedRows.Item(0)
                sOrderNumber = CStr(mdvOpenOrders.Item(nRow).Item("Order Number"))
                RaiseEvent OnEditOrder(sOrderNumber)
            Else
                MsgBox(TL("Select an order to edit."), MsgBoxStyle.Information, TL("Edit Order"))
            End If

        Catch excep As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            Call LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
            Err.Clear()

        End Try

    End Sub

    Private Sub mnuOrdersCancelAllByAcct_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuOrdersCancelAllByAcct.Click

        Dim sNativeStack As String = String.Empty

        Try

            ' Passes the current account name, not any selection. The control removes nothing
            ' itself; removal happens only if the handler later calls RemoveByAccount.
            RaiseEvent OnCancelAllOrdersByAcct(msAccountName)

        Catch excep As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            Call LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
            Err.Clear()

        End Try

    End Sub

    ''' <summary>
    ''' Must be called once before any other member, because every other method uses the table,
    ''' view, queue or grid wrapper created here.
    ''' </summary>
    Friend Sub Initialize(ByVal oINI As OTUtility2008.CIni, ByVal bLiveBroker As Boolean)

        mbLiveBroker = bLiveBroker

        ' The table must exist before the view is built on it, and the view must exist before
        ' InitializeGrid binds the grid to it.
        InitializeDataTable()
        mdvOpenOrders = New DataView(mdtOpenOrders)
        ' Rows sort by Date and then by Order Number as text, so among orders with the same date
        ' "10" sorts before "9".
        mdvOpenOrders.Sort = "[Date], [Order Number] Asc"

        InitializeGrid(oINI)

        cmdEditOrder.Visible = Not mbLiveBroker
        cmdEditOrder.Enabled = tdbOpenOrders.SelectedRows.Count <> 0 And Not mbLiveBroker
        ' When Edit is hidden, Cancel takes its place so no gap is left in the button row.
        If cmdEditOrder.Visible = False Then
            cmdCancelOrder.Location = cmdEditOrder.Location
        End If

        cmdCancelOrder.Enabled = tdbOpenOrders.SelectedRows.Count <> 0

        ' initialize buffers
        mcolOrdersToClean = New Specialized.StringCollection
        ' The queue is created before the timer starts, because the Tick handler reads it on every
        ' tick.
        moCleanTimer = New Timer()
        moCleanTimer.Interval = 25
        moCleanTimer.Start()

    End Sub

    Private Sub InitializeDataTable()

        ' Seven key columns, indexes 0 to 6. Adding a row whose seven key values match an existing
        ' row raises a constraint error from Rows.Add.
        Dim oColPK(6) As DataColumn

        mdtOpenOrders = New DataTable("OpenOrders")

        mdtOpenOrders.Columns.Add("Account Name", Type.GetType("System.String"))
        mdtOpenOrders.Columns.Add("Order Number", Type.GetType("System.String"))
        mdtOpenOrders.Columns.Add("Symbol", Type.GetType("System.String"))
        mdtOpenOrders.Columns.Add("Country", Type.GetType("System.String"))
        mdtOpenOrders.Columns.Add("Exchange", Type.GetType("System.String"))
        ' SymbolType, Order Action and Order Type are stored as Int16. The grid shows Order Action
        ' and Order Type as text through FormatText.
        mdtOpenOrders.Columns.Add("SymbolType", Type.GetType("System.Int16"))
        mdtOpenOrders.Columns.Add("Date", Type.GetType("System.DateTime"))

        mdtOpenOrders.Columns.Add("Quantity", Type.GetType("System.Single"))
        mdtOpenOrders.Columns.Add("Order Action", Type.GetType("System.Int16"))
        mdtOpenOrders.Columns.Add("Order Type", Type.GetType("System.Int16"))
        mdtOpenOrders.Columns.Add("Last Price", Type.GetType("System.Double"))
        mdtOpenOrders.Columns.Add("Limit Price", Type.GetType("System.Double"))
        mdtOpenOrders.Columns.Add("Stop Price", Type.GetType("System.Double"))

        oColPK(0) = mdtOpenOrders.Columns("Account Name")
        oColPK(1) = mdtOpenOrders.Columns("Order Number")
        oColPK(2) = mdtOpenOrders.Columns("Symbol")
        oColPK(3) = mdtOpenOrders.Columns("Country")
        oColPK(4) = mdtOpenOrders.Columns("Exchange")
        oColPK(5) = mdtOpenOrders.Columns("SymbolType")
        oColPK(6) = mdtOpenOrders.Columns("Date")
        mdtOpenOrders.PrimaryKey = oColPK

    End Sub

    Private Sub InitializeGrid(ByVal oINI As OTUtility2008.CIni)

        Dim anWidths As Integer() = {130, 130, 130, 65, 65, 65, 65, 65, 120, _
            80, 95, 70, 70, 70, 70}

        OTUtility2008.CGrid.InitGrid(tdbOpenOrders)
        OTUtility2008.CGrid.LoadGrid(oINI, tdbOpenOrders, anWidths)

        ' The wrapper raises SelectionChanged, which keeps the Edit and Cancel buttons in step
        ' with the selection.
        moGridOpenOrders = New OTUtility2008.CGrid(tdbOpenOrders, OTUtility2008.CGrid.enuMultiSelect.flexMultiSelectExtended, True)
        moGridOpenOrders.PageOneRow = True

        With tdbOpenOrders
            .MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.NoMarquee
            .AllowColSelect = False

            ' These columns stay in the bound data, so code can still read Account Name and Order
            ' Number from a view row while the user cannot see them.
            .Splits(0).DisplayColumns("Account Name").Visible = False
            .Splits(0).DisplayColumns("Order Number").Visible = False

            .Splits(0).DisplayColumns("Country").Visible = False
            .Splits(0).DisplayColumns("Exchange").Visible = False
            .Splits(0).DisplayColumns("SymbolType").Visible = False

            .Splits(0).AllowColMove = False

            ' This format makes the grid call tdbOpenOrders_FormatText for these columns.
            .Splits(0).DisplayColumns("Order Action").DataColumn.NumberFormat = "FormatText Event"
            .Splits(0).DisplayColumns("Order Type").DataColumn.NumberFormat = "FormatText Event"
            .Splits(0).DisplayColumns("Date").DataColumn.NumberFormat = "FormatText Event"
            .Splits(0).DisplayColumns("Last Price").DataColumn.NumberFormat = "Currency"
            .Splits(0).DisplayColumns("Limit Price").DataColumn.NumberFormat = "Currency"
            .Splits(0).DisplayColumns("Stop Price").DataColumn.NumberFormat = "Currency"
            ' Makes the grid raise FetchRowStyle for each row, which colours rows by order action.
            .FetchRowStyles = True

            .AllowSort = False

            .SetDataBinding(mdvOpenOrders, "", True)
        End With

    End Sub

    Friend Sub Terminate(ByVal oINI As OTUtility2008.CIni)

        ' The timer stops first so no Tick runs against the table and queue that are released
        ' below.
        moCleanTimer.Stop()

        OTUtility2008.CGrid.SaveGrid(oINI, tdbOpenOrders)

        mdtOpenOrders.Dispose()
        mdvOpenOrders.Dispose()

        mcolOrdersToClean = Nothing
        moCleanTimer = Nothing

        mdtOpenOrders = Nothing
        mdvOpenOrders = Nothing

        moGridOpenOrders = Nothing

    End Sub

    Private Sub moCleanTimer_Tick(sender As Object, e As EventArgs) Handles moCleanTimer.Tick

        Dim sNativeStack As String = String.Empty

        Try

            Dim oView As DataView
            Dim asOrders() As String

            ' The view is built fresh on each tick and has no filter of its own, so the current
            ' account filter on the grid's view does not hide queued orders from this search.
            oView = New DataView(mdtOpenOrders)

            If mcolOrdersToClean.Count > 0 Then

                ReDim asOrders(mcolOrdersToClean.Count - 1)

                ' The queue is copied so that entries can be removed from it inside the loop
                ' without changing the collection being walked.
                mcolOrdersToClean.CopyTo(asOrders, 0)

                For Each sOrder As String In asOrders
                    oView.RowFilter = "[Order Number] = '" & SQLFixup(sOrder) & "'"
                    If oView.Count > 0 Then
                        ' Deletes only the first matching row. An order number that is still
                        ' unmatched stays queued and is tried again on the next tick.
                        oView.Delete(0)
                        mcolOrdersToClean.Remove(sOrder)
                    End If
                Next

                ' Committing removes the deleted rows from the table, so the grid's view drops
                ' them too.
                mdtOpenOrders.AcceptChanges()

            End If

        Catch excep As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            Call LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
            Err.Clear()

        End Try

    End Sub

    Friend Sub AddOpenOrders(ByVal colOpenOrders As AlbeTix.IOrderCollection)

        Dim rowNew As DataRow
        Dim oOrder As AlbeTix.IOrder

        ' Rows are added one at a time with no error handling. A duplicate key stops the loop with
        ' earlier rows already in the table but not yet committed.
        For Each oOrder In colOpenOrders.Orders
            rowNew = mdtOpenOrders.NewRow()
            rowNew.Item("Account Name") = oOrder.AccountName
            rowNew.Item("Order Number") = oOrder.OrderNumber
            rowNew.Item("Symbol") = oOrder.Symbol
            rowNew.Item("Country") = oOrder.Country
            rowNew.Item("Exchange") = oOrder.Exchange
            rowNew.Item("SymbolType") = oOrder.SymbolType
            rowNew.Item("Date") = oOrder.OrderDate

            rowNew.Item("Order Action") = oOrder.OrderAction
            rowNew.Item("Order Type") = oOrder.OrderType
            rowNew.Item("Quantity") = oOrder.Quantity
            rowNew.Item("Last Price") = oOrder.LastPrice
            rowNew.Item("Limit Price") = oOrder.LimitPrice
            rowNew.Item("Stop Price") = oOrder.StopPrice

            mdtOpenOrders.Rows.Add(rowNew)
        Next

        ' Committing marks the new rows unchanged, so a later Delete and AcceptChanges removes
        ' them from the table outright.
        mdtOpenOrders.AcceptChanges()

    End Sub

    Friend Sub AddOpenOrder(ByVal oOrder As AlbeTix.IOrder)

        Dim rowNew As DataRow

        rowNew = mdtOpenOrders.NewRow()

        rowNew.Item("Account Name") = oOrder.AccountName
        rowNew.Item("Order Number") = oOrder.OrderNumber
        rowNew.Item("Symbol") = oOrder.Symbol
        rowNew.Item("Country") = oOrder.Country
        rowNew.Item("Exchange") = oOrder.Exchange
        rowNew.Item("SymbolType") = oOrder.SymbolType
        rowNew.Item("Date") = oOrder.OrderDate

        rowNew.Item("Order Action") = oOrder.OrderAction
        rowNew.Item("Order Type") = oOrder.OrderType
        rowNew.Item("Quantity") = oOrder.Quantity
        rowNew.Item("Last Price") = oOrder.LastPrice
        rowNew.Item("Limit Price") = oOrder.LimitPrice
        rowNew.Item("Stop Price") = oOrder.StopPrice

        mdtOpenOrders.Rows.Add(rowNew)
        mdtOpenOrders.AcceptChanges()

    End Sub

    ''' <summary>
    ''' Finds the order by order number only and updates the first match. The key columns, including
    ''' Date, are part of the key, so Date is rewritten here but account, symbol and exchange are
    ''' left as first added. An unknown order is ignored.
    ''' </summary>
    Friend Sub UpdateOpenOrder(ByVal oOrder As AlbeTix.IOrder)

        Dim oView As DataView

        oView = New DataView(mdtOpenOrders)
        oView.RowFilter = "[Order Number] = '" & SQLFixup(oOrder.OrderNumber) & "'"

        If oView.Count > 0 Then
            oView.Item(0).Item("Date") = oOrder.OrderDate

            oView.Item(0).Item("Order Action") = oOrder.OrderAction
            oView.Item(0).Item("Order Type") = oOrder.OrderType
            oView.Item(0).Item("Quantity") = oOrder.Quantity
            oView.Item(0).Item("Last Price") = oOrder.LastPrice
            oView.Item(0).Item("Limit Price") = oOrder.LimitPrice
            oView.Item(0).Item("Stop Price") = oOrder.StopPrice

            mdtOpenOrders.AcceptChanges()
        End If

    End Sub

    Friend Sub RemoveOpenOrder(ByVal oOrder As AlbeTix.IOrder)

        Dim oView As DataView

        oView = New DataView(mdtOpenOrders)
        ' The view is unfiltered apart from this order number, so the row is found even when it
        ' belongs to an account other than the one shown.
        oView.RowFilter = "[Order Number] = '" & SQLFixup(oOrder.OrderNumber) & "'"
        If oView.Count > 0 Then
            oView.Delete(0)
        Else
            ' A removal can arrive before the order's row exists. Queuing it lets the timer delete
            ' the row once AddOpenOrder or AddOpenOrders has put it in the table.
            If Not mcolOrdersToClean.Contains(oOrder.OrderNumber) Then
                mcolOrdersToClean.Add(oOrder.OrderNumber)
            End If
            ' in case it ever happens, we will try again in 25 ms
        End If

        ' Runs even when nothing was deleted, which leaves the table unchanged.
        mdtOpenOrders.AcceptChanges()

    End Sub

    Friend Sub RemoveByAccount(ByVal sAccountName As String)

        Dim oView As DataView

        oView = New DataView(mdtOpenOrders)
        oView.RowFilter = "[Account Name] = '" & SQLFixup(sAccountName) & "'"
        ' A deleted row drops out of the view, so Count falls by one each pass and the loop ends
        ' once every row for the account is gone.
        While oView.Count > 0
            oView.Delete(0)
        End While

        mdtOpenOrders.AcceptChanges()

    End Sub

    Friend Sub ChangeAccount(ByVal oAccount As AlbeTix.IAccount)

        msAccountName = oAccount.AccountName

        ' Only the bound view is filtered. The table still keeps the orders of other accounts, so
        ' switching back shows them again.
        mdvOpenOrders.RowFilter = "[Account Name] = '" & SQLFixup(msAccountName) & "'"
        ' Re-filtering renumbers the view's rows, so a selection kept from the previous account
        ' would point at a different order.
        moGridOpenOrders.SelectRow(-1)

    End Sub

End Class
