Partial Public Class frmIDE

    Private Const MODULE_NAME As String = "frmIDE"

    Public Sub New()
        InitializeComponent()
        InitializeEditorControl()
    End Sub

End Class
