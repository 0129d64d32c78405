Partial Public Class frmIDE

    Private Const MODULE_NAME As String = "frmIDE"

    Public Sub New()
        ' Created here because ShowDebugMessage and SetFiles use both without checking for
        ' Nothing.
        msDebugMsg = New System.Text.StringBuilder
        moFilePathTable = New SortedList
        InitializeComponent()
        InitializeEditorControl()
    End Sub

End Class
