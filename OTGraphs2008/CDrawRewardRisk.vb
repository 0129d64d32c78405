Option Strict Off
Option Explicit On

''' <summary>
''' Reward/risk: the first point is the entry, the second the stop. The risk (entry to stop) is
''' drawn in red and the targets of one, two and three times the risk beyond the entry in green,
''' each labelled with its reward/risk ratio.
''' </summary>
<System.Runtime.InteropServices.Guid(modGUIDs.CDrawRewardRiskClassId)> _
Public Class CDrawRewardRisk
    Inherits CDrawTrendline

    Private Const COLOR_RISK As Integer = &HFFFF0000
    Private Const COLOR_REWARD As Integer = &HFF00A000

    Public Sub New()
        MyBase.New(enuGraphType.enuRewardRisk)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Reward/Risk"
        End Get
    End Property

    Protected Overrides Sub DrawFigure(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single)
        Dim fRight As Single = Math.Max(fX1, fX2)
        moPicture.Line(0, fX1, fY1, fRight, fY1, mnColor)
        moPicture.Line(0, fX1, fY2, fRight, fY2, COLOR_RISK)
        moPicture.Line(0, fX1, fY1, fX1, fY2, COLOR_RISK)
        For nRatio As Integer = 1 To 3
            Dim fY As Single = fY1 + (fY1 - fY2) * nRatio
            moPicture.Line(0, fX1, fY, fRight, fY, COLOR_REWARD)
            moPicture.Text(nRatio & ":1", fRight, fY, moPicture.TextWidth(nRatio & ":1"), moPicture.TextHeight("1"), COLOR_REWARD, Nothing, 0)
        Next
    End Sub

End Class
