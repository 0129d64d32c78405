<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmTBTutorials
    Inherits OTToolbars2008.frmTBBase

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTBTutorials))
        Me.cmdEducationLarge = New System.Windows.Forms.Button()
        Me.cmdEducationSmall = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'cmdEducationLarge
        '
        Me.cmdEducationLarge.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.cmdEducationLarge.Image = CType(resources.GetObject("cmdEducationLarge.Image"), System.Drawing.Image)
        Me.cmdEducationLarge.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdEducationLarge.Location = New System.Drawing.Point(13, 42)
        Me.cmdEducationLarge.Margin = New System.Windows.Forms.Padding(0)
        Me.cmdEducationLarge.Name = "cmdEducationLarge"
        Me.cmdEducationLarge.Size = New System.Drawing.Size(135, 28)
        Me.cmdEducationLarge.TabIndex = 3
        Me.cmdEducationLarge.Text = " Tutorials"
        Me.cmdEducationLarge.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdEducationLarge.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdEducationLarge.UseVisualStyleBackColor = True
        '
        'cmdEducationSmall
        '
        Me.cmdEducationSmall.Image = CType(resources.GetObject("cmdEducationSmall.Image"), System.Drawing.Image)
        Me.cmdEducationSmall.Location = New System.Drawing.Point(168, 42)
        Me.cmdEducationSmall.Name = "cmdEducationSmall"
        Me.cmdEducationSmall.Size = New System.Drawing.Size(31, 28)
        Me.cmdEducationSmall.TabIndex = 4
        Me.cmdEducationSmall.UseVisualStyleBackColor = True
        '
        'frmTBTutorials
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(273, 82)
        Me.Controls.Add(Me.cmdEducationSmall)
        Me.Controls.Add(Me.cmdEducationLarge)
        Me.Name = "frmTBTutorials"
        Me.Text = "frmTBEducation"
        Me.Controls.SetChildIndex(Me.cmdEducationLarge, 0)
        Me.Controls.SetChildIndex(Me.cmdEducationSmall, 0)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cmdEducationLarge As System.Windows.Forms.Button
    Friend WithEvents cmdEducationSmall As System.Windows.Forms.Button
End Class
