Option Strict Off
Imports System.Windows.Forms
Imports AlbeTix

''' <summary>
''' The inputs of the NN Score block in a grid (number, signal side, kind), with the events the
''' score forms react to.
''' </summary>
Public Class ctlAIEditor
    Inherits AlbeTix.ctlBase

    ''' <summary>
    ''' Raised by the grid's Click handler below on every click, whether or not the selection
    ''' actually changed.
    ''' </summary>
    Public Event SelectedInputChanged()
    ''' <summary>
    ''' Raised once by RemoveInputs after the matching rows are gone, even when no row matched. It
    ''' is not raised when the table or the list is Nothing.
    ''' </summary>
    Public Event RemoveListOfInputs()
    Public Event AddNewInput()

    Friend WithEvents tdbAIEditor As New C1.Win.C1TrueDBGrid.C1TrueDBGrid
    ''' <summary>
    ''' Rebuilt by every Initialize call and Nothing until the first one. GetValues, GetSelection,
    ''' GrayOutInputs and RemoveInputs all return early, or return empty results, while it is
    ''' Nothing.
    ''' </summary>
    Private mdtInputs As DataTable
    Private mbEnableCopyPaste As Boolean = True
    Private msBlockName As String
    Private msScriptRoot As String

    Public Sub New()
        tdbAIEditor.Dock = DockStyle.Fill
        Me.Controls.Add(tdbAIEditor)
        Me.Size = New Drawing.Size(340, 260)
    End Sub

    Friend Property EnableCopyPaste() As Boolean
        Get
            Return mbEnableCopyPaste
        End Get
        Set(ByVal Value As Boolean)
            mbEnableCopyPaste = Value
        End Set
    End Property

    ''' <summary>Shows the inputs of colInputs (TypeInput each); the flags set what may be edited.</summary>
    Friend Sub Initialize(ByVal colInputs As Collection, ByVal sBlockName As String, ByVal sScriptRoot As String, ByVal bAllowAdd As Boolean, ByVal bAllowDelete As Boolean, ByVal bReadOnly As Boolean, ByVal bShowLong As Boolean, ByVal bReset As Boolean, ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter)
        msBlockName = sBlockName
        msScriptRoot = sScriptRoot
        ' A new table replaces the old one on each call, so any earlier edits made in the grid are
        ' dropped.
        mdtInputs = New DataTable("Inputs")
        mdtInputs.Columns.Add("Number", GetType(Integer))
        mdtInputs.Columns.Add("Signal", GetType(Integer))
        mdtInputs.Columns.Add("Type", GetType(Integer))
        ' Enabled starts True for every row. Only GrayOutInputs changes it, and GetValues never
        ' reads it back.
        mdtInputs.Columns.Add("Enabled", GetType(Boolean))
        If colInputs IsNot Nothing Then
            For Each tInput As modAIUtils.TypeInput In colInputs
                ' The enum values are stored as Integer. GetValues turns them back into
                ' enuSignalType and enuInputType with CType.
                mdtInputs.Rows.Add(tInput.nNumber, CInt(tInput.nSignal), CInt(tInput.nType), True)
            Next
        End If
        tdbAIEditor.SetDataBinding(mdtInputs, "", True)
    End Sub

    ''' <summary>The inputs as shown, one TypeInput each.</summary>
    Friend Sub GetValues(ByRef colInputs As Collection)
        Dim tInput As modAIUtils.TypeInput
        ' A new collection is always assigned, so callers get an empty collection rather than
        ' Nothing when no table exists yet.
        colInputs = New Collection
        If mdtInputs Is Nothing Then Exit Sub
        For Each oRow As DataRow In mdtInputs.Rows
            tInput = New modAIUtils.TypeInput With {.nNumber = CInt(oRow("Number")), .nSignal = CType(oRow("Signal"), modAIUtils.enuSignalType), .nType = CType(oRow("Type"), modAIUtils.enuInputType)}
            colInputs.Add(tInput)
        Next
    End Sub

    ''' <summary>The numbers of the selected inputs.</summary>
    Friend Function GetSelection() As Integer()
        Dim colNumbers As New List(Of Integer)
        Dim i As Integer
        If mdtInputs Is Nothing Then Return colNumbers.ToArray()
        For i = 0 To tdbAIEditor.SelectedRows.Count - 1
            ' Each selected grid row index is used directly as an index into mdtInputs.Rows to
            ' read that row's Number.
            colNumbers.Add(CInt(mdtInputs.Rows(tdbAIEditor.SelectedRows(i))("Number")))
        Next
        Return colNumbers.ToArray()
    End Function

    ''' <summary>Marks the inputs numbered in anInputs as not used.</summary>
    Friend Sub GrayOutInputs(ByVal anInputs() As Integer)
        ' If either argument is Nothing, no row changes.
        If mdtInputs Is Nothing Or anInputs Is Nothing Then Exit Sub
        For Each oRow As DataRow In mdtInputs.Rows
            ' Every row is rewritten, not only the listed ones. With anInputs {2, 5}, rows
            ' numbered 2 and 5 become False and all other rows True, so an earlier gray-out is
            ' undone for numbers no longer listed.
            oRow("Enabled") = Array.IndexOf(anInputs, CInt(oRow("Number"))) < 0
        Next
    End Sub

    ''' <summary>Removes the inputs numbered in anInputList.</summary>
    Friend Sub RemoveInputs(ByVal anInputList() As Integer, ByVal bShowLong As Boolean)
        Dim i As Integer
        If mdtInputs Is Nothing Or anInputList Is Nothing Then Exit Sub
        ' The loop runs backwards so that RemoveAt does not shift rows that have not been visited
        ' yet. Removing row 3 moves row 4 down to index 3, but index 3 has already been checked.
        For i = mdtInputs.Rows.Count - 1 To 0 Step -1
            If Array.IndexOf(anInputList, CInt(mdtInputs.Rows(i)("Number"))) >= 0 Then mdtInputs.Rows.RemoveAt(i)
        Next
        RaiseEvent RemoveListOfInputs()
    End Sub

    Private Sub tdbAIEditor_SelChange(ByVal sender As Object, ByVal e As EventArgs) Handles tdbAIEditor.Click
        RaiseEvent SelectedInputChanged()
    End Sub

End Class
