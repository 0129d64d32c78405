' Stand-in for ComponentOne's C1.Win.C1TrueDBGrid.C1TrueDBGrid control. It shows, edits and
' sorts the bound list (DataTable, DataView, IList) through a DataGridView in virtual mode that
' fills the control (the grid reads and writes the list itself and follows its changes),
' and raises the True DBGrid events the program handles (FetchRowStyle, FetchCellStyle,
' FormatText, BeforeColEdit, BeforeColUpdate, AfterColUpdate, AfterUpdate, HeadClick,
' OwnerDrawCell). Row indexes (Row, Bookmark, SelectedRows, CellText) are positions in the list.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Namespace C1.Win.C1TrueDBGrid

    Public Class C1TrueDBGrid
        Inherits UserControl
        Implements ISupportInitialize

        Private WithEvents moView As GridView
        Private ReadOnly moColumns As C1DataColumnCollection
        Private ReadOnly moSplits As SplitCollection
        Private ReadOnly moSelected As SelectedRowCollection
        Private ReadOnly moRowDivider As New GridLines
        Private ReadOnly moHBar As HBar
        Private ReadOnly moVBar As VBar
        Private ReadOnly moImages As New List(Of Image)
        Private ReadOnly moPrintInfo As New PrintInfo
        Private ReadOnly moPreviewInfo As New PreviewInfo

        Private moDataSource As Object
        Private msDataMember As String = String.Empty
        Private moList As IList
        Private mnRow As Integer
        Private mnCol As Integer
        Private mbSyncing As Boolean
        Private mbInit As Boolean

        Private mnMarquee As MarqueeEnum = MarqueeEnum.DottedCellBorder
        Private mnMultiSelect As MultiSelectEnum = MultiSelectEnum.Simple
        Private mnRowSizing As RowSizingEnum = RowSizingEnum.None
        Private mnFlat As FlatModeEnum = FlatModeEnum.Standard
        Private mbAllowUpdate As Boolean = True
        Private mbAllowSort As Boolean = True
        Private mbExtendRight As Boolean
        Private mbRecordSelectors As Boolean = True

        ' The column and value of an update being checked in BeforeColUpdate.
        Private moPendingColumn As C1DataColumn
        Private moPendingValue As Object
        Private mbUpdated As Boolean
        Private mbRowEdited As Boolean
        Private mbSuspended As Boolean
        Private mnEditedRow As Integer = -1

        Public Event FetchRowStyle As FetchRowStyleEventHandler
        Public Event FetchCellStyle As FetchCellStyleEventHandler
        Public Event FormatText As FormatTextEventHandler
        Public Event BeforeColEdit As BeforeColEditEventHandler
        Public Event BeforeColUpdate As BeforeColUpdateEventHandler
        Public Event AfterColUpdate As ColEventHandler
        Public Event AfterUpdate As EventHandler
        Public Event HeadClick As ColEventHandler
        Public Event OwnerDrawCell As OwnerDrawCellEventHandler

        Public Sub New()
            moView = New GridView
            moColumns = New C1DataColumnCollection(Me)
            moSplits = New SplitCollection(Me)
            moSelected = New SelectedRowCollection(Me)
            moHBar = New HBar(Me)
            moVBar = New VBar(Me)
            moRowDivider.Owner = Me
            With moView
                .Dock = DockStyle.Fill
                .AutoGenerateColumns = False
                .AllowUserToAddRows = False
                .AllowUserToDeleteRows = False
                .AllowUserToResizeRows = False
                .SelectionMode = DataGridViewSelectionMode.FullRowSelect
                .BackgroundColor = SystemColors.Window
                .EditMode = DataGridViewEditMode.EditOnKeystrokeOrF2
                .VirtualMode = True
            End With
            Controls.Add(moView)
        End Sub

#Region "ISupportInitialize"
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            mbInit = True
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            mbInit = False
            StyleChanged()
        End Sub
#End Region

