Imports System.Windows.Forms

''' <summary>Settings of the ARM2R2 part: the tolerance (shown, taken from the voting part).</summary>
Public Class ctlBlockARM2R2
    Inherits AlbeTix.ctlBase

    Friend numTolerance As New NumericUpDown

    Public Sub New()
        Dim lblTolerance As New Label With {.Text = AlbeTix.modLocalize.TL("ARM2R2 tolerance (bars)"), .Location = New Drawing.Point(8, 11), .AutoSize = True}
        numTolerance.SetBounds(150, 8, 60, 21)
        ' The minimum stays at the NumericUpDown default of 0, so the range is 0 to 1000 bars.
        numTolerance.Maximum = 1000
        Me.Controls.AddRange(New Control() {lblTolerance, numTolerance})
        Me.Size = New Drawing.Size(230, 36)
    End Sub

    Friend Sub SetValues(ByVal nTolerance As Integer)
        ' Negative tolerances become 0. Values above 1000 are not clamped, and NumericUpDown
        ' rejects them with an exception.
        numTolerance.Value = Math.Max(0, nTolerance)
    End Sub

    Friend Function GetValues() As Integer
        ' The control shows no decimal places, so the value is a whole number of bars.
        Return CInt(numTolerance.Value)
    End Function

End Class
