' Stand-in for ComponentOne's 2D chart control (C1.Win.C1Chart.C1Chart). The program only places
' it on a form (OTStrategyWizard2008 frmStrategyFinder) and gives it a designer PropBag; no code hands it series, so
' it draws its plot area and axes, empty.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Namespace C1.Win.C1Chart

    Public Class C1Chart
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
            Dim oPlot As New Rectangle(40, 10, Math.Max(Width - 50, 1), Math.Max(Height - 40, 1))
            e.Graphics.DrawLine(Pens.Black, oPlot.Left, oPlot.Top, oPlot.Left, oPlot.Bottom)
            e.Graphics.DrawLine(Pens.Black, oPlot.Left, oPlot.Bottom, oPlot.Right, oPlot.Bottom)
        End Sub
    End Class

End Namespace