#Region "Properties"
        Public ReadOnly Property Splits() As SplitCollection
            Get
                Return moSplits
            End Get
        End Property

        Public ReadOnly Property Columns() As C1DataColumnCollection
            Get
                Return moColumns
            End Get
        End Property

        Public ReadOnly Property SelectedRows() As SelectedRowCollection
            Get
                Return moSelected
            End Get
        End Property

        Public ReadOnly Property Images() As List(Of Image)
            Get
                Return moImages
            End Get
        End Property

        Public ReadOnly Property PrintInfo() As PrintInfo
            Get
                Return moPrintInfo
            End Get
        End Property

        Public ReadOnly Property PreviewInfo() As PreviewInfo
            Get
                Return moPreviewInfo
            End Get
        End Property

        Public ReadOnly Property RowDivider() As GridLines
            Get
                Return moRowDivider
            End Get
        End Property

        Public ReadOnly Property HScrollBar() As HBar
            Get
                Return moHBar
            End Get
        End Property

        Public ReadOnly Property VScrollBar() As VBar
            Get
                Return moVBar
            End Get
        End Property

        ''' <summary>The saved layout of the designer; the stand-in takes its columns from the data.</summary>
        Public Property PropBag() As String

        Public Property GroupByCaption() As String
        Public Property GroupByAreaVisible() As Boolean
        Public Property AllowArrows() As Boolean = True
        Public Property AllowColSelect() As Boolean = True
        Public Property AllowRowSelect() As Boolean = True
        Public Property AllowFilter() As Boolean = True
        Public Property AllowUpdateOnBlur() As Boolean = True
        Public Property ScrollTips() As Boolean
        Public Property RowSubDividerColor() As Color = SystemColors.ControlDark
        Public Property ExpandColor() As Color = Color.Black
        Public Property CollapseColor() As Color = Color.Black
        Public Property CaptionHeight() As Integer = 17
        Public Property ChildGrid() As C1TrueDBGrid

        ''' <summary>When set, FetchRowStyle is raised for each row drawn.</summary>
        Public Property FetchRowStyles() As Boolean

        Public Property AllowUpdate() As Boolean
            Get
                Return mbAllowUpdate
            End Get
            Set(ByVal value As Boolean)
                mbAllowUpdate = value
                moView.ReadOnly = Not value
                ApplyLocks()
            End Set
        End Property

        Public Property AllowSort() As Boolean
            Get
                Return mbAllowSort
            End Get
            Set(ByVal value As Boolean)
                mbAllowSort = value
            End Set
        End Property

        Public Property AllowColMove() As Boolean
            Get
                Return moView.AllowUserToOrderColumns
            End Get
            Set(ByVal value As Boolean)
                moView.AllowUserToOrderColumns = value
            End Set
        End Property

        Public Property AllowRowSizing() As RowSizingEnum
            Get
                Return mnRowSizing
            End Get
            Set(ByVal value As RowSizingEnum)
                mnRowSizing = value
                moView.AllowUserToResizeRows = (value <> RowSizingEnum.None)
            End Set
        End Property

        Public Property ExtendRightColumn() As Boolean
            Get
                Return mbExtendRight
            End Get
            Set(ByVal value As Boolean)
                mbExtendRight = value
                ApplyExtendRight()
            End Set
        End Property

        Public Property RecordSelectors() As Boolean
            Get
                Return mbRecordSelectors
            End Get
            Set(ByVal value As Boolean)
                mbRecordSelectors = value
                moView.RowHeadersVisible = value
            End Set
        End Property

        Public Property RecordSelectorWidth() As Integer
            Get
                Return moView.RowHeadersWidth
            End Get
            Set(ByVal value As Integer)
                moView.RowHeadersWidth = Math.Max(value, 4)
            End Set
        End Property

        Public Property RowHeight() As Integer
            Get
                Return moView.RowTemplate.Height
            End Get
            Set(ByVal value As Integer)
                If value <= 0 Then Exit Property
                moView.RowTemplate.Height = value
                For Each oRow As DataGridViewRow In moView.Rows
                    oRow.Height = value
                Next
            End Set
        End Property

        Public Property MarqueeStyle() As MarqueeEnum
            Get
                Return mnMarquee
            End Get
            Set(ByVal value As MarqueeEnum)
                mnMarquee = value
                moView.Invalidate()
            End Set
        End Property

        Public Property MultiSelect() As MultiSelectEnum
            Get
                Return mnMultiSelect
            End Get
            Set(ByVal value As MultiSelectEnum)
                mnMultiSelect = value
                moView.MultiSelect = (value <> MultiSelectEnum.None)
            End Set
        End Property

        Public Property FlatStyle() As FlatModeEnum
            Get
                Return mnFlat
            End Get
            Set(ByVal value As FlatModeEnum)
                mnFlat = value
                moView.EnableHeadersVisualStyles = (value = FlatModeEnum.System)
            End Set
        End Property

        Public Shadows Property BorderStyle() As BorderStyle
            Get
                Return moView.BorderStyle
            End Get
            Set(ByVal value As BorderStyle)
                moView.BorderStyle = value
            End Set
        End Property

        ''' <summary>The current row, as a position in the bound list.</summary>
        Public Property Row() As Integer
            Get
                Return mnRow
            End Get
            Set(ByVal value As Integer)
                mnRow = value
                CurrentToView()
            End Set
        End Property

        Public Property Col() As Integer
            Get
                Return mnCol
            End Get
            Set(ByVal value As Integer)
                mnCol = value
                CurrentToView()
            End Set
        End Property

        Public Property Bookmark() As Integer
            Get
                Return mnRow
            End Get
            Set(ByVal value As Integer)
                Row = value
            End Set
        End Property

        ''' <summary>True while the current cell holds an edit not yet written to the list.</summary>
        Public Property DataChanged() As Boolean
            Get
                Return moView.IsCurrentCellDirty
            End Get
            Set(ByVal value As Boolean)
                ' Clearing it drops the edit in progress.
                If Not value AndAlso moView.IsCurrentCellInEditMode Then moView.CancelEdit()
            End Set
        End Property

        Public Property DataSource() As Object
            Get
                Return moDataSource
            End Get
            Set(ByVal value As Object)
                SetDataBinding(value, String.Empty, False)
            End Set
        End Property

        Friend ReadOnly Property RowCount() As Integer
            Get
                If moList Is Nothing Then Return 0
                Return moList.Count
            End Get
        End Property
#End Region

