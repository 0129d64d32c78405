Partial Class frmPlottableSettings

#Region " Form Override Methods "

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdDefaultValues As System.Windows.Forms.Button
    Friend WithEvents lblctlPlottableSettings As System.Windows.Forms.Label

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.cmdOK = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdDefaultValues = New System.Windows.Forms.Button
        Me.lblctlPlottableSettings = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'cmdOK
        '
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.Location = New System.Drawing.Point(284, 428)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(68, 24)
        Me.cmdOK.TabIndex = 1
        Me.cmdOK.Text = "OK"
        '
        'cmdCancel
        '
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(204, 428)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(72, 24)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Text = "Cancel"
        '
        'cmdDefaultValues
        '
        Me.cmdDefaultValues.Location = New System.Drawing.Point(4, 428)
        Me.cmdDefaultValues.Name = "cmdDefaultValues"
        Me.cmdDefaultValues.Size = New System.Drawing.Size(104, 24)
        Me.cmdDefaultValues.TabIndex = 3
        Me.cmdDefaultValues.Text = "Restore &Defaults"
        '
        'lblctlPlottableSettings
        '
        Me.lblctlPlottableSettings.Location = New System.Drawing.Point(4, 0)
        Me.lblctlPlottableSettings.Name = "lblctlPlottableSettings"
        Me.lblctlPlottableSettings.Size = New System.Drawing.Size(352, 196)
        Me.lblctlPlottableSettings.TabIndex = 4
        Me.lblctlPlottableSettings.Text = "ctlPlottableSettings"
        Me.lblctlPlottableSettings.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblctlPlottableSettings.Visible = False
        '
        'frmPlottableSettings
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(356, 455)
        Me.Controls.Add(Me.lblctlPlottableSettings)
        Me.Controls.Add(Me.cmdDefaultValues)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmPlottableSettings"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "frmPlottableSettings"
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
