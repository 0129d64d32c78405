<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProfileCopy
    Inherits AlbeTix.frmBase

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblCopyTo = New System.Windows.Forms.Label
        Me.txtCopyTo = New System.Windows.Forms.TextBox
        Me.fraDescription = New System.Windows.Forms.GroupBox
        Me.lblDescription = New System.Windows.Forms.Label
        Me.cmdCopy = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmbProfiles = New OTCore2008.ctlComboBox
        Me.fraDescription.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblCopyTo
        '
        Me.lblCopyTo.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        Me.lblCopyTo.Location = New System.Drawing.Point(3, 235)
        Me.lblCopyTo.Name = "lblCopyTo"
        Me.lblCopyTo.Size = New System.Drawing.Size(249, 19)
        Me.lblCopyTo.TabIndex = 1
        Me.lblCopyTo.Text = "Copy to:"
        '
        'txtCopyTo
        '
        Me.txtCopyTo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtCopyTo.Location = New System.Drawing.Point(6, 257)
        Me.txtCopyTo.Name = "txtCopyTo"
        Me.txtCopyTo.Size = New System.Drawing.Size(244, 20)
        Me.txtCopyTo.TabIndex = 2
        '
        'fraDescription
        '
        Me.fraDescription.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraDescription.Controls.Add(Me.lblDescription)
        Me.fraDescription.Location = New System.Drawing.Point(6, 283)
        Me.fraDescription.Name = "fraDescription"
        Me.fraDescription.Size = New System.Drawing.Size(244, 56)
        Me.fraDescription.TabIndex = 3
        Me.fraDescription.TabStop = False
        Me.fraDescription.Text = "Description"
        '
        'lblDescription
        '
        Me.lblDescription.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lblDescription.Location = New System.Drawing.Point(9, 16)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(229, 29)
        Me.lblDescription.TabIndex = 0
        Me.lblDescription.Text = "Description"
        '
        'cmdCopy
        '
        Me.cmdCopy.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCopy.Location = New System.Drawing.Point(183, 5)
        Me.cmdCopy.Name = "cmdCopy"
        Me.cmdCopy.Size = New System.Drawing.Size(67, 26)
        Me.cmdCopy.TabIndex = 4
        Me.cmdCopy.Text = "Copy"
        Me.cmdCopy.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(183, 37)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(67, 26)
        Me.cmdCancel.TabIndex = 5
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmbProfiles
        '
        Me.cmbProfiles.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbProfiles.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Append
        Me.cmbProfiles.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.cmbProfiles.DropDownStyle = System.Windows.Forms.ComboBoxStyle.Simple
        Me.cmbProfiles.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbProfiles.FormattingEnabled = True
        Me.cmbProfiles.IntegralHeight = False
        Me.cmbProfiles.Location = New System.Drawing.Point(6, 5)
        Me.cmbProfiles.Name = "cmbProfiles"
        Me.cmbProfiles.Size = New System.Drawing.Size(164, 215)
        Me.cmbProfiles.TabIndex = 0
        '
        'frmProfileCopy
        '
        Me.AcceptButton = Me.cmdCopy
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(254, 341)
        Me.Controls.Add(Me.cmbProfiles)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdCopy)
        Me.Controls.Add(Me.fraDescription)
        Me.Controls.Add(Me.txtCopyTo)
        Me.Controls.Add(Me.lblCopyTo)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(262, 227)
        Me.Name = "frmProfileCopy"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.WindowsDefaultLocation
        Me.Text = "Copy Profile"
        Me.TopMost = True
        Me.fraDescription.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblCopyTo As System.Windows.Forms.Label
    Friend WithEvents txtCopyTo As System.Windows.Forms.TextBox
    Friend WithEvents fraDescription As System.Windows.Forms.GroupBox
    Friend WithEvents cmdCopy As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents lblDescription As System.Windows.Forms.Label
    Friend WithEvents cmbProfiles As OTCore2008.ctlComboBox
End Class
