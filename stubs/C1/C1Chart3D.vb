' Stand-in for ComponentOne's 3D chart control (C1.Win.C1Chart3D.C1Chart3D). The program only places
' it on a form (OTStrategyWizard2008 frmStrategyFinder) and gives it a designer PropBag; no code hands it data, so
' it draws its three axes, empty.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Namespace C1.Win.C1Chart3D

    Public Class C1Chart3D
        Inherits Control
        Implements ISupportInitialize

        Public Sub New()
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
            BackColor = SystemColors.Window
        End Sub

        ''' <summary>The saved layout of the designer.</summary>
        Public Property PropBag() As String

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            ' Origin at the lower left; x to the right, y up, z drawn receding at 30 degrees.
            Dim oOrigin As New Point(Width \ 3, Height * 2 \ 3)
            Dim nLen As Integer = Math.Max(Math.Min(Width, Height) \ 2, 1)
            e.Graphics.DrawLine(Pens.Black, oOrigin, New Point(oOrigin.X + nLen, oOrigin.Y))
            e.Graphics.DrawLine(Pens.Black, oOrigin, New Point(oOrigin.X, oOrigin.Y - nLen))
            e.Graphics.DrawLine(Pens.Black, oOrigin, New Point(oOrigin.X - CInt(nLen * 0.6 * Math.Cos(Math.PI / 6)), oOrigin.Y + CInt(nLen * 0.6 * Math.Sin(Math.PI / 6))))
        End Sub
    End Class

End Namespace
