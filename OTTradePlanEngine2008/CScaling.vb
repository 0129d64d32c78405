Option Explicit On

Imports AlbeTix

''' <summary>
''' Conversion between a chart scale's user units (bar index, price) and device units, by the
''' scale's two rectangles: the user rectangle (tUserScale, on a log scale in price logarithms)
''' maps linearly onto the device rectangle (tDevScale), origin to origin.
''' </summary>
Friend NotInheritable Class CScaling

    Private Sub New()
    End Sub

    ''' <summary>bToDevice: user to device (True) or device to user (False).</summary>
    Friend Shared Sub ConvertCoordinates(ByVal tScale As TypeUserScale, ByVal bToDevice As Boolean, ByVal fX As Single, ByVal fY As Single, _
                                         ByRef fXOut As Single, ByRef fYOut As Single)
        Dim tUser As tScale = tScale.tUserScale
        Dim tDev As tScale = tScale.tDevScale
        Dim dUserY0 As Double = tUser.fOriginY
        Dim dUserHeight As Double = tUser.fHeight
        If tScale.bLogScale AndAlso tUser.fOriginY > 0 AndAlso tUser.fOriginY + tUser.fHeight > 0 Then
            dUserY0 = Math.Log(tUser.fOriginY)
            dUserHeight = Math.Log(tUser.fOriginY + tUser.fHeight) - dUserY0
        Else
            tScale.bLogScale = False
        End If

        If bToDevice Then
            fXOut = CSng(tDev.fOriginX + If(tUser.fWidth = 0, 0, (fX - tUser.fOriginX) * tDev.fWidth / tUser.fWidth))
            Dim dY As Double = fY
            If tScale.bLogScale Then dY = If(fY > 0, Math.Log(fY), dUserY0)
            fYOut = CSng(tDev.fOriginY + If(dUserHeight = 0, 0, (dY - dUserY0) * tDev.fHeight / dUserHeight))
        Else
            fXOut = CSng(tUser.fOriginX + If(tDev.fWidth = 0, 0, (fX - tDev.fOriginX) * tUser.fWidth / tDev.fWidth))
            Dim dY As Double = dUserY0 + If(tDev.fHeight = 0, 0, (fY - tDev.fOriginY) * dUserHeight / tDev.fHeight)
            fYOut = CSng(If(tScale.bLogScale, Math.Exp(dY), dY))
        End If
    End Sub

End Class
