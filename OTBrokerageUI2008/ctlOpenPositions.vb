' A user control that shows one account's open positions in a master grid and the selected
' position's transactions in a child grid. All rows for every account live in two DataTables that
' share a five-column key (account, symbol, country, exchange, symbol type), and two DataViews
' filter them: the positions view by the current account and the transactions view by the selected
' position. The host must call Initialize first, then ChangeAccount and the Add, Update and Remove
' methods to feed rows, and finally Terminate, which saves layout and sort settings and releases
' the tables. Button and menu clicks do not change any data themselves; they raise events that
' carry the selected row's key fields to the host.
Imports C1.Win.C1TrueDBGrid
Imports OTUtility2008
Imports AlbeTix
Imports OTBrokerageUtility2008

Friend Class ctlOpenPositions

    ''' <summary>
    ''' OnOpenPosition passes the current account name from ChangeAccount, with bHistorical always
    ''' False from this control.
    ''' </summary>
    Friend Event OnOpenPosition(ByVal sAccountName As String, ByVal bHistorical As Boolean)
    Friend Event OnEditPosition(ByVal oPosition As IPosition, ByVal bHistorical As Boolean)
    ''' <summary>
    ''' Carries the five key fields of the selected row, which together name exactly one row in the
    ''' positions table.
    ''' </summary>
    Friend Event OnClosePosition(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
    Friend Event OnCloseAllPositions()
    ''' <summary>
    ''' Raised with the account chosen through ChangeAccount, not the account of the selected row.
    ''' </summary>
    Friend Event OnCloseAllPositionsByAcct(ByVal sAccountName As String)

    Friend Event OnPositionUpdated(ByVal oPosition As IPosition, ByVal bHistorical As Boolean)
    Friend Event OnPositionRemoved(ByVal oPosition As IPosition, ByVal bHistorical As Boolean, ByVal bConfirm As Boolean)

    ''' <summary>
    ''' INI keys under which the sort strings of the two views are read in Initialize and written
    ''' back in Terminate.
    ''' </summary>
    Private Const INI_SECTION_SETTINGS As String = "OpenPositions Control Settings"
    Private Const INI_ITEM_OPEN_POSITIONS_SORT As String = "Open Positions Sort"
    Private Const INI_ITEM_OPEN_TRANSACTIONS_SORT As String = "Open Positions Transactions Sort"
    Private Const POSITIONS_TABLE As String = "Positions"
    Private Const TRANSACTIONS_TABLE As String = "Transactions"

    ''' <summary>
    ''' Declared WithEvents so that the SelectionChanged handler below can react to the wrapper's
    ''' selection changes.
    ''' </summary>
    Private WithEvents moGridPositions As CGrid
    Private WithEvents moGridTransactions As CGrid
    ''' <summary>
    ''' Holds every position row for every account; mdvPositions narrows it to the account set in
    ''' ChangeAccount.
    ''' </summary>
    Private mdtPositions As DataTable
    Private mdvPositions As DataView
    ''' <summary>
    ''' Holds every transaction row for every position; mdvTransactions is narrowed to the selected
    ''' position in moGridPositions_SelectionChanged.
    ''' </summary>
    Private mdtTransactions As DataTable
    Private mdvTransactions As DataView
    Private moCustomSort As CCustomSort
    ''' <summary>
    ''' Empty until ChangeAccount runs; it is used as the account for the open and
    ''' close-all-by-account events.
    ''' </summary>
    Private msAccountName As String
    ''' <summary>
    ''' When True, the open and edit commands are hidden or disabled, while closing a position stays
    ''' available.
    ''' </summary>
    Private mbVirtualBroker As Boolean

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Each caption and the tooltip go through TL before they are shown.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        cmdOpenPosition.Text = TL("&Open Position")
        cmdEditPosition.Text = TL("&Edit Position")
        cmdClosePosition.Text = TL("&Close Position")
        ttMain.SetToolTip(tdbOpenPositions, TL("Open Positions"))
    End Sub

    ''' <summary>
    ''' Keeps the edit and close buttons in step with the selection, and points the child
    ''' transactions grid at the selected position.
    ''' </summary>
    Private Sub moGridPositions_SelectionChanged() Handles moGridPositions.SelectionChanged
        Dim sOutput As String = String.Empty
        Try
            ' Edit needs a selected row and a non-virtual broker; close needs only a selected row.
            cmdEditPosition.Enabled = Not (tdbOpenPositions.SelectedRows.Count = 0) And Not mbVirtualBroker
            cmdClosePosition.Enabled = Not (tdbOpenPositions.SelectedRows.Count = 0)

            Dim nIndex As Integer
            If tdbOpenPositions.SelectedRows.Count > 0 Then
                nIndex = tdbOpenPositions.SelectedRows(0)

                ' The selected row number is checked against the view, because filtering or
                ' deleting rows can leave it beyond the current Count.
                If nIndex >= 0 And nIndex < mdvPositions.Count Then
                    With mdvPositions(nIndex)
                        ' The filter uses the same five key columns as the positions primary key.
                        ' For example, account Main, symbol ABC, country US, exchange X and type 1
                        ' give "[Account Name] = 'Main' AND [Symbol] = 'ABC' AND [Country] = 'US'
                        ' AND [Exchange] = 'X' AND [SymbolType] = 1". RemoveOpenPosition builds
                        ' the same text so it can compare against this filter.
                        mdvTransactions.RowFilter = "[Account Name] = '" & SQLFixup(.Item("Account Name")) & "' AND " & _
                                        "[Symbol] = '" & SQLFixup(.Item("Symbol")) & "' AND " & _
                                        "[Country] = '" & SQLFixup(.Item("Country")) & "' AND " & _
                                        "[Exchange] = '" & SQLFixup(.Item("Exchange")) & "' AND " & _
                                        "[SymbolType] = " & CInt(.Item("SymbolType"))
                    End With
                End If
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sOutput)
            ' Exceptions are caught only when FilterNativeException returns True in the When
            ' clause; sOutput is then appended to the logged stack under the native-exception
            ' heading. Every handler in this control uses this same pattern.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOutput, True)
        End Try
    End Sub

    ''' <summary>
    ''' A right-click builds the context menu from the current state before showing it, so items
    ''' appear only when they can act.
    ''' </summary>
    Private Sub tdbOpenPositions_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tdbOpenPositions.MouseUp
        Dim sOutput As String = String.Empty
        Try
            If e.Button = MouseButtons.Right Then
                mnuPositionsOpen.Visible = Not mbVirtualBroker
                mnuPositionsClose.Visible = (tdbOpenPositions.SelectedRows.Count > 0)
                mnuPositionsEdit.Visible = (tdbOpenPositions.SelectedRows.Count > 0) And Not mbVirtualBroker
                ' The separator and close-all-by-account items depend on whether the filtered
                ' account view has any rows, not on the selection.
                mnuSeparator.Visible = (mdvPositions.Count <> 0)
                mnuPositionsCloseAllByAcct.Visible = (mdvPositions.Count <> 0)

                ' The menu opens at the click point, in grid coordinates.
                mnuPositions.Show(tdbOpenPositions, New Point(e.X, e.Y))
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sOutput)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOutput, True)
        End Try
    End Sub

    ''' <summary>
    ''' A header click re-sorts the positions view by the clicked column and then feeds the
    ''' resulting sort back to all display columns through SetSort.
    ''' </summary>
    Private Sub tdbOpenPositions_HeadClick(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.ColEventArgs) Handles tdbOpenPositions.HeadClick
        Dim sOutput As String = String.Empty
        Try
            ' The selection is cleared first, because re-sorting moves rows and the old row number
            ' would then point at a different position.
            moGridPositions.SelectRow(-1)
            mdvPositions.Sort = moCustomSort.GetSort(tdbOpenPositions.Splits(0).DisplayColumns(e.ColIndex))
            moCustomSort.SetSort(tdbOpenPositions.Splits(0).DisplayColumns, mdvPositions.Sort)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sOutput)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOutput, True)
        End Try
    End Sub

    ''' <summary>
    ''' This runs for Entry Date because InitializeGrids sets that column's NumberFormat to
    ''' "FormatText Event".
    ''' </summary>
    Private Sub tdbOpenPositions_FormatText(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.FormatTextEventArgs) Handles tdbOpenPositions.FormatText
        Dim sOutput As String = String.Empty
        Try
            Dim sColumn As String
            Dim nHour As Integer
            Dim datValue As DateTime

            sColumn = e.Column.DataField
            ' Row numbers outside the filtered view are ignored, so the view indexer below is
            ' never called out of range.
            If e.Row < 0 Or e.Row >= mdvPositions.Count Then Return

            If StrComp(sColumn, "Entry Date", CompareMethod.Text) = 0 Then
                datValue = mdvPositions(e.Row).Item(sColumn)

                ' An entry date at or before the cutoff literal is shown as the translated word
                ' Pending instead of a date.
                If datValue <= #1/1/1970# Then
                    e.Value = TL("Pending")
                Else
                    nHour = Hour(datValue)
                    ' A time of exactly 00:00:00 is replaced by the Date part alone; any other
                    ' time keeps the full value.
                    If (nHour.CompareTo(0) = 0) And (Minute(datValue).CompareTo(0) = 0) And (Second(datValue).CompareTo(0) = 0) Then
                        e.Value = datValue.Date
                    End If
                End If
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sOutput)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOutput, True)
        End Try
    End Sub

    ''' <summary>
    ''' This fires only for Open P/L, the one positions column with FetchStyle turned on in
    ''' InitializeGrids.
    ''' </summary>
    Private Sub tdbOpenPositions_FetchCellStyle(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.FetchCellStyleEventArgs) Handles tdbOpenPositions.FetchCellStyle
        Dim sOutput As String = String.Empty
        Try
            Dim sField As String
            Dim dAmount As Double

            sField = e.Column.DataColumn.DataField
            If e.Row < 0 Or e.Row >= mdvPositions.Count Then Return

            If sField.CompareTo("Open P/L") = 0 Then
                dAmount = mdvPositions(e.Row).Item(sField)

                ' A band of 0.01 either side of zero stays black. For example, 0.005 and -0.01 are
                ' black, 0.02 is green and -0.5 is red.
                If dAmount > 0.01 Then
                    e.CellStyle.ForeColor = Color.Green
                ElseIf dAmount < -0.01 Then
                    e.CellStyle.ForeColor = Color.Red
                Else
                    e.CellStyle.ForeColor = Color.Black
                End If
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sOutput)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOutput, True)
        End Try
    End Sub

    ''' <summary>
    ''' Order Action and Order Type are stored as Int16 codes and shown as text through COrderUtils;
    ''' Transaction Date gets the same midnight rule as Entry Date, but without the Pending case.
    ''' </summary>
    Private Sub tdbOPTransactions_FormatText(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.FormatTextEventArgs) Handles tdbOPTransactions.FormatText
        Dim sOutput As String = String.Empty
        Try
            Dim sColumn As String
            Dim nHour As Integer
            Dim datValue As DateTime
            Dim tOrderAction As IOrder.enuOrderAction
            Dim tOrderType As IOrder.enuOrderType

            sColumn = e.Column.DataField
            If e.Row < 0 Or e.Row >= mdvTransactions.Count Then Return

            If StrComp(sColumn, "Order Action", CompareMethod.Text) = 0 Then
                tOrderAction = CInt(mdvTransactions(e.Row).Item(sColumn))
                e.Value = COrderUtils.OrderActionToString(tOrderAction)
            ElseIf StrComp(sColumn, "Order Type", CompareMethod.Text) = 0 Then
                tOrderType = CInt(mdvTransactions(e.Row).Item(sColumn))
                e.Value = COrderUtils.OrderTypeToString(tOrderType)
            ElseIf StrComp(sColumn, "Transaction Date", CompareMethod.Text) = 0 Then
                datValue = mdvTransactions(e.Row).Item(sColumn)

                nHour = Hour(datValue)
                If (nHour.CompareTo(0) = 0) And (Minute(datValue).CompareTo(0) = 0) And (Second(datValue).CompareTo(0) = 0) Then
                    e.Value = datValue.Date
                End If
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sOutput)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOutput, True)
        End Try
    End Sub

    Private Sub tdbOPTransactions_FetchCellStyle(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.FetchCellStyleEventArgs) Handles tdbOPTransactions.FetchCellStyle
        Dim sOutput As String = String.Empty
        Try
            Dim sField As String
            Dim dAmount As Double

            sField = e.Column.DataColumn.DataField
            If e.Row < 0 Or e.Row >= mdvTransactions.Count Then Return

            ' Both sides are upper-cased, so the column name matches regardless of case.
            If sField.ToUpper().CompareTo("Transaction Amount".ToUpper()) = 0 Then
                dAmount = mdvTransactions(e.Row).Item(sField)

                ' Unlike Open P/L, there is no tolerance band here: only an amount of exactly zero
                ' is black.
                If dAmount > 0 Then
                    e.CellStyle.ForeColor = Color.Green
                ElseIf dAmount < 0 Then
                    e.CellStyle.ForeColor = Color.Red
                Else
                    e.CellStyle.ForeColor = Color.Black
                End If
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sOutput)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOutput, True)
        End Try
    End Sub

    ''' <summary>
    ''' The child grid's height is made to fit its rows whenever its binding context changes.
    ''' </summary>
    Private Sub tdbOPTransactions_BindingContextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tdbOPTransactions.BindingContextChanged
        Dim sOutput As String = String.Empty
        Try
            ' Height is the caption height, plus rows times (row height + 2), plus the scroll bar
            ' height, plus 8. For example, caption 20, 3 rows of height 18 and a scroll bar of 17
            ' give 20 + 60 + 17 + 8 = 105.
            tdbOPTransactions.Height = (tdbOPTransactions.CaptionHeight + tdbOPTransactions.Splits(0).Rows.Count _
                        * (tdbOPTransactions.RowHeight + 2) + tdbOPTransactions.Splits.Item(0).HScrollBar.Height + 8)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sOutput)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOutput, True)
        End Try
    End Sub

    ''' <summary>
    ''' The button and the context-menu item share this handler.
    ''' </summary>
    Private Sub cmdOpenPosition_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOpenPosition.Click, mnuPositionsOpen.Click
        Dim sOutput As String = String.Empty
        Try
            RaiseEvent OnOpenPosition(msAccountName, False)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sOutput)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOutput, True)
        End Try
    End Sub

    Private Sub cmdEditPosition_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdEditPosition.Click, mnuPositionsEdit.Click
        Dim sOutput As String = String.Empty
        Try
            Dim frmNewPos As New frmNewPosition
            Dim nIndex As Integer

            ' HasSelectedPosition guards nIndex, so the view indexer below cannot go out of range.
            If HasSelectedPosition() Then
                nIndex = tdbOpenPositions.SelectedRows(0)

                ' Only the key fields, entry date and entry price are copied from the row; the
                ' other properties keep whatever a new CPosition starts with.
                Dim oPosition As IPosition = New CPosition
                oPosition.Symbol = CStr(mdvPositions(nIndex).Item("Symbol"))
                oPosition.Country = CStr(mdvPositions(nIndex).Item("Country"))
                oPosition.Exchange = CStr(mdvPositions(nIndex).Item("Exchange"))
                oPosition.SymbolType = CInt(mdvPositions(nIndex).Item("SymbolType"))
                oPosition.AccountName = CStr(mdvPositions(nIndex).Item("Account Name"))
                oPosition.EntryDate = CDate(mdvPositions(nIndex).Item("Entry Date"))
                oPosition.EntryPrice = CDbl(mdvPositions(nIndex).Item("Entry Price"))

                RaiseEvent OnEditPosition(oPosition, False)
            Else
                MsgBox(TL("Select a position to edit."), MsgBoxStyle.Information, TL("Edit Position"))
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sOutput)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOutput, True)
        End Try
    End Sub

    ''' <summary>
    ''' The button and the menu item share this handler; it passes the selected row's key so the
    ''' host can close that one position.
    ''' </summary>
    Private Sub cmdClosePosition_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdClosePosition.Click, mnuPositionsClose.Click
        Dim sOutput As String = String.Empty
        Try
            Dim nIndex As Integer
            Dim tSymbolType As enuSymbolType
            Dim sSymbol As String
            Dim sAccountName As String
            Dim sCountry As String
            Dim sExchange As String

            If HasSelectedPosition() Then
                nIndex = tdbOpenPositions.SelectedRows(0)

                sSymbol = CStr(mdvPositions(nIndex).Item("Symbol"))
                sAccountName = CStr(mdvPositions(nIndex).Item("Account Name"))
                sCountry = CStr(mdvPositions(nIndex).Item("Country"))
                sExchange = CStr(mdvPositions(nIndex).Item("Exchange"))
                ' SymbolType is stored as Int16 and is widened to Integer before it is assigned to
                ' the enum.
                tSymbolType = CInt(mdvPositions(nIndex).Item("SymbolType"))

                RaiseEvent OnClosePosition(sAccountName, sSymbol, sCountry, sExchange, tSymbolType)
            Else
                MsgBox(TL("Select a position to close."), MsgBoxStyle.Information, TL("Close Position"))
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sOutput)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOutput, True)
        End Try
    End Sub

    Private Sub mnuPositionsCloseAllByAcct_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPositionsCloseAllByAcct.Click
        Dim sOutput As String = String.Empty
        Try
            RaiseEvent OnCloseAllPositionsByAcct(msAccountName)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sOutput)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOutput, True)
        End Try
    End Sub

    ''' <summary>
    ''' The steps run in a set order: tables, then the views over them, then the saved sorts, then
    ''' the grids bound to those views, and finally the button states. Every other Friend method
    ''' relies on the tables, views and grid wrapper created here, so Initialize must run first.
    ''' </summary>
    Friend Sub Initialize(ByVal oINI As CIni, ByVal bVirtualBroker As Boolean)
        mbVirtualBroker = bVirtualBroker

        ' The tables must exist before the DataViews are built on them.
        InitializeDataTables()
        mdvPositions = New DataView(mdtPositions)
        mdvTransactions = New DataView(mdtTransactions)

        moCustomSort = New CCustomSort
        mdvPositions.Sort = oINI.LoadData(INI_SECTION_SETTINGS, INI_ITEM_OPEN_POSITIONS_SORT, "")
        mdvTransactions.Sort = oINI.LoadData(INI_SECTION_SETTINGS, INI_ITEM_OPEN_TRANSACTIONS_SORT, "")

        ' The sort indicators are pushed to the grid columns so they match the saved view sorts.
        moCustomSort.SetSort(tdbOpenPositions.Splits(0).DisplayColumns, mdvPositions.Sort)
        moCustomSort.SetSort(tdbOPTransactions.Splits(0).DisplayColumns, mdvTransactions.Sort)

        InitializeGrids(oINI)

        ' With no selection yet, edit and close start disabled; open depends only on the broker
        ' type.
        cmdOpenPosition.Enabled = Not mbVirtualBroker
        cmdEditPosition.Enabled = Not (tdbOpenPositions.SelectedRows.Count = 0) And Not mbVirtualBroker
        cmdClosePosition.Enabled = Not (tdbOpenPositions.SelectedRows.Count = 0)
    End Sub

    ''' <summary>
    ''' True when a row is selected that the view still holds; the view shrinks when its rows are
    ''' cleared, so a selected row number can be stale.
    ''' </summary>
    Private Function HasSelectedPosition() As Boolean
        Return tdbOpenPositions.SelectedRows.Count > 0 AndAlso tdbOpenPositions.SelectedRows(0) >= 0 AndAlso tdbOpenPositions.SelectedRows(0) < mdvPositions.Count
    End Function

    ''' <summary>
    ''' Builds both tables with matching key column names, so one filter string can select a
    ''' position and its transactions alike.
    ''' </summary>
    Private Sub InitializeDataTables()
        ' Five slots, indexes 0 through 4, one for each key column.
        Dim adtPrimaryKey(4) As DataColumn

        mdtPositions = New DataTable(POSITIONS_TABLE)
        mdtPositions.Columns.Add("Account Name", Type.GetType("System.String"))
        mdtPositions.Columns.Add("Symbol", Type.GetType("System.String"))
        mdtPositions.Columns.Add("Country", Type.GetType("System.String"))
        mdtPositions.Columns.Add("Exchange", Type.GetType("System.String"))
        ' SymbolType is Int16 in both tables, and the filters compare it with an Integer built by
        ' CInt.
        mdtPositions.Columns.Add("SymbolType", Type.GetType("System.Int16"))
        mdtPositions.Columns.Add("Entry Date", Type.GetType("System.DateTime"))
        mdtPositions.Columns.Add("Long/Short", Type.GetType("System.String"))
        mdtPositions.Columns.Add("Entry Price", Type.GetType("System.Double"))
        mdtPositions.Columns.Add("Quantity", Type.GetType("System.Single"))
        mdtPositions.Columns.Add("Last Price", Type.GetType("System.Double"))
        mdtPositions.Columns.Add("Open P/L", Type.GetType("System.Double"))
        mdtPositions.Columns.Add("Memo", Type.GetType("System.String"))

        adtPrimaryKey(0) = mdtPositions.Columns("Account Name")
        adtPrimaryKey(1) = mdtPositions.Columns("Symbol")
        adtPrimaryKey(2) = mdtPositions.Columns("Country")
        adtPrimaryKey(3) = mdtPositions.Columns("Exchange")
        adtPrimaryKey(4) = mdtPositions.Columns("SymbolType")
        ' With this key a table holds at most one row per position; adding a second row with the
        ' same five values raises a constraint error, which is why AddOpenPosition removes the old
        ' row first.
        mdtPositions.PrimaryKey = adtPrimaryKey

        ' The transactions table has no key, so a position can have many rows; they are tied to it
        ' only by the five shared columns.
        mdtTransactions = New DataTable(TRANSACTIONS_TABLE)
        mdtTransactions.Columns.Add("Account Name", Type.GetType("System.String"))
        mdtTransactions.Columns.Add("Symbol", Type.GetType("System.String"))
        mdtTransactions.Columns.Add("Country", Type.GetType("System.String"))
        mdtTransactions.Columns.Add("Exchange", Type.GetType("System.String"))
        mdtTransactions.Columns.Add("SymbolType", Type.GetType("System.Int16"))
        mdtTransactions.Columns.Add("Entry Date", Type.GetType("System.DateTime"))
        mdtTransactions.Columns.Add("Exit Date", Type.GetType("System.DateTime"))
        mdtTransactions.Columns.Add("Transaction Date", Type.GetType("System.DateTime"))
        mdtTransactions.Columns.Add("Order Action", Type.GetType("System.Int16"))
        mdtTransactions.Columns.Add("Order Type", Type.GetType("System.Int16"))
        mdtTransactions.Columns.Add("Quantity", Type.GetType("System.Single"))
        mdtTransactions.Columns.Add("Price", Type.GetType("System.Single"))
        mdtTransactions.Columns.Add("Commission", Type.GetType("System.Single"))
        mdtTransactions.Columns.Add("Transaction Amount", Type.GetType("System.Double"))
    End Sub

    ''' <summary>
    ''' The grids are prepared and loaded from the INI before the wrappers are created and the
    ''' tables are bound.
    ''' </summary>
    Private Sub InitializeGrids(ByVal oINI As CIni)
        ' Ten positions widths and seven transactions widths are handed to CGrid.LoadGrid together
        ' with the INI.
        Dim anPositionsWidths() As Integer = {130, 130, 70, 130, 100, 100, 100, 100, 100, 100}
        Dim anTransactionsWidths() As Integer = {120, 80, 100, 50, 60, 70, 90}

        CGrid.InitGrid(tdbOpenPositions)
        CGrid.InitGrid(tdbOPTransactions)
        CGrid.LoadGrid(oINI, tdbOpenPositions, anPositionsWidths)
        CGrid.LoadGrid(oINI, tdbOPTransactions, anTransactionsWidths)

        ' Both wrappers allow single selection only.
        moGridPositions = New CGrid(tdbOpenPositions, CGrid.enuMultiSelect.None, True)
        moGridTransactions = New CGrid(tdbOPTransactions, CGrid.enuMultiSelect.None, True)
        moGridPositions.PageOneRow = True
        moGridTransactions.PageOneRow = True
        tdbOpenPositions.MarqueeStyle = MarqueeEnum.NoMarquee
        tdbOPTransactions.MarqueeStyle = MarqueeEnum.NoMarquee
        tdbOpenPositions.AllowColSelect = False
        tdbOPTransactions.AllowColSelect = False

        ' Account Name is hidden because the positions view already holds only one account.
        tdbOpenPositions.Splits(0).DisplayColumns("Account Name").Visible = False

        ' The Symbol width is kept at 72 or more, even when a narrower width came back from
        ' LoadGrid.
        If tdbOpenPositions.Splits(0).DisplayColumns("Symbol").Width < 72 Then
            tdbOpenPositions.Splits(0).DisplayColumns("Symbol").Width = 72
        End If

        ' "FormatText Event" routes these cells through the FormatText handlers above.
        tdbOpenPositions.Splits(0).DisplayColumns("Entry Date").DataColumn.NumberFormat = "FormatText Event"
        tdbOpenPositions.Splits(0).DisplayColumns("Entry Price").DataColumn.NumberFormat = "Currency"
        tdbOpenPositions.Splits(0).DisplayColumns("Last Price").DataColumn.NumberFormat = "Currency"
        tdbOpenPositions.Splits(0).DisplayColumns("Open P/L").DataColumn.NumberFormat = "Currency"

        tdbOPTransactions.Splits(0).DisplayColumns("Order Action").DataColumn.NumberFormat = "FormatText Event"
        tdbOPTransactions.Splits(0).DisplayColumns("Order Type").DataColumn.NumberFormat = "FormatText Event"
        tdbOPTransactions.Splits(0).DisplayColumns("Price").DataColumn.NumberFormat = "Currency"
        tdbOPTransactions.Splits(0).DisplayColumns("Commission").DataColumn.NumberFormat = "Currency"
        tdbOPTransactions.Splits(0).DisplayColumns("Transaction Amount").DataColumn.NumberFormat = "Currency"

        ' Only these two columns raise FetchCellStyle; row-level style fetching stays off.
        tdbOpenPositions.Splits(0).DisplayColumns("Open P/L").FetchStyle = True
        tdbOPTransactions.Splits(0).DisplayColumns("Transaction Amount").FetchStyle = True
        tdbOpenPositions.FetchRowStyles = False
        tdbOPTransactions.FetchRowStyles = False

        ' The positions grid is bound, given the transactions grid as its child, and then the
        ' child is bound to the transactions view, whose filter follows the selection.
        tdbOpenPositions.SetDataBinding(mdvPositions, "", True)
        tdbOpenPositions.ChildGrid = tdbOPTransactions
        tdbOPTransactions.SetDataBinding(mdvTransactions, "", True)
    End Sub

    ''' <summary>
    ''' Saves layout and sort settings, then drops the tables, views and wrappers. No other member
    ''' may be called afterwards, because they all use these fields.
    ''' </summary>
    Friend Sub Terminate(ByVal oINI As CIni)
        CGrid.SaveGrid(oINI, tdbOpenPositions)
        CGrid.SaveGrid(oINI, tdbOPTransactions)
        ' The sorts are read before the views are disposed below.
        oINI.SaveData(INI_SECTION_SETTINGS, INI_ITEM_OPEN_POSITIONS_SORT, mdvPositions.Sort)
        oINI.SaveData(INI_SECTION_SETTINGS, INI_ITEM_OPEN_TRANSACTIONS_SORT, mdvTransactions.Sort)

        mdtPositions.Dispose()
        mdvPositions.Dispose()
        mdtTransactions.Dispose()
        mdvTransactions.Dispose()
        moCustomSort.Dispose()

        mdtPositions = Nothing
        mdvPositions = Nothing
        mdtTransactions = Nothing
        mdvTransactions = Nothing
        moCustomSort = Nothing

        moGridPositions = Nothing
        moGridTransactions = Nothing
    End Sub

    ''' <summary>
    ''' Bulk load that adds each position row and then each of its transactions. Unlike
    ''' AddOpenPosition, it does not remove existing rows, so a key that is already present raises a
    ''' constraint error and ends the loop partway through.
    ''' </summary>
    Friend Sub AddOpenPositions(ByVal colOpenPositions As IPositionCollection)
        Dim datRow As DataRow
        Dim datTRow As DataRow
        Dim oPosition As IPosition
        Dim tTransaction As IPosition.TypePositionTransaction

        For Each oPosition In colOpenPositions.Positions
            datRow = mdtPositions.NewRow
            datRow("Account Name") = oPosition.AccountName
            datRow("Symbol") = oPosition.Symbol
            datRow("Country") = oPosition.Country
            datRow("Exchange") = oPosition.Exchange
            datRow("SymbolType") = oPosition.SymbolType
            datRow("Entry Date") = oPosition.EntryDate
            ' The direction comes from the sign of the net transaction quantity, while Quantity
            ' below stores the magnitude only.
            datRow("Long/Short") = DeterminePositionDirection(oPosition.Transactions)
            datRow("Entry Price") = oPosition.EntryPrice
            datRow("Quantity") = Math.Abs(oPosition.AggregateQuantity)
            datRow("Last Price") = oPosition.LastPrice
            datRow("Open P/L") = oPosition.CurrentPL
            datRow("Memo") = oPosition.Memo
            mdtPositions.Rows.Add(datRow)
            mdtPositions.AcceptChanges()

            For Each tTransaction In oPosition.Transactions
                datTRow = mdtTransactions.NewRow
                datTRow("Account Name") = oPosition.AccountName
                datTRow("Symbol") = oPosition.Symbol
                datTRow("Country") = oPosition.Country
                datTRow("Exchange") = oPosition.Exchange
                datTRow("SymbolType") = oPosition.SymbolType
                datTRow("Entry Date") = oPosition.EntryDate
                datTRow("Exit Date") = oPosition.ExitDate
                datTRow("Transaction Date") = tTransaction.dTransDate
                datTRow("Order Action") = tTransaction.nOrderAction
                datTRow("Order Type") = tTransaction.nOrderType
                datTRow("Quantity") = Math.Abs(tTransaction.fQuantity)
                datTRow("Price") = tTransaction.dPrice
                datTRow("Commission") = tTransaction.dCommission
                datTRow("Transaction Amount") = tTransaction.dAmount
                mdtTransactions.Rows.Add(datTRow)
                mdtTransactions.AcceptChanges()
            Next
        Next
    End Sub

    ''' <summary>
    ''' Replaces any row with the same key, then rebuilds that position's transactions through
    ''' AddTransactions.
    ''' </summary>
    Friend Sub AddOpenPosition(ByVal oPosition As IPosition)
        Dim datRow As DataRow

        ' Removing first keeps the five-column primary key from rejecting the new row, and also
        ' clears the old transactions and collapses the child grid when needed.
        RemoveOpenPosition(oPosition)

        datRow = mdtPositions.NewRow
        datRow("Account Name") = oPosition.AccountName
        datRow("Symbol") = oPosition.Symbol
        datRow("Country") = oPosition.Country
        datRow("Exchange") = oPosition.Exchange
        datRow("SymbolType") = oPosition.SymbolType
        datRow("Entry Date") = oPosition.EntryDate
        datRow("Long/Short") = DeterminePositionDirection(oPosition.Transactions)
        datRow("Entry Price") = oPosition.EntryPrice
        datRow("Quantity") = Math.Abs(oPosition.AggregateQuantity)
        datRow("Last Price") = oPosition.LastPrice
        datRow("Open P/L") = oPosition.CurrentPL
        datRow("Memo") = oPosition.Memo
        mdtPositions.Rows.Add(datRow)
        mdtPositions.AcceptChanges()

        AddTransactions(oPosition)
    End Sub

    ''' <summary>
    ''' Updates the non-key fields of an existing position in place, then replaces its transactions.
    ''' When no row matches, nothing is added or changed.
    ''' </summary>
    Friend Sub UpdateOpenPosition(ByVal oPosition As IPosition)
        ' A private view is used, so the filters of the displayed views stay untouched.
        Dim dvView As DataView = New DataView(mdtPositions)

        dvView.RowFilter = "[Account Name] = '" & SQLFixup(oPosition.AccountName) & "' AND " & _
                        "[Symbol] = '" & SQLFixup(oPosition.Symbol) & "' AND " & _
                        "[Country] = '" & SQLFixup(oPosition.Country) & "' AND " & _
                        "[Exchange] = '" & SQLFixup(oPosition.Exchange) & "' AND " & _
                        "[SymbolType] = '" & CStr(oPosition.SymbolType) & "'"

        If dvView.Count > 0 Then
            ' Each write goes through the DataRowView, and AcceptChanges then commits the edited
            ' row.
            dvView.Item(0).Item("Entry Date") = oPosition.EntryDate
            dvView.Item(0).Item("Long/Short") = DeterminePositionDirection(oPosition.Transactions)
            dvView.Item(0).Item("Entry Price") = oPosition.EntryPrice
            dvView.Item(0).Item("Quantity") = Math.Abs(oPosition.AggregateQuantity)
            dvView.Item(0).Item("Last Price") = oPosition.LastPrice
            dvView.Item(0).Item("Open P/L") = oPosition.CurrentPL
            dvView.Item(0).Item("Memo") = oPosition.Memo
            mdtPositions.AcceptChanges()

            AddTransactions(oPosition)
        End If
    End Sub

    ''' <summary>
    ''' Deletes the position row and all of its transactions through private views, leaving the
    ''' displayed filters as they are.
    ''' </summary>
    Friend Sub RemoveOpenPosition(ByVal oPosition As IPosition)
        Dim dvPositions As DataView = New DataView(mdtPositions)
        Dim dvTransactions As DataView = New DataView(mdtTransactions)

        dvPositions.RowFilter = "[Account Name] = '" & SQLFixup(oPosition.AccountName) & "' AND " & _
                        "[Symbol] = '" & SQLFixup(oPosition.Symbol) & "' AND " & _
                        "[Country] = '" & SQLFixup(oPosition.Country) & "' AND " & _
                        "[Exchange] = '" & SQLFixup(oPosition.Exchange) & "' AND " & _
                        "[SymbolType] = " & CInt(oPosition.SymbolType)

        ' The same filter text works on both tables because they share the key column names.
        dvTransactions.RowFilter = dvPositions.RowFilter

        ' If the displayed transactions belong to this position, the two filter strings are
        ' identical, and the child grid is collapsed before its rows disappear.
        If dvTransactions.RowFilter.CompareTo(mdvTransactions.RowFilter) = 0 Then
            tdbOpenPositions.CollapseChild()
        End If

        ' A deleted row leaves the view and Count drops, so index 0 is always the next match;
        ' three matches take three passes.
        Do While dvPositions.Count > 0
            dvPositions.Delete(0)
        Loop
        ' AcceptChanges removes the deleted rows from the table for good.
        mdtPositions.AcceptChanges()

        Do While dvTransactions.Count > 0
            dvTransactions.Delete(0)
        Loop
        mdtTransactions.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Deletes every position and transaction row for one account, filtering on Account Name alone;
    ''' the child grid is not collapsed here.
    ''' </summary>
    Friend Sub RemoveByAccount(ByVal sAccountName As String)
        Dim dvPositions As DataView = New DataView(mdtPositions)
        Dim dvTransactions As DataView = New DataView(mdtTransactions)

        dvPositions.RowFilter = "[Account Name] = '" & SQLFixup(sAccountName) & "'"
        dvTransactions.RowFilter = dvPositions.RowFilter

        Do While dvPositions.Count > 0
            dvPositions.Delete(0)
        Loop
        mdtPositions.AcceptChanges()

        Do While dvTransactions.Count > 0
            dvTransactions.Delete(0)
        Loop
        mdtTransactions.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Throws away all transaction rows for the position's key and adds one row per entry in
    ''' oPosition.Transactions, so the result always matches the current list exactly.
    ''' </summary>
    Private Sub AddTransactions(ByVal oPosition As IPosition)
        Dim dvView As DataView = New DataView(mdtTransactions)
        Dim tTransaction As IPosition.TypePositionTransaction
        Dim datRow As DataRow

        dvView.RowFilter = "[Account Name] = '" & SQLFixup(oPosition.AccountName) & "' AND " & _
                        "[Symbol] = '" & SQLFixup(oPosition.Symbol) & "' AND " & _
                        "[Country] = '" & SQLFixup(oPosition.Country) & "' AND " & _
                        "[Exchange] = '" & SQLFixup(oPosition.Exchange) & "' AND " & _
                        "[SymbolType] = '" & CInt(oPosition.SymbolType) & "'"

        Do While dvView.Count > 0
            dvView.Delete(0)
        Loop
        mdtTransactions.AcceptChanges()

        ' The changes are committed once after the loop, not after each row as in
        ' AddOpenPositions.
        For Each tTransaction In oPosition.Transactions
            datRow = mdtTransactions.NewRow
            datRow("Account Name") = oPosition.AccountName
            datRow("Symbol") = oPosition.Symbol
            datRow("Country") = oPosition.Country
            datRow("Exchange") = oPosition.Exchange
            datRow("SymbolType") = oPosition.SymbolType
            datRow("Entry Date") = oPosition.EntryDate
            datRow("Exit Date") = oPosition.ExitDate
            datRow("Transaction Date") = tTransaction.dTransDate
            datRow("Order Action") = tTransaction.nOrderAction
            datRow("Order Type") = tTransaction.nOrderType
            datRow("Quantity") = Math.Abs(tTransaction.fQuantity)
            datRow("Price") = tTransaction.dPrice
            datRow("Commission") = tTransaction.dCommission
            datRow("Transaction Amount") = tTransaction.dAmount
            mdtTransactions.Rows.Add(datRow)
        Next
        mdtTransactions.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Switches the positions view to another account and clears the selection. The transactions
    ''' filter stays as it was until the next selection change.
    ''' </summary>
    Friend Sub ChangeAccount(ByVal oAccount As IAccount)
        msAccountName = oAccount.AccountName
        mdvPositions.RowFilter = "[Account Name] = '" & SQLFixup(msAccountName) & "'"
        moGridPositions.SelectRow(-1)
    End Sub

    ''' <summary>
    ''' Returns an empty string when there are no transactions; otherwise it sums the signed
    ''' quantities. A positive total gives Long, and zero or a negative total gives Short: +100 and
    ''' -40 make 60, so Long, while +50 and -50 make 0, so Short.
    ''' </summary>
    Private Function DeterminePositionDirection(ByVal tTransactions() As IPosition.TypePositionTransaction) As String
        Dim fNetQuantity As Single
        Dim tTransaction As IPosition.TypePositionTransaction

        If tTransactions.Length <= 0 Then Return ""

        For Each tTransaction In tTransactions
            fNetQuantity = fNetQuantity + tTransaction.fQuantity
        Next

        If fNetQuantity > 0 Then
            Return "Long"
        Else
            Return "Short"
        End If
    End Function

End Class
