Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

''' <summary>The chart control's start (its chart, graph manager and renderer), its right-click menu (built by
''' CChart.CreateChartMenus) and its printing.</summary>
Partial Public Class ctlChart

    ''' <summary>The chart and its renderer exist before the controls are laid out (the signal rows' width reaches the chart).</summary>
    Public Sub New()
        MyBase.New()
        moChart = New CChart
        moGraphMgr = moChart
        moGDI = New CGDIPlus
        InitializeComponent()
    End Sub

    ''' <summary>The chart's menu at (fX, fY), its items enabled for what is selected.</summary>
    Private Sub ShowChartMenu(ByVal fX As Single, ByVal fY As Single)
        If moChartMenu Is Nothing Then moChartMenu = New CContextMenu
        mfMouseX = fX
        mfMouseY = fY
        moChart.CreateChartMenus(moChartMenu)
        Call UpdateUI()
        Call MenuPane()
        moChartMenu.Show(picPCD.Handle, CInt(fX), CInt(fY))
    End Sub

    ''' <summary>What a chart menu item does: sItemId names it, or the indicator, system or template it adds.</summary>
    Private Sub ChartMenuClick(ByVal sParentId As String, ByVal sItemId As String)
        Select Case sItemId
            Case "mnuAddAlert" : OTUtility2008.modMain.goAlertManager.EditAlert(0, IAlertManager.enuAlertType.ALERT_rtLast, moSymbol)
            Case "mnuPrint" : Call PrintChart(True)
            Case "mnuReloadData" : Call ReLoad()
            Case "mnuPaneInsert" : moChart.PaneInsert(moChart.ChartZoneFromPoint(mfMouseX, mfMouseY))
            Case "mnuPaneRemove" : moChart.PaneRemove(moChart.ChartZoneFromPoint(mfMouseX, mfMouseY))
            Case "mnuPaneSizeEqual" : moChart.PaneSizeEqual()
            Case "mnuTemplateSaveAs" : Call SaveMenuTemplateAs()
            Case "mnuTemplateManage" : modMain.goChartTemplateMgr.EditTemplate(moChart.Template, AppPath() & OTMDB, CChartTemplateMgr.enuTemplateCategory.enuChart, goGlobals.Mode)
            Case "mnuColorChart" : modMain.goChartTemplateMgr.EditTemplate(moChart.Template, AppPath() & OTMDB, CChartTemplateMgr.enuTemplateCategory.enuColorCharts, goGlobals.Mode)
            Case "mnuAlert" : modMain.DrawCommand(Me, moChart, enuDrawCommand.enuDrawAlert)
            Case "mnuSupport" : modMain.DrawCommand(Me, moChart, enuDrawCommand.enuDrawSupport)
            Case "mnuSegment" : modMain.DrawCommand(Me, moChart, enuDrawCommand.enuDrawSegment)
            Case "mnuRay" : modMain.DrawCommand(Me, moChart, enuDrawCommand.enuDrawRay)
            Case "mnuLine" : modMain.DrawCommand(Me, moChart, enuDrawCommand.enuDrawLine)
            Case "mnuEights" : modMain.DrawCommand(Me, moChart, enuDrawCommand.enuDrawEights)
            Case "mnuRewardRisk" : modMain.DrawCommand(Me, moChart, enuDrawCommand.enuDrawRewardRisk)
            Case "mnuFulcrum" : modMain.DrawCommand(Me, moChart, enuDrawCommand.enuDrawFulcrum)
            Case "mnuFibonacciRetracement" : modMain.DrawCommand(Me, moChart, enuDrawCommand.enuDrawFibonacciRetracement)
            Case "mnuTextLabel" : modMain.DrawCommand(Me, moChart, enuDrawCommand.enuDrawText)
            Case "mnuLongSignal" : modMain.DrawCommand(Me, moChart, enuDrawCommand.enuDrawLongSignal)
            Case "mnuShortSignal" : modMain.DrawCommand(Me, moChart, enuDrawCommand.enuDrawShortSignal)
            Case "mnuReinforcingLongSignal" : modMain.DrawCommand(Me, moChart, enuDrawCommand.enuDrawReinforcingLongSignal)
            Case "mnuReinforcingShortSignal" : modMain.DrawCommand(Me, moChart, enuDrawCommand.enuDrawReinforcingShortSignal)
            Case "mnuSetAsAlertLine" : moChart.SetGraphAlert()
            Case "mnuGraphProperties" : Call MenuGraphProperties(Me, moChart)
            Case "mnuDeleteGraph" : moChart.DeleteGraph()
            Case "mnuDeleteAllAnnotations" : moChart.DeleteAllGraphs()
            Case Else
                If sParentId.StartsWith("mnuTemplateApply", StringComparison.OrdinalIgnoreCase) Then
                    Call ApplyMenuTemplate(sItemId)
                ElseIf Not OTVotingEngine2008.modSDK.gcolAllIndicatorsObjects Is Nothing AndAlso OTVotingEngine2008.modSDK.gcolAllIndicatorsObjects.Contains(sItemId) Then
                    Call AddMenuPlottable(OTVotingEngine2008.modSDK.gcolAllIndicatorsObjects(sItemId), CStr(OTVotingEngine2008.modSDK.gcolAllIndicators(sItemId)))
                ElseIf Not OTVotingEngine2008.modSDK.gcolAllSystemObjects Is Nothing Then
                    For Each oSystem As CSystemBase In OTVotingEngine2008.modSDK.gcolAllSystemObjects.Values
                        If StrComp(oSystem.ShortName, sItemId, CompareMethod.Text) = 0 Then Call AddMenuPlottable(oSystem, CStr(OTVotingEngine2008.modSDK.gcolAllSystems(oSystem.Name)))
                    Next oSystem
                End If
        End Select
        moGDI.Render()
        SID.Refresh()
    End Sub

    ''' <summary>A new plot of the indicator or system oModel (a new object of its kind, with its defaults) on the chart.</summary>
    Private Sub AddMenuPlottable(ByVal oModel As Object, ByVal sProgID As String)
        Dim oPlottable As INSPlottable = CType(Activator.CreateInstance(oModel.GetType()), INSPlottable)
        Dim nZone As enuPCDChartZone = enuPCDChartZone.enuChartZonePricePlot
        oPlottable.SetSymbol(msSymbol, msCountry, msExchange, mnSymbolType)
        ' Indicators drawn in prices go on the price pane, volume ones on the volume pane, the others on a pane of their own.
        If TypeOf oPlottable Is INSIndicator Then
            Select Case DirectCast(oPlottable, INSIndicator).IndicatorType
                Case enuIndicatorType.enuIndicatorTypePriceBased, enuIndicatorType.enuIndicatorTypePriceEnvelope, enuIndicatorType.enuIndicatorTypeLevel
                Case enuIndicatorType.enuIndicatorTypeVolumeBased
                    nZone = enuPCDChartZone.enuChartZoneVolumePlot
                Case Else
                    nZone = DirectCast(moChart, IOTPicture).GetPlotArea(oPlottable.ShortNameParam, oPlottable.PlotType)
            End Select
        End If
        ' The plot goes into the chart's template (or the chart's own copy of it, as the options say), which then draws the chart.
        moChart.SwitchToCustomIfApplicable()
        Dim colPlots As New CPlotTemplateCollectionCore
        moChart.Template.GetPlots(colPlots)
        colPlots.Add(nZone, If(TypeOf oPlottable Is INSIndicator, enuPlotType.ptArea, enuPlotType.ptSystem), oPlottable, sProgID, moChart.Template.GetNextSubProgId(sProgID, colPlots))
        moChart.Template.SetPlots(colPlots)
        moChart.Template.Save()
        moChart.ApplyTemplate(True, True, CChartTemplate.enuTemplateUpdate.enuAll)
    End Sub

    ''' <summary>The chart's template saved under a name asked for (a valid name of no template yet), then applied to the chart.</summary>
    Private Sub SaveMenuTemplateAs()
        Dim sMsg As String = ""
        Dim sName As String = Trim(InputBox(TL("Enter the name for the template"), TL("Save Template As")))
        If Len(sName) = 0 Then Exit Sub
        If Not modMain.goChartTemplateMgr.ValidNewTemplateName(sName, sMsg) Then
            MsgBox(sMsg, MsgBoxStyle.Exclamation)
        Else
            modMain.goChartTemplateMgr.Duplicate(moChart.Template, sName)
            Call ApplyMenuTemplate(sName)
        End If
    End Sub

    Private Sub ApplyMenuTemplate(ByVal sTemplate As String)
        Dim oTemplate As CChartTemplate = modMain.goChartTemplateMgr.GetTemplate(sTemplate, False)
        If oTemplate Is Nothing Then Exit Sub
        moChart.Template = oTemplate
        moChart.ApplyTemplate(True, True, CChartTemplate.enuTemplateUpdate.enuAll)
    End Sub

    ''' <summary>
    ''' Prints the chart as it shows, one landscape page: through the print preview when bDisplayUI, else to the printer.
    ''' Without an installed printer the page goes to a file (Prints\<symbol>.png beside the program).
    ''' </summary>
    Private Sub PrintChartPage(ByVal bDisplayUI As Boolean)
        If System.Drawing.Printing.PrinterSettings.InstalledPrinters.Count = 0 Then
            Call PrintChartToFile()
            Exit Sub
        End If
        Using oDocument As New System.Drawing.Printing.PrintDocument
            oDocument.DocumentName = Title()
            oDocument.DefaultPageSettings.Landscape = True
            AddHandler oDocument.PrintPage, AddressOf PrintPageHandler
            If bDisplayUI Then
                Using oPreview As New System.Windows.Forms.PrintPreviewDialog
                    oPreview.Document = oDocument
                    oPreview.ShowDialog(Me)
                End Using
            Else
                oDocument.Print()
            End If
        End Using
    End Sub

    Private Sub PrintPageHandler(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        Call DrawPage(e.Graphics, e.MarginBounds)
        e.HasMorePages = False
    End Sub

    ''' <summary>A landscape letter page at 100 dots an inch, with half-inch margins, saved as a picture.</summary>
    Private Sub PrintChartToFile()
        Dim sFolder As String = System.IO.Path.Combine(AppPath(), "Prints")
        Using oPage As New System.Drawing.Bitmap(1100, 850), oGraphics As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(oPage)
            oGraphics.Clear(System.Drawing.Color.White)
            Call DrawPage(oGraphics, New System.Drawing.Rectangle(50, 50, 1000, 750))
            System.IO.Directory.CreateDirectory(sFolder)
            oPage.Save(System.IO.Path.Combine(sFolder, msSymbol & ".png"), System.Drawing.Imaging.ImageFormat.Png)
        End Using
        modOTError.Log(TL("Chart %1 printed to %2", msSymbol, System.IO.Path.Combine(sFolder, msSymbol & ".png")))
    End Sub

    ''' <summary>The chart's title and picture (as its renderer draws it), scaled into the page's margins.</summary>
    Private Sub DrawPage(ByVal oGraphics As System.Drawing.Graphics, ByVal oMargins As System.Drawing.Rectangle)
        Dim oFrame As System.Drawing.Bitmap
        Dim fScale As Single
        moGDI.Render()
        oFrame = moGDI.Frame
        oGraphics.DrawString(Title(), Me.Font, System.Drawing.Brushes.Black, oMargins.Left, oMargins.Top - Me.Font.Height - 2)
        If oFrame Is Nothing Then Exit Sub
        fScale = System.Math.Min(CSng(oMargins.Width / oFrame.Width), CSng(oMargins.Height / oFrame.Height))
        oGraphics.DrawImage(oFrame, oMargins.Left, oMargins.Top, oFrame.Width * fScale, oFrame.Height * fScale)
    End Sub

End Class
