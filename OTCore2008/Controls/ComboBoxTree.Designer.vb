Option Explicit On 

Imports System.Windows.Forms

Namespace Controls
Partial Class ComboBoxTree

    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents ComboBox As ComboBoxTree_ComboBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        ComboBox = New ComboBoxTree_ComboBox
        SuspendLayout()
        ComboBox.Dock = DockStyle.Top
        ComboBox.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        ComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        ComboBox.ItemHeight = 16
        ComboBox.Location = New System.Drawing.Point(0, 0)
        ComboBox.Name = "ComboBox"
        ComboBox.SelectedItem = Nothing
        ComboBox.Size = New System.Drawing.Size(384, 22)
        ComboBox.TabIndex = 0
        BackColor = System.Drawing.SystemColors.Window
        Controls.Add(ComboBox)
        Name = "ComboBoxTree"
        Size = New System.Drawing.Size(384, 72)
        ResumeLayout(False)
    End Sub

End Class
End Namespace
