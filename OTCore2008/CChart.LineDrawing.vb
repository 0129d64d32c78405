' Rebuilds and looks up the chart's plot objects, clips and draws lines and boxes inside a chart
' area, and decides which graphs and captions apply to the current chart. Plot creation goes
' through SetupSystemPlot and FindExistingPlot, which share mcolPlots, so DrawStops, DrawPatterns
' and DrawTradePlans reuse one plot per type instead of adding more. All line output goes through
' DrawClipLine, which calls ClipLine to trim a segment against the area's device scale from
' matScales before drawing on moPicture. ClipLine flips that scale with MakeScreenScale and tests
' edges with IntersectLines. DrawBox and DrawLineWidth build thick shapes from many clipped lines,
' and DrawLineWidth uses DistPointToLine to know when the stroke is wide enough.
Imports VB = Microsoft.VisualBasic
Imports AlbeTix
Imports OTProcess2008
Imports OTIndicators2008
Imports OTGraphs2008
Imports OTLoadSave2008
Imports OTEditor2008
Imports OTUtility2008
Imports OTVotingEngine2008
Imports System.Collections.Generic
Imports System.Linq
Imports System.Runtime.InteropServices

Partial Public Class CChart : Implements INSChart, IOTGraph, IOTDataNotify, IOTAnalyzeNotify, IOTPicture, IOTGraphManager, IOTGraphNotify, IDisposable

#Region "Plot updating"

    ''' <summary>
    ''' Terminate and plot again all system and filter plots with the current data.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub UpdateRightClickedItemPlots()

        ' Rebuilds every plot in mcolSystemPlots and then every plot in mcolFilterPlots against
        ' the current data provider. sNativeInfo is handed to FilterNativeException in the Catch
        ' filter, and whatever text it holds afterwards is appended to the logged stack.
        Dim sNativeInfo As String = String.Empty
        Dim oPlot As IOTSystemPlotEx

        Try
            ' With no data provider there is nothing to attach, so the method leaves before any
            ' plot is terminated and the existing output stays as it is.
            If moDP Is Nothing Then Exit Sub

            ' The order for each plot is fixed: Terminate first, then assign the current moDP,
            ' then PlotPlotObject, so each plot is drawn from the new provider rather than from
            ' the one it held.
            For Each oPlot In mcolSystemPlots.Values
                oPlot.Terminate(True)
                oPlot.DP = moDP
                PlotPlotObject(oPlot)
            Next oPlot

            ' Filter plots get the same sequence, and only after all system plots are done.
            For Each oPlot In mcolFilterPlots.Values
                oPlot.Terminate(True)
                oPlot.DP = moDP
                PlotPlotObject(oPlot)
            Next oPlot

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            ' Because of the When filter, only exceptions for which FilterNativeException returns
            ' True are caught and logged; any other exception propagates to the caller.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

#End Region

#Region "Plot Stops and Patterns and TradePlans"

    ''' <summary>
    ''' Draw or remove Stops and Patterns in chart area.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DrawStops(ByVal bUpdateOnly As Boolean, _
                            ByVal bDraw As Boolean)

        ' Without an analysis object no stops plot is created or touched. bUpdateOnly True only
        ' refreshes a stops plot that already exists. bDraw False leaves the plot terminated and
        ' undrawn, which removes it from view.
        If moAnalyze Is Nothing Then Exit Sub

        Dim o As IOTSystemPlotEx
        ' FindExistingPlot returns the first stops plot in mcolPlots, so a single stops plot is
        ' reused across calls.
        o = FindExistingPlot(enuPlotType.enuPlotStops)

        ' In update-only mode a missing plot is not created, so a chart that never showed stops
        ' stays without them.
        If o Is Nothing And bUpdateOnly Then Exit Sub

        If o Is Nothing Then
            ' A new plot has no child and no ProgID, sits in the price zone and is named
            ' "DrawStops". Adding it to mcolPlots is what lets the next call find it instead of
            ' creating another.
            o = SetupSystemPlot(Nothing, "", "", enuPlotType.enuPlotStops, "DrawStops", enuPCDChartZone.enuPCDChartPrice)
            mcolPlots.Add(o)
        Else
            ' An existing plot is terminated before any redraw, so its old output is cleared
            ' whether or not bDraw asks to plot again.
            o.Terminate(True)
        End If

        If bDraw Then PlotPlotObject(o)

    End Sub

    ''' <summary>
    ''' Draw or remove Stops and Patterns in chart area.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DrawPatterns(ByVal bUpdateOnly As Boolean, _
                             ByVal bDraw As Boolean)

        ' Same create-or-reuse sequence as DrawStops, applied to the patterns plot keyed by
        ' enuPlotPatterns: update-only mode never creates it, and bDraw False leaves it
        ' terminated.
        If moAnalyze Is Nothing Then Exit Sub

        Dim oPattern As IOTSystemPlotEx
        oPattern = FindExistingPlot(enuPlotType.enuPlotPatterns)

        If oPattern Is Nothing And bUpdateOnly Then Exit Sub

        If oPattern Is Nothing Then
            oPattern = SetupSystemPlot(Nothing, "", "", enuPlotType.enuPlotPatterns, "DrawPatterns", enuPCDChartZone.enuPCDChartPrice)
            mcolPlots.Add(oPattern)
        Else
            oPattern.Terminate(True)
        End If

        If bDraw Then PlotPlotObject(oPattern)

    End Sub

    ''' <summary>
    ''' Draw or remove Trade Plan lines in chart area.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DrawTradePlans(ByVal bUpdateOnly As Boolean, _
                             ByVal bDraw As Boolean)

        ' Same create-or-reuse sequence as DrawStops for the trade plan plot. Lookup is by plot
        ' type, so the name given to SetupSystemPlot plays no part in finding it again.
        If moAnalyze Is Nothing Then Exit Sub

        Dim oTP As IOTSystemPlotEx
        oTP = FindExistingPlot(enuPlotType.enuPlotTradePlan)

        If oTP Is Nothing And bUpdateOnly Then Exit Sub

        If oTP Is Nothing Then
            oTP = SetupSystemPlot(Nothing, "", "", enuPlotType.enuPlotTradePlan, "DrawTradePlan", enuPCDChartZone.enuPCDChartPrice)
            mcolPlots.Add(oTP)
        Else
            oTP.Terminate(True)
        End If

        If bDraw Then PlotPlotObject(oTP)

    End Sub

