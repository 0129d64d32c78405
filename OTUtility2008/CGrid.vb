Option Strict Off
Option Explicit On

Imports C1.Win.C1TrueDBGrid

''' <summary>
''' Row selection on a C1TrueDBGrid by the program's rules, and the shared grid helpers (column
''' widths kept in an INI store, cell validation, locked columns).
''' Selection: SelectRow makes its row the selected and current row (callers move the selection
''' with it); the multi modes let the user select several rows in the grid (rows: each click
''' toggles; extended: Ctrl/Shift); with SelDisabled nothing is selected and SelectRow only moves
''' the current row. A click in a column of the no-select list leaves the selection as it was. With
''' bKeepSelection a row stays selected: UpdateRowSelections selects the current row when none is.
''' With PageOneRow, Page Up/Page Down move one row. SelectionChanged tells of every change.
''' </summary>
Public Class CGrid

    <System.Runtime.InteropServices.Guid("CD8FE4CF-8743-48DB-8662-C78645E801AB")> _
    Public Enum enuMultiSelect
        None = 0
        flexMultiSelectRows = 1
        flexMultiSelectExtended = 2
        enuMulti = 3
        SelDisabled = 4
    End Enum

    Public Event SelectionChanged()

    Private WithEvents moGrid As C1TrueDBGrid
    Private ReadOnly mnMultiSelect As enuMultiSelect
    Private ReadOnly mbKeepSelection As Boolean
    Private ReadOnly mcolNoSelectCols As New List(Of Integer)
    Private mbPageOneRow As Boolean
    Private manSelectionBefore() As Integer

    Public Sub New(ByVal oGrid As C1TrueDBGrid, ByVal nMultiSelect As enuMultiSelect, ByVal bKeepSelection As Boolean)
        moGrid = oGrid
        mnMultiSelect = nMultiSelect
        mbKeepSelection = bKeepSelection
        Select Case nMultiSelect
            Case enuMultiSelect.None, enuMultiSelect.SelDisabled
                moGrid.MultiSelect = MultiSelectEnum.None
            Case enuMultiSelect.flexMultiSelectRows
                moGrid.MultiSelect = MultiSelectEnum.Simple
            Case Else
                moGrid.MultiSelect = MultiSelectEnum.Extended
        End Select
    End Sub

