' Implements the IOTPicture drawing and coordinate surface of the chart by passing calls on to the
' moPicture canvas, and clips or converts them first where needed. Drawing calls take user
' coordinates and convert them to device pixels through ConvertCoordinates with the scale held in
' mlDrawScale. They then clip against that area's device rectangle from matScales, after
' MakeScreenScale, before moPicture draws. mlDrawScale, mnLineWidth, mnLineStyle and the TBO dates
' are shared state, so DrawScale and LineWidth must be set before the drawing calls that depend on
' them. Other members store default settings in the INI store, route graph notifications to the
' chart, and redraw buffers on Refresh.
Imports AlbeTix

Imports AlbeTix.ENUM_SOURCES
Imports AlbeTix.ENUM_COMPONENTS
Imports AlbeTix.CONSTANTS
Imports AlbeTix.enuDashStyle
Imports OTUtility2008.modMain
Imports OTUtility2008.modUtility
Imports OTReportingEngine2008.modGlobalsRE

Partial Public Class CChart
    Implements INSChart, IOTGraph, IOTDataNotify, IOTAnalyzeNotify, IOTPicture, IOTGraphManager, IOTGraphNotify, IDisposable

#Region "IOTPicture"
    ''' <summary>
    ''' Keeps only the points inside the TBO date window and clamps each Y into the draw scale's
    ''' vertical range. It converts the points to pixels and draws them with one colour per point,
    ''' then repeats the draw with offset copies when the line width is above one.
    ''' </summary>
    Private Sub IOTPicture_PolyLineWithColors(ByRef afX() As Single, ByRef afY() As Single, ByVal lNumPoints As Integer, ByRef alColors() As Integer) Implements AlbeTix.IOTPicture.PolyLineWithColors
        ' *********************************************
        '   Draws the polyline specified by the
        '   affX() and afY() array. Note the arrays must 
        '   be initialised to (lNumPoints-1)
        '   because of the way VB did Polylines.
        '   lColor can be -1 to use the settings
        '   from CXChart.LineColor. The colour value
        '   in lColor will remain the default for
        '   drawing unless the line changes colour.
        '   (this fn is the same as
        '   CChart.PolyLineWithColors in OTListeners,
        '   by the way, and thus should be moved into
        '   modUTils or something I suppose).
        ' **********************************************
        Dim afClipX() As Single
        Dim afClipY() As Single
        Dim afClipColors() As Integer
        Dim i As Integer
        Dim j As Integer
        Dim fVertMax As Single
        Dim fVertMin As Single
        Dim lX As Integer
        Dim lY As Integer
        Dim lStartPoint As Integer
        Dim lEndPoint As Integer
        Dim bAbove As Boolean
        Dim eLabel As Integer

        ' eLabel records the last stage reached, so the Catch block can log where a failure
        ' happened before it rethrows.
        Try
            eLabel = 14

            '10/11/1999: If there are less than 2 points
            '            to draw, simply exit.
            If lNumPoints < 2 Then Exit Sub

            '09/11/1999: This is all new, to replace
            '            the original? It was "fixed"
            '            ReDim'ing afClipX() and afClipY()
            '            back to the original, afX() and afY();
            '            instead, we work out where the
            '            first point is on the TBO and ReDim
            '            these arrays to be smaller, and subtract
            '            that offset in the "For i..." loop below.

            ' Find where the TBO starts in the graph array,
            '  and clip the boundaries appropriately
            lStartPoint = -1
            lEndPoint = -1
            For i = 0 To lNumPoints - 1
                ' The start is the first point at or after the left TBO date whose Y lies strictly
                ' between FLT_FLOOR and FLT_CEIL. Points after the start are not tested against
                ' these limits, only clamped later.
                If lStartPoint = -1 And afX(i) >= mlTBOLeftDate And afY(i) > FLT_FLOOR And afY(i) < FLT_CEIL Then
                    lStartPoint = i
                End If
                ' The end keeps moving to the latest point after the start whose X is no later
                ' than the right TBO date. Example: X = 5,10,15,20,25 with left 10 and right 20
                ' and all Y valid gives start 1 and end 3, so three points are drawn.
                If lStartPoint > -1 And afX(i) <= mlTBORightDate Then
                    lEndPoint = i
                End If
            Next i
            ' Fewer than two points in the window cannot make a line segment, so nothing is drawn.
            If lStartPoint = -1 Or lEndPoint = -1 Or lEndPoint - lStartPoint + 1 < 2 Then Exit Sub

            eLabel = 1

            ' Calculate vertical max and min.
            fVertMax = matScales(mlDrawScale).tUserScale.fOriginY + matScales(mlDrawScale).tUserScale.fHeight
            eLabel = 11
            ' The vertical range runs from the user-scale origin to origin plus height. Example:
            ' origin 100 and height 50 give a range of 100 to 150, so a Y of 170 is drawn at 150
            ' and a Y of 80 at 100.
            fVertMin = matScales(mlDrawScale).tUserScale.fOriginY

            eLabel = 12

            ' The arrays are sized for every input point, but only the window's points are filled.
            ' j counts the filled entries, and that count is what goes to the canvas.
            ReDim afClipX(0 To lNumPoints - 1)
            eLabel = 13
            ReDim afClipY(0 To lNumPoints - 1)
            ReDim afClipColors(0 To lNumPoints - 1)
            eLabel = 2
            'Clip the array to the available space.
            For i = lStartPoint To lEndPoint
                ' Y is clamped but X is kept. j starts at zero as an Integer default, so the
                ' points are packed from index 0.
                If afY(i) > fVertMax Then
                    ' Do in terms of pixels only.
                    ConvertCoordinates(mlDrawScale, True, afX(i), fVertMax, afClipX(j), afClipY(j))
                ElseIf afY(i) < fVertMin Then
                    ' Do in terms of pixels only.
                    ConvertCoordinates(mlDrawScale, True, afX(i), fVertMin, afClipX(j), afClipY(j))
                Else
                    ' Do in terms of pixels only.
                    ConvertCoordinates(mlDrawScale, True, afX(i), afY(i), afClipX(j), afClipY(j))
                End If

                ' Each colour is copied at the same packed index as its point, so colours stay
                ' aligned with the points left after the window cut.
                afClipColors(j) = alColors(i)

                j = j + 1
            Next i

            eLabel = 3
            ' The chart's line style applies only for this draw. It is reset to solid at the end,
            ' so later canvas drawing is unaffected.
            moPicture.LineStyle = mnLineStyle

            eLabel = 4
            moPicture.PolyLineWithColors(afClipX, afClipY, j, afClipColors)

            'Draw thicker lines.
            eLabel = 5
            ' Each extra pass changes afClipY in place, so the offsets add up. lY=1 gives -1 in
            ' total, lY=2 gives +1, lY=3 gives -2 and lY=4 gives +2. Passes therefore alternate on
            ' either side of the base line and move one pixel further out every two passes. A
            ' width of 1 or less draws only the base line.
            For lY = 1 To mnLineWidth - 1
                bAbove = lY Mod 2 = 0
                For lX = 0 To j - 1
                    afClipY(lX) = afClipY(lX) + TIIf(bAbove, lY, -lY)
                Next lX
                moPicture.PolyLineWithColors(afClipX, afClipY, j, afClipColors)
            Next lY

            eLabel = 6
            moPicture.LineStyle = enuLineStyle.enuStyleSolid
            eLabel = 7

        Catch ex As Exception
            ' Logs the stage label, the computed bounds and the scale values that fed the
            ' clipping, then rethrows to the caller.
            modOTError.Log("PolyLineWithColors: Label: " & eLabel)
            modOTError.Log("PolyLineWithColors: " & lNumPoints & "; " & lStartPoint & "; " & lEndPoint & "; " & j & "; " & fVertMin & "; " & fVertMax & "; " & mlDrawScale)
            modOTError.Log("PolyLineWithColors: " & matScales(mlDrawScale).tUserScale.fOriginY & "; " & matScales(mlDrawScale).tUserScale.fHeight)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same TBO window cut, vertical clamp and thick-line passes as PolyLineWithColors,
    ''' but draws every segment in the single colour lColor.
    ''' </summary>
    Private Sub IOTPicture_PolyLine(ByRef afX() As Single, ByRef afY() As Single, ByVal lNumPoints As Integer, ByVal lColor As Integer) Implements AlbeTix.IOTPicture.PolyLine
        ' *********************************************
        '   Draws the polyline specified by the
        '   affX() and afY() array. Note the arrays must 
        '   be initialised to (lNumPoints-1)
        '   because of the way VB did Polylines.
        '   lColor can be -1 to use the settings
        '   from CXChart.LineColor. The colour value
        '   in lColor will remain the default for
        '   drawing unless the line changes colour.
        '
        ' **********************************************
        Dim afClipX() As Single
        Dim afClipY() As Single
        Dim i As Integer
        Dim j As Integer
        Dim fVertMax As Single
        Dim fVertMin As Single
        Dim lX As Integer
        Dim lY As Integer
        Dim lStartPoint As Integer
        Dim lEndPoint As Integer
        Dim bAbove As Boolean
        Dim eLabel As Integer

        Try
            eLabel = 14

            '10/11/1999: If there are less than 2 points
            '            to draw, simply exit.
            If lNumPoints < 2 Then Exit Sub

            '09/11/1999: This is all new, to replace
            '            the original? It was "fixed"
            '            ReDim'ing afClipX() and afClipY()
            '            back to the original, afX() and afY();
            '            instead, we work out where the
            '            first point is on the TBO and ReDim
            '            these arrays to be smaller, and substract
            '            that offset in the "For i..." loop below.

            ' Find where the TBO starts in the graph array,
            '  and clip the boundaries appropriately
            lStartPoint = -1
            lEndPoint = -1
            For i = 0 To lNumPoints - 1
                If lStartPoint = -1 And afX(i) >= mlTBOLeftDate And afY(i) > FLT_FLOOR And afY(i) < FLT_CEIL Then
                    lStartPoint = i
                End If
                If lStartPoint > -1 And afX(i) <= mlTBORightDate Then
                    lEndPoint = i
                End If
            Next i
            If lStartPoint = -1 Or lEndPoint = -1 Or lEndPoint - lStartPoint + 1 < 2 Then Exit Sub

            eLabel = 1

            ' Calculate vertical max and min.
            fVertMax = matScales(mlDrawScale).tUserScale.fOriginY + matScales(mlDrawScale).tUserScale.fHeight
            eLabel = 11
            fVertMin = matScales(mlDrawScale).tUserScale.fOriginY

            eLabel = 12

            ReDim afClipX(0 To lNumPoints - 1)
            eLabel = 13
            ReDim afClipY(0 To lNumPoints - 1)

            eLabel = 2
            'Clip the array to the available space.
            For i = lStartPoint To lEndPoint
                If afY(i) > fVertMax Then
                    ' Do in terms of pixels only.
                    ConvertCoordinates(mlDrawScale, True, afX(i), fVertMax, afClipX(j), afClipY(j))
                ElseIf afY(i) < fVertMin Then
                    ' Do in terms of pixels only.
                    ConvertCoordinates(mlDrawScale, True, afX(i), fVertMin, afClipX(j), afClipY(j))
                Else
                    ' Do in terms of pixels only.
                    ConvertCoordinates(mlDrawScale, True, afX(i), afY(i), afClipX(j), afClipY(j))
                End If

                j = j + 1
            Next i

            eLabel = 3
            moPicture.LineStyle = mnLineStyle

            eLabel = 4
            ' The caller's colour is combined bitwise with mlEXITCOLOR on every draw, the same
            ' flag Text applies to its colour.
            moPicture.PolyLine(afClipX, afClipY, j, lColor Or mlEXITCOLOR)

            'Draw thicker lines.
            eLabel = 5
            ' The offsets add up in place exactly as in PolyLineWithColors, so width 3 draws the
            ' base line, then copies shifted by -1 and +1.
            For lY = 1 To mnLineWidth - 1
                bAbove = lY Mod 2 = 0
                For lX = 0 To j - 1
                    afClipY(lX) = afClipY(lX) + TIIf(bAbove, lY, -lY)
                Next lX
                moPicture.PolyLine(afClipX, afClipY, j, lColor Or mlEXITCOLOR)
            Next lY

            eLabel = 6
            moPicture.LineStyle = enuLineStyle.enuStyleSolid
            eLabel = 7

        Catch ex As Exception
            modOTError.Log("PolyLine: Label: " & eLabel)
            modOTError.Log("PolyLine: " & lNumPoints & "; " & lStartPoint & "; " & lEndPoint & "; " & j & "; " & fVertMin & "; " & fVertMax & "; " & mlDrawScale)
            modOTError.Log("PolyLine: " & matScales(mlDrawScale).tUserScale.fOriginY & "; " & matScales(mlDrawScale).tUserScale.fHeight)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Places text at a point, aligned by the format flags, and keeps its bounding box at least as
    ''' large as the measured text. When the box crosses the edges of the area's device rectangle,
    ''' it is trimmed to the sides that overflow.
    ''' </summary>
    Private Sub IOTPicture_Text(ByVal sText As String, ByVal fX As Single, ByVal fY As Single, Optional ByVal fTextWidth As Single = 0, Optional ByVal fTextHeight As Single = 0, Optional ByVal vColor As Object = Nothing, Optional ByVal vFont As Object = Nothing, Optional ByVal nFormat As AlbeTix.enuTextFormat = 0) Implements AlbeTix.IOTPicture.Text
        Dim bOutsideBounds As Boolean
        Dim bLeftEdge As Boolean
        Dim bRightEdge As Boolean
        Dim bTopEdge As Boolean
        Dim bBottomEdge As Boolean
        Dim fXAdjusted As Single
        Dim fYAdjusted As Single
        Dim fLeft As Single
        Dim fRight As Single
        Dim fTop As Single
        Dim fBottom As Single
        Dim fStockLeft As Single
        Dim fStockRight As Single
        Dim fStockTop As Single
        Dim fStockBottom As Single
        Dim fTempX As Single
        Dim fTempY As Single
        Dim eArea As enuChartArea
        Dim oFont As stdole.Font

        ' An empty string returns early, before any measuring or conversion.
        If Len(sText) = 0 Then Exit Sub ' No point drawing nothing.

        ' Only a supplied colour gets the mlEXITCOLOR bits. Nothing is passed through unchanged.
        If Not vColor Is Nothing Then vColor = CInt(vColor) Or mlEXITCOLOR

        ' With no font supplied, the chart's own moFont is used.
        If (vFont Is Nothing) Then
            oFont = moFont
        ElseIf (vFont Is Nothing) Then
            oFont = moFont
        Else
            oFont = vFont
        End If

        'Give the text enough space vertically and horizontally.
        If fTextWidth = 0 Or fTextWidth < moPicture.TextWidth(sText) Then fTextWidth = moPicture.TextWidth(sText)
        ' Width and height are raised to at least the measured text size, and a larger box from
        ' the caller is kept. Example: width 0 with text measuring 40 gives 40, while a width of
        ' 60 stays 60.
        If fTextHeight = 0 Or fTextHeight < moPicture.TextHeight(sText) Then fTextHeight = moPicture.TextHeight(sText)

        ' On the enuChartAreaZMin draw scale the coordinates are already device coordinates, and
        ' the clipping area comes from mlGraphScale. Any other scale is converted from user
        ' coordinates.
        If mlDrawScale <> enuChartArea.enuChartAreaZMin Then
            eArea = mlDrawScale
            ConvertCoordinates(mlDrawScale, True, fX, fY, fXAdjusted, fYAdjusted)
        Else
            eArea = mlGraphScale
            fXAdjusted = fX
            fYAdjusted = fY
        End If

        'Work out the real upper left corner for the text, based
        'on what shape the text bounding rectangle (fX, fY, fTextWidth, fTextHeight)
        'is.

        'Horizontal formatting...
        If (nFormat And enuTextFormat.enuTextFormat_Right) = enuTextFormat.enuTextFormat_Right Then
            ' For right alignment the anchor is the right edge. Example: X 200 with width 40 puts
            ' the left edge at 160. Centring puts it at 180.
            fXAdjusted = fXAdjusted - fTextWidth
        ElseIf (nFormat And enuTextFormat.enuTextFormat_CenterH) = enuTextFormat.enuTextFormat_CenterH Then
            fXAdjusted = fXAdjusted - (fTextWidth / 2)
        End If

        'Vertical formatting...
        If (nFormat And enuTextFormat.enuTextFormat_Bottom) = enuTextFormat.enuTextFormat_Bottom Then
            ' Bottom and vertical-centre alignment work the same way on Y with fTextHeight.
            fYAdjusted = fYAdjusted - fTextHeight
        ElseIf (nFormat And enuTextFormat.enuTextFormat_CenterV) = enuTextFormat.enuTextFormat_CenterV Then
            fYAdjusted = fYAdjusted - (fTextHeight / 2)
        End If

        ' MakeScreenScale is applied to the area's device scale before it serves as the clipping
        ' rectangle for the text box.
        Dim tStockScale As tScale = matScales(eArea).tDevScale
        MakeScreenScale(tStockScale)

        fLeft = fXAdjusted
        fTop = fYAdjusted
        fRight = fLeft + fTextWidth
        fBottom = fTop + fTextHeight

        fStockLeft = tStockScale.fOriginX
        fStockTop = tStockScale.fOriginY

        fStockRight = fStockLeft + tStockScale.fWidth
        fStockBottom = fStockTop + tStockScale.fHeight

        ' Each edge flag records one side of the text box that extends past the area rectangle.
        ' bOutsideBounds is true when any of them is set.
        bOutsideBounds = fLeft < fStockLeft Or fRight > fStockRight Or fTop < fStockTop Or fBottom > fStockBottom
        bLeftEdge = fLeft < fStockLeft
        bRightEdge = fRight > fStockRight
        bTopEdge = fTop < fStockTop
        bBottomEdge = fBottom > fStockBottom

        ' By default the draw origin is the aligned, unclipped top-left corner.
        fTempX = fLeft : fTempY = fTop

        ' Each branch handles one combination of crossed edges and moves the origin only on the
        ' left or top sides, so the box's far edges stay fixed. Example: area left 100 with text
        ' from 90 to 150 gives X 100 and width 50. With no crossed edge or all four, the position
        ' and size stay unchanged.
        If bLeftEdge And Not bTopEdge And Not bRightEdge And Not bBottomEdge Then
            fTempX = fStockLeft
            fTextWidth = fRight - fTempX
        ElseIf Not bLeftEdge And bTopEdge And Not bRightEdge And Not bBottomEdge Then
            fTempY = fStockTop
            fTextHeight = fBottom - fTempY
        ElseIf Not bLeftEdge And Not bTopEdge And bRightEdge And Not bBottomEdge Then
            ' A crossed right edge only shortens the width, to end at the area's right edge. The
            ' origin stays put.
            fTextWidth = fStockRight - fTempX
        ElseIf Not bLeftEdge And Not bTopEdge And Not bRightEdge And bBottomEdge Then
            fTextHeight = fStockBottom - fTempY
        ElseIf bLeftEdge And bTopEdge And Not bRightEdge And Not bBottomEdge Then
            fTempX = fStockLeft : fTempY = fStockTop
            fTextWidth = fRight - fTempX : fTextHeight = fBottom - fTempY
        ElseIf bLeftEdge And Not bTopEdge And Not bRightEdge And bBottomEdge Then
            fTempX = fStockLeft
            fTextWidth = fRight - fTempX : fTextHeight = fStockBottom - fTempY
        ElseIf Not bLeftEdge And bTopEdge And bRightEdge And Not bBottomEdge Then
            fTempY = fStockTop
            fTextWidth = fStockRight - fTempX : fTextHeight = fBottom - fTempY
        ElseIf Not bLeftEdge And Not bTopEdge And bRightEdge And bBottomEdge Then
            fTextWidth = fStockRight - fTempX : fTextHeight = fStockBottom - fTempY
        ElseIf Not bLeftEdge And bTopEdge And bRightEdge And bBottomEdge Then
            fTempX = fLeft : fTempY = fStockTop
            fTextWidth = fStockRight - fTempX : fTextHeight = fStockBottom - fTempY
        ElseIf bLeftEdge And Not bTopEdge And bRightEdge And bBottomEdge Then
            fTempX = fStockLeft
            fTextWidth = fStockRight - fTempX : fTextHeight = fStockBottom - fTempY
        ElseIf bLeftEdge And bTopEdge And Not bRightEdge And bBottomEdge Then
            fTempX = fStockLeft : fTempY = fStockTop
            fTextWidth = fRight - fTempX : fTextHeight = fStockBottom - fTempY
        ElseIf bLeftEdge And bTopEdge And bRightEdge And Not bBottomEdge Then
            fTempX = fStockLeft : fTempY = fStockTop
            fTextWidth = fStockRight - fTempX : fTextHeight = fBottom - fTempY
        ElseIf Not bLeftEdge And bTopEdge And Not bRightEdge And bBottomEdge Then
            fTempX = fLeft : fTempY = fStockTop
            fTextWidth = fRight - fTempX : fTextHeight = fStockBottom - fTempY
        ElseIf bLeftEdge And Not bTopEdge And bRightEdge And Not bBottomEdge Then
            fTempX = fStockLeft : fTempY = fTop
            fTextWidth = fStockRight - fTempX : fTextHeight = fBottom - fTempY
        End If

        ' With the text inside the area, or all TEXTURESIZE bits set in nFormat, the text is drawn
        ' at the aligned origin. Otherwise the trimmed origin and size from the chain above are
        ' used.
        If Not bOutsideBounds Or (nFormat And TEXTURESIZE) = TEXTURESIZE Then
            moPicture.Text(sText, fXAdjusted, fYAdjusted, fTextWidth, fTextHeight, vColor, oFont, nFormat)
        Else
            moPicture.Text(sText, fTempX, fTempY, _
                fTextWidth, fTextHeight, vColor, oFont, nFormat)
        End If

    End Sub

    Private Sub IOTPicture_Triangle(ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal fX3 As Single, ByVal fY3 As Single, ByVal lLineColor As Integer, ByVal lFillColor As Integer) Implements AlbeTix.IOTPicture.Triangle
        moPicture.Triangle(fX1, fY1, fX2, fY2, fX3, fY3, lLineColor, lFillColor)
    End Sub

    Private Sub IOTPicture_Polygon(ByRef afCoorX() As Single, ByRef afCoorY() As Single, ByVal lNumPoints As Integer, ByVal lLineColor As Integer, ByVal lFillColor As Integer) Implements AlbeTix.IOTPicture.Polygon
        moPicture.Polygon(afCoorX, afCoorY, lNumPoints, lLineColor, lFillColor)
    End Sub

    Private Sub IOTPicture_ClipText(ByVal fX As Single, ByVal fY As Single, ByVal lOptions As Integer, ByVal fLeft As Single, ByVal fRight As Single, ByVal fTop As Single, ByVal fBottom As Single, ByVal sText As String, ByVal lColor As Integer, ByRef oFont As Object) Implements AlbeTix.IOTPicture.ClipText
        moPicture.ClipText(fX, fY, lOptions, fLeft, fRight, fTop, fBottom, sText, lColor, oFont)
    End Sub

    ''' <summary>
    ''' Converts the point like Text does. A signal is drawn only if a 7-unit square starting at the
    ''' point fits wholly inside the area rectangle. A signal near an edge is dropped, not clipped:
    ''' with origin 0 and width 100, X up to 93 draws.
    ''' </summary>
    Private Sub IOTPicture_DrawSignal(ByVal nSignal As enuSignals, ByVal fX As Single, ByVal fY As Single) Implements AlbeTix.IOTPicture.DrawSignal
        Dim bOutsideBounds As Boolean
        Dim fXAdjusted As Single
        Dim fYAdjusted As Single
        Dim eArea As enuChartArea

        If mlDrawScale <> enuChartArea.enuChartAreaZMin Then
            eArea = mlDrawScale
            ConvertCoordinates(mlDrawScale, True, fX, fY, fXAdjusted, fYAdjusted)
        Else
            eArea = mlGraphScale
            fXAdjusted = fX
            fYAdjusted = fY
        End If

        Dim tStockScale As tScale = matScales(eArea).tDevScale
        MakeScreenScale(tStockScale)

        bOutsideBounds = fXAdjusted < tStockScale.fOriginX _
                        Or fXAdjusted + 7 > tStockScale.fOriginX + tStockScale.fWidth _
                        Or fYAdjusted < tStockScale.fOriginY _
                        Or fYAdjusted + 7 > tStockScale.fOriginY + tStockScale.fHeight

        If Not bOutsideBounds Then
            moPicture.DrawSignal(nSignal, fXAdjusted, fYAdjusted)
        End If
    End Sub

    Private Sub IOTPicture_VerticalMarker(ByVal nFlags As Short, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal lColor As Integer) Implements AlbeTix.IOTPicture.VerticalMarker
        Dim fTop As Single
        Dim fBottom As Single
        Dim tarea As enuChartArea
        Dim tPt1 As tPoint
        Dim tPt2 As tPoint

        ' fTop and fBottom always come from the price area's device scale, and the bottom is
        ' pushed one pixel further. This holds whatever mlDrawScale is.
        fTop = matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginY
        fBottom = matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginY + _
                matScales(enuChartArea.enuChartAreaPrice).tDevScale.fHeight + mfOnePixelSizeY
        tarea = mlDrawScale

        ' Both converted points use fX1, so the marker is vertical. They differ only in Y.
        ConvertCoordinates(tarea, True, fX1, fY1, tPt1.fX, tPt1.fY)
        ConvertCoordinates(tarea, True, fX1, fY2, tPt2.fX, tPt2.fY)

        'test if both points lie within the price area.
        If Not WithinArea(enuChartArea.enuChartAreaPrice, tPt1.fX, fTop, False) Or Not WithinArea(enuChartArea.enuChartAreaPrice, tPt2.fX, fBottom, False) Then Exit Sub

        ' Each converted Y is compared with fBottom and then fTop, and is replaced by whichever
        ' bound it passes.
        If tPt1.fY < fBottom Then tPt1.fY = fBottom
        If tPt1.fY > fTop Then tPt1.fY = fTop

        If tPt2.fY < fBottom Then tPt2.fY = fBottom
        If tPt2.fY > fTop Then tPt2.fY = fTop


        ' Draws two segments: one from fBottom to the first point, stopping one pixel short, and
        ' one from fTop to the second point, stopping one pixel short. Widths above one go through
        ' DrawLineWidth, otherwise DrawClipLine, both with the current line style.
        If mnLineWidth > 1 Then
            DrawLineWidth(tPt1.fX, fBottom, tPt1.fX, tPt1.fY - mfOnePixelSizeY, lColor, tarea, mnLineStyle)
            DrawLineWidth(tPt2.fX, fTop, tPt2.fX, tPt2.fY + mfOnePixelSizeY, lColor, tarea, mnLineStyle)
        Else
            DrawClipLine(tPt1.fX, fBottom, tPt1.fX, tPt1.fY - mfOnePixelSizeY, lColor, tarea, mnLineStyle)
            DrawClipLine(tPt2.fX, fTop, tPt2.fX, tPt2.fY + mfOnePixelSizeY, lColor, tarea, mnLineStyle)
        End If
    End Sub

    Private Function IOTPicture_LoadTexture(ByVal sPath As String, ByVal nBitmapPixelSize As Short, ByVal lTransparentColor As Integer) As Integer Implements AlbeTix.IOTPicture.LoadTexture
        IOTPicture_LoadTexture = moPicture.LoadTexture(sPath, nBitmapPixelSize, lTransparentColor)
    End Function

    ''' <summary>
    ''' Maps a texture rectangle into the area. It converts two opposite corners and uses their
    ''' difference as the pixel size, rejects a box that is empty or entirely outside, and trims
    ''' each overflowing side. Each trim cuts the texture coordinates by the same fraction, so the
    ''' visible part keeps its image.
    ''' </summary>
    Private Sub IOTPicture_Texture(ByVal lTextureID As Integer, ByVal lColor As Integer, ByVal fTU1 As Single, ByVal fTV1 As Single, ByVal fTU2 As Single, ByVal fTV2 As Single, ByVal fOffsetX As Single, ByVal fOffsetY As Single, ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single) Implements AlbeTix.IOTPicture.Texture

        Dim bOutsideBounds As Boolean
        Dim fXAdjusted As Single
        Dim fYAdjusted As Single
        Dim fWidthAdjusted As Single
        Dim fHeightAdjusted As Single
        Dim eArea As enuChartArea

        If mlDrawScale <> enuChartArea.enuChartAreaZMin Then
            eArea = mlDrawScale
            'Convert to screen coordinates...
            ConvertCoordinates(mlDrawScale, True, fX, fY, fXAdjusted, fYAdjusted)
            'Convert to screen coordinates...
            ConvertCoordinates(mlDrawScale, True, fX + fWidth, fY + fHeight, fWidthAdjusted, fHeightAdjusted)
            fWidthAdjusted = fWidthAdjusted - fXAdjusted
            fHeightAdjusted = fHeightAdjusted - fYAdjusted
        Else
            eArea = mlGraphScale
            'Work in same coordinate system...
            fXAdjusted = fX : fYAdjusted = fY
            fWidthAdjusted = fWidth
            fHeightAdjusted = fHeight
        End If

        'Bail if width or height is 0...
        If fWidthAdjusted = 0 Or fHeightAdjusted = 0 Then Exit Sub

        ' MakeScreenScale prepares the area rectangle before the overlap test and the trimming.
        Dim tStockScale As tScale = matScales(eArea).tDevScale
        MakeScreenScale(tStockScale)

        ' The box is rejected when its right edge lies left of the area, when its bottom edge lies
        ' above the area, or when it starts at or past the area's right or bottom edge.
        bOutsideBounds = fXAdjusted + fWidthAdjusted < tStockScale.fOriginX _
            Or fYAdjusted + fHeightAdjusted < tStockScale.fOriginY _
            Or (tStockScale.fOriginX + tStockScale.fWidth - fXAdjusted) <= 0 _
            Or (tStockScale.fOriginY + tStockScale.fHeight - fYAdjusted) <= 0

        'Bail...
        If bOutsideBounds Then Exit Sub

        'Clip vertical top...
        If fXAdjusted < tStockScale.fOriginX Then
            ' Left trim example: X 90, width 40, area origin 100, TU 0 to 1. Cutting 10 of 40
            ' gives TU1 0.25, width 30 and X 100.
            fTU1 = fTU1 + ((fTU2 - fTU1) * (tStockScale.fOriginX - fXAdjusted) / fWidthAdjusted)
            fWidthAdjusted = fWidthAdjusted - (tStockScale.fOriginX - fXAdjusted)
            fXAdjusted = tStockScale.fOriginX
        End If

        'Clip horizontal top...
        If fYAdjusted < tStockScale.fOriginY Then
            ' Top trim moves TV1 by the cut fraction of the height, in the same way as the left
            ' trim does for TU1.
            fTV1 = fTV1 + ((fTV2 - fTV1) * (tStockScale.fOriginY - fYAdjusted) / fHeightAdjusted)
            fHeightAdjusted = fHeightAdjusted - (tStockScale.fOriginY - fYAdjusted)
            fYAdjusted = tStockScale.fOriginY
        End If

        'Clip vertical bottom...
        If fXAdjusted + fWidthAdjusted > tStockScale.fOriginX + tStockScale.fWidth Then
            ' Right trim uses the already trimmed TU1 and width, so both trims combine. Continuing
            ' the left-trim example with the area's right edge at 120: 20 of 30 stays visible, TU2
            ' = 0.25 + 0.75 × 20/30 = 0.75, and the width becomes 20.
            fTU2 = fTU1 + ((fTU2 - fTU1) * _
                (tStockScale.fOriginX + tStockScale.fWidth - fXAdjusted) / fWidthAdjusted)
            fWidthAdjusted = tStockScale.fOriginX + tStockScale.fWidth - fXAdjusted
        End If

        'Clip horizontal bottom...
        If fYAdjusted + fHeightAdjusted > tStockScale.fOriginY + tStockScale.fHeight Then
            ' Bottom trim scales TV2 by the visible fraction of the height in the same way.
            fTV2 = fTV1 + ((fTV2 - fTV1) * _
                (tStockScale.fOriginY + tStockScale.fHeight - fYAdjusted) / fHeightAdjusted)
            fHeightAdjusted = tStockScale.fOriginY + tStockScale.fHeight - fYAdjusted
        End If

        moPicture.Texture(lTextureID, lColor, fTU1, fTV1, fTU2, fTV2, fOffsetX, fOffsetY, fXAdjusted, fYAdjusted, fWidthAdjusted, fHeightAdjusted)
    End Sub

    ''' <summary>
    ''' Text measurement goes straight to the canvas with no scale conversion, in device units.
    ''' </summary>
    Private Function IOTPicture_TextHeight(ByVal sText As String) As Single Implements AlbeTix.IOTPicture.TextHeight
        IOTPicture_TextHeight = moPicture.TextHeight(sText)
    End Function

    Private Function IOTPicture_TextHeightEx(ByVal sText As String, ByVal oFont As Object) As Single Implements AlbeTix.IOTPicture.TextHeightEx
        IOTPicture_TextHeightEx = moPicture.TextHeightEx(sText, oFont)
    End Function

    Private Function IOTPicture_TextWidth(ByVal sText As String) As Single Implements AlbeTix.IOTPicture.TextWidth
        IOTPicture_TextWidth = moPicture.TextWidth(sText)
    End Function

    Private Function IOTPicture_TextWidthEx(ByVal sText As String, ByVal oFont As Object) As Single Implements AlbeTix.IOTPicture.TextWidthEx
        IOTPicture_TextWidthEx = moPicture.TextWidthEx(sText, oFont)
    End Function

    Private Function IOTPicture_GetGraphFont() As Object Implements AlbeTix.IOTPicture.GetGraphFont
        'Return the font used for printing graph title and legend...
        ' Unless one was set on the chart itself, that is the font the chart pairs with its canvas (DrawChartIntoBuffers).
        IOTPicture_GetGraphFont = If(moGraphFont, moPicture.GetGraphFont)
    End Function

    ''' <summary>
    ''' The font is stored on the chart only. Setting Nothing makes GetGraphFont fall back to the
    ''' canvas font again.
    ''' </summary>
    Private Sub IOTPicture_SetGraphFont(ByVal oFont As Object) Implements AlbeTix.IOTPicture.SetGraphFont
        'Update the graph font...
        moGraphFont = oFont
    End Sub
    ''' <summary>
    ''' FLT_CEIL and FLT_FLOOR inputs return the default 0, with no conversion. Scale 61 goes
    ''' through the canvas's own screen scaling, and any other scale through ConvertCoordinates from
    ''' device to user. The Y result is discarded.
    ''' </summary>
    Private Function IOTPicture_XDevToUser(ByVal fDevX As Single, ByVal lScale As Integer) As Single Implements AlbeTix.IOTPicture.XDevToUser
        Dim fTop As Single
        Dim fUserX As Single

        If fDevX = FLT_CEIL Or fDevX = FLT_FLOOR Then Exit Function

        If lScale = 61 Then
            moPicture.ScaleScreenCoordinates(False, fDevX, 0, fUserX, fTop)
        Else
            ConvertCoordinates(lScale, False, fDevX, 0, fUserX, fTop)
        End If

        IOTPicture_XDevToUser = fUserX
    End Function

    ''' <summary>
    ''' Works like XDevToUser but from user to device. Sentinel inputs return 0.
    ''' </summary>
    Private Function IOTPicture_XUserToDev(ByVal fUserX As Single, ByVal lScale As Integer) As Single Implements AlbeTix.IOTPicture.XUserToDev
        Dim fTop As Single
        Dim fDevX As Single

        If fUserX = FLT_CEIL Or fUserX = FLT_FLOOR Then Exit Function

        If lScale = 61 Then
            moPicture.ScaleScreenCoordinates(True, fUserX, 0, fDevX, fTop)
        Else
            ConvertCoordinates(lScale, True, fUserX, 0, fDevX, fTop)
        End If
        IOTPicture_XUserToDev = fDevX
    End Function
    ''' <summary>
    ''' Y counterpart: X is passed as 0 and its result ignored. Sentinel inputs return 0.
    ''' </summary>
    Private Function IOTPicture_YDevToUser(ByVal fDevY As Single, ByVal lScale As Integer) As Single Implements AlbeTix.IOTPicture.YDevToUser
        Dim fLeft As Single
        Dim fUserY As Single

        If fDevY = FLT_CEIL Or fDevY = FLT_FLOOR Then Exit Function

        If lScale = 61 Then
            moPicture.ScaleScreenCoordinates(False, 0, fDevY, fLeft, fUserY)
        Else
            ConvertCoordinates(lScale, False, 0, fDevY, fLeft, fUserY)
        End If

        IOTPicture_YDevToUser = fUserY
    End Function

    ''' <summary>
    ''' User-to-device Y, with the same sentinel and scale-61 handling as the other single-axis
    ''' conversions.
    ''' </summary>
    Private Function IOTPicture_YUserToDev(ByVal fUserY As Single, ByVal lScale As Integer) As Single Implements AlbeTix.IOTPicture.YUserToDev
        Dim fLeft As Single
        Dim fDevY As Single

        If fUserY = FLT_CEIL Or fUserY = FLT_FLOOR Then Exit Function

        If lScale = 61 Then
            moPicture.ScaleScreenCoordinates(True, 0, fUserY, fLeft, fDevY)
        Else
            ConvertCoordinates(lScale, True, 0, fUserY, fLeft, fDevY)
        End If
        IOTPicture_YUserToDev = fDevY
    End Function

    ''' <summary>
    ''' Always returns True. The PriceMagnet argument has no effect on the converted point.
    ''' </summary>
    Private Function IOTPicture_PointDevToUser(ByVal fDevX As Single, ByVal fDevY As Single, ByRef fUserX As Single, ByRef fUserY As Single, ByVal PriceMagnet As Boolean, ByVal lScale As Integer) As Boolean Implements AlbeTix.IOTPicture.PointDevToUser
        If lScale = 61 Then
            moPicture.ScaleScreenCoordinates(False, fDevX, fDevY, fUserX, fUserY)
        Else
            ConvertCoordinates(lScale, False, fDevX, fDevY, fUserX, fUserY)
        End If

        IOTPicture_PointDevToUser = True ' The graph control does not perform any PriceMagnet procedure.
    End Function

    ''' <summary>
    ''' Always returns True. bPriceMagnet is ignored, as in PointDevToUser.
    ''' </summary>
    Private Function IOTPicture_PointUserToDev(ByVal fUserX As Single, ByVal fUserY As Single, ByRef fDevX As Single, ByRef fDevY As Single, ByVal bPriceMagnet As Boolean, ByVal lScale As Integer) As Boolean Implements AlbeTix.IOTPicture.PointUserToDev
        If lScale = 61 Then
            moPicture.ScaleScreenCoordinates(True, fUserX, fUserY, fDevX, fDevY)
        Else
            ConvertCoordinates(lScale, True, fUserX, fUserY, fDevX, fDevY)
        End If

        IOTPicture_PointUserToDev = True
    End Function

    Private Sub IOTPicture_ScaleScreenCoordinates(ByVal bConvertToMonitorCoordinates As Boolean, ByVal fX As Single, ByVal fY As Single, ByRef fXAdjusted As Single, ByRef fYAdjusted As Single) Implements AlbeTix.IOTPicture.ScaleScreenCoordinates
        moPicture.ScaleScreenCoordinates(bConvertToMonitorCoordinates, fX, fY, fXAdjusted, fYAdjusted)
    End Sub

    ''' <summary>
    ''' Tests against the user scale of the given area and returns False on any early exit. X must
    ''' lie within origin to origin plus width, inclusive.
    ''' </summary>
    Private Function IOTPicture_PointVisible(ByVal fUserX As Single, ByVal fUserY As Single, ByVal lScale As Integer) As Boolean Implements AlbeTix.IOTPicture.PointVisible
        Dim lScale1 As Integer
        'We just look at the user coordinates and compare it with the variables set during binning.
        lScale1 = lScale

        'Very important that this first condition does take into account that we might be Y flipped.
        If fUserX < matScales(lScale1).tUserScale.fOriginX Or fUserX > matScales(lScale1).tUserScale.fOriginX + matScales(lScale1).tUserScale.fWidth Then
            Exit Function
        End If
        ' A negative height means Y runs downward, so the comparisons are reversed. Example:
        ' origin 100 and height -50 make Y from 50 to 100 visible.
        If matScales(lScale1).tUserScale.fHeight > 0 Then
            If fUserY < matScales(lScale1).tUserScale.fOriginY Or fUserY > matScales(lScale1).tUserScale.fOriginY + matScales(lScale1).tUserScale.fHeight Then
                Exit Function
            End If
        Else
            If fUserY > matScales(lScale1).tUserScale.fOriginY Or fUserY < matScales(lScale1).tUserScale.fOriginY + matScales(lScale1).tUserScale.fHeight Then
                Exit Function
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Reads a blob stored under the graph type's number in the default graph settings section. The
    ''' result is True only when a blob was found.
    ''' </summary>
    Private Function IOTPicture_GetDefaultSettings(ByVal nGraphType As enuGraphType, ByRef vSettings As Object) As Boolean Implements AlbeTix.IOTPicture.GetDefaultSettings
        vSettings = goGlobals.goIniVB6.LoadBlob(INI_SECT_DEF_GRAPH_SETTINGS, CStr(nGraphType), Nothing)
        IOTPicture_GetDefaultSettings = Not vSettings Is Nothing
    End Function

    ''' <summary>
    ''' vSettings must hold a byte array, since it is assigned to a Byte() before saving. The result
    ''' is True once SaveBlob returns.
    ''' </summary>
    Private Function IOTPicture_SetDefaultSettings(ByVal nGraphType As enuGraphType, ByRef vSettings As Object) As Boolean Implements AlbeTix.IOTPicture.SetDefaultSettings
        Dim baBuf() As Byte

        baBuf = vSettings
        goGlobals.goIniVB6.SaveBlob(INI_SECT_DEF_GRAPH_SETTINGS, CStr(nGraphType), baBuf)
        IOTPicture_SetDefaultSettings = True
    End Function

    ''' <summary>
    ''' A change notice is acted on only for graphs held in mcolGraphs, and not while the
    ''' application is exiting.
    ''' </summary>
    Private Sub IOTPicture_GraphChange(ByRef oGraph As IOTGraph) Implements AlbeTix.IOTPicture.GraphChange
        If mcolGraphs.Contains(oGraph) And Not goGlobals.gbExit Then
            GraphChanged(oGraph)
        End If
    End Sub

    ''' <summary>
    ''' The current graph is deactivated first, so only the given graph ends up active.
    ''' </summary>
    Private Sub IOTPicture_GraphSelChange(ByRef oGraph As IOTGraph) Implements AlbeTix.IOTPicture.GraphSelChange
        GraphDeActivate()
        GraphActivate(oGraph)
    End Sub

    ''' <summary>
    ''' Marks the chart dirty and redraws its graphs, then copies the graph buffer to the canvas.
    ''' The broker's 2D buffers for this chart ID are drawn after it, and the screen refresh comes
    ''' last.
    ''' </summary>
    Private Sub IOTPicture_Refresh() Implements AlbeTix.IOTPicture.Refresh
        'Show all buffers on screen.
        SetDirty("IOTPicture_Refresh")
        DrawGraphs()

        'Draw graph buffer to screen.
        moPicture.DrawBuffer(mlGraphBuffer)

        'And show 2D buffer.
        goBrokerManager.DrawBuffers(msChartID)

        'Refresh screen.
        moPicture.Refresh()
    End Sub

    ''' <summary>
    ''' enuRecalcAll reapplies the whole template. Plot-only rebuilds one plot. Any other value
    ''' marks the chart dirty and refreshes.
    ''' </summary>
    Private Sub IOTPicture_RecalcChart(ByVal nRecalc As enuRecalcChart, ByRef oPlot As IOTSystemPlotEx) Implements AlbeTix.IOTPicture.RecalcChart
        If nRecalc = enuRecalcChart.enuRecalcAll Then
            'Apply template.
            ApplyTemplate(True, True, CChartTemplate.enuTemplateUpdate.enuAll)

        ElseIf nRecalc = enuRecalcChart.enuRecalcPlotOnly Then
            ' The plot is terminated before it is plotted again, so its previous output is cleared
            ' before it is redrawn.
            oPlot.Terminate(True)
            PlotPlotObject(oPlot)
            moPicture.Refresh()
        Else
            'Must be enuRecalcGraphOnly, which is pretty slow...
            SetDirty("IOTPicture_RecalcChart")
            moPicture.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Sets the scale used to convert user coordinates in PolyLine, PolyLineWithColors, Text,
    ''' DrawSignal, Texture and VerticalMarker. enuChartAreaZMin makes Text, DrawSignal and Texture
    ''' treat coordinates as device coordinates.
    ''' </summary>
    Private Property IOTPicture_DrawScale() As Integer Implements AlbeTix.IOTPicture.DrawScale
        Get
            IOTPicture_DrawScale = mlDrawScale
        End Get
        Set(ByVal Value As Integer)
            mlDrawScale = Value
        End Set
    End Property

    ''' <summary>
    ''' Polylines draw the width minus one extra offset passes. VerticalMarker switches to
    ''' DrawLineWidth above one.
    ''' </summary>
    Private Property IOTPicture_LineWidth() As Short Implements AlbeTix.IOTPicture.LineWidth
        Get
            IOTPicture_LineWidth = mnLineWidth
        End Get
        Set(ByVal Value As Short)
            mnLineWidth = Value
        End Set
    End Property

    ''' <summary>
    ''' Some palette entries are fixed colours and others follow the background or text colour.
    ''' Gridlines use &amp;HC0C0C0 when the background's low 24 bits are &amp;H808080, otherwise
    ''' &amp;H808080. Any other index gets the background's 24-bit inverse, so a white background
    ''' gives 0. The setter ignores its value.
    ''' </summary>
    Private Property IOTPicture_Color(ByVal nPaletteIndex As enuPCDPalette) As Integer Implements AlbeTix.IOTPicture.Color
        Get
            Select Case nPaletteIndex
                Case enuPCDPalette.ePPCDPAL_AXISLINES
                    IOTPicture_Color = RGB(0, 127, 0)
                Case enuPCDPalette.ePPCDPAL_BAR
                    IOTPicture_Color = RGB(255, 0, 0)
                Case enuPCDPalette.ePPCDPAL_CANDLE
                    IOTPicture_Color = RGB(0, 0, 255)
                Case enuPCDPalette.ePPCDPAL_DOTSINGLE
                    IOTPicture_Color = RGB(0, 255, 255)
                Case enuPCDPalette.ePPCDPAL_FILL
                    IOTPicture_Color = mlColorBackground
                Case enuPCDPalette.ePPCDPAL_GRIDLINES
                    IOTPicture_Color = TIIf((mlColorBackground And &HFFFFFF) = &H808080, &HC0C0C0, &H808080)
                Case enuPCDPalette.ePPCDPAL_TEXT
                    IOTPicture_Color = mlColorText
                Case enuPCDPalette.ePPCDPAL_LINE1
                    IOTPicture_Color = RGB(0, 0, 255)
                Case enuPCDPalette.ePPCDPAL_LINE2
                    IOTPicture_Color = mlColorText
                Case Else
                    IOTPicture_Color = (Not mlColorBackground) And 16777215
            End Select
        End Get
        Set(ByVal Value As Integer)
        End Set
    End Property

    ''' <summary>
    ''' The getter returns False and the setter ignores its value.
    ''' </summary>
    Private Property IOTPicture_PriceMagnet() As Boolean Implements AlbeTix.IOTPicture.PriceMagnet
        Get
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property
    Private ReadOnly Property IOTPicture_hWnd() As Integer Implements AlbeTix.IOTPicture.hWnd
        Get
            IOTPicture_hWnd = moPicture.hWnd
        End Get
    End Property
    ''' <summary>
    ''' The handle can only be read. Assigning it raises an error.
    ''' </summary>
    Private Property IOTPicture_hDC() As Integer Implements AlbeTix.IOTPicture.hDC
        Get
            IOTPicture_hDC = moPicture.hDC
        End Get
        Set(ByVal Value As Integer)
            Err.Raise(&H80004001, "CD3DPCD.IOTPicture_hDC (Let)", "Automation error: not implemented.")
        End Set
    End Property

    ''' <summary>
    ''' These are the same TBO dates that limit which points the polylines draw.
    ''' </summary>
    Private ReadOnly Property IOTPicture_RightTBO() As Integer Implements AlbeTix.IOTPicture.RightTBO
        Get
            IOTPicture_RightTBO = mlTBORightDate
        End Get
    End Property
    Private ReadOnly Property IOTPicture_LeftTBO() As Integer Implements AlbeTix.IOTPicture.LeftTBO
        Get
            IOTPicture_LeftTBO = mlTBOLeftDate
        End Get
    End Property


#End Region

End Class
