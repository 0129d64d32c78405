''' <summary>
''' Progress window of a training run: the score block shows it and calls Run, which trains the
''' long and short networks (and the dynamic or clustering ones in atNN) from the samples the
''' block collected in the strategy database.
''' </summary>
Public Class frmNNRun
    Inherits System.Windows.Forms.Form

    Private WithEvents lblStatus As New System.Windows.Forms.Label

    Public Sub New()
        Me.Text = "Neural Network Training"
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.ClientSize = New System.Drawing.Size(360, 60)
        lblStatus.Dock = System.Windows.Forms.DockStyle.Fill
        lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.Controls.Add(lblStatus)
    End Sub

    Public Sub Run(ByVal sUniqueID As String, ByVal sSymbol As String, ByRef atNN() As CDynamicClusterNetwork, ByVal oLongNN As CNeuralNetwork, ByVal oShortNN As CNeuralNetwork, ByVal anLongInputTypes() As Integer, ByVal anShortInputTypes() As Integer, ByVal bFlag As Boolean)
        Throw New NotImplementedException()
    End Sub

End Class
