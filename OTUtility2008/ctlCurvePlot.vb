Option Strict Off
Option Explicit On

''' <summary>
''' Plots up to two curves (y against x, or against the sample number when no x values are given)
''' with a background series, between 0 and the maximum of the y scale.
''' </summary>
<System.Runtime.InteropServices.Guid("419B7B58-EBA3-4511-827F-3C8BC102555E")> _
Public Class ctlCurvePlot
    Inherits AlbeTix.ctlBase

    ''' <summary>
    ''' Draws a light-grey means series, a blue first curve and a red second curve. Initialize keeps
    ''' the caller's array references and repaints, so later changes to those arrays show at the
    ''' next paint. OnPaint sets the x range from the largest x value of either curve and from both
    ''' point counts. DrawCurve then maps x from 0 to that range across the area, and y from 0 to
    ''' mfMaxScale up its height.
    ''' </summary>
    Private msYCaption1 As String = ""
    Private msYCaption2 As String = ""
    Private msXCaption As String = ""
    ''' <summary>
    ''' Top of the y axis. Larger y values are drawn at the top edge, and a value of zero or less
    ''' draws no curves.
    ''' </summary>
    Private mfMaxScale As Single
    ''' <summary>
    ''' Point count for both the first curve and the means; zero or less means the whole y array is
    ''' used.
    ''' </summary>
    Private mnNum1 As Integer
    Private mafMeans() As Single
    Private mafX1() As Single
    Private mafY1() As Single
    Private mnNum2 As Integer
    Private mafX2() As Single
    Private mafY2() As Single
    Private mbRange As Boolean

    Public Sub New()
        MyBase.New()
        Me.DoubleBuffered = True
        Me.BackColor = Color.White
    End Sub

    Public Sub Initialize(ByVal sYCaption1 As String, ByVal sYCaption2 As String, ByVal sXCaption As String, ByVal fMaxScale As Single, _
                          ByVal nNum1 As Integer, ByVal afMeans() As Single, ByVal afX1() As Single, ByVal afY1() As Single, _
                          ByVal nNum2 As Integer, ByVal afX2() As Single, ByVal afY2() As Single, ByVal bRange As Boolean)
        msYCaption1 = sYCaption1
        msYCaption2 = sYCaption2
        msXCaption = sXCaption
        mfMaxScale = fMaxScale
        mnNum1 = nNum1
        mafMeans = afMeans
        mafX1 = afX1
        mafY1 = afY1
        mnNum2 = nNum2
        mafX2 = afX2
        mafY2 = afY2
        mbRange = bRange
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Const MARGIN As Integer = 30
        ' Leaves 30 px on the left and bottom and 10 px on the top and right. For example, a
        ' 200×100 control gives an area at (30,10) of 160×60. The Max keeps the area at least 1 px
        ' wide.
        Dim oArea As New Rectangle(MARGIN, 10, Math.Max(Me.Width - MARGIN - 10, 1), Math.Max(Me.Height - MARGIN - 10, 1))
        e.Graphics.DrawRectangle(Pens.Gray, oArea)
        e.Graphics.DrawString(msYCaption1, Me.Font, Brushes.Blue, 2, 0)
        e.Graphics.DrawString(msXCaption, Me.Font, Brushes.Black, oArea.Left, oArea.Bottom + 4)
        Dim fMaxX As Single = 0
        For Each afX As Single() In New Single()() {mafX1, mafX2}
            If afX IsNot Nothing Then
                For Each fX As Single In afX
                    fMaxX = Math.Max(fMaxX, fX)
                Next
            End If
        Next
        ' Counts are included so that curves drawn against the sample index (x 0 to n−1) stay
        ' inside the area.
        fMaxX = Math.Max(fMaxX, Math.Max(mnNum1, mnNum2))
        ' Prevents division by zero in DrawCurve.
        If fMaxX <= 0 OrElse mfMaxScale <= 0 Then Exit Sub
        DrawCurve(e.Graphics, oArea, fMaxX, mnNum1, mafX1, mafMeans, Pens.LightGray)
        DrawCurve(e.Graphics, oArea, fMaxX, mnNum1, mafX1, mafY1, Pens.Blue)
        DrawCurve(e.Graphics, oArea, fMaxX, mnNum2, mafX2, mafY2, Pens.Red)
    End Sub

    Private Sub DrawCurve(ByVal oGraphics As Graphics, ByVal oArea As Rectangle, ByVal fMaxX As Single, ByVal nNum As Integer, ByVal afX() As Single, ByVal afY() As Single, ByVal oPen As Pen)
        If afY Is Nothing Then Exit Sub
        ' For example, nNum 0 with 50 y values and 40 x values gives 40 points.
        Dim nCount As Integer = Math.Min(If(nNum > 0, nNum, afY.Length), afY.Length)
        If afX IsNot Nothing Then nCount = Math.Min(nCount, afX.Length)
        ' DrawLines needs at least two points.
        If nCount < 2 Then Exit Sub
        Dim aoPoints(nCount - 1) As PointF
        For i As Integer = 0 To nCount - 1
            Dim fX As Single = If(afX Is Nothing, i, afX(i))
            ' For example, with mfMaxScale 10 and a 60 px area, y 5 lands 30 px above the bottom.
            aoPoints(i) = New PointF(oArea.Left + fX / fMaxX * oArea.Width, oArea.Bottom - Math.Min(afY(i), mfMaxScale) / mfMaxScale * oArea.Height)
        Next
        oGraphics.DrawLines(oPen, aoPoints)
    End Sub

End Class
