' Lays out a chart window by dividing its device rectangle into named areas and giving each area a
' user coordinate range, then builds picture scales from that layout. CalculateAreas measures the
' text each strip needs and fixes the price scale column width, which it reports through
' ScaleWidthChanged. It then stores device rectangles into matScales from the title row downwards,
' calls CalculateControlArea for the window buttons, and finally sets the user ranges.
' CreatePictureScales reads matScales, so it has to run after CalculateAreas. PixelOffsetX and
' PixelOffsetY also read matScales to turn pixel distances into user units, and DebugAreas draws a
' pair of diagonals through each area.
Option Strict Off
Option Explicit On
Imports OTUtility2008
Imports AlbeTix
Imports Microsoft.VisualBasic.Compatibility
Imports VB = Microsoft.VisualBasic
Partial Public Class CChart
	Implements AlbeTix.INSChart, AlbeTix.IOTGraph, AlbeTix.IOTDataNotify, AlbeTix.IOTAnalyzeNotify, AlbeTix.IOTPicture, AlbeTix.IOTGraphManager, AlbeTix.IOTGraphNotify, System.IDisposable

	''' <summary>
	''' Runs the full layout for one chart rectangle. When bForceLongButtons is False it first calls
	''' itself once with True, which lays the chart out with long button labels, and then asks
	''' ShortButtons whether to switch to short ones. Because the inner call passes True, the
	''' recursion is exactly one level deep and the whole layout is computed twice. lPriceHeight
	''' holds the pixel width of the price scale column, not a height.
	''' </summary>
	Private Sub CalculateAreas(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal fMinPrice As Single, ByVal fMaxPrice As Single, ByVal fClosePrice As Single, ByVal fMaxVolume As Single, ByVal lStartTBO As Integer, ByVal lEndTBO As Integer, ByVal bForceLongButtons As Boolean)
		'Calculate the height of all areas, and the pixel offsets of the y axis's

		Dim bShortButtons As Boolean

		Dim lArea As Integer
		Dim fTitleAreaHeight As Single
		Dim fDateAreaHeight As Single

		Dim lSignalsHeight As Integer
        Dim fFibRtWidth As Single, fFibMidWidth As Single, fFibLftWidth As Single
		Dim lChevronWidth As Integer
		Dim lFullPlotAreaHeight As Integer
		Dim lPriceHeight As Integer
		Dim lChevronAreaPixelWidth As Integer

		Dim fText As Single
		Dim fTitleAreaWidth As Single

		Dim lControlAreaWidth As Integer

		Dim oPeriod As CPeriod

		oPeriod = New CPeriod

		lPriceHeight = DrawPriceScale(False, True, fHeight - fTitleAreaHeight - fDateAreaHeight - fHeight * matPlotInfo(nVOLUMEPLOT).fHeightPercent, fMinPrice, fMaxPrice, fClosePrice, True)

		lFullPlotAreaHeight = DrawVolumeScale(False, fMaxVolume)
		lPriceHeight = IIf(lFullPlotAreaHeight > lPriceHeight, lFullPlotAreaHeight, lPriceHeight)

		' Title height is 1x height of one pixel, but enlarge testfont to see if larger font will fit in that space
		fTitleAreaHeight = DrawTitle(False)
		' Puts a floor of 14 device pixels on the title row, with mfOnePixelSizeY converting
		' pixels to picture units. The control row below it is the title height plus 2 pixels,
		' rounded to Integer, and it drops to zero in OTLiteLE mode.
		fTitleAreaHeight = IIf(fTitleAreaHeight < 14 * mfOnePixelSizeY, 14 * mfOnePixelSizeY, fTitleAreaHeight)
		lControlAreaWidth = fTitleAreaHeight + 2 * mfOnePixelSizeY
		If goGlobals.Mode = enuMode.OTLiteLE Then
			lControlAreaWidth = 0
		End If

		' Date area height is determined by Volume symbol width, TBO label height, etc.
		fDateAreaHeight = DrawDateScale(lStartTBO, lEndTBO, False, False, fWidth)

		' Adjust price height because it's shorter than volume. Both need enough room for pixel(s) to scroll.
		Dim lPixelHeight As Integer = 3 * (fTitleAreaHeight - 2) + 1
		' Sets a minimum width for the scale column that is tied to the title height. With a title
		' height of 14, lPixelHeight = 3*(14-2)+1 = 37, so the column is never narrower than 37.
		lPriceHeight = IIf(lPriceHeight > lPixelHeight, lPriceHeight, lPixelHeight)

		'Add area for the signals, unless the signals are not visible
		lSignalsHeight = IIf(mbSignalsVisible, 14, 0)

		'If the Fibonacci button has been pressed, we already know how much space
		'we have to give the scale for draw the Fibonacci planes
		fFibLftWidth = IIf(goPatternMgr.FibonacciEnabled(enuTerm.enuLongTerm), 12 * mfOnePixelSizeX, 0)
		' Each enabled Fibonacci term adds a strip 12 pixels wide, so the three strips together
		' take 0, 12, 24 or 36 pixels.
		fFibMidWidth = IIf(goPatternMgr.FibonacciEnabled(enuTerm.enuMediumTerm), 12 * mfOnePixelSizeX, 0)
        fFibRtWidth = IIf(goPatternMgr.FibonacciEnabled(enuTerm.enuShortTerm), 12 * mfOnePixelSizeX, 0)

		'If the chevron area is narrower than the text, we need to give the chevron
		'area the text area's width information
		lChevronWidth = ChevronWidth
		' This check applies only when the scale sits at the right. It keeps the chevron width no
		' larger than the scale column, which is why the chevron can later share that column's x
		' origin.
		If lChevronWidth > lPriceHeight And Not mbScaleAtLeft Then
			lPriceHeight = lChevronWidth
		End If

        ' Sets the minimum offset of the price area from the right edge. For example, a 50-pixel
        ' scale at the right with all three Fibonacci strips on gives 50+36 = 86. At the left the
        ' strips are excluded, so the offset is just 50.
        mnMinPriceAreaPixelOffset = lPriceHeight + IIf(mbScaleAtLeft, 0, fFibRtWidth + fFibMidWidth + fFibLftWidth)

		'Check if the Broker DLL needs a greater height for the chevron area. If so, let
		'it dictate the width requirement
		lChevronAreaPixelWidth = goBrokerManager.ChevronAreaWidth(msChartID, Me, moDP)
		' When the scale is at the right, the broker's chevron width can only widen the offset.
		' When it is at the left, a nonzero broker width replaces the chevron width, and a zero
		' return keeps ChevronWidth.
		If Not mbScaleAtLeft Then
			If lChevronAreaPixelWidth > mnMinPriceAreaPixelOffset Then
				mnMinPriceAreaPixelOffset = lChevronAreaPixelWidth
			End If
		Else
			If lChevronAreaPixelWidth <> 0 Then
				lChevronWidth = lChevronAreaPixelWidth
			End If
		End If

		'Check if the user has made the price area wider than the text requires. If so
		'allow that for MinPriceAreaHeight.
		If mnUserPriceAreaPixelOffset > mnMinPriceAreaPixelOffset Then
			mnMinPriceAreaPixelOffset = mnUserPriceAreaPixelOffset
		End If

		'Check if the Fibonacci areas changed size, and forewarn the broker
		'module so it can move or hide components as required. This must be
		'done before price area is allocated (foreward reference)
		If MinPriceAreaPixelOffset <> mnPriceAreaPixelOffset Or mnFibAreaPixelWidth <> fFibLftWidth + fFibMidWidth + fFibRtWidth Then
			mnFibAreaPixelWidth = fFibLftWidth + fFibMidWidth + fFibRtWidth
			RaiseEvent ScaleWidthChanged()
		End If

		'Leave room for the volume scale, if necessary.
		'  Detect if scale has been resized from original default. If resized, force
		'  volume scale second with enough room.
        If mnPriceAreaPixelOffset > lPriceHeight Then
            lPriceHeight = mnPriceAreaPixelOffset - IIf(mbScaleAtLeft, 0, fFibRtWidth + fFibMidWidth + fFibLftWidth)
        End If

		'If we are forcing the short buttons, do nothing, otherwise calculate as if the price
		'area is the same width as the volume area
		If bForceLongButtons Then
			bShortButtons = False
		Else
			CalculateAreas(fX, fY, fWidth, fHeight, fMinPrice, fMaxPrice, fClosePrice, fMaxVolume, lStartTBO, lEndTBO, True)
			bShortButtons = ShortButtons()
		End If


		'Set the Given Height of the title area, based on whether it is visible
		If Not mbTitlebarVisible Then
			' A hidden title gets a height of -1, so the rows below it are placed starting one
			' unit above fY instead of below a title row.
			fTitleAreaHeight = -1
		End If

		'Select the areas from top to bottom
        SetChartScale(enuChartArea.enuChartAreaTitle, False, False, fX, fY + fTitleAreaHeight, fWidth, -fTitleAreaHeight)
        ' The plain title area stops short of the scale column and 2 more units, so title text
        ' does not run into the scale.
        SetChartScale(enuChartArea.enuChartAreaTitlePure, False, False, fX, fY + fTitleAreaHeight, fWidth - lPriceHeight - 2, -fTitleAreaHeight)

		'Added the Lock buttons to the chart
		'Determine the title text
		Dim strLockAutoScaleText As String
		' The lock buttons are chained from right to left: each one's x is computed from the
		' fOriginX that matScales holds for the button before it. Changing one width therefore
		' shifts every button to its left. The Auto Scale button sits 2 units from the right edge,
		' and 17 pixels are added to its label width.
		strLockAutoScaleText = IIf(bShortButtons, "  S", "  Scale")
		fText = moPicture.TextWidth(strLockAutoScaleText)
		fText = fText + 17 * mfOnePixelSizeX

		'Define the area for the button
        SetChartScale(enuChartArea.enuChartAreaLockAutoScale, False, False, fX + fWidth - fText - 2, fY + fTitleAreaHeight + lControlAreaWidth, fText, -lControlAreaWidth)


		Dim strLockGroupText As String
		strLockGroupText = IIf(bShortButtons, AlbeTix.modLocalize.TL("G"), AlbeTix.modLocalize.TL("Group"))
		fText = moPicture.TextWidth(strLockGroupText)
		fText = fText + 15 * mfOnePixelSizeX

		' A hidden group lock is not removed from the chain. It becomes a 1-unit-wide area placed
		' 1 unit left of Auto Scale, so the synchronization button still has an origin to measure
		' from.
		If Not mbGroupLockVisible Then
			fText = 0
		End If

        SetChartScale(enuChartArea.enuChartAreaLockGroup, False, False, matScales(enuChartArea.enuChartAreaLockAutoScale).tDevScale.fOriginX - IIf(mbGroupLockVisible, fText + 5, 1), matScales(enuChartArea.enuChartAreaLockAutoScale).tDevScale.fOriginY, IIf(mbGroupLockVisible, fText, 1), -lControlAreaWidth)

		fText = moPicture.TextWidth(" 0 ")
        ' The synchronization button is sized to the text " 0 ". Its gap to the group button is 24
        ' units with long labels and 2 units with short ones.
        SetChartScale(enuChartArea.enuChartAreaLockSynchronization, False, False, matScales(enuChartArea.enuChartAreaLockGroup).tDevScale.fOriginX - fText - IIf(bShortButtons, 2, 24), matScales(enuChartArea.enuChartAreaLockGroup).tDevScale.fOriginY, fText, -lControlAreaWidth)

        fText = moPicture.TextWidth("  " & LockSymbolText(bShortButtons))
        SetChartScale(enuChartArea.enuChartAreaLockSymbol, False, False, matScales(enuChartArea.enuChartAreaLockSynchronization).tDevScale.fOriginX - fText - 24 + 5, matScales(enuChartArea.enuChartAreaLockSynchronization).tDevScale.fOriginY, fText + 24 - 7, -lControlAreaWidth)

		oPeriod.Periodicity = mnPeriodicity
		oPeriod.Compression = mnCompression
        fText = moPicture.TextWidth("  " & oPeriod.ShortDescriptionTL & " ")
        fTitleAreaWidth = moPicture.TextWidth(IIf(bShortButtons, "  P", "  Period"))
		' When the time frame is not locked the button is sized to the "Period" label (or "P" with
		' short labels). When it is locked, it is sized to the period's short description, which
		' is built from mnPeriodicity and mnCompression.
		fText = IIf(Not mbLockTimeFrame, fTitleAreaWidth, fText)
        SetChartScale(enuChartArea.enuChartAreaLockTimeFrame, False, False, matScales(enuChartArea.enuChartAreaLockSymbol).tDevScale.fOriginX - fText - 24, matScales(enuChartArea.enuChartAreaLockGroup).tDevScale.fOriginY, fText + 24 - 6, -lControlAreaWidth)

		' The template area starts at the left edge in the control row. It is sized to the
		' template name, or to "(custom)" when the template is custom.
		fText = moPicture.TextWidth(IIf(bShortButtons, AlbeTix.modLocalize.TL(" T: "), AlbeTix.modLocalize.TL("  Template: ")) & IIf(moTemplate.Custom, "(custom)", moTemplate.Name))
        SetChartScale(enuChartArea.enuChartAreaTemplate, False, False, fX, fY + fTitleAreaHeight + lControlAreaWidth, fText + 24 - 4, -lControlAreaWidth)

		' The bid/ask area fills the space between the template area and the area whose index is
		' chosen by mbLocksVisible, less 15 units. If that leaves less than 1, the width becomes
		' -1.
		fTitleAreaWidth = matScales(IIf(mbLocksVisible, 57, 59)).tDevScale.fOriginX - fX - 15 - fText
		If fTitleAreaWidth < 1 Then
			fTitleAreaWidth = -1
		End If
        SetChartScale(enuChartArea.enuChartAreaBidAsk, False, False, fX + fText + 24 - 4, fY + fTitleAreaHeight + lControlAreaWidth, fTitleAreaWidth, -lControlAreaWidth)


		' The vertical space left for plots is the total height minus the title, control, date and
		' signals rows. FixFullPlotSize receives this value, and the matPlotInfo heights read
		' below are taken after that call.
		mfTotalUsableHeight = fHeight - fTitleAreaHeight - lControlAreaWidth - fDateAreaHeight - lSignalsHeight

		' Pick full plot widths from templates to optimize screen real estate
		FixFullPlotSize(mfTotalUsableHeight)

        ' In the price area, x starts after the left margin, plus the scale column when the scale
        ' is at the left. Its width loses the scale column, the chevron when the scale is at the
        ' left, the three Fibonacci strips and both margins. Its bottom sits below the title,
        ' control and date rows by the price plot height.
        SetChartScale(enuChartArea.enuChartAreaPrice, False, False, fX + mfLeftMargin + IIf(mbScaleAtLeft, lPriceHeight, 0), fY + fTitleAreaHeight + lControlAreaWidth + fDateAreaHeight + matPlotInfo(nPRICEPLOT).nHeight, fWidth - lPriceHeight - IIf(mbScaleAtLeft, lChevronWidth, 0) - fFibRtWidth - fFibMidWidth - fFibLftWidth - mfLeftMargin - mfRightMargin, -1 * matPlotInfo(nPRICEPLOT).nHeight)
        ' The strips are placed left to right as ST, MT, LT, just inside the scale column at the
        ' right or the chevron at the left. When the scale is at the left and FibonacciWidth
        ' equals mnFIBAREAWIDTHPX, all three shift right by mfRightMargin-12 if the margin is at
        ' least 12. For example, a 20-unit margin shifts them by 8.
        SetChartScale(enuChartArea.enuChartAreaFibST, False, False, fX + fWidth - IIf(mbScaleAtLeft, lChevronWidth, lPriceHeight) - fFibLftWidth - fFibMidWidth - fFibRtWidth + IIf((mbScaleAtLeft) And (FibonacciWidth = mnFIBAREAWIDTHPX), IIf(12 > mfRightMargin, 0, mfRightMargin - 12), 0), matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginY, fFibRtWidth, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fHeight)
        SetChartScale(enuChartArea.enuChartAreaFibMT, False, False, fX + fWidth - IIf(mbScaleAtLeft, lChevronWidth, lPriceHeight) - fFibLftWidth - fFibMidWidth + IIf((mbScaleAtLeft) And (FibonacciWidth = mnFIBAREAWIDTHPX), IIf(12 > mfRightMargin, 0, mfRightMargin - 12), 0), matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginY, fFibMidWidth, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fHeight)
        SetChartScale(enuChartArea.enuChartAreaFibLT, False, False, fX + fWidth - IIf(mbScaleAtLeft, lChevronWidth, lPriceHeight) - fFibLftWidth + IIf((mbScaleAtLeft) And (FibonacciWidth = mnFIBAREAWIDTHPX), IIf(12 > mfRightMargin, 0, mfRightMargin - 12), 0), matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginY, fFibLftWidth, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fHeight)
        SetChartScale(enuChartArea.enuChartAreaPriceScale, False, False, fX + IIf(mbScaleAtLeft, 0, fWidth - lPriceHeight), matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginY, lPriceHeight, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fHeight)
        SetChartScale(enuChartArea.enuChartAreaChevron, False, False, fX + fWidth - IIf(mbScaleAtLeft, lChevronWidth, lPriceHeight), matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginY, lChevronWidth, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fHeight)

		' Default size for full plot area is 1/4 of total size available.
		' Print full plot information One plot at a time
		' figure out the height of the fullplot area
        SetChartScale(enuChartArea.enuChartAreaFullPlot, False, False, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginX, fY + fHeight - matPlotInfo(nVOLUMEPLOT).nHeight - lSignalsHeight, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fWidth, -matPlotInfo(enuChartArea.enuChartAreaFullPlot).nHeight)
        SetChartScale(enuChartArea.enuChartAreaFullPlotScale, False, False, matScales(enuChartArea.enuChartAreaPriceScale).tDevScale.fOriginX, matScales(enuChartArea.enuChartAreaFullPlot).tDevScale.fOriginY, lPriceHeight, matScales(enuChartArea.enuChartAreaFullPlot).tDevScale.fHeight)

		'Then the area for the full plots
		If mnNumFullPlots > 0 Then
			fText = fY + fHeight - matPlotInfo(nVOLUMEPLOT).nHeight - lSignalsHeight
			' Visible full plots are stacked upwards starting just above the volume and signals
			' rows. fText is reused here as the running bottom y, and each plot's scale area sits
			' at index offset nFULLPLOTSCALE - nFULLPLOT from the plot's own index.
			For lArea = nFULLPLOT To nFULLPLOT15
				If matPlotInfo(lArea).bVisible Then
                    SetChartScale(lArea, False, False, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginX, fText, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fWidth, -matPlotInfo(lArea).nHeight)
                    SetChartScale(lArea + nFULLPLOTSCALE - nFULLPLOT, False, False, matScales(enuChartArea.enuChartAreaPriceScale).tDevScale.fOriginX, matScales(lArea).tDevScale.fOriginY, lPriceHeight, matScales(lArea).tDevScale.fHeight)
					fText = fText - matPlotInfo(lArea).nHeight
				End If
			Next lArea
		End If

        ' The volume area ends 1 unit above the signals row, or 2 units when signals are visible.
        ' It is made 2 units shorter than the volume plot height.
        SetChartScale(enuChartArea.enuChartAreaVolume, False, False, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginX, fY + fHeight - IIf(mbSignalsVisible, 2, 1) - lSignalsHeight, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fWidth, -matPlotInfo(nVOLUMEPLOT).nHeight + 2)
        SetChartScale(enuChartArea.enuChartAreaVolumeScale, False, False, matScales(enuChartArea.enuChartAreaPriceScale).tDevScale.fOriginX, matScales(enuChartArea.enuChartAreaVolume).tDevScale.fOriginY, lPriceHeight, matScales(enuChartArea.enuChartAreaVolume).tDevScale.fHeight)

        ' The date strip sits directly under the control row and above the price area, and it
        ' spans the same x range as the price area.
        SetChartScale(enuChartArea.enuChartAreaDates, False, False, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginX, fY + fTitleAreaHeight + lControlAreaWidth + fDateAreaHeight, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fWidth, -fDateAreaHeight)

        SetChartScale(enuChartArea.enuChartAreaSignals, False, False, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginX, fY + fHeight - 1, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fWidth, -lSignalsHeight)

		'Create the areas for the control buttons
		CalculateControlArea(fX, fY, fWidth, fHeight, fTitleAreaHeight)

		' Set up user coordinate areas
        SetChartScale(enuChartArea.enuChartAreaZMin, True, False, 0, 0, 1, 1)
        SetChartScale(enuChartArea.enuChartAreaTitle, True, False, 0, 0, 1, 1)
        SetChartScale(enuChartArea.enuChartAreaTitlePure, True, False, 0, 0, 1, 1)
        ' Every bar-indexed area gets the x range lStartTBO-0.5 to lEndTBO+0.5, so each bar is
        ' centred on its index. For example, bars 10 to 19 map to 9.5 through 19.5, a width of 10.
        SetChartScale(enuChartArea.enuChartAreaDates, True, False, lStartTBO - 0.5, 0, lEndTBO - lStartTBO + 1, 1)

        ' All price-related areas share fMinPrice to fMaxPrice and mbLogScale, so a given price
        ' falls on the same row in the bars, the scale, the chevron, the stops and every Fibonacci
        ' strip.
        SetChartScale(enuChartArea.enuChartAreaPrice, True, mbLogScale, lStartTBO - 0.5, fMinPrice, lEndTBO - lStartTBO + 1, fMaxPrice - fMinPrice)
        SetChartScale(enuChartArea.enuChartAreaFibST, True, mbLogScale, 0, fMinPrice, 1, fMaxPrice - fMinPrice)
        SetChartScale(enuChartArea.enuChartAreaFibMT, True, mbLogScale, 0, fMinPrice, 1, fMaxPrice - fMinPrice)
        SetChartScale(enuChartArea.enuChartAreaFibLT, True, mbLogScale, 0, fMinPrice, 1, fMaxPrice - fMinPrice)
        SetChartScale(enuChartArea.enuChartAreaPriceScale, True, mbLogScale, 0, fMinPrice, 1, fMaxPrice - fMinPrice)
        SetChartScale(enuChartArea.enuChartAreaChevron, True, mbLogScale, 0, fMinPrice, 1, fMaxPrice - fMinPrice)
        SetChartScale(enuChartArea.enuChartAreaStops, True, mbLogScale, 0, fMinPrice, 1, fMaxPrice - fMinPrice)

        ' The volume user range runs from 0 to fMaxVolume times mfVOLUMESLACK, leaving headroom
        ' above the tallest bar.
        SetChartScale(enuChartArea.enuChartAreaVolume, True, False, lStartTBO - 0.5, 0, lEndTBO - lStartTBO + 1, fMaxVolume * mfVOLUMESLACK)
        SetChartScale(enuChartArea.enuChartAreaVolumeScale, True, False, 0, 0, 1, fMaxVolume * mfVOLUMESLACK)

        SetChartScale(enuChartArea.enuChartAreaSignals, True, False, lStartTBO - 0.5, 0, lEndTBO - lStartTBO + 1, 1)
        ' The full plot area and its scale use a fixed range of -1 to 1, with origin -1 and height
        ' 2.
        SetChartScale(enuChartArea.enuChartAreaFullPlot, True, False, lStartTBO - 0.5, -1, lEndTBO - lStartTBO + 1, 2)
        SetChartScale(enuChartArea.enuChartAreaFullPlotScale, True, False, 0, -1, 1, 2)

        ' The buttons, title, template and bid/ask areas use a unit square, so anything drawn in
        ' them is positioned as a fraction of the area.
        SetChartScale(enuChartArea.enuChartAreaControlsMinimize, True, False, 0, 0, 1, 1)
        SetChartScale(enuChartArea.enuChartAreaControlsRestore, True, False, 0, 0, 1, 1)
        SetChartScale(enuChartArea.enuChartAreaControlsMaximize, True, False, 0, 0, 1, 1)
        SetChartScale(enuChartArea.enuChartAreaControlsClose, True, False, 0, 0, 1, 1)

		'Define the template name area
        SetChartScale(enuChartArea.enuChartAreaTemplate, True, False, 0, 0, 1, 1)

        SetChartScale(enuChartArea.enuChartAreaBidAsk, True, False, 0, 0, 1, 1)

        SetChartScale(enuChartArea.enuChartAreaLockSymbol, True, False, 0, 0, 1, 1)
        SetChartScale(enuChartArea.enuChartAreaLockSynchronization, True, False, 0, 0, 1, 1)
        SetChartScale(enuChartArea.enuChartAreaLockTimeFrame, True, False, 0, 0, 1, 1)
        SetChartScale(enuChartArea.enuChartAreaLockAutoScale, True, False, 0, 0, 1, 1)
        SetChartScale(enuChartArea.enuChartAreaLockGroup, True, False, 0, 0, 1, 1)


	End Sub


	''' <summary>
	''' Places the window buttons from the right edge leftwards. Each button is
	''' nPixelHeightTitleArea-3 wide and spaced nPixelHeightTitleArea-2 apart, and the button for
	''' the current window state is skipped. For example, with a height of 16 and a Normal window:
	''' Close is at right-14, Maximize at right-28 and Minimize at right-42, and Restore is not
	''' placed.
	''' </summary>
	Private Sub CalculateControlArea(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nPixelHeightTitleArea As Integer)

		Dim nButtonNumber As Integer
		' Close is always button 1. Each later button increments the counter only if it is placed,
		' so skipped buttons leave no gap.
		nButtonNumber = 1
		'First deal with the close window button
		'---------------------------------------
        SetChartScale(enuChartArea.enuChartAreaControlsClose, False, False, fX + fWidth - nButtonNumber * (nPixelHeightTitleArea - 2), fY + nPixelHeightTitleArea, nPixelHeightTitleArea - 3, -nPixelHeightTitleArea)

		If mnWindowState <> FormWindowState.Maximized Then
			nButtonNumber = nButtonNumber + 1
            SetChartScale(enuChartArea.enuChartAreaControlsMaximize, False, False, fX + fWidth - nButtonNumber * (nPixelHeightTitleArea - 2), fY + nPixelHeightTitleArea, nPixelHeightTitleArea - 3, -nPixelHeightTitleArea)
		End If
		If mnWindowState <> FormWindowState.Normal Then
			nButtonNumber = nButtonNumber + 1
            SetChartScale(enuChartArea.enuChartAreaControlsRestore, False, False, fX + fWidth - nButtonNumber * (nPixelHeightTitleArea - 2), fY + nPixelHeightTitleArea, nPixelHeightTitleArea - 3, -nPixelHeightTitleArea)
		End If
		If mnWindowState <> FormWindowState.Minimized Then
			nButtonNumber = nButtonNumber + 1
            SetChartScale(enuChartArea.enuChartAreaControlsMinimize, False, False, fX + fWidth - nButtonNumber * (nPixelHeightTitleArea - 2), fY + nPixelHeightTitleArea, nPixelHeightTitleArea - 3, -nPixelHeightTitleArea)
		End If

	End Sub


	''' <summary>
	''' Rebuilds the picture's scale handles from matScales, so it must follow CalculateAreas. A
	''' handle of 0 means no scale exists: old scales are destroyed and zeroed before new ones are
	''' created, and the signals and plot handles stay 0 when those areas are absent.
	''' </summary>
	Private Sub CreatePictureScales()
		'Create the scales in the custom picture object on which
		'the actual rendering occurs

		' Destroy the current scales
		If mlBarScale <> 0 Then
			moPicture.DestroyScale(mlBarScale)
			mlBarScale = 0
		End If
		If mlVolumeScale <> 0 Then
			moPicture.DestroyScale(mlVolumeScale)
			mlVolumeScale = 0
		End If
		If mlPriceScale <> 0 Then
			moPicture.DestroyScale(mlPriceScale)
			mlPriceScale = 0
		End If
		If mlPriceGridScale <> 0 Then
			moPicture.DestroyScale(mlPriceGridScale)
			mlPriceGridScale = 0
		End If
		If mlSignalsScale <> 0 Then
			moPicture.DestroyScale(mlSignalsScale)
			mlSignalsScale = 0
		End If
		If mlPlotScale <> 0 Then
			moPicture.DestroyScale(mlPlotScale)
			mlPlotScale = 0
		End If


		'Define the price scale for the navigational points
        mlBarScale = moPicture.CreateUserDevScaleEx(mbLogScale, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginX, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginY + matScales(enuChartArea.enuChartAreaPrice).tDevScale.fHeight, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fWidth, -matScales(enuChartArea.enuChartAreaPrice).tDevScale.fHeight, matScales(enuChartArea.enuChartAreaPrice).tUserScale.fOriginX, matScales(enuChartArea.enuChartAreaPrice).tUserScale.fOriginY, matScales(enuChartArea.enuChartAreaPrice).tUserScale.fWidth, matScales(enuChartArea.enuChartAreaPrice).tUserScale.fHeight)
        ' The volume scale is linear whatever mbLogScale says, because it uses CreateUserDevScale
        ' without the log flag.
        mlVolumeScale = moPicture.CreateUserDevScale(matScales(enuChartArea.enuChartAreaVolume).tDevScale.fOriginX, matScales(enuChartArea.enuChartAreaVolume).tDevScale.fOriginY + matScales(enuChartArea.enuChartAreaVolume).tDevScale.fHeight, matScales(enuChartArea.enuChartAreaVolume).tDevScale.fWidth, -matScales(enuChartArea.enuChartAreaVolume).tDevScale.fHeight, matScales(enuChartArea.enuChartAreaVolume).tUserScale.fOriginX, matScales(enuChartArea.enuChartAreaVolume).tUserScale.fOriginY, matScales(enuChartArea.enuChartAreaVolume).tUserScale.fWidth, matScales(enuChartArea.enuChartAreaVolume).tUserScale.fHeight)

		'Define a price scale for the price markings, having the
		'same vertical parameters as the BarScale, but having a compressed horizontal variable. It is used primarily
		'for plotting grid lines
        mlPriceGridScale = moPicture.CreateUserDevScaleEx(mbLogScale, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginX + 1, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginY + matScales(enuChartArea.enuChartAreaPrice).tDevScale.fHeight, matScales(enuChartArea.enuChartAreaPrice).tDevScale.fWidth - 2, -matScales(enuChartArea.enuChartAreaPrice).tDevScale.fHeight, 0, matScales(enuChartArea.enuChartAreaPrice).tUserScale.fOriginY, 1, matScales(enuChartArea.enuChartAreaPrice).tUserScale.fHeight)

        ' The price column's scale uses the same vertical range and log setting as the bars, so
        ' labels line up with prices drawn in the price area.
        mlPriceScale = moPicture.CreateUserDevScaleEx(mbLogScale, matScales(enuChartArea.enuChartAreaPriceScale).tDevScale.fOriginX, matScales(enuChartArea.enuChartAreaPriceScale).tDevScale.fOriginY + matScales(enuChartArea.enuChartAreaPriceScale).tDevScale.fHeight, matScales(enuChartArea.enuChartAreaPriceScale).tDevScale.fWidth, -matScales(enuChartArea.enuChartAreaPriceScale).tDevScale.fHeight, matScales(enuChartArea.enuChartAreaPriceScale).tUserScale.fOriginX, matScales(enuChartArea.enuChartAreaPriceScale).tUserScale.fOriginY, matScales(enuChartArea.enuChartAreaPriceScale).tUserScale.fWidth, matScales(enuChartArea.enuChartAreaPriceScale).tUserScale.fHeight)

		'Signals Area
		If mbSignalsVisible Then
			mlSignalsScale = moPicture.CreateUserDevScale(matScales(enuChartArea.enuChartAreaSignals).tDevScale.fOriginX, matScales(enuChartArea.enuChartAreaSignals).tDevScale.fOriginY + matScales(enuChartArea.enuChartAreaSignals).tDevScale.fHeight, matScales(enuChartArea.enuChartAreaSignals).tDevScale.fWidth, -matScales(enuChartArea.enuChartAreaSignals).tDevScale.fHeight, matScales(enuChartArea.enuChartAreaSignals).tUserScale.fOriginX, matScales(enuChartArea.enuChartAreaSignals).tUserScale.fOriginY, matScales(enuChartArea.enuChartAreaSignals).tUserScale.fWidth, matScales(enuChartArea.enuChartAreaSignals).tUserScale.fHeight)
		End If

		'Full Plot Area
		If mnNumFullPlots > 0 Then
            mlPlotScale = moPicture.CreateUserDevScale(matScales(enuChartArea.enuChartAreaFullPlot).tDevScale.fOriginX, matScales(enuChartArea.enuChartAreaFullPlot).tDevScale.fOriginY + matScales(enuChartArea.enuChartAreaFullPlot).tDevScale.fHeight, matScales(enuChartArea.enuChartAreaFullPlot).tDevScale.fWidth, -matScales(enuChartArea.enuChartAreaFullPlot).tDevScale.fHeight, matScales(enuChartArea.enuChartAreaFullPlot).tUserScale.fOriginX, matScales(enuChartArea.enuChartAreaFullPlot).tUserScale.fOriginY, matScales(enuChartArea.enuChartAreaFullPlot).tUserScale.fWidth, matScales(enuChartArea.enuChartAreaFullPlot).tUserScale.fHeight)
		End If
	End Sub

	''' <summary>
	''' Draws two diagonals through each listed area: the first goes from the low corner to the high
	''' corner, and the second, drawn with enuLineInvisible, goes the other way. Each uses that
	''' area's user range, so a line that stops short shows the area's range or rectangle is off.
	''' </summary>
	Private Sub DebugAreas(ByVal lTBOLeft As Integer, ByVal lTBORight As Integer, ByVal fMin As Single, ByVal fMax As Single, ByVal fMaxVolume As Single)
		'This routine renders a downward sloping
		'line through every area.
		'Uses routine RenderLine to the same.

		Dim lBlue As Integer, lRed As Integer

		' The two colours combine QBColor palette entries 0 and 1 with mlEXITCOLOR.
		lBlue = QBColor(0) Or mlEXITCOLOR
		lRed = QBColor(1) Or mlEXITCOLOR

        ' The x range extends half a bar past each end, so the lines run corner to corner exactly
        ' like the lStartTBO-0.5 user range set in CalculateAreas.
        RenderLine(enuChartArea.enuChartAreaPrice, lTBOLeft - 0.5, fMin, lTBORight + 0.5, fMax, lBlue, False, enuLineFlags.enuLineUnScaled Or enuLineFlags.enuLineData Or enuLineFlags.enuLinePriceScale)
        RenderLine(enuChartArea.enuChartAreaPrice, lTBOLeft - 0.5, fMax, lTBORight + 0.5, fMin, lRed, False, enuLineFlags.enuLineInvisible)
        RenderLine(enuChartArea.enuChartAreaFibST, 0, fMin, 1, fMax, lBlue, False, enuLineFlags.enuLineUnScaled Or enuLineFlags.enuLineData Or enuLineFlags.enuLinePriceScale)
        RenderLine(enuChartArea.enuChartAreaFibST, 0, fMax, 1, fMin, lRed, False, enuLineFlags.enuLineInvisible)
        RenderLine(enuChartArea.enuChartAreaFibMT, 0, fMin, 1, fMax, lBlue, False, enuLineFlags.enuLineUnScaled Or enuLineFlags.enuLineData Or enuLineFlags.enuLinePriceScale)
        RenderLine(enuChartArea.enuChartAreaFibMT, 0, fMax, 1, fMin, lRed, False, enuLineFlags.enuLineInvisible)
        RenderLine(enuChartArea.enuChartAreaFibLT, 0, fMin, 1, fMax, lBlue, False, enuLineFlags.enuLineUnScaled Or enuLineFlags.enuLineData Or enuLineFlags.enuLinePriceScale)
        RenderLine(enuChartArea.enuChartAreaFibLT, 0, fMax, 1, fMin, lRed, False, enuLineFlags.enuLineInvisible)
        RenderLine(enuChartArea.enuChartAreaPriceScale, 0, fMin, 1, fMax, lBlue, False, enuLineFlags.enuLineUnScaled Or enuLineFlags.enuLineData Or enuLineFlags.enuLinePriceScale)
        RenderLine(enuChartArea.enuChartAreaPriceScale, 0, fMax, 1, fMin, lRed, False, enuLineFlags.enuLineInvisible)
        RenderLine(enuChartArea.enuChartAreaStops, 0, fMin, 1, fMax, lBlue, False, enuLineFlags.enuLineUnScaled Or enuLineFlags.enuLineData Or enuLineFlags.enuLinePriceScale)
        RenderLine(enuChartArea.enuChartAreaStops, 0, fMax, 1, fMin, lRed, False, enuLineFlags.enuLineInvisible)
        RenderLine(enuChartArea.enuChartAreaVolume, lTBOLeft - 0.5, 0, lTBORight + 0.5, fMaxVolume, lBlue, False, enuLineFlags.enuLineUnScaled Or enuLineFlags.enuLineData Or enuLineFlags.enuLinePriceScale)
        RenderLine(enuChartArea.enuChartAreaVolume, lTBOLeft - 0.5, fMaxVolume, lTBORight + 0.5, 0, lRed, False, enuLineFlags.enuLineInvisible)
        RenderLine(enuChartArea.enuChartAreaVolumeScale, 0, 0, 1, fMaxVolume, lBlue, False, enuLineFlags.enuLineUnScaled Or enuLineFlags.enuLineData Or enuLineFlags.enuLinePriceScale)
        RenderLine(enuChartArea.enuChartAreaVolumeScale, 0, fMaxVolume, 1, 0, lRed, False, enuLineFlags.enuLineInvisible)
        RenderLine(enuChartArea.enuChartAreaDates, lTBOLeft - 0.5, 0, lTBORight + 0.5, 1, lBlue, False, enuLineFlags.enuLineUnScaled Or enuLineFlags.enuLineData Or enuLineFlags.enuLinePriceScale)
        RenderLine(enuChartArea.enuChartAreaDates, lTBOLeft - 0.5, 1, lTBORight + 0.5, 0, lRed, False, enuLineFlags.enuLineInvisible)

        ' The title and control areas have unit-square user ranges, so 0 to 1 spans each one
        ' exactly.
        RenderLine(enuChartArea.enuChartAreaTitle, 0, 0, 1, 1, lBlue, False, enuLineFlags.enuLineUnScaled Or enuLineFlags.enuLineData Or enuLineFlags.enuLinePriceScale)
        RenderLine(enuChartArea.enuChartAreaTitle, 0, 1, 1, 0, lRed, False, enuLineFlags.enuLineInvisible)
        RenderLine(enuChartArea.enuChartAreaTitlePure, 0, 0, 1, 1, lBlue, False, enuLineFlags.enuLineUnScaled Or enuLineFlags.enuLineData Or enuLineFlags.enuLinePriceScale)
        RenderLine(enuChartArea.enuChartAreaTitlePure, 0, 1, 1, 0, lRed, False, enuLineFlags.enuLineInvisible)

		' Last painted in the lower right
        RenderLine(enuChartArea.enuChartAreaControlsMinimize, 0, 0, 1, 1, lBlue, False, enuLineFlags.enuLineUnScaled Or enuLineFlags.enuLineData Or enuLineFlags.enuLinePriceScale)
        RenderLine(enuChartArea.enuChartAreaControlsMinimize, 0, 1, 1, 0, lRed, False, enuLineFlags.enuLineInvisible)

        RenderLine(enuChartArea.enuChartAreaControlsRestore, 0, 0, 1, 1, lBlue, False, enuLineFlags.enuLineUnScaled Or enuLineFlags.enuLineData Or enuLineFlags.enuLinePriceScale)
        RenderLine(enuChartArea.enuChartAreaControlsRestore, 0, 1, 1, 0, lRed, False, enuLineFlags.enuLineInvisible)

        RenderLine(enuChartArea.enuChartAreaControlsMaximize, 0, 0, 1, 1, lBlue, False, enuLineFlags.enuLineUnScaled Or enuLineFlags.enuLineData Or enuLineFlags.enuLinePriceScale)
        RenderLine(enuChartArea.enuChartAreaControlsMaximize, 0, 1, 1, 0, lRed, False, enuLineFlags.enuLineInvisible)

        RenderLine(enuChartArea.enuChartAreaControlsClose, 0, 0, 1, 1, lBlue, False, enuLineFlags.enuLineUnScaled Or enuLineFlags.enuLineData Or enuLineFlags.enuLinePriceScale)
        RenderLine(enuChartArea.enuChartAreaControlsClose, 0, 1, 1, 0, lRed, False, enuLineFlags.enuLineInvisible)

	End Sub

	''' <summary>
	''' Finds how many user x units nPixels covers starting at fCalculationPoint. It maps the point
	''' to device x, moves nPixels along, maps back, and subtracts. For example, 10 bars over 500
	''' pixels gives 0.1 units per 5 pixels. On a log scale the result depends on the starting
	''' point.
	''' </summary>
	Private Function PixelOffsetX(ByVal nArea As CChart.enuChartArea, ByVal nPixels As Integer, ByVal fCalculationPoint As Single) As Single
		'Return the adjustment to the x coordinate of
		'nPixels from the given user point, for given nArea

		Dim fUserX As Single, fUserY As Single, fDevX As Single, fDevY As Single

		'Calculate fCalculationPoint into device scale
		OTUtility2008.CUtility.ScaleCoordinates(matScales(nArea).tUserScale, matScales(nArea).bLogScale, matScales(nArea).tDevScale, False, fCalculationPoint, 0, fDevX, fDevY)

		' The reverse mapping uses the area's log flag, so the offset holds for log-scaled areas
		' as well.
		OTUtility2008.CUtility.ScaleCoordinates(matScales(nArea).tDevScale, False, matScales(nArea).tUserScale, matScales(nArea).bLogScale, fDevX + nPixels, 0, fUserX, fUserY)

		'Calculate offset
		PixelOffsetX = fUserX - fCalculationPoint
	End Function

	''' <summary>
	''' Same method as PixelOffsetX, but along y. Because device rows and user values may run in
	''' opposite directions, the sign of the result depends on the area's scale orientation.
	''' </summary>
	Private Function PixelOffsetY(ByVal nArea As CChart.enuChartArea, ByVal nPixels As Integer, ByVal fCalculationPoint As Single) As Single
		'Return the adjustment to the y coordinate of
		'nPixels from the given user point, for given nArea

		Dim fUserX As Single, fUserY As Single, fDevX As Single, fDevY As Single

		'Calculate fCalculationPoint into device scale
		OTUtility2008.CUtility.ScaleCoordinates(matScales(nArea).tUserScale, matScales(nArea).bLogScale, matScales(nArea).tDevScale, False, 0, fCalculationPoint, fDevX, fDevY)
		' Only the y component is used here: x is passed as 0 and its result is ignored.
		OTUtility2008.CUtility.ScaleCoordinates(matScales(nArea).tDevScale, False, matScales(nArea).tUserScale, matScales(nArea).bLogScale, 0, fDevY + nPixels, fUserX, fUserY)

		'Calculate offset
		PixelOffsetY = fUserY - fCalculationPoint
	End Function
End Class
