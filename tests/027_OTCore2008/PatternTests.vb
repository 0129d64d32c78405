Imports System.Windows.Forms
Imports Xunit
Imports AlbeTix
Imports OTCore2008
Imports OTUtility2008
Imports modMain = OTUtility2008.modMain

''' <summary>Edit > Patterns: a pattern switched off and the power chosen are kept, read again at the start, and the engine no longer finds the pattern.</summary>
Public Class PatternTests

    Private Shared Function CoreField(ByVal sName As String) As Reflection.FieldInfo
        Return GetType(CChart).Assembly.GetType("OTCore2008.modMain").GetField(sName, Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
    End Function

    ''' <summary>Thirty weekdays: up to 100, down to 85, up to 100 again, then closes below 85 (a double top).</summary>
    Private Shared Function DoubleTopBars() As OTVotingEngine2008.CDP
        Dim oMgr As New OTExchangeMgr2008.CTradePeriodMgr
        Dim oTP As INSTradePeriodPC = oMgr.GetReference("DT", "US", "NYSE", enuPeriodicity.enuPeriodDaily, 1, CType(0, enuNSTimeZone), Nothing)
        Dim oDP As New OTVotingEngine2008.CDP
        Dim afClose() As Single = {80, 85, 90, 95, 100, 96, 92, 88, 85, 88, 92, 96, 100, 96, 92, 88, 84, 80, 78, 76}
        oDP.Initialize("DT", "US", "NYSE", enuSymbolType.enuSymbolTypeStock, 0.01, enuPeriodicity.enuPeriodDaily, 1, oTP, Nothing, Nothing, Nothing)
        For i As Integer = 0 To afClose.Length - 1
            Dim dDate As Date = #6/1/2026#.AddDays(i + 2 * (i \ 5))
            oDP.AddBar(dDate, oTP.ConvertDateToTBO(dDate), afClose(i), afClose(i), afClose(i), afClose(i), 1000, 0, False)
        Next
        Return oDP
    End Function

    <Fact>
    Public Sub APatternSwitchedOffAndThePowerAreKeptAndReadAtTheStart()
        Dim oSavedIni As CIni = modMain.goGlobals.goIni
        Dim oSavedMgr As Object = CoreField("goPatternMgr").GetValue(Nothing)
        Dim oSavedTemplates As Object = CoreField("goChartTemplateMgr").GetValue(Nothing)
        Dim oSavedExecute As OTToolbars2008.INSToolbarExecute = OTToolbars2008.modMain.goToolbarExecute
        Dim oSavedToolBars As OTToolbars2008.CToolBars = OTToolbars2008.modMain.goToolBars
        Dim oTimer As New Timer With {.Interval = 100}
        Dim oExecute As OTToolbars2008.INSToolbarExecute = Activator.CreateInstance(GetType(CChart).Assembly.GetType("OTCore2008.CToolbarExecute"), True)
        Dim oMgr As New OTPatternEngine2008.CPatternManager
        Dim oDP As OTVotingEngine2008.CDP = DoubleTopBars()
        Try
            modMain.goGlobals.goIni = New CIni(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".otd"), "INI")
            CoreField("goPatternMgr").SetValue(Nothing, oMgr)
            CoreField("goChartTemplateMgr").SetValue(Nothing, Nothing)
            OTToolbars2008.modMain.goToolbarExecute = oExecute
            OTToolbars2008.modMain.goToolBars = Nothing
            Assert.Contains(OTPatternEngine2008.CPatternEngineLib.DOUBLE_TOP, oMgr.FindPatterns(oDP, New OTIndi2008.CIndicatorLib, oDP.NumRec - 1).Select(Function(o) o.Name))

            ' The user switches Double Top off and chooses power 3.
            AddHandler oTimer.Tick, Sub()
                                        Dim oForm As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = "frmPatterns" AndAlso f.Visible)
                                        If oForm Is Nothing Then Exit Sub
                                        oTimer.Stop()
                                        Dim oList As CheckedListBox = oForm.Controls.OfType(Of CheckedListBox)().First()
                                        oList.SetItemChecked(oList.Items.IndexOf(OTPatternEngine2008.CPatternEngineLib.DOUBLE_TOP), False)
                                        oForm.Controls.OfType(Of ComboBox)().First().SelectedIndex = 3
                                        oForm.Controls.OfType(Of Button)().First(Function(b) b.Text = "OK").PerformClick()
                                    End Sub
            oTimer.Start()
            oExecute.PatternsEdit()
            Assert.False(oMgr.PatternEnabled(OTPatternEngine2008.CPatternEngineLib.DOUBLE_TOP))
            Assert.Empty(oMgr.FindPatterns(oDP, New OTIndi2008.CIndicatorLib, oDP.NumRec - 1))

            ' A new start reads them again.
            oMgr = New OTPatternEngine2008.CPatternManager
            CoreField("goPatternMgr").SetValue(Nothing, oMgr)
            GetType(CChart).Assembly.GetType("OTCore2008.CToolbarExecute").GetMethod("LoadPatternSettings", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, Nothing)
            Assert.False(oMgr.PatternEnabled(OTPatternEngine2008.CPatternEngineLib.DOUBLE_TOP))
            Assert.True(oMgr.PatternEnabled(OTPatternEngine2008.CPatternEngineLib.DOUBLE_BOTTOM))
            Assert.Equal(3, CInt(modMain.goGlobals.goIni.LoadData("Patterns", "Power", 0)))
        Finally
            oTimer.Stop()
            modMain.goGlobals.goIni = oSavedIni
            CoreField("goPatternMgr").SetValue(Nothing, oSavedMgr)
            CoreField("goChartTemplateMgr").SetValue(Nothing, oSavedTemplates)
            OTToolbars2008.modMain.goToolbarExecute = oSavedExecute
            OTToolbars2008.modMain.goToolBars = oSavedToolBars
        End Try
    End Sub

End Class
