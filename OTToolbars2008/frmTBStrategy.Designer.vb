Partial Class frmTBStrategy
    Inherits OTToolbars2008.frmTBBase

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmTBStrategy))
        Me.lblDescription = New System.Windows.Forms.Label()
        Me.cmdEdit = New System.Windows.Forms.Button()
        Me.cmbStrategy = New System.Windows.Forms.ComboBox()
        Me.SuspendLayout()
        '
        'lblDescription
        '
        Me.lblDescription.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDescription.Location = New System.Drawing.Point(16, 48)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(72, 16)
        Me.lblDescription.TabIndex = 2
        Me.lblDescription.Text = "Strategy:"
        '
        'cmdEdit
        '
        Me.cmdEdit.Image = CType(resources.GetObject("cmdEdit.Image"), System.Drawing.Image)
        Me.cmdEdit.Location = New System.Drawing.Point(248, 48)
        Me.cmdEdit.Name = "cmdEdit"
        Me.cmdEdit.Size = New System.Drawing.Size(32, 32)
        Me.cmdEdit.TabIndex = 3
        '
        'cmbStrategy
        '
        Me.cmbStrategy.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbStrategy.Location = New System.Drawing.Point(96, 48)
        Me.cmbStrategy.Name = "cmbStrategy"
        Me.cmbStrategy.Size = New System.Drawing.Size(144, 21)
        Me.cmbStrategy.TabIndex = 4
        '
        'frmTBStrategy
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(288, 96)
        Me.Controls.Add(Me.cmbStrategy)
        Me.Controls.Add(Me.cmdEdit)
        Me.Controls.Add(Me.lblDescription)
        Me.Name = "frmTBStrategy"
        Me.Text = "frmTBStrategy"
        Me.Controls.SetChildIndex(Me.lblDescription, 0)
        Me.Controls.SetChildIndex(Me.cmdEdit, 0)
        Me.Controls.SetChildIndex(Me.cmbStrategy, 0)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblDescription As System.Windows.Forms.Label
    Friend WithEvents cmdEdit As System.Windows.Forms.Button
    Friend WithEvents cmbStrategy As System.Windows.Forms.ComboBox
End Class
