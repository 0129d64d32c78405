Option Strict Off
Option Explicit On

''' <summary>
''' Eighths: the price range between the two points divided into eight equal parts, each level
''' drawn as a horizontal line from the first point to the right edge and labelled 0/8 to 8/8.
''' </summary>
<System.Runtime.InteropServices.Guid(modGUIDs.CDrawEightsClassId)> _
Public Class CDrawEights
    Inherits CDrawTrendline

    Public Sub New()
        MyBase.New(enuGraphType.enuEights)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Eights"
        End Get
    End Property

    Protected Overrides Sub DrawFigure(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single)
        Dim fLeft As Single = Math.Min(fX1, fX2)
        For nLevel As Integer = 0 To 8
            Dim fY As Single = fY1 + (fY2 - fY1) * nLevel / 8
            moPicture.Line(0, fLeft, fY, fOri_X + fWidth, fY, mnColor)
            moPicture.Text(nLevel & "/8", fLeft, fY, moPicture.TextWidth(nLevel & "/8"), moPicture.TextHeight("8"), mnColor, Nothing, 0)
        Next
    End Sub

    ''' <summary>Any of the nine levels, or an end, is a hit.</summary>
    Protected Overrides Function HitTest(ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fWidth As Single) As Integer
        Dim nHit As Integer = MyBase.HitTest(fX, fY, fOri_X, fWidth)
        If nHit >= 0 OrElse mnState < 2 Then Return nHit
        Dim fY1 As Single = ToDevY(mafY(0)), fY2 As Single = ToDevY(mafY(1))
        Dim fLeft As Single = Math.Min(ToDevX(mafX(0)), ToDevX(mafX(1)))
        For nLevel As Integer = 0 To 8
            Dim fLevelY As Single = fY1 + (fY2 - fY1) * nLevel / 8
            If DistanceToSegment(fX, fY, fLeft, fLevelY, fOri_X + fWidth, fLevelY) <= HIT_PIXELS Then Return 2
        Next
        Return -1
    End Function

End Class
