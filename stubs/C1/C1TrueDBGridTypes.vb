' Stand-in for ComponentOne True DBGrid (C1.Win.C1TrueDBGrid): the enums, styles, columns,
' collections and event argument types that the program's grids use. The control itself is in
' C1TrueDBGrid.vb; it shows and edits its data through a DataGridView.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Namespace C1.Win.C1TrueDBGrid

    ''' <summary>
    ''' Imitates the enums, styles, columns, collections and event-argument types of ComponentOne
    ''' True DBGrid, and wires each of them back to the C1TrueDBGrid control that owns them. A Style
    ''' value that is left unset falls back to its parent: a display column's style falls back to
    ''' the split's style, and a font falls back in the end to the grid's font. Each style setter
    ''' calls the grid's StyleChanged. Column, display-column and scroll-bar setters copy their
    ''' value onto the DataGridViewColumn they hold, or call back into the grid. A column's Value
    ''' and Text read any pending value from the grid before reading the current row.
    ''' </summary>
    Public Enum MarqueeEnum
        DottedCellBorder
        SolidCellBorder
        HighlightCell
        HighlightRow
        HighlightRowRaiseCell
        NoMarquee
        FloatingEditor
        DottedRowBorder
    End Enum

    Public Enum MultiSelectEnum
        None
        Simple
        Extended
    End Enum

    Public Enum RowSizingEnum
        None
        AllRows
        IndividualRows
    End Enum

    Public Enum FlatModeEnum
        Standard
        Flat
        Popup
        System
        Off
    End Enum

    Public Enum SortDirEnum
        None
        Ascending
        Descending
    End Enum

    Public Enum ScrollBarStyleEnum
        None
        Always
        Automatic
    End Enum

    Public Enum PresentationEnum
        Normal
        RadioButton
        ComboBox
        SortedComboBox
        CheckBox
    End Enum

    Public Enum LineStyleEnum
        None
        [Single]
        [Double]
        Raised
        Inset
    End Enum

    Public Enum ForeGroundPicturePositionEnum
        LeftOfText
        RightOfText
        Near
        Far
        Center
        TopOfText
        BottomOfText
        PictureOnly
        TextOnly
    End Enum

    Public Enum AlignHorzEnum
        General
        Near
        Center
        Far
        Justify
    End Enum

    ''' <summary>Appearance of cells. Unset values come from the parent style.</summary>
    Public Class Style
        Private moParent As Style
        Private mcBackColor As Color = Color.Empty
        Private mcForeColor As Color = Color.Empty
        Private moFont As Font
        Private mnAlign As AlignHorzEnum = AlignHorzEnum.General
        Private moImage As Image
        Private mnImagePos As ForeGroundPicturePositionEnum = ForeGroundPicturePositionEnum.LeftOfText
        Friend Owner As C1TrueDBGrid

        Public Sub New()
        End Sub

        Friend Sub New(ByVal oParent As Style, ByVal oOwner As C1TrueDBGrid)
            moParent = oParent
            Owner = oOwner
        End Sub

        Public Property BackColor() As Color
            Get
                If Not mcBackColor.IsEmpty Then Return mcBackColor
                If moParent IsNot Nothing Then Return moParent.BackColor
                Return Color.Empty
            End Get
            Set(ByVal value As Color)
                mcBackColor = value
                Changed()
            End Set
        End Property

        Public Property ForeColor() As Color
            Get
                If Not mcForeColor.IsEmpty Then Return mcForeColor
                If moParent IsNot Nothing Then Return moParent.ForeColor
                Return Color.Empty
            End Get
            Set(ByVal value As Color)
                mcForeColor = value
                Changed()
            End Set
        End Property

        ''' <summary>Drops this style's own text colour, so that the parent's shows again.</summary>
        Public Sub ResetForeColor()
            mcForeColor = Color.Empty
            Changed()
        End Sub

        Public Property Font() As Font
            Get
                If moFont IsNot Nothing Then Return moFont
                If moParent IsNot Nothing Then Return moParent.Font
                If Owner IsNot Nothing Then Return Owner.Font
                Return Control.DefaultFont
            End Get
            Set(ByVal value As Font)
                moFont = value
                Changed()
            End Set
        End Property

        Public Property HorizontalAlignment() As AlignHorzEnum
            Get
                If mnAlign = AlignHorzEnum.General AndAlso moParent IsNot Nothing Then Return moParent.HorizontalAlignment
                Return mnAlign
            End Get
            Set(ByVal value As AlignHorzEnum)
                mnAlign = value
                Changed()
            End Set
        End Property

        Public Property ForegroundImage() As Image
            Get
                Return moImage
            End Get
            Set(ByVal value As Image)
                moImage = value
                Changed()
            End Set
        End Property

        Public Property ForeGroundPicturePosition() As ForeGroundPicturePositionEnum
            Get
                Return mnImagePos
            End Get
            Set(ByVal value As ForeGroundPicturePositionEnum)
                mnImagePos = value
                Changed()
            End Set
        End Property

        Private Sub Changed()
            If Owner IsNot Nothing Then Owner.StyleChanged()
        End Sub

        ''' <summary>Copies the values set on this style (not inherited ones) onto a cell style.</summary>
        Friend Sub ApplyTo(ByVal oCell As DataGridViewCellStyle)
            If Not BackColor.IsEmpty Then oCell.BackColor = BackColor
            If Not ForeColor.IsEmpty Then oCell.ForeColor = ForeColor
            If moFont IsNot Nothing OrElse (moParent IsNot Nothing AndAlso moParent.HasFont) Then oCell.Font = Font
            Select Case HorizontalAlignment
                Case AlignHorzEnum.Near
                    oCell.Alignment = DataGridViewContentAlignment.MiddleLeft
                Case AlignHorzEnum.Center
                    oCell.Alignment = DataGridViewContentAlignment.MiddleCenter
                Case AlignHorzEnum.Far
                    oCell.Alignment = DataGridViewContentAlignment.MiddleRight
            End Select
        End Sub

        Friend ReadOnly Property HasFont() As Boolean
            Get
                Return moFont IsNot Nothing OrElse (moParent IsNot Nothing AndAlso moParent.HasFont)
            End Get
        End Property
    End Class

    ''' <summary>The line drawn between rows.</summary>
    Public Class GridLines
        Private mcColor As Color = SystemColors.ControlDark
        Private mnStyle As LineStyleEnum = LineStyleEnum.Single
        Friend Owner As C1TrueDBGrid

        Public Property Color() As Color
            Get
                Return mcColor
            End Get
            Set(ByVal value As Color)
                mcColor = value
                If Owner IsNot Nothing Then Owner.StyleChanged()
            End Set
        End Property

        Public Property Style() As LineStyleEnum
            Get
                Return mnStyle
            End Get
            Set(ByVal value As LineStyleEnum)
                mnStyle = value
                If Owner IsNot Nothing Then Owner.StyleChanged()
            End Set
        End Property
    End Class

    ''' <summary>A stored value and the text shown for it.</summary>
    Public Class ValueItem
        Public Property Value() As Object
        Public Property DisplayValue() As Object

        Public Sub New()
        End Sub

        Public Sub New(ByVal oValue As Object, ByVal oDisplayValue As Object)
            Value = oValue
            DisplayValue = oDisplayValue
        End Sub
    End Class

    Public Class ValueItemCollection
        Inherits System.Collections.ObjectModel.Collection(Of ValueItem)

        Public Sub CopyTo(ByVal aItems As Array, ByVal nIndex As Integer)
            For nItem As Integer = 0 To Count - 1
                aItems.SetValue(Item(nItem), nIndex + nItem)
            Next
        End Sub
    End Class

    ''' <summary>Value translation and presentation of a column.</summary>
    Public Class ValueItems
        Private ReadOnly moValues As New ValueItemCollection
        Private mnPresentation As PresentationEnum = PresentationEnum.Normal
        Friend Column As C1DataColumn

        Public Property Translate() As Boolean

        Public ReadOnly Property Values() As ValueItemCollection
            Get
                Return moValues
            End Get
        End Property

        Public Property Presentation() As PresentationEnum
            Get
                Return mnPresentation
            End Get
            Set(ByVal value As PresentationEnum)
                mnPresentation = value
                If Column IsNot Nothing Then Column.PresentationChanged()
            End Set
        End Property

        ''' <summary>The display text for a value, when Translate is on and the value is listed.</summary>
        Friend Function TranslateValue(ByVal oValue As Object, ByRef sText As String) As Boolean
            If Not Translate Then Return False
            For Each oItem As ValueItem In moValues
                If Object.Equals(oItem.Value, oValue) OrElse (oItem.Value IsNot Nothing AndAlso oValue IsNot Nothing AndAlso
                        String.Equals(Convert.ToString(oItem.Value), Convert.ToString(oValue), StringComparison.OrdinalIgnoreCase)) Then
                    sText = Convert.ToString(oItem.DisplayValue)
                    Return True
                End If
            Next
            Return False
        End Function
    End Class

    ''' <summary>A data column of the grid: one field of the bound list.</summary>
    Public Class C1DataColumn
        Private ReadOnly moGrid As C1TrueDBGrid
        Private msCaption As String
        Private msDataField As String
        Private msNumberFormat As String = String.Empty
        Private ReadOnly moValueItems As New ValueItems
        Private mnSortDirection As SortDirEnum = SortDirEnum.None
        Friend Descriptor As PropertyDescriptor
        Friend ViewColumn As DataGridViewColumn

        Friend Sub New(ByVal oGrid As C1TrueDBGrid, ByVal sField As String)
            moGrid = oGrid
            msDataField = sField
            msCaption = sField
            moValueItems.Column = Me
        End Sub

        Public Property Tag() As Object

        Public Property Caption() As String
            Get
                Return msCaption
            End Get
            Set(ByVal value As String)
                msCaption = value
                If ViewColumn IsNot Nothing Then ViewColumn.HeaderText = value
            End Set
        End Property

        Public Property DataField() As String
            Get
                Return msDataField
            End Get
            Set(ByVal value As String)
                msDataField = value
            End Set
        End Property

        ''' <summary>A .NET/VB format, a named format ("Currency", "Percent", ...) or "FormatText Event".</summary>
        Public Property NumberFormat() As String
            Get
                Return msNumberFormat
            End Get
            Set(ByVal value As String)
                msNumberFormat = If(value, String.Empty)
                moGrid.StyleChanged()
            End Set
        End Property

        Public ReadOnly Property ValueItems() As ValueItems
            Get
                Return moValueItems
            End Get
        End Property

        ''' <summary>The sort arrow shown in the heading; the data are sorted by the caller.</summary>
        Public Property SortDirection() As SortDirEnum
            Get
                Return mnSortDirection
            End Get
            Set(ByVal value As SortDirEnum)
                mnSortDirection = value
                If ViewColumn IsNot Nothing Then
                    Select Case value
                        Case SortDirEnum.Ascending
                            ViewColumn.HeaderCell.SortGlyphDirection = SortOrder.Ascending
                        Case SortDirEnum.Descending
                            ViewColumn.HeaderCell.SortGlyphDirection = SortOrder.Descending
                        Case Else
                            ViewColumn.HeaderCell.SortGlyphDirection = SortOrder.None
                    End Select
                End If
            End Set
        End Property

        ''' <summary>The value in the current row (the pending value while an update is checked).</summary>
        Public Property Value() As Object
            Get
                Dim oPending As Object = Nothing
                If moGrid.GetPending(Me, oPending) Then Return oPending
                Return CellValue(moGrid.Row)
            End Get
            Set(ByVal value As Object)
                If moGrid.SetPending(Me, value) Then Exit Property
                moGrid.SetCellValue(moGrid.Row, Me, value)
            End Set
        End Property

        ''' <summary>The text in the current row (the edited text while an update is checked).</summary>
        Public Property Text() As String
            Get
                Dim oPending As Object = Nothing
                If moGrid.GetPending(Me, oPending) Then Return Convert.ToString(oPending)
                Return CellText(moGrid.Row)
            End Get
            Set(ByVal value As String)
                If moGrid.SetPending(Me, value) Then Exit Property
                moGrid.SetCellValue(moGrid.Row, Me, value)
            End Set
        End Property

        Public Function CellValue(ByVal nRow As Integer) As Object
            Return moGrid.GetCellValue(nRow, Me)
        End Function

        Public Function CellText(ByVal nRow As Integer) As String
            Return moGrid.FormatCell(nRow, Me)
        End Function

        Friend Sub PresentationChanged()
            moGrid.RebuildViewColumns()
            moGrid.RowsToView()
        End Sub
    End Class

    ''' <summary>How a data column shows in a split.</summary>
    Public Class C1DisplayColumn
        Private ReadOnly moGrid As C1TrueDBGrid
        Private ReadOnly moDataColumn As C1DataColumn
        Private ReadOnly moStyle As Style
        Private ReadOnly moHeadingStyle As Style
        Private mbLocked As Boolean
        Private mbVisible As Boolean = True
        Private mnWidth As Integer = 100

        Friend Sub New(ByVal oGrid As C1TrueDBGrid, ByVal oSplit As Split, ByVal oColumn As C1DataColumn)
            moGrid = oGrid
            moDataColumn = oColumn
            moStyle = New Style(oSplit.Style, oGrid)
            moHeadingStyle = New Style(oSplit.HeadingStyle, oGrid)
        End Sub

        Public ReadOnly Property DataColumn() As C1DataColumn
            Get
                Return moDataColumn
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return moDataColumn.Caption
            End Get
        End Property

        Public ReadOnly Property Style() As Style
            Get
                Return moStyle
            End Get
        End Property

        Public ReadOnly Property HeadingStyle() As Style
            Get
                Return moHeadingStyle
            End Get
        End Property

        ''' <summary>When set, FetchCellStyle is raised for this column's cells.</summary>
        Public Property FetchStyle() As Boolean

        Public Property Locked() As Boolean
            Get
                Return mbLocked
            End Get
            Set(ByVal value As Boolean)
                mbLocked = value
                If moDataColumn.ViewColumn IsNot Nothing Then moDataColumn.ViewColumn.ReadOnly = value
            End Set
        End Property

        Public Property Visible() As Boolean
            Get
                Return mbVisible
            End Get
            Set(ByVal value As Boolean)
                mbVisible = value
                If moDataColumn.ViewColumn IsNot Nothing Then moDataColumn.ViewColumn.Visible = value
            End Set
        End Property

        Public Property Width() As Integer
            Get
                If moDataColumn.ViewColumn IsNot Nothing Then Return moDataColumn.ViewColumn.Width
                Return mnWidth
            End Get
            Set(ByVal value As Integer)
                mnWidth = value
                If moDataColumn.ViewColumn IsNot Nothing Then moDataColumn.ViewColumn.Width = Math.Max(value, 2)
            End Set
        End Property

        Friend ReadOnly Property StoredWidth() As Integer
            Get
                Return mnWidth
            End Get
        End Property
    End Class

    ''' <summary>The grid's data columns, found by index, caption or data field.</summary>
    Public Class C1DataColumnCollection
        Implements IEnumerable

        Private ReadOnly moGrid As C1TrueDBGrid
        Friend ReadOnly List As New List(Of C1DataColumn)

        Friend Sub New(ByVal oGrid As C1TrueDBGrid)
            moGrid = oGrid
        End Sub

        Default Public ReadOnly Property Item(ByVal nIndex As Integer) As C1DataColumn
            Get
                Return List(nIndex)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal sName As String) As C1DataColumn
            Get
                Return moGrid.FindColumn(sName)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return List.Count
            End Get
        End Property

        Public Function IndexOf(ByVal oColumn As C1DataColumn) As Integer
            Return List.IndexOf(oColumn)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.GetEnumerator()
        End Function
    End Class

    ''' <summary>The display columns of one split.</summary>
    Public Class C1DisplayColumnCollection
        Implements IEnumerable

        Private ReadOnly moGrid As C1TrueDBGrid
        Private ReadOnly moSplit As Split
        Private ReadOnly moMap As New Dictionary(Of C1DataColumn, C1DisplayColumn)

        Friend Sub New(ByVal oGrid As C1TrueDBGrid, ByVal oSplit As Split)
            moGrid = oGrid
            moSplit = oSplit
        End Sub

        Friend Function ForColumn(ByVal oColumn As C1DataColumn) As C1DisplayColumn
            Dim oDisplay As C1DisplayColumn = Nothing
            If Not moMap.TryGetValue(oColumn, oDisplay) Then
                oDisplay = New C1DisplayColumn(moGrid, moSplit, oColumn)
                moMap.Add(oColumn, oDisplay)
            End If
            Return oDisplay
        End Function

        Default Public ReadOnly Property Item(ByVal nIndex As Integer) As C1DisplayColumn
            Get
                Return ForColumn(moGrid.Columns(nIndex))
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal sName As String) As C1DisplayColumn
            Get
                Return ForColumn(moGrid.FindColumn(sName))
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal oColumn As C1DataColumn) As C1DisplayColumn
            Get
                Return ForColumn(oColumn)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return moGrid.Columns.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim oList As New List(Of C1DisplayColumn)
            For Each oColumn As C1DataColumn In moGrid.Columns.List
                oList.Add(ForColumn(oColumn))
            Next
            Return oList.GetEnumerator()
        End Function
    End Class

    ''' <summary>The rows of a split (one per item of the bound list).</summary>
    Public Class RowCollection
        Private ReadOnly moGrid As C1TrueDBGrid

        Friend Sub New(ByVal oGrid As C1TrueDBGrid)
            moGrid = oGrid
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return moGrid.RowCount
            End Get
        End Property
    End Class

    ''' <summary>A scroll bar of the grid: its style shows or hides it.</summary>
    Public MustInherit Class ScrollBarBase
        Private ReadOnly moGrid As C1TrueDBGrid
        Private mnStyle As ScrollBarStyleEnum = ScrollBarStyleEnum.Automatic

        Friend Sub New(ByVal oGrid As C1TrueDBGrid)
            moGrid = oGrid
        End Sub

        Public Property Style() As ScrollBarStyleEnum
            Get
                Return mnStyle
            End Get
            Set(ByVal value As ScrollBarStyleEnum)
                mnStyle = value
                moGrid.ScrollBarsChanged()
            End Set
        End Property
    End Class

    Public Class HBar
        Inherits ScrollBarBase

        Friend Sub New(ByVal oGrid As C1TrueDBGrid)
            MyBase.New(oGrid)
        End Sub

        Public ReadOnly Property Height() As Integer
            Get
                Return SystemInformation.HorizontalScrollBarHeight
            End Get
        End Property
    End Class

    Public Class VBar
        Inherits ScrollBarBase

        Friend Sub New(ByVal oGrid As C1TrueDBGrid)
            MyBase.New(oGrid)
        End Sub

        Public ReadOnly Property Width() As Integer
            Get
                Return SystemInformation.VerticalScrollBarWidth
            End Get
        End Property
    End Class

    ''' <summary>A split: one view of the grid's columns. The stand-in shows one split.</summary>
    Public Class Split
        Private ReadOnly moGrid As C1TrueDBGrid
        Private ReadOnly moStyle As Style
        Private ReadOnly moSelectedStyle As Style
        Private ReadOnly moHeadingStyle As Style
        Private ReadOnly moDisplayColumns As C1DisplayColumnCollection
        Private ReadOnly moRows As RowCollection

        Friend Sub New(ByVal oGrid As C1TrueDBGrid)
            moGrid = oGrid
            moStyle = New Style(Nothing, oGrid)
            moStyle.BackColor = SystemColors.Window
            moStyle.ForeColor = SystemColors.WindowText
            moSelectedStyle = New Style(moStyle, oGrid)
            moSelectedStyle.BackColor = SystemColors.Highlight
            moSelectedStyle.ForeColor = SystemColors.HighlightText
            moHeadingStyle = New Style(Nothing, oGrid)
            moDisplayColumns = New C1DisplayColumnCollection(oGrid, Me)
            moRows = New RowCollection(oGrid)
        End Sub

        Public ReadOnly Property Style() As Style
            Get
                Return moStyle
            End Get
        End Property

        Public ReadOnly Property SelectedStyle() As Style
            Get
                Return moSelectedStyle
            End Get
        End Property

        Public ReadOnly Property HeadingStyle() As Style
            Get
                Return moHeadingStyle
            End Get
        End Property

        Public ReadOnly Property DisplayColumns() As C1DisplayColumnCollection
            Get
                Return moDisplayColumns
            End Get
        End Property

        Public ReadOnly Property Rows() As RowCollection
            Get
                Return moRows
            End Get
        End Property

        Public ReadOnly Property HScrollBar() As HBar
            Get
                Return moGrid.HScrollBar
            End Get
        End Property

        Public ReadOnly Property VScrollBar() As VBar
            Get
                Return moGrid.VScrollBar
            End Get
        End Property

        Public Property AllowColMove() As Boolean
            Get
                Return moGrid.AllowColMove
            End Get
            Set(ByVal value As Boolean)
                moGrid.AllowColMove = value
            End Set
        End Property
    End Class

    Public Class SplitCollection
        Implements IEnumerable

        Private ReadOnly moSplits As New List(Of Split)

        Friend Sub New(ByVal oGrid As C1TrueDBGrid)
            moSplits.Add(New Split(oGrid))
        End Sub

        Default Public ReadOnly Property Item(ByVal nIndex As Integer) As Split
            Get
                Return moSplits(nIndex)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return moSplits.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return moSplits.GetEnumerator()
        End Function
    End Class

    ''' <summary>The selected rows, as row indexes (bookmarks) in ascending order.</summary>
    Public Class SelectedRowCollection
        Implements IEnumerable

        Private ReadOnly moGrid As C1TrueDBGrid
        Friend ReadOnly List As New List(Of Integer)

        Friend Sub New(ByVal oGrid As C1TrueDBGrid)
            moGrid = oGrid
        End Sub

        Default Public ReadOnly Property Item(ByVal nIndex As Integer) As Integer
            Get
                Return List(nIndex)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return List.Count
            End Get
        End Property

        Public Function Add(ByVal nRow As Integer) As Integer
            If Not List.Contains(nRow) Then
                List.Add(nRow)
                List.Sort()
                moGrid.SelectionToView()
            End If
            Return List.IndexOf(nRow)
        End Function

        Public Sub Clear()
            List.Clear()
            moGrid.SelectionToView()
        End Sub

        Public Sub RemoveAt(ByVal nIndex As Integer)
            List.RemoveAt(nIndex)
            moGrid.SelectionToView()
        End Sub

        Public Function Contains(ByVal nRow As Integer) As Boolean
            Return List.Contains(nRow)
        End Function

        Public Function IndexOf(ByVal nRow As Integer) As Integer
            Return List.IndexOf(nRow)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.GetEnumerator()
        End Function
    End Class

    ''' <summary>Print settings kept for the grid's print job.</summary>
    Public Class PrintInfo
        Public Property PageSettings() As System.Drawing.Printing.PageSettings
        Public Property ShowOptionsDialog() As Boolean
    End Class

    ''' <summary>Print preview window settings.</summary>
    Public Class PreviewInfo
        Public Property Location() As Point
        Public Property Size() As Size
        Public Property ZoomFactor() As Double = 75
    End Class

    Public Class FetchRowStyleEventArgs
        Inherits EventArgs
        Public Sub New(ByVal nSplit As Integer, ByVal nRow As Integer, ByVal oStyle As Style)
            Split = nSplit
            Row = nRow
            CellStyle = oStyle
        End Sub
        Public ReadOnly Property Split() As Integer
        Public ReadOnly Property Row() As Integer
        Public ReadOnly Property CellStyle() As Style
    End Class

    Public Class FetchCellStyleEventArgs
        Inherits EventArgs
        Public Sub New(ByVal nSplit As Integer, ByVal nRow As Integer, ByVal nCol As Integer, ByVal oColumn As C1DisplayColumn, ByVal oStyle As Style)
            Split = nSplit
            Row = nRow
            Col = nCol
            Column = oColumn
            CellStyle = oStyle
        End Sub
        Public ReadOnly Property Split() As Integer
        Public ReadOnly Property Row() As Integer
        Public ReadOnly Property Col() As Integer
        Public ReadOnly Property Column() As C1DisplayColumn
        Public ReadOnly Property CellStyle() As Style
    End Class

    Public Class FormatTextEventArgs
        Inherits EventArgs
        Public Sub New(ByVal nRow As Integer, ByVal nCol As Integer, ByVal oColumn As C1DataColumn, ByVal sValue As String)
            Row = nRow
            ColIndex = nCol
            Column = oColumn
            Value = sValue
        End Sub
        Public ReadOnly Property Row() As Integer
        Public ReadOnly Property ColIndex() As Integer
        Public ReadOnly Property Column() As C1DataColumn
        Public Property Value() As String
    End Class

    Public Class ColEventArgs
        Inherits EventArgs
        Public Sub New(ByVal nCol As Integer, ByVal oColumn As C1DisplayColumn)
            ColIndex = nCol
            Column = oColumn
        End Sub
        Public ReadOnly Property ColIndex() As Integer
        Public ReadOnly Property Column() As C1DisplayColumn
    End Class

    Public Class BeforeColEditEventArgs
        Inherits EventArgs
        Public Sub New(ByVal nCol As Integer, ByVal oColumn As C1DisplayColumn)
            ColIndex = nCol
            Column = oColumn
        End Sub
        Public ReadOnly Property ColIndex() As Integer
        Public ReadOnly Property Column() As C1DisplayColumn
        Public Property Cancel() As Boolean
    End Class

    Public Class BeforeColUpdateEventArgs
        Inherits EventArgs
        Public Sub New(ByVal nCol As Integer, ByVal oColumn As C1DisplayColumn, ByVal oOldValue As Object)
            ColIndex = nCol
            Column = oColumn
            OldValue = oOldValue
        End Sub
        Public ReadOnly Property ColIndex() As Integer
        Public ReadOnly Property Column() As C1DisplayColumn
        Public ReadOnly Property OldValue() As Object
        Public Property Cancel() As Boolean
    End Class

    Public Class OwnerDrawCellEventArgs
        Inherits EventArgs
        Public Sub New(ByVal oGraphics As Graphics, ByVal oRect As Rectangle, ByVal nSplit As Integer, ByVal nRow As Integer, ByVal nCol As Integer,
                       ByVal oColumn As C1DisplayColumn, ByVal oStyle As Style, ByVal sText As String)
            Graphics = oGraphics
            CellRect = oRect
            Split = nSplit
            Row = nRow
            Col = nCol
            Column = oColumn
            Style = oStyle
            Text = sText
        End Sub
        Public ReadOnly Property Graphics() As Graphics
        Public ReadOnly Property CellRect() As Rectangle
        Public ReadOnly Property Split() As Integer
        Public ReadOnly Property Row() As Integer
        Public ReadOnly Property Col() As Integer
        Public ReadOnly Property Column() As C1DisplayColumn
        Public ReadOnly Property Style() As Style
        Public ReadOnly Property Text() As String
        Public Property Handled() As Boolean
    End Class

    Public Delegate Sub FetchRowStyleEventHandler(ByVal sender As Object, ByVal e As FetchRowStyleEventArgs)
    Public Delegate Sub FetchCellStyleEventHandler(ByVal sender As Object, ByVal e As FetchCellStyleEventArgs)
    Public Delegate Sub FormatTextEventHandler(ByVal sender As Object, ByVal e As FormatTextEventArgs)
    Public Delegate Sub ColEventHandler(ByVal sender As Object, ByVal e As ColEventArgs)
    Public Delegate Sub BeforeColEditEventHandler(ByVal sender As Object, ByVal e As BeforeColEditEventArgs)
    Public Delegate Sub BeforeColUpdateEventHandler(ByVal sender As Object, ByVal e As BeforeColUpdateEventArgs)
    Public Delegate Sub OwnerDrawCellEventHandler(ByVal sender As Object, ByVal e As OwnerDrawCellEventArgs)

End Namespace
