' Keeps a chart template's plot list, colour panes and colour scheme in step with the user's
' display choices, and persists them. Colour panes are written to an INI-style store as nested
' sections, one per pane, per area and per rule. Stop, pattern and trade-plan plottables are
' loaded and saved under one section name built from their type and name. Saved ProgIDs are
' rewritten to current namespaces by ProgIDFixup, which falls back to
' ConvertProgIDToCurrentProduct and CheckDllName. The Display* methods add, reset or remove
' entries in mcolPlots. The dirty checks compare the live plots with a caller's copy entry by
' entry.
Imports OTUtility2008
Imports AlbeTix
Imports ADODB
Imports System.Runtime.InteropServices

<ComClass("D3DDA1BF-D080-490F-894F-7CDC07268A46", "3A4C1A79-7D22-48D8-BC60-4F528CC88075", "3081A7F7-EDE6-4F15-9906-461C74C052AD")> _
Partial Public Class CChartTemplate
   Implements IOTVBAScriptNotify, IDisposable


   ''' <summary>
   ''' Writes the colour chart as a three-level tree of sections, where names grow by index: pane 1,
   ''' area 0, rule 2 is stored under "ColorPane_1_0_2". A reader must walk the same counts in the
   ''' same order to find every key. Each rule is serialised through a BinaryWriter into a fresh
   ''' MemoryStream and stored as that stream's byte array, so its byte layout follows the type that
   ''' Rule(k) returns.
   ''' </summary>
   Private Shared Sub SaveColorPanes(ByVal oIni As OTUtility2008.CIni, ByVal oColorChart As CColorChart)
      
      Dim i As Int32

      ' The pane count goes first so a loader knows how many "ColorPane_i" sections to read.
      oIni.SaveData("ColorChart", "NumColorPanes", oColorChart.NumColorPanes)

      For i = 0 To oColorChart.NumColorPanes - 1

         oIni.SaveData("ColorPane_" & i, "PlotZone", CType(oColorChart.Item(i).ChartZone, Int32))
         oIni.SaveData("ColorPane_" & i, "Pane", oColorChart.Item(i).Pane)
         oIni.SaveData("ColorPane_" & i, "NumColorPaneAreas", oColorChart.Item(i).NumColorPaneAreas)

         Dim j As Int32
         For j = 0 To oColorChart.Item(i).NumColorPaneAreas - 1

            oIni.SaveData("ColorPane_" & i & "_" & j, "ColorPaneArea", oColorChart.Item(i).Item(j).Area)
            oIni.SaveData("ColorPane_" & i & "_" & j, "NumColorPaneCriteria", oColorChart.Item(i).Item(j).NumCriteriaRules)

            Dim k As Int32
            For k = 0 To oColorChart.Item(i).Item(j).NumCriteriaRules - 1

               Dim oMemStream As New IO.MemoryStream
               Dim oBinWriter As New IO.BinaryWriter(oMemStream)
               Dim sSymbol As String

               sSymbol = oColorChart.Item(i).Item(j).Symbol(k)
               ' The symbol "Current" is stored as an empty string, so a saved rule holds no
               ' literal "Current" symbol.
               If sSymbol = "Current" Then
                  sSymbol = ""
               End If

               oBinWriter.Write(oColorChart.Item(i).Item(j).Rule(k))

               oIni.SaveData("ColorPane_" & i & "_" & j & "_" & k, "CriteriaRule", oMemStream.ToArray)
               oIni.SaveData("ColorPane_" & i & "_" & j & "_" & k, "CriteriaRuleSymbol", sSymbol)
               ' ColorTranslator.ToOle turns the .NET Color into an Int32 OLE colour value, so the
               ' key holds a plain integer and not a Color.
               oIni.SaveData("ColorPane_" & i & "_" & j & "_" & k, _
                                             "CriteriaRuleColor", System.Drawing.ColorTranslator.ToOle(oColorChart.Item(i).Item(j).Color(k)))
               oIni.SaveData("ColorPane_" & i & "_" & j & "_" & k, _
                                             "CriteriaRuleFunction", oColorChart.Item(i).Item(j).Function(k))

            Next

         Next

      Next

   End Sub

   ''' <summary>
   ''' Builds the same "&lt;Type&gt;_&lt;Name&gt;_0" section name as SavePlottable, so a plottable
   ''' saved there is found here. For any plot type other than Stop, Pattern or TradePlan it returns
   ''' without loading anything.
   ''' </summary>
   Friend Sub LoadPlottable(ByVal oPlottable As CPlottableBase)

      Dim sSection As String

      Select Case oPlottable.PlotType
         Case enuPlotType.Stop
            sSection = "Stop_" & oPlottable.Name & "_0"
         Case enuPlotType.Pattern
            sSection = "Pattern_" & oPlottable.Name & "_0"
         Case enuPlotType.TradePlan
            sSection = "TradePlan_" & oPlottable.Name & "_0"
         Case Else
            Exit Sub
      End Select

      ' The two Boolean arguments are passed through unchanged to CPlottableUtil.LoadPlottable.
      CPlottableUtil.LoadPlottable(oPlottable, False, True, moIni, sSection)

   End Sub

   ''' <summary>
   ''' The store is pointed at msPath and msTable only when a path is set. It is switched back to
   ''' memory on both normal exits, the early one included, so later INI work is not sent to the
   ''' database by mistake.
   ''' </summary>
   Friend Sub SavePlottable(ByVal oPlottable As CPlottableBase, ByVal bSaveParameters As Boolean, ByVal bSaveLineStyles As Boolean)

      If msPath.Length > 0 Then
         moIni.SwitchToDB(msPath, msTable)
      End If

      Dim sSection As String

      Select Case oPlottable.PlotType
         Case enuPlotType.Stop
            sSection = "Stop_" & oPlottable.Name & "_0"
         Case enuPlotType.Pattern
            sSection = "Pattern_" & oPlottable.Name & "_0"
         Case enuPlotType.TradePlan
            sSection = "TradePlan_" & oPlottable.Name & "_0"
         Case Else
            ' Switches back even though the DB switch above may not have happened. This keeps the
            ' exit state the same on both paths.
            moIni.SwitchToMemory()
            Exit Sub
      End Select

      CPlottableUtil.SavePlottable(oPlottable, bSaveParameters, bSaveLineStyles, moIni, sSection)

      moIni.SwitchToMemory()

   End Sub

   ''' <summary>
   ''' Rewrites an old ProgID in place and returns True only when it changed something. Checks run
   ''' in order and the first match wins: ProgIDs already in either current namespace return False
   ''' at once. Then come the project DLL prefixes, then the system DLL prefixes, and then the
   ''' project-ending substrings.
   ''' </summary>
   Private Shared Function ProgIDFixup(ByRef sProgID As String) As Boolean

      If sProgID.ToUpper.StartsWith(UCase("OTIndi2008.")) Then
         Return False
      End If

      If sProgID.ToUpper.StartsWith(UCase("OTSystems2008.")) Then
         Return False
      End If

      Dim i As Int32
      Dim sTemp As String = sProgID

      ' A matching prefix is cut off by its own length and the rest is kept, so only the library
      ' part of the ProgID changes and the class part stays the same.
      For i = 0 To masProjectDLLs.Length - 1
         If sProgID.ToUpper.StartsWith(masProjectDLLs(i).ToUpper) Then
            sProgID = "OTIndi2008." & sProgID.Substring(masProjectDLLs(i).Length)
            Return True
         End If
      Next

      For i = 0 To masSystemDLLs.Length - 1
         If sProgID.ToUpper.StartsWith(masSystemDLLs(i).ToUpper) Then
            sProgID = "OTSystems2008." & sProgID.Substring(masSystemDLLs(i).Length)
            Return True
         End If
      Next

      ' InStr here compares text without regard to case. The ending found is then swapped for
      ' "2008.".
      For i = 0 To masProjectEnds.Length - 1
         If InStr(sProgID, masProjectEnds(i), CompareMethod.Text) > 0 Then
            sProgID = sProgID.Replace(masProjectEnds(i), "2008.")
            ' A result that still lacks the "OT" prefix is handed to the product-by-product
            ' mapping in ConvertProgIDToCurrentProduct.
            If Not sProgID.ToUpper.StartsWith(UCase("OT")) Then
               ConvertProgIDToCurrentProduct(sProgID)
            End If
            Return True
         End If
      Next

      Return False

   End Function

   ''' <summary>
   ''' Tries each known product name in turn and stops at the first one CheckDllName accepts and
   ''' rewrites. A ProgID that matches none of them is left unchanged.
   ''' </summary>
   Public Shared Sub ConvertProgIDToCurrentProduct(ByRef sProgId As String)

      Dim sNativeExceptionInfo As String = String.Empty

      Try

         If CheckDllName(sProgId, "GMMA", "OTGMMA2008") Then
            Exit Sub
         ElseIf CheckDllName(sProgId, "PatternSystems", "OTPatternSystems2008") Then
            Exit Sub
         ElseIf CheckDllName(sProgId, "PatternSystemsTwo", "OTPatternSystemsTwo2008") Then
            Exit Sub
         ElseIf CheckDllName(sProgId, "CandlePatternSystems", "OTCandlePatternSystems2008") Then
            Exit Sub
         ElseIf CheckDllName(sProgId, "TLBSystemsTwo", "OTTLBSystemsTwo2008") Then
            Exit Sub
         ElseIf CheckDllName(sProgId, "TLBSystems", "OTTLBSystems2008") Then
            Exit Sub
         ElseIf CheckDllName(sProgId, "TrendBreak", "OTTrendBreak2008") Then
            Exit Sub
         ElseIf CheckDllName(sProgId, "RSITLB", "OTRSITLB2008") Then
            Exit Sub
         ElseIf CheckDllName(sProgId, "CamPivot", "OTCamPivot2008") Then
            Exit Sub
         ElseIf CheckDllName(sProgId, "ARMSupport", "OTARMSupport2008") Then
            Exit Sub
         ElseIf CheckDllName(sProgId, "VolumeSystems", "OTVolumeSystems2008") Then
            Exit Sub
         ElseIf CheckDllName(sProgId, "DBox", "OTDBox2008") Then
            Exit Sub
         ElseIf CheckDllName(sProgId, "FVE", "OTFVE2008") Then
            Exit Sub
         ElseIf CheckDllName(sProgId, "Pring", "OTPring2008") Then
            Exit Sub
         ElseIf CheckDllName(sProgId, "ValidTrendLine", "ValidTrendLine2008") Then
            Exit Sub
         ElseIf CheckDllName(sProgId, "TradabilityIndex", "TradabilityIndex2008") Then
            Exit Sub
         End If
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)   ' ex filter
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
               "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, False)
      End Try

   End Sub

   ''' <summary>
   ''' Replaces the library part of sProgId (the text before the first dot) with sNameSpace. This
   ''' happens when that part ends in sNameOnly plus "2008", compared without regard to case, and
   ''' has exactly the length of sNameSpace. Example: "XXGMMA2008.CClass" gives "XXGMMA2008", 10
   ''' characters and ending in "GMMA2008", the same length as "OTGMMA2008", so the result is
   ''' "OTGMMA2008.CClass".
   ''' </summary>
   Public Shared Function CheckDllName(ByRef sProgId As String, ByVal sNameOnly As String, ByVal sNameSpace As String) As Boolean
      Dim sTemp As String
      Dim sNativeExceptionInfo As String = String.Empty
      Try
         ' A ProgID with no dot has no library part to compare, so it is rejected.
         If sProgId.IndexOf(".") = -1 Then
            Return False
         End If
         sTemp = sProgId.Substring(0, sProgId.IndexOf("."))

         ' The length check means a library part is rewritten only when its text before the name
         ' is as long as the target's. That is two characters for the "OT…" targets and none for
         ' the last two names.
         If sTemp.ToUpper.EndsWith(UCase(sNameOnly & "2008")) AndAlso _
                                                            sTemp.Length = sNameSpace.Length Then
            ' String.Replace swaps every case-sensitive occurrence of the library text anywhere in
            ' the ProgID, not just the first.
            sProgId = sProgId.Replace(sTemp, sNameSpace)
            Return True
         End If
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)    ' ex filter
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
               "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, False)
      End Try
      Return False
   End Function

   ''' <summary>
   ''' Makes the plot list match mbPlotVotedSignals, working on a copy that is written back with
   ''' SetPlots. Switched on, it adds a "Voted Signals" plot to the price zone if none exists.
   ''' Switched off, it disposes and removes every plot with that name. In both cases it then saves
   ''' and refreshes.
   ''' </summary>
   Private Sub DisplayVotedSignals()

      Dim bFound As Boolean
      Dim oPlotsTemp As New CPlotTemplateCollectionCore

      Dim i As Int32
      Dim nPlotArea As enuPCDChartZone
      Dim sPlotName As String = "Voted Signals"
      Dim nSPSubProgID As Int32
      nSPSubProgID = 0

      Dim oPlottable As INSPlottable = Nothing
      Dim sProgID As String

      nPlotArea = enuPCDChartZone.Price

      If mbPlotVotedSignals = True Then

         bFound = False
         GetPlots(oPlotsTemp)
         ' Plots are matched by the plottable's Name using an exact, case-sensitive
         ' String.Compare, and entries with no plottable are skipped.
         For i = 0 To oPlotsTemp.Count - 1
            If oPlotsTemp.Item(i).Plottable Is Nothing = False Then
               If String.Compare(oPlotsTemp.Item(i).Plottable.Name, sPlotName) = 0 Then
                  bFound = True
                  Exit For   'No need to set plots as they were not changed
               End If
            End If
         Next

         ' The ProgID is looked up by display name in the voting engine's indicator table and is
         ' then used to create the plottable.
         sProgID = CType(OTVotingEngine2008.modSDK.gcolAllIndicators.Item(sPlotName), String)
         If bFound = False And oPlottable Is Nothing Then
            oPlottable = OTVotingEngine2008.CVotingEngineLib.CreatePlottableObject(sProgID)

            'This line will find a unique number for this ProgId so that
            'the current second ProgId and this will be different
            nSPSubProgID = GetNextSubProgId(sProgID, oPlotsTemp)

            ' Added as a Signal in the price zone with its own sub-ID, then pushed to the live
            ' list and placed in its plot area.
            oPlotsTemp.Add(nPlotArea, enuPlotType.Signal, oPlottable, sProgID, nSPSubProgID)
            SetPlots(oPlotsTemp)

            UpdatePlotArea(sProgID, nSPSubProgID, nPlotArea)
         End If
      Else
         GetPlots(oPlotsTemp)
         ' Walks backward so that Remove(i) shifts only entries already visited, and no matching
         ' plot is skipped.
         For i = oPlotsTemp.Count - 1 To 0 Step -1
            If oPlotsTemp.Item(i).Plottable Is Nothing = False Then
               If String.Compare(oPlotsTemp.Item(i).Plottable.Name, sPlotName) = 0 Then
                  oPlottable = oPlotsTemp.Item(i).Plottable
                  If oPlottable Is Nothing = False Then
                     oPlottable.Dispose()
                  End If
                  oPlotsTemp.Remove(i)
               End If
            End If
         Next

      End If

      ' Also runs when an existing plot was found, writing back the unchanged copy.
      SetPlots(oPlotsTemp)
      'Must save to memory so it will show after refresh 
      Save()
      ' this must be refreshed
      Me.Refresh()
      oPlotsTemp.Clear()
      oPlotsTemp = Nothing

   End Sub


   ''' <summary>
   ''' With stops on, it makes sure a Stop entry exists: it adds one, or resets the found entry to
   ''' Stop while keeping its plot area. With stops off, it removes every Stop entry.
   ''' </summary>
   Private Sub DisplayStops()

      Dim nIndex As Int32
      Dim nPlotArea As enuPCDChartZone

      If mbShowStops = True Then

         ' The key for a plot type is looked up first, and IndexOfKey returns -1 when no entry has
         ' it.
         nIndex = mcolPlots.IndexOfKey(mcolPlots.GetKey(enuPlotType.Stop))
         If nIndex = -1 Then
            ' If Stop exists, show the Stop; if not, create it
            mcolPlots.Add(enuPlotType.Stop)
         Else
            ' if the Stop exists but the passed nIndex points to another 
            ' plot type, then delete that plot and add the Stop
            nPlotArea = mcolPlots.Item(nIndex).PlotArea
            ' Reset is wrapped by saving and restoring PlotArea, so the entry stays in its chart
            ' zone.
            mcolPlots.Item(nIndex).Reset(enuPlotType.Stop)
            mcolPlots.Item(nIndex).PlotArea = nPlotArea
         End If

      Else

         nIndex = 0
         ' The index moves on only when the current entry is not removed, so after RemovePlot the
         ' same index is checked again.
         Do While nIndex < mcolPlots.Count
            If mcolPlots.Item(nIndex).Type = enuPlotType.Stop Then
               RemovePlot(nIndex)
            Else
               nIndex = nIndex + 1
            End If
         Loop

      End If

   End Sub

   ''' <summary>
   ''' Same add-or-reset step as DisplayStops, for Pattern entries, and it has no branch that
   ''' removes them.
   ''' </summary>
   Private Sub DisplayPatterns()

      Dim nIndex As Int32
      Dim nPlotArea As enuPCDChartZone

      nIndex = mcolPlots.IndexOfKey(mcolPlots.GetKey(enuPlotType.Pattern))
      If nIndex = -1 Then
         mcolPlots.Add(enuPlotType.Pattern)
      Else
         nPlotArea = mcolPlots.Item(nIndex).PlotArea
         mcolPlots.Item(nIndex).Reset(enuPlotType.Pattern)
         mcolPlots.Item(nIndex).PlotArea = nPlotArea
      End If

   End Sub

   ''' <summary>
   ''' Same add-or-reset step as DisplayStops, for TradePlan entries, and it has no branch that
   ''' removes them.
   ''' </summary>
   Private Sub DisplayTradePlans()

      Dim nIndex As Int32
      Dim nPlotArea As enuPCDChartZone

      nIndex = mcolPlots.IndexOfKey(mcolPlots.GetKey(enuPlotType.TradePlan))
      If nIndex = -1 Then
         mcolPlots.Add(enuPlotType.TradePlan)
      Else
         nPlotArea = mcolPlots.Item(nIndex).PlotArea
         mcolPlots.Item(nIndex).Reset(enuPlotType.TradePlan)
         mcolPlots.Item(nIndex).PlotArea = nPlotArea
      End If

   End Sub

   ''' <summary>
   ''' Records the requested scheme and then overwrites the live colour fields. An unknown value
   ''' gets Normal colours but is still kept in mnChartColorScheme.
   ''' </summary>
   Friend Sub SetColorScheme(ByVal nChartColorScheme As enuChartColorScheme)

      mnChartColorScheme = nChartColorScheme
      Select Case nChartColorScheme
         Case enuChartColorScheme.Custom
            SetColorSchemeCustom()
         Case enuChartColorScheme.Normal
            SetColorSchemeNormal()
         Case enuChartColorScheme.BlackWhite
            SetColorSchemeBlackWhite()
         Case enuChartColorScheme.Grey
            SetColorSchemeGrey()
         Case enuChartColorScheme.Reversed
            SetColorSchemeReversed()
         Case enuChartColorScheme.ClassicOT
            SetColorSchemeClassicOT()
         Case Else
            SetColorSchemeNormal()
      End Select

   End Sub

   ''' <summary>
   ''' Copies the stored custom colours into the live fields, so a custom scheme can be restored
   ''' after switching to a built-in one.
   ''' </summary>
   Private Sub SetColorSchemeCustom()

      mnColorBackground = mnColorBackgroundCustom
      mnColorTitle = mnColorTitleCustom
      mnColorText = mnColorTextCustom
      mnColorDivider = mnColorDividerCustom
      mnColorGrid = mnColorGridCustom
      mnColorPriceBarEdgeUp = mnColorPriceBarEdgeUpCustom
      mnColorPriceBarEdgeDown = mnColorPriceBarEdgeDownCustom
      mnColorPriceUpBar = mnColorPriceUpBarCustom
      mnColorPriceDownBar = mnColorPriceDownBarCustom
      mnColorHistoryMarker = mnColorHistoryMarkerCustom

      mnColorRTStatsBackground = mnColorRTStatsBackgroundCustom
      mnColorRTStatsText = mnColorRTStatsTextCustom
      mnColorDataValuesBackground = mnColorDataValuesBackgroundCustom
      mnColorDataValuesText = mnColorDataValuesTextCustom
      mnColorVolumeUp = mnColorVolumeUpCustom
      mnColorVolumeDown = mnColorVolumeDownCustom
      mnColorBTMarks = mnColorBTMarksCustom
      mnColorTPMarkersBrokerage = mnColorTPMarkersBrokerageCustom
      mnColorTPMarkersStrategies = mnColorTPMarkersStrategiesCustom

   End Sub

   Private Sub SetColorSchemeNormal()

      ' The Control system colour keeps its alpha byte here, because no mask is applied as in
      ' Reversed.
      mnColorBackground = System.Drawing.Color.FromKnownColor(System.Drawing.KnownColor.Control).ToArgb
      mnColorRTStatsBackground = mnColorBackground
      mnColorDataValuesBackground = LIGHTYELLOW
      mnColorTitle = BLACK
      mnColorText = MEDIUMBLUE
      mnColorRTStatsText = BLACK
      mnColorDataValuesText = BLACK
      mnColorPriceBarEdgeUp = BLACK
      mnColorPriceBarEdgeDown = BLACK
      mnColorPriceUpBar = BRIGHTGREEN
      mnColorPriceDownBar = BRIGHTRED
      mnColorVolumeUp = BLACK
      mnColorVolumeDown = BLACK
      mnColorDivider = MEDIUMRED
      mnColorGrid = MEDIUMBLUE
      mnColorHistoryMarker = BRIGHTRED
      mnColorBTMarks = MEDIUMGREY
      mnColorTPMarkersStrategies = BLACK
      mnColorTPMarkersBrokerage = BLACK

   End Sub

   Private Sub SetColorSchemeClassicOT()

      mnColorBackground = BLACK
      mnColorRTStatsBackground = BLACK
      mnColorDataValuesBackground = System.Drawing.Color.FromKnownColor(System.Drawing.KnownColor.Control).ToArgb
      mnColorTitle = BRIGHTBLUE
      mnColorText = BRIGHTBLUE
      mnColorRTStatsText = BRIGHTBLUE
      mnColorDataValuesText = BLACK
      mnColorPriceBarEdgeUp = BRIGHTYELLOW
      mnColorPriceBarEdgeDown = BRIGHTYELLOW
      mnColorPriceUpBar = BLACK
      mnColorPriceDownBar = BRIGHTYELLOW
      mnColorVolumeUp = BRIGHTGREEN
      mnColorVolumeDown = BRIGHTGREEN
      mnColorDivider = MEDIUMGREEN
      mnColorGrid = MEDIUMBLUE
      mnColorHistoryMarker = BRIGHTRED
      mnColorBTMarks = MEDIUMGREY
      ' The two trade-plan marker colours get the number -1, not a named constant.
      mnColorTPMarkersStrategies = -1
      mnColorTPMarkersBrokerage = -1

   End Sub

   Private Sub SetColorSchemeReversed()

      ' Background comes from the Control system colour, and the next line then masks away its
      ' alpha byte.
      mnColorBackground = System.Drawing.Color.FromKnownColor(System.Drawing.KnownColor.Control).ToArgb
      mnColorBackground = mnColorBackground And &HFFFFFF	  'Drop the Alpha channel
      mnColorRTStatsBackground = mnColorBackground
      mnColorDataValuesBackground = MEDIUMGREEN
      mnColorTitle = BLACK
      mnColorText = MEDIUMBLUE
      mnColorRTStatsText = BLACK
      mnColorDataValuesText = BLACK
      mnColorPriceBarEdgeUp = BLACK
      mnColorPriceBarEdgeDown = BLACK
      mnColorPriceUpBar = System.Drawing.Color.FromKnownColor(System.Drawing.KnownColor.Control).ToArgb
      mnColorPriceDownBar = BLACK
      mnColorVolumeUp = DARKGREEN
      mnColorVolumeDown = DARKGREEN
      mnColorDivider = MEDIUMRED
      mnColorGrid = DARKGREY
      mnColorHistoryMarker = BRIGHTRED
      mnColorBTMarks = MEDIUMGREY
      mnColorTPMarkersStrategies = BLACK
      mnColorTPMarkersBrokerage = BLACK

   End Sub

   Private Sub SetColorSchemeGrey()

      ' Worked value: &HFFA0A0A0 And &HFFFFFF leaves &HA0A0A0 for the background.
      mnColorBackground = &HFFA0A0A0
      mnColorBackground = mnColorBackground And &HFFFFFF	  'Drop the Alpha channel
      mnColorRTStatsBackground = mnColorBackground
      mnColorDataValuesBackground = -1
      mnColorTitle = BLACK
      mnColorText = BLACK
      mnColorRTStatsText = BLACK
      mnColorDataValuesText = BLACK
      mnColorPriceBarEdgeUp = BLACK
      mnColorPriceBarEdgeDown = BLACK
      mnColorPriceUpBar = -1
      mnColorPriceDownBar = BLACK
      mnColorVolumeUp = BLACK
      mnColorVolumeDown = BLACK
      mnColorDivider = BLACK
      mnColorGrid = DARKGREY
      mnColorHistoryMarker = BLACK
      mnColorBTMarks = MEDIUMGREY
      mnColorTPMarkersStrategies = BLACK
      mnColorTPMarkersBrokerage = BLACK

   End Sub

   Private Sub SetColorSchemeBlackWhite()

      ' -1 And &HFFFFFF on the next line leaves &HFFFFFF (16777215).
      mnColorBackground = -1
      mnColorBackground = mnColorBackground And &HFFFFFF	  'Drop the Alpha channel
      mnColorRTStatsBackground = mnColorBackground
      mnColorDataValuesBackground = -1
      mnColorTitle = BLACK
      mnColorText = BLACK
      mnColorRTStatsText = BLACK
      mnColorDataValuesText = BLACK
      mnColorPriceBarEdgeUp = BLACK
      mnColorPriceBarEdgeDown = BLACK
      mnColorPriceUpBar = -1
      mnColorPriceDownBar = BLACK
      mnColorVolumeUp = BLACK
      mnColorVolumeDown = BLACK
      mnColorDivider = BLACK
      mnColorGrid = DARKGREY
      mnColorHistoryMarker = BLACK
      mnColorBTMarks = MEDIUMGREY
      mnColorTPMarkersStrategies = BLACK
      mnColorTPMarkersBrokerage = BLACK

   End Sub

   ''' <summary>
   ''' Hands back the live array reference, not a copy, so changes made by the caller also change
   ''' the template's stats.
   ''' </summary>
   Public Sub GetRTStats(ByRef nNumStats As Int32, ByRef anRTStats() As enuChartField)
      Dim sNativeExceptionInfo As String = String.Empty
      Try
         nNumStats = mnNumRTStats
         anRTStats = manRTStats
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)    ' ex filter
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
               "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, False)
      End Try
   End Sub

   ''' <summary>
   ''' Sets mbDirty when the count differs or any element differs. Results are OR'ed in, so a dirty
   ''' flag that is already set is never cleared. When the counts match, the new array must hold at
   ''' least that many items. The caller's array reference is then stored as is.
   ''' </summary>
   Public Sub SetRTStats(ByVal nNumStats As Int32, ByRef anRTStats() As enuChartField)
      Dim i As Int32
      Dim sNativeExceptionInfo As String = String.Empty
      Try
         If mnNumRTStats <> nNumStats Then
            mbDirty = True
         Else
            For i = 0 To mnNumRTStats - 1
               mbDirty = mbDirty Or (manRTStats(i) <> anRTStats(i))
            Next
         End If
         mnNumRTStats = nNumStats
         manRTStats = anRTStats
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)    ' ex filter
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
               "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, False)
      End Try
   End Sub

   ''' <summary>
   ''' Fills the caller's collection with a copy of the live plots. Callers such as
   ''' DisplayVotedSignals edit that copy and commit it with SetPlots.
   ''' </summary>
   Public Sub GetPlots(ByVal colPlots As CPlotTemplateCollectionCore)
      Dim sNativeExceptionInfo As String = String.Empty
      Try
         CopyPlots(mcolPlots, False, colPlots)
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)    ' ex filter
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
               "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, False)
      End Try
   End Sub

   ''' <summary>
   ''' Treats the collections as changed when their counts differ. Otherwise it pairs
   ''' mcolPlots.Values in enumeration order with colPlots by index and compares only plot area,
   ''' type and ProgID. Unlike IsPlotsDirty it leaves mbDirty alone.
   ''' </summary>
   Private Function IsPlotCollectionChanged(ByVal colPlots As CPlotTemplateCollectionCore) As Boolean

      Dim oTempPlot As CPlotTemplate
      Dim i As Int32

      If mcolPlots.Count <> colPlots.Count Then
         Return True
      End If

      i = 0
      For Each oTempPlot In mcolPlots.Values
         If oTempPlot.PlotArea <> colPlots(i).PlotArea Or _
               oTempPlot.Type <> colPlots(i).Type Or _
               oTempPlot.ProgID <> colPlots(i).ProgID Then
            Return True
         End If
         i += 1
      Next

      Return False

   End Function

   ''' <summary>
   ''' Steps through the zones from ChartZone1 up to PatternStops, adding 1 each time, and returns
   ''' the first zone that has no colour pane together with that zone's pane name. If every zone is
   ''' taken, nChartZone becomes -1 and the result is an empty string.
   ''' </summary>
   Public Function GetNextAvailableChartZone(ByRef nChartZone As enuPCDChartZone) As String

      Dim sNativeExceptionInfo As String = String.Empty

      Try

         nChartZone = enuPCDChartZone.ChartZone1
         Do
            If moColorChart.GetPaneIndex(nChartZone) = -1 Then
               GetNextAvailableChartZone = CColorPane.GetChartZonePane(nChartZone)
               Exit Function
            End If
            nChartZone += 1
         Loop While nChartZone <= enuPCDChartZone.PatternStops

         nChartZone = -1
         GetNextAvailableChartZone = ""

      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)    ' ex filter
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
               "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, False)
      End Try

   End Function

   ''' <summary>
   ''' Same comparison as IsPlotCollectionChanged, but the result is stored in mbDirty. A flag
   ''' already set on entry makes the first iteration return True. The flag is cleared only when the
   ''' walk finishes. When both collections are empty, the loop does not run and mbDirty is reset to
   ''' False whatever it was before.
   ''' </summary>
   Private Function IsPlotsDirty(ByVal colPlots As CPlotTemplateCollectionCore) As Boolean

      Dim oTempPlot As CPlotTemplate
      Dim i As Int32

      If mcolPlots.Count <> colPlots.Count Then
         mbDirty = True
         Return mbDirty
      End If

      i = 0
      For Each oTempPlot In mcolPlots.Values
         mbDirty = mbDirty Or (oTempPlot.PlotArea <> colPlots(i).PlotArea Or _
                 oTempPlot.Type <> colPlots(i).Type Or _
                 oTempPlot.ProgID <> colPlots(i).ProgID)
         If mbDirty = True Then
            Return mbDirty
         End If
         i += 1
      Next

      mbDirty = False
      Return mbDirty

   End Function

End Class
