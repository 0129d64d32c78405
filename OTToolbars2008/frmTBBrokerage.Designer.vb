Partial Class frmTBBrokerage
	Inherits frmTBBase

	'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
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
	Friend WithEvents lblDescription As System.Windows.Forms.Label
	Friend WithEvents cmbBrokers As System.Windows.Forms.ComboBox
	Friend WithEvents cmdLong As System.Windows.Forms.Button
	Friend WithEvents cmdShort As System.Windows.Forms.Button
	Friend WithEvents cmdExit As System.Windows.Forms.Button
	Friend WithEvents cmdNotifications As System.Windows.Forms.Button
	Friend WithEvents cmdAlerts As System.Windows.Forms.Button
    Friend WithEvents imgListDollar As System.Windows.Forms.ImageList
    Friend WithEvents cmdPortfolio As System.Windows.Forms.Button
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTBBrokerage))
        Me.lblDescription = New System.Windows.Forms.Label
        Me.cmbBrokers = New System.Windows.Forms.ComboBox
        Me.cmdLong = New System.Windows.Forms.Button
        Me.cmdShort = New System.Windows.Forms.Button
        Me.cmdExit = New System.Windows.Forms.Button
        Me.cmdNotifications = New System.Windows.Forms.Button
        Me.cmdPortfolio = New System.Windows.Forms.Button
        Me.cmdAlerts = New System.Windows.Forms.Button
        Me.imgListDollar = New System.Windows.Forms.ImageList(Me.components)
        Me.SuspendLayout()
        '
        'lblDescription
        '
        Me.lblDescription.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDescription.Location = New System.Drawing.Point(16, 56)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(64, 16)
        Me.lblDescription.TabIndex = 3
        Me.lblDescription.Text = "Broker:"
        '
        'cmbBrokers
        '
        Me.cmbBrokers.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbBrokers.Location = New System.Drawing.Point(88, 48)
        Me.cmbBrokers.Name = "cmbBrokers"
        Me.cmbBrokers.Size = New System.Drawing.Size(160, 21)
        Me.cmbBrokers.TabIndex = 4
        '
        'cmdLong
        '
        Me.cmdLong.Image = CType(resources.GetObject("cmdLong.Image"), System.Drawing.Image)
        Me.cmdLong.Location = New System.Drawing.Point(256, 48)
        Me.cmdLong.Name = "cmdLong"
        Me.cmdLong.Size = New System.Drawing.Size(24, 24)
        Me.cmdLong.TabIndex = 5
        '
        'cmdShort
        '
        Me.cmdShort.Image = CType(resources.GetObject("cmdShort.Image"), System.Drawing.Image)
        Me.cmdShort.Location = New System.Drawing.Point(288, 48)
        Me.cmdShort.Name = "cmdShort"
        Me.cmdShort.Size = New System.Drawing.Size(24, 24)
        Me.cmdShort.TabIndex = 6
        '
        'cmdExit
        '
        Me.cmdExit.Image = CType(resources.GetObject("cmdExit.Image"), System.Drawing.Image)
        Me.cmdExit.Location = New System.Drawing.Point(320, 48)
        Me.cmdExit.Name = "cmdExit"
        Me.cmdExit.Size = New System.Drawing.Size(24, 24)
        Me.cmdExit.TabIndex = 7
        '
        'cmdNotifications
        '
        Me.cmdNotifications.Image = CType(resources.GetObject("cmdNotifications.Image"), System.Drawing.Image)
        Me.cmdNotifications.Location = New System.Drawing.Point(352, 48)
        Me.cmdNotifications.Name = "cmdNotifications"
        Me.cmdNotifications.Size = New System.Drawing.Size(24, 24)
        Me.cmdNotifications.TabIndex = 8
        '
        'cmdPortfolio
        '
        Me.cmdPortfolio.Image = CType(resources.GetObject("cmdPortfolio.Image"), System.Drawing.Image)
        Me.cmdPortfolio.Location = New System.Drawing.Point(384, 48)
        Me.cmdPortfolio.Name = "cmdPortfolio"
        Me.cmdPortfolio.Size = New System.Drawing.Size(24, 24)
        Me.cmdPortfolio.TabIndex = 9
        '
        'cmdAlerts
        '
        Me.cmdAlerts.Image = CType(resources.GetObject("cmdAlerts.Image"), System.Drawing.Image)
        Me.cmdAlerts.Location = New System.Drawing.Point(416, 48)
        Me.cmdAlerts.Name = "cmdAlerts"
        Me.cmdAlerts.Size = New System.Drawing.Size(24, 24)
        Me.cmdAlerts.TabIndex = 10
        '
        'imgListDollar
        '
        Me.imgListDollar.ImageStream = CType(resources.GetObject("imgListDollar.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgListDollar.TransparentColor = System.Drawing.Color.Transparent
        Me.imgListDollar.Images.SetKeyName(0, "TBOrderDollar")
        Me.imgListDollar.Images.SetKeyName(1, "TBOrderDollarAlert")
        '
        'frmTBBrokerage
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(448, 80)
        Me.Controls.Add(Me.cmdAlerts)
        Me.Controls.Add(Me.cmdPortfolio)
        Me.Controls.Add(Me.cmdNotifications)
        Me.Controls.Add(Me.cmdExit)
        Me.Controls.Add(Me.cmdShort)
        Me.Controls.Add(Me.cmdLong)
        Me.Controls.Add(Me.cmbBrokers)
        Me.Controls.Add(Me.lblDescription)
        MyBase.Name = "frmTBBrokerage"
        Me.Text = "frmTBBrokerage"
        Me.Controls.SetChildIndex(Me.lblDescription, 0)
        Me.Controls.SetChildIndex(Me.cmbBrokers, 0)
        Me.Controls.SetChildIndex(Me.cmdLong, 0)
        Me.Controls.SetChildIndex(Me.cmdShort, 0)
        Me.Controls.SetChildIndex(Me.cmdExit, 0)
        Me.Controls.SetChildIndex(Me.cmdNotifications, 0)
        Me.Controls.SetChildIndex(Me.cmdPortfolio, 0)
        Me.Controls.SetChildIndex(Me.cmdAlerts, 0)
        Me.ResumeLayout(False)

    End Sub

End Class