#End Region

#Region "Graph and System thingis"

    ''' <summary>
    ''' Creates and initialises a new CSystemPlot but does not add it to mcolPlots; callers must do
    ''' that themselves. For a sub-chart zone it also updates the matPlotInfo bookkeeping for that
    ''' zone.
    ''' </summary>
    Private Function SetupSystemPlot(ByVal oChild As Object, _
                    ByVal sProgID As String, _
                    ByVal sCaption As String, _
                    ByVal nPlotType As enuPlotType, _
                    ByVal sPlottee As String, _
                    ByVal nChartZone As AlbeTix.enuPCDChartZone) As IOTSystemPlotEx

        Dim oPlot As IOTSystemPlotEx
        oPlot = New CSystemPlot

        'Initialize the Plot object
        If Not moDP Is Nothing Then
            ' With a data provider the plot takes the chart's own periodicity and compression.
            ' Without one it falls back to daily with compression 1, still passing the Nothing
            ' provider.
            oPlot.Initialize(Me, moDP, mnPeriodicity, mnCompression, sCaption, nPlotType, nChartZone)
        Else
            oPlot.Initialize(Me, moDP, AlbeTix.enuPeriodicity.enuPeriodDaily, 1, sCaption, nPlotType, nChartZone)
        End If

        'Sub chart pane stuff
        If nChartZone >= enuPCDChartZone.enuPCDChartSystem Then
            ' Only zones from enuPCDChartSystem to enuPCDChartSystemEnd inclusive are sub-chart
            ' panes; the price zone and any other zone skip this bookkeeping.
            If nChartZone <= enuPCDChartZone.enuPCDChartSystemEnd Then
                'Point to correct area.
                matPlotInfo(nChartZone).bVisible = True
                ' The pane's plot count grows on each call, but the height share is set only when
                ' the first plot arrives, so later plots in the same pane keep it. Example: with
                ' mnNumFullPlots = 3 the first plot sets fHeightPercent to 1 / 8 = 0.125.
                matPlotInfo(nChartZone).nNumPlots = matPlotInfo(nChartZone).nNumPlots + 1
                If matPlotInfo(nChartZone).nNumPlots = 1 Then matPlotInfo(nChartZone).fHeightPercent = 1 / (mnNumFullPlots + 5)
            End If
        End If

        ' Child, ProgID and Name are set after Initialize, so Initialize runs before the plot
        ' holds its child.
        oPlot.SetChild(oChild)

        oPlot.ProgID = sProgID
        oPlot.Name = sPlottee

        Return oPlot

    End Function

    ''' <summary>
    ''' Scans mcolPlots in order and returns the first plot whose PlotType matches. When none
    ''' matches the function returns Nothing, because the result is never assigned.
    ''' </summary>
    Private Function FindExistingPlot(ByVal nPlotType As AlbeTix.enuPlotType) As AlbeTix.IOTSystemPlotEx

        Dim oPlot As AlbeTix.IOTSystemPlotEx

        For Each oPlot In mcolPlots
            If oPlot.PlotType = nPlotType Then
                FindExistingPlot = oPlot
                Exit Function
            End If
        Next oPlot

    End Function

    ''' <summary>
    ''' Finds the plot in mcolPlots whose child is an INSPlottable that compares equal (CompareTo =
    ''' 0) to oPlottable. Plots with no child, or with a child of another type, are skipped. Returns
    ''' Nothing when not found, and also when a filtered exception is caught, since the result is
    ''' only set on a match.
    ''' </summary>
    Public Function FindSystemPlot(ByVal oPlottable As AlbeTix.INSPlottable) As AlbeTix.IOTSystemPlotEx

        Dim ofoundplottable As AlbeTix.INSPlottable
        Dim ofoundsystemplot As AlbeTix.IOTSystemPlotEx
        Dim sNativeInfo As String = String.Empty

        Try
            For Each ofoundsystemplot In mcolPlots
                If Not ofoundsystemplot.GetChild Is Nothing Then
                    If TypeOf ofoundsystemplot.GetChild Is INSPlottable Then
                        ofoundplottable = CType(ofoundsystemplot.GetChild, AlbeTix.INSPlottable)
                        If ofoundplottable.CompareTo(oPlottable) = 0 Then
                            'found
                            FindSystemPlot = ofoundsystemplot
                            Exit Function
                        End If
                    End If
                End If
            Next ofoundsystemplot

            'not found
            FindSystemPlot = Nothing

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Returns the index, within the template's plot list, of the entry matching oSystemPlot, or -1
    ''' when none matches. The list is rebuilt from moTemplate on every call, so the index refers to
    ''' the order GetPlots produces at that moment.
    ''' </summary>
    Private Function FindSystemPlotInTemplate(ByVal oSystemPlot As AlbeTix.IOTSystemPlotEx) As Integer

        Dim oTemplatePlots As CPlotTemplateCollectionCore
        Dim i As Integer
        Dim oPlot As OTUtility2008.CPlotTemplate

        ' A fresh collection is filled by GetPlots and disposed on both the found and the
        ' not-found paths.
        oTemplatePlots = New CPlotTemplateCollectionCore
        moTemplate.GetPlots(oTemplatePlots)

        ' An entry matches when ProgID and type agree, its plot area equals the plot's area or is
        ' -1, and its plottable compares equal to the plot's child. Example: an entry with
        ' PlotArea -1 and the same ProgID, type and plottable matches whether the plot sits in
        ' area 2 or area 5.
        For i = 0 To oTemplatePlots.Count - 1
            oPlot = oTemplatePlots.Item(i)

            'Check plot has same ID 
            If oPlot.ProgID = oSystemPlot.ProgID And _
            oPlot.Type = oSystemPlot.PlotType And _
            (oPlot.PlotArea = oSystemPlot.PlotArea Or oPlot.PlotArea = -1) Then

                ' CompareTo is the last test, reached only after the ProgID, type and area checks
                ' pass.
                If oPlot.Plottable.CompareTo(oSystemPlot.GetChild) = 0 Then
                    FindSystemPlotInTemplate = i
                    oTemplatePlots.Dispose()
                    Exit Function

                End If

            End If

        Next i

        If Not oTemplatePlots Is Nothing Then
            oTemplatePlots.Dispose()
        End If

        FindSystemPlotInTemplate = -1

    End Function

    ''' <summary>
    ''' Stops and patterns plots always count as signal based. Any other plot is signal based only
    ''' when its child is an INSPlottable whose SignalsBased is True; no child, or a child of
    ''' another type, gives False.
    ''' </summary>
    Private Function IsSignalsBasedPlot(oPlot As AlbeTix.IOTSystemPlotEx) As Boolean

        Dim oPlottable As AlbeTix.INSPlottable

        If oPlot.PlotType = AlbeTix.enuPlotType.enuPlotStops _
        Or oPlot.PlotType = AlbeTix.enuPlotType.enuPlotPatterns Then
            IsSignalsBasedPlot = True
        ElseIf oPlot.GetChild Is Nothing Then
            Exit Function
        ElseIf TypeOf oPlot.GetChild Is AlbeTix.INSPlottable = False Then
            Exit Function
        Else
            oPlottable = DirectCast(oPlot.GetChild, AlbeTix.INSPlottable)
            IsSignalsBasedPlot = oPlottable.SignalsBased
        End If

    End Function

#End Region

#Region "Validation of points and lines"


    ''' <summary>
    ''' Clamps a point into the device rectangle of the given chart area, changing fX and fY in
    ''' place. The X range is fOriginX to fOriginX + fWidth. The Y tests treat fHeight as negative,
    ''' as in the unflipped device scale, so the Y band runs from fOriginY + fHeight up to fOriginY.
    ''' Example: fOriginY 400 and fHeight -300 clamp Y into 100..400, so 50 becomes 100 and 450
    ''' becomes 400.
    ''' </summary>
    Private Sub ValidateCoordinates(ByVal nChartArea As enuChartArea, ByRef fX As Single, ByRef fY As Single)

        Dim tySCale As AlbeTix.tScale

        tySCale = matScales(nChartArea).tDevScale

        If fX < tySCale.fOriginX Then fX = tySCale.fOriginX
        If fX > tySCale.fOriginX + tySCale.fWidth Then fX = tySCale.fOriginX + tySCale.fWidth
        If fY > tySCale.fOriginY Then fY = tySCale.fOriginY
        If fY < tySCale.fOriginY + tySCale.fHeight Then fY = tySCale.fOriginY + tySCale.fHeight

    End Sub

