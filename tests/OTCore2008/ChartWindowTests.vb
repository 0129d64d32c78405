Imports Xunit
Imports AlbeTix
Imports OTCore2008
Imports OTUtility2008
Imports modMain = OTUtility2008.modMain

''' <summary>The chart window's mouse and keys: a trend line drawn with the drawing tool and deleted, as the chart's renderer hands them on.</summary>
Public Class ChartWindowTests

    ''' <summary>
    ''' Draws a trend line with the chart's drawing tool (the drawing toolbar's and the chart menu's DrawCommand, the program's own
    ''' module) from the price 15 at bar 4 to fPrice at bar 14 of a chart of a symbol the data server holds (its drawings are kept
    ''' with the symbol), and runs fnRun on the chart, its renderer, its bars and the line's end.
    ''' </summary>
    Private Shared Sub WithTrendLine(ByVal fPrice As Single, ByVal fnRun As Action(Of CChart, CGDIPlus, OTVotingEngine2008.CDP, Single, Single))
        Dim sDb As String = IO.Path.Combine(IO.Path.GetTempPath(), "chartwindow" & Guid.NewGuid().ToString("N") & ".otp")
        Dim oSavedDb As dao.Database = modMain.goGlobals.gdbProfile
        Call New CIni(sDb, "Ini").Dispose()
        modUtility.VerifyDBEngine()
        modMain.goGlobals.gdbProfile = OTUtility2008.modGlobals.goDBEngine.OpenDatabase(sDb)
        OTProcess2008.modMain.goGraphicalObjects = New OTProcess2008.CGraphicalObjects
        Try
            Using oForm As New Windows.Forms.Form, oBox As New Windows.Forms.PictureBox
                oBox.Size = New Drawing.Size(600, 400)
                oForm.Controls.Add(oBox)
                Dim oDP As OTVotingEngine2008.CDP = ChartDrawingTests.RisingBars()
                Dim oChart As CChart = Nothing
                Dim oData As New OTProcess2008.CRTData
                oData.Symbol = "TST" : oData.Country = "US" : oData.Exchange = "NYSE" : oData.SymbolType = enuSymbolType.enuSymbolTypeStock
                Dim oGDI As CGDIPlus = ChartDrawingTests.DrawChart(oBox, oDP, oChart, oData)
                Dim oManager As IOTGraphManager = oGDI
                Dim fX1, fY1, fX2, fY2 As Single
                oChart.ConvertCoordinates(CChart.enuChartArea.enuChartAreaPrice, True, oDP.TBO(4), 15, fX1, fY1)
                oChart.ConvertCoordinates(CChart.enuChartArea.enuChartAreaPrice, True, oDP.TBO(14), fPrice, fX2, fY2)
                ' The trend line tool, then a press, a drag and a release on the prices draw the line, which the chart keeps.
                GetType(CChart).Assembly.GetType("OTCore2008.modMain").GetMethod("DrawCommand").Invoke(Nothing, New Object() {Nothing, oChart, enuDrawCommand.enuDrawSegment})
                oManager.MouseDown(enuMouseButtons.enuLeftButton, 0, fX1, fY1)
                oManager.MouseMove(enuMouseButtons.enuLeftButton, 0, fX2, fY2)
                oManager.MouseUp(enuMouseButtons.enuLeftButton, 0, fX2, fY2)
                fnRun(oChart, oGDI, oDP, fX2, fY2)
            End Using
        Finally
            modMain.goGlobals.gdbProfile.Close()
            modMain.goGlobals.gdbProfile = oSavedDb
            IO.File.Delete(sDb)
        End Try
    End Sub

    <Fact>
    Public Sub TrendLineIsDrawnWithTheMouseAndDeletedWithTheDeleteKey()
        WithTrendLine(25, Sub(oChart, oGDI, oDP, fX2, fY2)
                              Dim oManager As IOTGraphManager = oGDI
                              Dim oLines As List(Of IOTGraph) = oChart.Graphs.FindAll(Function(oGraph As IOTGraph) oGraph.Type = enuGraphType.enuTrendline)
                              Assert.Equal(1, oLines.Count)
                              Assert.False(oLines(0).IsEmpty)

                              ' The pointer picks the line at its end; Delete deletes it.
                              GetType(CChart).Assembly.GetType("OTCore2008.modMain").GetMethod("DrawCommand").Invoke(Nothing, New Object() {Nothing, oChart, enuDrawCommand.enuDrawPointer})
                              oManager.MouseDown(enuMouseButtons.enuLeftButton, 0, fX2, fY2)
                              oManager.MouseUp(enuMouseButtons.enuLeftButton, 0, fX2, fY2)
                              Assert.Same(oLines(0), DirectCast(oChart, IOTGraphManager).SelectedGraph)
                              Assert.True(oManager.KeyDown(CShort(Windows.Forms.Keys.Delete), 0))
                              Assert.DoesNotContain(oLines(0), oChart.Graphs)
                          End Sub)
    End Sub

    <Fact>
    Public Sub PropertiesOfASelectedTrendLineSetItsColourAndWidthAndTheChartDrawsThem()
        ' The settings dialog is answered red, 3 wide, OK.
        Dim oTimer As Windows.Forms.Timer = PriceDataTests.AnswerDialogs(New Dictionary(Of Type, Action(Of Windows.Forms.Form)) From {
            {GetType(OTGraphs2008.frmTrendlineSettings), Sub(f)
                                                            f.Controls.OfType(Of Windows.Forms.Button)().First().BackColor = Drawing.Color.Red
                                                            f.Controls.OfType(Of Windows.Forms.NumericUpDown)().Single().Value = 3
                                                            DirectCast(f.AcceptButton, Windows.Forms.Button).PerformClick()
                                                        End Sub}})
        Try
            ' A level line drawn with the trend line tool, selected as it is drawn.
            WithTrendLine(15, Sub(oChart, oGDI, oDP, fX2, fY2)
                                  Dim fX, fY As Single
                                  oChart.ConvertCoordinates(CChart.enuChartArea.enuChartAreaPrice, True, oDP.TBO(9), 15, fX, fY)
                                  ' Properties... (the chart menu's MenuGraphProperties) edits the selected line; the chart draws it red and wider.
                                  Assert.True(oChart.EditActiveGraph())
                                  oGDI.Render()
                                  Assert.Equal(Drawing.Color.Red.ToArgb(), oGDI.Frame.GetPixel(CInt(fX), CInt(fY) + 2).ToArgb())
                              End Sub)
        Finally
            oTimer.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' Runs fnRun on a template saved with Edit > Templates' Save As, with what the program's start makes for Chart
    ''' Options (the templates, no indicator, system or stop library, a script IDE); colAnswers answer its dialogs.
    ''' </summary>
    Private Shared Sub WithChartOptions(ByVal colAnswers As Dictionary(Of Type, Action(Of Windows.Forms.Form)), ByVal fnRun As Action(Of CChartTemplate))
        Dim oSavedTemplates As CChartTemplateMgr = OTCore2008.modMain.goChartTemplateMgr
        Dim oSavedSecurity As OTCore2008.CSecurity = OTCore2008.modMain.goSecurity
        Dim oEngine As Reflection.FieldInfo = GetType(CChart).Assembly.GetType("OTCore2008.modMain").GetField("goVotingEngineLib", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic)
        Dim oSavedEngine As Object = oEngine.GetValue(Nothing)
        Dim oSavedIni As CIni = modMain.goGlobals.goIni
        Dim oSavedIDE As OTVBA2008.CIDE = OTVBA2008.modGlobals.goIDE, oSavedProcess As IOTProcessStatus = AlbeTix.modMain.goProcess
        Dim acolSaved() As SortedList = {OTVotingEngine2008.modSDK.gcolAllStops, OTVotingEngine2008.modSDK.gcolAllIndicators, OTVotingEngine2008.modSDK.gcolAllSystems}
        Dim sName As String = "T" & Guid.NewGuid().ToString("N").Substring(0, 8)
        modMain.goGlobals.goIni = New CIni(IO.Path.Combine(IO.Path.GetTempPath(), "chartwindow" & Guid.NewGuid().ToString("N") & ".otd"), "INI")
        OTCore2008.modMain.goChartTemplateMgr = New CChartTemplateMgr
        OTCore2008.modMain.goSecurity = New OTCore2008.CSecurity
        oEngine.SetValue(Nothing, Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(OTVotingEngine2008.CVotingEngineLib)))
        OTVotingEngine2008.modSDK.gcolAllStops = New SortedList : OTVotingEngine2008.modSDK.gcolAllIndicators = New SortedList : OTVotingEngine2008.modSDK.gcolAllSystems = New SortedList
        OTVBA2008.modGlobals.goIDE = New OTVBA2008.CIDE
        AlbeTix.modMain.goProcess = CFake.Make(Of IOTProcessStatus)(Function(sMember, aoArgs) Nothing)
        AlbeTix.modOTError.InitError(IO.Path.GetTempPath(), "ChartWindowTests.log")
        Dim oTimer As Windows.Forms.Timer = PriceDataTests.AnswerDialogs(colAnswers)
        Try
            OTCore2008.modMain.goChartTemplateMgr.Duplicate(New CChartTemplate, sName)
            fnRun(OTCore2008.modMain.goChartTemplateMgr.GetTemplate(sName, False))
        Finally
            oTimer.Stop()
            IO.File.Delete(OTCore2008.modMain.goChartTemplateMgr.TemplateTree.Find(sName).Path)
            OTCore2008.modMain.goChartTemplateMgr = oSavedTemplates
            OTCore2008.modMain.goSecurity = oSavedSecurity
            oEngine.SetValue(Nothing, oSavedEngine)
            modMain.goGlobals.goIni = oSavedIni
            OTVotingEngine2008.modSDK.gcolAllStops = acolSaved(0) : OTVotingEngine2008.modSDK.gcolAllIndicators = acolSaved(1) : OTVotingEngine2008.modSDK.gcolAllSystems = acolSaved(2)
            OTVBA2008.modGlobals.goIDE = oSavedIDE
            AlbeTix.modMain.goProcess = oSavedProcess
        End Try
    End Sub

    ''' <summary>Chart Options' form type (Friend to OTCore2008).</summary>
    Private Shared ReadOnly ChartOptionsForm As Type = GetType(CChart).Assembly.GetType("OTCore2008.frmChartOptions")

    <Fact>
    Public Sub AddColorChartOfTheChartMenuOpensTheColourChartRulesOfTheChartsTemplate()
        ' Chart Options is noted (its tab and the template it edits) and closed.
        Dim sTab As String = "", oEdited As CChartTemplate = Nothing
        WithChartOptions(New Dictionary(Of Type, Action(Of Windows.Forms.Form)) From {
            {ChartOptionsForm, Sub(f)
                                   sTab = f.Controls.OfType(Of Windows.Forms.TabControl)().Single().SelectedTab.Name
                                   oEdited = DirectCast(f.GetType().GetProperty("moTemplate", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f), CChartTemplate)
                                   f.Close()
                               End Sub}},
            Sub(oTemplate)
                Using oChart As New ctlChart
                    oChart.Chart.Template = oTemplate
                    oChart.moChartMenu_Click("mnuChartMenu", "mnuColorChart")
                End Using
                Assert.Equal("tabColorCharts", sTab)
                Assert.Same(oTemplate, oEdited)
            End Sub)
    End Sub

    <Fact>
    Public Sub AColourChartRuleAddedInChartOptionsIsDrawnOnTheTemplatesOpenChartsAtOnce()
        ' Chart Options: Add on the price pane; the rule dialog: "Close > 35", OK; then Chart Options closes.
        Dim nShown As Integer, nRedrawnWithRule As Integer
        WithChartOptions(New Dictionary(Of Type, Action(Of Windows.Forms.Form)) From {
            {ChartOptionsForm, Sub(f)
                                   nShown += 1
                                   If nShown = 1 Then DirectCast(f.Controls.Find("cmdPaneAddRule", True).Single(), Windows.Forms.Button).PerformClick() Else f.Close()
                               End Sub},
            {GetType(frmColorChartRule), Sub(f)
                                             f.Controls.OfType(Of Windows.Forms.TextBox)().First().Text = "Close > 35"
                                             DirectCast(f.AcceptButton, Windows.Forms.Button).PerformClick()
                                         End Sub},
            {GetType(Windows.Forms.Form), Sub(f) f.Close()}},
            Sub(oTemplate)
                ' The program's start compiles the global scripts (none here), which the colour chart's scripts link to.
                Dim sLog As String = ""
                IO.Directory.CreateDirectory(IO.Path.Combine(modAppUtils.AppPath(), "VBA"))
                OTVBA2008.modGlobals.goIDE.Compile(enuVBACompileProject.enuGlobal, "", False, False, False, False, Now, sLog)
                ' The template's open charts redraw on Apply (CChart.moTemplate_Apply).
                AddHandler oTemplate.Apply, Sub(bRefresh As Boolean)
                                                Dim oPane As CColorPane = oTemplate.ColorChart.Item(oTemplate.ColorChart.GetPaneIndex(enuPCDChartZone.ePCDChartTop))
                                                If oPane.Item(oPane.GetAreaIndex("Bar")).NumCriteriaRules = 1 Then nRedrawnWithRule += 1
                                            End Sub
                OTCore2008.modMain.goChartTemplateMgr.EditTemplate(oTemplate, modAppUtils.AppPath() & "\OT.otd", CChartTemplateMgr.enuTemplateCategory.enuColorCharts, modMain.goGlobals.Mode)
            End Sub)
        Assert.Equal(2, nShown)
        Assert.Equal(1, nRedrawnWithRule)
    End Sub

    <Fact>
    Public Sub ChartOptionsShowsATemplatesDateSpacingWithoutChangingIt()
        ' Chart Options opens on a template whose date spacing (120 pixels) is none of its list's values; what
        ' the template holds while it shows is noted, and it closes.
        Dim nShownOffset As Integer = -1
        WithChartOptions(New Dictionary(Of Type, Action(Of Windows.Forms.Form)) From {
            {ChartOptionsForm, Sub(f)
                                   nShownOffset = DirectCast(f.GetType().GetProperty("moTemplate", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f), CChartTemplate).DateScalePixelOffset
                                   f.Close()
                               End Sub}},
            Sub(oTemplate)
                oTemplate.DateScalePixelOffset = 120
                OTCore2008.modMain.goChartTemplateMgr.EditTemplate(oTemplate, modAppUtils.AppPath() & "\OT.otd", CChartTemplateMgr.enuTemplateCategory.enuDefault, modMain.goGlobals.Mode)
            End Sub)
        Assert.Equal(120, nShownOffset)
    End Sub

    <Fact>
    Public Sub TheTemplateListOfChartOptionsShowsTheTemplatesWithoutABlankFirstRow()
        ' The list is opened as a click on its arrow opens it; what shows is noted, and both close.
        Dim bListShown As Boolean = True, bTreeShown As Boolean, sFirst As String = ""
        WithChartOptions(New Dictionary(Of Type, Action(Of Windows.Forms.Form)) From {
            {ChartOptionsForm, Sub(f)
                                   Dim oList As Windows.Forms.Control = f.Controls.Find("cmbTemplates", True).Single()
                                   Dim oCombo As Windows.Forms.ComboBox = oList.Controls.OfType(Of Windows.Forms.ComboBox)().Single()
                                   Dim oTree As Windows.Forms.TreeView = DirectCast(oCombo.GetType().GetProperty("TreeView", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(oCombo), Windows.Forms.TreeView)
                                   oCombo.DroppedDown = True
                                   For i As Integer = 1 To 5 : Windows.Forms.Application.DoEvents() : Next
                                   bListShown = oCombo.DroppedDown
                                   bTreeShown = oTree.Visible
                                   sFirst = oTree.Nodes(0).Text
                                   oTree.Hide()
                                   f.Close()
                               End Sub}},
            Sub(oTemplate)
                OTCore2008.modMain.goChartTemplateMgr.EditTemplate(oTemplate, modAppUtils.AppPath() & "\OT.otd", CChartTemplateMgr.enuTemplateCategory.enuDefault, modMain.goGlobals.Mode)
                ' Only the tree of templates shows, not the combo box's own one-row list over its first row.
                Assert.False(bListShown)
                Assert.True(bTreeShown)
                Assert.Equal(OTCore2008.modMain.goChartTemplateMgr.TemplateTree.Item(0).Name, sFirst)
            End Sub)
    End Sub

    <Fact>
    Public Sub SignalRowStandsInItsFrameBelowThePricesNotOverTheTitle()
        Dim nFlags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Using oChart As New ctlChart
            ' A chart with its symbol: its signal row (SID) follows its frame (picSID) at the chart's bottom.
            GetType(ctlChart).GetField("moSymbol", nFlags).SetValue(oChart, New OTProcess2008.CSymbol)
            Dim picSID As Windows.Forms.Control = CType(GetType(ctlChart).GetProperty("picSID", nFlags).GetValue(oChart), Windows.Forms.Control)
            Dim oSID As Windows.Forms.Control = CType(GetType(ctlChart).GetProperty("SID", nFlags).GetValue(oChart), Windows.Forms.Control)
            oChart.Size = New Drawing.Size(554, 327)
            picSID.Height = 40
            Assert.NotEqual(0, picSID.Top)
            Assert.Equal(picSID.Bounds, oSID.Bounds)
        End Using
    End Sub

    <Fact>
    Public Sub AddAlertOfTheChartMenuAddsAPriceAlertOfTheChartsSymbolAtThePriceAsked()
        Dim sPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "chartalert" & Guid.NewGuid().ToString("N") & ".otd")
        Call New OTBrokerageEngine2008.CBrokerSettings(sPath).Dispose()
        Dim oSaved As IAlertManager = modMain.goAlertManager
        Dim oAlerts As New OTBrokerageEngine2008.CAlertManager(Nothing, Nothing, Nothing, sPath)
        ' The price box is answered 42.5 (any other box is closed).
        Dim oTimer As Windows.Forms.Timer = PriceDataTests.AnswerDialogs(New Dictionary(Of Type, Action(Of Windows.Forms.Form)) From {
            {GetType(Windows.Forms.Form), Sub(f)
                                              For Each oBox As Windows.Forms.TextBox In f.Controls.OfType(Of Windows.Forms.TextBox)()
                                                  oBox.Text = "42.5"
                                                  f.DialogResult = Windows.Forms.DialogResult.OK
                                              Next
                                              f.Close()
                                          End Sub}})
        modMain.goAlertManager = oAlerts
        Try
            Using oChart As New ctlChart
                Dim oSymbol As New OTProcess2008.CSymbol
                oSymbol.Symbol = "TST"
                GetType(ctlChart).GetField("moSymbol", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(oChart, oSymbol)
                oChart.moChartMenu_Click("mnuChartMenu", "mnuAddAlert")
            End Using
        Finally
            oTimer.Stop()
            modMain.goAlertManager = oSaved
            oAlerts.Dispose()
        End Try

        Dim oDB As dao.Database = OTUtility2008.goDBEngine.OpenDatabase(sPath)
        Dim oRS As dao.Recordset = oDB.OpenRecordset("SELECT [Symbol], [Limit], [Trendline] FROM [Alerts]")
        Assert.Equal("TST", CStr(oRS.Fields("Symbol").Value))
        Assert.Equal(42.5F, CSng(oRS.Fields("Limit").Value))
        Assert.False(CBool(oRS.Fields("Trendline").Value))
        oRS.MoveNext()
        Assert.True(oRS.EOF)
        oRS.Close()
        oDB.Close()
    End Sub

    <Fact>
    Public Sub AChartBroughtToTheFrontFromTheWindowMenuBecomesTheActiveChart()
        Dim oCore As Reflection.Assembly = GetType(CBook).Assembly
        Dim fiMain As Reflection.FieldInfo = oCore.GetType("OTCore2008.modGlobals").GetField("gmdiMain", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Dim fiActive As Reflection.FieldInfo = oCore.GetType("OTCore2008.modMain").GetField("gfrmActiveChart", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Dim oSavedToolBars As OTToolbars2008.CToolBars = OTToolbars2008.modMain.goToolBars
        Dim oSavedCallback As IOTProcessCallback = modMain.goOTProcessCallback
        Dim nSavedPeriodicity As enuPeriodicity = modMain.goGlobals.MainPeriodicity, nSavedCompression As Short = modMain.goGlobals.MainCompression
        AlbeTix.modOTError.InitError(IO.Path.GetTempPath(), "ChartWindowTests.log")
        StrategyTests.StartObjects()
        OTToolbars2008.modMain.goToolBars = New OTToolbars2008.CToolBars
        modMain.goOTProcessCallback = New COTProcessCallback
        ' The main window's periodicity as its Initialize sets it.
        modMain.goGlobals.MainPeriodicity = enuPeriodicity.DAILY : modMain.goGlobals.MainCompression = 1
        Try
            Using frmMain As New mdiMain
                fiMain.SetValue(Nothing, frmMain)
                frmMain.Show()
                ' Two charts opened as OpenChart opens them, the second in front; the first keeps its chart control as its focused
                ' control (as a click in its chart leaves it under Mono), so the focus goes straight on to it when it comes forward.
                Dim fFirst As New frmChart With {.MdiParent = frmMain, .Text = "AAA"}, fSecond As New frmChart With {.MdiParent = frmMain, .Text = "BBB"}
                fFirst.Show()
                fSecond.Show()
                fFirst.ActiveControl = fFirst.ctlChart
                Windows.Forms.Application.DoEvents()
                Assert.Same(fSecond, fiActive.GetValue(Nothing))

                ' Window > the first chart's entry brings it to the front: it becomes the active chart the toolbars act on.
                frmMain.MainMenuStrip.MdiWindowListItem.DropDownItems.OfType(Of Windows.Forms.ToolStripMenuItem)().Single(Function(o) o.Text.EndsWith("AAA")).PerformClick()
                Windows.Forms.Application.DoEvents()
                Assert.Same(fFirst, frmMain.ActiveMdiChild)
                Assert.Same(fFirst, fiActive.GetValue(Nothing))
            End Using
        Finally
            fiMain.SetValue(Nothing, Nothing)
            fiActive.SetValue(Nothing, Nothing)
            modMain.goOTProcessCallback = oSavedCallback
            modMain.goGlobals.MainPeriodicity = nSavedPeriodicity : modMain.goGlobals.MainCompression = nSavedCompression
            OTToolbars2008.modMain.goToolBars = oSavedToolBars
        End Try
    End Sub

End Class
