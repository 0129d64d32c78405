' Builds the chart's right-click context menu and provides helpers that this menu code and other
' chart code use. CreateChartMenus assembles a fixed item tree and adds indicator, system and
' template submenus built from global collections and the template directory tree. It then
' replaces the caller's menu contents with that tree and enables, disables or relabels items based
' on the selected graph, the selected plot, the quote mode and the symbol format. The other
' members delete the selected plot or annotation and save the template, count trade bars, map
' chart zones to drawing areas, test for pending signals and draw dashed lines using a scale
' measured through ConvertCoordinates.
Option Strict On
Option Explicit On

Imports AlbeTix
Imports AlbeTix.modLocalize
Imports OTUtility2008
Imports OTVotingEngine2008
Imports System.Runtime.InteropServices

<ComClass("8B926362-4C38-4b4e-BB1C-8897176B11D6", "97316383-C43F-4602-86C4-3A368626E067", "D3E1B984-62EB-4d9f-8BAC-B8897AE8C933")> _
Partial Public Class CChart
    Implements AlbeTix.INSChart, AlbeTix.IOTGraph, AlbeTix.IOTAnalyzeNotify, AlbeTix.IOTGraphManager, AlbeTix.IOTDataNotify, AlbeTix.IOTPicture, AlbeTix.IOTGraphNotify, System.IDisposable

''' <summary>
''' Returns whatever RemovePlot reports through its ByRef flag. If the exception filter catches an
''' error, it is logged and the function returns False, its default.
''' </summary>
Public Function RemoveTemplatePlot( _
                oPlot As AlbeTix.IOTSystemPlotEx) _
                As Boolean
'------------------------------------------------------------------------------------------------------
'this method deletes the template entry for the given plot
'------------------------------------------------------------------------------------------------------
        Dim bRemoved As Boolean
        ' Passed to FilterNativeException in the When clause and then appended to the logged stack
        ' trace. Exceptions for which the filter returns False are not caught here and propagate
        ' to the caller.
        Dim sNativeStack As String = String.Empty

        Try

100:    moTemplate.RemovePlot(oPlot, bRemoved)
102:    RemoveTemplatePlot = bRemoved

        Catch ex As System.Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
