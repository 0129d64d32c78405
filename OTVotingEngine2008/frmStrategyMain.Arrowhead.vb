Imports System.Drawing

Partial Friend Class frmStrategyMain

    ''' <summary>The arrowhead at the end (nPosX2, nPosY) of the line from oBlock to its parent.</summary>
    Private Sub DrawArrow(ByVal oBlock As ctlBlock, ByVal oGraphics As Graphics, ByVal oPen As Pen, ByVal nPosX1 As Integer, ByVal nPosX2 As Integer, ByVal nPosY As Integer)
        Const ARROW_SIZE As Integer = 5
        Dim aoHead() As Point = {New Point(nPosX2, nPosY), New Point(nPosX2 - ARROW_SIZE, nPosY - ARROW_SIZE), New Point(nPosX2 - ARROW_SIZE, nPosY + ARROW_SIZE)}
        Using oBrush As New SolidBrush(oPen.Color)
            oGraphics.FillPolygon(oBrush, aoHead)
        End Using
    End Sub

End Class