#Region "Binding"
        ''' <summary>Binds the grid to a list; columns come from the list's fields. Columns already
        ''' named for a field keep their settings.</summary>
        Public Sub SetDataBinding(ByVal oDataSource As Object, ByVal sDataMember As String, ByVal bHoldFields As Boolean)
            Dim oOldList As IBindingList = TryCast(moList, IBindingList)
            If oOldList IsNot Nothing Then RemoveHandler oOldList.ListChanged, AddressOf List_ListChanged
            moDataSource = oDataSource
            msDataMember = If(sDataMember, String.Empty)
            moSelected.List.Clear()
            mnRow = 0
            moList = Nothing
            If oDataSource IsNot Nothing Then moList = ListBindingHelper.GetList(oDataSource, msDataMember)
            If moList Is Nothing AndAlso oDataSource IsNot Nothing Then moList = TryCast(ListBindingHelper.GetList(oDataSource), IList)

            Dim oKeep As New List(Of C1DataColumn)
            If oDataSource Is Nothing Then
                ' Unbound, the columns stay (empty) with their settings for the next binding.
                For Each oOld As C1DataColumn In moColumns.List
                    oOld.Descriptor = Nothing
                    oKeep.Add(oOld)
                Next
            Else
                Dim oProps As PropertyDescriptorCollection = ItemProperties()
                For Each oProp As PropertyDescriptor In oProps
                    Dim oColumn As C1DataColumn = Nothing
                    For Each oOld As C1DataColumn In moColumns.List
                        If String.Equals(oOld.DataField, oProp.Name, StringComparison.OrdinalIgnoreCase) Then oColumn = oOld : Exit For
                    Next
                    If oColumn Is Nothing Then oColumn = New C1DataColumn(Me, oProp.Name)
                    oColumn.Descriptor = oProp
                    oKeep.Add(oColumn)
                Next
            End If
            moColumns.List.Clear()
            moColumns.List.AddRange(oKeep)

            Dim oNewList As IBindingList = TryCast(moList, IBindingList)
            If oNewList IsNot Nothing Then AddHandler oNewList.ListChanged, AddressOf List_ListChanged
            mbSyncing = True
            Try
                RebuildViewColumns()
            Finally
                mbSyncing = False
            End Try
            RowsToView()
        End Sub

        ''' <summary>Gives the view one row for each item of the list.</summary>
        Friend Sub RowsToView()
            Dim bOld As Boolean = mbSyncing
            mbSyncing = True
            Try
                ClearViewSelection()
                moView.RowCount = RowCount
                If moView.RowTemplate.Height > 0 Then
                    For Each oRow As DataGridViewRow In moView.Rows
                        oRow.Height = moView.RowTemplate.Height
                    Next
                End If
            Finally
                mbSyncing = bOld
            End Try
            moSelected.List.RemoveAll(Function(n) n >= RowCount)
            If mnRow >= RowCount Then mnRow = Math.Max(RowCount - 1, 0)
            SelectionToView()
            moView.Invalidate()
        End Sub

        Private Sub ClearViewSelection()
            ' Cleared while the rows are still in the view: Mono keeps removed rows selected.
            Try
                If moView.Rows.Count > 0 Then moView.ClearSelection()
            Catch ex As InvalidOperationException
            End Try
        End Sub

        Private Sub List_ListChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs)
            Select Case e.ListChangedType
                Case ListChangedType.ItemChanged
                    If e.NewIndex >= 0 AndAlso e.NewIndex < moView.Rows.Count Then moView.InvalidateRow(e.NewIndex)
                Case ListChangedType.PropertyDescriptorAdded, ListChangedType.PropertyDescriptorChanged, ListChangedType.PropertyDescriptorDeleted
                    SetDataBinding(moDataSource, msDataMember, True)
                Case Else
                    If moView.IsCurrentCellInEditMode Then moView.CancelEdit()
                    RowsToView()
            End Select
        End Sub

        ''' <summary>The fields of the bound list's items.</summary>
        Private Function ItemProperties() As PropertyDescriptorCollection
            Dim oTyped As ITypedList = TryCast(moList, ITypedList)
            If oTyped IsNot Nothing Then Return oTyped.GetItemProperties(Nothing)
            If moList IsNot Nothing AndAlso moList.Count > 0 AndAlso moList(0) IsNot Nothing Then Return TypeDescriptor.GetProperties(moList(0))
            If moList IsNot Nothing Then Return ListBindingHelper.GetListItemProperties(moList)
            Return New PropertyDescriptorCollection(Nothing)
        End Function

        ''' <summary>Makes one view column for each data column, in data order.</summary>
        Friend Sub RebuildViewColumns()
            Dim bOld As Boolean = mbSyncing
            mbSyncing = True
            Try
                ClearViewSelection()
                moView.RowCount = 0
                moView.Columns.Clear()
                For Each oColumn As C1DataColumn In moColumns.List
                    Dim oView As DataGridViewColumn
                    Dim oType As Type = If(oColumn.Descriptor Is Nothing, GetType(String), oColumn.Descriptor.PropertyType)
                    If oType Is GetType(Boolean) OrElse oColumn.ValueItems.Presentation = PresentationEnum.CheckBox Then
                        oView = New DataGridViewCheckBoxColumn
                    Else
                        oView = New DataGridViewTextBoxColumn
                    End If
                    Dim oDisplay As C1DisplayColumn = moSplits(0).DisplayColumns.ForColumn(oColumn)
                    oView.Name = oColumn.DataField
                    If TypeOf oView Is DataGridViewTextBoxColumn Then
                        oView.ValueType = If(Nullable.GetUnderlyingType(oType), oType)
                    End If
                    oView.HeaderText = oColumn.Caption
                    oView.SortMode = DataGridViewColumnSortMode.Programmatic
                    oView.Visible = oDisplay.Visible
                    oView.Width = Math.Max(oDisplay.StoredWidth, 2)
                    oColumn.ViewColumn = oView
                    moView.Columns.Add(oView)
                    oColumn.SortDirection = oColumn.SortDirection
                Next
                ApplyLocks()
                ApplyExtendRight()
            Finally
                mbSyncing = bOld
            End Try
        End Sub

        Private Sub ApplyLocks()
            For Each oColumn As C1DataColumn In moColumns.List
                If oColumn.ViewColumn Is Nothing Then Continue For
                Dim bLocked As Boolean = moSplits(0).DisplayColumns.ForColumn(oColumn).Locked
                oColumn.ViewColumn.ReadOnly = bLocked OrElse Not mbAllowUpdate OrElse
                    (oColumn.Descriptor IsNot Nothing AndAlso oColumn.Descriptor.IsReadOnly)
            Next
        End Sub

        Private Sub ApplyExtendRight()
            Dim oLast As DataGridViewColumn = moView.Columns.GetLastColumn(DataGridViewElementStates.Visible, DataGridViewElementStates.None)
            For Each oView As DataGridViewColumn In moView.Columns
                oView.AutoSizeMode = If(mbExtendRight AndAlso oView Is oLast, DataGridViewAutoSizeColumnMode.Fill, DataGridViewAutoSizeColumnMode.NotSet)
            Next
        End Sub

        Friend Sub ScrollBarsChanged()
            Dim bH As Boolean = moHBar.Style <> ScrollBarStyleEnum.None
            Dim bV As Boolean = moVBar.Style <> ScrollBarStyleEnum.None
            moView.ScrollBars = If(bH AndAlso bV, ScrollBars.Both, If(bH, ScrollBars.Horizontal, If(bV, ScrollBars.Vertical, ScrollBars.None)))
        End Sub

        Friend Sub StyleChanged()
            If mbInit OrElse moView Is Nothing Then Exit Sub
            moView.GridColor = moRowDivider.Color
            moView.CellBorderStyle = If(moRowDivider.Style = LineStyleEnum.None, DataGridViewCellBorderStyle.None, DataGridViewCellBorderStyle.Single)
            moView.Invalidate()
        End Sub

        ''' <summary>Writes what is being edited to the list.</summary>
        Public Sub UpdateData()
            moView.EndEdit()
            RowDone()
        End Sub

        Public Sub RefreshRow()
            If mnRow >= 0 AndAlso mnRow < moView.Rows.Count Then moView.InvalidateRow(mnRow)
        End Sub

        Public Overrides Sub Refresh()
            moView.Invalidate()
            MyBase.Refresh()
        End Sub

        ''' <summary>Stops the grid from following list changes until ResumeBinding.</summary>
        Public Sub SuspendBinding()
            Dim oList As IBindingList = TryCast(moList, IBindingList)
            If oList IsNot Nothing AndAlso Not mbSuspended Then RemoveHandler oList.ListChanged, AddressOf List_ListChanged
            mbSuspended = True
        End Sub

        ''' <summary>Follows the list again and shows it as it now is.</summary>
        Public Sub ResumeBinding()
            Dim oList As IBindingList = TryCast(moList, IBindingList)
            If oList IsNot Nothing AndAlso mbSuspended Then AddHandler oList.ListChanged, AddressOf List_ListChanged
            mbSuspended = False
            RowsToView()
        End Sub

        ''' <summary>The child grid of a hierarchy is not shown by the stand-in, so none is open.</summary>
        Public Sub CollapseChild()
        End Sub

        ''' <summary>The row shown at a client y coordinate, or -1.</summary>
        Public Function RowContaining(ByVal nY As Integer) As Integer
            For Each oRow As DataGridViewRow In moView.Rows
                If Not oRow.Displayed Then Continue For
                Dim oRect As Rectangle = moView.GetRowDisplayRectangle(oRow.Index, False)
                If nY >= oRect.Top AndAlso nY < oRect.Bottom Then Return oRow.Index
            Next
            Return -1
        End Function

        ''' <summary>The bookmark of a shown row; rows are list positions, so the row itself.</summary>
        Public Function RowBookmark(ByVal nRow As Integer) As Integer
            Return nRow
        End Function
#End Region

#Region "Cells"
        Friend Function FindColumn(ByVal sName As String) As C1DataColumn
            For Each oColumn As C1DataColumn In moColumns.List
                If String.Equals(oColumn.Caption, sName, StringComparison.OrdinalIgnoreCase) Then Return oColumn
            Next
            For Each oColumn As C1DataColumn In moColumns.List
                If String.Equals(oColumn.DataField, sName, StringComparison.OrdinalIgnoreCase) Then Return oColumn
            Next
            ' Before any data is bound, a named column is a design-time column that binds later.
            If moDataSource Is Nothing Then
                Dim oNew As New C1DataColumn(Me, sName)
                moColumns.List.Add(oNew)
                Return oNew
            End If
            Throw New ArgumentException("Column not found: " & sName)
        End Function

        Private Function GetItem(ByVal nRow As Integer) As Object
            If moList Is Nothing OrElse nRow < 0 OrElse nRow >= moList.Count Then Throw New ArgumentOutOfRangeException("nRow", nRow, "No such row")
            Return moList(nRow)
        End Function

        Friend Function GetCellValue(ByVal nRow As Integer, ByVal oColumn As C1DataColumn) As Object
            If oColumn.Descriptor Is Nothing Then Return Nothing
            Return oColumn.Descriptor.GetValue(GetItem(nRow))
        End Function

        Friend Sub SetCellValue(ByVal nRow As Integer, ByVal oColumn As C1DataColumn, ByVal oValue As Object)
            If oColumn.Descriptor Is Nothing Then Throw New InvalidOperationException("The column is not bound: " & oColumn.DataField)
            Dim oItem As Object = GetItem(nRow)
            Dim oType As Type = Nullable.GetUnderlyingType(oColumn.Descriptor.PropertyType)
            If oType Is Nothing Then oType = oColumn.Descriptor.PropertyType
            If oValue Is Nothing OrElse (TypeOf oValue Is String AndAlso CStr(oValue).Length = 0 AndAlso oType IsNot GetType(String)) Then
                oValue = DBNull.Value
            ElseIf oType IsNot GetType(Object) AndAlso Not oType.IsInstanceOfType(oValue) AndAlso TypeOf oValue IsNot DBNull Then
                oValue = Convert.ChangeType(oValue, oType, Globalization.CultureInfo.CurrentCulture)
            End If
            If TypeOf oValue Is DBNull AndAlso TypeOf oItem IsNot DataRowView Then oValue = Nothing
            oColumn.Descriptor.SetValue(oItem, oValue)
            Dim oEdit As IEditableObject = TryCast(oItem, IEditableObject)
            If oEdit IsNot Nothing Then oEdit.EndEdit()
            If nRow < moView.Rows.Count Then moView.InvalidateRow(nRow)
        End Sub

        ''' <summary>The text shown for a cell: value items, then the number format, FormatText for
        ''' "FormatText Event".</summary>
        Friend Function FormatCell(ByVal nRow As Integer, ByVal oColumn As C1DataColumn) As String
            Dim oValue As Object = GetCellValue(nRow, oColumn)
            Dim sText As String = Nothing
            If oColumn.ValueItems.TranslateValue(oValue, sText) Then Return sText
            Dim sFormat As String = oColumn.NumberFormat
            If oValue Is Nothing OrElse TypeOf oValue Is DBNull Then
                sText = String.Empty
            ElseIf sFormat.Length = 0 OrElse String.Equals(sFormat, "FormatText Event", StringComparison.OrdinalIgnoreCase) Then
                sText = Convert.ToString(oValue)
            ElseIf TypeOf oValue Is IFormattable Then
                sText = Microsoft.VisualBasic.Strings.Format(oValue, sFormat)
            Else
                sText = Convert.ToString(oValue)
            End If
            If String.Equals(sFormat, "FormatText Event", StringComparison.OrdinalIgnoreCase) Then
                Dim oArgs As New FormatTextEventArgs(nRow, moColumns.IndexOf(oColumn), oColumn, sText)
                RaiseEvent FormatText(Me, oArgs)
                sText = oArgs.Value
            End If
            Return sText
        End Function

        Friend Function GetPending(ByVal oColumn As C1DataColumn, ByRef oValue As Object) As Boolean
            If moPendingColumn Is oColumn Then
                oValue = moPendingValue
                Return True
            End If
            Return False
        End Function

        Friend Function SetPending(ByVal oColumn As C1DataColumn, ByVal oValue As Object) As Boolean
            If moPendingColumn Is oColumn Then
                moPendingValue = oValue
                Return True
            End If
            Return False
        End Function

        Private Function ColumnOf(ByVal nViewCol As Integer) As C1DataColumn
            If nViewCol < 0 OrElse nViewCol >= moView.Columns.Count Then Return Nothing
            Dim oView As DataGridViewColumn = moView.Columns(nViewCol)
            For Each oColumn As C1DataColumn In moColumns.List
                If oColumn.ViewColumn Is oView Then Return oColumn
            Next
            Return Nothing
        End Function

        ''' <summary>The style of a cell: split style, column style, then FetchRowStyle and FetchCellStyle.</summary>
        Private Function CellStyleOf(ByVal nRow As Integer, ByVal oColumn As C1DataColumn) As Style
            Dim oDisplay As C1DisplayColumn = moSplits(0).DisplayColumns.ForColumn(oColumn)
            ' Owned by no grid, so that the handlers' changes do not repaint the grid again.
            Dim oStyle As New Style(oDisplay.Style, Nothing)
            If FetchRowStyles Then RaiseEvent FetchRowStyle(Me, New FetchRowStyleEventArgs(0, nRow, oStyle))
            If oDisplay.FetchStyle Then
                RaiseEvent FetchCellStyle(Me, New FetchCellStyleEventArgs(0, nRow, moColumns.IndexOf(oColumn), oDisplay, oStyle))
            End If
            Return oStyle
        End Function
