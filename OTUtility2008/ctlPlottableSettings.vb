Option Strict Off
Option Explicit On

''' <summary>
''' Edits a plottable's parameters and line styles (frmPlottable, OTCore2008 frmPlottableSettings), telling
''' the form when a parameter or the display settings change. A value that does not parse, or lies
''' outside the parameter's display range, is marked on its cell and makes HasErrors True until
''' it is corrected; the plottable keeps its last good value.
''' </summary>
<System.Runtime.InteropServices.Guid("3AAEC6A8-CDF9-45CA-A044-5A488B0AFF41")> _
Public Class ctlPlottableSettings
    Inherits AlbeTix.ctlBase

    ''' <summary>
    ''' nParam is the parameter's index, which is also its row in grdParameters.
    ''' </summary>
    Public Event ParamChanged(ByVal nParam As Integer)
    Public Event SymbolChanged()
    Public Event DisplaySettingsChanged()

    Private moPlottable As INSPlottable
    Private mbEditParameters As Boolean = True
    Private mbEditLineStyles As Boolean = True
    ''' <summary>
    ''' Keys of cells holding an invalid entry. A parameter row stores its index (0, 1, ...), and a
    ''' line row stores -1 - row (row 0 gives -1, row 2 gives -3), so the two grids never share a
    ''' key. Being a set, repeated failures on one cell count once.
    ''' </summary>
    Private ReadOnly mcolErrors As New HashSet(Of Integer)
    ''' <summary>
    ''' True while LoadValues fills the grids, so the CellEndEdit handlers ignore the edits that
    ''' filling causes.
    ''' </summary>
    Private mbLoading As Boolean

    Private WithEvents grdParameters As New DataGridView
    Private WithEvents grdLines As New DataGridView

    Public Sub New()
        MyBase.New()
        ' Users cannot add or delete rows in either grid, which keeps each row index equal to its
        ' parameter or line index.
        For Each oGrid As DataGridView In {grdParameters, grdLines}
            oGrid.AllowUserToAddRows = False
            oGrid.AllowUserToDeleteRows = False
            oGrid.RowHeadersVisible = False
            oGrid.SelectionMode = DataGridViewSelectionMode.CellSelect
            oGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Next
        grdParameters.Columns.Add("Parameter", "Parameter")
        grdParameters.Columns.Add("Value", "Value")
        grdParameters.Columns(0).ReadOnly = True
        grdLines.Columns.Add("Line", "Line")
        grdLines.Columns.Add(New DataGridViewButtonColumn With {.Name = "Color", .HeaderText = "Color", .FlatStyle = FlatStyle.Flat})
        Dim oStyle As New DataGridViewComboBoxColumn With {.Name = "Style", .HeaderText = "Style"}
        ' The Style choices are the enuLineStyle names: LoadValues shows a line's style by name
        ' and grdLines_CellEndEdit parses the chosen name back.
        oStyle.Items.AddRange([Enum].GetNames(GetType(enuLineStyle)).Distinct().ToArray())
        grdLines.Columns.Add(oStyle)
        grdLines.Columns.Add("Width", "Width")
        ' The first column of each grid is a read-only label; only values, colour, style and width
        ' are edited.
        grdLines.Columns(0).ReadOnly = True
        grdParameters.Dock = DockStyle.Fill
        grdLines.Dock = DockStyle.Bottom
        Me.Controls.Add(grdParameters)
        Me.Controls.Add(grdLines)
    End Sub

    Public Property Plottable() As INSPlottable
        Get
            Return moPlottable
        End Get
        Set(ByVal value As INSPlottable)
            moPlottable = value
            LoadValues()
        End Set
    End Property

    ''' <summary>True while an entered value is not valid.</summary>
    Public ReadOnly Property HasErrors() As Boolean
        Get
            Return mcolErrors.Count > 0
        End Get
    End Property

    ''' <summary>Shows oPlottable's parameters (bEditParameters) and line styles (bEditLineStyles) for editing.</summary>
    Public Sub Initialize(ByVal oPlottable As INSPlottable, Optional ByVal bEditParameters As Boolean = True, Optional ByVal bEditLineStyles As Boolean = True)
        mbEditParameters = bEditParameters
        mbEditLineStyles = bEditLineStyles
        grdParameters.Visible = bEditParameters
        grdLines.Visible = bEditLineStyles
        ' With parameters hidden, the lines grid fills the whole control instead of sitting at the
        ' bottom.
        If Not bEditParameters Then grdLines.Dock = DockStyle.Fill
        ' Assigned through the property, so the grids load only after visibility and docking are
        ' set.
        Plottable = oPlottable
    End Sub

    ''' <summary>
    ''' Puts default values back: those of oDefaults when it is a plottable, otherwise the
    ''' plottable's own defaults (its line defaults, and its parameter defaults when it has them).
    ''' </summary>
    Public Sub RestoreDefaultValues(ByVal oDefaults As Object)
        If moPlottable Is Nothing Then Exit Sub
        Dim oFrom As INSPlottable = TryCast(oDefaults, INSPlottable)
        Dim oCalc As CCalculationsBase = TryCast(moPlottable, CCalculationsBase)
        ' For example, a source with 2 parameters on a plottable with 3 copies parameters 0 and 1
        ' and takes parameter 2 from the CCalculationsBase default. A string parameter without a
        ' source value, or any parameter when the plottable is not a CCalculationsBase, is left as
        ' it is. ParamChanged is raised for each index whether or not it changed.
        For i As Integer = 0 To moPlottable.NumParameters - 1
            If oFrom IsNot Nothing AndAlso i < oFrom.NumParameters Then
                If IsStringParameter(i) Then moPlottable.ParameterValueString(i) = oFrom.ParameterValueString(i) Else moPlottable.ParameterValue(i) = oFrom.ParameterValue(i)
            ElseIf oCalc IsNot Nothing AndAlso Not IsStringParameter(i) Then
                moPlottable.ParameterValue(i) = oCalc.ParameterValueDefault(i)
            End If
            RaiseEvent ParamChanged(i)
        Next
        For i As Integer = 0 To moPlottable.NumLines - 1
            If oFrom IsNot Nothing AndAlso i < oFrom.NumLines Then
                moPlottable.LineColor(i) = oFrom.LineColor(i)
                moPlottable.LineStyle(i) = oFrom.LineStyle(i)
                moPlottable.LineWidth(i) = oFrom.LineWidth(i)
            Else
                moPlottable.LineColor(i) = moPlottable.LineColorDefault(i)
                moPlottable.LineStyle(i) = moPlottable.LineStyleDefault(i)
                moPlottable.LineWidth(i) = moPlottable.LineWidthDefault(i)
            End If
        Next
        ' Every value now comes from the plottable, so earlier invalid entries no longer apply;
        ' clearing before LoadValues makes HasErrors False.
        mcolErrors.Clear()
        LoadValues()
        RaiseEvent DisplaySettingsChanged()
    End Sub

    Private Function IsStringParameter(ByVal nIndex As Integer) As Boolean
        Return moPlottable.ParameterType(nIndex) = enuParamType.dtString
    End Function

    Private Sub LoadValues()
        mbLoading = True
        Try
            ' The grids are emptied before the Nothing check, so with no plottable both show no
            ' rows.
            grdParameters.Rows.Clear()
            grdLines.Rows.Clear()
            If moPlottable Is Nothing Then Exit Sub
            For i As Integer = 0 To moPlottable.NumParameters - 1
                ' Rows are added in parameter order, which grdParameters_CellEndEdit relies on
                ' when it takes the row index as the parameter index. Numbers are written by CStr
                ' in the current culture, the same culture Single.TryParse reads them back in.
                grdParameters.Rows.Add(moPlottable.ParameterName(i), If(IsStringParameter(i), moPlottable.ParameterValueString(i), CStr(moPlottable.ParameterValue(i))))
            Next
            For i As Integer = 0 To moPlottable.NumLines - 1
                ' The Color cell holds no text; the line's OLE colour is shown as the cell's back
                ' colour.
                Dim nRow As Integer = grdLines.Rows.Add(moPlottable.LineName(i), "", [Enum].GetName(GetType(enuLineStyle), moPlottable.LineStyle(i)), CStr(moPlottable.LineWidth(i)))
                grdLines.Rows(nRow).Cells("Color").Style.BackColor = ColorTranslator.FromOle(moPlottable.LineColor(i))
            Next
        Finally
            ' The flag is cleared even on the early exit or an exception, so later user edits are
            ' not ignored.
            mbLoading = False
        End Try
    End Sub

    Private Sub grdParameters_CellEndEdit(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles grdParameters.CellEndEdit
        ' Only the Value column is handled; edits made while loading, or without a plottable, are
        ' ignored.
        If mbLoading OrElse moPlottable Is Nothing OrElse e.ColumnIndex <> 1 Then Exit Sub
        Dim oCell As DataGridViewCell = grdParameters.Rows(e.RowIndex).Cells(1)
        Dim sText As String = CStr(If(oCell.Value, ""))
        Dim nIndex As Integer = e.RowIndex
        Dim fValue As Single
        ' String parameters take any text. A number is accepted when it parses and lies within
        ' ParameterDisplayMin..Max inclusive, and no range is checked when Max is not above Min.
        ' For example, min 0 and max 100 accept "100" and reject "150", while min = max = 0
        ' accepts any number.
        If IsStringParameter(nIndex) Then
            moPlottable.ParameterValueString(nIndex) = sText
        ElseIf Single.TryParse(sText, fValue) AndAlso (moPlottable.ParameterDisplayMax(nIndex) <= moPlottable.ParameterDisplayMin(nIndex) OrElse _
               (fValue >= moPlottable.ParameterDisplayMin(nIndex) AndAlso fValue <= moPlottable.ParameterDisplayMax(nIndex))) Then
            moPlottable.ParameterValue(nIndex) = fValue
        Else
            ' On failure the plottable keeps its previous value, the cell keeps the typed text
            ' with an error mark, and no ParamChanged is raised.
            oCell.ErrorText = AlbeTix.modLocalize.TL("Invalid value")
            mcolErrors.Add(nIndex)
            Exit Sub
        End If
        ' Reached only after a value was stored: the mark and the key are removed (a no-op when
        ' there were none) and listeners are told.
        oCell.ErrorText = ""
        mcolErrors.Remove(nIndex)
        RaiseEvent ParamChanged(nIndex)
    End Sub

    Private Sub grdLines_CellContentClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles grdLines.CellContentClick
        ' CellContentClick fires for the button cells; header clicks (row -1) and the other
        ' columns are ignored.
        If moPlottable Is Nothing OrElse e.RowIndex < 0 OrElse grdLines.Columns(e.ColumnIndex).Name <> "Color" Then Exit Sub
        Using oDialog As New ColorDialog
            ' The dialog opens at the line's current colour. Cancel leaves the colour unchanged
            ' and raises no event, and Using disposes the dialog either way.
            oDialog.Color = ColorTranslator.FromOle(moPlottable.LineColor(e.RowIndex))
            If oDialog.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            moPlottable.LineColor(e.RowIndex) = ColorTranslator.ToOle(oDialog.Color)
            grdLines.Rows(e.RowIndex).Cells(e.ColumnIndex).Style.BackColor = oDialog.Color
        End Using
        RaiseEvent DisplaySettingsChanged()
    End Sub

    Private Sub grdLines_CellEndEdit(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles grdLines.CellEndEdit
        If mbLoading OrElse moPlottable Is Nothing Then Exit Sub
        Dim oCell As DataGridViewCell = grdLines.Rows(e.RowIndex).Cells(e.ColumnIndex)
        ' The negative key keeps line-width errors apart from parameter indexes in mcolErrors.
        Dim nErrorKey As Integer = -1 - e.RowIndex
        Select Case grdLines.Columns(e.ColumnIndex).Name
            Case "Style"
                ' The combo offers only enuLineStyle names, so the chosen text parses back to its
                ' style.
                moPlottable.LineStyle(e.RowIndex) = CType([Enum].Parse(GetType(enuLineStyle), CStr(oCell.Value)), enuLineStyle)
            Case "Width"
                Dim nWidth As Short
                ' A width must parse as a Short and be at least 1: "0", "-2" or "abc" mark the
                ' cell, keep the old width and raise no event.
                If Not Short.TryParse(CStr(If(oCell.Value, "")), nWidth) OrElse nWidth < 1 Then
                    oCell.ErrorText = AlbeTix.modLocalize.TL("Invalid value")
                    mcolErrors.Add(nErrorKey)
                    Exit Sub
                End If
                moPlottable.LineWidth(e.RowIndex) = nWidth
                oCell.ErrorText = ""
                mcolErrors.Remove(nErrorKey)
            ' Any other column ends here without DisplaySettingsChanged; colour changes are
            ' reported by grdLines_CellContentClick instead.
            Case Else
                Exit Sub
        End Select
        RaiseEvent DisplaySettingsChanged()
    End Sub

End Class
