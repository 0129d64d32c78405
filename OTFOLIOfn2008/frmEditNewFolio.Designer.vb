Option Strict Off
Option Explicit On

Partial Class frmEditNewFolio
    Inherits AlbeTix.frmBase

    'Form overrides dispose to clean up the component list.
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

    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdSave As System.Windows.Forms.Button
    Friend WithEvents ttMain As System.Windows.Forms.ToolTip
    Friend WithEvents fraFolioInfo As System.Windows.Forms.GroupBox
    Friend WithEvents txtFolioName As System.Windows.Forms.TextBox
    Friend WithEvents lblFolioName As System.Windows.Forms.Label
    Friend WithEvents fraAssetInfo As System.Windows.Forms.GroupBox
    Friend WithEvents lblAssetsAvail As System.Windows.Forms.Label
    Friend WithEvents lblCurrentAssets As System.Windows.Forms.Label
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmEditNewFolio))
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdSave = New System.Windows.Forms.Button()
        Me.ttMain = New System.Windows.Forms.ToolTip(Me.components)
        Me.fraFolioInfo = New System.Windows.Forms.GroupBox()
        Me.txtFolioName = New System.Windows.Forms.TextBox()
        Me.lblFolioName = New System.Windows.Forms.Label()
        Me.fraAssetInfo = New System.Windows.Forms.GroupBox()
        Me.lblAssetsAvail = New System.Windows.Forms.Label()
        Me.lblCurrentAssets = New System.Windows.Forms.Label()
        Me.fraFolioInfo.SuspendLayout()
        Me.fraAssetInfo.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(100, 118)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(64, 24)
        Me.cmdCancel.TabIndex = 3
        Me.cmdCancel.Text = "&Cancel"
        '
        'cmdSave
        '
        Me.cmdSave.Location = New System.Drawing.Point(172, 118)
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.Size = New System.Drawing.Size(64, 24)
        Me.cmdSave.TabIndex = 4
        Me.cmdSave.Text = "&Save"
        '
        'ttMain
        '
        Me.ttMain.AutomaticDelay = 1000
        '
        'fraFolioInfo
        '
        Me.fraFolioInfo.Controls.Add(Me.txtFolioName)
        Me.fraFolioInfo.Controls.Add(Me.lblFolioName)
        Me.fraFolioInfo.Location = New System.Drawing.Point(4, 8)
        Me.fraFolioInfo.Name = "fraFolioInfo"
        Me.fraFolioInfo.Size = New System.Drawing.Size(232, 48)
        Me.fraFolioInfo.TabIndex = 12
        Me.fraFolioInfo.TabStop = False
        Me.fraFolioInfo.Text = "Folio Information"
        '
        'txtFolioName
        '
        Me.txtFolioName.Location = New System.Drawing.Point(128, 20)
        Me.txtFolioName.Name = "txtFolioName"
        Me.txtFolioName.Size = New System.Drawing.Size(98, 20)
        Me.txtFolioName.TabIndex = 0
        Me.txtFolioName.Text = ""
        '
        'lblFolioName
        '
        Me.lblFolioName.Location = New System.Drawing.Point(8, 22)
        Me.lblFolioName.Name = "lblFolioName"
        Me.lblFolioName.Size = New System.Drawing.Size(112, 16)
        Me.lblFolioName.TabIndex = 13
        Me.lblFolioName.Text = "Folio Name:"
        '
        'fraAssetInfo
        '
        Me.fraAssetInfo.Controls.Add(Me.lblAssetsAvail)
        Me.fraAssetInfo.Controls.Add(Me.lblCurrentAssets)
        Me.fraAssetInfo.Location = New System.Drawing.Point(4, 64)
        Me.fraAssetInfo.Name = "fraAssetInfo"
        Me.fraAssetInfo.Size = New System.Drawing.Size(232, 48)
        Me.fraAssetInfo.TabIndex = 14
        Me.fraAssetInfo.TabStop = False
        Me.fraAssetInfo.Text = "Asset Information"
        '
        'lblAssetsAvail
        '
        Me.lblAssetsAvail.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAssetsAvail.Location = New System.Drawing.Point(128, 22)
        Me.lblAssetsAvail.Name = "lblAssetsAvail"
        Me.lblAssetsAvail.Size = New System.Drawing.Size(96, 16)
        Me.lblAssetsAvail.TabIndex = 1
        Me.lblAssetsAvail.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblCurrentAssets
        '
        Me.lblCurrentAssets.Location = New System.Drawing.Point(8, 22)
        Me.lblCurrentAssets.Name = "lblCurrentAssets"
        Me.lblCurrentAssets.Size = New System.Drawing.Size(112, 16)
        Me.lblCurrentAssets.TabIndex = 17
        Me.lblCurrentAssets.Text = "Assets Available (%):"
        '
        'frmEditNewFolio
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(240, 148)
        Me.Controls.Add(Me.fraAssetInfo)
        Me.Controls.Add(Me.fraFolioInfo)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdSave)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmEditNewFolio"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Create New Folio"
        Me.fraFolioInfo.ResumeLayout(False)
        Me.fraAssetInfo.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