104:        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Counts trade bars from the first bar date to today's trade date using the data provider's
    ''' trade period. Returns 0 when there is no data provider, when either date is not later than
    ''' the cutoff literal, or when a filtered exception is logged.
    ''' </summary>
    Public Function TotalBars() As Integer
        Dim sNativeStack As String = String.Empty

        Try
            If moDP Is Nothing Then Exit Function
            Dim dtToday As DateTime
            Dim dtFirstBar As DateTime
            With moDP.TradePeriodPC
                ' goGlobals.OT_Now is first turned into a trade date so that the count runs
                ' between two values on the same trade calendar.
                dtToday = .MakeTradeDate(goGlobals.OT_Now)
                dtFirstBar = FirstBarDate
                ' Both dates must be later than the cutoff literal. An unassigned DateTime holds
                ' its default value, which fails this test, so missing data yields 0 instead of a
                ' very large bar count.
                If dtToday > #1/2/1970# And dtFirstBar > #1/2/1970# Then
                    TotalBars = .NumTradeBarsBetween(dtFirstBar, dtToday)
                Else
                    TotalBars = 0
                End If
            End With

        Catch ex As System.Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Maps an enuPCDChartZone value to the enuChartArea used by the drawing and coordinate code.
    ''' Zones with no matching case fall back to enuChartAreaZMin.
    ''' </summary>
    Private Function CovnertPCDChartZoneToChartArea( _
            nChartZone As enuPCDChartZone) _
            As enuChartArea
        Dim nArea As enuChartArea

        nArea = enuChartArea.enuChartAreaZMin

        'IMPORTANT!
        'MIN VOLUME PIXELS* STATES MUST BE GROUPED TOGETHER!
        Select Case nChartZone
            Case enuPCDChartZone.enuPCDChartZonePrice
                nArea = enuChartArea.enuChartAreaPrice
            Case enuPCDChartZone.enuPCDChartZonePriceScale
                nArea = enuChartArea.enuChartAreaPriceScale
            Case enuPCDChartZone.enuPCDChartZoneVolume
                nArea = enuChartArea.enuChartAreaVolume
            Case enuPCDChartZone.enuPCDChartZoneVolumeScale
                nArea = enuChartArea.enuChartAreaVolumeScale
            ' A ranged Case matches every enum value that lies numerically between its two ends.
            ' All the min-pixel zones must therefore keep consecutive values between these two
            ' members, or some of them would fall through to Case Else.
            Case enuPCDChartZone.enuPCDCharZoneMinPricePixels To enuPCDChartZone.enuPCDChartZoneMinVolumeaPixels
                nArea = enuChartArea.enuChartAreaFullPlot
            ' The same range rule applies here: every zone from the chevron area member through
            ' the max chevron scale pixels member maps to the full plot scale area.
            Case enuPCDChartZone.enuPCDChartZoneChevronArea To enuPCDChartZone.enuPCDChartZoneMaxChevronScalePixels
                nArea = enuChartArea.enuChartAreaFullPlotScale
            Case Else
                nArea = enuChartArea.enuChartAreaZMin
        End Select

        CovnertPCDChartZoneToChartArea = nArea

    End Function

    ''' <summary>
    ''' Draws a horizontal dashed line at fY1, starting from fX1, with alternating 5-pixel dashes
    ''' and gaps. It adds one to lNumLines for each segment drawn, so the caller keeps a running
    ''' count.
    ''' </summary>
    Private Sub DrawDashedLine( _
            ByVal fX1 As Single, _
            ByVal fY1 As Single, _
            ByVal fX2 As Single, _
            ByVal fY2 As Single, _
            ByVal lLineColor As Integer, _
            ByRef lNumLines As Integer)

        Dim fXPixel As Single
        Dim fYPixel As Single
        Dim lNumDashes As Integer
        Dim lDash As Integer

        'a dash will be 5 pixels long
        Call CalculatePixelInUserScale(enuChartArea.enuChartAreaFullPlot, fXPixel, fYPixel)
        ' Guards against a zero scale, which would make the dash length zero and leave the dash
        ' count below dividing by zero.
        If fXPixel = 0 Then fXPixel = 1
        ' One dash length equals five pixels' worth of user units.
        fXPixel = 5 * fXPixel
        'the total number of dashes to draw
        lNumDashes = CInt(System.Math.Abs(fX2 - fX1) / fXPixel)
        'draw every other dash
        For lDash = 1 To lNumDashes Step 2
            ' Worked example: fX1 = 0, fX2 = 100 and a dash length of 10 give 10 slots. lDash then
            ' takes the values 1, 3, 5, 7 and 9, drawing 0–10, 20–30, 40–50, 60–70 and 80–90 and
            ' leaving the even slots as gaps. CInt rounds halves to even, so a slot count of 2.5
            ' becomes 2.
            Me.moPicture.Line(0, _
                    fX1 + (fXPixel * (lDash - 1)), fY1, _
                    fX1 + (fXPixel * lDash), fY1, _
                    lLineColor)
            ' lNumLines is ByRef and is never reset here, so it accumulates across calls.
            lNumLines += 1
        Next lDash

    End Sub

    ''' <summary>
    ''' Measures the scale by converting the points (0,0) and (1000,1000) for the given area and
    ''' dividing each difference by 1000. Abs keeps fYPixel positive whatever the direction of the Y
    ''' axis. If an exception is caught, the ByRef outputs keep the values passed in; DrawDashedLine
    ''' passes 0 and then replaces it with 1.
    ''' </summary>
    Public Sub CalculatePixelInUserScale( _
            ByVal nArea As enuChartArea, _
            ByRef fXPixel As Single, _
            ByRef fYPixel As Single)
        'this method returns how many pixels equal a unit in user scale

        Dim fX2 As Single
        Dim fX1 As Single
        Dim fY2 As Single
        Dim fY1 As Single
        Dim sNativeStack As String = String.Empty

        Try

            ConvertCoordinates(nArea, False, 0, 0, fX1, fY1)
            ConvertCoordinates(nArea, False, 1000, 1000, fX2, fY2)
            ' Example: if X = 0 converts to 10 and X = 1000 converts to 2010, then fXPixel is 2.
            fXPixel = (fX2 - fX1) / 1000
            fYPixel = System.Math.Abs(fY2 - fY1) / 1000

        Catch ex As System.Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Copies the template's entry and exit delay display flags into the chart's fields. When no
    ''' template is loaded, the fields keep their current values.
    ''' </summary>
    Public Sub SetEntryExitDelayFromTemplate()