#Region "Selection"

    Public ReadOnly Property MultiSelect() As enuMultiSelect
        Get
            Return mnMultiSelect
        End Get
    End Property

    Private ReadOnly Property IsMulti() As Boolean
        Get
            Return mnMultiSelect = enuMultiSelect.flexMultiSelectRows Or mnMultiSelect = enuMultiSelect.flexMultiSelectExtended Or mnMultiSelect = enuMultiSelect.enuMulti
        End Get
    End Property

    ''' <summary>Selects row nRow (and makes it the current row); a negative row clears the selection.</summary>
    Public Sub SelectRow(ByVal nRow As Integer)
        If nRow < 0 Then
            ClearRowSelections()
            UpdateRowSelections(True)
            Exit Sub
        End If
        If mnMultiSelect <> enuMultiSelect.SelDisabled Then
            moGrid.SelectedRows.Clear()
            moGrid.SelectedRows.Add(nRow)
        End If
        moGrid.Bookmark = nRow
        RaiseEvent SelectionChanged()
    End Sub

    Public Sub ClearRowSelections()
        moGrid.SelectedRows.Clear()
    End Sub

    ''' <summary>Brings the selection in line with the rules (bKeepSelection: the current row when none is selected) and tells of it when bNotify.</summary>
    Public Sub UpdateRowSelections(ByVal bNotify As Boolean)
        If mnMultiSelect = enuMultiSelect.SelDisabled Then
            moGrid.SelectedRows.Clear()
        ElseIf mbKeepSelection AndAlso moGrid.SelectedRows.Count = 0 AndAlso moGrid.Bookmark >= 0 AndAlso moGrid.Bookmark < moGrid.Splits(0).Rows.Count Then
            moGrid.SelectedRows.Add(moGrid.Bookmark)
        End If
        If bNotify Then RaiseEvent SelectionChanged()
    End Sub

    ''' <summary>A click in column nCol does not change the selection.</summary>
    Public Sub AddColToNoSelectList(ByVal nCol As Integer)
        If Not mcolNoSelectCols.Contains(nCol) Then mcolNoSelectCols.Add(nCol)
    End Sub

    Public Property PageOneRow() As Boolean
        Get
            Return mbPageOneRow
        End Get
        Set(ByVal value As Boolean)
            mbPageOneRow = value
        End Set
    End Property

    Private Function SelectionCopy() As Integer()
        Dim anRows(moGrid.SelectedRows.Count - 1) As Integer
        For i As Integer = 0 To anRows.Length - 1
            anRows(i) = moGrid.SelectedRows(i)
        Next
        Return anRows
    End Function

    Private Sub moGrid_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles moGrid.MouseDown
        manSelectionBefore = SelectionCopy()
    End Sub

    Private Sub moGrid_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles moGrid.MouseUp
        If mcolNoSelectCols.Contains(moGrid.Col) AndAlso manSelectionBefore IsNot Nothing Then
            moGrid.SelectedRows.Clear()
            For Each nRow As Integer In manSelectionBefore
                moGrid.SelectedRows.Add(nRow)
            Next
        End If
        UpdateRowSelections(True)
    End Sub

    Private Sub moGrid_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles moGrid.KeyDown
        If mbPageOneRow AndAlso (e.KeyCode = Keys.PageDown Or e.KeyCode = Keys.PageUp) Then
            Dim nRow As Integer = moGrid.Bookmark + If(e.KeyCode = Keys.PageDown, 1, -1)
            e.Handled = True
            If nRow >= 0 AndAlso nRow < moGrid.Splits(0).Rows.Count Then
                If Not IsMulti Or (e.Modifiers And Keys.Shift) = 0 Then moGrid.SelectedRows.Clear()
                SelectRow(nRow)
            End If
        End If
    End Sub

    Private Sub moGrid_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles moGrid.KeyUp
        Select Case e.KeyCode
            Case Keys.Up, Keys.Down, Keys.Home, Keys.End, Keys.Space
                UpdateRowSelections(True)
        End Select
    End Sub

#End Region

#Region "Shared grid helpers"

    ''' <summary>The settings the program's grids share.</summary>
    Public Shared Sub InitGrid(ByVal oGrid As C1TrueDBGrid)
        oGrid.AllowColSelect = False
        oGrid.AllowRowSelect = True
    End Sub

    Private Shared Function GridSection(ByVal oGrid As C1TrueDBGrid) As String
        Return "Grid " & oGrid.Name
    End Function

    ''' <summary>Sets the column widths saved for the grid, or anWidths (by column) where none is saved.</summary>
    Public Shared Sub LoadGrid(ByVal oIni As CIni, ByVal oGrid As C1TrueDBGrid, ByVal ParamArray anWidths() As Integer)
        Dim oColumns As C1DisplayColumnCollection = oGrid.Splits(0).DisplayColumns
        For i As Integer = 0 To oColumns.Count - 1
            Dim nDefault As Integer = oColumns(i).Width
            If anWidths IsNot Nothing AndAlso i < anWidths.Length Then nDefault = anWidths(i)
            oColumns(i).Width = oIni.LoadData(GridSection(oGrid), "Col" & CStr(i), nDefault)
        Next
    End Sub

    ''' <summary>Saves the grid's column widths (read back by LoadGrid).</summary>
    Public Shared Sub SaveGrid(ByVal oIni As CIni, ByVal oGrid As C1TrueDBGrid)
        Dim oColumns As C1DisplayColumnCollection = oGrid.Splits(0).DisplayColumns
        For i As Integer = 0 To oColumns.Count - 1
            oIni.SaveData(GridSection(oGrid), "Col" & CStr(i), oColumns(i).Width)
        Next
    End Sub

    ''' <summary>True when sText is a value of oType (numbers in the current culture, dates, True/False); an empty text is a value only for String.</summary>
    Public Shared Function ValidateGridData(ByVal e As BeforeColUpdateEventArgs, ByVal oType As Type, ByVal sText As String) As Boolean
        If oType Is Nothing OrElse oType Is GetType(String) Then Return True
        If sText Is Nothing OrElse sText.Trim().Length = 0 Then Return False
        Select Case Type.GetTypeCode(oType)
            Case TypeCode.Boolean
                Dim bValue As Boolean
                Return Boolean.TryParse(sText, bValue) OrElse IsNumeric(sText)
            Case TypeCode.DateTime
                Return IsDate(sText)
            Case TypeCode.Byte, TypeCode.Int16, TypeCode.Int32, TypeCode.Int64
                Dim dValue As Double
                If Not Double.TryParse(sText, dValue) OrElse dValue <> Math.Floor(dValue) Then Return False
                Try
                    Convert.ChangeType(dValue, oType)
                    Return True
                Catch ex As OverflowException
                    Return False
                End Try
            Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                Dim dValue As Double
                Return Double.TryParse(sText, dValue)
        End Select
        Return True
    End Function

    ''' <summary>Locks column sColumn and shows it greyed.</summary>
    Public Shared Sub DisableColumn(ByVal oGrid As C1TrueDBGrid, ByVal sColumn As String)
        With oGrid.Splits(0).DisplayColumns(sColumn)
            .Locked = True
            .Style.ForeColor = SystemColors.GrayText
        End With
    End Sub

    ''' <summary>Shows column sColumn in the normal colour; bLocked says whether it stays read-only.</summary>
    Public Shared Sub EnableColumn(ByVal oGrid As C1TrueDBGrid, ByVal sColumn As String, ByVal bLocked As Boolean)
        With oGrid.Splits(0).DisplayColumns(sColumn)
            .Locked = bLocked
            .Style.ForeColor = SystemColors.WindowText
        End With
    End Sub

#End Region

End Class