#End Region

#Region "Line drawing functions"


    ''' <summary>
    ''' Clips the segment to the area first, and a segment wholly outside draws nothing. ClipLine
    ''' rewrites the four coordinates in place, but they are ByVal here, so only this call sees the
    ''' trimmed values.
    ''' </summary>
    Private Sub DrawClipLine(ByVal fX1 As Single, _
                                    ByVal fY1 As Single, _
                                    ByVal fX2 As Single, _
                                    ByVal fY2 As Single, _
                                    ByVal lColor As Integer, _
                                    ByVal lArea As enuChartArea, _
                                    ByVal nLineStyle As AlbeTix.enuLineStyle)

        If Not ClipLine(fX1, fY1, fX2, fY2, lArea) Then Exit Sub

        ' moPicture's line style is shared state. It is set for this one Line call and reset to 0
        ' afterwards, so later drawing is not left in this style.
        moPicture.LineStyle = nLineStyle
        moPicture.Line(0, fX1, fY1, fX2, fY2, lColor)
        moPicture.LineStyle = 0

    End Sub

    ''' <summary>
    ''' Draws a rectangle outline with corners (fX1,fY1) and (fX2,fY2) through DrawClipLine, so each
    ''' edge is clipped to the area separately. Edges use the chart's mnLineStyle field.
    ''' </summary>
    Private Sub DrawBox(ByVal fX1 As Single, ByVal fY1 As Single, _
                            ByVal fX2 As Single, ByVal fY2 As Single, _
                            ByVal lColor As Integer, _
                            ByVal lArea As enuChartArea, _
                            ByVal nLineStyle As AlbeTix.enuLineStyle, _
                            ByVal nLineWidth As Integer)

        Dim lTmp As Single
        Dim fX, fY As Integer
        Dim fWidth, fHeight As Integer
        Dim i As Integer

        If nLineWidth > 1 Then
            ' For thick outlines the corners are first sorted so that fX1 <= fX2 and fY1 <= fY2.
            ' The edge offsets below rely on fY1 being the top edge and fX1 the left edge:
            ' positive offsets move every edge outward and negative ones move it inward.
            If fX1 > fX2 Then lTmp = fX2 : fX2 = fX1 : fX1 = lTmp
            If fY1 > fY2 Then lTmp = fY2 : fY2 = fY1 : fY1 = lTmp
            ' Each pass draws all four edges shifted by an offset that alternates around the base
            ' outline: i = 1, 2, 3, 4, 5 gives 0, 1, -1, 2, -2. Edges are stretched by nLineWidth
            ' \ 2 at both ends so the corners fill in. Example: width 3 draws edges at offsets 0,
            ' 1 and -1, each extended by 1 past the corners.
            For i = 1 To nLineWidth
                If i Mod 2 = 0 Then
                    fY = (i \ 2)
                    fHeight = nLineWidth \ 2
                Else
                    fY = -(i \ 2)
                    fHeight = nLineWidth \ 2
                End If

                'Draw hor line
                DrawClipLine(fX1 - fHeight, fY1 - fY, fX2 + fHeight, fY1 - fY, lColor, lArea, mnLineStyle)
                ' The bottom edge runs one unit further right than the top edge, in both branches.
                DrawClipLine(fX1 - fHeight, fY2 + fY, fX2 + fHeight + 1, fY2 + fY, lColor, lArea, mnLineStyle)
                'draw vert
                DrawClipLine(fX2 + fY, fY1 - fHeight, fX2 + fY, fY2 + fHeight, lColor, lArea, mnLineStyle)
                DrawClipLine(fX1 - fY, fY1 - fHeight, fX1 - fY, fY2 + fHeight, lColor, lArea, mnLineStyle)
            Next i
        Else
            ' Width 1 or less draws the plain outline once, without sorting the corners.
            DrawClipLine(fX1, fY1, fX2, fY1, lColor, lArea, mnLineStyle)
            DrawClipLine(fX1, fY2, fX2 + 1, fY2, lColor, lArea, mnLineStyle)
            'draw vert
            DrawClipLine(fX1, fY1, fX1, fY2, lColor, lArea, mnLineStyle)
            DrawClipLine(fX2, fY1, fX2, fY2, lColor, lArea, mnLineStyle)
        End If

    End Sub

    ''' <summary>
    ''' Draws a thick line as a family of parallel segments, each offset from the original, with
    ''' neighbours shifted by one unit to fill gaps between them. Thickness comes from the
    ''' mnLineWidth field. Each side's loop stops once the distance from (fX1,fY1) to the offset
    ''' copy passes half that width.
    ''' </summary>
    Private Sub DrawLineWidth(ByVal fX1 As Single, ByVal fY1 As Single, _
                                  ByVal fX2 As Single, ByVal fY2 As Single, _
                                  ByVal lColor As Integer, _
                                  ByVal lArea As enuChartArea, _
                                  ByVal nLineStyle As AlbeTix.enuLineStyle)

        Dim fSlope As Single, fYAxisIntersection As Single
        Dim fDistance As Single
        Dim p1 As tPoint, p2 As tPoint, i As Integer

        ' Y values are truncated toward zero first, so the slope is computed from whole-number Y
        ' coordinates.
        fY1 = Fix(fY1) : fY2 = Fix(fY2)

        'Get the slope and intercept on the y axis
        If (fX1 - fX2) <> 0 Then fSlope = (fY1 - fY2) / (fX1 - fX2)
        ' For a vertical line both values stay at 0, which avoids a division by zero. Such a line
        ' then takes the steep branch with slope 0.
        If (fX1 - fX2) <> 0 Then fYAxisIntersection = (fX1 * fY2 - fX2 * fY1) / (fX1 - fX2)

        'Which points are more vertical than horizontal?
        If Math.Abs(fX1 - fX2) < Math.Abs(fY1 - fY2) Then
            'Use slope of the perpendicular - need to find the normal. We know
            'the normal exits through (fX1,fY2). Get 2 points on the normal
            'perpendicular
            If fSlope <> 0 Then fSlope = (-1 / fSlope)
            'we know that the slope is equal to the change in Y over the change in X
            'as we want a change in X of 1 then the change in y is the slope
            'but we want it to be a change in X of (mnLineWidth /2)
            i = 0
            ' In the steep case fSlope holds the normal's slope, so (fX1 + i, fY1 + fSlope * i)
            ' lies on the normal through the first endpoint, and likewise for the second endpoint.
            ' Each copy is therefore parallel to the original and offset by i in X. Example: a
            ' vertical line with mnLineWidth 4 gets copies at X offsets 0, 1 and 2 on the positive
            ' side, but only 0 and 1 on the negative side, whose exit test uses >= instead of >.
            While True
                p1.fX = fX1 + i

                p1.fY = fSlope * (p1.fX - fX1) + fY1
                p2.fX = fX2 + i : p2.fY = fSlope * (p2.fX - fX2) + fY2

                'then get the distance of the line from the original line

                fDistance = DistPointToLine(fX1, fY1, _
                                            p1.fX, p1.fY, _
                                            p2.fX, p2.fY)

                ' Fix truncates the distance, so a copy at 2.9 units still passes a half width of
                ' 2.
                If Fix(fDistance) > (mnLineWidth / 2) Then Exit While

                DrawClipLine(p1.fX, p1.fY, p2.fX, p2.fY, _
                                                    lColor, lArea, nLineStyle)

                ' Extra copies one unit up and one unit down fill holes between neighbouring
                ' offsets. The down-shifted copy is drawn whenever the truncated distance is below
                ' half the width plus one.
                If Fix(fDistance) + 1 < (mnLineWidth / 2) Then
                    DrawClipLine(p1.fX, p1.fY + 1, p2.fX, p2.fY + 1, _
                                                        lColor, lArea, nLineStyle)
                End If

                If Fix(fDistance) - 1 < (mnLineWidth / 2) Then
                    DrawClipLine(p1.fX, p1.fY - 1, p2.fX, p2.fY - 1, _
                                                        lColor, lArea, nLineStyle)
                End If

                ' Mirror step on the other side of the original line, using offset -i.
                p1.fX = fX1 - i : p1.fY = fSlope * (p1.fX - fX1) + fY1
                p2.fX = fX2 - i : p2.fY = fSlope * (p2.fX - fX2) + fY2

                'then get the distance of the line from the original line

                fDistance = DistPointToLine(fX1, fY1, _
                                            p1.fX, p1.fY, _
                                            p2.fX, p2.fY)

                If Fix(fDistance) >= (mnLineWidth / 2) Then Exit While

                DrawClipLine(p1.fX, p1.fY, p2.fX, p2.fY, _
                    lColor, lArea, nLineStyle)

                If Fix(fDistance) - 1 < (mnLineWidth / 2) Then
                    DrawClipLine(p1.fX, p1.fY - 1, p2.fX, p2.fY - 1, _
                                                        lColor, lArea, nLineStyle)
                End If

                If Fix(fDistance) + 1 < (mnLineWidth / 2) Then
                    DrawClipLine(p1.fX, p1.fY + 1, p2.fX, p2.fY + 1, _
                                                        lColor, lArea, nLineStyle)
                End If
                i = i + 1
            End While
        Else
            'use slope of the original

            i = 0
            ' In the shallow case each endpoint moves +i in Y and -fSlope * i in X. That
            ' direction, (-fSlope, 1), is perpendicular to the line's direction (1, fSlope), so
            ' again each copy is parallel to the original. Example: a horizontal line has fSlope
            ' 0, so copies sit at Y offsets 0, 1, 2 and the distance equals i.
            While True
                p1.fY = fY1 + i
                p1.fX = fX1 + fSlope * (fY1 - p1.fY)
                p2.fY = fY2 + i
                p2.fX = fX2 + fSlope * (fY2 - p2.fY)

                'then get the distance of the line from the original line

                fDistance = DistPointToLine(fX1, fY1, _
                                            p1.fX, p1.fY, _
                                            p2.fX, p2.fY)

                If Fix(fDistance) > (mnLineWidth / 2) Then Exit While

                DrawClipLine(p1.fX, p1.fY, p2.fX, p2.fY, _
                                                    lColor, lArea, nLineStyle)

                ' In this branch the fill copies are shifted by one unit in X rather than in Y.
                If Fix(fDistance) + 1 < (mnLineWidth / 2) Then
                    DrawClipLine(p1.fX + 1, p1.fY, p2.fX + 1, p2.fY, _
                                                    lColor, lArea, nLineStyle)
                End If

                If Fix(fDistance) - 1 < (mnLineWidth / 2) Then
                    DrawClipLine(p1.fX - 1, p1.fY, p2.fX - 1, p2.fY, _
                        lColor, lArea, nLineStyle)
                End If

                ' Mirror step on the negative side, ending at the first offset whose truncated
                ' distance reaches half the width.
                p1.fY = fY1 - i
                p1.fX = fX1 + fSlope * (fY1 - p1.fY)
                p2.fY = fY2 - i
                p2.fX = fX2 + fSlope * (fY2 - p2.fY)

                'then get the distance of the line from the original line

                fDistance = DistPointToLine(fX1, fY1, _
                                            p1.fX, p1.fY, _
                                            p2.fX, p2.fY)

                If Fix(fDistance) >= (mnLineWidth / 2) Then Exit While

                DrawClipLine(p1.fX, p1.fY, p2.fX, p2.fY, _
                                                    lColor, lArea, nLineStyle)

                If Fix(fDistance) + 1 < (mnLineWidth / 2) Then
                    DrawClipLine(p1.fX + 1, p1.fY, p2.fX + 1, p2.fY, _
                                                    lColor, lArea, nLineStyle)
                End If

                If Fix(fDistance) - 1 < (mnLineWidth / 2) Then
                    DrawClipLine(p1.fX - 1, p1.fY, p2.fX - 1, p2.fY, _
                        lColor, lArea, nLineStyle)
                End If
                i = i + 1
            End While
        End If

    End Sub


    ''' <summary>
    ''' Trims the segment to the area's rectangle and writes the clipped endpoints back through the
    ''' ByRef arguments. Returns False when no part lies inside, leaving the arguments unchanged.
    ''' The rectangle comes from the area's device scale after MakeScreenScale, so fOriginY is its
    ''' top edge and fHeight is positive.
    ''' </summary>
    Private Function ClipLine(ByRef fX1 As Single, _
                              ByRef fY1 As Single, _
                              ByRef fX2 As Single, _
                              ByRef fY2 As Single, _
                              ByVal lArea As enuChartArea) As Boolean

        Dim i As Integer
        Dim bInt As Boolean, b1Int As Boolean, b2Int As Boolean
        Dim bParallel As Boolean, bTouchsOnEdge As Boolean
        Dim bPoint1Within As Boolean, bPoint2Within As Boolean
        Dim pint As tPoint, PInt1 As tPoint, PInt2 As tPoint
        Dim p(4) As tPoint
        Dim pt1 As tPoint, pt2 As tPoint
        Dim tySCale As AlbeTix.tScale

        tySCale = matScales(lArea).tDevScale
        MakeScreenScale(tySCale)

        'first clip the line in the Y region
        pt1.fX = fX1 : pt1.fY = fY1
        pt2.fX = fX2 : pt2.fY = fY2

        bPoint1Within = WithinArea(lArea, pt1.fX, pt1.fY, True)
        bPoint2Within = WithinArea(lArea, pt2.fX, pt2.fY, True)

        ' When both endpoints are inside, the segment is returned untouched.
        If bPoint1Within = True And bPoint2Within = True Then
            'the line is at least partially within the chart

            ClipLine = True
        Else

            ' The four corners go around the rectangle and p(4) repeats p(0). Looping i over 0..3
            ' therefore tests the four edges p(i)-p(i+1), including the closing one.
            p(0).fX = tySCale.fOriginX : p(0).fY = tySCale.fOriginY
            p(1).fX = tySCale.fOriginX : p(1).fY = tySCale.fOriginY + tySCale.fHeight
            p(2).fX = tySCale.fOriginX + tySCale.fWidth : p(2).fY = tySCale.fOriginY + tySCale.fHeight
            p(3).fX = tySCale.fOriginX + tySCale.fWidth : p(3).fY = tySCale.fOriginY
            p(4) = p(0)
            ' PInt1 and PInt2 start as the original endpoints. Only the first two edge
            ' intersections found are kept.
            PInt1 = pt1 : PInt2 = pt2

            For i = LBound(p) To UBound(p) - 1
                bInt = IntersectLines(pt1, pt2, p(i), p(i + 1), pint, bParallel)
                If bInt Then
                    'The lines intersect
                    If b1Int = False Then
                        PInt1 = pint
                        b1Int = True
                    ElseIf b2Int = False Then
                        PInt2 = pint
                        b2Int = True
                    End If
                Else
                    ' A segment parallel to an edge is axis aligned. A vertical one whose X lies
                    ' left or right of the rectangle, or a horizontal one whose Y lies above or
                    ' below it, cannot touch the area, so the function returns False at once.
                    If bParallel Then
                        'the lines dont intersect as they are parallel
                        If pt1.fX = pt2.fX Then
                            'check for on boundary
                            If pt1.fX < tySCale.fOriginX Or pt1.fX > (tySCale.fOriginX + tySCale.fWidth) Then
                                'out
                                Exit Function
                            End If
                        Else
                            'check for on boundary
                            If pt1.fY < tySCale.fOriginY Or pt1.fY > (tySCale.fOriginY + tySCale.fHeight) Then
                                Exit Function
                            End If
                        End If
                    End If

                End If
            Next i

            ' Two crossings replace both endpoints, and one crossing replaces whichever endpoint
            ' was outside. Example: area origin (0,0), width 100, height 50 and segment
            ' (50,25)-(150,25). The bottom and top edges are parallel but Y 25 is inside, the left
            ' edge is not reached, and the right edge gives (100,25), so pt2 becomes (100,25).
            If b1Int = True And b2Int = True Then
                'the line crosses throught the screen
                pt1 = PInt1 : pt2 = PInt2
            ElseIf b1Int = True Or b2Int = True Then
                'the line is going off somewhere
                If b1Int = True Then pint = PInt1 Else pint = PInt2
                If bPoint1Within = False Then
                    pt1 = pint
                Else
                    pt2 = pint
                End If
            End If

            'look if both lines still within
            If WithinArea(lArea, pt1.fX, pt1.fY, True) And WithinArea(lArea, pt2.fX, pt2.fY, True) Then
                ' The caller's ByRef coordinates change only on this path; on every False path
                ' they are left as passed in.
                fX1 = pt1.fX : fY1 = pt1.fY
                fX2 = pt2.fX : fY2 = pt2.fY
                ClipLine = True
            Else
                'the line is outside
                ClipLine = False
            End If

        End If

    End Function

    ''' <summary>
    ''' Tests whether segment p1-p2 meets segment p3-p4 and, if so, writes the meeting point to PI.
    ''' para is the cross product of the two directions; zero means parallel or collinear, which is
    ''' reported through bParallel with a False result and PI untouched. ua and ub are the fractions
    ''' along each segment. Example: p1 (0,0), p2 (10,0), p3 (5,-5), p4 (5,5) give para 100, ua 0.5
    ''' and ub 0.5, so PI is (5,0).
    ''' </summary>
    Private Function IntersectLines(ByRef p1 As tPoint, _
                                    ByRef p2 As tPoint, _
                                    ByRef p3 As tPoint, _
                                    ByRef p4 As tPoint, _
                                    ByRef PI As tPoint, _
                                    ByRef bParallel As Boolean) As Boolean

        Dim ua As Single, ub As Single
        Dim para As Single
        Dim oP0 As tPoint, oP1 As tPoint, oP2 As tPoint, oP3 As tPoint


        'check to make sure lines intersect
        para = (p4.fY - p3.fY) * (p2.fX - p1.fX) - _
               (p4.fX - p3.fX) * (p2.fY - p1.fY)

        'if lines are parallel then no intersection
        If para = 0 Then bParallel = True : Exit Function
        ' ClipLine reuses one bParallel variable across all four edges, so it is cleared here
        ' rather than keeping a True from an earlier edge.
        bParallel = False

        'get the u and v points
        ua = ((p4.fX - p3.fX) * (p1.fY - p3.fY) - _
              (p4.fY - p3.fY) * (p1.fX - p3.fX)) / para
        ub = ((p2.fX - p1.fX) * (p1.fY - p3.fY) - _
              (p2.fY - p1.fY) * (p1.fX - p3.fX)) / para

        ' A value outside 0..1 means the infinite lines cross beyond an end of either segment.
        ' There is then no intersection, and the result stays False.
        If ua < 0 Or ua > 1 Or ub < 0 Or ub > 1 Then Exit Function

        'get the point of intersection
        PI.fX = p1.fX + ua * (p2.fX - p1.fX)
        PI.fY = p1.fY + ua * (p2.fY - p1.fY)

        IntersectLines = True

    End Function

    ''' <summary>
    ''' Returns the distance from (X,Y) to the infinite line through (x0,y0) and (x1,y1), using the
    ''' cross-product form divided by the segment length. When both vertices coincide there is no
    ''' line, so the plain distance to that point is returned instead, which also avoids dividing by
    ''' zero. Example: (0,0) against the line through (3,0) and (3,5) gives 15 / 5 = 3.
    ''' </summary>
    Private Function DistPointToLine( _
                ByVal X As Single, _
                ByVal Y As Single, _
                ByVal x0 As Single, _
                ByVal y0 As Single, _
                ByVal x1 As Single, _
                ByVal y1 As Single) As Single

        Dim fTmp1 As Double


        If x1 = x0 And y1 = y0 Then ' Two vertexes share the same coordinates.
            fTmp1 = Math.Abs(Math.Sqrt((x1 - X) * (x1 - X) + _
                                          (y1 - Y) * (y1 - Y)))
        Else
            fTmp1 = Math.Abs(((y0 - y1) * X + (x1 - x0) * Y + _
                              (x0 * y1 - x1 * y0)) / _
                              Math.Sqrt((x1 - x0) * (x1 - x0) + _
                              (y1 - y0) * (y1 - y0)))
        End If

        DistPointToLine = fTmp1

    End Function

    Private Sub MakeScreenScale(ByRef tyScale As AlbeTix.tScale)

        'This function simply converts the graph style scale into a
        'scale scuitable for PSet graphs i.e. lines and text etc.

        'The Y coordinate in device units now refers to the
        'top of the coordinate system.
        With tyScale
            ' Example: fOriginY 400 with fHeight -300 becomes fOriginY 100 with fHeight 300, the
            ' same band described from its top edge. A scale whose height is already zero or
            ' positive is left as it is.
            If .fHeight < 0 Then
                .fHeight = -.fHeight
                .fOriginY = .fOriginY - .fHeight
            End If
        End With

    End Sub

