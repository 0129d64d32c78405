' Loads a chart template's general settings, fonts and colours into the Chart and Colors tabs of
' this options form, and writes the user's edits back into that same template object, moTemplate.
' InitChartTab and InitColorsTab fill the controls from the template. The change and click
' handlers then either call UpdateGeneralTab or UpdateColorsTab or write the template directly,
' and they refresh it when it reports Dirty. Font and colour edits also save it. The shared flag
' mbInit makes every update path return early, so control changes made while filling the tabs are
' not written back. Chart types and colour schemes are matched by their TL-localized display
' strings, so combo items and comparisons must both come from the two converter functions.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

Imports AlbeTix
Imports AlbeTix.modMain
Imports AlbeTix.modGlobals
Imports AlbeTix.modLocalize
Imports AlbeTix.modOTError
Imports AlbeTix.enuOTEncryptionLevel

Imports OTUtility2008.modAppUtils

Imports OTProcess2008.modLongProcess

Imports OTLoadSave2008.modLoadSave
Imports OTLoadSave2008.OTXml.modXml

Imports OTReportingEngine2008.modReportToolbar
Imports OTReportingEngine2008.modReportingEngine

Imports OTEditor2008.modReportEditor
Imports OTEditor2008.modMRManagement

Imports OTToolbars2008.modToolBars

Imports OTIndicators2008.modIndicators

Imports OTGraphs2008.modGraph
Imports OTGraphs2008.modEditChart

Imports OTStrategyWizard2008.Strategyform

Imports OTGraphs2008

