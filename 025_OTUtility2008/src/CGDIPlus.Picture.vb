Option Strict Off
Option Explicit On

''' <summary>
''' The renderer as a drawing surface (IOTPicture), as the portfolio simulation's window holds it: the drawing calls go to
''' its picture (OTPicture); Refresh renders the graphs now (onto GraphicsObject during a paint).
''' </summary>
Partial Public Class CGDIPlus
    Implements IOTPicture

    Private Sub IOTPicture_Line(ByVal nFlags As Short, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal lColor As Integer) Implements IOTPicture.Line
        OTPicture.Line(nFlags, fX1, fY1, fX2, fY2, lColor)
    End Sub

    Private Sub IOTPicture_PolyLine(ByRef afArrXCoord() As Single, ByRef afArrYCoord() As Single, ByVal lNumPoints As Integer, ByVal lColor As Integer) Implements IOTPicture.PolyLine
        OTPicture.PolyLine(afArrXCoord, afArrYCoord, lNumPoints, lColor)
    End Sub

    Private Sub IOTPicture_Text(ByVal sText As String, ByVal fX As Single, ByVal fY As Single, Optional ByVal Width As Single = 0, Optional ByVal Height As Single = 0, Optional ByVal Color As Object = Nothing, Optional ByVal Font As Object = Nothing, Optional ByVal Format As enuTextFormat = 0) Implements IOTPicture.Text
        OTPicture.Text(sText, fX, fY, Width, Height, Color, Font, Format)
    End Sub

    Private Function IOTPicture_TextWidth(ByVal sText As String) As Single Implements IOTPicture.TextWidth
        Return OTPicture.TextWidth(sText)
    End Function

    Private Function IOTPicture_TextWidthEx(ByVal sText As String, ByVal oFont As Object) As Single Implements IOTPicture.TextWidthEx
        Return OTPicture.TextWidthEx(sText, oFont)
    End Function

    Private Function IOTPicture_TextHeight(ByVal sText As String) As Single Implements IOTPicture.TextHeight
        Return OTPicture.TextHeight(sText)
    End Function

    Private Function IOTPicture_TextHeightEx(ByVal sText As String, ByVal oFont As Object) As Single Implements IOTPicture.TextHeightEx
        Return OTPicture.TextHeightEx(sText, oFont)
    End Function

    Private Sub IOTPicture_DrawSignal(ByVal nSignal As enuSignals, ByVal fX As Single, ByVal fY As Single) Implements IOTPicture.DrawSignal
        OTPicture.DrawSignal(nSignal, fX, fY)
    End Sub

    Private Sub IOTPicture_DrawBitmap(ByVal oPicture As Object, ByVal fX As Single, ByVal fY As Single, ByVal Width As Single, ByVal Height As Single, ByVal TransparentColor As Object) Implements IOTPicture.DrawBitmap
        OTPicture.DrawBitmap(oPicture, fX, fY, Width, Height, TransparentColor)
    End Sub

    Private Function IOTPicture_XDevToUser(ByVal fDevX As Single, ByVal nScale As Integer) As Single Implements IOTPicture.XDevToUser
        Return OTPicture.XDevToUser(fDevX, nScale)
    End Function

    Private Function IOTPicture_YDevToUser(ByVal fDevY As Single, ByVal nScale As Integer) As Single Implements IOTPicture.YDevToUser
        Return OTPicture.YDevToUser(fDevY, nScale)
    End Function

    Private Function IOTPicture_XUserToDev(ByVal fUserX As Single, ByVal nScale As Integer) As Single Implements IOTPicture.XUserToDev
        Return OTPicture.XUserToDev(fUserX, nScale)
    End Function

    Private Function IOTPicture_YUserToDev(ByVal fUserY As Single, ByVal nScale As Integer) As Single Implements IOTPicture.YUserToDev
        Return OTPicture.YUserToDev(fUserY, nScale)
    End Function

    Private Function IOTPicture_PointDevToUser(ByVal fDevX As Single, ByVal fDevY As Single, ByRef fUserX As Single, ByRef fUserY As Single, ByVal bPriceMagnet As Boolean, ByVal nScale As Integer) As Boolean Implements IOTPicture.PointDevToUser
        Return OTPicture.PointDevToUser(fDevX, fDevY, fUserX, fUserY, bPriceMagnet, nScale)
    End Function

    Private Function IOTPicture_PointUserToDev(ByVal fUserX As Single, ByVal fUserY As Single, ByRef fDevX As Single, ByRef fDevY As Single, ByVal bPriceMagnet As Boolean, ByVal nScale As Integer) As Boolean Implements IOTPicture.PointUserToDev
        Return OTPicture.PointUserToDev(fUserX, fUserY, fDevX, fDevY, bPriceMagnet, nScale)
    End Function

    Private Function IOTPicture_PointVisible(ByVal fX As Single, ByVal fY As Single, ByVal nScale As Integer) As Boolean Implements IOTPicture.PointVisible
        Return OTPicture.PointVisible(fX, fY, nScale)
    End Function

    Private Sub IOTPicture_Refresh() Implements IOTPicture.Refresh
        Call Render()
    End Sub

    Private Function IOTPicture_CreateScale(ByVal nGraphZone As enuPCDChartZone, ByVal fOriX As Single, ByVal fOriY As Single, ByVal fExtX As Single, ByVal fExtY As Single) As Integer Implements IOTPicture.CreateScale
        Return OTPicture.CreateScale(nGraphZone, fOriX, fOriY, fExtX, fExtY)
    End Function

    Private Function IOTPicture_SetChartAreaUserScaleFrom(ByVal nGraphZone As enuPCDChartZone, ByVal nFromScale As Integer) As Boolean Implements IOTPicture.SetChartAreaUserScaleFrom
        Return OTPicture.SetChartAreaUserScaleFrom(nGraphZone, nFromScale)
    End Function

    Private Sub IOTPicture_DestroyScale(ByVal nScale As Integer) Implements IOTPicture.DestroyScale
        OTPicture.DestroyScale(nScale)
    End Sub

    Private Sub IOTPicture_GetScaleInfo(ByVal nScale As Integer, ByVal bUserScale As Boolean, ByRef fOriginX As Single, ByRef fOriginY As Single, ByRef fWidth As Single, ByRef fHeight As Single) Implements IOTPicture.GetScaleInfo
        OTPicture.GetScaleInfo(nScale, bUserScale, fOriginX, fOriginY, fWidth, fHeight)
    End Sub

    Private Function IOTPicture_GetScale(ByVal nGraphZone As enuPCDChartZone) As Integer Implements IOTPicture.GetScale
        Return OTPicture.GetScale(nGraphZone)
    End Function

    Private Sub IOTPicture_GraphChange(ByRef oGraph As IOTGraph) Implements IOTPicture.GraphChange
        OTPicture.GraphChange(oGraph)
    End Sub

    Private Sub IOTPicture_GraphSelChange(ByRef oGraph As IOTGraph) Implements IOTPicture.GraphSelChange
        OTPicture.GraphSelChange(oGraph)
    End Sub

    Private Sub IOTPicture_CancelGraph(ByVal oGraph As IOTGraph) Implements IOTPicture.CancelGraph
        OTPicture.CancelGraph(oGraph)
    End Sub

    Private Function IOTPicture_GetDefaultSettings(ByVal nGraphType As enuGraphType, ByRef oSettings As Object) As Boolean Implements IOTPicture.GetDefaultSettings
        Return OTPicture.GetDefaultSettings(nGraphType, oSettings)
    End Function

    Private Function IOTPicture_SetDefaultSettings(ByVal nGraphType As enuGraphType, ByRef oSettings As Object) As Boolean Implements IOTPicture.SetDefaultSettings
        Return OTPicture.SetDefaultSettings(nGraphType, oSettings)
    End Function

    Private Sub IOTPicture_Triangle(ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal fX3 As Single, ByVal fY3 As Single, ByVal lLineColor As Integer, ByVal lFillColor As Integer) Implements IOTPicture.Triangle
        OTPicture.Triangle(fX1, fY1, fX2, fY2, fX3, fY3, lLineColor, lFillColor)
    End Sub

    Private Sub IOTPicture_Polygon(ByRef afArrXCoord() As Single, ByRef afYCoord() As Single, ByVal lNumPoints As Integer, ByVal lLineColor As Integer, ByVal lFillColor As Integer) Implements IOTPicture.Polygon
        OTPicture.Polygon(afArrXCoord, afYCoord, lNumPoints, lLineColor, lFillColor)
    End Sub

    Private Sub IOTPicture_Ellipse(ByVal fLeft As Single, ByVal fTop As Single, ByVal fRight As Single, ByVal fBottom As Single, ByVal lLineColor As Integer, ByVal lFillColor As Integer, ByVal fXOnePixelInUserScale As Single, ByVal fYOnePixelInUserScale As Single, ByRef nCount As Integer) Implements IOTPicture.Ellipse
        OTPicture.Ellipse(fLeft, fTop, fRight, fBottom, lLineColor, lFillColor, fXOnePixelInUserScale, fYOnePixelInUserScale, nCount)
    End Sub

    Private Function IOTPicture_GetPlotArea(ByVal sCaption As String, ByVal nPlotType As enuPlotType) As enuPCDChartZone Implements IOTPicture.GetPlotArea
        Return OTPicture.GetPlotArea(sCaption, nPlotType)
    End Function

    Private Sub IOTPicture_ReleasePlotArea(ByVal nPlotArea As enuPCDChartZone) Implements IOTPicture.ReleasePlotArea
        OTPicture.ReleasePlotArea(nPlotArea)
    End Sub

    Private Sub IOTPicture_PolyLineWithColors(ByRef afArrXCoord() As Single, ByRef afYCoord() As Single, ByVal lNumPoints As Integer, ByRef anArrColors() As Integer) Implements IOTPicture.PolyLineWithColors
        OTPicture.PolyLineWithColors(afArrXCoord, afYCoord, lNumPoints, anArrColors)
    End Sub

    Private Sub IOTPicture_VerticalMarker(ByVal nFlags As Short, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal lColor As Integer) Implements IOTPicture.VerticalMarker
        OTPicture.VerticalMarker(nFlags, fX1, fY1, fX2, fY2, lColor)
    End Sub

    Private Sub IOTPicture_ClipText(ByVal fX As Single, ByVal fY As Single, ByVal nOption As Integer, ByVal fLeft As Single, ByVal fRight As Single, ByVal fTop As Single, ByVal fBottom As Single, ByVal sText As String, ByVal lColor As Integer, ByRef oFont As Object) Implements IOTPicture.ClipText
        OTPicture.ClipText(fX, fY, nOption, fLeft, fRight, fTop, fBottom, sText, lColor, oFont)
    End Sub

    Private Function IOTPicture_Clip(ByVal nChartZone As enuPCDChartZone, ByVal fUserX As Single, ByVal fUserY As Single, ByVal fDevWidth As Single, ByVal fDevHeight As Single, ByVal fHPixelOffset As Single, ByVal fVPixelOffset As Single) As Boolean Implements IOTPicture.Clip
        Return OTPicture.Clip(nChartZone, fUserX, fUserY, fDevWidth, fDevHeight, fHPixelOffset, fVPixelOffset)
    End Function

    Private Property IOTPicture_PriceScalePosition() As enuPriceScalePosition Implements IOTPicture.PriceScalePosition
        Get
            Return OTPicture.PriceScalePosition
        End Get
        Set(ByVal Value As enuPriceScalePosition)
            OTPicture.PriceScalePosition = Value
        End Set
    End Property

    Private Property IOTPicture_PlotCaption(ByVal nPlotArea As enuPCDChartZone) As String Implements IOTPicture.PlotCaption
        Get
            Return OTPicture.PlotCaption(nPlotArea)
        End Get
        Set(ByVal Value As String)
            OTPicture.PlotCaption(nPlotArea) = Value
        End Set
    End Property

    Private Property IOTPicture_CurrentX() As Single Implements IOTPicture.CurrentX
        Get
            Return OTPicture.CurrentX
        End Get
        Set(ByVal Value As Single)
            OTPicture.CurrentX = Value
        End Set
    End Property

    Private Property IOTPicture_CurrentY() As Single Implements IOTPicture.CurrentY
        Get
            Return OTPicture.CurrentY
        End Get
        Set(ByVal Value As Single)
            OTPicture.CurrentY = Value
        End Set
    End Property

    Private Property IOTPicture_DrawMode() As enuPCDDrawMode Implements IOTPicture.DrawMode
        Get
            Return OTPicture.DrawMode
        End Get
        Set(ByVal Value As enuPCDDrawMode)
            OTPicture.DrawMode = Value
        End Set
    End Property

    Private Property IOTPicture_LineStyle() As enuLineStyle Implements IOTPicture.LineStyle
        Get
            Return OTPicture.LineStyle
        End Get
        Set(ByVal Value As enuLineStyle)
            OTPicture.LineStyle = Value
        End Set
    End Property

    Private Property IOTPicture_LineWidth() As Short Implements IOTPicture.LineWidth
        Get
            Return OTPicture.LineWidth
        End Get
        Set(ByVal Value As Short)
            OTPicture.LineWidth = Value
        End Set
    End Property

    Private Property IOTPicture_TextAlign() As Integer Implements IOTPicture.TextAlign
        Get
            Return OTPicture.TextAlign
        End Get
        Set(ByVal Value As Integer)
            OTPicture.TextAlign = Value
        End Set
    End Property

    Private Property IOTPicture_FillColor() As Integer Implements IOTPicture.FillColor
        Get
            Return OTPicture.FillColor
        End Get
        Set(ByVal Value As Integer)
            OTPicture.FillColor = Value
        End Set
    End Property

    Private Property IOTPicture_FillStyle() As enuFillStyle Implements IOTPicture.FillStyle
        Get
            Return OTPicture.FillStyle
        End Get
        Set(ByVal Value As enuFillStyle)
            OTPicture.FillStyle = Value
        End Set
    End Property

    Private Property IOTPicture_BackColor() As Integer Implements IOTPicture.BackColor
        Get
            Return OTPicture.BackColor
        End Get
        Set(ByVal Value As Integer)
            OTPicture.BackColor = Value
        End Set
    End Property

    Private Property IOTPicture_ForeColor() As Integer Implements IOTPicture.ForeColor
        Get
            Return OTPicture.ForeColor
        End Get
        Set(ByVal Value As Integer)
            OTPicture.ForeColor = Value
        End Set
    End Property

    Private Property IOTPicture_hDC() As Integer Implements IOTPicture.hDC
        Get
            Return OTPicture.hDC
        End Get
        Set(ByVal Value As Integer)
            OTPicture.hDC = Value
        End Set
    End Property

    Private ReadOnly Property IOTPicture_hWnd() As Integer Implements IOTPicture.hWnd
        Get
            Return OTPicture.hWnd
        End Get
    End Property

    Private Property IOTPicture_DrawScale() As Integer Implements IOTPicture.DrawScale
        Get
            Return OTPicture.DrawScale
        End Get
        Set(ByVal Value As Integer)
            OTPicture.DrawScale = Value
        End Set
    End Property

    Private Function IOTPicture_GetGraphFont() As Object Implements IOTPicture.GetGraphFont
        Return OTPicture.GetGraphFont()
    End Function

    Private Sub IOTPicture_SetGraphFont(ByVal oFont As Object) Implements IOTPicture.SetGraphFont
        OTPicture.SetGraphFont(oFont)
    End Sub

    Private Property IOTPicture_MousePointer() As Integer Implements IOTPicture.MousePointer
        Get
            Return OTPicture.MousePointer
        End Get
        Set(ByVal Value As Integer)
            OTPicture.MousePointer = Value
        End Set
    End Property

    Private Property IOTPicture_Palette(ByVal nPaletteIndex As enuPCDPalette) As Integer Implements IOTPicture.Palette
        Get
            Return OTPicture.Palette(nPaletteIndex)
        End Get
        Set(ByVal Value As Integer)
            OTPicture.Palette(nPaletteIndex) = Value
        End Set
    End Property

    Private Property IOTPicture_PriceMagnet() As Boolean Implements IOTPicture.PriceMagnet
        Get
            Return OTPicture.PriceMagnet
        End Get
        Set(ByVal Value As Boolean)
            OTPicture.PriceMagnet = Value
        End Set
    End Property

    Private Property IOTPicture_UseClip() As Boolean Implements IOTPicture.UseClip
        Get
            Return OTPicture.UseClip
        End Get
        Set(ByVal Value As Boolean)
            OTPicture.UseClip = Value
        End Set
    End Property

    Private ReadOnly Property IOTPicture_LeftTBO() As Integer Implements IOTPicture.LeftTBO
        Get
            Return OTPicture.LeftTBO
        End Get
    End Property

    Private ReadOnly Property IOTPicture_RightTBO() As Integer Implements IOTPicture.RightTBO
        Get
            Return OTPicture.RightTBO
        End Get
    End Property

    Private Function IOTPicture_LoadTexture(ByVal sPath As String, ByVal nBitmapPixelSize As Short, ByVal lTransparentColor As Integer) As Integer Implements IOTPicture.LoadTexture
        Return OTPicture.LoadTexture(sPath, nBitmapPixelSize, lTransparentColor)
    End Function

    Private Sub IOTPicture_Texture(ByVal lTextureId As Integer, ByVal lColor As Integer, ByVal fTU1 As Single, ByVal fTV1 As Single, ByVal fTU2 As Single, ByVal fTV2 As Single, ByVal fOffsetX As Single, ByVal fOffsetY As Single, ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single) Implements IOTPicture.Texture
        OTPicture.Texture(lTextureId, lColor, fTU1, fTV1, fTU2, fTV2, fOffsetX, fOffsetY, fX, fY, fWidth, fHeight)
    End Sub

    Private Function IOTPicture_CreateBuffer(ByVal oGraph As IOTGraph, ByVal lZOrder As enuZOrder, ByVal sDescription As String) As Integer Implements IOTPicture.CreateBuffer
        Return OTPicture.CreateBuffer(oGraph, lZOrder, sDescription)
    End Function

    Private Sub IOTPicture_DestroyBuffer(ByVal lHandle As Integer) Implements IOTPicture.DestroyBuffer
        OTPicture.DestroyBuffer(lHandle)
    End Sub

    Private Sub IOTPicture_EnableBuffer(ByVal lHandle As Integer, ByVal bEnable As Boolean, Optional ByVal lScale As Integer = 0) Implements IOTPicture.EnableBuffer
        OTPicture.EnableBuffer(lHandle, bEnable, lScale)
    End Sub

    Private Sub IOTPicture_ClearBuffer(ByVal lHandle As Integer) Implements IOTPicture.ClearBuffer
        OTPicture.ClearBuffer(lHandle)
    End Sub

    Private Sub IOTPicture_DrawBuffer(ByVal lHandle As Integer) Implements IOTPicture.DrawBuffer
        OTPicture.DrawBuffer(lHandle)
    End Sub

    Private Sub IOTPicture_DrawBufferEx(ByVal lHandle As Integer, ByVal lDrawStartVertex As Integer, ByVal lDrawNumVertices As Integer, ByVal lDrawStartLine As Integer, ByVal lDrawNumLines As Integer) Implements IOTPicture.DrawBufferEx
        OTPicture.DrawBufferEx(lHandle, lDrawStartVertex, lDrawNumVertices, lDrawStartLine, lDrawNumLines)
    End Sub

    Private Function IOTPicture_CreateUserDevScale(ByVal fDevX As Single, ByVal fDevY As Single, ByVal fDevWidth As Single, ByVal fDevHeight As Single, ByVal fUserX As Single, ByVal fUserY As Single, ByVal fUserWidth As Single, ByVal fUserHeight As Single) As Integer Implements IOTPicture.CreateUserDevScale
        Return OTPicture.CreateUserDevScale(fDevX, fDevY, fDevWidth, fDevHeight, fUserX, fUserY, fUserWidth, fUserHeight)
    End Function

    Private Function IOTPicture_CreateUserDevScaleEx(ByVal bLog As Boolean, ByVal fDevX As Single, ByVal fDevY As Single, ByVal fDevWidth As Single, ByVal fDevHeight As Single, ByVal fUserX As Single, ByVal fUserY As Single, ByVal fUserWidth As Single, ByVal fUserHeight As Single) As Integer Implements IOTPicture.CreateUserDevScaleEx
        Return OTPicture.CreateUserDevScaleEx(bLog, fDevX, fDevY, fDevWidth, fDevHeight, fUserX, fUserY, fUserWidth, fUserHeight)
    End Function

    Private Function IOTPicture_Create3DIdentityScale() As Integer Implements IOTPicture.Create3DIdentityScale
        Return OTPicture.Create3DIdentityScale()
    End Function

    Private Function IOTPicture_WithinArea(ByVal nScale As Integer, ByVal fX As Single, ByVal fY As Single, ByVal bIncludeBorder As Boolean) As Boolean Implements IOTPicture.WithinArea
        Return OTPicture.WithinArea(nScale, fX, fY, bIncludeBorder)
    End Function

    Private ReadOnly Property IOTPicture_UserScales(ByVal nScale As Integer) As TypeUserScale Implements IOTPicture.UserScales
        Get
            Return OTPicture.UserScales(nScale)
        End Get
    End Property

    Private Sub IOTPicture_ScaleScreenCoordinates(ByVal bConvertToMonitorCoordinates As Boolean, ByVal fX As Single, ByVal fY As Single, ByRef fXAdjusted As Single, ByRef fYAdjusted As Single) Implements IOTPicture.ScaleScreenCoordinates
        OTPicture.ScaleScreenCoordinates(bConvertToMonitorCoordinates, fX, fY, fXAdjusted, fYAdjusted)
    End Sub

    Private Sub IOTPicture_AsyncSetFocus(ByVal lWndLostFocus As Integer) Implements IOTPicture.AsyncSetFocus
        OTPicture.AsyncSetFocus(lWndLostFocus)
    End Sub

    Private Sub IOTPicture_SetCrossHairs(ByVal bVisible As Boolean, ByVal lX As Integer) Implements IOTPicture.SetCrossHairs
        OTPicture.SetCrossHairs(bVisible, lX)
    End Sub

    Private Property IOTPicture_BufferDrawing() As Boolean Implements IOTPicture.BufferDrawing
        Get
            Return OTPicture.BufferDrawing
        End Get
        Set(ByVal Value As Boolean)
            OTPicture.BufferDrawing = Value
        End Set
    End Property

    Private Sub IOTPicture_RecalcChart(ByVal nRecalc As enuRecalcChart, ByRef oCallerPlot As IOTSystemPlotEx) Implements IOTPicture.RecalcChart
        OTPicture.RecalcChart(nRecalc, oCallerPlot)
    End Sub

    Private ReadOnly Property IOTPicture_API() As Boolean Implements IOTPicture.API
        Get
            Return OTPicture.API
        End Get
    End Property

    Private ReadOnly Property IOTPicture_OnePixelSizeX() As Single Implements IOTPicture.OnePixelSizeX
        Get
            Return OTPicture.OnePixelSizeX
        End Get
    End Property

    Private ReadOnly Property IOTPicture_OnePixelSizeY() As Single Implements IOTPicture.OnePixelSizeY
        Get
            Return OTPicture.OnePixelSizeY
        End Get
    End Property

    Private Property IOTPicture_Color(ByVal nPaletteIndex As enuPCDPalette) As Integer Implements IOTPicture.Color
        Get
            Return OTPicture.Color(nPaletteIndex)
        End Get
        Set(ByVal Value As Integer)
            OTPicture.Color(nPaletteIndex) = Value
        End Set
    End Property

End Class
