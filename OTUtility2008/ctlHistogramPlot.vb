' Draws a bar chart of one or two Single arrays on a white control surface or, in range mode,
' floating bars between a minimum array and a maximum array. Initialize stores the data, captions
' and display flags in fields. Nothing is drawn until the Paint handler calls CurvePlot, which
' rebuilds the whole picture from those fields each time. CurvePlot gets a rounded y scale from
' DetermineScale, then draws the grid, axis labels and captions before the bars. Element 0 of
' every data array is skipped; mnNumX holds the last index plotted, and the bar routines may lower
' it to fit a shorter array.
Option Strict On
Option Explicit On
Imports AlbeTix
<Global.System.Runtime.InteropServices.Guid("CE80AB95-F9D3-48F3-82D8-E9B57FAA4C61")> _
Public Class ctlHistogramPlot
    Inherits AlbeTix.ctlBase

    'Plot constants
    Const mnXLeft As Integer = 50
    Const mnXRight As Integer = 50
    Const mnYTop As Integer = 10
    Const mnYBottom As Integer = 30
    ''' <summary>
    ''' Count of y-axis label positions including both ends; XAxisLabels also uses it to label only
    ''' every fifth bar when there are many bars.
    ''' </summary>
    Const mnGridY As Integer = 5
    ''' <summary>
    ''' Also the multiple that DetermineScale rounds the y maximum up to, so each of the grid's four
    ''' bands spans an even quarter of the scale.
    ''' </summary>
    Const mnStep As Integer = 4 'number of vertical ruling lines

    ''' <summary>
    ''' Chooses green (True) or red (False) for the first series bars, for range bars and for the
    ''' first series legend dashes.
    ''' </summary>
    Private mbShowlong As Boolean
    Private msYAxisCaption As String
    Private msYAxisCaption2 As String
    Private mbTwoYAxes As Boolean
    Private msXAxisCaption As String
    ''' <summary>
    ''' Floor for the first y scale: DetermineScale never returns less than this value, since it
    ''' only raises the maximum and then rounds it up.
    ''' </summary>
    Private mfMaxScale As Single
    Private mfMaxScale2 As Single
    ''' <summary>
    ''' Last data index drawn; bars run from index 1 to mnNumX, so an array of length 11 gives 10
    ''' bars.
    ''' </summary>
    Private mnNumX As Integer
    Private mafValues() As Single
    ''' <summary>
    ''' Second series, or the upper ends of the bars in range mode.
    ''' </summary>
    Private mafValues2() As Single
    ''' <summary>
    ''' While set, Paint draws nothing, so a repaint does not see a half-updated set of fields.
    ''' </summary>
    Private mbInitializing As Boolean
    ''' <summary>
    ''' When set, XAxisLabels subtracts 2 from each label, so bar 1 reads DC and bar 2 reads 0.
    ''' </summary>
    Private mbBin As Boolean 'is the data binned or gapped?
    ''' <summary>
    ''' 1 and 2 select word labels on the x axis; any other value gives numeric labels.
    ''' </summary>
    Private mnType As Integer 'graph type
    Private mbPerCent As Boolean
    Private mbPercent2 As Boolean
    ''' <summary>
    ''' Range mode draws floating bars between mafValues and mafValues2 and drops the right-hand
    ''' axis labels and caption.
    ''' </summary>
    Private mbRange As Boolean

    ''' <summary>
    ''' Empty override of the base class hook.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
    End Sub

    ''' <summary>
    ''' The integer maximum is widened to Single. This overload leaves the second-axis fields as
    ''' an earlier call set them and turns range mode off.
    ''' </summary>
    Public Sub Initialize(ByVal sYCaption As String, ByVal sXCaption As String, ByVal afValues() As Single, ByVal bLong As Boolean, ByVal bBin As Boolean, ByVal nType As Integer, ByVal bPerCent As Boolean, ByVal fMaxScale As Integer)
        Dim sSource As String = String.Empty
        Try

            mbInitializing = True
            mbTwoYAxes = False
            mbRange = False
            msYAxisCaption = sYCaption
            msXAxisCaption = sXCaption
            mbShowlong = bLong
            mbBin = bBin
            mnType = nType
            mbPerCent = bPerCent
            mfMaxScale = fMaxScale

            ' A null array becomes an empty one with mnNumX 0, so CurvePlot clears the surface and
            ' stops before drawing any grid.
            If afValues Is Nothing Then
                ReDim mafValues(-1)
                mnNumX = 0
            Else
                mafValues = afValues
                ' Length minus one because element 0 is not plotted; a two-element array yields
                ' mnNumX 1, which gets axes but no bars, because the bar routines need at least
                ' two.
                mnNumX = afValues.Length - 1
            End If
            ' Initialize does not invalidate the control, so the new data appears on the next
            ' repaint.
            mbInitializing = False

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' Two-series overload: the second array is drawn either as thin black outline bars against its
    ''' own right-hand scale or, with bRange set, as the tops of range bars.
    ''' </summary>
    Public Sub Initialize(ByVal sYCaption1 As String, ByVal sYCaption2 As String, ByVal sXCaption As String, ByVal afValues1() As Single, ByVal afValues2() As Single, ByVal bLong As Boolean, ByVal bBin As Boolean, ByVal nType As Integer, ByVal bPerCent As Boolean, ByVal bPercent2 As Boolean, ByVal fMaxScale As Single, ByVal fMaxScale2 As Single, ByVal bRange As Boolean)
        Dim sSource As String = String.Empty
        Try

            mbInitializing = True
            mbTwoYAxes = True
            msYAxisCaption = sYCaption1
            msYAxisCaption2 = sYCaption2
            msXAxisCaption = sXCaption
            mbShowlong = bLong
            mbBin = bBin
            mnType = nType
            mbPerCent = bPerCent
            mbPercent2 = bPercent2
            mfMaxScale = fMaxScale
            mfMaxScale2 = fMaxScale2
            mbRange = bRange

            If afValues1 Is Nothing Then
                ReDim mafValues(-1)
                mnNumX = 0
            Else
                mafValues = afValues1
                ' mafValues2 is replaced only when afValues1 is present; with a null first array,
                ' the previous second array stays.
                mafValues2 = afValues2
                mnNumX = afValues1.Length - 1
            End If
            mbInitializing = False

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, False)
        End Try
    End Sub


    ''' <summary>
    ''' Each paint rebuilds the whole plot from the fields; nothing is kept between paints.
    ''' </summary>
    Private Sub ctlFitnessCurve_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint

        Dim sSource As String = String.Empty
        Try

            If Not mbInitializing Then
                CurvePlot(e.Graphics)
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, True)
        End Try
    End Sub

    Private Sub CurvePlot(ByVal oGraphics As Graphics)

        Dim oPen As Pen = New Pen(Color.Black)
        Dim oBrush As Brush = New SolidBrush(Color.Black)
        Dim oFont As Font = New Font("Arial", 8)
        Dim oStringFormat As StringFormat = New StringFormat(StringFormatFlags.DirectionVertical)
        Dim oSize As System.Drawing.SizeF
        oSize = New System.Drawing.SizeF
        Dim fYScale As Single
        Dim fYScale2 As Single
        Dim nY0 As Integer 'where is zero on the graph, valid range = (gmiYtop, gmiyTop + gmiGridY)
        Dim nX0 As Integer 'also has to be at least gmiXLeft or probably axis won't draw

        ' Pixel row of the plot's bottom edge, where value 0 sits, and pixel column of its right
        ' edge; for example, Height 230 gives row 200.
        nY0 = Height - mnYBottom
        nX0 = Width - mnXLeft
        ' Drawn in a larger font beside each y caption as a colour key for its series.
        Dim sDashes As String = "-----       "

        oGraphics.Clear(Color.White)
        fYScale = DetermineScale(mafValues, False)

        ' The scale is exactly zero only when the largest value and the floor both round to 0,
        ' which leaves a blank white surface.
        If fYScale = 0 Then
            oPen.Dispose()
            oBrush.Dispose()
            oFont.Dispose()
            oStringFormat.Dispose()
            Exit Sub
        End If

        If mbTwoYAxes Then fYScale2 = DetermineScale(mafValues2, True)

        ' A negative scale, possible when every value and the floor are negative, also skips
        ' drawing.
        If mnNumX > 0 And fYScale > 0 Then

            ' Passes the top-left, top-right and bottom-left corners of the plot; DrawGrid rules
            ' the box from these.
            DrawGrid(oGraphics, oPen, New Point(mnXLeft, mnYTop), New Point(nX0, mnYTop), New Point(mnXLeft, nY0))
            ' Labels start 8 pixels left of the plot so the text sits near the middle of each bar;
            ' mnNumX + 1 labels gives one label per bar.
            XAxisLabels(oGraphics, New Point(mnXLeft - 8, nY0), New Point(nX0 - 8, nY0), 0, mnNumX, mnNumX + 1)
            ' The top label is the scale, and the labels step down toward zero; for example, scale
            ' 16 gives 16, 12, 8 and 4, with no label at the bottom edge.
            YAxisLabels(oGraphics, New Point(18, 4), New Point(18, nY0 - 6), fYScale, 0, mnGridY)
            If mbTwoYAxes And Not mbRange Then YAxisLabels(oGraphics, New Point(nX0 + 2, 4), New Point(nX0 + 2, nY0 - 6), fYScale2, 0, mnGridY, True)

            oSize = oGraphics.MeasureString(msXAxisCaption, oFont)
            ' The x caption is centred between the plot margins and lifted 1.2 text heights from
            ' the bottom.
            oGraphics.DrawString(msXAxisCaption, oFont, oBrush, CType((mnXLeft + nX0) / 2 - oSize.Width / 2, Single), CType(Height - oSize.Height * 1.2, Single))
            oSize = oGraphics.MeasureString(msYAxisCaption, oFont)
            ' Y captions are drawn vertically and centred on row 100, whatever the control's
            ' height.
            oGraphics.DrawString(msYAxisCaption, oFont, oBrush, 4, 100 - oSize.Width / 2, oStringFormat)

            If mbTwoYAxes And Not mbRange Then

                'write both yaxis captions
                oSize = oGraphics.MeasureString(msYAxisCaption2, oFont)
                oGraphics.DrawString(msYAxisCaption2, oFont, oBrush, nX0 + 35, 100 - oSize.Width / 2, oStringFormat)

                ' Switches to a 12-point font for the dash keys; each key's vertical start comes
                ' from measuring the dashes plus the caption in this font.
                oFont.Dispose()
                oFont = New Font("Arial", 12)
                oSize = oGraphics.MeasureString(sDashes + msYAxisCaption2, oFont)
                oGraphics.DrawString(sDashes, oFont, oBrush, nX0 + 34, 100 - oSize.Width / 2, oStringFormat)

                oBrush.Dispose()
                ' The key colour matches the first series bars, while the black key above matches
                ' the second series outlines.
                oBrush = New SolidBrush(CType(IIf(mbShowlong, Color.Green, Color.Red), Color))
                oSize = oGraphics.MeasureString(sDashes + msYAxisCaption, oFont)
                oGraphics.DrawString(sDashes, oFont, oBrush, 3, 100 - oSize.Width / 2, oStringFormat)

            End If

            If mbRange Then
                DrawRange(oGraphics, mafValues, mafValues2, fYScale)
            Else
                DrawHistogram(oGraphics, mafValues, fYScale, False)
            End If

            ' The second series needs a nonzero scale, since DrawHistogram divides by it.
            If mbTwoYAxes And Not mbRange And fYScale2 <> 0 Then
                ' Keeping the first series' count means the grid, labels and first series of the
                ' next paint still cover the full first array.
                Dim nNumX As Integer = mnNumX
                DrawHistogram(oGraphics, mafValues2, fYScale2, True)
                mnNumX = nNumX
            End If

        End If

        oPen.Dispose()
        oBrush.Dispose()
        oFont.Dispose()
        oStringFormat.Dispose()
    End Sub

    ''' <summary>
    ''' Draws one bar per index from 1 to mnNumX, with its height in proportion to the value against
    ''' fScale; the first series is filled and coloured, and the second is drawn on top as 1-pixel
    ''' black outlines.
    ''' </summary>
    Private Sub DrawHistogram(ByVal oGraphics As Graphics, ByVal afData() As Single, ByVal fScale As Single, ByVal bSecondAxis As Boolean)

        If afData Is Nothing Then
            Exit Sub
        End If

        ' This writes the field, not a local; CurvePlot restores it after drawing the second
        ' series.
        If afData.Length <= mnNumX Then
            mnNumX = afData.Length - 1
        End If

        ' At least two bars are needed; with mnNumX 1, nothing is drawn.
        If mnNumX <= 1 Then
            Exit Sub
        End If

        ' Pixels per bar slot and pixels per y unit; for example, Width 500 with 10 bars gives 40
        ' per slot, and Height 230 with scale 16 gives 190 / 16 = 11.875 per unit.
        Dim dXStep As Double = CType((Width - mnXLeft - mnXRight) / (mnNumX - 0), Double)
        Dim dYStep As Double = CType((Height - mnYBottom - mnYTop) / (fScale - 0), Double)
        ' Bars fill a third of their slot; the second series uses 1 pixel, so it shows as a thin
        ' line over the first.
        Dim fWidthFactor As Single = CType(dXStep / 3, Single)
        Dim nPoint As Integer
        Dim ofillBrush As SolidBrush
        Dim oColor As System.Drawing.Color
        Dim oPen As Pen
        Dim arc(mnNumX - 1) As System.Drawing.RectangleF

        If bSecondAxis Then
            fWidthFactor = 1
        End If

        For nPoint = 1 To mnNumX
            ' Each bar is centred in its slot: bar 1 of the example above gets X = CInt(0.5 * 40 +
            ' 50 - 6.67) = 63.
            arc(nPoint - 1).X = CInt((nPoint - 0.5) * dXStep + mnXLeft - fWidthFactor / 2)
            ' Top of the bar: a value of 8 at 11.875 pixels per unit gives 230 - 30 - 95 = 105,
            ' and the height below it becomes 95.
            arc(nPoint - 1).Y = CInt(Height - mnYBottom - ((afData(nPoint) - 0) * dYStep))
            arc(nPoint - 1).Width = CType(fWidthFactor, Single)
            arc(nPoint - 1).Height = CInt(Height - mnYBottom - arc(nPoint - 1).Y)
        Next

        If bSecondAxis Then
            oColor = Color.Black
        Else
            oColor = CType(IIf(mbShowlong, Color.Green, Color.Red), Color)
        End If

        ' The outline pen is 1 pixel wide when there are more than mnYTop (10) bars, otherwise 2.
        oPen = New Pen(oColor, CType(IIf(mnNumX > mnYTop, 1, 2), Single))
        oGraphics.DrawRectangles(oPen, arc)
        oPen.Dispose()

        'don't fill white columns
        If Not bSecondAxis Then
            ofillBrush = New SolidBrush(oColor)
            oGraphics.FillRectangles(ofillBrush, arc)
            ofillBrush.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' Draws floating bars from afDataMin up to afDataMax at each index, all filled in the first
    ''' series colour and scaled by the scale CurvePlot derived from the first array.
    ''' </summary>
    Private Sub DrawRange(ByVal oGraphics As Graphics, ByVal afDataMin() As Single, ByVal afDataMax() As Single, ByVal fScale As Single)
        If afDataMin Is Nothing Then
            Exit Sub
        End If

        If afDataMax Is Nothing Then
            Exit Sub
        End If

        ' mnNumX shrinks to fit the shorter of both arrays, so neither index runs past its end.
        If afDataMin.Length <= mnNumX Then
            mnNumX = afDataMin.Length - 1
        End If

        If afDataMax.Length <= mnNumX Then
            mnNumX = afDataMax.Length - 1
        End If

        If mnNumX <= 1 Then
            Exit Sub
        End If

        Dim dXStep As Double = CType((Width - mnXLeft - mnXRight) / (mnNumX - 0), Double)
        Dim dYStep As Double = CType((Height - mnYBottom - mnYTop) / (fScale - 0), Double)
        Dim fWidthFactor As Single = CType(dXStep / 3, Single)
        Dim nPoint As Integer
        Dim ofillBrush As SolidBrush
        Dim oColor As System.Drawing.Color
        Dim oPen As Pen
        Dim arc(mnNumX - 1) As System.Drawing.RectangleF

        For nPoint = 1 To mnNumX
            arc(nPoint - 1).X = CInt((nPoint - 0.5) * dXStep + mnXLeft - fWidthFactor / 2)
            arc(nPoint - 1).Y = CInt(Height - mnYBottom - ((afDataMax(nPoint) - 0) * dYStep))
            arc(nPoint - 1).Width = CType(fWidthFactor, Single)
            ' Bar height is the max-minus-min difference in pixels, hanging down from the max
            ' value's row.
            arc(nPoint - 1).Height = CInt((afDataMax(nPoint) - afDataMin(nPoint)) * dYStep)
        Next

        oColor = CType(IIf(mbShowlong, Color.Green, Color.Red), Color)


        oPen = New Pen(oColor, CType(IIf(mnNumX > mnYTop, 1, 2), Single))
        oGraphics.DrawRectangles(oPen, arc)
        oPen.Dispose()

        ofillBrush = New SolidBrush(oColor)
        oGraphics.FillRectangles(ofillBrush, arc)
        ofillBrush.Dispose()


    End Sub

    ''' <summary>
    ''' Takes the larger of the stored floor and the biggest value from index 1 upward, then rounds
    ''' it up to a multiple of 4, or of 0.04 below 1; for example, 13.2 gives 16.
    ''' </summary>
    Private Function DetermineScale(ByVal afValues() As Single, ByVal bSecondAxis As Boolean) As Single
        'given a set of data, what should be the size of the y axis?

        Dim fMaxValue As Single

        fMaxValue = CType(IIf(bSecondAxis, mfMaxScale2, mfMaxScale), Single)

        'check for maximum value
        If Not (afValues Is Nothing) Then
            Dim i As Integer
            For i = 1 To UBound(afValues)
                If afValues(i) > fMaxValue Then
                    fMaxValue = CType(afValues(i), Single)
                End If
            Next i
        End If

        If fMaxValue < 1 Then
            ' For 0.37: 37 / 4 = 9.25, ceiling 10, times 4 / 100 = 0.4.
            Return CType(Math.Ceiling(fMaxValue * 100 / mnStep) * mnStep / 100, Single)
        Else
            Return CType(Math.Ceiling(fMaxValue / mnStep) * mnStep, Single)
        End If

    End Function

    ''' <summary>
    ''' Spreads nLabels values from fValue0 at oP1 to fValue1 at oP2, but draws only the first
    ''' nLabels - 1, so the oP2 end stays unlabelled.
    ''' </summary>
    Private Sub YAxisLabels(ByVal oGraphics As Graphics, ByVal oP1 As Point, ByVal oP2 As Point, ByVal fValue0 As Single, ByVal fValue1 As Single, ByVal nLabels As Integer, Optional ByVal bSecondAxis As Boolean = False)

        'writes values along the y axis, nLabels includes the origin
        'draws label 0 at world point 0

        Dim fYDelta As Single
        Dim fYValue As Single
        Dim nPoint As Integer
        Dim nYOffset As Integer
        Dim nYRange As Integer
        Dim oBrush As Brush = New SolidBrush(Color.Black)
        Dim oFont As Font = New Font("Arial", 8)


        nYOffset = 0 'length of Y axis is calc by comparing the original value
        fYValue = 0.0#
        Dim oPoint As Point = oP1

        fYDelta = fValue1 - fValue0
        nYRange = oP2.Y - oP1.Y

        Dim sLabel As String = ""

        ' Adds " %" when the matching axis was set to percent.
        If CType(IIf(bSecondAxis, mbPercent2, mbPerCent), Boolean) Then sLabel = " %"

        oGraphics.DrawString(fValue0.ToString & sLabel, oFont, oBrush, oP1.X, oP1.Y)

        ' With CurvePlot's call (nLabels 5, pixel range 190), offsets come out as 48, 95 and 142,
        ' since conversion to Integer rounds halves to even.
        For nPoint = 1 To nLabels - 2
            'axis length is calc incorrectly if we multiply nYRange first.  The
            'correct value appears to be 1 less than it should be.  The error
            'accumulates as i increases.
            nYOffset = CType(nPoint * nYRange / (nLabels - 1), Integer)

            'calc world value for this point
            oPoint.Y = oP1.Y + nYOffset
            ' The value uses the same fraction as the offset; for example, 16 + (0 - 16) * 1 / 4 =
            ' 12.
            fYValue = fValue0 + fYDelta * nPoint / (nLabels - 1)

            oGraphics.DrawString(fYValue.ToString & sLabel, oFont, oBrush, oPoint.X, oPoint.Y)
        Next nPoint

        oBrush.Dispose()
        oFont.Dispose()

    End Sub

    ''' <summary>
    ''' Puts one label under each bar's centre; with fValue0 0 and fValue1 equal to nLabels - 1, as
    ''' CurvePlot passes, position n reads n.
    ''' </summary>
    Private Sub XAxisLabels(ByVal oGraphics As Graphics, ByVal oP1 As Point, ByVal oP2 As Point, ByVal fValue0 As Single, ByVal fValue1 As Single, ByVal nLabels As Integer)
        'writes values along the x axis, nLabels includes the origin
        'draws label 0 at world point 0

        Dim fXDelta As Single
        Dim fXValue As Single
        Dim nPoint As Integer
        Dim nXOffset As Integer
        Dim nXRange As Integer
        Dim nHalfway As Integer
        Dim oBrush As Brush = New SolidBrush(Color.Black)
        Dim ofont As Font = New Font("Arial", 8)
        Dim sLabel As String

        nXOffset = 0 'length of X axis is calc by comparing the original value
        fXValue = 0.0#
        Dim oPoint As Point = oP1


        fXDelta = fValue1 - fValue0
        nXRange = oP2.X - oP1.X
        ' Half a bin in pixels; subtracting it moves each label from the bin's right edge to its
        ' middle, for example 20 pixels for 400 pixels and 10 bins.
        nHalfway = CType(nXRange / (nLabels - 1) / 2, Integer)  'the point is in the middle of the bin range

        For nPoint = 1 To nLabels - 1
            'axis length is calc incorrectly if we multiply nYRange first.  The
            'correct value appears to be 1 less than it should be.  The error
            'accumulates as i increases.
            nXOffset = CType(nPoint * nXRange / (nLabels - 1), Integer) - nHalfway

            'calc world value for this point
            oPoint.X = oP1.X + nXOffset
            fXValue = fValue0 + fXDelta * nPoint / (nLabels - 1)

            If mbBin Then fXValue = fXValue - 2 'remove offset for bin data

            ' With binned data, bar 1 gives -1, which shows as DC.
            sLabel = CType(IIf(fXValue = -1, "DC", fXValue.ToString), String)

            ' Word labels replace the numeric text and are nudged left by a fraction of half a
            ' bin.
            If mnType = 1 Then 'pass/fail histogram
                If sLabel = "0" Then sLabel = "False"
                If sLabel = "1" Then sLabel = "True"
                oGraphics.DrawString(sLabel, ofont, oBrush, CType(oPoint.X - nHalfway / 10, Integer), oPoint.Y)
            ElseIf mnType = 2 Then 'long/short signal overlap
                If sLabel = "0" Then sLabel = "No Signal"
                If sLabel = "1" Then sLabel = "Long"
                If sLabel = "2" Then sLabel = "Short"
                oGraphics.DrawString(sLabel, ofont, oBrush, CType(oPoint.X - nHalfway / 5, Integer), oPoint.Y)
            Else
                ' With fewer than mnYBottom (30) labels, every bar is labelled; otherwise only
                ' multiples of mnGridY (5) are, because IEEERemainder is zero only for those.
                If nLabels < mnYBottom OrElse CType(Math.IEEERemainder(nPoint, mnGridY), Integer) = 0 Then
                    oGraphics.DrawString(sLabel, ofont, oBrush, oPoint.X, oPoint.Y)
                End If
            End If
        Next nPoint

        oBrush.Dispose()
        ofont.Dispose()

    End Sub

    Private Sub DrawGrid(ByVal oGraphics As Graphics, ByVal oPen As Pen, ByVal oP1 As Point, ByVal oP2 As Point, ByVal oP3 As Point)
        'draws the vertical lines of the grid.  2 extra vertical lines
        'are drawn at the start and end of the grid to look like a box.

        Dim nPoint As Integer
        Dim nXOffset As Integer = 0
        Dim nYOffset As Integer = 0
        Dim nXRange As Integer
        Dim nYRange As Integer
        Dim oPointA As Point
        Dim oPointB As Point

        oPointA = oP1
        oPointB = oP2
        ' With CurvePlot's points, nXRange is 0, so each pass below moves the whole top line down
        ' a quarter of the plot height, giving horizontal rulings; the fourth lies on the bottom
        ' edge.
        nXRange = oP3.X - oP1.X
        nYRange = oP3.Y - oP1.Y

        'draw bottom line
        oGraphics.DrawLine(oPen, oPointA, oPointB)

        For nPoint = 1 To mnStep
            'The correct value appears to be 1 less than it should be.  The error
            'accumulates as l_point increases.
            nXOffset = CType(nPoint * nXRange / mnStep, Integer)
            nYOffset = CType(nPoint * nYRange / mnStep, Integer)
            oPointA.X = oP1.X + nXOffset
            oPointA.Y = oP1.Y + nYOffset
            oPointB.X = oP2.X + nXOffset
            oPointB.Y = oP2.Y + nYOffset
            oGraphics.DrawLine(oPen, oPointA, oPointB)
        Next nPoint

        ' Closes the box with a vertical line at the left edge and, shifted by the plot width, one
        ' at the right edge.
        oPointA = oP1
        oPointB = oP3
        nXRange = oP2.X - oP1.X
        'draw end lines
        oGraphics.DrawLine(oPen, oPointA, oPointB)
        oPointA.X = oPointA.X + nXRange
        oPointB.X = oPointB.X + nXRange
        oGraphics.DrawLine(oPen, oPointA, oPointB)

    End Sub
End Class
