' Dialog for creating or editing a position by editing a working copy of its transactions in a
' grid, then writing the result into a position object the caller supplies. Initialize stores the
' Clone of the passed position, builds the DataTable, its date-sorted DataView and the grid, and
' fills the grid in edit mode. Add, Edit and Delete change that copy through frmNewTransaction and
' then reload the grid. OK or Enter closes with OK only after ValidateInput passes, and the caller
' then calls GetValues to copy the symbol details, transactions and totals into its own position.
' PaperClient must be set before Initialize, because Initialize reads mbPaper to decide whether to
' show and fill the country selector.
Imports System.Runtime.InteropServices
Imports AlbeTix
Imports OTUtility2008
Imports OTBrokerageUtility2008

Public Class frmNewPosition
    Inherits frmBase

    ''' <summary>
    ''' Kept from Initialize; ValidateInput and GetValues use it for symbol lookups, and cmdAdd and
    ''' cmdEdit pass it to the transaction dialog.
    ''' </summary>
    Private moOTUtility As IOTUtility
    ''' <summary>
    ''' Backing table for the grid. AddTransactions rebuilds its rows whenever the working position
    ''' changes.
    ''' </summary>
    Private mdtTransactions As DataTable
    ''' <summary>
    ''' View over mdtTransactions that the grid is bound to, sorted by Transaction Date. Grid row
    ''' indexes therefore refer to this view's order, not to the order of the position's
    ''' transactions.
    ''' </summary>
    Private mdvTransactions As DataView
    ''' <summary>
    ''' Declared WithEvents so that moGridTransactions_SelectionChanged can enable or disable the
    ''' Edit and Delete buttons.
    ''' </summary>
    Private WithEvents moGridTransactions As CGrid
    ''' <summary>
    ''' True when an existing position is edited. Its symbol box is then disabled, which also skips
    ''' the symbol lookup in ValidateInput.
    ''' </summary>
    Private mbEdit As Boolean
    ''' <summary>
    ''' Selects the validation rules in ValidateInput and the profit and loss handling in GetValues.
    ''' </summary>
    Private mbHistorical As Boolean
    ''' <summary>
    ''' Working copy returned by Clone in Initialize. All add, edit and delete actions change it,
    ''' and GetValues reads its transactions.
    ''' </summary>
    Private moPosition As IPosition
    Private moDataManager As IDataManager
    ''' <summary>
    ''' Opened on first use by InitializeCountry and reused on later calls.
    ''' </summary>
    Private mConnExchange As CADOConnection ' Database containing Exchange data
    ''' <summary>
    ''' Set only through PaperClient. When True, the country combo supplies the country for symbol
    ''' lookups; otherwise "US" is used.
    ''' </summary>
    Private mbPaper As Boolean

    Private Sub moGridTransactions_SelectionChanged() Handles moGridTransactions.SelectionChanged
        ' ***************************************************************************************
        ' For performance reasons, the Edit and Delete buttons are enabled only if there is a
        ' transaction selected.
        ' ***************************************************************************************

        Dim sNativeStackTrace As String = String.Empty

        ' The filtered Catch handles and logs an exception only when
        ' ModOTError.FilterNativeException returns True; any other exception propagates to the
        ' caller. Every handler in this form follows the same pattern.
        Try

            ' Set properly the state of the action buttons.
            Me.cmdEdit.Enabled = (Me.tdbHPTransactions.SelectedRows.Count <> 0)
            ' With selection disabled on the grid, this is one row or none. Both buttons depend on
            ' the same condition.
            Me.cmdDelete.Enabled = (Me.tdbHPTransactions.SelectedRows.Count <> 0)

        Catch exc As Exception When ModOTError.FilterNativeException(IntPtr.Zero, sNativeStackTrace) = True
            ModOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, True)
        End Try

    End Sub

    Private Sub tdbHPTransactions_FormatText(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.FormatTextEventArgs) Handles tdbHPTransactions.FormatText
        ' **************************************************************************************
        ' This will add a grid format functionality to the bound grid on this form. It will 
        ' translate to a more user-friendly format some of the values in the grid.
        ' **************************************************************************************

        Dim sNativeStackTrace As String = String.Empty

        Try

            Dim sDataField As String = e.Column.DataField
            Dim nOrderAction As IOrder.enuOrderAction
            Dim nOrderType As IOrder.enuOrderType
            Dim dtTransDate As Date

            ' The grid can ask for rows outside the view, for example a new-row placeholder. Those
            ' requests are ignored so that indexing mdvTransactions cannot fail.
            If e.Row < 0 Or e.Row >= mdvTransactions.Count Then Exit Sub

            If StrComp(sDataField, "Order Action", CompareMethod.Text) = 0 Then
                ' The view holds Order Action as a numeric code. COrderUtils converts that code to
                ' the displayed text.
                nOrderAction = CType(mdvTransactions.Item(e.Row).Item(sDataField), IOrder.enuOrderAction)
                e.Value = COrderUtils.OrderActionToString(nOrderAction)
            ElseIf StrComp(sDataField, "Order Type", CompareMethod.Text) = 0 Then
                nOrderType = CType(mdvTransactions.Item(e.Row).Item(sDataField), IOrder.enuOrderType)
                e.Value = COrderUtils.OrderTypeToString(nOrderType)
            ElseIf StrComp(sDataField, "Transaction Date", CompareMethod.Text) = 0 Then
                dtTransDate = CType(mdvTransactions.Item(e.Row).Item(sDataField), Date)
                ' If the time is not 0:00:00, then use the Short DateTime format, otherwise, show only the date.
                If Hour(dtTransDate).CompareTo(0) = 0 And Minute(dtTransDate).CompareTo(0) = 0 And Second(dtTransDate).CompareTo(0) = 0 Then
                    e.Value = CStr(dtTransDate.Date)
                End If
            End If
        Catch exc As Exception When ModOTError.FilterNativeException(IntPtr.Zero, sNativeStackTrace) = True
            ModOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, True)
        End Try
    End Sub

    Private Sub tdbHPTransactions_FetchCellStyle(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.FetchCellStyleEventArgs) Handles tdbHPTransactions.FetchCellStyle
        ' ***************************************************************************************
        ' This function changes the color of the fonts for the transaction amount in the columns,
        ' making positive amounts green and negative amounts red.
        ' ***************************************************************************************

        Dim sNativeStackTrace As String = String.Empty

        Try

            ' The style event works on the bound data column's field name, while FormatText reads
            ' it from e.Column directly.
            Dim sDataField As String = e.Column.DataColumn.DataField
            Dim dAmount As Double

            If e.Row < 0 Or e.Row >= mdvTransactions.Count Then Exit Sub

            ' Both sides are upper-cased, so the match ignores case. Only the Transaction Amount
            ' column has FetchStyle enabled in InitializeGrids.
            If sDataField.ToUpper.CompareTo("Transaction Amount".ToUpper) = 0 Then
                dAmount = CType(mdvTransactions.Item(e.Row).Item(sDataField), Double)

                ' The sign of the amount picks the colour: for example 250.00 is green, -250.00 is
                ' red, and exactly 0 is black.
                If dAmount > 0 Then
                    e.CellStyle.ForeColor = Color.Green
                ElseIf dAmount < 0 Then
                    e.CellStyle.ForeColor = Color.Red
                Else
                    e.CellStyle.ForeColor = Color.Black
                End If
            End If

        Catch exc As Exception When ModOTError.FilterNativeException(IntPtr.Zero, sNativeStackTrace) = True
            ModOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, True)
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        ' ***************************************************************************************
        ' Closes the form returning Cancel.
        ' ***************************************************************************************

        Dim sNativeStackTrace As String = String.Empty

        Try
            ' Setting DialogResult before Close tells the caller which button ended the dialog.
            Me.DialogResult = Windows.Forms.DialogResult.Cancel

            ' Close the form.
            Me.Close()
        Catch exc As Exception When ModOTError.FilterNativeException(IntPtr.Zero, sNativeStackTrace) = True
            ModOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, True)
        End Try
    End Sub

    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
        ' ***************************************************************************************
        ' Closes the form returning OK.
        ' ***************************************************************************************

        Dim sNativeStackTrace As String = String.Empty

        Try

            ' The dialog stays open when validation fails. ValidateInput has already shown the
            ' reason to the user.
            If ValidateInput() = True Then

                Me.DialogResult = Windows.Forms.DialogResult.OK

                ' Close the form.
                Me.Close()
            End If
        Catch exc As Exception When ModOTError.FilterNativeException(IntPtr.Zero, sNativeStackTrace) = True
            ModOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, True)
        End Try
    End Sub

    Private Sub frmTemplate_KeyDown(ByVal sender As Object, _
            ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' ********************************************************************************
        ' Process special key combinations.
        ' ********************************************************************************

        Dim sNativeStackTrace As String = String.Empty

        Try

            ' Enter acts like OK: the same validation runs, then the dialog closes with OK.
            If e.KeyCode = Keys.Enter Then
                If ValidateInput() = True Then
                    Me.DialogResult = Windows.Forms.DialogResult.OK

                    ' Close the form.
                    Me.Close()
                End If
            End If
        Catch exc As Exception When ModOTError.FilterNativeException(IntPtr.Zero, sNativeStackTrace) = True
            ModOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, True)
        End Try
    End Sub

    Private Sub cmdAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAdd.Click
        ' ***************************************************************************************
        ' Brings up a dialog form to add a transaction.
        ' ***************************************************************************************

        Dim sNativeStackTrace As String = String.Empty

        Try
            Dim oNewTransaction As New frmNewTransaction
            Dim oDialogResult As Windows.Forms.DialogResult
            Dim typTransaction As IPosition.TypePositionTransaction
            ' An uninitialized structure, because a new transaction has no values to prefill. The
            ' True argument marks the dialog as an insert.
            Dim typDummy As IPosition.TypePositionTransaction

            ' Initialize the form.
            oNewTransaction.Initialize(typDummy, True)

            ' Show the form returning the status.
            oDialogResult = oNewTransaction.ShowDialog(Parent)

            ' On Cancel the working position and the grid are left unchanged.
            If oDialogResult = Windows.Forms.DialogResult.OK Then

                ' Get the details from the form.
                oNewTransaction.GetValues(moPosition, moOTUtility, moDataManager, typTransaction)

                ' Store this new information in the container already created.
                moPosition.AddTransaction(typTransaction.dTransDate, typTransaction.nOrderAction, _
                    typTransaction.nOrderType, typTransaction.fQuantity, typTransaction.dPrice, _
                    typTransaction.dCommission, typTransaction.dAmount)

                ' Transactions are sorted by date before the grid reloads. GetValues takes entry
                ' and exit details from the first and last transactions, and this sort makes them
                ' the earliest and latest.
                OrderTransactionsByDate(moPosition)
                ' The grid is rebuilt from the working copy, so Transaction Number again matches
                ' each transaction's index after the sort.
                AddTransactions(moPosition)
            End If
        Catch exc As Exception When ModOTError.FilterNativeException(IntPtr.Zero, sNativeStackTrace) = True
            ModOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, True)
        End Try
    End Sub

    Private Sub cmdEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEdit.Click
        ' ***************************************************************************************
        ' Brings up a dialog form to edit a transaction.
        ' ***************************************************************************************

        Dim sNativeStackTrace As String = String.Empty

        Try
            Dim oEditTransaction As New frmNewTransaction

            ' Only try to edit if there is a row selected.
            If Me.tdbHPTransactions.SelectedRows.Count > 0 Then
                Dim oDialogResult As Windows.Forms.DialogResult
                ' This is a row index in the sorted view, not an index into the position's
                ' transactions.
                Dim nCurrentRow As Int32 = Me.tdbHPTransactions.SelectedRows.Item(0)
                Dim nTransactionNumber As Int32
                Dim typTransaction As IPosition.TypePositionTransaction

                typTransaction.dTransDate = CType(mdvTransactions.Item(nCurrentRow).Item("Transaction Date"), Date)
                typTransaction.nOrderAction = CType(mdvTransactions.Item(nCurrentRow).Item("Order Action"), IOrder.enuOrderAction)
                typTransaction.nOrderType = CType(mdvTransactions.Item(nCurrentRow).Item("Order Type"), IOrder.enuOrderType)
                typTransaction.fQuantity = CType(mdvTransactions.Item(nCurrentRow).Item("Quantity"), Single)
                typTransaction.dPrice = CType(mdvTransactions.Item(nCurrentRow).Item("Price"), Double)
                typTransaction.dCommission = CType(mdvTransactions.Item(nCurrentRow).Item("Commission"), Double)
                ' The Quantity cell holds an absolute value, because AddTransactions stores
                ' Math.Abs, so any sign is lost in this prefill. The transaction dialog's
                ' GetValues supplies the final values.
                typTransaction.dAmount = CType(mdvTransactions.Item(nCurrentRow).Item("Transaction Amount"), Double)
                ' The hidden Transaction Number holds the transaction's index in
                ' moPosition.Transactions. That index is what EditTransaction and
                ' DeleteTransaction need, because the grid's date sort can put rows in a different
                ' order.
                nTransactionNumber = mdvTransactions.Item(nCurrentRow).Item("Transaction Number")

                ' Initialize the form.
                oEditTransaction.Initialize(typTransaction, False)

                ' Show the form returning the status.
                oDialogResult = oEditTransaction.ShowDialog(Parent)

                If oDialogResult = Windows.Forms.DialogResult.OK Then
                    ' Get the details from the form.
                    oEditTransaction.GetValues(moPosition, moOTUtility, moDataManager, typTransaction)

                    ' Store this new information in the container already created.
                    moPosition.EditTransaction(nTransactionNumber, typTransaction.dTransDate, typTransaction.nOrderAction, _
                        typTransaction.nOrderType, typTransaction.fQuantity, typTransaction.dPrice, _
                        typTransaction.dCommission, typTransaction.dAmount)

                    ' An edited date can move the transaction, so the position is sorted again
                    ' before the grid reloads.
                    OrderTransactionsByDate(moPosition)
                    AddTransactions(moPosition)
                End If
            Else
                ' TL translates the text shown to the user.
                MsgBox(TL("Select a transaction to edit."), MsgBoxStyle.Information, TL("Edit Transaction"))
            End If
        Catch exc As Exception When ModOTError.FilterNativeException(IntPtr.Zero, sNativeStackTrace) = True
            ModOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, True)
        End Try
    End Sub

    Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelete.Click
        ' ***************************************************************************************
        ' Removes a transaction from the position, asking the user for a confirmation. 
        ' ***************************************************************************************

        Dim sNativeStackTrace As String = String.Empty

        Try

            ' Only try to delete if there is a row selected.
            If Me.tdbHPTransactions.SelectedRows.Count > 0 Then
                Dim nCurrentRow As Int32 = Me.tdbHPTransactions.SelectedRows.Item(0)
                ' The index is taken from the row before the confirmation prompt, for the same
                ' reason as in cmdEdit_Click: the grid's sorted order does not give the
                ' transaction index.
                Dim nTransactionNumber As Int32 = mdvTransactions.Item(nCurrentRow).Item("Transaction Number")

                If MsgBox(TL("Are you sure you want to delete the selected transaction?"), MsgBoxStyle.YesNo, _
                        TL("Confirm Transaction Removal")) = MsgBoxResult.Yes Then

                    moPosition.DeleteTransaction(nTransactionNumber)

                    ' Reloading renumbers the remaining transactions from 0, so later edits and
                    ' deletes use the current indexes.
                    AddTransactions(moPosition)
                End If
            Else
                MsgBox(TL("Select a transaction to delete."), MsgBoxStyle.Information, _
                    TL("Delete Transaction"))
            End If
        Catch exc As Exception When ModOTError.FilterNativeException(IntPtr.Zero, sNativeStackTrace) = True
            ModOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' TranslateForm is an override of a frmBase member. Every visible caption and tooltip goes
    ''' through TL.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        ' ***************************************************************************************
        ' Translates form's captions.
        ' ***************************************************************************************

        Me.fraPositionDetails.Text = TL("Position Details")
        Me.lblSymbol.Text = TL("Symbol:")
        Me.lblMemo.Text = TL("Memo:")
        Me.cmdAdd.Text = TL("&Add")
        Me.cmdEdit.Text = TL("&Edit")
        Me.cmdDelete.Text = TL("&Delete")
        Me.cmdCancel.Text = TL("&Cancel")
        Me.cmdSave.Text = TL("&OK")

        ' Only the grid gets a tooltip.
        Me.ttMain.SetToolTip(Me.tdbHPTransactions, TL("Position Transactions"))
    End Sub

    Public Sub Initialize(ByVal oPosition As IPosition, ByVal oOTUtility As IOTUtility, _
            ByVal oDataManager As IDataManager, ByVal bHistorical As Boolean, ByVal bEdit As Boolean)
        ' ***************************************************************************************
        ' Populates form with info about the new Position.
        ' ***************************************************************************************

        Dim sNativeStackTrace As String = String.Empty

        Try
            mbEdit = bEdit
            mbHistorical = bHistorical

            ' Edits made in this dialog go to the object returned by Clone. The passed position is
            ' read again only for its symbol, memo and the first grid fill.
            moPosition = oPosition.Clone

            ' Initialize Historical DataTable and Grid.
            InitializeDataTable()
            ' The view must exist before InitializeGrids, which binds the grid to it and refers to
            ' its columns by name.
            mdvTransactions = New DataView(mdtTransactions)

            ' Initialize Grids.
            InitializeGrids()

            ' Initialize the symbol, if passed as an aposition.
            If mbEdit Then
                ' In edit mode the symbol is fixed. Disabling the box also makes ValidateInput
                ' skip the database lookup.
                Me.txtSymbol.Text = oPosition.Symbol
                Me.txtSymbol.Enabled = False
                ' The grid is filled from the passed position's transactions, numbered from 0 in
                ' their stored order. No date sort has been applied to them yet.
                AddTransactions(oPosition)
                Me.txtMemo.Text = oPosition.Memo
                ' The whole title is built first and then translated, for example "Edit Historical
                ' Position" or "Insert Open Position".
                Me.Text = TL("Edit " & CStr(IIf(bHistorical, "Historical", "Open")) & " Position")
            Else
                Me.Text = TL("Insert " & CStr(IIf(bHistorical, "Historical", "Open")) & " Position")
            End If

            ' Both references are stored only after the grid setup above, but before any button
            ' handler can use them.
            moOTUtility = oOTUtility
            moDataManager = oDataManager

            ' Set properly the state of the action buttons.
            Me.cmdEdit.Enabled = (Me.tdbHPTransactions.SelectedRows.Count <> 0)
            ' No row is selected yet at this point, so Edit and Delete normally start disabled.
            Me.cmdDelete.Enabled = (Me.tdbHPTransactions.SelectedRows.Count <> 0)

            ' mbPaper must already be set through PaperClient. Otherwise the country controls are
            ' hidden and "US" is used for every lookup.
            If mbPaper = False Then
                Me.lblCountry.Visible = False
                Me.cmbCountry.Visible = False
            Else
                InitializeCountry()
            End If
        Catch exc As Exception When ModOTError.FilterNativeException(IntPtr.Zero, sNativeStackTrace) = True
            ModOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Sub

    Private Sub InitializeCountry()
        ' ***************************************************************************************
        ' Fill the countries combo-box from the ExchangeInfo database.
        ' ***************************************************************************************

        Dim drCountries As DataRowCollection
        Dim sSQL As String
        Dim nLoop As Int32

        ' One entry per distinct country, sorted alphabetically.
        sSQL = "SELECT DISTINCT COUNTRY FROM ExchangeInfo ORDER BY Country ASC"

        ' The Jet OLE DB connection to the file at CDBUtils.OTDBPath() is created only once, then
        ' reused.
        If mConnExchange Is Nothing Then mConnExchange = New CADOConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & CDBUtils.OTDBPath())
        ' This method has no handler of its own, so a query failure reaches the filtered Catch in
        ' Initialize.
        drCountries = mConnExchange.GetDataTable(sSQL, "ExchangeInfo").Rows

        Me.cmbCountry.Items.Clear()

        For nLoop = 0 To drCountries.Count - 1
            Me.cmbCountry.Items.Add(CStr(drCountries.Item(nLoop).Item(0)))
        Next

        ' The default matches the "US" used for non-paper accounts in ValidateInput and GetValues.
        Me.cmbCountry.Text = "US"
    End Sub

    Private Sub InitializeDataTable()
        ' ***************************************************************************************
        ' Sets the data table for the position's transactions grid.
        ' ***************************************************************************************

        mdtTransactions = New DataTable("Transactions")

        ' Account Name, Symbol, Country, Exchange, SymbolType, Entry Date and Exit Date are
        ' defined, but AddTransactions never fills them, so they stay DBNull.
        mdtTransactions.Columns.Add("Account Name", Type.GetType("System.String"))
        mdtTransactions.Columns.Add("Symbol", Type.GetType("System.String"))
        mdtTransactions.Columns.Add("Country", Type.GetType("System.String"))
        mdtTransactions.Columns.Add("Exchange", Type.GetType("System.String"))
        mdtTransactions.Columns.Add("SymbolType", Type.GetType("System.Int16"))

        mdtTransactions.Columns.Add("Entry Date", Type.GetType("System.DateTime"))
        mdtTransactions.Columns.Add("Exit Date", Type.GetType("System.DateTime"))
        ' Date-typed columns let the view's date sort and the date-only display in FormatText work
        ' on DateTime values.
        mdtTransactions.Columns.Add("Transaction Date", Type.GetType("System.DateTime"))
        mdtTransactions.Columns.Add("Order Action", Type.GetType("System.Int16"))
        mdtTransactions.Columns.Add("Order Type", Type.GetType("System.Int16"))
        mdtTransactions.Columns.Add("Quantity", Type.GetType("System.Single"))
        mdtTransactions.Columns.Add("Price", Type.GetType("System.Double"))
        mdtTransactions.Columns.Add("Commission", Type.GetType("System.Double"))
        mdtTransactions.Columns.Add("Transaction Amount", Type.GetType("System.Double"))
        ' Hidden in the grid. It holds the transaction's index in the position, not its position
        ' in the sorted view.
        mdtTransactions.Columns.Add("Transaction Number", Type.GetType("System.Int16"))
    End Sub

    Private Sub InitializeGrids()
        ' ***************************************************************************************
        ' Initialize the grids from scratch.
        ' ***************************************************************************************
        CGrid.InitGrid(Me.tdbHPTransactions)

        ' Multi-selection is disabled, so the Edit and Delete handlers only ever read
        ' SelectedRows.Item(0).
        moGridTransactions = New CGrid(Me.tdbHPTransactions, CGrid.enuMultiSelect.SelDisabled, False)
        moGridTransactions.PageOneRow = True

        Me.tdbHPTransactions.MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.NoMarquee
        Me.tdbHPTransactions.AllowColSelect = False

        ' Do not show the Transaction Number field.
        Me.tdbHPTransactions.Splits(0).DisplayColumns("Transaction Number").Visible = False

        ' Allow the grid FormatText event to act on these columns.
        Me.tdbHPTransactions.Splits(0).DisplayColumns("Order Action").DataColumn.NumberFormat = "FormatText Event"
        ' The "FormatText Event" number format makes the grid raise FormatText for these code
        ' columns, where the codes are replaced by text.
        Me.tdbHPTransactions.Splits(0).DisplayColumns("Order Type").DataColumn.NumberFormat = "FormatText Event"

        ' Assign currency to these columns.
        Me.tdbHPTransactions.Splits(0).DisplayColumns("Price").DataColumn.NumberFormat = "Currency"
        Me.tdbHPTransactions.Splits(0).DisplayColumns("Commission").DataColumn.NumberFormat = "Currency"
        Me.tdbHPTransactions.Splits(0).DisplayColumns("Transaction Amount").DataColumn.NumberFormat = "Currency"

        ' This field will set the color in the format text properly.
        Me.tdbHPTransactions.Splits(0).DisplayColumns("Transaction Amount").FetchStyle = True
        ' Only the cell-level FetchCellStyle for Transaction Amount is used; row-level style
        ' events stay off.
        Me.tdbHPTransactions.FetchRowStyles = False

        Me.tdbHPTransactions.SetDataBinding(mdvTransactions, "", True)
        ' Sorting after binding makes the view, and so the grid row indexes, run in ascending
        ' transaction date order.
        mdvTransactions.Sort = "[Transaction Date] Asc"
    End Sub

    Private Sub AddTransactions(ByVal oPosition As IPosition)
        ' ***************************************************************************************
        ' Loads the transactions data view with all the transactions for the new position.
        ' ***************************************************************************************

        Dim dvDeleteClone As New DataView(mdtTransactions)
        Dim nTransactionCounter As Int32
        Dim Row As System.Data.DataRow
        Dim oTransaction As IPosition.TypePositionTransaction

        ' Delete all rows in DataView.
        While (dvDeleteClone.Count > 0)
            dvDeleteClone.Delete(0)
        End While

        ' Start transaction numbering with 0.
        For Each oTransaction In oPosition.Transactions
            Row = mdtTransactions.NewRow()
            Row("Transaction Date") = oTransaction.dTransDate
            Row("Order Action") = oTransaction.nOrderAction
            Row("Order Type") = oTransaction.nOrderType
            ' The grid shows quantities without their sign. ValidateInput and GetValues work with
            ' the signed fQuantity values from the position.
            Row("Quantity") = System.Math.Abs(oTransaction.fQuantity)
            Row("Price") = oTransaction.dPrice
            Row("Commission") = oTransaction.dCommission
            Row("Transaction Amount") = oTransaction.dAmount
            Row("Transaction Number") = nTransactionCounter
            nTransactionCounter = nTransactionCounter + 1
            mdtTransactions.Rows.Add(Row)
        Next

        ' Only the helper view is disposed; the table and the grid's view stay in use.
        dvDeleteClone.Dispose()
    End Sub

    ''' <summary>
    ''' A swap sort. For each position nRow, every later element with an earlier date is swapped
    ''' into nRow. Example: dates Mar, Jan, Feb become Jan, Mar, Feb, then Jan, Feb, Mar. Equal
    ''' dates are never swapped, so their order is kept.
    ''' </summary>
    Private Sub OrderTransactionsByDate(ByRef oPosition As IPosition)
        ' *******************************************************************************
        ' Transactions have to be in chronological order to calculate the holding period.
        ' *******************************************************************************

        If (oPosition.Transactions.Length = 1) Then Exit Sub

        Dim nNumPosTransactions As Int32 = oPosition.Transactions.Length
        Dim nRow As Int32
        Dim nIndex As Int32
        Dim typTransaction As IPosition.TypePositionTransaction

        For nRow = 0 To nNumPosTransactions - 1
            For nIndex = 0 To (nNumPosTransactions - 1)

                ' Only pairs where nIndex is after nRow are compared. Earlier positions are
                ' already settled.
                If nIndex <= nRow Then ' Do Nothing at the moment
                ElseIf oPosition.Transactions(nRow).dTransDate > oPosition.Transactions(nIndex).dTransDate Then
                    typTransaction = oPosition.Transactions(nIndex)
                    oPosition.Transactions(nIndex) = oPosition.Transactions(nRow)
                    oPosition.Transactions(nRow) = typTransaction
                End If

            Next
        Next
    End Sub

    ''' <summary>
    ''' The caller calls this after the dialog closes with OK. It overwrites oPosition's symbol
    ''' details, transactions and totals with the values from the working copy and the form.
    ''' </summary>
    Public Sub GetValues(ByRef oPosition As IPosition)
        ' ***************************************************************************************
        ' Returns all the information in the form.
        ' ***************************************************************************************

        Dim sNativeStackTrace As String = String.Empty

        Try
            Dim nCounter As Int32
            Dim dCommission As Double
            Dim dAmount As Double
            Dim fQuantity As Single
            Dim oSymbolInfo As INSSymbol

            If Not moOTUtility Is Nothing Then
                Dim sCountry As String = "US"
                ' For paper accounts the country comes from the combo; otherwise "US" is used,
                ' matching ValidateInput.
                If mbPaper Then sCountry = Me.cmbCountry.Text

                moOTUtility.GetSymbolInfo(Me.txtSymbol.Text, sCountry.ToUpper, oSymbolInfo)

                ' These values are always set in the class.
                oPosition.Symbol = oSymbolInfo.Symbol.ToUpper
                oPosition.Country = oSymbolInfo.Country
                oPosition.Exchange = oSymbolInfo.Exchange
                oPosition.SymbolType = oSymbolInfo.SymbolType
                oPosition.PriceFactor = oSymbolInfo.PriceFactor
                oPosition.Margin = oSymbolInfo.Margin
            End If

            ' oPosition's existing transactions are removed one at a time at index 0 until none
            ' remain, so the copy below replaces them rather than adding to them.
            Do While oPosition.Transactions.Length > 0
                oPosition.DeleteTransaction(0)
            Loop

            ' Calculate the closing transactions details.
            For nCounter = 0 To moPosition.Transactions.Length - 1
                Dim typTransaction As IPosition.TypePositionTransaction = moPosition.Transactions(nCounter)

                ' Entry details come from the first transaction and exit details from the last.
                ' With one transaction, the same one supplies both.
                If nCounter = 0 Then
                    oPosition.EntryDate = typTransaction.dTransDate
                    oPosition.EntryPrice = typTransaction.dPrice
                    ' OrderPrice is set to the entry price.
                    oPosition.OrderPrice = oPosition.EntryPrice
                End If

                If nCounter = moPosition.Transactions.Length - 1 Then
                    oPosition.ExitDate = typTransaction.dTransDate
                    oPosition.ExitPrice = typTransaction.dPrice
                End If

                oPosition.AddTransaction(typTransaction.dTransDate, typTransaction.nOrderAction, _
                    typTransaction.nOrderType, typTransaction.fQuantity, typTransaction.dPrice, _
                    typTransaction.dCommission, typTransaction.dAmount)

                dCommission = dCommission + typTransaction.dCommission
                dAmount = dAmount + typTransaction.dAmount
                ' Quantities are summed with their signs. For example, +100, -60 and -40 give an
                ' AggregateQuantity of 0.
                fQuantity = fQuantity + typTransaction.fQuantity
            Next

            oPosition.CurrentCommission = dCommission
            oPosition.AggregateQuantity = fQuantity
            ' The full aggregate is marked as closeable.
            oPosition.CloseableQuantity = oPosition.AggregateQuantity

            If mbHistorical Then
                ' For a historical position, the realized result is the sum of the transaction
                ' amounts. For example, -1000.00 and +1200.00 give 200.00.
                oPosition.RealizedPL = dAmount
            Else
                ' Open positions start with zero realized and current profit and loss, whatever
                ' the amounts are.
                oPosition.RealizedPL = 0#
                oPosition.CurrentPL = 0#
            End If

            ' The memo is copied even when the symbol lookup was skipped.
            oPosition.Memo = Me.txtMemo.Text
        Catch exc As Exception When ModOTError.FilterNativeException(IntPtr.Zero, sNativeStackTrace) = True
            ModOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Sub

    Private Function ValidateInput() As Boolean
        ' ***************************************************************************************
        ' Returns true if all the fields contain valid entries.
        ' ***************************************************************************************

        If Me.txtSymbol.Text.Length = 0 Then
            MsgBox(TL("Please give a symbol before saving position details."), MsgBoxStyle.Information, _
                TL("No Symbol Given"))
            Return False
        Else
            ' Check the symbol is valid.
            If Me.txtSymbol.Enabled = True Then
                Dim sCountry As String = "US"
                Dim oSymbolInfo As INSSymbol
                If mbPaper Then sCountry = Me.cmbCountry.Text

                moOTUtility.GetSymbolInfo(Me.txtSymbol.Text, sCountry.ToUpper, oSymbolInfo)

                ' A lookup that finds nothing leaves oSymbolInfo as Nothing. The paper message
                ' also asks the user to check the country code.
                If oSymbolInfo Is Nothing Then
                    If mbPaper Then
                        MsgBox(TL("The given symbol could not be found in the symbols database.") & vbNewLine & _
                            TL("Please check if the country code is right or add the symbol to the symbols database before trying to create a position for it."), _
                            MsgBoxStyle.Information, TL("Invalid Symbol"))
                    Else
                        MsgBox(TL("The given symbol could not be found in the symbols database.") & vbNewLine & _
                            TL("Please add the symbol to the symbols database before trying to create a position for it."), _
                            MsgBoxStyle.Information, TL("Invalid Symbol"))
                    End If
                    Return False
                End If
            End If
        End If

        ' Get the Aggregate quantity of the position if we add the new transaction.
        Dim fAggregateQuantity As Single
        Dim nCounter As Int32
        For nCounter = 0 To moPosition.Transactions.Length - 1
            fAggregateQuantity = fAggregateQuantity + moPosition.Transactions(nCounter).fQuantity
        Next

        If mbHistorical = True Then
            ' A historical position needs at least two transactions and a net quantity of exactly
            ' 0. For example, +100 and -100 pass, but +100 and -60 fail.
            If moPosition.Transactions.Length < 2 Then
                MsgBox(TL("You must enter at least two transactions."), MsgBoxStyle.Information, _
                    TL("Invalid Transactions"))
                Return False
            ElseIf fAggregateQuantity <> 0 Then
                MsgBox(TL("The sum of buy transactions must be equal to the sum of sell transactions."), _
                    MsgBoxStyle.Information, TL("Invalid Transactions"))
                Return False
            End If
        Else
            ' An open position needs at least one transaction and a net quantity other than 0. For
            ' example, +100 and -60 leave 40 and pass, but +100 and -100 fail.
            If moPosition.Transactions.Length < 1 Then
                MsgBox(TL("You must enter at least one transaction."), MsgBoxStyle.Information, _
                    TL("Invalid Transactions"))
                Return False
            ElseIf fAggregateQuantity = 0 Then
                MsgBox(TL("The sum of buy transactions must be different from the sum of sell transactions."), _
                    MsgBoxStyle.Information, TL("Invalid Transactions"))
                Return False
            End If
        End If

        ' Everything in order...
        Return True
    End Function

    ''' <summary>
    ''' Write-only setting that Initialize reads. It must be assigned before Initialize so the
    ''' country selector is shown and filled.
    ''' </summary>
    Public WriteOnly Property PaperClient() As Boolean
        Set(ByVal bPaper As Boolean)
            ' ********************************************************************************
            ' Sets if the current account is paper or live.
            ' ********************************************************************************

            Dim sNativeStackTrace As String = String.Empty

            Try
                mbPaper = bPaper
            Catch exc As Exception When ModOTError.FilterNativeException(IntPtr.Zero, sNativeStackTrace) = True
                ModOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
            End Try
        End Set
    End Property
End Class
