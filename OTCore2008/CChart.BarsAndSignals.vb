Option Explicit On
Imports AlbeTix
Imports OTUtility2008

Partial Public Class CChart
    Implements AlbeTix.INSChart, AlbeTix.IOTGraph, AlbeTix.IOTDataNotify, _
               AlbeTix.IOTAnalyzeNotify, AlbeTix.IOTPicture, AlbeTix.IOTGraphManager, AlbeTix.IOTGraphNotify
    Implements IDisposable
    'This class represents a chart

    '----------------------------------------------------------------------
    'DRAW CHART-LAYER METHODS
    '----------------------------------------------------------------------

    Private Sub DrawBars(ByVal lEndTBO As Integer, ByVal lNumRec As Integer, ByVal bLastbar As Boolean, _
                ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, _
                ByRef afClose() As Single, ByRef afVolume() As Single, ByRef adDate() As Date, _
                ByRef alTBO() As Integer, ByVal fBarWidth As Single)

        'Purpose:   Plot the bars on the bar chart.
        '           For each bar draw two lines, down from the high, and up from the low
        '           Short tag on right - half the ticsize in length at the close
        '           Short tag on left - half the ticsize in length at the open
        Dim lStartRec As Integer
        Dim lEndRec As Integer

        'These are drawn by all bar charts only. These scales always exist and always have
        '   the the same value, they are O.K.
        If matScales(0).tDevScale.fWidth < 43.333332F Or _
           matScales(0).tDevScale.fHeight < 50 Or _
           matScales(0).tUserScale.fWidth = 0 Or _
           matScales(0).tUserScale.fHeight = 0 Then Exit Sub

        ' With lNumRec = 1 the full pass gets lEndRec = -1, and the draw loops run zero times.
        If lNumRec <= 0 Then Exit Sub

        'Clear the bar buffer and reset scale 2
        If bLastbar Then
            '----------------------------------------
            'Added this to draw last bar in coloured when new transaction
            '----------------------------------------
            lStartRec = moDP.FindRecordByTBO(lEndTBO)
            lEndRec = lStartRec
            ' The second buffer is cleared before the range check, so a record that is not found
            ' leaves it empty rather than showing a stale bar.
            moPicture.ClearBuffer(mlBarBuffer2)
            moPicture.EnableBuffer(mlBarBuffer2, True, mlBarScale)
            ' A negative result from FindRecordByTBO means no record.
            If lEndRec < 0 Or lEndRec > lNumRec Then
                Exit Sub
            End If
        Else
            ' Only the full pass records mfLastBarWidth.
            mfLastBarWidth = fBarWidth
            lStartRec = 0
            ' The full pass covers records 0 to lNumRec - 2 and leaves out the final record. The
            ' bLastbar branch draws a single record into mlBarBuffer2 instead.
            lEndRec = lNumRec - 2
            moPicture.ClearBuffer(mlBarBuffer)
            moPicture.EnableBuffer(mlBarBuffer, True, mlBarScale)
        End If


        ' There is no Case Else, so an unlisted chart type leaves the freshly cleared buffer
        ' empty.
        Select Case mnChartType
            Case enuChartType.enuChartTypeBar
                DrawBars_Bar(lStartRec, lEndRec, fBarWidth, alTBO, afOpen, afHigh, afLow, afClose)
            Case enuChartType.enuChartTypeCandleStick
                DrawBars_Candle(lStartRec, lEndRec, fBarWidth, alTBO, afOpen, afHigh, afLow, afClose)
            Case enuChartType.enuChartTypeLine
                DrawBars_Line(lStartRec, lEndRec, fBarWidth, alTBO, afOpen, afHigh, afLow, afClose)
            Case enuChartType.enuChartTypeAuto
                ' DirectCast throws if moDP is not a CNSDPBase.
                If DirectCast(moDP, AlbeTix.CNSDPBase).SymbolType = enuSymbolType.enuPerformance Then
                    DrawBars_Line(lStartRec, lEndRec, fBarWidth, alTBO, afOpen, afHigh, afLow, afClose)
                Else
                    DrawBars_Candle(lStartRec, lEndRec, fBarWidth, alTBO, afOpen, afHigh, afLow, afClose)
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Returns half a bar width in user units. One x step is converted with True, two pixel sizes
    ''' are taken off, and the result is converted back with False. That length is capped at 0.85
    ''' and raised to at least the width of 2.4 pixels, then halved. Examples: a length of 1.2 is
    ''' capped to 0.85 and returns 0.425; a length of 0.3 with a floor of 0.5 returns 0.25.
    ''' </summary>
    Private Function CalculateBarWidth() As Single

        'Purpose:   Finds the size of one-half the width, this was determined when
        '           the scale was changed (put in the LEFT one-half)

        Dim fHalfBarWidth As Single                         'Size of one-half the bar width
        Dim fLenA As Single, fLenB As Single
        Dim fPX1 As Single, fPX2 As Single, fPY As Single   'The max size of the half bar width
        Dim fUX1 As Single, fUX2 As Single, fUY As Single

        'Find the maximum half bar width (in User Units) that will fit
        '   on the graph for a width right after the half
        ConvertCoordinates(enuChartArea.enuChartAreaPrice, True, 0, 0, fPX1, fPY)
        ConvertCoordinates(enuChartArea.enuChartAreaPrice, True, 1, 0, fPX2, fPY)
        ' Taking off two pixel sizes leaves space between neighbouring bars.
        fLenA = fPX2 - fPX1 - (2 * mfOnePixelSizeX)

        'Check this against a one-pixel height width
        ConvertCoordinates(enuChartArea.enuChartAreaPrice, False, 0, 0, fUX1, fUY)
        ConvertCoordinates(enuChartArea.enuChartAreaPrice, False, fLenA, 0, fUX2, fUY)
        ' Converting the origin as well, and subtracting, cancels any offset in the mapping.
        fLenB = fUX2 - fUX1

        'Test too big
        If fLenB > 0.85 Then fLenB = 0.85

        'Check to see if less than 1 screen pixel wide and adjust - 'UU = 0.07 screen pixels
        ConvertCoordinates(enuChartArea.enuChartAreaPrice, False, 0, 0, fUX1, fUY)
        ConvertCoordinates(enuChartArea.enuChartAreaPrice, False, (2.4F * mfOnePixelSizeX), 0, fUX2, fUY)

        ' Abs keeps the floor positive whichever way the axis runs.
        fHalfBarWidth = Math.Abs(fUX2 - fUX1)

        'Test too small
        If fHalfBarWidth > fLenB Then fLenB = fHalfBarWidth

        'Return to the user
        CalculateBarWidth = fLenB / 2

    End Function

    Private Sub DrawBars_Line(ByVal lStartRec As Integer, _
                              ByVal lEndRec As Integer, _
                              ByVal fBarWidth As Single, _
                              ByRef alTBO() As Integer, _
                              ByRef afOpen() As Single, _
                              ByRef afHigh() As Single, _
                              ByRef afLow() As Single, _
                              ByRef afClose() As Single)

        'Purpose:   Plots the closing price - line chart

        If lStartRec = 0 Then
            ' Record 0 has no predecessor; it only supplies the starting point of the first
            ' segment.
            lStartRec = lStartRec + 1
            If lStartRec > lEndRec Then Exit Sub
        End If

        Dim lColorIndex As Integer
        Dim alColor() As Integer
        Dim bColor As Boolean
        Dim i As Integer
        Dim fX1 As Single
        Dim fX2 As Single
        Dim fY1 As Single
        Dim fY2 As Single
        Dim fMinPnf As Single
        Dim fMaxPnf As Single

        fMinPnf = matScales(1).tUserScale.fOriginY
        fMaxPnf = fMinPnf + matScales(1).tUserScale.fHeight

        ' did the price array calculation offered in the bars section really ever work?
        ' I doubt it

        fY2 = afClose(lStartRec - 1)
        ' The starting close is always clamped, while later closes are clamped only when the price
        ' scale is adjusted.
        fY2 = modUtility.TIIf((fY2 > fMaxPnf), fMaxPnf, modUtility.TIIf((fY2 < fMinPnf), fMinPnf, fY2))

        'sets if there are array colors or not
        bColor = moTemplate.GetColorArray(moDP, enuPCDChartZone.enuChartPrice, "Bar Edge", lStartRec, lEndRec, alColor)

        For i = lStartRec To lEndRec

            fY1 = fY2
            ' fX1 holds the open here and only chooses the up or down colour.
            fX1 = afOpen(i)
            fY2 = afClose(i)

            ' A close equal to the open counts as up.
            If fY2 >= fX1 Then
                lColorIndex = mlColorPriceBarEdgeUp
            Else
                lColorIndex = mlColorPriceBarEdgeDown
            End If

            ' The colour arrays are indexed by record number i. A value of -1 means no override
            ' for that record.
            If bColor AndAlso alColor(i) <> -1 Then
                lColorIndex = CUtility.ReverseColor(alColor(i))
            End If

            If mfAdjustPriceScale < 0 Or mfAdjustPriceOffset <> 0 Then
                ' The clamped value becomes the next segment's fY1, so joined segments meet at the
                ' same point.
                fY2 = modUtility.TIIf((fY2 > fMaxPnf), fMaxPnf, modUtility.TIIf((fY2 < fMinPnf), fMinPnf, fY2))
            End If

            'Draw the line
            moPicture.Line(0, alTBO(i - 1), fY1, alTBO(i), fY2, lColorIndex)

        Next i

        Erase alColor

    End Sub

    ''' <summary>
    ''' The body is drawn twice, first with style 38 in the "Bar" colour and then with style 22 in
    ''' the "Bar Edge" colour. The second draw lands on top of the first.
    ''' </summary>
    Private Sub DrawBars_Candle(ByVal lStartRec As Integer, _
                                ByVal lEndRec As Integer, _
                                ByVal fBarWidth As Single, _
                                ByRef alTBO() As Integer, _
                                ByRef afOpen() As Single, _
                                ByRef afHigh() As Single, _
                                ByRef afLow() As Single, _
                                ByRef afClose() As Single)

        'Purpose:   Plots the stock price -- candlesticks only ever drawn on
        '           the price chart. The color for the bar is always taken from
        '           zone 1 "Bar" and the edges are always taken from zone zero

        Dim i As Integer            'Counter
        Dim lColorIndex1 As Integer 'Calculated
        Dim alColor1() As Integer
        Dim bColor1 As Boolean
        Dim lColorIndex2 As Integer 'Calculated
        Dim alColor2() As Integer
        Dim bColor2 As Boolean
        Dim fOpen As Single         'Array value
        Dim fHigh As Single         'Array value
        Dim fLow As Single          'Array value
        Dim fClose As Single        'Array value
        Dim fTBO As Single          'Array value
        Dim fMinPnf As Single       'User limits
        Dim fMaxPnf As Single       'User limits

        fMinPnf = matScales(1).tUserScale.fOriginY
        fMaxPnf = fMinPnf + matScales(1).tUserScale.fHeight

        'sets if there are array colors or not
        bColor1 = moTemplate.GetColorArray(moDP, enuPCDChartZone.enuChartPrice, "Bar", lStartRec, lEndRec, alColor1)
        bColor2 = moTemplate.GetColorArray(moDP, enuPCDChartZone.enuChartPrice, "Bar Edge", lStartRec, lEndRec, alColor2)

        'All records to plot
        For i = lStartRec To lEndRec
            fTBO = alTBO(i)
            fOpen = afOpen(i)
            fHigh = afHigh(i)
            fLow = afLow(i)
            fClose = afClose(i)

            'Find what color to draw the the meat of the bar
            'Find what color to draw on the edges of the candle
            If fClose >= fOpen Then
                lColorIndex1 = mlColorPriceUpBar
            Else
                lColorIndex1 = mlColorPriceDownBar
            End If

            If bColor1 AndAlso alColor1(i) <> -1 Then
                lColorIndex1 = CUtility.ReverseColor(alColor1(i))
            End If

            If fClose >= fOpen Then
                lColorIndex2 = mlColorPriceBarEdgeUp
            Else
                lColorIndex2 = mlColorPriceBarEdgeDown
            End If

            If bColor2 AndAlso alColor2(i) <> -1 Then
                lColorIndex2 = CUtility.ReverseColor(alColor2(i))
            End If

            'High limit the prices
            If mfAdjustPriceScale < 0 Or mfAdjustPriceOffset <> 0 Then
                fOpen = modUtility.TIIf((fOpen > fMaxPnf), fMaxPnf, modUtility.TIIf((fOpen < fMinPnf), fMinPnf, fOpen))
                fHigh = modUtility.TIIf((fHigh > fMaxPnf), fMaxPnf, modUtility.TIIf((fHigh < fMinPnf), fMinPnf, fHigh))
                fLow = modUtility.TIIf((fLow > fMaxPnf), fMaxPnf, modUtility.TIIf((fLow < fMinPnf), fMinPnf, fLow))
                fClose = modUtility.TIIf((fClose > fMaxPnf), fMaxPnf, modUtility.TIIf((fClose < fMinPnf), fMinPnf, fClose))
            End If

            'Draw the vertical lines first - long lines
            moPicture.Line(0, fTBO, modUtility.TIIf((fOpen > fClose), fOpen, fClose), fTBO, fHigh, lColorIndex2)
            moPicture.Line(0, fTBO, modUtility.TIIf((fOpen < fClose), fOpen, fClose), fTBO, fLow, lColorIndex2)

            'Draw the body of the candle
            moPicture.Line(38, fTBO - fBarWidth, fOpen, fTBO + fBarWidth, fClose, lColorIndex1)
            moPicture.Line(22, fTBO - fBarWidth, fOpen, fTBO + fBarWidth, fClose, lColorIndex2)

        Next i

        'Leaving so clean up
        Erase alColor1
        Erase alColor2

    End Sub

    ''' <summary>
    ''' OHLC bar: a vertical line from low to high, a left tick at the open and a right tick at the
    ''' close.
    ''' </summary>
    Private Sub DrawBars_Bar(ByVal lStartRec As Integer, _
                             ByVal lEndRec As Integer, _
                             ByVal fBarWidth As Single, _
                             ByRef alTBO() As Integer, _
                             ByRef afOpen() As Single, _
                             ByRef afHigh() As Single, _
                             ByRef afLow() As Single, _
                             ByRef afClose() As Single)

        Dim alColor() As Integer
        Dim bColor As Boolean
        Dim lColorIndex As Integer
        Dim fClose As Single
        Dim fHigh As Single
        Dim fLow As Single
        Dim fOpen As Single
        Dim fX1 As Single
        Dim fX2 As Single
        Dim fY As Single
        Dim fBarWidthMin As Single
        Dim fMinPnf As Single
        Dim fMaxPnf As Single
        Dim i As Integer
        Dim fTBO As Single

        'Purpose: OHLC bar charts

        'Find out if we need to adjust their height
        fMinPnf = matScales(1).tUserScale.fOriginY
        fMaxPnf = fMinPnf + matScales(1).tUserScale.fHeight

        'Make sure the half bar width is big enough
        ConvertCoordinates(enuChartArea.enuChartAreaPrice, True, 0, 0, fX2, fY)
        fX1 = fX2 + (2 * mfOnePixelSizeX)
        ConvertCoordinates(enuChartArea.enuChartAreaPrice, False, fX1, 0, fBarWidthMin, fY)
        ' fBarWidth is ByVal, so this floor applies only within this call.
        If fBarWidthMin > fBarWidth Then fBarWidth = fBarWidthMin

        'sets if there are array colors or not
        bColor = moTemplate.GetColorArray(moDP, enuPCDChartZone.enuChartPrice, "Bar Edge", lStartRec, lEndRec, alColor)

        For i = lStartRec To lEndRec

            fTBO = alTBO(i)
            fOpen = afOpen(i)
            fHigh = afHigh(i)
            fLow = afLow(i)
            fClose = afClose(i)

            If fClose >= fOpen Then
                lColorIndex = mlColorPriceBarEdgeUp
            Else
                lColorIndex = mlColorPriceBarEdgeDown
            End If

            If bColor AndAlso alColor(i) <> -1 Then
                lColorIndex = CUtility.ReverseColor(alColor(i))
            End If

            'High limit the prices
            If mfAdjustPriceScale < 0 Or mfAdjustPriceOffset <> 0 Then
                fOpen = modUtility.TIIf((fOpen > fMaxPnf), fMaxPnf, modUtility.TIIf((fOpen < fMinPnf), fMinPnf, fOpen))
                fHigh = modUtility.TIIf((fHigh > fMaxPnf), fMaxPnf, modUtility.TIIf((fHigh < fMinPnf), fMinPnf, fHigh))
                fLow = modUtility.TIIf((fLow > fMaxPnf), fMaxPnf, modUtility.TIIf((fLow < fMinPnf), fMinPnf, fLow))
                fClose = modUtility.TIIf((fClose > fMaxPnf), fMaxPnf, modUtility.TIIf((fClose < fMinPnf), fMinPnf, fClose))
            End If

            'Now draw the bar
            moPicture.Line(0, fTBO, fLow, fTBO, fHigh, lColorIndex)
            moPicture.Line(0, fTBO - fBarWidth, fOpen, fTBO, fOpen, lColorIndex)
            moPicture.Line(0, fTBO, fClose, fTBO + fBarWidth, fClose, lColorIndex)

        Next i

    End Sub

    Private Sub DrawVolume(ByVal lEndTBO As Integer, ByVal lNumRec As Integer, ByVal bLastbar As Boolean, _
        ByRef alTBO() As Integer, ByRef afVolume() As Single, ByRef afOpen() As Single, ByRef afClose() As Single)

        Dim alColor() As Integer
        Dim bColor As Boolean
        Dim lColorIndex As Integer
        Dim lStartRec As Integer
        Dim lEndRec As Integer
        Dim i As Integer

        If lNumRec <= 0 Then Exit Sub

        ' Buffers are cleared before the mode check below, so in window or transaction-entry mode
        ' the volume buffer ends up empty rather than holding old bars.
        If bLastbar Then
            '----------------------------------------
            'Added this to draw last bar in coloured when new transaction
            '----------------------------------------
            lStartRec = moDP.FindRecordByTBO(lEndTBO)
            lEndRec = lStartRec
            moPicture.ClearBuffer(mlVolumeBuffer2)
            moPicture.EnableBuffer(mlVolumeBuffer2, True, mlVolumeScale)
            If lEndRec < 0 Or lEndRec > lNumRec Then
                Exit Sub
            End If
        Else
            lStartRec = 0
            lEndRec = lNumRec - 2
            moPicture.ClearBuffer(mlVolumeBuffer)
            moPicture.EnableBuffer(mlVolumeBuffer, True, mlVolumeScale)
        End If


        'Don't draw if we are in window mode or if we are in the transaction screen
        If goGlobals.Mode = enuMode_Window Or goGlobals.Mode = enuMode_TransactionEntry Then Exit Sub

        'sets if there are array colors or not
        bColor = moTemplate.GetColorArray(moDP, enuPCDChartZone.enuChartVolume, "Volume", lStartRec, lEndRec, alColor)

        For i = lStartRec To lEndRec
            'Calculates the correct color
            If afClose(i) > afOpen(i) Then
                lColorIndex = mlColorVolumeUp
            Else
                lColorIndex = mlColorVolumeDown
            End If

            If bColor AndAlso alColor(i) <> -1 Then
                lColorIndex = CUtility.ReverseColor(alColor(i))
            End If

            ' Each volume bar runs from 0 up to the volume value.
            moPicture.Line(0, alTBO(i), 0, alTBO(i), afVolume(i), lColorIndex)
        Next i

        'Leaving so get rid of the array
        Erase alColor

    End Sub

    '----------------------------------------------------------------------
    'DRAW SIGNALS-LAYER METHODS
    '----------------------------------------------------------------------

    Private Sub DrawSID(ByVal lEndTBO As Integer, ByVal lNumRec As Integer)

        ' Clearing the buffer and resizing come before the early exits. A chart that is too small,
        ' or has signals hidden, therefore keeps an empty signal buffer and all-zero index arrays.
        moPicture.ClearBuffer(mlSignalsBuffer)
        moPicture.EnableBuffer(mlSignalsBuffer, True, mlSignalsScale)

        'Reinitialize vector index
        ReDim malSignalLines(lNumRec)
        ' Sized lNumRec + 1 (indices 0 to lNumRec) because totals for record r are stored at slot
        ' r + 1.
        ReDim malSignalVertices(lNumRec)

        'better to use mfSMALLESTWIDTH variable to test for complete signal (boat, upright trim tab and dropdown) display
        If matScales(0).tDevScale.fWidth < mfSMALLESTWIDTH Or matScales(0).tDevScale.fHeight < 75 Or lNumRec <= 0 Then Exit Sub
        If mbSignalsVisible = False Then Exit Sub

        Dim alSignals() As Integer
        Dim alSignalTBO() As Integer
        Dim alTBO() As Integer
        Dim aiPriceTicks() As Short
        Dim aiPriceTicks2() As Short
        Dim lNumSignals As Integer

        Dim oSig As AlbeTix.INSVotingSignals

        If Not (moAnalyze Is Nothing) Then
            ' Without moAnalyze, oSig stays Nothing and no signals are drawn.
            oSig = moAnalyze.SignalsPC(goVote.BestStrategy, mnPeriodicity, mnCompression)
        End If

        If Not (oSig Is Nothing) Then

            lNumSignals = oSig.VotedSignals(mnPeriodicity, mnCompression, alSignalTBO, alSignals, aiPriceTicks, aiPriceTicks2)

            If lNumSignals > 0 Then
                ' Despite their names, alSignalTBO carries the signal flags and alSignals the
                ' record numbers: that is the order in which GetTBOArraySignals (anSig, anRec) and
                ' DrawSignals (alSig, anRec) take them. If the last record number is not below
                ' NumRec, the signal arrays are cut back to the leading in-range entries.
                If CType(moDP, AlbeTix.CNSDPBase).NumRec <= alSignals(lNumSignals - 1) Then
                    ' Example: records {5, 40, 98, 101} with NumRec 100 keep 3 signals. If the
                    ' first record is already out of range the count becomes 0, the arrays become
                    ' empty, and GetTBOArraySignals then returns False.
                    lNumSignals = ReCalculateNumSigs(lNumSignals, alSignals)
                    ReDim Preserve alSignals(lNumSignals - 1)
                    ReDim Preserve alSignalTBO(lNumSignals - 1)
                    ReDim Preserve aiPriceTicks(lNumRec - 1)
                    ReDim Preserve aiPriceTicks2(lNumRec - 1)
                End If
            End If

            ' added GetTBOArraySignals to get TBO match between price period and signals period
            If Not GetTBOArraySignals(mnPeriodicity, mnCompression, alSignalTBO, alSignals, lNumSignals, alTBO) Then Exit Sub

            'Draw the signals
            DrawSignals(0, lNumRec - 1, alTBO, alSignalTBO, alSignals, lNumSignals, malSignalLines, malSignalVertices)
        End If

    End Sub

    ''' <summary>
    ''' Returns how many leading entries of anRec lie below NumRec. It stops at the first entry that
    ''' does not, so it relies on record numbers being in ascending order; any in-range entry after
    ''' that one is dropped as well.
    ''' </summary>
    Private Function ReCalculateNumSigs(ByVal lNumSignals As Integer, ByRef anRec() As Integer) As Integer
        Dim i As Integer

        For i = 0 To lNumSignals - 1
            If CType(moDP, AlbeTix.CNSDPBase).NumRec <= anRec(i) Then
                ReCalculateNumSigs = i
                Exit Function
            End If
        Next i

        ReCalculateNumSigs = lNumSignals
    End Function

    ''' <summary>
    ''' Turns signal record numbers into TBOs on this chart's axis. With the same periodicity and
    ''' compression the record numbers index moDP directly. Otherwise each signal's date is read
    ''' from the data provider of the signals' time frame and looked up in moDP by date. Signals
    ''' that find no record are dropped, and anSig, anRec and alTBO are compacted in step, anRec
    ''' taking the matched chart record. lNumSig is ByRef and returns the new count.
    ''' </summary>
    Private Function GetTBOArraySignals(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, _
                                        ByRef anSig() As Integer, ByRef anRec() As Integer, _
                                        ByRef lNumSig As Integer, ByRef alTBO() As Integer) As Boolean

        'Used to convert date array to TBO array for signals; changes are also returned in the signals array
        Dim i As Integer
        Dim lLabel As Integer
        Dim oDPORM As AlbeTix.CNSDPBase
        Dim lRecNo As Integer

        Dim lNumNewSig As Integer

        Try
            GetTBOArraySignals = False

            If lNumSig = 0 Then Exit Function
            lLabel = 1

            'Make a TBO array of the correct size
            ReDim alTBO(lNumSig - 1)

            'Fill in the array
            If nPeriodicity = CType(moDP, AlbeTix.CNSDPBase).Periodicity And nCompression = CType(moDP, AlbeTix.CNSDPBase).Compression Then
                'No convert necessary
                lLabel = 2

                For i = 0 To lNumSig - 1
                    lRecNo = anRec(i)
                    alTBO(i) = moDP.TBO(lRecNo)
                Next i
                lLabel = 3

                GetTBOArraySignals = True
                Exit Function
            End If

            lLabel = 10
            oDPORM = CType(moDP, AlbeTix.CNSDPBase).GetDP(enuDPConfirmation.enuDPRealTime, nPeriodicity, nCompression)

            If oDPORM Is Nothing Then Exit Function


            lLabel = 11
            For i = 0 To lNumSig - 1
                lLabel = mnFIBAREAWIDTHPX

                lRecNo = CType(moDP, AlbeTix.CNSDPBase).FindRecordByDate(oDPORM.Date(anRec(i)))

                ' A miss gives -1 and is dropped; a match at any record, record 0 included, is kept.
                If lRecNo >= 0 Then
                    lLabel = 13
                    alTBO(lNumNewSig) = moDP.TBO(lRecNo)

                    ' Compaction in place is sound because lNumNewSig never passes i, so no entry
                    ' is overwritten before it is read.
                    anSig(lNumNewSig) = anSig(i)
                    anRec(lNumNewSig) = lRecNo
                    lNumNewSig = lNumNewSig + 1
                End If
            Next i

            'Turn the arrays to their new size
            lLabel = 14
            ' When nothing matched, the arrays keep their old size, but lNumSig becomes 0 and the
            ' result is False. When everything matched, no resize is needed.
            If lNumNewSig > 0 And lNumSig <> lNumNewSig Then
                ReDim Preserve alTBO(lNumNewSig - 1)
                ReDim Preserve anSig(lNumNewSig - 1)
                ReDim Preserve anRec(lNumNewSig - 1)
            End If
            lNumSig = lNumNewSig

            lLabel = 15
            GetTBOArraySignals = lNumSig > 0

        Catch ex As Exception
            ' lLabel is only a progress marker for this log line. The exception is logged and then
            ' passed on to the caller.
            AlbeTix.modOTError.Log("CChart.GetTBOArraySignals Label: " & lLabel _
                                      & "; " & lRecNo & "; " & CType(moDP, AlbeTix.CNSDPBase).NumRec & "; " & lNumSig & "; " _
                                      & UBound(anRec))
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Stores, per chart record, the running line and vertex totals reached after a trading or
    ''' order line. These go into alSigLines and alSigVertices, walking back from the current
    ''' signal's record toward the previous signal's record. Nothing is stored for the first signal,
    ''' for zero totals, for an empty or reversed span, or when the entry lies after the current
    ''' record.
    ''' </summary>
    Private Sub FillSignalDrawLineInfo(ByVal nCurSigIndex As Integer, _
                                       ByVal lTBOEntry As Integer, _
                                       ByVal lTBOExit As Integer, _
                                       ByVal lTotalLineNum As Integer, _
                                       ByVal lTotalVertices As Integer, _
                                       ByRef anRec() As Integer, _
                                       ByRef alSig() As Integer, _
                                       ByRef alSigLines() As Integer, _
                                       ByRef alSigVertices() As Integer)

        Dim lLine As Integer
        Dim bFound As Boolean

        'exit conditions
        If nCurSigIndex <= 0 Then Exit Sub
        If lTotalVertices = 0 And lTotalLineNum = 0 Then Exit Sub
        If lTBOEntry >= lTBOExit Then Exit Sub
        If moDP.FindRecordByTBO(lTBOEntry) > anRec(nCurSigIndex) Then Exit Sub

        bFound = False

        For lLine = anRec(nCurSigIndex) To anRec(nCurSigIndex - 1) Step -1
            ' In effect: when the previous signal has none of the 1536 bits, slots from anRec(n)
            ' back toward anRec(n - 1) are filled until one already holds a value. When it has any
            ' of them, the slots from the exit record + 1 back to the entry record + 1 are
            ' overwritten regardless.
            If (alSig(nCurSigIndex - 1) And 1536) = 0 Then
                If alSigLines(lLine) = 0 Then Continue For
                bFound = True
                Exit For
            Else
                bFound = True
                Exit For
            End If
        Next

        If bFound Then
            If (alSig(nCurSigIndex - 1) And 1536) = 0 Then
                For lLine = anRec(nCurSigIndex) To anRec(nCurSigIndex - 1) Step -1
                    If alSigLines(lLine) <> 0 Then Exit For
                    alSigLines(lLine) = lTotalLineNum
                    alSigVertices(lLine) = lTotalVertices
                Next
            Else
                ' The +1 matches DrawSignals, which stores totals for record r at slot r + 1. The
                ' exit record + 1 must therefore stay within the lNumRec + 1 slots sized in
                ' DrawSID.
                For lLine = moDP.FindRecordByTBO(lTBOExit) + 1 To moDP.FindRecordByTBO(lTBOEntry) + 1 Step -1
                    alSigLines(lLine) = lTotalLineNum
                    alSigVertices(lLine) = lTotalVertices
                Next
            End If
        End If

        If Not bFound Then
            For lLine = anRec(nCurSigIndex) To anRec(nCurSigIndex - 1) Step -1
                If alSigLines(lLine) <> 0 Then Exit For
                alSigLines(lLine) = lTotalLineNum
                alSigVertices(lLine) = lTotalVertices
            Next
        End If

    End Sub

    ''' <summary>
    ''' Walks every signal. It draws the marker of each signal that falls in the visible TBO window.
    ''' For every signal after the first, it draws the trading line, the entry-delay line and the
    ''' exit-delay line that end at it. The running line and vertex totals are recorded per record
    ''' so that drawing can later be related to record positions.
    ''' </summary>
    Private Sub DrawSignals(ByVal lStartRec As Integer, _
                            ByVal lEndRec As Integer, _
                            ByRef alTBO() As Integer, _
                            ByRef alSig() As Integer, _
                            ByRef anRec() As Integer, _
                            ByVal lNumSigs As Integer, _
                            ByRef alSignalLines() As Integer, _
                            ByRef alSignalVertices() As Integer)

        Dim bExpired As Boolean
        Dim bStop As Boolean
        Dim bDrawSignal As Boolean
        Dim bLastSignalIsExit As Boolean

        Dim lTotalVertices As Integer
        Dim lTotalLineNum As Integer
        Dim i As Integer
        Dim lNumLines As Integer
        Dim lNumVertices As Integer

        'Purpose:   Draw the trading signals

        'Catch the first signal before a starting
        '   if there is one in the array
        'Draw in the signal at the start of the array
        'Then if there is an exit on the match,
        '   draw in the exit signal
        'If there is an exit and an entry overlap,
        '   draw the exit first, then the trading
        '   line then the entry
        'Stop drawing signals when the end of the screen
        '   or the end of the array is reached
        'Draw in the line between two buy/sell signals or
        'Draw in the line between a signal and the original buy order
        'Draw in the line between an exit signal and the original exit order

        Dim lSignal As Integer              'Loop variable
        Dim lLastEntry As Integer           'Required to draw dotted lines, prevent re-drawing line under a line that covers many signals
        Dim lLastExitDelay As Integer       'Required to draw dotted lines, prevent re-drawing after exit allready exited
        Dim lLastEntryDelay As Integer      'Required to draw dotted lines, prevent re-drawing after entry
        Dim lOrderLineTBO1 As Integer
        Dim lOrderLineTBO2 As Integer
        Dim lDateSignal As Integer         'Index of last date
        Dim bSignalIsPending As Boolean    'Current signal is a pending signal
        Dim bLongSignal As Boolean         'Entry and exit lines color
        Dim bDropDownLine As Boolean
        Dim lEndOrderLineX As Integer
        Dim lEndOrderLineY As Integer
        Dim i_SupArray As Integer
        'Tracking
        lTotalLineNum = malSignalLines(lStartRec)
        lTotalVertices = malSignalVertices(lStartRec)

        'Have to improve, too slow
        'find the first date in view
        For i = 0 To lNumSigs - 1
            'Found the first date
            If anRec(i) > lStartRec Then Exit For
        Next i

        For lSignal = 0 To lNumSigs - 1
            'Calculate whether the current signal is pending
            bSignalIsPending = IsPendingSignal(alTBO(lSignal), alSig(lSignal))

            If (alSig(lSignal) <> 0) And alTBO(lSignal) >= mlTBOLeftDate And alTBO(lSignal) <= mlTBORightDate Then
                'Draw the signal
                DrawSig(alSig(lSignal), bSignalIsPending, CSng(alTBO(lSignal)), 0, mbShowReinforcedSignals, lNumLines, lNumVertices)

                'Keep track of the array indicies
                lTotalLineNum = lTotalLineNum + lNumLines
                lTotalVertices = lTotalVertices + lNumVertices
            End If

            If lSignal > 0 Then

                'Draw the tradingline if there is any
                '  the pending signal holds only for the case mbShowPendingSignals = true;
                '  in order to hide some pending trading line (not the entry and exit lines which are hidden via their own settings)
                '  the mbShowPendingSignals must be false.
                If GetTradingLine(lSignal, alSig, alTBO, lNumSigs, lOrderLineTBO1, lOrderLineTBO2, bSignalIsPending, bLongSignal, bDropDownLine) Then
                    ' lOrderLineTBO1, lOrderLineTBO2 and bLongSignal are shared by the three Get*
                    ' calls. Each call overwrites them only when it returns True.
                    DrawTradingLine(bLongSignal, lOrderLineTBO1, lOrderLineTBO2, alTBO(lSignal), 0, bDropDownLine, lNumLines, lNumVertices)

                    'Initialize the lLastEntry to 0
                    'as long as the entry line is not over this exit, lLastEntry will always be 0
                    lLastEntry = 0

                    'Keep track of the array indicies
                    lTotalLineNum = lTotalLineNum + lNumLines
                    lTotalVertices = lTotalVertices + lNumVertices

                    'Keep track of the arrays indexes
                    FillSignalDrawLineInfo(lSignal, lOrderLineTBO1, lOrderLineTBO2, lTotalLineNum, lTotalVertices, anRec, alSig, alSignalLines, alSignalVertices)
                End If

                'Draw the EntryOrderline if there is any and complete with other parameters left from the Tradingline
                If mbShowEntryDelays Then
                    If GetEntryOrderLine(lSignal, alSig, alTBO, lNumSigs, lOrderLineTBO1, lOrderLineTBO2, bLongSignal) Then
                        DrawOrderLine(bLongSignal, False, lOrderLineTBO1, lOrderLineTBO2, alTBO(lSignal), 0, lNumLines, lNumVertices)

                        'Initialize the lLastEntryDelay to 0
                        'as long as the exit line is not over this entry, lLastEntryDelay will always be 0
                        lLastEntryDelay = 0

                        'Keep track of the array indicies
                        lTotalLineNum = lTotalLineNum + lNumLines
                        lTotalVertices = lTotalVertices + lNumVertices

                        'Keep track of the arrays indexes
                        FillSignalDrawLineInfo(lSignal, lOrderLineTBO1, lOrderLineTBO2, lTotalLineNum, lTotalVertices, anRec, alSig, alSignalLines, alSignalVertices)
                    End If
                End If

                'Draw the exit delay order line if there is any
                If mbShowExitDelays Then
                    If GetExitOrderLine(lSignal, alSig, alTBO, lNumSigs, lOrderLineTBO1, lOrderLineTBO2, bLongSignal) Then
                        DrawOrderLine(bLongSignal, True, lOrderLineTBO1, lOrderLineTBO2, alTBO(lSignal), 0, lNumLines, lNumVertices)

                        'Initialize the lLastExitDelay to 0
                        'as long as the exit line is not over this entry, lLastExitDelay will always be 0
                        lLastExitDelay = 0

                        'Keep track of the array indicies
                        lTotalLineNum = lTotalLineNum + lNumLines
                        lTotalVertices = lTotalVertices + lNumVertices

                        'Keep track of the arrays indexes
                        FillSignalDrawLineInfo(lSignal, lOrderLineTBO1, lOrderLineTBO2, lTotalLineNum, lTotalVertices, anRec, alSig, alSignalLines, alSignalVertices)
                    End If
                End If
            End If

            'Check to see if this signal is too far to the right
            If alTBO(lSignal) > mlTBORightDate Then
                ' Stops only when no entry, entry delay or exit delay is still open. A line that
                ' starts in view and ends right of it is therefore still drawn, clamped to
                ' mlTBORightDate by its Get* function.
                If lLastEntry = 0 And lLastExitDelay = 0 And lLastEntryDelay = 0 Then
                    bStop = True
                    Exit For
                End If
            End If

            ' These are set after the stop test, so the signal that triggers the stop never marks
            ' itself as open.
            If (alSig(lSignal) And 496) > 0 Then
                lLastEntry = lSignal
            End If

            If mbShowExitDelays And Not ((alSig(lSignal) And 786432) = 0) Then
                lLastExitDelay = lSignal
            End If

            If mbShowEntryDelays And Not ((alSig(lSignal) And 196608) = 0) Then
                lLastEntryDelay = lSignal
            End If

            'Keep track of the arrays indexes
            alSignalLines(anRec(lSignal) + 1) = lTotalLineNum
            alSignalVertices(anRec(lSignal) + 1) = lTotalVertices

        Next lSignal

        ' This section updates index and vertex number variables not in line with data already calculated
        If Not bStop Then
            ' Reads anRec(0), so at least one signal must exist; DrawSID reaches here only after
            ' GetTBOArraySignals returned True.
            For lSignal = anRec(0) + 1 To lEndRec + 1
                If alSignalLines(lSignal) = 0 Then
                    alSignalLines(lSignal) = alSignalLines(lSignal - 1)
                    alSignalVertices(lSignal) = alSignalVertices(lSignal - 1)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' True when the current signal has a 786432 bit and no 496 bit, and the previous signal has a
    ''' 496 bit. The span is clamped to the visible window, and bLong comes from the 262144 bit of
    ''' the current signal. On False the ByRef outputs are left untouched.
    ''' </summary>
    Private Function GetExitOrderLine(ByVal n As Integer, ByRef anSig() As Integer, _
                                       ByRef alTBO() As Integer, ByVal lNumSignals As Integer, _
                                       ByRef lTBO1 As Integer, ByRef lTBO2 As Integer, _
                                       ByRef bLong As Boolean) As Boolean
        'Purpose: Check the current signal to see if it is an exit signal
        '        Also check to see if the trading line for that signal was already draw
        GetExitOrderLine = False
        If n > 0 Then
            If Not ((anSig(n) And 786432) = 0) Then
                If (anSig(n) And 496) = 0 Then
                    If ((anSig(n - 1) And 496) <> 0) Then
                        lTBO1 = modUtility.TIIf((alTBO(n - 1) < mlTBOLeftDate), mlTBOLeftDate, alTBO(n - 1))
                        lTBO2 = modUtility.TIIf((alTBO(n) > mlTBORightDate), mlTBORightDate, alTBO(n))
                        bLong = Not ((anSig(n) And 262144) = 0)
                        GetExitOrderLine = True
                    Else
                        GetExitOrderLine = False
                    End If
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' True when the current signal has a 196608 bit and no 7 bit, the previous one has a 7 bit,
    ''' and the current TBO is strictly right of the left edge. bLong comes from bit 1 of the
    ''' previous signal.
    ''' </summary>
    Private Function GetEntryOrderLine(ByVal n As Integer, ByRef anSig() As Integer, _
                                           ByRef alTBO() As Integer, ByVal lNumSignals As Integer, _
                                           ByRef lTBO1 As Integer, ByRef lTBO2 As Integer, _
                                           ByRef bLong As Boolean) As Boolean
        'Purpose: Check the current signal to see if it is an entry signal and also check
        '        if the trading line for that signal was already draw
        'This is very like "GetTradingLine" but the dotted line have to be followed by
        '   the entry signal line.
        GetEntryOrderLine = False
        If n > 0 Then
            If Not ((anSig(n) And 196608) = 0) Then
                If (anSig(n) And 7) = 0 Then
                    If ((anSig(n - 1) And 7) <> 0) Then
                        'Dotted line are drawn if previous exit
                        If alTBO(n) > mlTBOLeftDate Then
                            lTBO1 = modUtility.TIIf((alTBO(n - 1) < mlTBOLeftDate), mlTBOLeftDate, alTBO(n - 1))
                            lTBO2 = modUtility.TIIf((alTBO(n) > mlTBORightDate), mlTBORightDate, alTBO(n))
                            bLong = Not ((anSig(n - 1) And 1) = 0)
                            GetEntryOrderLine = True
                        Else
                            GetEntryOrderLine = False
                        End If
                    Else
                        GetEntryOrderLine = False
                    End If
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Draws a dashed delay line. Exit lines sit at mid-height in mlEXITCOLOR whatever bLong is.
    ''' Entry lines sit at the top of the signal area when long and at the bottom when short.
    ''' Negative, equal or reversed spans draw nothing and report zero lines.
    ''' </summary>
    Private Sub DrawOrderLine(ByVal bLong As Boolean, ByVal bExit As Boolean, ByVal fTBOEntry As Single, ByVal fTBOExit As Single, _
                ByVal fX As Single, ByVal fY As Single, ByRef lNumLines As Integer, ByRef lNumVertices As Integer)

        Dim fHeight As Single, fLineHeight As Single, fMaxX As Single, fMaxY As Single, fMinY As Single
        Dim lColor As Integer
        Dim fLineYCoor As Single

        'Initialize number of lines/vertices
        lNumLines = 0
        lNumVertices = 0

        'Check for correct input
        If fTBOEntry < 0 Or fTBOExit < 0 Then Exit Sub
        If fTBOEntry >= fTBOExit Then Exit Sub

        'Calculate rectangle for the signals
        CalculateSignalArea(fX, fY, fMaxX, fMinY, fMaxY, fLineHeight)

        'Determine the color
        If bExit Then
            'If this is an exit order line then the position does not mater only the color which has to be
            '   base on bLong which gives the position of the entry line (even if we exit a sell we draw it half)
            lColor = mlEXITCOLOR
            fLineYCoor = fMinY + fLineHeight / 2

        Else  'Entry order line
            lColor = modUtility.TIIf(bLong, mlLONGCOLOR, mlSHORTCOLOR)
            fLineYCoor = modUtility.TIIf(bLong, fMinY + fLineHeight, fMinY)
        End If

        DrawDashedLine(fTBOEntry, fLineYCoor, fTBOExit, fLineYCoor, lColor, lNumLines)

        'Some bookkeeping
        If Not moPicture.API Then
            'Each line added to the array is a line and two vertices
            lNumVertices = 0
        End If

    End Sub

    ''' <summary>
    ''' Draws a solid position line, at the top when long and at the bottom when short. With
    ''' bDropDown it adds a vertical drop at the exit to mid-height. Line counts are kept only when
    ''' moPicture.API is False: 2 with a dropdown, 1 without. With API both counts stay 0.
    ''' </summary>
    Private Sub DrawTradingLine(ByVal bLong As Boolean, ByVal fTBOEntry As Single, ByVal fTBOExit As Single, _
            ByVal fX As Single, ByVal fYmid As Single, ByVal bDropDown As Boolean, ByRef lNumLines As Integer, ByRef lNumVertices As Integer)

        Dim fHeight As Single, fLineHeight As Single, fMaxX As Single, fMaxY As Single, fMinY As Single
        Dim lColor As Integer
        Dim fLineYCoor As Single

        'Initialize number of lines/vertices
        lNumLines = 0
        lNumVertices = 0

        'Check for correct input
        If fTBOEntry < 0 Or fTBOExit < 0 Then Exit Sub
        If fTBOEntry >= fTBOExit Then Exit Sub

        'Calculate rectangle for the signals
        CalculateSignalArea(fX, fYmid, fMaxX, fMinY, fMaxY, fLineHeight)

        lColor = modUtility.TIIf(bLong, mlLONGCOLOR, mlSHORTCOLOR)
        fLineYCoor = modUtility.TIIf(bLong, fMinY + fLineHeight, fMinY)

        'Draw the delay line
        moPicture.Line(0, fTBOEntry, fLineYCoor, fTBOExit, fLineYCoor, lColor)

        If bDropDown Then
            'Draw a vertical drop
            moPicture.Line(0, fTBOExit, fLineYCoor, fTBOExit, fMinY + fLineHeight / 2, lColor)
            If Not moPicture.API Then
                ' Set here and then incremented below, giving 2 lines for a dropdown.
                lNumLines = 1
            End If
        End If

        'Some bookkeeping
        If Not moPicture.API Then
            lNumLines = lNumLines + 1
            lNumVertices = 0
        End If

    End Sub

    Private Function GetTradingLine(ByVal n As Integer, ByRef anSig() As Integer, _
                                    ByRef alTBO() As Integer, ByVal lNumSignals As Integer, _
                                    ByRef lTBO1 As Integer, ByRef lTBO2 As Integer, _
                                    ByVal bPendingSignals As Boolean, ByRef bLong As Boolean, ByRef bDropDown As Boolean) As Boolean

        'Purpose:   If the current signal is a buy or a sell, draw the trading
        '           line for the open position. It is only drawn if the open 
        '           position was not terminated by a buy or sell of the opposite
        '           color. In this case an exit signal marks it 

        Dim lSignalTypes As Integer     'Add or subtract the exit signal
        Dim i_entrySig As Integer
        Dim i_exitSig As Integer
        Dim lEntrySig As Integer
        Dim lExitSig As Integer

        'Exiting this function without entering the DO loop sets this to FALSE
        GetTradingLine = False

        'Only go on to draw the trading line if this is the end of a position
        If n <= 0 Then Exit Function

        'Only go on to draw the trading line if this is a buy or a sell
        If mbShowExitDelays Then
            ' With exit delays shown, a different mask decides which signals can end a trading
            ' line.
            lSignalTypes = 786448
        Else
            lSignalTypes = 496
        End If
        If (anSig(n) And lSignalTypes) = 0 Then Exit Function

        'Do not draw a trading line if there are Exit (pending or not)and delayed Entry signals and either,
        '   a) The user wants to show pending but this is not one or,
        '   b) The user does not want to show pending - so any is not shown -  and we don't have the type we need.
        If mbShowEntryDelays Then
            If Not ((anSig(n) And 251658240) = 0) And _
               Not ((anSig(n) And 1048576) = 0) Then
                ' Skips the line when the current signal has bits in both masks and either pending
                ' signals are not being shown or it has no pending type.
                If Not bPendingSignals Or GetThePendingSignalType(anSig(n)) = 0 Then GoTo Exit_GetTradingLine
            End If
        End If

        'Go back to the last entry signal
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer

        ' When the loop runs out, i ends at -1, one step past its end value, so i >= 0 below means
        ' an entry was found. The search starts at the signal before n.
        For i = n - 1 To 0 Step -1
            If mbShowEntryDelays Then
                If Not ((anSig(i) And 196608) = 0) And ((anSig(i) And 14336) = 0) Then Exit For
            Else
                If ((anSig(i) And 7) <> 0) Then Exit For
            End If
        Next

        'There may not be a signal above for reverse (Do not add: And i >=0)
        If i >= 0 Then

            'Determine which color to use for this trading line
            If mbShowEntryDelays Then
                bLong = Not ((anSig(i) And 65536) = 0)
            Else
                bLong = Not ((anSig(i) And 1) = 0)
            End If
            lEntrySig = anSig(n) And 496
            lExitSig = anSig(n) And 251658240

            'Check to see if the size of the dropdown should be the length (do not draw the top part)
            bDropDown = lExitSig <> 251658240 And lEntrySig <> 496

            'Draw the position if the dates are different
            'Get the two dates
            lTBO1 = alTBO(i)
            lTBO2 = alTBO(n)

            If lTBO1 <> lTBO2 Then
                'Do not draw off the end
                If lTBO2 > mlTBORightDate Then
                    ' The line is clamped to the right edge, and its dropdown is dropped because
                    ' its real end is off screen.
                    lTBO2 = mlTBORightDate
                    'Do not draw a dropdown for the last signal
                    bDropDown = False
                End If

                'Do not draw off the left of the graph
                If lTBO1 < mlTBOLeftDate Then lTBO1 = mlTBOLeftDate

            Else
                'Do not draw the equal time signals
                GetTradingLine = False
                Exit Function

            End If

            'Draw the trading line
            GetTradingLine = True


        End If

Exit_GetTradingLine:
    End Function


End Class
