' Renders a chart's price bars, volume, trading signals and overlays into graphics buffers on
' moPicture, then draws those buffers to the picture. DrawChart reads the record arrays from moDP
' and calls SetDirty when the newest bar falls outside the stored price and volume range or its
' date changes. It then calls DrawChartIntoBuffers, which rebuilds the back, bar and volume
' buffers through CalculateChartScale and CalculateAreas only while mbDirty or mbDirtyScale is
' set, and redraws the live layers on every pass. DrawChart then draws only the visible slice of
' the bar, volume and signal buffers. The signal routines place their glyphs in the box from
' CalculateSignalArea and report line and vertex counts through ByRef arguments whose values
' depend on moPicture.API.
Option Strict Off
Option Explicit On
Imports System.Math
Imports ADODB
Imports stdole
Imports AlbeTix
Imports OTUtility2008
Imports OTProcess2008
Imports OTPatternEngine2008.CConstants
Imports OTVotingEngine2008
Imports OTIndicators2008.CConstants
Imports OTTextBox2008
Imports OTVBA2008


Partial Public Class CChart
    Implements INSChart, IOTGraph, IOTDataNotify, IOTAnalyzeNotify, IOTPicture, IOTGraphManager, IOTGraphNotify, IDisposable

    ''' <summary>
    ''' Draws every glyph that one packed signal word calls for: a pending marker, a planned-order
    ''' mark, the main entry or reversal arrow and a separate exit mark. The totals come back in
    ''' lNumLines and lNumVertices. Each helper zeroes its own counters, so the sums are built from
    ''' the lShort* locals.
    ''' </summary>
    Private Sub DrawSig(ByVal lSig As Integer, ByVal bPendingSignals As Boolean, ByRef fX As Single, ByRef fY As Single, ByVal bDrawReinforceSig As Boolean, ByRef lNumLines As Integer, ByRef lNumVertices As Integer)

        Dim lPendingSignal As Integer
        Dim lExitSignal As Integer
        Dim lEntrySignal As Integer
        Dim lShortVertices As Integer
        Dim lShortLines As Integer


        ' check signal
        If lSig = enuSignals.enuNoSignal Then
            ' This return comes before the counters are zeroed, so for enuNoSignal the caller's
            ' lNumLines and lNumVertices keep whatever values they already held.
            Exit Sub
        End If

        ' zero counters
        lNumLines = 0
        lNumVertices = 0

        ' pending signals
        lPendingSignal = modSignals.GetThePendingSignalType(lSig)
        If bPendingSignals And (lPendingSignal <> enuPendingSigs.enuNoPendingSignal) Then
            Me.DrawPendingSignal(lSig, fX, fY, lShortLines, lShortVertices)
            ' lSig is ByVal, so clearing the pending long or short bit changes only the tests
            ' below. A positive pending type clears enuPendingLong and any other non-zero type
            ' clears enuPendingShort.
            lSig = lSig And Not TIIf(lPendingSignal > enuPendingSigs.enuNoPendingSignal, enuPendingSignals.enuPendingLong, enuPendingSignals.enuPendingShort)
            lNumLines = lNumLines + lShortLines
            lNumVertices = lNumVertices + lShortVertices
        End If


        ' if stop and reversate
        If (lSig And enuSignals.enuStopOut) Then
            ' A stop-out still gets its pending marker, because that is drawn above, but it never
            ' gets order, entry or exit glyphs.
            Exit Sub
        End If


        ' entry and exit
        lExitSignal = lSig And (enuSignals.enuExitDown Or enuSignals.enuReinforcedExitDown Or enuSignals.enuExitUp Or enuSignals.enuReinforcedExitUp)
        lEntrySignal = lSig And (enuSignals.enuEntryDown Or enuSignals.enuReversalDown Or enuSignals.enuReinforcedEntry Or enuSignals.enuReinforcedReversal Or enuSignals.enuEntryUp Or enuSignals.enuReversalUp)

        ' exit order
        If (lExitSignal = enuSignals.enuNoSignal) And (lSig And (enuSignals.enuPlannedExitDown Or enuSignals.enuPlannedExitUp)) _
            Or (lEntrySignal = enuSignals.enuNoSignal) And (lSig And (enuSignals.enuPlannedEntryDown Or enuSignals.enuPlannedEntryUp)) Then

            ' VB's And binds tighter than Or, so the condition reads as (no exit bit and a planned
            ' exit bit) or (no entry bit and a planned entry bit).
            DrawSigOrder(lSig, fX, fY, lShortLines, lShortVertices)
            lNumLines = lNumLines + lShortLines
            lNumVertices = lNumVertices + lShortVertices
        End If


        ' main signal
        If (lEntrySignal <> enuSignals.enuNoSignal) _
          AndAlso (bDrawReinforceSig Or (lExitSignal = (enuSignals.enuReinforcedExitDown Or enuSignals.enuReinforcedExitUp)) _
          Or (lEntrySignal And (enuSignals.enuReinforcedCounter_LongEntry Or enuSignals.enuReinforcedCounter_ShortEntry)) = 0) Then

            ' An entry is drawn when reinforced glyphs are requested, when the exit part equals
            ' both reinforced exit bits together, or when the entry has neither reinforced-counter
            ' bit. The whole lSig is passed, and DrawSigType picks the side.
            DrawSignalArrow(lSig, fX, fY, lShortLines, lShortVertices)

            lNumLines = lNumLines + lShortLines
            lNumVertices = lNumVertices + lShortVertices

        End If


        ' exit signal
        If (lExitSignal = enuSignals.enuNoSignal) _
          Or (lExitSignal = (enuSignals.enuReinforcedExitDown Or enuSignals.enuReinforcedExitUp)) _
          Or ((lExitSignal = enuSignals.enuReinforcedPartialExitDown) And (lEntrySignal <> enuSignals.enuNoSignal)) Then
            ' No separate exit glyph is drawn when there is no exit bit, when both reinforced exit
            ' bits are set together, or when a lone reinforced partial exit down comes with an
            ' entry.
            Exit Sub
        End If

        ' Only the exit bits are passed here, so DrawSigType sees them without any entry bits.
        DrawSignalArrow(lExitSignal, fX, fY, lShortLines, lShortVertices)

        lNumLines = lNumLines + lShortLines
        lNumVertices = lNumVertices + lShortVertices

    End Sub

    ''' <summary>
    ''' Draws a pending-signal marker: an arrow for the pending side plus an ellipse inside the
    ''' signal box. The counts are returned through the ByRef arguments.
    ''' </summary>
    Private Sub DrawPendingSignal(ByVal lSig As Integer, ByVal fX As Single, ByVal fY As Single, ByRef lNumLines As Integer, ByRef lNumVertices As Integer)


        Dim lShortLines As Integer
        Dim lShortVertices As Integer
        Dim lEllipseSegments As Integer
        Dim fX1 As Single
        Dim fY1 As Single
        Dim fStart As Single
        Dim fEnd As Single
        Dim fPixelX As Single
        Dim fPixelY As Single
        Dim lPendingSignal As Integer

        ' zero counters
        lNumLines = 0
        lNumVertices = 0


        ' check signal
        lPendingSignal = modSignals.GetThePendingSignalType(lSig)
        ' GetThePendingSignalType gives the side by sign: greater than enuNoPendingSignal means
        ' long, and any other non-zero value means short.
        If (lPendingSignal = enuPendingSigs.enuNoPendingSignal) Then
            Exit Sub
        End If


        ' convert pending signal in main signal
        lSig = TIIf(lPendingSignal > enuPendingSigs.enuNoPendingSignal, enuPendingSignals.enuPendingLong, enuPendingSignals.enuPendingShort)


        ' draw main signal
        Me.DrawSignalArrow(lSig, fX, fY, lShortLines, lShortVertices)

        ' DrawSignalArrow assigns its counters rather than adding to them, so its results are
        ' collected in lShort* first.
        lNumLines = lNumLines + lShortLines
        lNumVertices = lNumVertices + lShortVertices


        ' draw adjunctive signal
        ' get vertices and render
        Me.CalculateSignalArea(fX, fY, fX1, fY1, fEnd, fStart)

        ' get pixel scale
        Me.CalculatePixelInUserScale(CChart.enuChartArea.enuChartAreaSignals, fPixelX, fPixelY)

        ' CalculateSignalArea is called with fEnd in its width slot and fStart in its height slot.
        ' The ellipse spans the middle two thirds horizontally, from fEnd/6 to 5*fEnd/6. It covers
        ' the box from 0 to 2/3 of its height for long and from 1/3 to the full height for short.
        If lSig = enuPendingSignals.enuPendingLong Then
            moPicture.Ellipse(fX1 + fEnd / 6, fY1 + 2 * fStart / 3, fX1 + 5 * fEnd / 6, fY1, mlLONGCOLOR, -1, fPixelX, fPixelY, lEllipseSegments)
        Else
            moPicture.Ellipse(fX1 + fEnd / 6, fY1 + fStart, fX1 + 5 * fEnd / 6, fY1 + 1 * fStart / 3, mlSHORTCOLOR, -1, fPixelX, fPixelY, lEllipseSegments)
        End If
        ' Every ellipse segment is counted as four lines and four vertices, whatever the value of
        ' moPicture.API.
        lNumLines = lNumLines + lEllipseSegments * 4
        lNumVertices = lNumVertices + lEllipseSegments * 4

    End Sub
    ''' <summary>
    ''' Draws planned-order marks: a vertical stroke for a planned entry and a diagonal for a
    ''' planned exit. Each is shown only when its mbShow*Delays flag is on.
    ''' </summary>
    Private Sub DrawSigOrder(ByVal nSig As Integer, ByVal fX As Single, ByVal fY As Single, ByRef lNumLines As Integer, ByRef lNumVertices As Integer)

        Dim fX1 As Single
        Dim fY1 As Single
        Dim fHeight As Single
        Dim fWidth As Single
        Dim lSig As Integer
        Dim lOrderType As Integer

        lOrderType = nSig And enuSignals.enuOrderType

        ' zero counters
        lNumLines = 0
        lNumVertices = 0


        ' get vertices
        Me.CalculateSignalArea(fX, fY, fX1, fY1, fHeight, fWidth)


        ' entry delay
        If mbShowEntryDelays Then

            lSig = nSig And (enuSignals.enuPlannedEntryDown Or enuSignals.enuPlannedEntryUp)
            ' The equality tests skip a word that has both planned-entry bits set, because the
            ' masked value then equals neither constant.
            If (lSig = enuSignals.enuPlannedEntryDown) Or (lSig = enuSignals.enuPlannedEntryUp) Then

                ' render
                If (lSig = enuSignals.enuPlannedEntryDown) Then

                    ' The locals are bound crosswise to CalculateSignalArea, so fWidth holds the
                    ' box's vertical extent and fHeight its horizontal one. The stroke runs along
                    ' fX over the full box height.
                    moPicture.Line(0, fX, fY1, fX, fY1 + fWidth, mlLONGCOLOR)

                Else

                    moPicture.Line(0, fX, fY1 + fWidth, fX, fY1, mlSHORTCOLOR)

                End If

                ' count number
                If Not moPicture.API Then

                    ' The line is counted only when moPicture.API is off. Each count also resets
                    ' lNumVertices to zero.
                    lNumLines = lNumLines + 1
                    lNumVertices = 0

                End If

            End If

        End If

        ' show exit delay
        If mbShowExitDelays Then

            lSig = nSig And (enuSignals.enuPlannedExitDown Or enuSignals.enuPlannedExitUp)
            ' A planned exit is marked only when exactly one planned-exit bit is set and the word
            ' carries no enuEntry bit.
            If ((lSig = enuSignals.enuPlannedExitDown) Or (lSig = enuSignals.enuPlannedExitUp)) And ((nSig And enuSignals.enuEntry) = 0) Then

                ' render
                moPicture.Line(0, fX1 + fHeight / 4, fY1 + fWidth / 4, fX1 + fHeight - fHeight / 4, fY1 + fWidth - fWidth / 4, mlEXITCOLOR)

                ' count number
                If Not moPicture.API Then

                    ' Both branches add one line and zero the vertices, so the exit mark counts
                    ' the same whatever moPicture.API is.
                    lNumLines = lNumLines + 1
                    lNumVertices = 0

                Else

                    lNumLines = lNumLines + 1
                    lNumVertices = 0

                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Reduces a signal word to one glyph kind, tested in the order EntryUp, EntryDown,
    ''' ReversalDown, ReversalUp. It returns enuExit when the word shares some but not all bits with
    ''' enuEntry, and 0 when nothing matches.
    ''' </summary>
    Private Function DrawSigType(ByVal lSig As Integer) As enuSignals
        Dim nSig As enuSignals

        nSig = 0

        If lSig = enuSignals.enuNoSignal Then

        ElseIf (lSig And enuSignals.enuEntryUp) <> enuSignals.enuNoSignal Then

            nSig = enuSignals.enuEntryUp

        ElseIf (lSig And enuSignals.enuEntryDown) <> enuSignals.enuNoSignal Then

            nSig = enuSignals.enuEntryDown

        ElseIf (lSig And enuSignals.enuReversalDown) <> enuSignals.enuNoSignal Then

            nSig = enuSignals.enuReversalDown

        ElseIf (lSig And enuSignals.enuReversalUp) <> enuSignals.enuNoSignal Then

            nSig = enuSignals.enuReversalUp

        ElseIf ((lSig And enuSignals.enuEntry) <> enuSignals.enuNoSignal) And ((lSig And enuSignals.enuEntry) <> enuSignals.enuEntry) Then

            ' A word that holds every enuEntry bit fails this test and yields 0.
            nSig = enuSignals.enuExit

        End If

        DrawSigType = nSig
    End Function

    ''' <summary>
    ''' Draws one classified signal, using nPrevSignal to add a closing tick when the previous
    ''' position is being reversed. When reinforced signals are hidden, a reinforced entry that is
    ''' not the last signal is drawn as an allowed partial exit on the opposite side.
    ''' </summary>
    Private Sub DrawSignal(ByVal nSignal As enuSignals, ByVal nPrevSignal As enuSignals, ByVal fX As Single, ByVal fY As Single, ByVal bLastSignal As Boolean, ByRef lNumLines As Integer, ByRef lNumVertices As Integer)

        Dim fWidth As Single
        Dim fHeight As Single
        Dim fX1 As Single
        Dim fY1 As Single

        ' counters
        lNumLines = 0
        lNumVertices = 0


        ' area
        Me.CalculateSignalArea(fX, fY, fX1, fY1, fHeight, fWidth)


        ' show reinforced signals
        If Not mbShowReinforcedSignals Then

            ' The remap swaps sides: ReinforcedEntryDown becomes AllowedPartialExitUp and
            ' ReinforcedEntryUp becomes AllowedPartialExitDown.
            If (nSignal = enuSignals.enuReinforcedEntryDown) And Not bLastSignal Then

                nSignal = enuSignals.enuAllowedPartialExitUp

            ElseIf (nSignal = enuSignals.enuReinforcedEntryUp) And Not bLastSignal Then

                nSignal = enuSignals.enuAllowedPartialExitDown

            End If

        End If


        ' if entry up
        If (nSignal = enuSignals.enuEntryUp) Or (nSignal = enuSignals.enuReinforcedEntryDown) Then

            ' draw long entry triangle
            If (nSignal = enuSignals.enuEntryUp) Then

                ' The triangle's base lies on fY1 and its apex at fY1 + fWidth, centred at fX1 +
                ' fHeight/2. A short stroke at the apex height runs to the right of fX.
                moPicture.Triangle(fX1, fY1, fX1 + fHeight / 2, fY1 + fWidth, fX1 + fHeight, fY1, mlLONGCOLOR, mlLONGCOLOR)

                moPicture.Line(0, fX, fY1 + fWidth, fX + 0.5, fY1 + fWidth, mlLONGCOLOR)

                ' The counts are 4 lines and 2 vertices without API and 1 line with API. Callers
                ' use these to index into the buffer, so they must match what Triangle and Line
                ' put there.
                If Not moPicture.API Then
                    lNumLines = lNumLines + 4
                    lNumVertices = lNumVertices + 2
                Else
                    lNumLines = lNumLines + 1
                    lNumVertices = lNumVertices + 0
                End If

                ' When the prior glyph closed a short position, an L-shaped tick in the short
                ' colour is added at the base. It is counted as two lines in both modes.
                If nPrevSignal = enuSignals.enuAllowedPartialExitDown Then
                    moPicture.Line(0, fX - 0.5, fY1, fX, fY1, mlSHORTCOLOR)
                    moPicture.Line(0, fX, fY1, fX, fY1 + fWidth / 2, mlSHORTCOLOR)
                    lNumLines = lNumLines + 2
                End If

            Else

                ' The reinforced case passes 0& as the second colour and draws its stroke on both
                ' sides of fX.
                moPicture.Triangle(fX1, fY1, fX1 + fHeight / 2, fY1 + fWidth, fX1 + fHeight, fY1, mlLONGCOLOR, 0&)
                moPicture.Line(0, fX - 0.5, fY1 + fWidth, fX + 0.5, fY1 + fWidth, mlLONGCOLOR)
                If Not moPicture.API Then
                    lNumLines = lNumLines + 4
                    lNumVertices = lNumVertices + 2
                Else
                    lNumLines = lNumLines + 1
                    lNumVertices = lNumVertices + 0
                End If

            End If


            ' if entry down
        ElseIf (nSignal = enuSignals.enuEntryDown) Or (nSignal = enuSignals.enuReinforcedEntryUp) Then

            ' draw triangle short
            If (nSignal = enuSignals.enuEntryDown) Then

                ' This is the mirror of the long case: the base is at fY1 + fWidth, the apex at
                ' fY1 and the stroke at fY1.
                moPicture.Triangle(fX1, fY1 + fWidth, fX1 + fHeight / 2, fY1, fX1 + fHeight, fY1 + fWidth, mlSHORTCOLOR, mlSHORTCOLOR)
                moPicture.Line(0, fX, fY1, fX + 0.5, fY1, mlSHORTCOLOR)

                If nPrevSignal = enuSignals.enuAllowedPartialExitUp Then
                    moPicture.Line(0, fX - 0.5, fY1 + fWidth, fX, fY1 + fWidth, mlLONGCOLOR)
                    moPicture.Line(0, fX, fY1 + fWidth, fX, fY1 + fWidth / 2, mlLONGCOLOR)
                    lNumLines = lNumLines + 2
                End If

                If Not moPicture.API Then
                    lNumLines = lNumLines + 4
                    lNumVertices = lNumVertices + 2
                Else
                    lNumLines = lNumLines + 1
                    lNumVertices = lNumVertices + 0
                End If

            Else

                moPicture.Triangle(fX1, fY1 + fWidth, fX1 + fHeight / 2, fY1, fX1 + fHeight, fY1 + fWidth, mlSHORTCOLOR, 0&)
                moPicture.Line(0, fX - 0.5, fY1, fX + 0.5, fY1, mlSHORTCOLOR)
                If Not moPicture.API Then
                    lNumLines = lNumLines + 4
                    lNumVertices = lNumVertices + 2
                Else
                    lNumLines = lNumLines + 1
                    lNumVertices = lNumVertices + 0
                End If

            End If

            'drawn only if price just situated on user exit
        ElseIf (nSignal = enuSignals.enuExit) Then

            ' The exit tick goes to the long-colour top edge after a long-side glyph: EntryUp,
            ' ReinforcedEntryDown or AllowedPartialExitUp. Any other previous signal gets the
            ' short-colour bottom edge.
            If (nPrevSignal = enuSignals.enuEntryUp) Or (nPrevSignal = enuSignals.enuReinforcedEntryDown) Or (nPrevSignal = enuSignals.enuAllowedPartialExitUp) Then

                moPicture.Line(0, fX - 0.5, fY1 + fWidth, fX, fY1 + fWidth, mlLONGCOLOR)
                moPicture.Line(0, fX, fY1 + fWidth, fX, fY1 + fWidth / 2, mlLONGCOLOR)

            Else

                moPicture.Line(0, fX - 0.5, fY1, fX, fY1, mlSHORTCOLOR)
                moPicture.Line(0, fX, fY1, fX, fY1 + fWidth / 2, mlSHORTCOLOR)

            End If

            ' The diagonal runs from the quarter point to the three-quarter point of the box,
            ' drawn with the same &H26 first argument that DrawSignalArrow uses for exits.
            moPicture.Line(&H26, fX1 + fHeight / 4, fY1 + fWidth / 4, fX1 + fHeight - fHeight / 4, fY1 + fWidth - fWidth / 4, mlEXITCOLOR)

            ' The exit is counted as 2 lines and 2 vertices without API, or 3 lines with API.
            If Not moPicture.API Then
                lNumLines = lNumLines + 2
                lNumVertices = lNumVertices + 2
            Else
                lNumLines = lNumLines + 3
                lNumVertices = lNumVertices + 0
            End If


        ElseIf (nSignal = enuSignals.enuAllowedPartialExitUp) Then

            ' An allowed partial exit is only a horizontal stroke across fX, drawn at the top edge
            ' for up and the bottom edge for down.
            moPicture.Line(0, fX - 0.5, fY1 + fWidth, fX + 0.5, fY1 + fWidth, mlLONGCOLOR)
            lNumLines = lNumLines + 1
            lNumVertices = lNumVertices + 0

        ElseIf (nSignal = enuSignals.enuAllowedPartialExitDown) Then

            moPicture.Line(0, fX - 0.5, fY1, fX + 0.5, fY1, mlSHORTCOLOR)
            lNumLines = lNumLines + 1
            lNumVertices = lNumVertices + 0


        Else

            ' Unrecognised signals draw nothing and leave the zeroed counters as they are.
            lNumLines = lNumLines + 0
            lNumVertices = lNumVertices + 0

        End If

    End Sub

    ''' <summary>
    ''' Draws one arrow or exit mark for the kind that DrawSigType picks. Unlike DrawSignal, it
    ''' assigns fixed counts instead of adding to them.
    ''' </summary>
    Private Sub DrawSignalArrow(ByVal nSignal As Integer, ByVal fX As Single, ByVal fY As Single, ByRef lNumLines As Integer, ByRef lNumVertices As Integer)

        Dim fWidth As Single
        Dim fHeight As Single
        Dim fX1 As Single
        Dim fY1 As Single
        Dim nSig As enuSignals

        ' zero counters
        lNumLines = 0
        lNumVertices = 0


        ' get vertices
        Me.CalculateSignalArea(fX, fY, fX1, fY1, fHeight, fWidth)


        ' compute side
        nSig = DrawSigType(nSignal)


        'Draw main entry signal
        If (nSig = enuSignals.enuEntryUp) Or (nSig = enuSignals.enuReversalDown) Then

            ' draw long entry triangle
            If (nSig = enuSignals.enuEntryUp) Then

                moPicture.Triangle(fX1, fY1, fX1 + fHeight / 2, fY1 + fWidth, fX1 + fHeight, fY1, mlLONGCOLOR, mlLONGCOLOR)

                ' A triangle counts as 3 lines and 2 vertices without API and nothing with API.
                If Not moPicture.API Then
                    lNumLines = 3
                    lNumVertices = 2
                Else
                    lNumLines = 0
                    lNumVertices = 0
                End If

            Else

                ' A reversal down is drawn on the long side, as an outline triangle with 0& as its
                ' second colour. A reversal up is drawn the same way on the short side.
                moPicture.Triangle(fX1, fY1, fX1 + fHeight / 2, fY1 + fWidth, fX1 + fHeight, fY1, mlLONGCOLOR, 0&)

                If Not moPicture.API Then
                    lNumLines = 3
                    lNumVertices = 2
                Else
                    lNumLines = 0
                    lNumVertices = 0
                End If

            End If

            'Draw main reversal signal
        ElseIf (nSig = enuSignals.enuEntryDown) Or (nSig = enuSignals.enuReversalUp) Then

            ' draw short entry triangle
            If (nSig = enuSignals.enuEntryDown) Then

                moPicture.Triangle(fX1, fY1 + fWidth, fX1 + fHeight / 2, fY1, fX1 + fHeight, fY1 + fWidth, mlSHORTCOLOR, mlSHORTCOLOR)

                If Not moPicture.API Then
                    lNumLines = 3
                    lNumVertices = 2
                Else
                    lNumLines = 0
                    lNumVertices = 0
                End If

            Else

                moPicture.Triangle(fX1, fY1 + fWidth, fX1 + fHeight / 2, fY1, fX1 + fHeight, fY1 + fWidth, mlSHORTCOLOR, 0&)

                If Not moPicture.API Then
                    lNumLines = 3
                    lNumVertices = 2
                Else
                    lNumLines = 0
                    lNumVertices = 0
                End If

            End If

            'draw main exit singal
        ElseIf (nSig = enuSignals.enuExit) Then

            ' draw exit
            moPicture.Line(&H26, fX1 + fHeight / 4, fY1 + fWidth / 4, fX1 + fHeight - fHeight / 4, fY1 + fWidth - fWidth / 4, mlEXITCOLOR)

            ' The exit counts are the reverse of the triangle's: 0 lines and 2 vertices without
            ' API, 3 lines and 0 vertices with API.
            If Not moPicture.API Then
                lNumLines = 0
                lNumVertices = 2
            Else
                lNumLines = 3
                lNumVertices = 0
            End If

        Else

            'unknown signal
            lNumLines = 0
            lNumVertices = 0

        End If

    End Sub

    ''' <summary>
    ''' Computes the box for a signal glyph centred on fMidX. It returns its left and bottom corner
    ''' in fX and fY. Note that the fWidth output feeds the horizontal centring and fHeight the
    ''' vertical placement.
    ''' </summary>
    Private Sub CalculateSignalArea(ByVal fMidX As Single, ByVal fBottomY As Single, ByRef fX As Single, ByRef fY As Single, ByRef fWidth As Single, ByRef fHeight As Single)

        Dim fXMin As Single
        Dim fYMin As Single
        Dim fXMax As Single
        Dim fYMax As Single
        Dim fPixelX As Single
        Dim fPixelY As Single

        ' get data min and max
        Me.ConvertCoordinates(CChart.enuChartArea.enuChartAreaSignals, False, 0, 0, fXMin, fYMin)

        ' convert min and maxes
        Me.ConvertCoordinates(CChart.enuChartArea.enuChartAreaSignals, False, 1, 1, fXMax, fYMax)
        ' The first pair of conversions, with the flag False, measures how far the unit step from
        ' 0,0 to 1,1 moves along each axis. These spans act as the pixel factors.
        fPixelX = Abs(fXMax - fXMin)
        fPixelY = Abs(fYMax - fYMin)

        ' get data min and max
        Me.ConvertCoordinates(CChart.enuChartArea.enuChartAreaSignals, True, 0, 0, fXMin, fYMin)

        ' convert min and maxes
        Me.ConvertCoordinates(CChart.enuChartArea.enuChartAreaSignals, True, 1, 1, fXMax, fYMax)
        ' The second pair, with the flag True, measures the same unit step. Both results are
        ' absolute, so axis direction does not matter.
        fX = Abs(fXMax - fXMin)
        fY = Abs(fYMax - fYMin)

        Dim lTotalWidth As Single
        lTotalWidth = fX * fPixelX

        Dim lTotalHeight As Single
        lTotalHeight = fY * fPixelY


        ' The smaller span picks the formula. Example: fPixelX=0.1, fPixelY=0.5, fX=20 and fY=30
        ' take this branch. Then fWidth = 30*0.5 - 0.4 = 14.6 and fHeight = (20-4)*0.5 = 8.
        If fX < fY Then

            fWidth = lTotalHeight - 4 * fPixelX
            fHeight = (fX - 4 * 1) * fPixelY

        Else

            fWidth = (fY - 4 * 1) * fPixelX
            fHeight = lTotalWidth - 4 * fPixelY

        End If


        ' Each side is clamped to at least four pixel factors, so a span of 4 or less still gives
        ' a visible box.
        If fWidth < fPixelX * 4 Then fWidth = fPixelX * 4
        If fHeight < fPixelY * 4 Then fHeight = fPixelY * 4


        ' Centring the earlier example on fMidX gives fX = fMidX - 7.3 and fY = fBottomY +
        ' 2*0.1*20/2 - 4 = fBottomY - 3.
        fX = fMidX - (fWidth / 2)
        fY = fBottomY + (lTotalWidth / 2) - (fHeight / 2)

    End Sub


    ' determines display position scale
    Private Sub CalculateChartScale(ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByVal lTBOLeftDate As Integer, ByVal lTBORightDate As Integer, ByRef fMin As Single, ByRef fMax As Single, ByRef fMaxVolume As Single)
        ' Takes the price range over the visible TBO window and the volume ceiling from the Max
        ' and Min helpers. It then pads both according to mode and mbLogScale.
        Dim fMaxPriceSlack As Single
        Dim fLEMinVal As Single

        'Performance Graphs
        fMaxVolume = Max(lTBOLeftDate, lTBORightDate, lNumRec, afVolume)
        ' A zero volume peak becomes 1000 in normal modes. Performance mode rounds up to a
        ' multiple of 100, and strategy mode always uses 1.
        If goGlobals.Mode <> enuMode.modePerformance And goGlobals.Mode <> enuMode.modeStrategy Then
            If fMaxVolume = 0 Then
                fMaxVolume = 1000
            End If
        ElseIf goGlobals.Mode = enuMode.modePerformance Then
            If fMaxVolume < 0 Then
                fMaxVolume = 0
            End If
            ' Integer division always adds one step: 250 gives (1+2)*100 = 300, and an exact 300
            ' gives 400.
            fMaxVolume = ((1 + (fMaxVolume \ 100)) * 100)
        Else
            fMaxVolume = 1
        End If

        ' price area
        fMin = Min(lTBOLeftDate, lTBORightDate, lNumRec, afLow)
        fMax = Max(lTBOLeftDate, lTBORightDate, lNumRec, afHigh)
        If Not mbLogScale Then

            ' if all zeros
            If (fMin = 0) And (fMax = 0) Then
                ' This reads afClose(lNumRec - 1), so lNumRec must be at least 1. With an all-zero
                ' close the range becomes 0 to 1.
                If (afClose(lNumRec - 1) = 0) Then
                    fMax = 1
                Else
                    fMin = afClose(lNumRec - 1) * 0.95
                    fMax = afClose(lNumRec - 1) * mfVOLUMESLACK
                End If
            ElseIf fMin = fMax Then
                fMin = fMin * 0.95
                fMax = fMax * mfVOLUMESLACK
            Else
                ' The max padding uses the already-lowered fMin. Example: 100 to 200 becomes 99 to
                ' 200 + 101*0.01 = 201.01.
                fMin = fMin - (fMax - fMin) * 0.01
                fMax = fMax + (fMax - fMin) * 0.01
            End If

            ' The extra margin is range times (0.01 + mfAdjustPriceScale), shifted by
            ' mfAdjustPriceOffset. With both at zero, 99 to 201.01 becomes about 97.98 to 202.03.
            fLEMinVal = fMin + mfAdjustPriceOffset - (fMax - fMin) * (0.01 + mfAdjustPriceScale)
            fMaxPriceSlack = fMax + mfAdjustPriceOffset + (fMax - fMin) * (0.01 + mfAdjustPriceScale)

        Else

            '### NOTE ###
            'Following two lines looks illogic subtracting higher level from lower but works fine
            fLEMinVal = fMin + mfAdjustPriceOffset - (fMax - fMin) * mfAdjustPriceScale - fMin * 0.01
            ' On a log scale each end is padded by 1% of its own value rather than of the range,
            ' plus the same offset and scale terms.
            fMaxPriceSlack = fMax + mfAdjustPriceOffset + (fMax - fMin) * mfAdjustPriceScale + fMax * 0.01

        End If

        ' The padded values replace fMin and fMax, which callers pass ByRef and store.
        fMin = fLEMinVal
        fMax = fMaxPriceSlack

    End Sub
    ' draws no data message
    Private Sub DrawChartNoData(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single)

        ' check to recrate buffer
        If mbDirty Or mbDirtyScale Then

            Dim alVertices() As Integer

            Dim fTextWidth As Single

            'coordinates
            Dim fPriceMin As Single
            Dim fPriceMax As Single
            ' The placeholder range is 0 to 1 for price and 1 for volume. fPriceMax is passed both
            ' as the maximum and as the last price.
            fPriceMax = 1
            Dim fVolumeMax As Single
            fVolumeMax = 1
            Dim lTBOLeftDate As Integer
            Dim nScale As Integer
            nScale = 1

            ' clean up
            moPicture.ClearBuffer(mlBackBuffer)

            ' check for any data loaded
            If matScales(0).tDevScale.fWidth > 0 And matScales(0).tDevScale.fHeight > 0 Then

                'check functionality
                Me.CalculateAreas(fX, fY, fWidth, fHeight, fPriceMin, fPriceMax, fPriceMax, fVolumeMax, lTBOLeftDate, nScale, False)

                ' create default chart scale
                Me.CreatePictureScales()

                'select backbuffer
                moPicture.EnableBuffer(mlBackBuffer, 1, 0)

                ' render dividers
                Me.DrawDividers(fX, fY, fWidth, fHeight, 0, 0, 0, alVertices)

                ' render title
                Me.DrawTitle(True)

                ' render controls
                Me.DrawControls()

                ' render locks
                Me.DrawLocks()

                ' draw no data message
                If mnWindowState <> FormWindowState.Minimized Then

                    Dim strText As String

                    If goGlobals.Mode = enuMode.modePerformance Then
                        strText = TL("No Equity Curves Available")
                    ElseIf goGlobals.Mode = enuMode.modeStrategy Then
                        strText = TL("No Strategy Performance Curves Available")
                    Else
                        strText = TL("No Historical Data Available")
                    End If

                    fTextWidth = moPicture.TextWidth(strText)
                    ' The message is drawn only if its width plus 25 fits inside scale 1. The
                    ' -fTextWidth/2 offset centres it on the middle of the price area.
                    If (fTextWidth + 25) < matScales(1).tDevScale.fWidth Then
                        Me.RenderText(CChart.enuChartArea.enuChartAreaPrice, strText, 1 / 2, 1 / 2, Me.mlColorTitle, -fTextWidth / 2, 0, enuTextFormat.enuCentered)
                    End If

                End If

            End If

            ' The flags are cleared even when the device scale has no size, so the next pass only
            ' redraws the empty back buffer.
            mbDirty = False
            mbDirtyScale = False

        End If

        ' draw backbuffer
        moPicture.DrawBuffer(mlBackBuffer)

        ' draw locks
        moPicture.DrawBuffer(mlLocksBuffer)

        ' draw bid ask
        moPicture.DrawBuffer(Me.mlBidAskBuffer)

    End Sub

    ' this enters the data into the graphics buffers.  It is assumed that the
    'data has been read into the "moDP" object.
    Private Sub DrawChartIntoBuffers(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal lNumRec As Integer, ByRef alTBO() As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef adDate() As Date, ByRef lTBOLeftDate As Integer, ByRef lTBORightDate As Integer, ByRef fMin As Single, ByRef fMax As Single, ByRef fMaxVolume As Single)
        ' The bar width must be computed before the buffers are drawn, and it is compared with
        ' mfLastBarWidth. This method refills the back buffer and, when mbDirty is set, the bar
        ' and volume buffers. The live parts are redrawn on every call. lTBOLeftDate,
        ' lTBORightDate, fMin, fMax and fMaxVolume are passed back to the caller.
        Dim fBarWidth As Single
        Dim bDataValuesFlag1 As Boolean
        Dim bDataValuesFlag2 As Boolean

        ' this is the 'canvas' font paired to the viewing server
        moPicture.SetGraphFont((moFont))

        ' determine start and stop dates
        lTBORightDate = moDP.TradePeriodPC.ConvertDateToTBO(mdRightDate) - CInt(AdjustDateOffsetTotal)
        ' For example, a right edge of 500 with mlNumRec=100 and no scale or pixel adjustment
        ' gives a left edge of 401, which is 100 TBO slots inclusive.
        lTBOLeftDate = lTBORightDate + 1 - (mlNumRec + mfAdjustDateScale) + DateOffsetPixelToTBO()


        Dim bNoMoreData As Boolean
        ' This is True when the newest record lies at or before the right edge, which means the
        ' chart shows the end of the data.
        bNoMoreData = moDP.TBO(DirectCast(moDP, CNSDPBase).NumRec - 1) <= lTBORightDate


        ' get close for the right date
        Dim fLastPrice As Single
        Dim nIndexX As Integer

        nIndexX = moDP.FindRecordByTBO(lTBORightDate)
        If (nIndexX >= 0 And nIndexX < lNumRec) Then

            ' The price-scale marker uses the close at the right-edge record. If that record is
            ' outside the arrays, the incoming fMin is used instead.
            fLastPrice = afClose(nIndexX)

        Else

            fLastPrice = fMin

        End If


        ' check to draw bars
        If (mbDirty Or mbDirtyScale) Then

            'Reset Crosshairs
            mbCrosshairsPrevVisible = False

            ' clean up
            moPicture.ClearBuffer(mlBackBuffer)
            ' A scale-only change keeps the bar and volume buffers. Only mbDirty clears and
            ' refills them.
            moPicture.ClearBuffer(mlFrontBuffer)

            ' data and screen running in the same thread may not need to clear the bars
            If mbDirty Then
                moPicture.ClearBuffer(mlBarBuffer)
                moPicture.ClearBuffer(mlVolumeBuffer)
            End If


            ' Candlestick charts take the scale from one TBO further left, matching the extra bar
            ' that DrawChart holds back.
            If matScales(0).tDevScale.fWidth > 0 And matScales(0).tDevScale.fHeight > 0 And (mlNumRec + mfAdjustDateScale) > 0 Then

                ' create chart scale
                Me.CalculateChartScale(lNumRec, afHigh, afLow, afClose, afVolume, lTBOLeftDate - TIIf(mnChartType = enuChartType.enuChartTypeCandleStick, 1, 0), lTBORightDate, fMin, fMax, fMaxVolume)


                ' this sets up the screen coordinates too. Not really bad but
                'could be annoying. There isn't much choice, if you want the bars
                'to show up at the right places you sort of have to know how many
                'can fit.
                Me.CalculateAreas(fX, fY, fWidth, fHeight, fMin, fMax, fLastPrice, fMaxVolume, lTBOLeftDate, lTBORightDate, 0)

                ' create default chart scale
                Me.CreatePictureScales()

                fBarWidth = Me.CalculateBarWidth

                ' produce the bar changes
                If fBarWidth > 0 Then

                    ' For example, a last width of 10 and a new width of 8 give 2/8 = 0.25, which
                    ' is over 20% and triggers SetDirty.
                    If Math.Abs(mfLastBarWidth - fBarWidth) / fBarWidth > 0.2 Then

                        SetDirty("Barwidth adjustment")

                    End If

                End If

                ' select backbuffer
                moPicture.EnableBuffer(mlBackBuffer, 1, 0)

                ' draw background range zone
                Me.DrawDividers(fX, fY, fWidth, fHeight, lTBORightDate, lNumRec, 0, alTBO)

                If mbBacktestMarksVisible = True Then
                    DrawTestIntervalMarks(mdBacktestStart, mdBacktestEnd, lTBORightDate, alTBO, fBarWidth)
                End If

                If mbForwardTestMarksVisible = True Then
                    DrawTestIntervalMarks(mdForwardTestStart, mdForwardTestEnd, lTBORightDate, alTBO, fBarWidth)
                End If

                ' draw the bar chart background
                Me.DrawTitle(True)

                ' draw controls
                Me.DrawControls()

                ' draw volume and price scales
                Me.DrawVolumeScale((goGlobals.Mode <> enuMode.modeStrategy), fMaxVolume)
                ' The date scale is drawn twice with the fourth flag True and then False, and the
                ' price scale once with its second flag False. DrawPriceScale is called again with
                ' True outside this block.
                Me.DrawDateScale(lTBOLeftDate, lTBORightDate, True, True, matScales(1).tDevScale.fWidth)
                Me.DrawDateScale(lTBOLeftDate, lTBORightDate, True, False, matScales(1).tDevScale.fWidth)
                Me.DrawPriceScale(True, False, Abs(matScales(2).tDevScale.fHeight), fMin, fMax, fLastPrice, bNoMoreData)


                ' data and screen running in the same thread may not need to clear the bars
                If mbDirty Then
                    ' Bars and volume are drawn with mode 0 here, only when data changed. They are
                    ' drawn with mode 1 and mfLastBarWidth on every pass below.
                    Me.DrawBars(lTBORightDate, lNumRec, 0, afOpen, afHigh, afLow, afClose, afVolume, adDate, alTBO, fBarWidth)
                    Me.DrawVolume(lTBORightDate, lNumRec, 0, alTBO, afVolume, afOpen, afClose)
                End If

                Me.DrawFibonacciLevels()

            End If

            ' Both flags are cleared only after the whole rebuild, including the SetDirty call
            ' above.
            mbDirty = False
            mbDirtyScale = False

        End If

        ' draw price scale
        Me.DrawPriceScale(True, True, Abs(matScales(2).tDevScale.fHeight), fMin, fMax, fLastPrice, bNoMoreData)

        ' draw bars
        Me.DrawBars(lTBORightDate, lNumRec, 1, afOpen, afHigh, afLow, afClose, afVolume, adDate, alTBO, mfLastBarWidth)

        ' draw volume bars
        Me.DrawVolume(lTBORightDate, lNumRec, 1, alTBO, afVolume, afOpen, afClose)

        ' draw SID
        Me.DrawSID(lTBORightDate, lNumRec)

        ' draw history bar and return
        Me.DrawHistoryBar(lTBOLeftDate, lTBORightDate, fMaxVolume)

        ' draw locks
        Me.DrawLocks()

        ' draw real time visual stats
        Me.DrawRTStats()

        ' draw graphs
        Me.DrawGraphs()

        ' set defult line style
        mnLineStyle = enuLineStyle.enuLineStyleSolid
        ' The solid line style is restored so that later drawing does not inherit a style set by
        ' the overlays.
        moPicture.LineStyle = enuLineStyle.enuLineStyleSolid
        mbCrosshairsPrevVisible = False

        ' do not draw data values window if buffer on server
        If Not moPicture.API Then

            ' if data snapshot window is enabled, draw data window
            Me.DrawDataValuesWindow(lNumRec, afOpen, afHigh, afLow, afClose, afVolume, adDate, bDataValuesFlag2, bDataValuesFlag1)

        End If

    End Sub

    ' draw a particular set of data
    Private Sub DrawChart(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single)

        ' This is the per-frame entry point. It refreshes the buffers, then draws only the records
        ' between the left and right TBO edges from the bar, volume and signal buffers, followed
        ' by the overlay buffers in a fixed sequence.
        Dim i As Integer
        Dim lLastIndex As Integer
        Dim lNumRec As Integer
        Dim lRightBarIndex As Integer
        Dim lLeftBarIndex As Integer

        ' check to see current data loaded into viewer
        Dim adDate() As Date = DirectCast(moDP, CNSDPBase).ArrDate()
        Dim afClose() As Single = DirectCast(moDP, CNSDPBase).ArrClose()
        Dim afHigh() As Single
        Dim afLow() As Single
        Dim afOpen() As Single = DirectCast(moDP, CNSDPBase).ArrOpen()
        afHigh = DirectCast(moDP, CNSDPBase).ArrHigh()
        afLow = DirectCast(moDP, CNSDPBase).ArrLow()
        Dim afVolume() As Single = DirectCast(moDP, CNSDPBase).ArrVolume()
        Dim alTBO() As Integer = moDP.ArrTBO
        Dim nNumRec As Integer
        nNumRec = DirectCast(moDP, CNSDPBase).NumRec

        ' check to see if latest bar in viewer has changed
        If (afClose(nNumRec - 1) > mhCLOSE) Or (afClose(nNumRec - 1) < mlCLOSE) Or _
                (afVolume(nNumRec - 1) > mlVOLUME) Or Not (mdLastDate = adDate(nNumRec - 1)) Then

            ' reload data
            mdLastDate = adDate(nNumRec - 1)
            ' mlCLOSE, mhCLOSE and mlVOLUME hold the last computed price range and volume ceiling,
            ' so a new high, a new low, a volume spike or a new date forces a rebuild. This needs
            ' nNumRec of at least 1.
            SetDirty("DrawChart")

        End If

        ' re-draws the chart into the buffers
        Me.DrawChartIntoBuffers(fX, fY, fWidth, fHeight, nNumRec, alTBO, afOpen, afHigh, afLow, afClose, afVolume, adDate, mlTBOLeftDate, mlTBORightDate, mlCLOSE, mhCLOSE, mlVOLUME)

        ' get index of right and left bar to draw in the last buffer
        lLastIndex = moDP.FindRecordByTBO(mlTBOLeftDate)
        ' lNumRec is reused here as the index of the right-edge record, not as a record count.
        lNumRec = moDP.FindRecordByTBO(mlTBORightDate)
        ' If the left edge falls before the first record while the right edge is found, drawing
        ' starts at record 0.
        If lLastIndex < 0 And lNumRec >= 0 And nNumRec > 0 Then lLastIndex = 0
        If lLastIndex >= 0 Then

            ' When the found record lies before the left edge, the next record is the first
            ' visible one.
            If moDP.TBO(lLastIndex) < mlTBOLeftDate Then lLastIndex = lLastIndex + 1

        End If
        ' Candlestick charts hold back one bar from the bar buffer's line range.
        i = TIIf(mnChartType = enuChartType.enuChartTypeCandleStick, 1, 0)


        ' is our data in view
        If (lLastIndex >= 0) And (lNumRec >= 0) And (lNumRec - lLastIndex - i > 0) And mlNumRec + mfAdjustDateScale >= 1.0# Then

            ' enable backbuffer
            moPicture.EnableBuffer(mlBarBuffer, 1, mlBarScale)
            moPicture.EnableBuffer(mlVolumeBuffer, 1, mlVolumeScale)
            moPicture.EnableBuffer(mlSignalsBuffer, 1, mlSignalsScale)

            If moPicture.API Then

                Select Case mnChartType
                    Case enuChartType.enuChartTypeCandleStick
                        lLeftBarIndex = 0
                        lRightBarIndex = 1
                    Case enuChartType.enuChartTypeTics
                        lLeftBarIndex = 0
                        lRightBarIndex = 3
                    Case enuChartType.enuChartTypePrices
                        lLeftBarIndex = 0
                        lRightBarIndex = 4
                    Case enuChartType.enuChartTypeLineCandle

                        If DirectCast(moDP, CNSDPBase).SymbolType = enuSymbolType.enuSymbolTypeTickItem Then

                            lLeftBarIndex = 0
                            lRightBarIndex = 1

                        Else

                            lLeftBarIndex = 0
                            lRightBarIndex = 4

                        End If

                    Case Else

                        ' do nothing


                End Select

            Else

                Select Case mnChartType
                    Case enuChartType.enuChartTypeCandleStick
                        lLeftBarIndex = 0
                        lRightBarIndex = 1
                    Case enuChartType.enuChartTypeTics
                        lLeftBarIndex = 0
                        lRightBarIndex = 3
                    Case enuChartType.enuChartTypePrices
                        lLeftBarIndex = 2
                        lRightBarIndex = 6
                    Case enuChartType.enuChartTypeLineCandle

                        If DirectCast(moDP, CNSDPBase).SymbolType = enuSymbolType.enuSymbolTypeTickItem Then

                            lLeftBarIndex = 0
                            lRightBarIndex = 1

                        Else

                            lLeftBarIndex = 2
                            lRightBarIndex = 6

                        End If

                    Case Else

                        ' do nothing

                End Select

            End If

            ' Performance and strategy modes skip the bar and volume slices. The volume buffer
            ' holds one line per bar. The signal slice uses the cumulative malSignalVertices and
            ' malSignalLines arrays, read up to index lNumRec + 1.
            If goGlobals.Mode <> enuMode.modePerformance And goGlobals.Mode <> enuMode.modeStrategy Then

                ' draw the buffer
                moPicture.DrawBufferEx(mlBarBuffer, lLastIndex * lLeftBarIndex, (lNumRec - lLastIndex) * lLeftBarIndex, lLastIndex * lRightBarIndex, (lNumRec - lLastIndex - i) * lRightBarIndex)

                ' draw the buffer
                moPicture.DrawBufferEx(mlVolumeBuffer, 0, 0, lLastIndex * 1, (lNumRec - lLastIndex) * 1)

            End If

            ' draw the buffer
            If Me.mbSignalsVisible Then moPicture.DrawBufferEx(mlSignalsBuffer, Me.malSignalVertices(lLastIndex), Me.malSignalVertices(lNumRec + 1) - Me.malSignalVertices(lLastIndex), Me.malSignalLines(lLastIndex), Me.malSignalLines(lNumRec + 1) - Me.malSignalLines(lLastIndex))

            ' draw last bar
            If (moDP.TBO(lNumRec) >= mlTBOLeftDate) And (moDP.TBO(lNumRec) <= mlTBORightDate) Then

                ' The second bar, volume and price-scale buffers are drawn only when the
                ' right-edge record lies inside the window.
                moPicture.DrawBuffer(mlBarBuffer2)
                moPicture.DrawBuffer(mlVolumeBuffer2)
                moPicture.DrawBuffer(mlPriceScaleBuffer2)

            End If

        End If

        ' draw backbuffer
        moPicture.DrawBuffer(mlBackBuffer)

        ' draw grid
        moPicture.DrawBuffer(mlPriceGridBuffer)
        ' The remaining buffers are drawn on every pass in this order: grid, scale, locks,
        ' bid/ask, data values, front, graphs, Fibonacci, and then the broker's buffers for this
        ' chart ID.
        moPicture.DrawBuffer(mlPriceScaleBuffer)

        ' draw locks
        moPicture.DrawBuffer(mlLocksBuffer)

        ' draw Bid Ask lines
        moPicture.DrawBuffer(mlBidAskBuffer)

        ' draw data values buffer
        moPicture.DrawBuffer(mlDataValuesBuffer)

        ' draw frontbuffer
        moPicture.DrawBuffer(mlFrontBuffer)

        ' draw graph buffer
        moPicture.DrawBuffer(mlGraphBuffer)

        ' draw Fibonacci Objects
        moPicture.DrawBuffer(mlFibonacciBuffer)

        'Draw Broker's Data
        goBrokerManager.DrawBuffers(Me.msChartID)

    End Sub


End Class
