Imports System.Windows.Forms

''' <summary>Settings of a ranking block: the criterion and how many of the best lines pass (0 = all).</summary>
Public Class ctlBlockSystemRanking
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Uses the NumericUpDown default range of 0 to 100.
    ''' </summary>
    Friend numRateBy As New NumericUpDown
    Friend numBest As New NumericUpDown

    Public Sub New()
        Dim lblRate As New Label With {.Text = AlbeTix.modLocalize.TL("Rate systems by"), .Location = New Drawing.Point(8, 11), .AutoSize = True}
        Dim lblBest As New Label With {.Text = AlbeTix.modLocalize.TL("Best systems (0 = all)"), .Location = New Drawing.Point(8, 41), .AutoSize = True}
        numRateBy.SetBounds(150, 8, 60, 21)
        numBest.SetBounds(150, 38, 60, 21)
        ' 0 means all lines pass, so the range is 0 to 1000.
        numBest.Maximum = 1000
        Me.Controls.AddRange(New Control() {lblRate, numRateBy, lblBest, numBest})
        Me.Size = New Drawing.Size(230, 70)
    End Sub

    Friend Sub SetValues(ByVal nRateBy As Integer, ByVal nNumBest As Integer, ByVal bEnabled As Boolean)
        ' Not clamped: a value outside 0 to 100 makes NumericUpDown throw.
        numRateBy.Value = nRateBy
        ' Negative counts become 0, which means all.
        numBest.Value = Math.Max(0, nNumBest)
        ' Disabling the user control also disables both number boxes inside it.
        Me.Enabled = bEnabled
    End Sub

    Friend Sub GetValues(ByRef nRateBy As Integer, ByRef nNumBest As Integer)
        nRateBy = CInt(numRateBy.Value)
        nNumBest = CInt(numBest.Value)
    End Sub

End Class
