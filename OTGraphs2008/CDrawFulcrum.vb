Option Strict Off
Option Explicit On

''' <summary>
''' A fulcrum: the price level of the first point, drawn from that bar to the right edge with a
''' triangle marking the bar; the second point sets nothing but where the level was released.
''' </summary>
<System.Runtime.InteropServices.Guid(modGUIDs.CDrawFulcrumClassId)> _
Public Class CDrawFulcrum
    Inherits CDrawTrendline

    Public Sub New()
        MyBase.New(enuGraphType.enuFulcrum)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Fulcrum"
        End Get
    End Property

    Protected Overrides Sub DrawFigure(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single)
        Dim fDX As Single = 5 * PixelX(), fDY As Single = 5 * PixelY()
        moPicture.Line(0, fX1, fY1, fOri_X + fWidth, fY1, mnColor)
        moPicture.Triangle(fX1 - fDX, fY1 + fDY, fX1 + fDX, fY1 + fDY, fX1, fY1, mnColor, mnColor)
    End Sub

    ''' <summary>The two points as the fulcrum manager reads them (enuFulcrumProp): their bars' dates (user X is a bar's TBO) and prices.</summary>
    Public Overrides Function GetProperties(ByVal nPropID As Short) As Object
        Select Case nPropID
            Case enuFulcrumProp.enuLinePropDate1, enuFulcrumProp.enuLinePropDate2
                If moDP Is Nothing OrElse moDP.NumRec = 0 Then Return Date.MinValue
                Dim fX As Single = mafX(If(nPropID = enuFulcrumProp.enuLinePropDate1, 0, 1))
                Return moDP.Date(Math.Max(0, Math.Min(moDP.NumRec - 1, moDP.FindRecordByTBO(CInt(Math.Round(fX))))))
            Case enuFulcrumProp.enuLinePropPrice1 : Return mafY(0)
            Case enuFulcrumProp.enuLinePropPrice2 : Return mafY(1)
        End Select
        Return MyBase.GetProperties(nPropID)
    End Function

    ''' <summary>The level, not the segment, is what a click hits.</summary>
    Protected Overrides Function HitTest(ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fWidth As Single) As Integer
        If mnState < 2 Then Return -1
        If DistanceToSegment(fX, fY, ToDevX(mafX(0)), ToDevY(mafY(0)), fOri_X + fWidth, ToDevY(mafY(0))) <= HIT_PIXELS Then Return 2
        Return -1
    End Function

End Class
