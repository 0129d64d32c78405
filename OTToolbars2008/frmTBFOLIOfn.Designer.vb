Partial Friend Class frmTBFOLIOfn
	Inherits OTToolbars2008.frmTBBase

#Region " Windows Form Designer generated code "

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

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmTBFOLIOfn))
		Me.cmdFOLIOfnSmall = New System.Windows.Forms.Button
		Me.cmdFOLIOfnLarge = New System.Windows.Forms.Button
		Me.SuspendLayout()
		'
		'cmdFOLIOfnSmall
		'
		Me.cmdFOLIOfnSmall.Image = CType(resources.GetObject("cmdFOLIOfnSmall.Image"), System.Drawing.Image)
		Me.cmdFOLIOfnSmall.Location = New System.Drawing.Point(8, 64)
		Me.cmdFOLIOfnSmall.Name = "cmdFOLIOfnSmall"
		Me.cmdFOLIOfnSmall.Size = New System.Drawing.Size(40, 32)
		Me.cmdFOLIOfnSmall.TabIndex = 2
		'
		'cmdFOLIOfnLarge
		'
		Me.cmdFOLIOfnLarge.Image = CType(resources.GetObject("cmdFOLIOfnLarge.Image"), System.Drawing.Image)
		Me.cmdFOLIOfnLarge.Location = New System.Drawing.Point(64, 64)
		Me.cmdFOLIOfnLarge.Name = "cmdFOLIOfnLarge"
		Me.cmdFOLIOfnLarge.Size = New System.Drawing.Size(96, 32)
		Me.cmdFOLIOfnLarge.TabIndex = 3
		'
		'frmTBFOLIOfn
		'
		Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
		Me.ClientSize = New System.Drawing.Size(192, 112)
		Me.Controls.Add(Me.cmdFOLIOfnLarge)
		Me.Controls.Add(Me.cmdFOLIOfnSmall)
		Me.Name = "frmTBFOLIOfn"
		Me.Text = "frmTBFOLIOfn"
		Me.Controls.SetChildIndex(Me.cmdFOLIOfnSmall, 0)
		Me.Controls.SetChildIndex(Me.cmdFOLIOfnLarge, 0)
		Me.ResumeLayout(False)

	End Sub

	Friend WithEvents cmdFOLIOfnSmall As System.Windows.Forms.Button
	Friend WithEvents cmdFOLIOfnLarge As System.Windows.Forms.Button

#End Region

End Class
