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
            Case "mnuPrint" : Call PrintChart(True)
            Case "mnuReloadData" : Call ReLoad()
            Case "mnuPaneInsert" : moChart.PaneInsert(moChart.ChartZoneFromPoint(mfMouseX, mfMouseY))
            Case "mnuPaneRemove" : moChart.PaneRemove(moChart.ChartZoneFromPoint(mfMouseX, mfMouseY))
            Case "mnuPaneSizeEqual" : moChart.PaneSizeEqual()
            Case "mnuTemplateManage" : modMain.goChartTemplateMgr.EditTemplate(moChart.Template, AppPath() & OTMDB, CChartTemplateMgr.enuTemplateCategory.enuChart, goGlobals.Mode)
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
        moChart.AddPlottable(oPlottable, sProgID, True, nZone, True)
        moChart.SetDirty("AddPlottable")
    End Sub

    Private Sub ApplyMenuTemplate(ByVal sTemplate As String)
        Dim oTemplate As CChartTemplate = modMain.goChartTemplateMgr.GetTemplate(sTemplate, False)
        If oTemplate Is Nothing Then Exit Sub
        moChart.Template = oTemplate
        moChart.ApplyTemplate(True, True, CChartTemplate.enuTemplateUpdate.enuAll)
    End Sub

    ''' <summary>
    ''' Prints the chart as it shows, one landscape page: through the print preview when bDisplayUI, else to the printer
    ''' (to the preview's pages when no printer is installed).
    ''' </summary>
    Private Sub PrintChartPage(ByVal bDisplayUI As Boolean)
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
                If System.Drawing.Printing.PrinterSettings.InstalledPrinters.Count = 0 Then oDocument.PrintController = New System.Drawing.Printing.PreviewPrintController
                oDocument.Print()
            End If
        End Using
    End Sub

    ''' <summary>The chart's picture and signal rows, scaled into the page's margins.</summary>
    Private Sub PrintPageHandler(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        Dim oBitmap As New System.Drawing.Bitmap(System.Math.Max(Me.Width, 1), System.Math.Max(Me.Height, 1))
        Dim fScale As Single
        Me.DrawToBitmap(oBitmap, New System.Drawing.Rectangle(0, 0, oBitmap.Width, oBitmap.Height))
        fScale = System.Math.Min(CSng(e.MarginBounds.Width / oBitmap.Width), CSng(e.MarginBounds.Height / oBitmap.Height))
        e.Graphics.DrawString(Title(), Me.Font, System.Drawing.Brushes.Black, e.MarginBounds.Left, e.MarginBounds.Top - Me.Font.Height - 2)
        e.Graphics.DrawImage(oBitmap, e.MarginBounds.Left, e.MarginBounds.Top, oBitmap.Width * fScale, oBitmap.Height * fScale)
        oBitmap.Dispose()
        e.HasMorePages = False
    End Sub

End Class
