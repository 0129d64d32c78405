<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEditNewSecurity
    Inherits AlbeTix.frmBase

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE:  The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmEditNewSecurity))
        Me.ttMain = New System.Windows.Forms.ToolTip(Me.components)
        Me.fraSecurityInfo = New System.Windows.Forms.GroupBox
        Me.txtTargetPercent = New System.Windows.Forms.TextBox
        Me.txtSymbol = New System.Windows.Forms.TextBox
        Me.lblTargetAllocation = New System.Windows.Forms.Label
        Me.lblSymbol = New System.Windows.Forms.Label
        Me.cmdClose = New System.Windows.Forms.Button
        Me.cmdSave = New System.Windows.Forms.Button
        Me.fraAssetInfo = New System.Windows.Forms.GroupBox
        Me.lblAssetsAvail = New System.Windows.Forms.Label
        Me.lblCurrentAssets = New System.Windows.Forms.Label
        Me.fraSecurityInfo.SuspendLayout()
        Me.fraAssetInfo.SuspendLayout()
        Me.SuspendLayout()
        '
        'ttMain
        '
        Me.ttMain.AutomaticDelay = 1000
        '
        'fraSecurityInfo
        '
        Me.fraSecurityInfo.Controls.Add(Me.txtTargetPercent)
        Me.fraSecurityInfo.Controls.Add(Me.txtSymbol)
        Me.fraSecurityInfo.Controls.Add(Me.lblTargetAllocation)
        Me.fraSecurityInfo.Controls.Add(Me.lblSymbol)
        Me.fraSecurityInfo.Location = New System.Drawing.Point(4, 64)
        Me.fraSecurityInfo.Name = "fraSecurityInfo"
        Me.fraSecurityInfo.Size = New System.Drawing.Size(192, 72)
        Me.fraSecurityInfo.TabIndex = 8
        Me.fraSecurityInfo.TabStop = False
        Me.fraSecurityInfo.Text = "Security Information"
        '
        'txtTargetPercent
        '
        Me.txtTargetPercent.Location = New System.Drawing.Point(128, 43)
        Me.txtTargetPercent.Name = "txtTargetPercent"
        Me.txtTargetPercent.Size = New System.Drawing.Size(58, 20)
        Me.txtTargetPercent.TabIndex = 2
        Me.txtTargetPercent.Text = "0.00"
        Me.txtTargetPercent.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txtSymbol
        '
        Me.txtSymbol.Location = New System.Drawing.Point(128, 18)
        Me.txtSymbol.Name = "txtSymbol"
        Me.txtSymbol.Size = New System.Drawing.Size(58, 20)
        Me.txtSymbol.TabIndex = 1
        Me.txtSymbol.Text = ""
        '
        'lblTargetAllocation
        '
        Me.lblTargetAllocation.Location = New System.Drawing.Point(8, 46)
        Me.lblTargetAllocation.Name = "lblTargetAllocation"
        Me.lblTargetAllocation.Size = New System.Drawing.Size(116, 16)
        Me.lblTargetAllocation.TabIndex = 12
        Me.lblTargetAllocation.Text = "Target Allocation (%):"
        '
        'lblSymbol
        '
        Me.lblSymbol.Location = New System.Drawing.Point(8, 22)
        Me.lblSymbol.Name = "lblSymbol"
        Me.lblSymbol.Size = New System.Drawing.Size(112, 14)
        Me.lblSymbol.TabIndex = 10
        Me.lblSymbol.Text = "Symbol:"
        '
        'cmdClose
        '
        Me.cmdClose.Location = New System.Drawing.Point(62, 142)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(64, 24)
        Me.cmdClose.TabIndex = 3
        Me.cmdClose.Text = "&Close"
        '
        'cmdSave
        '
        Me.cmdSave.Location = New System.Drawing.Point(132, 142)
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.Size = New System.Drawing.Size(64, 24)
        Me.cmdSave.TabIndex = 4
        Me.cmdSave.Text = "&Save"
        '
        'fraAssetInfo
        '
        Me.fraAssetInfo.Controls.Add(Me.lblAssetsAvail)
        Me.fraAssetInfo.Controls.Add(Me.lblCurrentAssets)
        Me.fraAssetInfo.Location = New System.Drawing.Point(4, 8)
        Me.fraAssetInfo.Name = "fraAssetInfo"
        Me.fraAssetInfo.Size = New System.Drawing.Size(192, 48)
        Me.fraAssetInfo.TabIndex = 18
        Me.fraAssetInfo.TabStop = False
        Me.fraAssetInfo.Text = "Asset Information"
        '
        'lblAssetsAvail
        '
        Me.lblAssetsAvail.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAssetsAvail.Location = New System.Drawing.Point(124, 22)
        Me.lblAssetsAvail.Name = "lblAssetsAvail"
        Me.lblAssetsAvail.Size = New System.Drawing.Size(62, 16)
        Me.lblAssetsAvail.TabIndex = 0
        Me.lblAssetsAvail.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblCurrentAssets
        '
        Me.lblCurrentAssets.Location = New System.Drawing.Point(8, 22)
        Me.lblCurrentAssets.Name = "lblCurrentAssets"
        Me.lblCurrentAssets.Size = New System.Drawing.Size(112, 16)
        Me.lblCurrentAssets.TabIndex = 10
        Me.lblCurrentAssets.Text = "Assets Available (%):"
        '
        'frmEditNewSecurity
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(200, 172)
        Me.Controls.Add(Me.fraAssetInfo)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.cmdSave)
        Me.Controls.Add(Me.fraSecurityInfo)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmEditNewSecurity"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Add Security"
        Me.TopMost = True
        Me.fraSecurityInfo.ResumeLayout(False)
        Me.fraAssetInfo.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ttMain As System.Windows.Forms.ToolTip
    Friend WithEvents txtTargetPercent As System.Windows.Forms.TextBox
    Friend WithEvents txtSymbol As System.Windows.Forms.TextBox
    Friend WithEvents lblTargetAllocation As System.Windows.Forms.Label
    Friend WithEvents lblSymbol As System.Windows.Forms.Label
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents cmdSave As System.Windows.Forms.Button
    Friend WithEvents fraAssetInfo As System.Windows.Forms.GroupBox
    Friend WithEvents lblAssetsAvail As System.Windows.Forms.Label
    Friend WithEvents lblCurrentAssets As System.Windows.Forms.Label
    Friend WithEvents fraSecurityInfo As System.Windows.Forms.GroupBox
End Class
