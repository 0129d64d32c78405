Option Strict Off
Option Explicit On

Partial Class frmParamValues
#Region "Windows Form Designer generated code "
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
      Friend WithEvents txtIncrement As System.Windows.Forms.TextBox
      Friend WithEvents optFixedValue As System.Windows.Forms.RadioButton
      Friend WithEvents optOptimize As System.Windows.Forms.RadioButton
      Friend WithEvents lblMin As System.Windows.Forms.Label
      Friend WithEvents lblMax As System.Windows.Forms.Label
      Friend WithEvents lblIncrement As System.Windows.Forms.Label
      Friend WithEvents lblFixed As System.Windows.Forms.Label
      Friend WithEvents txtDefault As System.Windows.Forms.TextBox
      Friend WithEvents cmdCancel As System.Windows.Forms.Button
      Friend WithEvents cmdOK As System.Windows.Forms.Button
      Friend WithEvents txtMax As System.Windows.Forms.TextBox
      Friend WithEvents txtMin As System.Windows.Forms.TextBox
      Friend WithEvents fraBoolean As System.Windows.Forms.GroupBox
      Friend WithEvents optTrue As System.Windows.Forms.RadioButton
      Friend WithEvents optFalse As System.Windows.Forms.RadioButton
      Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
      <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
      Me.components = New System.ComponentModel.Container()
      Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmParamValues))
      Me.txtIncrement = New System.Windows.Forms.TextBox()
      Me.txtMax = New System.Windows.Forms.TextBox()
      Me.txtMin = New System.Windows.Forms.TextBox()
      Me.optFixedValue = New System.Windows.Forms.RadioButton()
      Me.optOptimize = New System.Windows.Forms.RadioButton()
      Me.lblMin = New System.Windows.Forms.Label()
      Me.lblMax = New System.Windows.Forms.Label()
      Me.lblIncrement = New System.Windows.Forms.Label()
      Me.lblFixed = New System.Windows.Forms.Label()
      Me.txtDefault = New System.Windows.Forms.TextBox()
      Me.cmdCancel = New System.Windows.Forms.Button()
      Me.cmdOK = New System.Windows.Forms.Button()
      Me.fraBoolean = New System.Windows.Forms.GroupBox()
      Me.optTrue = New System.Windows.Forms.RadioButton()
      Me.optFalse = New System.Windows.Forms.RadioButton()
      Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
      Me.fraBoolean.SuspendLayout()
      Me.SuspendLayout()
      '
      'txtIncrement
      '
      Me.txtIncrement.Location = New System.Drawing.Point(128, 72)
      Me.txtIncrement.Name = "txtIncrement"
      Me.txtIncrement.Size = New System.Drawing.Size(64, 20)
      Me.txtIncrement.TabIndex = 3
      Me.txtIncrement.Text = ""
      '
      'txtMax
      '
      Me.txtMax.Location = New System.Drawing.Point(128, 48)
      Me.txtMax.Name = "txtMax"
      Me.txtMax.Size = New System.Drawing.Size(64, 20)
      Me.txtMax.TabIndex = 2
      Me.txtMax.Text = ""
      '
      'txtMin
      '
      Me.txtMin.Location = New System.Drawing.Point(128, 24)
      Me.txtMin.Name = "txtMin"
      Me.txtMin.Size = New System.Drawing.Size(64, 20)
      Me.txtMin.TabIndex = 1
      Me.txtMin.Text = ""
      '
      'optFixedValue
      '
      Me.optFixedValue.Location = New System.Drawing.Point(4, 100)
      Me.optFixedValue.Name = "optFixedValue"
      Me.optFixedValue.Size = New System.Drawing.Size(152, 20)
      Me.optFixedValue.TabIndex = 4
      Me.optFixedValue.Text = "Fixed Value"
      '
      'optOptimize
      '
      Me.optOptimize.Location = New System.Drawing.Point(4, 4)
      Me.optOptimize.Name = "optOptimize"
      Me.optOptimize.Size = New System.Drawing.Size(152, 20)
      Me.optOptimize.TabIndex = 0
      Me.optOptimize.Text = "Optimize Value"
      '
      'lblMin
      '
      Me.lblMin.Location = New System.Drawing.Point(28, 28)
      Me.lblMin.Name = "lblMin"
      Me.lblMin.Size = New System.Drawing.Size(92, 16)
      Me.lblMin.TabIndex = 17
      Me.lblMin.Text = "Min"
      '
      'lblMax
      '
      Me.lblMax.Location = New System.Drawing.Point(28, 52)
      Me.lblMax.Name = "lblMax"
      Me.lblMax.Size = New System.Drawing.Size(92, 16)
      Me.lblMax.TabIndex = 18
      Me.lblMax.Text = "Max"
      '
      'lblIncrement
      '
      Me.lblIncrement.Location = New System.Drawing.Point(28, 76)
      Me.lblIncrement.Name = "lblIncrement"
      Me.lblIncrement.Size = New System.Drawing.Size(92, 16)
      Me.lblIncrement.TabIndex = 19
      Me.lblIncrement.Text = "Increment"
      '
      'lblFixed
      '
      Me.lblFixed.Location = New System.Drawing.Point(28, 124)
      Me.lblFixed.Name = "lblFixed"
      Me.lblFixed.Size = New System.Drawing.Size(76, 16)
      Me.lblFixed.TabIndex = 21
      Me.lblFixed.Text = "Value"
      '
      'txtDefault
      '
      Me.txtDefault.Location = New System.Drawing.Point(128, 120)
      Me.txtDefault.Name = "txtDefault"
      Me.txtDefault.Size = New System.Drawing.Size(64, 20)
      Me.txtDefault.TabIndex = 5
      Me.txtDefault.Text = ""
      '
      'cmdCancel
      '
      Me.cmdCancel.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right)
      Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
      Me.cmdCancel.Location = New System.Drawing.Point(58, 190)
      Me.cmdCancel.Name = "cmdCancel"
      Me.cmdCancel.Size = New System.Drawing.Size(64, 24)
      Me.cmdCancel.TabIndex = 7
      Me.cmdCancel.Text = "&Cancel"
      '
      'cmdOK
      '
      Me.cmdOK.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right)
      Me.cmdOK.Location = New System.Drawing.Point(130, 190)
      Me.cmdOK.Name = "cmdOK"
      Me.cmdOK.Size = New System.Drawing.Size(64, 24)
      Me.cmdOK.TabIndex = 8
      Me.cmdOK.Text = "&OK"
      '
      'fraBoolean
      '
      Me.fraBoolean.Controls.Add(Me.optTrue)
      Me.fraBoolean.Controls.Add(Me.optFalse)
      Me.fraBoolean.Location = New System.Drawing.Point(112, 120)
      Me.fraBoolean.Name = "fraBoolean"
      Me.fraBoolean.Size = New System.Drawing.Size(84, 60)
      Me.fraBoolean.TabIndex = 6
      Me.fraBoolean.TabStop = False
      Me.fraBoolean.Text = "Boolean"
      '
      'optTrue
      '
      Me.optTrue.Checked = True
      Me.optTrue.Location = New System.Drawing.Point(8, 36)
      Me.optTrue.Name = "optTrue"
      Me.optTrue.Size = New System.Drawing.Size(72, 17)
      Me.optTrue.TabIndex = 1
      Me.optTrue.TabStop = True
      Me.optTrue.Text = "True"
      '
      'optFalse
      '
      Me.optFalse.Location = New System.Drawing.Point(8, 20)
      Me.optFalse.Name = "optFalse"
      Me.optFalse.Size = New System.Drawing.Size(72, 16)
      Me.optFalse.TabIndex = 0
      Me.optFalse.Text = "False"
      '
      'frmParamValues
      '
      Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
      Me.ClientSize = New System.Drawing.Size(198, 215)
      Me.Controls.Add(Me.cmdCancel)
      Me.Controls.Add(Me.cmdOK)
      Me.Controls.Add(Me.lblFixed)
      Me.Controls.Add(Me.txtDefault)
      Me.Controls.Add(Me.txtIncrement)
      Me.Controls.Add(Me.txtMax)
      Me.Controls.Add(Me.txtMin)
      Me.Controls.Add(Me.lblIncrement)
      Me.Controls.Add(Me.lblMax)
      Me.Controls.Add(Me.lblMin)
      Me.Controls.Add(Me.optOptimize)
      Me.Controls.Add(Me.optFixedValue)
      Me.Controls.Add(Me.fraBoolean)
      Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
      Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
      Me.MaximizeBox = False
      Me.MinimizeBox = False
      Me.Name = "frmParamValues"
      Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
      Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
      Me.Text = "Parameter Values"
      Me.fraBoolean.ResumeLayout(False)
      Me.ResumeLayout(False)

    End Sub
#End Region
End Class
