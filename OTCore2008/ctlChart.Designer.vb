<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctlChart
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.picPCD = New System.Windows.Forms.PictureBox
        Me.picSID = New System.Windows.Forms.PictureBox
        Me.SID = New ctlSID
        CType(Me.picPCD, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picSID, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'picPCD
        '
        Me.picPCD.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.picPCD.BackColor = System.Drawing.SystemColors.ControlLight
        Me.picPCD.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.picPCD.Location = New System.Drawing.Point(0, 0)
        Me.picPCD.Margin = New System.Windows.Forms.Padding(0)
        Me.picPCD.Name = "picPCD"
        Me.picPCD.Size = New System.Drawing.Size(520, 124)
        Me.picPCD.TabIndex = 0
        Me.picPCD.TabStop = False
        '
        'picSID
        '
        Me.picSID.BackColor = System.Drawing.SystemColors.Control
        Me.picSID.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.picSID.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.picSID.Location = New System.Drawing.Point(0, 126)
        Me.picSID.Margin = New System.Windows.Forms.Padding(0)
        Me.picSID.Name = "picSID"
        Me.picSID.Size = New System.Drawing.Size(523, 27)
        Me.picSID.TabIndex = 1
        Me.picSID.TabStop = False
        '
        'SID
        '
        Me.SID.AutoAdjustMargin = False
        Me.SID.AutoRedraw = False
        Me.SID.BackColor = System.Drawing.SystemColors.Control
        Me.SID.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SID.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.SID.DP = Nothing
        Me.SID.LeftMargin = 0
        Me.SID.LeftScale = False
        Me.SID.Location = New System.Drawing.Point(82, 50)
        Me.SID.Name = "SID"
        Me.SID.NumDays = 0.0!
        Me.SID.RightMargin = 0
        Me.SID.RightTBO = 0
        Me.SID.ShowEntryDelays = False
        Me.SID.ShowExitCodes = False
        Me.SID.ShowExitDelays = False
        Me.SID.ShowReinforcedSignals = False
        Me.SID.Size = New System.Drawing.Size(131, 91)
        Me.SID.TabIndex = 2
        Me.SID.TreeIndentation = 0
        Me.SID.TreeWidth = 0
        '
        'ctlChart
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.SID)
        Me.Controls.Add(Me.picSID)
        Me.Controls.Add(Me.picPCD)
        Me.Margin = New System.Windows.Forms.Padding(0)
        Me.Name = "ctlChart"
        Me.Size = New System.Drawing.Size(523, 153)
        CType(Me.picPCD, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picSID, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents picPCD As System.Windows.Forms.PictureBox
    Friend WithEvents picSID As System.Windows.Forms.PictureBox
    Friend WithEvents SID As ctlSID

End Class
