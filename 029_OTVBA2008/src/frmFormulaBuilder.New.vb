Partial Public Class frmFormulaBuilder

    Public Sub New()
        InitializeComponent()
        AddEditorControl()
    End Sub

End Class