#End Region

#Region "Selection and current cell"
        ''' <summary>Shows the selected rows in the view.</summary>
        Friend Sub SelectionToView()
            If mbSyncing Then Exit Sub
            mbSyncing = True
            Try
                ClearViewSelection()
                For Each nRow As Integer In moSelected.List
                    If nRow >= 0 AndAlso nRow < moView.Rows.Count Then moView.Rows(nRow).Selected = True
                Next
            Finally
                mbSyncing = False
            End Try
        End Sub

        Private Sub CurrentToView()
            If mbSyncing OrElse mnRow < 0 OrElse mnRow >= moView.Rows.Count Then Exit Sub
            Dim nViewCol As Integer = -1
            If mnCol >= 0 AndAlso mnCol < moColumns.Count AndAlso moColumns(mnCol).ViewColumn IsNot Nothing AndAlso moColumns(mnCol).ViewColumn.Visible Then
                nViewCol = moColumns(mnCol).ViewColumn.Index
            Else
                Dim oFirst As DataGridViewColumn = moView.Columns.GetFirstColumn(DataGridViewElementStates.Visible)
                If oFirst IsNot Nothing Then nViewCol = oFirst.Index
            End If
            If nViewCol < 0 Then Exit Sub
            Try
                mbSyncing = True
                moView.CurrentCell = moView.Rows(mnRow).Cells(nViewCol)
                mbSyncing = False
                SelectionToView()
            Catch ex As InvalidOperationException
                ' Moving the current cell from inside a view event: done once the event is over.
                mbSyncing = False
                If IsHandleCreated Then BeginInvoke(New MethodInvoker(AddressOf CurrentToView))
            Finally
                mbSyncing = False
            End Try
        End Sub

        Private Sub moView_CurrentCellChanged(ByVal sender As Object, ByVal e As EventArgs) Handles moView.CurrentCellChanged
            If mbSyncing OrElse moView.CurrentCell Is Nothing Then Exit Sub
            mnRow = moView.CurrentCell.RowIndex
            If mnRow <> mnEditedRow Then RowDone()
            Dim oColumn As C1DataColumn = ColumnOf(moView.CurrentCell.ColumnIndex)
            If oColumn IsNot Nothing Then mnCol = moColumns.IndexOf(oColumn)
        End Sub

        Private Sub moView_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles moView.SelectionChanged
            If mbSyncing Then Exit Sub
            If moView.UserAction = 0 Then
                ' Not the user's doing (the view selects its current row when shown or refilled):
                ' the rows selected through SelectedRows stay.
                SelectionToView()
                Exit Sub
            End If
            moSelected.List.Clear()
            For Each oRow As DataGridViewRow In moView.SelectedRows
                moSelected.List.Add(oRow.Index)
            Next
            moSelected.List.Sort()
        End Sub

#End Region

#Region "View events"
        Private Sub moView_CellValueNeeded(ByVal sender As Object, ByVal e As DataGridViewCellValueEventArgs) Handles moView.CellValueNeeded
            If e.RowIndex < 0 OrElse e.RowIndex >= RowCount Then Exit Sub
            Dim oColumn As C1DataColumn = ColumnOf(e.ColumnIndex)
            If oColumn Is Nothing Then Exit Sub
            Dim oValue As Object = GetCellValue(e.RowIndex, oColumn)
            If TypeOf oValue Is DBNull Then oValue = Nothing
            e.Value = oValue
        End Sub

        Private Sub moView_CellValuePushed(ByVal sender As Object, ByVal e As DataGridViewCellValueEventArgs) Handles moView.CellValuePushed
            If e.RowIndex < 0 OrElse e.RowIndex >= RowCount Then Exit Sub
            Dim oColumn As C1DataColumn = ColumnOf(e.ColumnIndex)
            If oColumn Is Nothing Then Exit Sub
            SetCellValue(e.RowIndex, oColumn, e.Value)
            ' A value the user edited; the row counts as updated (AfterUpdate) when the user leaves it.
            mbRowEdited = True
            mnEditedRow = e.RowIndex
            If Not mbUpdated Then Exit Sub
            mbUpdated = False
            RaiseEvent AfterColUpdate(Me, New ColEventArgs(moColumns.IndexOf(oColumn), moSplits(0).DisplayColumns.ForColumn(oColumn)))
        End Sub

        Private Sub moView_CellFormatting(ByVal sender As Object, ByVal e As DataGridViewCellFormattingEventArgs) Handles moView.CellFormatting
            If e.RowIndex < 0 OrElse moList Is Nothing OrElse e.RowIndex >= moList.Count Then Exit Sub
            Dim oColumn As C1DataColumn = ColumnOf(e.ColumnIndex)
            If oColumn Is Nothing Then Exit Sub
            CellStyleOf(e.RowIndex, oColumn).ApplyTo(e.CellStyle)
            If TypeOf moView.Columns(e.ColumnIndex) Is DataGridViewCheckBoxColumn Then Exit Sub
            e.Value = FormatCell(e.RowIndex, oColumn)
            e.FormattingApplied = True
        End Sub

        Private Sub moView_CellPainting(ByVal sender As Object, ByVal e As DataGridViewCellPaintingEventArgs) Handles moView.CellPainting
            Dim oColumn As C1DataColumn = ColumnOf(e.ColumnIndex)
            If oColumn Is Nothing Then Exit Sub
            Dim oDisplay As C1DisplayColumn = moSplits(0).DisplayColumns.ForColumn(oColumn)
            If e.RowIndex < 0 Then
                ' Headings take the heading styles; an image (for example a sort arrow) is drawn
                ' right of the caption.
                oDisplay.HeadingStyle.ApplyTo(e.CellStyle)
                Dim oImage As Image = oDisplay.HeadingStyle.ForegroundImage
                If oImage Is Nothing Then Exit Sub
                e.Paint(e.ClipBounds, DataGridViewPaintParts.All)
                Dim nY As Integer = e.CellBounds.Top + (e.CellBounds.Height - oImage.Height) \ 2
                e.Graphics.DrawImage(oImage, e.CellBounds.Right - oImage.Width - 4, nY, oImage.Width, oImage.Height)
                e.Handled = True
                Exit Sub
            End If
            If OwnerDrawCellEvent Is Nothing OrElse moList Is Nothing OrElse e.RowIndex >= moList.Count Then Exit Sub
            Dim oArgs As New OwnerDrawCellEventArgs(e.Graphics, e.CellBounds, 0, e.RowIndex, moColumns.IndexOf(oColumn), oDisplay,
                                                    CellStyleOf(e.RowIndex, oColumn), FormatCell(e.RowIndex, oColumn))
            RaiseEvent OwnerDrawCell(Me, oArgs)
            e.Handled = oArgs.Handled
        End Sub

        Private Sub moView_CellBeginEdit(ByVal sender As Object, ByVal e As DataGridViewCellCancelEventArgs) Handles moView.CellBeginEdit
            Dim oColumn As C1DataColumn = ColumnOf(e.ColumnIndex)
            If oColumn Is Nothing Then Exit Sub
            mnRow = e.RowIndex
            mnCol = moColumns.IndexOf(oColumn)
            Dim oArgs As New BeforeColEditEventArgs(mnCol, moSplits(0).DisplayColumns.ForColumn(oColumn))
            RaiseEvent BeforeColEdit(Me, oArgs)
            e.Cancel = oArgs.Cancel
        End Sub

        ''' <summary>Raises BeforeColUpdate for a new value of the current cell; False when the
        ''' handler cancels. The handler may change the value through the column's Text or Value.</summary>
        Private Function CheckUpdate(ByVal nRow As Integer, ByVal oColumn As C1DataColumn, ByRef oNew As Object) As Boolean
            Dim oArgs As New BeforeColUpdateEventArgs(moColumns.IndexOf(oColumn), moSplits(0).DisplayColumns.ForColumn(oColumn), GetCellValue(nRow, oColumn))
            moPendingColumn = oColumn
            moPendingValue = oNew
            Try
                RaiseEvent BeforeColUpdate(Me, oArgs)
                oNew = moPendingValue
            Finally
                moPendingColumn = Nothing
            End Try
            Return Not oArgs.Cancel
        End Function

        Private Sub moView_CellValidating(ByVal sender As Object, ByVal e As DataGridViewCellValidatingEventArgs) Handles moView.CellValidating
            ' Edited text that differs from the cell's is about to be written: BeforeColUpdate may
            ' change or refuse it.
            ' A check box was checked when it was clicked (Mono validates it again as it commits).
            If e.ColumnIndex >= 0 AndAlso TypeOf moView.Columns(e.ColumnIndex) Is DataGridViewCheckBoxColumn Then Exit Sub
            mbUpdated = False
            If Not moView.IsCurrentCellInEditMode Then Exit Sub
            Dim oColumn As C1DataColumn = ColumnOf(e.ColumnIndex)
            If oColumn Is Nothing OrElse e.RowIndex < 0 OrElse e.RowIndex >= RowCount Then Exit Sub
            If String.Equals(Convert.ToString(e.FormattedValue), FormatCell(e.RowIndex, oColumn)) Then Exit Sub
            Dim oNew As Object = e.FormattedValue
            If Not CheckUpdate(e.RowIndex, oColumn, oNew) Then
                ' The update is dropped and the cell keeps its old value.
                moView.CancelEdit()
                Exit Sub
            End If
            If Not Object.Equals(oNew, e.FormattedValue) AndAlso moView.EditingControl IsNot Nothing Then
                moView.EditingControl.Text = Convert.ToString(oNew)
            End If
            mbUpdated = True
        End Sub

        Private Sub moView_CurrentCellDirtyStateChanged(ByVal sender As Object, ByVal e As EventArgs) Handles moView.CurrentCellDirtyStateChanged
            If moView.IsCurrentCellDirty Then CommitCheckBox()
        End Sub

        ''' <summary>Mono's grid marks no cell dirty when a check box is clicked: the click itself writes it.
        ''' Mono's check box also flips what it shows when BeforeColEdit refused the edit (the handler sets
        ''' the value itself): it shows its value again.</summary>
        Private Sub moView_CellContentClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles moView.CellContentClick
            If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 AndAlso Not moView.IsCurrentCellInEditMode AndAlso TypeOf moView(e.ColumnIndex, e.RowIndex) Is DataGridViewCheckBoxCell Then
                DirectCast(moView(e.ColumnIndex, e.RowIndex), IDataGridViewEditingCell).EditingCellValueChanged = False
                moView.InvalidateCell(e.ColumnIndex, e.RowIndex)
            End If
            Dim oCell As DataGridViewCell = moView.CurrentCell
            If oCell Is Nothing OrElse oCell.RowIndex <> e.RowIndex OrElse oCell.ColumnIndex <> e.ColumnIndex OrElse Not moView.IsCurrentCellInEditMode Then Exit Sub
            If Not Object.Equals(oCell.EditedFormattedValue, oCell.FormattedValue) Then CommitCheckBox()
        End Sub

        ''' <summary>A check box is written as soon as it is clicked, as the True DBGrid does.</summary>
        Private Sub CommitCheckBox()
            If TypeOf moView.CurrentCell IsNot DataGridViewCheckBoxCell Then Exit Sub
            Dim oCell As DataGridViewCell = moView.CurrentCell
            Dim oColumn As C1DataColumn = ColumnOf(oCell.ColumnIndex)
            If oColumn Is Nothing OrElse oCell.RowIndex >= RowCount Then Exit Sub
            Dim oNew As Object = oCell.EditedFormattedValue
            If Not CheckUpdate(oCell.RowIndex, oColumn, oNew) Then
                moView.CancelEdit()
                moView.RefreshEdit()
                Exit Sub
            End If
            mbUpdated = True
            moView.CommitEdit(DataGridViewDataErrorContexts.Commit)
            If Not Object.Equals(oNew, oCell.EditedFormattedValue) Then SetCellValue(oCell.RowIndex, oColumn, oNew)
        End Sub

        ''' <summary>Raises AfterUpdate for an edited row (its values are already in the list), once
        ''' the user has left the row or UpdateData is called.</summary>
        Private Sub RowDone()
            If Not mbRowEdited Then Exit Sub
            mbRowEdited = False
            RaiseEvent AfterUpdate(Me, EventArgs.Empty)
        End Sub

        Private Sub moView_CellEndEdit(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles moView.CellEndEdit
            mbUpdated = False
        End Sub

        Private Sub moView_DataError(ByVal sender As Object, ByVal e As DataGridViewDataErrorEventArgs) Handles moView.DataError
            ' A value the column cannot hold is refused; the old value stays.
            e.ThrowException = False
            e.Cancel = False
            moView.CancelEdit()
        End Sub

        Private Sub moView_ColumnHeaderMouseClick(ByVal sender As Object, ByVal e As DataGridViewCellMouseEventArgs) Handles moView.ColumnHeaderMouseClick
            Dim oColumn As C1DataColumn = ColumnOf(e.ColumnIndex)
            If oColumn Is Nothing Then Exit Sub
            If HeadClickEvent IsNot Nothing Then
                RaiseEvent HeadClick(Me, New ColEventArgs(moColumns.IndexOf(oColumn), moSplits(0).DisplayColumns.ForColumn(oColumn)))
            ElseIf mbAllowSort AndAlso oColumn.Descriptor IsNot Nothing Then
                Dim oList As IBindingList = TryCast(moList, IBindingList)
                If oList Is Nothing OrElse Not oList.SupportsSorting Then Exit Sub
                Dim bDown As Boolean = (oColumn.SortDirection = SortDirEnum.Ascending)
                oList.ApplySort(oColumn.Descriptor, If(bDown, ListSortDirection.Descending, ListSortDirection.Ascending))
                For Each oOther As C1DataColumn In moColumns.List
                    oOther.SortDirection = SortDirEnum.None
                Next
                oColumn.SortDirection = If(bDown, SortDirEnum.Descending, SortDirEnum.Ascending)
            End If
        End Sub

        ' Mouse and key events of the view are the grid's own.
        Private Sub moView_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles moView.MouseDown
            OnMouseDown(e)
        End Sub

        Private Sub moView_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles moView.MouseUp
            OnMouseUp(e)
        End Sub

        Private Sub moView_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles moView.MouseMove
            OnMouseMove(e)
        End Sub

        Private Sub moView_Click(ByVal sender As Object, ByVal e As EventArgs) Handles moView.Click
            OnClick(e)
        End Sub

        Private Sub moView_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles moView.DoubleClick
            OnDoubleClick(e)
        End Sub

        Private Sub moView_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles moView.KeyDown
            If Not AllowArrows AndAlso (e.KeyCode = Keys.Left OrElse e.KeyCode = Keys.Right) Then e.Handled = True
            OnKeyDown(e)
        End Sub

        Private Sub moView_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles moView.KeyUp
            OnKeyUp(e)
        End Sub

        Private Sub moView_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles moView.KeyPress
            OnKeyPress(e)
        End Sub

        Protected Overrides Sub OnContextMenuChanged(ByVal e As EventArgs)
            moView.ContextMenu = ContextMenu
            MyBase.OnContextMenuChanged(e)
        End Sub

        Protected Overrides Sub OnFontChanged(ByVal e As EventArgs)
            moView.Font = Font
            MyBase.OnFontChanged(e)
        End Sub

        Protected Overrides Sub OnBackColorChanged(ByVal e As EventArgs)
            If Not BackColor.IsEmpty AndAlso BackColor.A = 255 Then moView.BackgroundColor = BackColor
            MyBase.OnBackColorChanged(e)
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                ' The view is emptied row by row first: Mono's DataGridView fails on disposal when a
                ' removed row is still selected.
                SetDataBinding(Nothing, String.Empty, False)
                Try
                    moView.CurrentCell = Nothing
                Catch ex As InvalidOperationException
                End Try
                ClearViewSelection()
                moView.Columns.Clear()
            End If
            MyBase.Dispose(disposing)
        End Sub

        Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
            MyBase.OnGotFocus(e)
            moView.Focus()
        End Sub
#End Region

    End Class

    ''' <summary>The view under the grid; it tells when a change comes from the user's mouse or keys.</summary>
    Friend Class GridView
        Inherits DataGridView

        Friend UserAction As Integer

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            UserAction += 1
            Try
                MyBase.OnMouseDown(e)
            Finally
                UserAction -= 1
            End Try
        End Sub

        Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
            UserAction += 1
            Try
                MyBase.OnKeyDown(e)
            Finally
                UserAction -= 1
            End Try
        End Sub

        Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean
            UserAction += 1
            Try
                Return MyBase.ProcessDialogKey(keyData)
            Finally
                UserAction -= 1
            End Try
        End Function

        Protected Overrides Function ProcessDataGridViewKey(ByVal e As KeyEventArgs) As Boolean
            UserAction += 1
            Try
                Return MyBase.ProcessDataGridViewKey(e)
            Finally
                UserAction -= 1
            End Try
        End Function
    End Class

End Namespace