Partial Friend Class frmChartOptions
	Inherits AlbeTix.frmBase
	'frmChartOptions

	Private Sub InitChartTab()

		' Starts at 0, which is Regular, so a font that is neither bold nor italic yields a plain
		' style; the local name shadows the FontStyle type.
		Dim FontStyle As FontStyle = 0

		'Chart style combobox
		cmbChartStyle.Items.Clear()
		' Items are added in a fixed order, but the selection below is made by string equality, so
		' this order only affects how they are listed.
		cmbChartStyle.Items.Add(enuChartTypeToString(enuChartType.AutoDetect))
		cmbChartStyle.Items.Add(enuChartTypeToString(enuChartType.Bar))
		cmbChartStyle.Items.Add(enuChartTypeToString(enuChartType.Candle))
		cmbChartStyle.Items.Add(enuChartTypeToString(enuChartType.Line))

		' A ChartType outside these four cases matches nothing, so no line here selects an item.
		Select Case moTemplate.ChartType
			Case enuChartType.AutoDetect
				cmbChartStyle.SelectedItem = enuChartTypeToString(enuChartType.AutoDetect)
			Case enuChartType.Bar
				cmbChartStyle.SelectedItem = enuChartTypeToString(enuChartType.Bar)
			Case enuChartType.Candle
				cmbChartStyle.SelectedItem = enuChartTypeToString(enuChartType.Candle)
			Case enuChartType.Line
				cmbChartStyle.SelectedItem = enuChartTypeToString(enuChartType.Line)
		End Select

		'Price scale position checkbox
		chkPriceScalePosition.Checked = moTemplate.ScaleAtLeft

		'Logarithmic price scale checkbox
		chkLogScale.Checked = moTemplate.LogScale

		'Display grid checkbox
		chkDisplayGrid.Checked = moTemplate.ShowGrid

		' In OTXpress mode both mark boxes are hidden and their state is not loaded from the
		' template, yet UpdateGeneralTab still copies both boxes' Checked values into the
		' template.
		If goSecurity.OTXpress() Then

			'Mark backtest positions checkbox
			chkMarkBacktest.Visible = False

			'Mark forward test positions checkbox
			chkMarkForwardTest.Visible = False

		Else

			'Mark backtest positions checkbox
			chkMarkBacktest.Checked = moTemplate.BacktestMarksVisible

			'Mark forward test positions checkbox
			chkMarkForwardTest.Checked = moTemplate.ForwardTestMarksVisible

		End If

		'Date scale spacing combobox
		Select Case True
			' Each stored offset is rounded up to the next listed step; for example, 30 fails the
			' checks for 0 and 25 and passes the one for 50, so it selects index 2, and 600 falls
			' through to Case Else.
			Case moTemplate.DateScalePixelOffset <= 0
				' Setting SelectedIndex raises SelectedIndexChanged when the index changes, and
				' that handler ignores it while mbInit is True, so an offset of 120 stays 120
				' in the template.
				cmbDateScaleOffset.SelectedIndex = 0
			Case moTemplate.DateScalePixelOffset <= 25
				cmbDateScaleOffset.SelectedIndex = 1
			Case moTemplate.DateScalePixelOffset <= 50
				cmbDateScaleOffset.SelectedIndex = 2
			Case moTemplate.DateScalePixelOffset <= 100
				cmbDateScaleOffset.SelectedIndex = 3
			Case moTemplate.DateScalePixelOffset <= 150
				cmbDateScaleOffset.SelectedIndex = 4
			Case moTemplate.DateScalePixelOffset <= 200
				cmbDateScaleOffset.SelectedIndex = 5
			Case moTemplate.DateScalePixelOffset <= 250
				cmbDateScaleOffset.SelectedIndex = 6
			Case moTemplate.DateScalePixelOffset <= 300
				cmbDateScaleOffset.SelectedIndex = 7
			Case moTemplate.DateScalePixelOffset <= 350
				cmbDateScaleOffset.SelectedIndex = 8
			Case moTemplate.DateScalePixelOffset <= 400
				cmbDateScaleOffset.SelectedIndex = 9
			Case moTemplate.DateScalePixelOffset <= 450
				cmbDateScaleOffset.SelectedIndex = 10
			Case moTemplate.DateScalePixelOffset <= 500
				cmbDateScaleOffset.SelectedIndex = 11
			' Offsets above 500 share index 0 with zero, so if the date-scale handler later acts
			' on this index, it writes 0.
			Case Else
				cmbDateScaleOffset.SelectedIndex = 0
		End Select

		'Font
		If moTemplate.Font.Bold Then
			' A plain assignment is enough here because FontStyle is still 0; Italic is then added
			' with Or so that bold-italic keeps both bits.
			FontStyle = System.Drawing.FontStyle.Bold
		End If
		If moTemplate.Font.Italic Then
			FontStyle = FontStyle Or System.Drawing.FontStyle.Italic
		End If
		' The Font exists only to build the label text and is disposed straight after. Only bold
		' and italic are carried over, so the label never reflects underline or strikeout.
		Dim templateFont As New Font(moTemplate.Font.Name, CSng(moTemplate.Font.Size), FontStyle)
		lblFontDisplay.Text = FontDescription(templateFont)
		templateFont.Dispose()

		'Chevron font
		FontStyle = System.Drawing.FontStyle.Regular
		If moTemplate.ChevronFont.Bold Then
			FontStyle = System.Drawing.FontStyle.Bold
		End If
		If moTemplate.ChevronFont.Italic Then
			FontStyle = FontStyle Or System.Drawing.FontStyle.Italic
		End If
		' The style was reset to Regular above, because the variable still held the main font's
		' style.
		Dim chevFont As New Font(moTemplate.ChevronFont.Name, CSng(moTemplate.ChevronFont.Size), FontStyle)
		lblChevronFontDisplay.Text = FontDescription(chevFont)
		chevFont.Dispose()

	End Sub

	''' <summary>
	''' Copies every general-tab control into the template in one pass, whichever control fired. It
	''' refreshes the template when Dirty but, unlike the font and colour paths, does not call Save.
	''' </summary>
	Private Sub UpdateGeneralTab()

		If mbInit Then Exit Sub

		goMouse.Busy()

		Dim sChartStyle As String

		'Chart style combobox
		sChartStyle = cmbChartStyle.SelectedItem
		' A selected string that matches none of the four localized names leaves ChartType
		' unchanged.
		Select Case sChartStyle
			Case enuChartTypeToString(enuChartType.AutoDetect)
				moTemplate.ChartType = enuChartType.AutoDetect
			Case enuChartTypeToString(enuChartType.Bar)
				moTemplate.ChartType = enuChartType.Bar
			Case enuChartTypeToString(enuChartType.Candle)
				moTemplate.ChartType = enuChartType.Candle
			Case enuChartTypeToString(enuChartType.Line)
				moTemplate.ChartType = enuChartType.Line
		End Select

		'Mark backtest positions checkbox
		moTemplate.BacktestMarksVisible = chkMarkBacktest.Checked

		'Mark forward test positions checkbox
		moTemplate.ForwardTestMarksVisible = chkMarkForwardTest.Checked

		'Price scale position checkbox
		moTemplate.ScaleAtLeft = chkPriceScalePosition.Checked

		'Logarithmic price scale checkbox
		moTemplate.LogScale = chkLogScale.Checked

		'Display grid checkbox
		moTemplate.ShowGrid = chkDisplayGrid.Checked

		' The Refresh is skipped when no assignment above changed the template.
		If moTemplate.Dirty Then moTemplate.Refresh()

		goMouse.Done()

	End Sub

	''' <summary>
	''' Seeds the shared font dialog from the template's main font and, on OK, copies the chosen
	''' font into a stdole font, assigns it to the template, then saves and refreshes. On Cancel,
	''' the template is not touched. Only exceptions for which FilterNativeException returns True
	''' are caught here, and the text in sProcName is appended to the logged stack.
	''' </summary>
	Private Sub cmdFont_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdFont.Click

		Dim sProcName As String = String.Empty

		Try

			Dim msFont As New stdole.StdFontClass
			Dim nFontStyle As FontStyle = 0

			If moTemplate.Font.Bold Then
				nFontStyle = System.Drawing.FontStyle.Bold
			End If
			If moTemplate.Font.Italic Then
				nFontStyle = nFontStyle Or System.Drawing.FontStyle.Italic
			End If
			Dim templateFont As New Font(moTemplate.Font.Name, CSng(moTemplate.Font.Size), nFontStyle)
			' Reset clears settings left over from the last use, because the chevron font handler
			' shares FontDialog1. MaxSize caps the selectable point size at 30.
			FontDialog1.Reset()
			FontDialog1.Font = templateFont
			FontDialog1.MaxSize = 30
			FontDialog1.FontMustExist = True
			FontDialog1.AllowVerticalFonts = False
			FontDialog1.ShowColor = False
			FontDialog1.ShowEffects = False
			FontDialog1.ShowHelp = False
			FontDialog1.ShowApply = False
			' With effects hidden and a seed font built without underline or strikeout, the
			' Strikeout and Underline values copied below come out as the dialog's defaults.
			If FontDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then

				lblFontDisplay.Text = FontDescription(FontDialog1.Font)
				lblFontDisplay.Refresh()
				msFont.Size = CDec(FontDialog1.Font.Size)
				msFont.Name = FontDialog1.Font.Name
				msFont.Size = CDec(FontDialog1.Font.Size)
				msFont.Bold = FontDialog1.Font.Bold
				msFont.Italic = FontDialog1.Font.Italic
				msFont.Strikethrough = FontDialog1.Font.Strikeout
				msFont.Underline = FontDialog1.Font.Underline
				moTemplate.Font = msFont

				' Save runs before Refresh, so the refreshed chart shows the stored font.
				If moTemplate.Dirty Then
					moTemplate.Save()
					moTemplate.Refresh()
				End If

			End If
			templateFont.Dispose()

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sProcName)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, True)
		End Try

	End Sub

	''' <summary>
	''' Follows the same flow as cmdFont_Click, but reads and writes ChevronFont and its own display
	''' label.
	''' </summary>
	Private Sub cmdChevronFont_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdChevronFont.Click

		Dim sProcName As String = String.Empty

		Try

			Dim msFont As New stdole.StdFontClass
			Dim nFontStyle As FontStyle = 0

			If moTemplate.ChevronFont.Bold Then
				nFontStyle = System.Drawing.FontStyle.Bold
			End If
			If moTemplate.ChevronFont.Italic Then
				nFontStyle = nFontStyle Or System.Drawing.FontStyle.Italic
			End If
			Dim templateFont As New Font(moTemplate.ChevronFont.Name, CSng(moTemplate.ChevronFont.Size), nFontStyle)
			FontDialog1.Reset()
			FontDialog1.Font = templateFont
			FontDialog1.MaxSize = 30
			FontDialog1.FontMustExist = True
			FontDialog1.AllowVerticalFonts = False
			FontDialog1.ShowColor = False
			FontDialog1.ShowEffects = False
			FontDialog1.ShowHelp = False
			FontDialog1.ShowApply = False
			If FontDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then

				lblChevronFontDisplay.Text = FontDescription(FontDialog1.Font)
				lblChevronFontDisplay.Refresh()
				msFont.Size = CDec(FontDialog1.Font.Size)
				msFont.Name = FontDialog1.Font.Name
				msFont.Size = CDec(FontDialog1.Font.Size)
				msFont.Bold = FontDialog1.Font.Bold
				msFont.Italic = FontDialog1.Font.Italic
				msFont.Strikethrough = FontDialog1.Font.Strikeout
				msFont.Underline = FontDialog1.Font.Underline
				moTemplate.ChevronFont = msFont

				If moTemplate.Dirty Then
					moTemplate.Save()
					moTemplate.Refresh()
				End If

			End If
			templateFont.Dispose()

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sProcName)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, True)
		End Try

	End Sub

	''' <summary>
	''' Any chart style change rewrites all general settings through UpdateGeneralTab, which does
	''' nothing while mbInit is True.
	''' </summary>
	Private Sub cmbChartStyle_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbChartStyle.SelectedIndexChanged

		Dim sProcName As String = String.Empty

		Try

			UpdateGeneralTab()

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sProcName)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, True)
		End Try

	End Sub

	''' <summary>
	''' The five checkboxes share this handler because UpdateGeneralTab reads all of them at once.
	''' </summary>
	Private Sub GeneralTab_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _
	chkDisplayGrid.CheckedChanged, chkMarkBacktest.CheckedChanged, chkMarkForwardTest.CheckedChanged, chkLogScale.CheckedChanged, chkPriceScalePosition.CheckedChanged

		Dim sProcName As String = String.Empty

		Try

			UpdateGeneralTab()

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sProcName)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, True)
		End Try

	End Sub

	''
	''       Name : enuChartTypeToString()
	''Parameters : nChartType
	''    Action : Converts enuChartType to string
	''
	Private Function enuChartTypeToString(ByVal nChartType As enuChartType) As String

		' Returns the localized label for each of the four types. Any other value falls through to
		' the recursive call, which ends at once because AutoDetect has its own case, so an
		' unknown type displays as "Auto".
		Select Case nChartType
			Case enuChartType.AutoDetect
				Return TL("Auto")
			Case enuChartType.Bar
				Return TL("Bar")
			Case enuChartType.Candle
				Return TL("Candle")
			Case enuChartType.Line
				Return TL("Line")
		End Select

		Return enuChartTypeToString(enuChartType.AutoDetect)

	End Function

	''
	''       Name : enuChartColorSchemeToString()
	''Parameters : nScheme
	''    Action : Converts enuChartColorScheme to string
	''
	Friend Function enuChartColorSchemeToString(ByVal nScheme As enuChartColorScheme) As String

		' An unlisted scheme value falls back to the Normal label by the same recursion, which
		' ends because Normal has its own case.
		Select Case nScheme
			Case enuChartColorScheme.BlackAndWhite
				Return TL("Black and White")
			Case enuChartColorScheme.Gray
				Return TL("Gray")
			Case enuChartColorScheme.ClassicOT
				Return TL("Classic OT")
			Case enuChartColorScheme.Custom
				Return TL("Custom colors")
			Case enuChartColorScheme.Normal
				Return TL("Normal")
			Case enuChartColorScheme.Reversed
				Return TL("Reversed")
		End Select

		Return enuChartColorSchemeToString(enuChartColorScheme.Normal)

	End Function

	''' <summary>
	''' Maps the combo index back to the pixel offset. The steps are 0, 25, 50 and then every 50 up
	''' to 500, so index 4 stores 150. The template is refreshed when Dirty but not saved here.
	''' </summary>
	Private Sub cmbDateScaleOffset_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbDateScaleOffset.SelectedIndexChanged

		Dim sProcName As String = String.Empty

		Try

			If mbInit Then Exit Sub

			lblDatePixelOffset.Refresh()

			Select Case cmbDateScaleOffset.SelectedIndex
				' Index -1 means nothing is selected, and in that case the stored offset is left
				' as it was.
				Case -1
				Case 0
					moTemplate.DateScalePixelOffset = 0
				Case 1
					moTemplate.DateScalePixelOffset = 25
				Case 2
					moTemplate.DateScalePixelOffset = 50
				Case 3
					moTemplate.DateScalePixelOffset = 100
				Case 4
					moTemplate.DateScalePixelOffset = 150
				Case 5
					moTemplate.DateScalePixelOffset = 200
				Case 6
					moTemplate.DateScalePixelOffset = 250
				Case 7
					moTemplate.DateScalePixelOffset = 300
				Case 8
					moTemplate.DateScalePixelOffset = 350
				Case 9
					moTemplate.DateScalePixelOffset = 400
				Case 10
					moTemplate.DateScalePixelOffset = 450
				Case 11
					moTemplate.DateScalePixelOffset = 500
			End Select

			If moTemplate.Dirty Then moTemplate.Refresh()

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sProcName)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, True)
		End Try

	End Sub

	Private Sub TranslateForm_ChartTab()

		'Chart tab
		tabChart.Text = TL("Chart")
		lblDatePixelOffset.Text = TL("Custom chart margin:")
		chkLogScale.Text = TL("Logarithmic Price Scale")
		ToolTip1.SetToolTip(tabChart, TL("General properties of the chart."))

	End Sub

	''' <summary>
	''' Fills the scheme combo and selects the template's scheme by name, then loads the colour
	''' swatches through InitChartColors.
	''' </summary>
	Private Sub InitColorsTab()

		Dim nScheme As enuChartColorScheme

		cmbColorScheme.Items.Clear()

		' Adds one item for each integer value from Custom to BlackAndWhite, so the list depends
		' on the enum's numeric order; a value in that range without a case would add another
		' "Normal" entry.
		For nScheme = enuChartColorScheme.Custom To enuChartColorScheme.BlackAndWhite
			cmbColorScheme.Items.Add(enuChartColorSchemeToString(nScheme))
		Next nScheme

		' If this raises SelectedIndexChanged, UpdateColorsTab runs and writes back unless mbInit
		' is True.
		cmbColorScheme.Text = enuChartColorSchemeToString(moTemplate.ChartColorScheme)

		InitChartColors()

	End Sub

	''' <summary>
	''' Paints each swatch label from the template's colour and enables the picker buttons only when
	''' the scheme is Custom. The caller's mbInit is saved and then restored, not reset to False, so
	''' a caller that was already initialising stays that way.
	''' </summary>
	Private Sub InitChartColors()

		Dim bInitSave As Boolean

		bInitSave = mbInit
		' Forcing mbInit keeps any handler raised by these control changes from writing back into
		' the template.
		mbInit = True

		'Set captions to blank, then overlay with colored label
		lblColorBackground.Text = ""
		lblColorBackgroundStatistics.Text = ""
		lblColorDataValuesBackground.Text = ""
		lblColorText.Text = ""
		lblColorRTStatsText.Text = ""
		lblColorDataValuesText.Text = ""
		lblColorPriceUpBar.Text = ""
		lblColorPriceDownBar.Text = ""
		lblColorBarEdgeUp.Text = ""
		lblColorBarEdgeDown.Text = ""
		lblColorVolumeUp.Text = ""
		lblColorVolumeDown.Text = ""
		lblColorGrid.Text = ""
		lblColorDivider.Text = ""
		lblColorBTMarks.Text = ""
		lblColorTPMarkersStrategies.Text = ""
		lblColorTPMarkersBrokerage.Text = ""

		'Set label background colors
		' The template keeps OLE colours (red in the low byte), as the chart draws them.
		lblColorBackground.BackColor = System.Drawing.ColorTranslator.FromOle(moTemplate.ColorBackground)
		lblColorBackgroundStatistics.BackColor = System.Drawing.ColorTranslator.FromOle(moTemplate.ColorRTStatsBackground)
		lblColorDataValuesBackground.BackColor = System.Drawing.ColorTranslator.FromOle(moTemplate.ColorDataValuesBackground)
		lblColorText.BackColor = System.Drawing.ColorTranslator.FromOle(moTemplate.ColorText)
		lblColorRTStatsText.BackColor = System.Drawing.ColorTranslator.FromOle(moTemplate.ColorRTStatsText)
		lblColorDataValuesText.BackColor = System.Drawing.ColorTranslator.FromOle(moTemplate.ColorDataValuesText)
		lblColorPriceUpBar.BackColor = System.Drawing.ColorTranslator.FromOle(moTemplate.ColorPriceUpBar)
		lblColorPriceDownBar.BackColor = System.Drawing.ColorTranslator.FromOle(moTemplate.ColorPriceDownBar)
		lblColorBarEdgeUp.BackColor = System.Drawing.ColorTranslator.FromOle(moTemplate.ColorPriceBarEdgeUp)
		lblColorBarEdgeDown.BackColor = System.Drawing.ColorTranslator.FromOle(moTemplate.ColorPriceBarEdgeDown)
		lblColorVolumeUp.BackColor = System.Drawing.ColorTranslator.FromOle(moTemplate.ColorVolumeUp)
		lblColorVolumeDown.BackColor = System.Drawing.ColorTranslator.FromOle(moTemplate.ColorVolumeDown)
		lblColorGrid.BackColor = System.Drawing.ColorTranslator.FromOle(moTemplate.ColorGrid)
		lblColorDivider.BackColor = System.Drawing.ColorTranslator.FromOle(moTemplate.ColorDivider)
		lblColorBTMarks.BackColor = System.Drawing.ColorTranslator.FromOle(moTemplate.ColorBTMarks)
		lblColorTPMarkersBrokerage.BackColor = System.Drawing.ColorTranslator.FromOle(moTemplate.ColorTPMarkersBrokerage)
		lblColorTPMarkersStrategies.BackColor = System.Drawing.ColorTranslator.FromOle(moTemplate.ColorTPMarkersStrategies)

		'Enable or disable color options
		Dim bEnable As Boolean = moTemplate.ChartColorScheme = enuChartColorScheme.Custom
		cmdColorBackground.Enabled = bEnable
		cmdColorBackgroundStatistics.Enabled = bEnable
		cmdColorDataValuesBackground.Enabled = bEnable
		cmdColorText.Enabled = bEnable
		cmdColorRTStatsText.Enabled = bEnable
		cmdColorDataValuesText.Enabled = bEnable
		cmdColorPriceUpBar.Enabled = bEnable
		cmdColorPriceDownBar.Enabled = bEnable
		cmdColorBarEdgeUp.Enabled = bEnable
		cmdColorBarEdgeDown.Enabled = bEnable
		cmdColorVolumeUp.Enabled = bEnable
		cmdColorVolumeDown.Enabled = bEnable
		cmdColorGrid.Enabled = bEnable
		cmdColorDivider.Enabled = bEnable
		cmdColorBTMarks.Enabled = bEnable
		cmdColorTPMarkersStrategies.Enabled = bEnable
		cmdColorTPMarkersBrokerage.Enabled = bEnable

		mbInit = bInitSave

	End Sub

	''' <summary>
	''' Works out the scheme from the combo text. If the scheme changed, it stores it and reloads
	''' the swatches from the template. If it is unchanged and Custom, it copies every swatch colour
	''' into the template. The picker buttons are then toggled, and the template is saved and
	''' refreshed when Dirty.
	''' </summary>
	Friend Sub UpdateColorsTab()

		Dim nColorScheme As enuChartColorScheme
		Dim nScheme As enuChartColorScheme
		Dim bEnable As Boolean

		If mbInit Then Exit Sub

		goMouse.Busy()

		'Color scheme combobox
		nColorScheme = enuChartColorScheme.Normal
		For nScheme = enuChartColorScheme.Custom To enuChartColorScheme.BlackAndWhite
			If StrComp(cmbColorScheme.SelectedItem.ToString, enuChartColorSchemeToString(nScheme), CompareMethod.Text) = 0 Then
				nColorScheme = nScheme
			End If
		Next nScheme

		'Set the color scheme
		If moTemplate.ChartColorScheme <> nColorScheme Then
			moTemplate.ChartColorScheme = nColorScheme
			InitChartColors()
		Else
			If moTemplate.ChartColorScheme = enuChartColorScheme.Custom Then
				'User has selected custom color option
				moTemplate.ColorBackground = System.Drawing.ColorTranslator.ToOle(lblColorBackground.BackColor)
				moTemplate.ColorRTStatsBackground = System.Drawing.ColorTranslator.ToOle(lblColorBackgroundStatistics.BackColor)
				moTemplate.ColorDataValuesBackground = System.Drawing.ColorTranslator.ToOle(lblColorDataValuesBackground.BackColor)
				moTemplate.ColorText = System.Drawing.ColorTranslator.ToOle(lblColorText.BackColor)
				moTemplate.ColorRTStatsText = System.Drawing.ColorTranslator.ToOle(lblColorRTStatsText.BackColor)
				moTemplate.ColorDataValuesText = System.Drawing.ColorTranslator.ToOle(lblColorDataValuesText.BackColor)
				moTemplate.ColorPriceUpBar = System.Drawing.ColorTranslator.ToOle(lblColorPriceUpBar.BackColor)
				moTemplate.ColorPriceDownBar = System.Drawing.ColorTranslator.ToOle(lblColorPriceDownBar.BackColor)
				moTemplate.ColorPriceBarEdgeUp = System.Drawing.ColorTranslator.ToOle(lblColorBarEdgeUp.BackColor)
				moTemplate.ColorPriceBarEdgeDown = System.Drawing.ColorTranslator.ToOle(lblColorBarEdgeDown.BackColor)
				moTemplate.ColorVolumeUp = System.Drawing.ColorTranslator.ToOle(lblColorVolumeUp.BackColor)
				moTemplate.ColorVolumeDown = System.Drawing.ColorTranslator.ToOle(lblColorVolumeDown.BackColor)
				moTemplate.ColorGrid = System.Drawing.ColorTranslator.ToOle(lblColorGrid.BackColor)
				moTemplate.ColorDivider = System.Drawing.ColorTranslator.ToOle(lblColorDivider.BackColor)
				moTemplate.ColorBTMarks = System.Drawing.ColorTranslator.ToOle(lblColorBTMarks.BackColor)
				moTemplate.ColorTPMarkersBrokerage = System.Drawing.ColorTranslator.ToOle(lblColorTPMarkersBrokerage.BackColor)
				moTemplate.ColorTPMarkersStrategies = System.Drawing.ColorTranslator.ToOle(lblColorTPMarkersStrategies.BackColor)
			End If
		End If

		'Enable or disable color options
		bEnable = (nColorScheme = enuChartColorScheme.Custom)
		cmdColorBackground.Enabled = bEnable
		cmdColorBackgroundStatistics.Enabled = bEnable
		cmdColorDataValuesBackground.Enabled = bEnable
		cmdColorText.Enabled = bEnable
		cmdColorRTStatsText.Enabled = bEnable
		cmdColorDataValuesText.Enabled = bEnable
		cmdColorPriceUpBar.Enabled = bEnable
		cmdColorPriceDownBar.Enabled = bEnable
		cmdColorBarEdgeUp.Enabled = bEnable
		cmdColorBarEdgeDown.Enabled = bEnable
		cmdColorVolumeUp.Enabled = bEnable
		cmdColorVolumeDown.Enabled = bEnable
		cmdColorGrid.Enabled = bEnable
		cmdColorDivider.Enabled = bEnable
		cmdColorBTMarks.Enabled = bEnable
		cmdColorTPMarkersStrategies.Enabled = bEnable
		cmdColorTPMarkersBrokerage.Enabled = bEnable

		' Save runs before Refresh, so the chart redraws from the stored colours.
		If moTemplate.Dirty Then
			moTemplate.Save()
			moTemplate.Refresh()
		End If

		goMouse.Done()

	End Sub

	''' <summary>
	''' Only checking the box has an effect: it makes the name of the selected cmbTemplates node the
	''' default template and then disables the box, so it cannot be unchecked here.
	''' </summary>
	Private Sub chkDefaultTemplate_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkDefaultTemplate.CheckedChanged

		Dim sProcName As String = String.Empty

		Try

			If mbInit Then Exit Sub

			If chkDefaultTemplate.Checked Then
				moTemplateMgr.DefaultTemplate = cmbTemplates.SelectedNode.Text
				chkDefaultTemplate.Enabled = False
			End If

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sProcName)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, True)
		End Try

	End Sub

	''' <summary>
	''' All scheme handling, including the mbInit check, lives in UpdateColorsTab.
	''' </summary>
	Private Sub cmbColorScheme_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbColorScheme.SelectedIndexChanged

		Dim sProcName As String = String.Empty

		Try

			UpdateColorsTab()

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sProcName)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, True)
		End Try

	End Sub

	''' <summary>
	''' Maps the clicked button to its swatch label by reference; any other sender exits. On OK, the
	''' swatch is repainted first, then UpdateColorsTab copies all swatches into the template. This
	''' works because the buttons are only enabled while the scheme is Custom.
	''' </summary>
	Private Sub ChartTabColor_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdColorBackground.Click, cmdColorBackgroundStatistics.Click, cmdColorDataValuesBackground.Click _
	, cmdColorText.Click, cmdColorRTStatsText.Click, cmdColorDataValuesText.Click, cmdColorPriceUpBar.Click, cmdColorPriceDownBar.Click, cmdColorBarEdgeUp.Click _
	, cmdColorBarEdgeDown.Click, cmdColorVolumeUp.Click, cmdColorVolumeDown.Click, cmdColorGrid.Click, cmdColorDivider.Click, cmdColorBTMarks.Click _
	, cmdColorTPMarkersStrategies.Click, cmdColorTPMarkersBrokerage.Click

		Dim sProcName As String = String.Empty

		Try

			Dim lbl As Label

			Select Case True
				Case sender Is cmdColorBackground
					lbl = lblColorBackground
				Case sender Is cmdColorBackgroundStatistics
					lbl = lblColorBackgroundStatistics
				Case sender Is cmdColorDataValuesBackground
					lbl = lblColorDataValuesBackground
				Case sender Is cmdColorText
					lbl = lblColorText
				Case sender Is cmdColorRTStatsText
					lbl = lblColorRTStatsText
				Case sender Is cmdColorDataValuesText
					lbl = lblColorDataValuesText
				Case sender Is cmdColorPriceUpBar
					lbl = lblColorPriceUpBar
				Case sender Is cmdColorPriceDownBar
					lbl = lblColorPriceDownBar
				Case sender Is cmdColorBarEdgeUp
					lbl = lblColorBarEdgeUp
				Case sender Is cmdColorBarEdgeDown
					lbl = lblColorBarEdgeDown
				Case sender Is cmdColorVolumeUp
					lbl = lblColorVolumeUp
				Case sender Is cmdColorVolumeDown
					lbl = lblColorVolumeDown
				Case sender Is cmdColorGrid
					lbl = lblColorGrid
				Case sender Is cmdColorDivider
					lbl = lblColorDivider
				Case sender Is cmdColorBTMarks
					lbl = lblColorBTMarks
				Case sender Is cmdColorTPMarkersStrategies
					lbl = lblColorTPMarkersStrategies
				Case sender Is cmdColorTPMarkersBrokerage
					lbl = lblColorTPMarkersBrokerage
				Case Else
					Exit Sub
			End Select

			' The dialog opens on the swatch's current colour. Cancel leaves the swatch and the
			' template unchanged.
			ColorDialog1.Color = lbl.BackColor
			If ColorDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
				lbl.BackColor = ColorDialog1.Color
				lbl.Refresh()
				UpdateColorsTab()
				SaveColorDialogCustomColors()
			End If

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sProcName)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, True)
		End Try

	End Sub

	''' <summary>
	''' Sets the localized tab caption and tooltip for the Colors tab.
	''' </summary>
	Private Sub TranslateForm_ColorTab()

		'Colors tab
		tabColors.Text = TL("Colors")
		ToolTip1.SetToolTip(tabColors, TL("Look and feel of the chart."))

	End Sub

End Class