'------------------------------------------------------------------------------------------------------
'this method sets the variables that determine whether the entry or exit
'delays/dates are displayed based on the settings in the template
'------------------------------------------------------------------------------------------------------
        Dim sNativeStack As String = String.Empty

        Try
            If moTemplate Is Nothing Then Exit Sub
            mbShowEntryDelays = moTemplate.ShowEntryDelays
            mbShowExitDelays = moTemplate.ShowExitDelays
        Catch ex As System.Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True only when lTBO equals the TBO of the last loaded record and lSig has at least
    ''' one bit set inside the &amp;HF0000 mask. A signal whose bits all lie outside that mask
    ''' returns False even on the last bar. moDP must be set and must hold at least one record,
    ''' because NumRec - 1 indexes the last one.
    ''' </summary>
    Private Function IsPendingSignal( _
            ByVal lTBO As Integer, _
            ByVal lSig As Integer) _
            As Boolean

        'return true if this is a pending signal (for the next day trade)
        'the signal must be on the last day and must have a signal bit set
        IsPendingSignal = TIIf(lTBO = moDP.TBO(moDP.NumRec - 1) And (lSig And &HF0000) <> 0, True, False)

    End Function

    ''' <summary>
    ''' Deletes at most one item per call. That item is the first selected plot whose type is not
    ''' nptDateVisibleLine, nptRefreshEOD or nptDefaultArea, or, if there is none, the active
    ''' annotation graph. Returns True when something was deleted. mbWasDeleteGraph is set to True
    ''' on every call, even when nothing is found.
    ''' </summary>
    Private Function DeleteGraphInternal( _
        ByVal bDisplaySwitchToCustom As Boolean) _
            As Boolean

        Dim bFoundGraph As Boolean
        Dim bDeletedGraph As Boolean
        Dim oPlot As AlbeTix.IOTSystemPlotEx

        mbWasDeleteGraph = True

        For Each oPlot In mcolPlots
            If oPlot.Selected And (oPlot.PlotType <> enuPlotType.nptDateVisibleLine) And (oPlot.PlotType <> enuPlotType.nptRefreshEOD) And (oPlot.PlotType <> enuPlotType.nptDefaultArea) Then
                bFoundGraph = True
                ' For a plot outside the price pane, DeleteAllGraphsInArea is called for that
                ' plot's area. Plots in the price pane skip this step.
                If oPlot.PlotArea <> enuPCDChartZone.enuPCDChartZonePrice Then
                    DeleteAllGraphsInArea(oPlot.PlotArea)
                End If

                ' The switch to a custom template happens only when the caller asks for it, and it
                ' runs before the plot's template entry is removed, refreshed and saved.
                If bDisplaySwitchToCustom Then
                    SwitchToCustomIfApplicable()
                End If

                ' Removal, Refresh and Save run in this order so the saved template no longer
                ' contains the plot. Exit For then stops the loop after the first match.
                Call RemoveTemplatePlot(oPlot)
                moTemplate.Refresh()
                moTemplate.Save()
                Exit For
            End If
        Next

        ' if no indicators selected or we are in drawing annotation mode delete selected annotation TTP 3108
        If bFoundGraph = False AndAlso moActiveGraph IsNot Nothing AndAlso IsPCValidGraph(moActiveGraph) Then
            ' Fallback path: when no qualifying plot is selected, a valid active annotation graph
            ' is deleted instead.
            DeleteGraphObj(moActiveGraph)
            bFoundGraph = True
        End If

        ' Any deletion clears the active graph reference, marks the graphs dirty and requests a
        ' render.
        If bFoundGraph Then
            'remove reference to active graph
            Call GraphDeActivate()
            mbDirtyGraphs = True
            mbRender = True
            bDeletedGraph = True
        End If

        DeleteGraphInternal = bDeletedGraph

    End Function

    ''' <summary>
    ''' Rebuilds the chart context menu from scratch on each call and then sets item states for the
    ''' current selection. The caller's menu object is disposed and reinitialized with the new tree
    ''' rather than replaced, so the caller's reference stays in use. A filtered exception is logged
    ''' and leaves the menu in whatever state it had reached.
    ''' </summary>
    Public Sub CreateChartMenus( _
            ByRef oChartMenu As OTUtility2008.CContextMenu)

        Dim sNativeStack As String = String.Empty

        Dim oMainMenu As OTUtility2008.CMenuItem
        Dim oSubMenu As OTUtility2008.CMenuItem
        Dim bActiveGraph As Boolean
        Dim bSelectedIndicator As Boolean
        Dim oGraph As AlbeTix.IOTGraph

        Try

            'let's get the menu items initialized...
            oMainMenu = New OTUtility2008.CMenuItem
            ' Each item gets a caption passed through TL for localization and a fixed id. The ids
            ' are the keys that Menu.Item looks up further down, so renaming an id means changing
            ' those lookups as well.
            oMainMenu.Initialize("Main Menu", "mnuChartMenu", False)

            oMainMenu.AddItem(TL("Add &Alert...", New Object() {}), "mnuAddAlert", False)
            oMainMenu.AddItem(TL("&Print", New Object() {}), "mnuPrint", False)
            oMainMenu.AddItem(TL("&Reload Data", New Object() {}), "mnuReloadData", False)
            ' A "-" caption produces a separator, and each separator has its own id.
            oMainMenu.AddItem("-", "mnuSep1", False)
            oMainMenu.AddItem(TL("Add Color Chart", New Object() {}), "mnuColorChart", False)
            ' The indicator and system submenus are rebuilt from the global collections on every
            ' call.
            oMainMenu.AddItem(CreateIndicatorsMenu(TL("Add Indicator", New Object() {}), "mnuAddIndicator"))
            oMainMenu.AddItem(CreateSystemsMenu(TL("Add System", New Object() {}), "mnuAddSystem"))

            oSubMenu = New OTUtility2008.CMenuItem
            oSubMenu.Initialize(TL("Pane", New Object() {}), "mnuPane", False)
            oSubMenu.AddItem(TL("Insert", New Object() {}), "mnuPaneInsert", False)
            oSubMenu.AddItem(TL("Remove", New Object() {}), "mnuPaneRemove", False)
            oSubMenu.AddItem(TL("Size Equal", New Object() {}), "mnuPaneSizeEqual", False)
            oMainMenu.AddItem(oSubMenu)

            oSubMenu = New OTUtility2008.CMenuItem
            oSubMenu.Initialize(TL("Template", New Object() {}), "mnuTemplate", False)
            ' The Apply submenu lists the template directory tree, with the chart's current
            ' template checked.
            oSubMenu.AddItem(CreateTemplateApplyMenu(Me, TL("Apply", New Object() {}), "mnuTemplateApply"))
            oSubMenu.AddItem(TL("Save As", New Object() {}), "mnuTemplateSaveAs", False)
            oSubMenu.AddItem("-", "mnuSep2", False)
            oSubMenu.AddItem(TL("Manage", New Object() {}), "mnuTemplateManage", False)
            oMainMenu.AddItem(oSubMenu)

            oMainMenu.AddItem("-", "mnuSep3", False)
            oMainMenu.AddItem(TL("Draw Trendline with A&lert...", New Object() {}), "mnuAlert", False)
            oMainMenu.AddItem("-", "mnuSep4", False)
            oMainMenu.AddItem(TL("Draw &Support/Resistance Line", New Object() {}), "mnuSupport", False)
            oMainMenu.AddItem(TL("Draw Trendline Seg&ment", New Object() {}), "mnuSegment", False)
            oMainMenu.AddItem(TL("Draw &Trendline Ray", New Object() {}), "mnuRay", False)
            oMainMenu.AddItem(TL("Draw Trendline (&Full line)", New Object() {}), "mnuLine", False)
            oMainMenu.AddItem(TL("Draw ""Rule of &Eights""", New Object() {}), "mnuEights", False)
            oMainMenu.AddItem(TL("Draw Re&ward Risk", New Object() {}), "mnuRewardRisk", False)
            ' The Fulcrum drawing item is added only when goSecurity authorizes it, so any lookup
            ' of mnuFulcrum must allow for it being absent.
            If goSecurity.AuthorizedFulcrum Then
                oMainMenu.AddItem(TL("Draw &Fulcrum", New Object() {}), "mnuFulcrum", False)
            End If
            oMainMenu.AddItem(TL("Draw &Fibonacci Retracement", New Object() {}), "mnuFibonacciRetracement", False)
            oMainMenu.AddItem(TL("Add Te&xt", New Object() {}), "mnuTextLabel", False)

            oSubMenu = New OTUtility2008.CMenuItem
            oSubMenu.Initialize(TL("Add Si&gnal", New Object() {}), "mnuAddSignal", False)
            oSubMenu.AddItem(TL("&Long", New Object() {}), "mnuLongSignal", False)
            oSubMenu.AddItem(TL("&Short", New Object() {}), "mnuShortSignal", False)
            oSubMenu.AddItem(TL("&Reinforcing Long", New Object() {}), "mnuReinforcingLongSignal", False)
            oSubMenu.AddItem(TL("R&einforcing Short", New Object() {}), "mnuReinforcingShortSignal", False)
            oMainMenu.AddItem(oSubMenu)

            oMainMenu.AddItem("-", "mnuSep5", False)
            oMainMenu.AddItem(TL("Set as Alert L&ine...", New Object() {}), "mnuSetAsAlertLine", False)
            oMainMenu.AddItem(TL("Pr&operties...", New Object() {}), "mnuGraphProperties", False)
            ' This separator has an empty id.
            oMainMenu.AddItem("-", "", False)
            oMainMenu.AddItem(TL("&Delete", New Object() {}), "mnuDeleteGraph", False)
            oMainMenu.AddItem(TL("Delete All", New Object() {}), "mnuDeleteAllAnnotations", False)
            ' Dispose runs before Initialize so the old tree is released and the same object
            ' receives the new one.
            oChartMenu.Dispose()
            Call oChartMenu.Initialize(oMainMenu)

            ' The selection is read through the IOTGraphManager interface. A selected graph and a
            ' selected plot are tracked separately, and either one enables Delete.
            oGraph = DirectCast(Me, AlbeTix.IOTGraphManager).SelectedGraph
            bActiveGraph = Not oGraph Is Nothing
            bSelectedIndicator = Not SelectedPlot Is Nothing

