Option Strict Off
Option Explicit On

''' <summary>
''' A price alert: a horizontal line across the chart at the first point's price, marked at its
''' left end with the alert texture (Textures\AlertGraph.bmp).
''' </summary>
<System.Runtime.InteropServices.Guid(modGUIDs.CDrawAlertClassId)> _
Public Class CDrawAlert
    Inherits CDrawTrendline

    Private mnTexture As Integer = -1

    Public Sub New()
        MyBase.New(enuGraphType.enuAlert)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Alert"
        End Get
    End Property

    Protected Overrides Sub DrawFigure(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single)
        Dim fSize As Single = BITMAPSIZE * PixelX()
        moPicture.Line(0, fOri_X, fY1, fOri_X + fWidth, fY1, mnColor)
        InitTexture(moPicture, mnTexture)
        If mnTexture <> -1 Then moPicture.Texture(mnTexture, mnColor, 0, 0, 1, 1, 0, 0, fOri_X, fY1 - fSize / 2, fSize, BITMAPSIZE * PixelY())
    End Sub

    ''' <summary>The alert level across the whole chart is what a click hits.</summary>
    Protected Overrides Function HitTest(ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fWidth As Single) As Integer
        If mnState < 2 Then Return -1
        If DistanceToSegment(fX, fY, fOri_X, ToDevY(mafY(0)), fOri_X + fWidth, ToDevY(mafY(0))) <= HIT_PIXELS Then Return 2
        Return -1
    End Function

End Class
