<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDataPeriodsAdd
    Inherits AlbeTix.frmBase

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
        Me.lblSpecify = New System.Windows.Forms.Label()
        Me.optDaily = New System.Windows.Forms.RadioButton()
        Me.optWeekly = New System.Windows.Forms.RadioButton()
        Me.optMinute = New System.Windows.Forms.RadioButton()
        Me.txtCompression = New System.Windows.Forms.TextBox()
        Me.txtNumBars = New System.Windows.Forms.TextBox()
        Me.lblNumBars = New System.Windows.Forms.Label()
        Me.chkVote = New System.Windows.Forms.CheckBox()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.lblMinutes = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblSpecify
        '
        Me.lblSpecify.AutoSize = True
        Me.lblSpecify.Location = New System.Drawing.Point(5, 9)
        Me.lblSpecify.Name = "lblSpecify"
        Me.lblSpecify.Size = New System.Drawing.Size(241, 13)
        Me.lblSpecify.TabIndex = 0
        Me.lblSpecify.Text = "Specify the periodicity and compression to create:"
        '
        'optDaily
        '
        Me.optDaily.AutoSize = True
        Me.optDaily.Location = New System.Drawing.Point(8, 35)
        Me.optDaily.Name = "optDaily"
        Me.optDaily.Size = New System.Drawing.Size(48, 17)
        Me.optDaily.TabIndex = 1
        Me.optDaily.TabStop = True
        Me.optDaily.Text = "Daily"
        Me.optDaily.UseVisualStyleBackColor = True
        '
        'optWeekly
        '
        Me.optWeekly.AutoSize = True
        Me.optWeekly.Location = New System.Drawing.Point(77, 35)
        Me.optWeekly.Name = "optWeekly"
        Me.optWeekly.Size = New System.Drawing.Size(61, 17)
        Me.optWeekly.TabIndex = 2
        Me.optWeekly.TabStop = True
        Me.optWeekly.Text = "Weekly"
        Me.optWeekly.UseVisualStyleBackColor = True
        '
        'optMinute
        '
        Me.optMinute.AutoSize = True
        Me.optMinute.Checked = True
        Me.optMinute.Location = New System.Drawing.Point(161, 35)
        Me.optMinute.Name = "optMinute"
        Me.optMinute.Size = New System.Drawing.Size(57, 17)
        Me.optMinute.TabIndex = 3
        Me.optMinute.TabStop = True
        Me.optMinute.Text = "Minute"
        Me.optMinute.UseVisualStyleBackColor = True
        '
        'txtCompression
        '
        Me.txtCompression.Location = New System.Drawing.Point(224, 34)
        Me.txtCompression.MaxLength = 4
        Me.txtCompression.Name = "txtCompression"
        Me.txtCompression.Size = New System.Drawing.Size(46, 20)
        Me.txtCompression.TabIndex = 4
        '
        'txtNumBars
        '
        Me.txtNumBars.Location = New System.Drawing.Point(8, 71)
        Me.txtNumBars.MaxLength = 6
        Me.txtNumBars.Name = "txtNumBars"
        Me.txtNumBars.Size = New System.Drawing.Size(66, 20)
        Me.txtNumBars.TabIndex = 6
        '
        'lblNumBars
        '
        Me.lblNumBars.AutoSize = True
        Me.lblNumBars.Location = New System.Drawing.Point(80, 74)
        Me.lblNumBars.Name = "lblNumBars"
        Me.lblNumBars.Size = New System.Drawing.Size(114, 13)
        Me.lblNumBars.TabIndex = 7
        Me.lblNumBars.Text = "Number of bars to load"
        '
        'chkVote
        '
        Me.chkVote.AutoSize = True
        Me.chkVote.Location = New System.Drawing.Point(8, 106)
        Me.chkVote.Name = "chkVote"
        Me.chkVote.Size = New System.Drawing.Size(84, 17)
        Me.chkVote.TabIndex = 8
        Me.chkVote.Text = "To be voted"
        Me.chkVote.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(252, 135)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(68, 25)
        Me.cmdOK.TabIndex = 10
        Me.cmdOK.Text = "&OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(178, 135)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(68, 25)
        Me.cmdCancel.TabIndex = 9
        Me.cmdCancel.Text = "&Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'lblMinutes
        '
        Me.lblMinutes.AutoSize = True
        Me.lblMinutes.Location = New System.Drawing.Point(276, 37)
        Me.lblMinutes.Name = "lblMinutes"
        Me.lblMinutes.Size = New System.Drawing.Size(44, 13)
        Me.lblMinutes.TabIndex = 5
        Me.lblMinutes.Text = "Minutes"
        '
        'frmDataPeriodsAdd
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(327, 166)
        Me.Controls.Add(Me.lblMinutes)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.chkVote)
        Me.Controls.Add(Me.lblNumBars)
        Me.Controls.Add(Me.txtNumBars)
        Me.Controls.Add(Me.txtCompression)
        Me.Controls.Add(Me.optMinute)
        Me.Controls.Add(Me.optWeekly)
        Me.Controls.Add(Me.optDaily)
        Me.Controls.Add(Me.lblSpecify)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmDataPeriodsAdd"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Add Periods"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblSpecify As System.Windows.Forms.Label
    Friend WithEvents optDaily As System.Windows.Forms.RadioButton
    Friend WithEvents optWeekly As System.Windows.Forms.RadioButton
    Friend WithEvents optMinute As System.Windows.Forms.RadioButton
    Friend WithEvents txtCompression As System.Windows.Forms.TextBox
    Friend WithEvents txtNumBars As System.Windows.Forms.TextBox
    Friend WithEvents lblNumBars As System.Windows.Forms.Label
    Friend WithEvents chkVote As System.Windows.Forms.CheckBox
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents lblMinutes As System.Windows.Forms.Label

End Class