100:        oChartMenu.Menu.Item("mnuDeleteGraph").Enabled = bActiveGraph Or bSelectedIndicator
104:        oChartMenu.Menu.Item("mnuSetAsAlertLine").Enabled = bActiveGraph And goGlobals.Mode <> enuMode.NoQuotes
            ' Set as Alert Line is enabled only for horizontal line, positive exit and negative
            ' exit graphs, and never in NoQuotes mode. Its caption becomes Reset Alert Line when
            ' the value GetProperties returns for the graph is True, and Set as Alert Line
            ' otherwise.
            If bActiveGraph Then
                If (oGraph.Type = enuGraphType.graphtypeHorizontalLine Or _
                     oGraph.Type = enuGraphType.graphtypePosExit Or _
                     oGraph.Type = enuGraphType.graphtypeNegExit) And bActiveGraph Then

                    'turn if off if alerts not allowed
106:                oChartMenu.Menu.Item("mnuSetAsAlertLine").Enabled = goGlobals.Mode <> enuMode.NoQuotes

110:                oChartMenu.Menu.Item("mnuSetAsAlertLine").Text = _
                                TIIf(CBool(oGraph.GetProperties(108)), TL("Reset Alert Line"), TL("Set as Alert Line"))
                Else
                    'disable menu item
                    oChartMenu.Menu.Item("mnuSetAsAlertLine").Text = TL("Set as Alert Line")
                    ' Any other graph type gets the default caption and a disabled item,
                    ' overriding the enabled state set earlier.
                    oChartMenu.Menu.Item("mnuSetAsAlertLine").Enabled = False
                End If
            Else
                'disable menu item
                oChartMenu.Menu.Item("mnuSetAsAlertLine").Text = TL("Set as Alert Line")
                ' With no graph selected, the item is reset in the same way.
                oChartMenu.Menu.Item("mnuSetAsAlertLine").Enabled = False
            End If

            ' A temporary symbol object is used only to read the chart symbol's path index and
            ' format, and it is disposed at the end.
            Dim oSymbol As OTProcess2008.CSymbol
            oSymbol = New OTProcess2008.CSymbol
            oSymbol.Symbol = SymbolInfo.sSymbol
            Dim sFormat As String
            'determine if Reload Data option should be disabled (if Market selected)
            'i.e. disable reload data menu item if this is a market
