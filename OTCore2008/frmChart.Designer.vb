<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmChart
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.mctlChart = New OTCore2008.ctlChart()
        Me.SuspendLayout()
        '
        'mctlChart
        '
        Me.mctlChart.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.mctlChart.Location = New System.Drawing.Point(0, 0)
        Me.mctlChart.Name = "mctlChart"
        Me.mctlChart.Size = New System.Drawing.Size(554, 327)
        Me.mctlChart.SymbolObject = Nothing
        Me.mctlChart.TabIndex = 0
        '
        'frmChart
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(551, 324)
        Me.Controls.Add(Me.mctlChart)
        Me.Name = "frmChart"
        Me.Text = "frmChart"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents mctlChart As OTCore2008.ctlChart
End Class
