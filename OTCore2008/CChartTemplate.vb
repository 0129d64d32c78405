' Holds one chart template: its plot collection, pane layout, display flags, colors and a color
' chart whose rules may be scripts. Initialize reads everything from an INI store and then
' switches that store to memory, so later edits stay in memory until Save or SaveAs switch it to
' the database, write and switch back. Initialize also registers for script notifications and
' compiles the color chart's scripts, and Dispose undoes that registration and the manager
' registration. Clone and CopyTo copy the settings through property setters and deep-copy the
' plots through CopyPlots. Most public members log exceptions only when FilterNativeException
' accepts them; other exceptions propagate.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices

Partial Public Class CChartTemplate
    Implements AlbeTix.IOTVBAScriptNotify, IDisposable

    ' color chart:
    Private WithEvents moColorChart As CColorChart

    ''' <summary>
    ''' Raised by both Refresh overloads, which add nothing else, so handlers of this event do all
    ''' of the redrawing.
    ''' </summary>
    Public Event Apply(ByVal bRefreshFlag As Boolean)
    Public Event SavePlotsToTemplate(ByVal bRefreshFlag As Boolean)
    ''' <summary>
    ''' The color chart events identify the change by pane, area and rule indexes and carry the
    ''' value that was there before, for example the old rule text or the old color.
    ''' </summary>
    Public Event ColorChartAreaChanged(ByVal oChartTemplate As CChartTemplate, ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nOldArea As AlbeTix.enuArea)
    Public Event ColorChartRuleAdded(ByVal oChartTemplate As CChartTemplate, ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer)
    Public Event ColorChartRuleDeleted(ByVal oChartTemplate As CChartTemplate, ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer, ByVal nOldPriority As Integer, ByVal sOldRule As String, ByVal nOldColor As Integer)
    Public Event ColorChartRuleChanged(ByVal oChartTemplate As CChartTemplate, ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer, ByVal sOldRule As String)
    Public Event ColorChartColorChanged(ByVal oChartTemplate As CChartTemplate, ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer, ByVal nOldColor As Integer)
    Public Event ColorChartSymbolChanged(ByVal oChartTemplate As CChartTemplate, ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer, ByVal sOldSymbol As String)
    Public Event ColorChartPriorityChanged(ByVal oChartTemplate As CChartTemplate, ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer, ByVal nNewRuleIndex As Integer)

    ''' <summary>
    ''' Each release step is guarded, and the manager ID is reset after removal, so calling Dispose
    ''' twice skips the registrations already undone. If a step throws, the steps after it do not
    ''' run.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim sNativeInfo As String = String.Empty
        Try
            moIni = Nothing
            ' A zero ID means no script notification is registered, so the removal call is
            ' skipped.
            If mnVBAScriptNotifyUniqueID <> 0 Then OTVBA2008.modGlobals.goIDE.RemoveVBAScriptNotification(Me)

            If Not (mcolPlots Is Nothing) Then
                Dim i As Integer
                For i = 0 To mcolPlots.Count - 1
                    ' Entries with no plottable are skipped; each other plottable is disposed
                    ' before the collection reference is dropped.
                    If Not (mcolPlots(i).Plottable Is Nothing) Then mcolPlots(i).Plottable.Dispose()
                Next i
            End If


            mcolPlots = Nothing
            If goChartTemplateMgr IsNot Nothing Then
                ' Zeroing the ID after removal means a second Dispose does not ask the manager to
                ' remove this template again.
                If mnID <> 0 Then
                    goChartTemplateMgr.RemoveCustomTemplate(Me)
                    mnID = 0
                End If
            End If
            If moColorChart IsNot Nothing Then
                moColorChart.Dispose()
            End If
            moColorChart = Nothing
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Same as Refresh(True).
    ''' </summary>
    Public Sub Refresh()
        Dim sNativeInfo As String = String.Empty

        Try

            RaiseEvent Apply(True)

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub
    Public Sub Refresh(ByVal bRefreshFlag As Boolean)
        Dim sNativeInfo As String = String.Empty

        Try
            RaiseEvent Apply(bRefreshFlag)

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Has no exception handler, so load and compile failures reach the caller. Reset runs before
    ''' msPath, msName and msTable are assigned, so those three end up holding the given values
    ''' whatever Reset does to them.
    ''' </summary>
    Friend Sub Initialize(ByVal sPath As String, ByVal sName As String, ByVal sTable As String, ByVal bUpdateDelegates As Boolean)

        AlbeTix.modMain.goProcess.ProcessMajor = "Loading ColorCharts: " & sName

        mbInMemory = False

        ' A fresh color chart is created before Load, so loading fills a new chart and not the one
        ' from an earlier Initialize.
        moColorChart = New CColorChart

        moIni = New OTUtility2008.CIni(sPath, sTable)


        Reset()
        msPath = sPath
        msName = sName
        msTable = sTable

        Load(moIni)

        ' From here on, edits go to the in-memory copy; only Save and SaveAs write back to the
        ' database.
        moIni.SwitchToMemory()

        ' The template hears of recompiled and changed scripts (IOTVBAScriptNotify), so its charts redraw with them.
        If mnVBAScriptNotifyUniqueID = 0 Then OTVBA2008.modGlobals.goIDE.AddVBAScriptNotification(Me)

        'Primes the main colorchart instance with OTVBA scripts
        'for each scripted colorchart rule, and then compiles all
        'OTVBA scripts for the colorchart
        frmColorChartRule.SaveScripts(moColorChart, sName)
        Dim sLog As String
        ' sLog receives the compiler messages, which are shown in a message box when the compile
        ' fails; delegates are updated only on success and only when the caller asks for it.
        If Not OTVBA2008.CIDE.GetInstance().Compile(AlbeTix.enuVBACompileProject.enuVBACompileProject_ColorChart, sName, False, False, False, False, Me.mdColorChartLastModified, sLog) Then
            MsgBox("Compile error: " & vbCrLf & sLog, MsgBoxStyle.Exclamation, "Strategy compile errors")
        Else
            If bUpdateDelegates Then
                OTVBA2008.modGlobals.goIDE.UpdateDelegates(AlbeTix.enuVBACompileProject.enuVBACompileProject_ColorChart)
            End If
        End If
        ' The temporary scripts are removed whether or not the compile succeeded.
        frmColorChartRule.DeleteScripts(moColorChart, sName)
        ' Cleared last, so the loading steps above do not leave the template marked as changed.
        mbDirty = False

    End Sub

    ''' <summary>
    ''' An empty msPath (a custom template) writes into the in-memory store only. Otherwise the
    ''' store is pointed at the database for the write and then returned to memory. If SaveEx
    ''' throws, SwitchToMemory is not reached.
    ''' </summary>
    Public Sub Save()
        Dim sNativeInfo As String = String.Empty

        Try

            If msPath.Length > 0 Then
                moIni.SwitchToDB(msPath, msTable)
                SaveEx(moIni)
                moIni.SwitchToMemory()
            Else
                SaveEx(moIni)
            End If


        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub
    ''' <summary>
    ''' Path, table and name are updated before the write, so they hold the new target even if the
    ''' write then fails.
    ''' </summary>
    Public Sub SaveAs(ByVal sPath As String, ByVal sTable As String)
        Dim sNativeInfo As String = String.Empty

        Try

            ' set the path and name of the object to the path being saved to
            msPath = sPath
            msTable = sTable
            ' save the file
            msName = Path.GetFileNameWithoutExtension(sPath)
            moIni.SwitchToDB(sPath, sTable)
            SaveEx(moIni)
            moIni.SwitchToMemory()


        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub
    ''' <summary>
    ''' Clearing msPath makes Custom return True and makes Save write to memory only; msTable is
    ''' left unchanged.
    ''' </summary>
    Public Sub SetToCustom()
        Dim sNativeInfo As String = String.Empty

        Try

            msPath = ""
            msName = ""
            ' NOTE: do not need to save - set to custom then just persists until the object is closed
            ' since it is an in memory collection that IS the active collection

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' True whenever msPath is empty, for example after SetToCustom or after Initialize with an
    ''' empty path.
    ''' </summary>
    Public ReadOnly Property Custom() As Boolean

        Get
            Dim sNativeInfo As String = String.Empty

            Try

                Custom = (msPath.Length = 0)

            Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get

    End Property

    ''' <summary>
    ''' The new template is built from the same store object and then filled by CopyTo. If a
    ''' filtered exception is logged, the function returns Nothing.
    ''' </summary>
    Public Function Clone() As CChartTemplate
        Dim sNativeInfo As String = String.Empty

        Try
            Dim oClone As CChartTemplate = New CChartTemplate(moIni)

            CopyTo(oClone)
            Clone = oClone


        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function
    ''' <summary>
    ''' Copies plots, pane layout, display flags, fonts, colors and the color chart's last-modified
    ''' stamp. Path, name, table and the color chart object itself are not copied. Values go through
    ''' the target's property setters, so any logic in those setters runs during the copy.
    ''' </summary>
    Public Sub CopyTo(ByVal oTemplate As CChartTemplate)
        Dim sNativeInfo As String = String.Empty

        Try
            ' CopyPlots includes invalid plots and clones each plottable, so the target does not
            ' share plottables with this template's collection.
            Dim oPlotTemplate As CPlotTemplateCollectionCore = CopyPlots(mcolPlots)
            oTemplate.SetPlots(oPlotTemplate)
            oPlotTemplate.Dispose() ' MAY be already disposed but can do it again

            ' The count and the array are passed together so the target can size its stats from
            ' the count.
            oTemplate.SetRTStats(mnNumRTStats, manRTStats)
            ' Price and volume heights, the pane count and the per-pane percentages go over in one
            ' call so the target gets them as a set.
            oTemplate.SetPaneHeights(mfPricePercHeight, mfVolumePercHeight, mnNumPanes, mafHeightPerc)

            oTemplate.PatternPower = mnPatternPower
            oTemplate.PatternPowerToolbar = mnPatternPowerToolbar
            oTemplate.Font = moFont
            oTemplate.ChevronFont = moChevronFont

            oTemplate.ChartType = mnChartType
            oTemplate.ShowGrid = mbShowGrid
            oTemplate.ShowBidAsk = mbShowBidAsk

            oTemplate.LogScale = mbLogScale
            oTemplate.ScaleAtLeft = mbScaleAtLeft
            oTemplate.LogScale = mbLogScale
            oTemplate.DateScalePixelOffset = mnDateScalePixelOffset

            oTemplate.HistoryBarVisible = mbHistoryBarVisible
            oTemplate.LocksVisible = mbLocksVisible
            oTemplate.BacktestMarksVisible = mbBacktestMarksVisible
            oTemplate.ForwardTestMarksVisible = mbForwardTestMarksVisible
            oTemplate.SignalsVisible = mbSignalsVisible
            oTemplate.PlotVotedSignals = mbPlotVotedSignals
            oTemplate.ShowStops = mbShowStops
            oTemplate.ShowReinforcedSignals = mbShowReinforcedSignals
            oTemplate.ShowEntryDelays = mbShowEntryDelays
            oTemplate.ShowExitDelays = mbShowExitDelays
            oTemplate.ShowExitCodes = mbShowExitCodes

            oTemplate.ChartColorScheme = mnChartColorScheme
            oTemplate.ColorBackground = mnColorBackground
            oTemplate.ColorTitle = mnColorTitle
            oTemplate.ColorText = mnColorText
            oTemplate.ColorDivider = mnColorDivider
            oTemplate.ColorGrid = mnColorGrid
            oTemplate.ColorPriceBarEdgeUp = mnColorPriceBarEdgeUp
            oTemplate.ColorPriceBarEdgeDown = mnColorPriceBarEdgeDown
            oTemplate.ColorPriceUpBar = mnColorPriceUpBar
            oTemplate.ColorPriceDownBar = mnColorPriceDownBar
            oTemplate.ColorVolumeUp = mnColorVolumeUp
            oTemplate.ColorVolumeDown = mnColorVolumeDown
            oTemplate.ColorHistoryMarker = mnColorHistoryMarker
            oTemplate.ColorRTStatsBackground = mnColorRTStatsBackground
            oTemplate.ColorDataValuesBackground = mnColorDataValuesBackground
            oTemplate.ColorDataValuesText = mnColorDataValuesText
            oTemplate.ColorBTMarks = mnColorBTMarks
            oTemplate.ColorTPMarkersBrokerage = mnColorTPMarkersBrokerage
            oTemplate.ColorTPMarkersStrategies = mnColorTPMarkersStrategies
            oTemplate.Opaqueness = mfOpaqueness

            ' Initialize passes this stamp to the compiler, so a copy keeps the same value for the
            ' color chart.
            oTemplate.ColorChartLastModified = mdColorChartLastModified
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub
    ''' <summary>
    ''' The settings object is built on a clone of the store, not on moIni itself. If a filtered
    ''' exception is logged, the function returns Nothing.
    ''' </summary>
    Public Function GetDisplaySettings() As AlbeTix.INSDisplaySettings
        Dim sNativeInfo As String = String.Empty

        Try
            Return New CNSDisplaySettings(moIni.Clone)

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try


    End Function

    ''' <summary>
    ''' Copies every plot, including those of the Invalid type, into a new collection.
    ''' </summary>
    Private Shared Function CopyPlots(ByVal colCopyFrom As CPlotTemplateCollectionCore) As CPlotTemplateCollectionCore

        Dim colCopyTo As New CPlotTemplateCollectionCore
        CopyPlots(colCopyFrom, True, colCopyTo)
        Return colCopyTo

    End Function
    ''' <summary>
    ''' Works in two phases: every copied plot goes into colTmp first, and only then is colCopyTo
    ''' disposed and refilled. Because of this order, the source is read in full before the target
    ''' is cleared, even if both are the same collection. nTag records the phase (2 before the loop,
    ''' 3 inside it, 4 after an add, 1 during the refill, 5 when done) for the error log.
    ''' </summary>
    Private Shared Sub CopyPlots(ByVal colCopyFrom As CPlotTemplateCollectionCore, ByVal bCopyInvalidPlots As Boolean, ByVal colCopyTo As CPlotTemplateCollectionCore)

        ' call with false for the 2nd parameter to only copy the valid plots
        Dim colTmp As New CPlotTemplateCollectionCore

        Dim i As Integer
        Dim nTag As Integer

        Try

            ' build a temp collection
            nTag = 2
            For i = 0 To colCopyFrom.Count - 1
                nTag = 3
                ' With bCopyInvalidPlots False, plots of the Invalid type are dropped, e.g. a
                ' source of three plots with one invalid gives two copies.
                If (colCopyFrom(i).Type <> AlbeTix.enuPlotType.enuPlotType_Invalid) OrElse bCopyInvalidPlots Then
                    ' ClonePlottable receives the ProgID along with the plottable, and the clone
                    ' is what goes into colTmp.
                    colTmp.Add(colCopyFrom(i).PlotArea, colCopyFrom(i).Type, ClonePlottable(colCopyFrom(i).Plottable, colCopyFrom(i).ProgID), colCopyFrom(i).ProgID, colCopyFrom(i).SubProgId)
                    nTag = 4
                End If
            Next i

            ' now copy the temp collection to the given collection
            nTag = 1
            colCopyTo.Dispose() 'destroy what ever is in there
            For i = 0 To colTmp.Count - 1
                colCopyTo.Add(colTmp(i).PlotArea, colTmp(i).Type, colTmp(i).Plottable, colTmp(i).ProgID, colTmp(i).SubProgId)
            Next i

            ' DONT dispose of the collection - we added the sub plogIDs by reference to the added collection - they should
            ' be destroyed in the original collection by the caller
NormalExit:
            nTag = 5

        Catch ex As Exception
            ' The logged tag shows how far the copy got; e.g. 3 means the failure came inside the
            ' source loop before that plot's add finished. The exception is then rethrown wrapped
            ' in CException.
            AlbeTix.modOTError.Log("CopyPlots: Label={0}", nTag)
            Throw New OTUtility2008.CException(Err.Number, Err.Description, ex)

        End Try

    End Sub

    ''' <summary>
    ''' Pushes line changes from one plottable to every template plot with the same name
    ''' (case-insensitive) and the same number of lines; SubProgID plots and plots with no plottable
    ''' are skipped. The argument must also be a CPlottableBase, since its per-line change data is
    ''' read through that type.
    ''' </summary>
    Public Sub UpdateTemplate(ByRef oPlottableBase As AlbeTix.INSPlottable)
        Dim sNativeInfo As String = String.Empty
        Try
            If oPlottableBase Is Nothing Then Exit Sub

            Dim i As Integer
            Dim oPlot As OTUtility2008.CPlotTemplate


            For Each oPlot In mcolPlots.Values
                If oPlot.Plottable IsNot Nothing AndAlso oPlot.Type <> AlbeTix.enuPlotType.enuPlotType_SubProgID Then
                    If StrComp(oPlot.Plottable.Name, oPlottableBase.Name, CompareMethod.Text) = 0 Then
                        If oPlot.Plottable.NumLines = oPlottableBase.NumLines Then
                            For i = 0 To oPlottableBase.NumLines - 1
                                If CType(oPlottableBase, AlbeTix.CPlottableBase).LineProperty(i) <> AlbeTix.CPlottableBase.GivenProperty.enuGivenProperty_None Then
                                    If CType(oPlottableBase, AlbeTix.CPlottableBase).LineProperty(i) = AlbeTix.CPlottableBase.GivenProperty.enuGivenProperty_Color Then
                                        oPlot.Plottable.LineColor(i) = CType(oPlottableBase, AlbeTix.CPlottableBase).LineColorChanged(i)
                                        oPlottableBase.LineColor(i) = CType(oPlottableBase, AlbeTix.CPlottableBase).LineColorChanged(i)
                                    ElseIf CType(oPlottableBase, AlbeTix.CPlottableBase).LineProperty(i) = AlbeTix.CPlottableBase.GivenProperty.enuGivenProperty_Width Then
                                        oPlot.Plottable.LineColor(i) = CType(oPlottableBase, AlbeTix.CPlottableBase).LineColorChanged(i)
                                        oPlottableBase.LineColor(i) = CType(oPlottableBase, AlbeTix.CPlottableBase).LineColorChanged(i)
                                        oPlot.Plottable.LineWidth(i) = CType(oPlottableBase, AlbeTix.CPlottableBase).LineWidthChanged(i)
                                        oPlottableBase.LineWidth(i) = CType(oPlottableBase, AlbeTix.CPlottableBase).LineWidthChanged(i)
                                    ElseIf CType(oPlottableBase, AlbeTix.CPlottableBase).LineProperty(i) = AlbeTix.CPlottableBase.GivenProperty.enuGivenProperty_Style Then
                                        oPlot.Plottable.LineColor(i) = CType(oPlottableBase, AlbeTix.CPlottableBase).LineColorChanged(i)
                                        oPlottableBase.LineColor(i) = CType(oPlottableBase, AlbeTix.CPlottableBase).LineColorChanged(i)
                                        oPlot.Plottable.LineWidth(i) = CType(oPlottableBase, AlbeTix.CPlottableBase).LineWidthChanged(i)
                                        oPlottableBase.LineWidth(i) = CType(oPlottableBase, AlbeTix.CPlottableBase).LineWidthChanged(i)
                                        oPlot.Plottable.LineStyle(i) = CType(oPlottableBase, AlbeTix.CPlottableBase).LineStyleChanged(i)
                                        oPlottableBase.LineStyle(i) = CType(oPlottableBase, AlbeTix.CPlottableBase).LineStyleChanged(i)
                                    End If
                                End If
                            Next i
                        End If
                    End If
                End If
            Next
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

End Class