200:        If oSymbol.PathIndex > 0 Then
                ' Reload Data is disabled only when the symbol has a positive PathIndex and its
                ' format is "M", compared without regard to case.
                sFormat = oSymbol.Format()
202:            If StrComp(sFormat, "M", vbTextCompare) = 0 Then
                    oChartMenu.Menu.Item("mnuReloadData").Enabled = False
204:            End If
            End If
            oSymbol.Dispose()

        Catch ex As System.Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the Add Indicator submenu from gcolAllIndicatorsObjects, skipping proprietary
    ''' indicators. Indicators without a menu category go into letter-range submenus chosen by the
    ''' first character of their name; those with a category go into a submenu of that name. A
    ''' SortedList orders the submenus, and a single separator divides the letter ranges from the
    ''' named categories.
    ''' </summary>
    Private Function CreateIndicatorsMenu( _
            ByVal sCaption As String, _
            ByVal sMenuId As String) As OTUtility2008.CMenuItem

        Dim oIndicatorMenu As OTUtility2008.CMenuItem
        Dim oChildMenu As OTUtility2008.CMenuItem
        Dim oCategoryMenus As SortedList(Of String, OTUtility2008.CMenuItem)
        Dim oIndicator As AlbeTix.CIndicatorBase
        Dim sCategory As String
        Dim sLetterGroup As String
        Dim sMenuGroup As String
        Dim lIndex As Integer

        oIndicatorMenu = New OTUtility2008.CMenuItem
        oCategoryMenus = New SortedList(Of String, OTUtility2008.CMenuItem)

        oIndicatorMenu.Initialize(sCaption, sMenuId)
        ' When there is no indicator collection, the submenu is returned empty.
        If gcolAllIndicatorsObjects Is Nothing Then
            CreateIndicatorsMenu = oIndicatorMenu
            Exit Function
        End If
        For lIndex = 0 To gcolAllIndicatorsObjects.Count - 1
            ' Items are read in the collection's index order through GetKey, so indicators appear
            ' in that order within each submenu.
            oIndicator = CType(gcolAllIndicatorsObjects.Item(gcolAllIndicatorsObjects.GetKey(lIndex)), AlbeTix.CIndicatorBase)
            If Not oIndicator.Proprietary Then
                Dim sName As String
                sCategory = oIndicator.MenuCategory()
                If sCategory.Length = 0 Then
                    'REDMINE 706 SORT INDICATORS INTO ALPHABETICAL CATEGORIES
                    sName = oIndicator.Name()

                    ' Chars(0) requires a non-empty name. Example: "Stochastic" upper-cases to "S"
                    ' and lands in "Q-S"; a name that starts with a digit or a symbol lands in
                    ' "Other".
                    Select Case sName.ToUpper().Chars(0)
                        Case "A"c, "B"c, "C"c
                            sLetterGroup = "A-C"
                        Case "D"c, "E"c, "F"c, "G"c, "H"c, "I"c, "J"c
                            sLetterGroup = "D-J"
                        Case "K"c, "L"c, "M"c
                            sLetterGroup = "K-M"
                        Case "N"c, "O"c, "P"c
                            sLetterGroup = "N-P"
                        Case "Q"c, "R"c, "S"c
                            sLetterGroup = "Q-S"
                        Case "T"c, "U"c
                            sLetterGroup = "T-U"
                        Case "V"c, "W"c, "X"c, "Y"c, "Z"c
                            sLetterGroup = "V-Z"
                        Case Else
                            sLetterGroup = "Other"
                    End Select
                    sCategory = sLetterGroup
                    'END OF REDMINE 706 CODE
                    sMenuGroup = sCategory
                Else
                    ' The "ZZZZ_" prefix serves only as a sort key. It makes every named category
                    ' sort after the letter ranges and "Other", while the submenu keeps the plain
                    ' category name as its caption and id. Example: the category "Volume" is
                    ' stored under "ZZZZ_Volume" but shown as "Volume".
                    sMenuGroup = "ZZZZ_" & sCategory
                End If

                If oCategoryMenus.ContainsKey(sMenuGroup) Then
                    oChildMenu = oCategoryMenus(sMenuGroup)
                Else
                    oChildMenu = New OTUtility2008.CMenuItem()
                    ' The caption and the id are both the unprefixed category name.
                    oChildMenu.Initialize(sCategory, sCategory)
                    oCategoryMenus.Add(sMenuGroup, oChildMenu)
                End If

                ' The "&" prefix makes the first character of the name the menu accelerator. Count
                ' is read before the add, so the last argument is True when the submenu already
                ' holds 40, 80 or any later multiple of 40 items.
                oChildMenu.AddItem("&" & oIndicator.Name, oIndicator.Name, (oChildMenu.Count > 0) And (oChildMenu.Count Mod 40 = 0))

            End If
        Next

        ' sMenuGroup now holds the previous key, so the separator is added only once, just before
        ' the first "ZZZZ" key. If no key has the prefix, no separator appears; if the first key
        ' has it, the separator comes first.
        sMenuGroup = ""
        For lIndex = 0 To oCategoryMenus.Count() - 1
            If (oCategoryMenus.Keys.Item(lIndex).StartsWith("ZZZZ")) AndAlso (sMenuGroup.StartsWith("ZZZZ") = False) Then
                oIndicatorMenu.AddItem("-", "SplitterIndicators1")
            End If

            'Add the Sub Menu for each Category Key
            oChildMenu = oCategoryMenus.Item(oCategoryMenus.Keys.Item(lIndex))
            oIndicatorMenu.AddItem(oChildMenu)

            sMenuGroup = oCategoryMenus.Keys.Item(lIndex)
        Next

        CreateIndicatorsMenu = oIndicatorMenu

    End Function

    ''' <summary>
    ''' Builds the Add System submenu in the same way as the indicator menu, but groups systems by
    ''' their short name and shows each entry as the short name, a tab and the full name. Systems
    ''' are first copied into a SortedList keyed by short name, so the entries within each submenu
    ''' appear in sorted order.
    ''' </summary>
    Private Function CreateSystemsMenu( _
            ByVal sCaption As String, _
            ByVal sMenuId As String) As OTUtility2008.CMenuItem

        Dim oSystemMenu As OTUtility2008.CMenuItem
        Dim oChildMenu As OTUtility2008.CMenuItem
        Dim oCategoryMenus As SortedList(Of String, OTUtility2008.CMenuItem)
        Dim oSystems As SortedList(Of String, AlbeTix.CSystemBase)
        Dim oSystem As AlbeTix.CSystemBase
        Dim sCategory As String
        Dim sLetterGroup As String
        Dim sMenuGroup As String
        Dim lIndex As Integer

        oSystemMenu = New OTUtility2008.CMenuItem
        oCategoryMenus = New SortedList(Of String, OTUtility2008.CMenuItem)
        oSystems = New SortedList(Of String, AlbeTix.CSystemBase)

        oSystemMenu.Initialize(sCaption, sMenuId)
        If gcolAllSystemObjects Is Nothing Then
            CreateSystemsMenu = oSystemMenu
            Exit Function
        End If
        For lIndex = 0 To gcolAllSystemObjects.Count - 1
            oSystem = CType(gcolAllSystemObjects.Item(gcolAllSystemObjects.GetKey(lIndex)), AlbeTix.CSystemBase)
            ' SortedList.Add throws ArgumentException on a duplicate key, so two systems with the
            ' same short name raise an exception here. This function has no handler of its own, so
            ' the exception reaches CreateChartMenus.
            oSystems.Add(oSystem.ShortName, oSystem)
        Next
        ' The loop bound is the source collection's count, which equals the sorted list's count
        ' once every Add above has succeeded.
        For lIndex = 0 To gcolAllSystemObjects.Count - 1
            oSystem = oSystems.Item(oSystems.Keys.Item(lIndex))
            If Not oSystem.Proprietary Then
                Dim sName As String
                sCategory = oSystem.MenuCategory()
                If sCategory.Length = 0 Then
                    'REDMINE 706 SORT SYSTEMS INTO ALPHABETICAL CATEGORIES
                    sName = oSystem.ShortName() 'was oSystem.Name but TTP 2039. Sort by short name not long name

                    ' Example: the short name "rsi" becomes "R" and goes under "Q-S". Chars(0)
                    ' requires a non-empty short name.
                    Select Case sName.ToUpper().Chars(0)
                        Case "A"c, "B"c, "C"c
                            sLetterGroup = "A-C"
                        Case "D"c, "E"c, "F"c, "G"c, "H"c, "I"c, "J"c
                            sLetterGroup = "D-J"
                        Case "K"c, "L"c, "M"c
                            sLetterGroup = "K-M"
                        Case "N"c, "O"c, "P"c
                            sLetterGroup = "N-P"
                        Case "Q"c, "R"c, "S"c
                            sLetterGroup = "Q-S"
                        Case "T"c, "U"c
                            sLetterGroup = "T-U"
                        Case "V"c, "W"c, "X"c, "Y"c, "Z"c
                            sLetterGroup = "V-Z"
                        Case Else
                            sLetterGroup = "Other"
                    End Select
                    sCategory = sLetterGroup
                    'END OF REDMINE 706 CODE
                    sMenuGroup = sCategory
                Else
                    ' The same "ZZZZ_" sort-key rule applies as in the indicator menu.
                    sMenuGroup = "ZZZZ_" & sCategory
                End If

                If oCategoryMenus.ContainsKey(sMenuGroup) Then
                    oChildMenu = oCategoryMenus(sMenuGroup)
                Else
                    oChildMenu = New OTUtility2008.CMenuItem()
                    oChildMenu.Initialize(sCategory, sCategory)
                    oCategoryMenus.Add(sMenuGroup, oChildMenu)
                End If

                ' The menu id is the short name alone, and Chr(9) places a tab between the short
                ' and full names in the caption. The 40-item flag works as it does in the
                ' indicator menu.
                oChildMenu.AddItem("&" & oSystem.ShortName & " " & Chr(9) & oSystem.Name, oSystem.ShortName, _
                        (oChildMenu.Count > 0) And (oChildMenu.Count Mod 40 = 0))

            End If
        Next

        ' One separator is added before the first named category, as in the indicator menu, but
        ' with its own id.
        sMenuGroup = ""
        For lIndex = 0 To oCategoryMenus.Count() - 1
            If (oCategoryMenus.Keys.Item(lIndex).StartsWith("ZZZZ")) AndAlso (sMenuGroup.StartsWith("ZZZZ") = False) Then
                oSystemMenu.AddItem("-", "SplitterSystems1")
            End If

            'Add Systems and Categories Sub Menus for each Category Key
            oChildMenu = oCategoryMenus.Item(oCategoryMenus.Keys.Item(lIndex))
            oSystemMenu.AddItem(oChildMenu)

            sMenuGroup = oCategoryMenus.Keys.Item(lIndex)
        Next


        CreateSystemsMenu = oSystemMenu

    End Function

    ''' <summary>
    ''' Returns a submenu with only its caption and id set and no items.
    ''' </summary>
    Private Function CreateMeasurementsMenu( _
            ByVal sCaption As String, _
            ByVal sMenuId As String) As OTUtility2008.CMenuItem

        Dim oMeasurementMenu As OTUtility2008.CMenuItem
        Dim sMenuGroup As String

        oMeasurementMenu = New OTUtility2008.CMenuItem
        sMenuGroup = ""
        oMeasurementMenu.Initialize(sCaption, sMenuId)

        CreateMeasurementsMenu = oMeasurementMenu

    End Function

    ''' <summary>
    ''' Builds the template Apply submenu from goChartTemplateMgr's template tree and checks the
    ''' template currently named on oChart.
    ''' </summary>
    Private Function CreateTemplateApplyMenu(ByVal oChart As CChart, ByVal sCaption As String, ByVal sMenuId As String) As OTUtility2008.CMenuItem
        'create the Apply sub menu
        Dim oApplyMenu As OTUtility2008.CMenuItem
        oApplyMenu = New OTUtility2008.CMenuItem
        oApplyMenu.Initialize(sCaption, sMenuId)
        SetTemplatesMenu(oApplyMenu, goChartTemplateMgr.TemplateTree, oChart.Template.Name)
        CreateTemplateApplyMenu = oApplyMenu

    End Function

    ''' <summary>
    ''' Walks one level of the template tree and recurses into folders. A folder with at least one
    ''' entry becomes a submenu whose id is the parent id, an underscore and the folder name; for
    ''' example, "Stocks" under mnuTemplateApply gets the id mnuTemplateApply_Stocks, and its
    ''' subfolders extend that chain. Files become items whose caption and id are the file name.
    ''' </summary>
    Private Sub SetTemplatesMenu(ByVal oMenu As OTUtility2008.CMenuItem, ByVal oTemplateTree As CDirectoryTree, ByVal sCurrentTemplate As String)
        Dim lIndex As Integer
        Dim oFld As OTUtility2008.CMenuItem

        'loop thru the list of template files
        For lIndex = 0 To oTemplateTree.NumItems - 1
            If oTemplateTree.Item(lIndex).IsDirectory Then
                'filter out subdirs with no files in them
                If oTemplateTree.Item(lIndex).NumItems <> 0 Then
                    oFld = New OTUtility2008.CMenuItem
                    oFld.Initialize(oTemplateTree.Item(lIndex).Name, oMenu.Id + "_" + oTemplateTree.Item(lIndex).Name)
                    oMenu.AddItem(oFld)
                    SetTemplatesMenu(oFld, oTemplateTree.Item(lIndex), sCurrentTemplate)
                End If
            Else
                ' The last argument uses the tree index, which also counts folders. It is True at
                ' index 40, 80 and later multiples of 40, not according to how many items the menu
                ' already holds.
                oMenu.AddItem(oTemplateTree.Item(lIndex).Name, oTemplateTree.Item(lIndex).Name, (lIndex > 0) And (lIndex Mod 40 = 0))

                ' The item is looked up again by name to set its check mark, which is True when
                ' the name matches sCurrentTemplate without regard to case.
                oMenu.Item(oTemplateTree.Item(lIndex).Name).Checked = _
                            StrComp(oTemplateTree.Item(lIndex).Name, sCurrentTemplate, vbTextCompare) = 0
            End If
        Next

    End Sub

End Class
