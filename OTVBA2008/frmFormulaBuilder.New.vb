Partial Public Class frmFormulaBuilder

    Public Sub New()
        ' Its settings live in the settings database's INI table, as the IDE's do.
        msINI_PATH = OTUtility2008.modAppUtils.AppPath & "\OT.otd"
        InitializeComponent()
        AddEditorControl()
    End Sub

End Class
