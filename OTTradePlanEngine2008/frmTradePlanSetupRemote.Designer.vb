<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTradePlanSetupRemote
#Region "Windows Form Designer generated code "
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

    Friend WithEvents fraOrderSetup As System.Windows.Forms.GroupBox
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdSubmit As System.Windows.Forms.Button
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    Friend WithEvents lblQuantity As System.Windows.Forms.Label
    Friend WithEvents txtQuantity As System.Windows.Forms.TextBox
    Friend WithEvents lblTradePlan As System.Windows.Forms.Label
    Friend WithEvents lstTemplates As System.Windows.Forms.ComboBox
    Friend WithEvents epValidator As System.Windows.Forms.ErrorProvider
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.fraOrderSetup = New System.Windows.Forms.GroupBox
        Me.lstTemplates = New System.Windows.Forms.ComboBox
        Me.lblTradePlan = New System.Windows.Forms.Label
        Me.txtQuantity = New System.Windows.Forms.TextBox
        Me.lblQuantity = New System.Windows.Forms.Label
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdSubmit = New System.Windows.Forms.Button
        Me.epValidator = New System.Windows.Forms.ErrorProvider
        Me.fraOrderSetup.SuspendLayout()
        Me.SuspendLayout()
        '
        'fraOrderSetup
        '
        Me.fraOrderSetup.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.fraOrderSetup.Controls.Add(Me.lstTemplates)
        Me.fraOrderSetup.Controls.Add(Me.lblTradePlan)
        Me.fraOrderSetup.Controls.Add(Me.txtQuantity)
        Me.fraOrderSetup.Controls.Add(Me.lblQuantity)
        Me.fraOrderSetup.Location = New System.Drawing.Point(4, 4)
        Me.fraOrderSetup.Name = "fraOrderSetup"
        Me.fraOrderSetup.Size = New System.Drawing.Size(195, 68)
        Me.fraOrderSetup.TabIndex = 0
        Me.fraOrderSetup.TabStop = False
        Me.fraOrderSetup.Text = "Initial Order Settings"
        '
        'lstTemplates
        '
        Me.lstTemplates.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstTemplates.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.lstTemplates.Location = New System.Drawing.Point(64, 16)
        Me.lstTemplates.Name = "lstTemplates"
        Me.lstTemplates.Size = New System.Drawing.Size(126, 21)
        Me.lstTemplates.TabIndex = 19
        '
        'lblTradePlan
        '
        Me.lblTradePlan.Location = New System.Drawing.Point(8, 20)
        Me.lblTradePlan.Name = "lblTradePlan"
        Me.lblTradePlan.Size = New System.Drawing.Size(52, 16)
        Me.lblTradePlan.TabIndex = 2
        Me.lblTradePlan.Text = "Plan:"
        '
        'txtQuantity
        '
        Me.txtQuantity.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtQuantity.Location = New System.Drawing.Point(64, 42)
        Me.txtQuantity.Name = "txtQuantity"
        Me.txtQuantity.Size = New System.Drawing.Size(124, 20)
        Me.txtQuantity.TabIndex = 1
        Me.txtQuantity.Text = "0"
        '
        'lblQuantity
        '
        Me.lblQuantity.Location = New System.Drawing.Point(8, 44)
        Me.lblQuantity.Name = "lblQuantity"
        Me.lblQuantity.Size = New System.Drawing.Size(52, 16)
        Me.lblQuantity.TabIndex = 0
        Me.lblQuantity.Text = "Quantity:"
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.Location = New System.Drawing.Point(64, 76)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(64, 24)
        Me.cmdCancel.TabIndex = 4
        Me.cmdCancel.Text = "Cancel"
        '
        'cmdSubmit
        '
        Me.cmdSubmit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSubmit.Location = New System.Drawing.Point(134, 76)
        Me.cmdSubmit.Name = "cmdSubmit"
        Me.cmdSubmit.Size = New System.Drawing.Size(64, 24)
        Me.cmdSubmit.TabIndex = 5
        Me.cmdSubmit.Text = "Submit"
        '
        'epValidator
        '
        Me.epValidator.ContainerControl = Me
        '
        'frmTradePlanSetupRemote
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(202, 104)
        Me.Controls.Add(Me.cmdSubmit)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.fraOrderSetup)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmTradePlanSetupRemote"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Order"
        Me.TopMost = True
        Me.fraOrderSetup.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
#End Region
End Class
