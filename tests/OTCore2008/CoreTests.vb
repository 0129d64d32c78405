Imports Xunit
Imports AlbeTix
Imports OTCore2008

''' <summary>
''' Commands are queued on a new callback, first a symbol analysis of IBM and then a data request,
''' and clearing the data queue is expected to leave one of the two.
''' </summary>
Public Class COTProcessCallbackTests
    <Fact>
    Public Sub ClearDataQueueDropsOnlyDataRequests()
        Dim oCallback As New COTProcessCallback
        oCallback.CmdRequestAddSymbolToAnalyzeEx("", "", "IBM", "US", "NYSE", enuSymbolType.enuSymbolTypeStock, enuPeriodicity.DAILY, 1,
                                                 enuSymbolCommand.enuSymbolAnalyze, enuSymbolTestPriority.enuPriorityBulk, enuProcessRequire.None, CType(0, enuNeuralNetworkPass))
        ' The data request carries no item (Nothing) and asks for 10 daily bars over the last ten
        ' days at chart priority.
        oCallback.CmdRequestAddDataItem(enuCommandId.enuRequestData, Nothing, enuPeriodicity.DAILY, 1, Date.Today.AddDays(-10), Date.Today, 10,
                                        enuSymbolTestPriority.enuPriorityChart, enuProcessRequire.None, False, False)
        Assert.Equal(2, oCallback.ProcessSymbolCmdCount())
        oCallback.ClearDataQueue()
        Assert.Equal(1, oCallback.ProcessSymbolCmdCount())
    End Sub
End Class

''' <summary>
''' Deleting a colour-chart rule raises ColorChartRuleDeleted with the rule's text and priority as
''' they were before the delete.
''' </summary>
Public Class CChartTemplateColorChartTests
    <Fact>
    Public Sub DeletedRuleIsReportedWithItsOldValuesAndMarksTheTemplateDirty()
        Dim oTemplate As New CChartTemplate
        Dim sDeleted As String = ""
        Dim nOldPriority As Integer = -1
        AddHandler oTemplate.ColorChartRuleDeleted,
            Sub(oT As CChartTemplate, nPane As Integer, nArea As Integer, nRule As Integer, nPriority As Integer, sRule As String, nColor As Integer)
                sDeleted = sRule
                nOldPriority = nPriority
            End Sub
        ' The test takes the price zone's pane as item 0 of the colour chart.
        oTemplate.AddColorChartPane(enuPCDChartZone.enuChartPrice)
        Dim oPane As CColorPane = oTemplate.ColorChart.Item(0)
        Dim oArea As CColorPaneArea = oPane.Item(oPane.GetAreaIndex("Bar"))
        oArea.AddRule("C > O", "", Drawing.Color.Green, "Rule1")
        oArea.AddRule("C < O", "", Drawing.Color.Red, "Rule2")

        ' Rule number 1 here names the first rule added: the event reports "C > O" with priority
        ' 1, and "C < O" then sits at Rule(0).
        oTemplate.ColorChart.DeleteColorChartRule(enuPCDChartZone.enuChartPrice, "Bar", 1)

        Assert.Equal("C > O", sDeleted)
        Assert.Equal(1, nOldPriority)
        Assert.Equal(1, oArea.NumCriteriaRules)
        Assert.Equal("C < O", oArea.Rule(0))
        Assert.True(oTemplate.Dirty)
    End Sub
End Class

Public Class MainWindowTests
    <Fact>
    Public Sub MainWindowHasTheMenusItsHandlersName()
        ' The window is built but never shown; the counts pin its menu bar to eight top-level
        ' menus and its status strip to four items, so adding or removing one breaks this test.
        Using frmMain As New mdiMain
            Assert.True(frmMain.IsMdiContainer)
            Dim oMenus As Windows.Forms.MenuStrip = frmMain.MainMenuStrip
            Assert.Equal(8, oMenus.Items.Count)
            Dim oFile As Windows.Forms.ToolStripMenuItem = DirectCast(oMenus.Items("mnuFile"), Windows.Forms.ToolStripMenuItem)
            Assert.True(oFile.DropDownItems.ContainsKey("mnuFileExit"))
            Assert.True(DirectCast(oMenus.Items("mnuTools"), Windows.Forms.ToolStripMenuItem).DropDownItems.ContainsKey("mnuToolsOptions"))
            Dim oStatus As Windows.Forms.StatusStrip = DirectCast(frmMain.Controls("sbStatus"), Windows.Forms.StatusStrip)
            Assert.Equal(4, oStatus.Items.Count)
        End Using
    End Sub
End Class