#End Region

#Region "Graph rendering functions"

    ''' <summary>
    ''' Graphs whose type is not in IsPersistentGraph are always valid. Persistent graphs are valid
    ''' only when their stored period type and compression match the chart's mnPeriodicity and
    ''' mnCompression. Example: a persistent graph whose properties say daily, on a chart now set to
    ''' weekly, returns False, and RefreshGraphs skips it.
    ''' </summary>
    Private Function IsPCValidGraph(ByVal oGraph As AlbeTix.IOTGraph) As Boolean

        Dim nPeriodTypeOfGraph As AlbeTix.enuPeriodicity
        Dim nCompressionOfGraph As Short

        If IsPersistentGraph(oGraph.Type) = False Then
            Return True
        End If

        nPeriodTypeOfGraph = CType(oGraph.GetProperties(modPropertyIDs.mnPOSTPeriodType), AlbeTix.enuPeriodicity)
        nCompressionOfGraph = CShort(oGraph.GetProperties(modPropertyIDs.mnPOSTTimeFrameCompression))

        IsPCValidGraph = nPeriodTypeOfGraph = mnPeriodicity And
                         nCompressionOfGraph = mnCompression

    End Function


    ''' <summary>
    ''' Selects the graph types whose period type and compression properties IsPCValidGraph reads.
    ''' Every other type passes that check unconditionally.
    ''' </summary>
    Private Function IsPersistentGraph(ByVal nType As AlbeTix.enuGraphType) As Boolean
        IsPersistentGraph = nType = AlbeTix.enuGraphType.enuArmsIndex Or _
                            nType = AlbeTix.enuGraphType.enuMovAvgGraph Or _
                            nType = AlbeTix.enuGraphType.enuBusinessDayGraph Or _
                            nType = AlbeTix.enuGraphType.enuLineandDotGraph Or _
                            nType = AlbeTix.enuGraphType.enuMetastockGraph Or _
                            nType = AlbeTix.enuGraphType.enuRelativeStrengthGraph Or _
                            nType = AlbeTix.enuGraphType.enuPNFGraph Or _
                            nType = AlbeTix.enuGraphType.enuLineGraph Or _
                            nType = AlbeTix.enuGraphType.enuGraphTypeFibonacciRetracement Or _
                            nType = AlbeTix.enuGraphType.enuGraphIndicator Or _
                            nType = AlbeTix.enuGraphType.enuaccumulateGraph Or _
                            nType = AlbeTix.enuGraphType.enudifferenceGraph Or _
                            nType = AlbeTix.enuGraphType.enuratioGraph

    End Function

    Private Function IsAlertType(ByVal nType As AlbeTix.enuGraphType) As Boolean

        ' True only for the stop, pattern, trade plan, system and signal system indicator graph
        ' types.
        IsAlertType = nType = AlbeTix.enuGraphType.enuStopIndicator Or _
                      nType = AlbeTix.enuGraphType.enuPatternIndicator Or _
                      nType = AlbeTix.enuGraphType.enuTradePlanIndicator Or _
                      nType = AlbeTix.enuGraphType.enuSystemIndicator Or _
                      nType = AlbeTix.enuGraphType.enuSignalSystemIndicator

    End Function

    ''' <summary>
    ''' Asks the user whether all graphs in the area may be deleted before another indicator or
    ''' system is added. Yes deletes them and returns True. No returns False, and so does a caught
    ''' exception, since the result is then never set.
    ''' </summary>
    Public Function ProcessAddPlotWhenGraphExists(ByVal nChartArea As enuChartArea) As Boolean
        Dim MsgRet As MsgBoxResult
        Dim sNativeInfo As String = String.Empty

        Try
            MsgRet = MsgBox("There is Graph in the chart area that you are adding another Indicator/System." & ControlChars.CrLf & _
                    "This action requires delete all graphs currently in the chart area." & ControlChars.CrLf & _
                    "Do you want to continue?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Delete all graphs in chart area.")

            If MsgRet = MsgBoxResult.Yes Then
                ' The chart area value is converted to a chart zone by its number, so the two
                ' enumerations must agree on the value for each area.
                Call DeleteAllGraphsInArea(CType(nChartArea, AlbeTix.enuPCDChartZone))
                ProcessAddPlotWhenGraphExists = True
            Else
                ProcessAddPlotWhenGraphExists = False
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Acts only on a template that is not yet custom; a custom template is left alone and later
    ''' edits go straight into it. For a non-custom template, the result is decided by asking the
    ''' user when the manager's behaviour is EditChartAsk, and by the manager's setting alone
    ''' otherwise.
    ''' </summary>
    Public Sub SwitchToCustomIfApplicable()
        Dim bShouldEdit As Boolean
        Dim sNativeInfo As String = String.Empty

        Try

            'If not a custom template, edit gets its attitude from global template mgr
            'settings of how to handle edit of chart. We will go by them if not custom.
            'If custom (and is a one time thing) we just always modify it w/o asking anything
            If Not moTemplate.Custom Then
                If goChartTemplateMgr.EditChartBehaviour = CChartTemplateMgr.enuEditChart.EditChartAsk Then
                    Dim mbRetVal As MsgBoxResult
                    mbRetVal = MsgBox("Do you want to update the template?", 36, "Update template, or create custom template")
                    Call goOTProcessCallback.PreventShadows(True)
                    ' Answering No to the update question is what selects a custom copy; Yes
                    ' leaves moTemplate in place.
                    bShouldEdit = (mbRetVal = Windows.Forms.DialogResult.No)
                Else
                    ' Without asking, a custom copy is made only when the behaviour is
                    ' EditChartCreateCustomTemplate.
                    bShouldEdit = goChartTemplateMgr.EditChartBehaviour = CChartTemplateMgr.enuEditChart.EditChartCreateCustomTemplate
                End If

                If bShouldEdit Then
                    ' moTemplate is replaced by the Clone result before SetToCustom runs, so
                    ' SetToCustom acts on the new object, not on the template moTemplate held
                    ' before.
                    moTemplate = moTemplate.Clone
                    moTemplate.SetToCustom()
                End If
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Builds a pipe-delimited ID for a chart area: "|PRICE|" and "|VOLUME|" for those two areas,
    ''' and otherwise "|AREA" plus the numeric enum value. Example: an area with value 5 gives
    ''' "|AREA5|". The closing pipe keeps one ID from being found inside another, so "|AREA1|" is
    ''' not contained in "|AREA12|".
    ''' </summary>
    Private Function AreaIDString(ByVal nArea As enuChartArea) As String

        Dim sStr As String

        Select Case nArea
            Case enuChartArea.enuChartAreaPrice
                sStr = "|PRICE|"
            Case enuChartArea.enuChartAreaVolume
                sStr = "|VOLUME|"
            ' The price scale area gets the same numbered form as the Case Else branch.
            Case enuChartArea.enuChartAreaPriceScale
                sStr = "|AREA" & CInt(nArea) & "|"
            Case Else
                sStr = "|AREA" & CInt(nArea) & "|"
        End Select

        AreaIDString = sStr

    End Function


    ''' <summary>
    ''' Refreshes each graph in mcolGraphs that matches the chart's current periodicity and
    ''' compression; the others are not refreshed. The screen scale for the graph's area is computed
    ''' on each pass before Refresh is called.
    ''' </summary>
    Private Sub RefreshGraphs()

        Dim oGraph As AlbeTix.IOTGraph
        Dim tySCale As AlbeTix.tScale

        For Each oGraph In mcolGraphs
            If IsPCValidGraph(oGraph) Then
                tySCale = matScales(oGraph.GraphScale).tDevScale
                MakeScreenScale(tySCale)
                oGraph.Refresh()
            End If
        Next oGraph

    End Sub

    ''' <summary>
    ''' Returns the caption for the chart's lock button. In game mode there are two captions: the
    ''' game symbol one for enuLockSymbol and the plain symbol one for any other lock type.
    ''' Otherwise the caption follows mnLockType, and unlisted lock types fall back to the symbol
    ''' caption. Each case passes a short and a long caption, with bShortButtons as the selector.
    ''' </summary>
    Private Function LockSymbolText(ByVal bShortButtons As Boolean) As String

        Dim sRetText As String

        If goGlobals.Mode = enuMode.enuModeGame Then
            If mnLockType = AlbeTix.enuLockType.enuLockSymbol Then
                sRetText = TIIf(bShortButtons, TL("G Sym"), TL("Game Symbol"))
            Else
                sRetText = TIIf(bShortButtons, TL("Sym"), TL("Symbol"))
            End If
        Else
            Select Case mnLockType
                Case AlbeTix.enuLockType.enuLockSymbol
                    sRetText = TIIf(bShortButtons, TL("Sym"), TL("Symbol"))
                Case AlbeTix.enuLockType.enuLockSymbolEx
                    ' enuLockSymbolEx shows the chart's actual symbol text, which ignores
                    ' bShortButtons and is not passed through TL.
                    sRetText = mtSymbolInfo.sSymbol
                Case AlbeTix.enuLockType.enuLockSector
                    sRetText = TIIf(bShortButtons, TL("Sect"), TL("Sector"))
                Case AlbeTix.enuLockType.enuLockGroup
                    sRetText = TIIf(bShortButtons, TL("Grp"), TL("Group"))
                Case AlbeTix.enuLockType.enuLockSubGroup
                    sRetText = TIIf(bShortButtons, TL("SubGrp"), TL("Subgroup"))
                Case Else
                    sRetText = TIIf(bShortButtons, TL("Sym"), TL("Symbol"))
            End Select
        End If

        LockSymbolText = sRetText

    End Function

#End Region

End Class
