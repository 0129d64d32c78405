using System;
using System.Collections.Generic;
using System.Windows.Forms;
using Microsoft.VisualBasic;

namespace PelriTia {
    /// <summary>
    /// The signal-watch control's charts: the main program's chart windows (OTCore2008 frmChart, each with its chart, an
    /// AlbeTix.INSChart and IOTGraphManager), its chart book's pages (OTCore2008 goChartBook), the chart request command, the
    /// toolbar's chart commands, the graphs' store (OTProcess2008 goGraphicalObjects), the indicator library and the plug-ins
    /// (OTVotingEngine2008 CVotingEngineLib). The chart windows and the chart book belong to the main program, above this library, so
    /// they are reached late-bound by their public members, as the Visual Basic parts reach them.
    /// </summary>
    public partial class CCTRLSignalWatch {

        /// <summary>What SetupChart asks of the charts this control opens (AddSignalToChart, AddChart).</summary>
        private static global::AlbeTix.enuChartType? mnSetupChartType;
        private static global::AlbeTix.enuChartColorScheme? mnSetupColorScheme;
        private static int mnSetupWidth, mnSetupHeight;

        private static object LateGet(object oObject, string sMember, params object[] aoArgs) { return Interaction.CallByName(oObject, sMember, CallType.Get, aoArgs); }
        private static void LateCall(object oObject, string sMember, params object[] aoArgs) { Interaction.CallByName(oObject, sMember, CallType.Method, aoArgs); }

        /// <summary>The chart of a chart window (its public Chart); null for any other window.</summary>
        private static global::AlbeTix.INSChart ChartOf(Form oForm) {
            var oProperty = oForm.GetType().GetProperty("Chart");
            return oProperty == null ? null : oProperty.GetValue(oForm, null) as global::AlbeTix.INSChart;
        }

        /// <summary>The main program's open chart windows.</summary>
        private static List<Form> ChartWindows() {
            var colWindows = new List<Form>();
            foreach (Form oForm in Application.OpenForms) if (!oForm.IsDisposed && oForm is global::AlbeTix.IWindowInfo && ChartOf(oForm) != null) colWindows.Add(oForm);
            return colWindows;
        }

        /// <summary>The chart windows of sSymbol (in nPeriodicity/nCompression unless bAnyPeriod).</summary>
        private static List<Form> ChartWindows(string sSymbol, global::AlbeTix.enuPeriodicity nPeriodicity, short nCompression, bool bAnyPeriod) {
            return ChartWindows().FindAll(oForm => string.Equals(Convert.ToString(LateGet(oForm, "Symbol")), sSymbol, StringComparison.OrdinalIgnoreCase)
                && (bAnyPeriod || ((global::AlbeTix.enuPeriodicity)LateGet(oForm, "Periodicity") == nPeriodicity && Convert.ToInt16(LateGet(oForm, "Compression")) == nCompression)));
        }

        /// <summary>The graphs a chart holds (CChart.Graphs).</summary>
        private static List<global::AlbeTix.IOTGraph> GraphsOf(Form oForm) {
            var colGraphs = new List<global::AlbeTix.IOTGraph>();
            foreach (object oGraph in (System.Collections.IEnumerable)LateGet(ChartOf(oForm), "Graphs")) colGraphs.Add((global::AlbeTix.IOTGraph)oGraph);
            return colGraphs;
        }

        private static bool HasTag(global::AlbeTix.IOTGraph oGraph, int nTag) {
            object oTag = oGraph.GetTag();
            return oTag != null && Information.IsNumeric(oTag) && Convert.ToInt32(oTag) == nTag;
        }

        /// <summary>The chart is drawn again (its graphs changed).</summary>
        private static void Redraw(Form oForm, string sReason) {
            ChartOf(oForm).SetDirty(sReason);
            ((Control)LateGet(oForm, "ctlChart")).Refresh();
        }

        /// <summary>The chart window that holds oGraph; null when none does.</summary>
        private static Form WindowOfGraph(global::AlbeTix.IOTGraph oGraph) {
            return ChartWindows().Find(oForm => GraphsOf(oForm).Contains(oGraph));
        }

        /// <summary>oGraph goes on the chart's price plot.</summary>
        private static void PlaceGraph(Form oForm, global::AlbeTix.IOTGraph oGraph) {
            ((global::AlbeTix.IOTGraphManager)ChartOf(oForm)).AddGraph(oGraph, global::AlbeTix.enuPCDChartZone.enuChartZonePricePlot);
        }

        /// <summary>The graphs' store keeps the chart's graphs (GraphicalObjects of the open profile).</summary>
        private static void StoreGraphs(Form oForm, global::AlbeTix.IOTGraph oAdded, global::AlbeTix.IOTGraph oChanged) {
            if (global::OTUtility2008.modMain.goGlobals.gdbProfile == null) return;
            string sSymbol = Convert.ToString(LateGet(oForm, "Symbol")), sCountry = Convert.ToString(LateGet(oForm, "Country")), sExchange = Convert.ToString(LateGet(oForm, "Exchange"));
            var nSymbolType = (global::AlbeTix.enuSymbolType)LateGet(oForm, "SymbolType");
            var oChart = ChartOf(oForm);
            if (oAdded != null) global::OTProcess2008.modMain.goGraphicalObjects.AddGraph(sSymbol, sCountry, sExchange, nSymbolType, oAdded, oChart);
            else global::OTProcess2008.modMain.goGraphicalObjects.ChangeGraph(sSymbol, sCountry, sExchange, nSymbolType, oChanged, oChart);
        }

        /// <summary>
        /// The chart window of sSymbol in the period asked: the main program's chart request opens it (in the chart book's
        /// page shown) when it is not open, and a window of the symbol in another period is switched to it. The size and
        /// style SetupChart asked for are given to a window opened here.
        /// </summary>
        private static Form OpenChart(string sSymbol, global::AlbeTix.enuPeriodicity nPeriodicity, short nCompression) {
            var colWindows = ChartWindows(sSymbol, nPeriodicity, nCompression, false);
            if (colWindows.Count > 0) return colWindows[0];
            var oCallback = CCTRLWalkForward.RequireCallback();
            oCallback.CmdRequest(global::AlbeTix.enuCommandId.enuFL_SetQuickChart, sSymbol, global::AlbeTix.enuProcessRequire.PROCESS_APPMESSAGE);
            oCallback.ProcessCommands(true, false);
            colWindows = ChartWindows(sSymbol, nPeriodicity, nCompression, true);
            if (colWindows.Count == 0) return null;
            Form oForm = colWindows[0];
            if ((global::AlbeTix.enuPeriodicity)LateGet(oForm, "Periodicity") != nPeriodicity || Convert.ToInt16(LateGet(oForm, "Compression")) != nCompression) LateCall(oForm, "PeriodicityCompression", nPeriodicity, nCompression);
            if (mnSetupWidth > 0) oForm.Width = mnSetupWidth;
            if (mnSetupHeight > 0) oForm.Height = mnSetupHeight;
            object oTemplate = ChartOf(oForm).Template;
            if (oTemplate != null && mnSetupChartType.HasValue) Interaction.CallByName(oTemplate, "ChartType", CallType.Let, mnSetupChartType.Value);
            if (oTemplate != null && mnSetupColorScheme.HasValue) Interaction.CallByName(oTemplate, "ChartColorScheme", CallType.Let, mnSetupColorScheme.Value);
            return oForm;
        }

        /// <summary>The main program's chart book (OTCore2008 modMain.goChartBook), found by its full name as CreateObject finds a class.</summary>
        private static object ChartBook() {
            return Type.GetType("OTCore2008.modMain, OTCore2008", true).GetField("goChartBook").GetValue(null);
        }

        /// <summary>The chart-book tab whose caption is sPageName; -1 when there is none.</summary>
        private static int PageIndex(object oBook, string sPageName) {
            int nTabs = Convert.ToInt32(LateGet(oBook, "NumTabs"));
            for (int nTab = 0; nTab < nTabs; nTab++) if (string.Equals(Convert.ToString(LateGet(LateGet(oBook, "Page", nTab), "TabCaption")), sPageName, StringComparison.OrdinalIgnoreCase)) return nTab;
            return -1;
        }

        /// <summary>Shows the page sPageName of the chart book; False when it has none of that name.</summary>
        private static bool SelectPage(string sPageName) {
            object oBook = ChartBook();
            int nTab = PageIndex(oBook, sPageName);
            if (nTab >= 0) LateCall(oBook, "SelectTab", nTab);
            return nTab >= 0;
        }

        /// <summary>The date the charts end at (the toolbar's chart date); setting it moves every chart to it.</summary>
        global::System.DateTime global::AlbeTix.IOTSignalWatch.ChartDate {
            get { return CCTRLWalkForward.RequireCallback().ChartDate; }
            set { var oCallback = CCTRLWalkForward.RequireCallback(); oCallback.ChartDate = value; oCallback.UpdateChartDate(); }
        }
        /// <summary>The bars the charts show (the toolbar's chart periods).</summary>
        global::System.Int16 global::AlbeTix.IOTSignalWatch.ChartBars {
            get { return (short)CCTRLWalkForward.RequireCallback().ChartDays; }
            set { global::OTToolbars2008.modMain.goToolbarExecute.ChartPeriodsSetPeriods(value); }
        }
        /// <summary>The height of the charts' signal row (the charts' setting Charts/SID Lines); the charts take a new height at once.</summary>
        global::System.Single global::AlbeTix.IOTSignalWatch.SIDHeight {
            get { return global::OTUtility2008.modMain.goGlobals.goIni.LoadData("Charts", "SID Lines", 1f); }
            set { global::OTUtility2008.modMain.goGlobals.goIni.SaveData("Charts", "SID Lines", value); foreach (Form oForm in ChartWindows()) LateCall(LateGet(oForm, "ctlChart"), "ResizeMe"); }
        }
        /// <summary>
        /// The size, chart type and colour scheme of the charts this control opens; a value not set (empty, zero or out of
        /// range) leaves the program's own. The font is the chart template's OLE font, which needs COM (not here), so it is
        /// left as the template has it.
        /// </summary>
        void global::AlbeTix.IOTSignalWatch.SetupChart(global::System.String @sFont, global::System.Single @fFontSize, global::AlbeTix.enuChartType @nChartType, global::AlbeTix.enuChartColorScheme @nColorScheme, global::System.Int32 @lWidth, global::System.Int32 @lHeight) {
            mnSetupChartType = Enum.IsDefined(typeof(global::AlbeTix.enuChartType), @nChartType) ? @nChartType : (global::AlbeTix.enuChartType?)null;
            mnSetupColorScheme = Enum.IsDefined(typeof(global::AlbeTix.enuChartColorScheme), @nColorScheme) ? @nColorScheme : (global::AlbeTix.enuChartColorScheme?)null;
            mnSetupWidth = Math.Max(@lWidth, 0);
            mnSetupHeight = Math.Max(@lHeight, 0);
        }
        /// <summary>The symbol is charted (when it is not) and the signal is drawn on its chart at the close of dSigDate's bar.</summary>
        void global::AlbeTix.IOTSignalWatch.AddSignalToChart(global::System.String @sSymbol, global::AlbeTix.enuPeriodicity @nPeriodicity, global::System.Int16 @nCompression, global::System.DateTime @dSigDate, global::AlbeTix.enuSignals @nSignal) {
            Form oForm = OpenChart(@sSymbol, @nPeriodicity, @nCompression);
            var oDP = oForm == null ? null : ChartOf(oForm).DP;
            if (oDP == null) return;
            int nRec = oDP.FindRecordByDate(@dSigDate);
            if (nRec < 0 || nRec >= oDP.NumRec) return;
            // The signal is placed as the drawing tool places it (a press and release at its point), before it is on a chart.
            var oSignal = new global::OTGraphs2008.CDrawSignal { Signal = @nSignal };
            float fX = oDP.ConvertDateToTBO(oDP.get_Date(nRec), @nPeriodicity, @nCompression), fY = oDP.get_Close(nRec);
            oSignal.MouseDown(global::AlbeTix.enuMouseButtons.enuLeftButton, 0, fX, fY, 0, 0, 0, 0);
            oSignal.MouseUp(global::AlbeTix.enuMouseButtons.enuLeftButton, 0, fX, fY, 0, 0, 0, 0);
            oSignal.SetTag(-1);
            PlaceGraph(oForm, oSignal);
            Redraw(oForm, "AddSignalToChart");
        }
        global::System.Boolean global::AlbeTix.IOTSignalWatch.IsCharted(global::System.String @sSymbol, global::System.String @sCountry, global::System.String @sExchange, global::AlbeTix.enuSymbolType @nSymbolType, global::AlbeTix.enuPeriodicity @nPeriodicity, global::System.Int16 @nCompression) { return ChartWindows(@sSymbol, @nPeriodicity, @nCompression, false).Count > 0; }
        /// <summary>The symbol's charts are made again (their bars, signals and graphs loaded anew).</summary>
        void global::AlbeTix.IOTSignalWatch.ReplaceChart(global::System.String @Symbol) { CCTRLWalkForward.RequireCallback().ChartBookReload(false, @Symbol); }
        /// <summary>
        /// The current order of the symbol's analysis in the period (its signal on the last bar analyzed): its date, the
        /// advisors voting for it; False when the analysis has no current signal. The closest stop is not kept by the analysis.
        /// </summary>
        global::System.Boolean global::AlbeTix.IOTSignalWatch.CurrentOrderDetails(global::System.String @sSymbol, global::System.String @sCountry, global::System.String @sExchange, global::AlbeTix.enuSymbolType @nSymbolType, global::AlbeTix.enuPeriodicity @nPeriodicity, global::System.Int16 @nCompression, ref global::System.DateTime @dSignalDate, ref global::System.DateTime @dEntryDate, ref global::System.Int32 @nAdvisor, ref global::System.String @sClosestStop, ref global::System.Single @fClosestStopLevel) {
            var oServer = global::OTProcess2008.modMain.goAnalyzeServer;
            if (oServer == null) return false;
            var oAnalysis = oServer.GetReference(@sSymbol, @sCountry, @sExchange, @nSymbolType, null);
            try {
                int nSignal = 0, nPrevious = 0, nUnmasked = 0, nPreviousUnmasked = 0;
                short nAdv = 0, nPreviousAdv = 0;
                string sStrategy = "";
                oAnalysis.GetSignalInfo(@nPeriodicity, @nCompression, ref nSignal, ref nAdv, ref nPrevious, ref nPreviousAdv, ref nUnmasked, ref nPreviousUnmasked, ref sStrategy);
                if (nSignal == 0) return false;
                @dSignalDate = oAnalysis.MarketDate;
                @dEntryDate = oAnalysis.MarketDate;
                @nAdvisor = nAdv;
                @sClosestStop = "";
                @fClosestStopLevel = 0;
                return true;
            } finally { oServer.FreeReference(oAnalysis, null); }
        }
        void global::AlbeTix.IOTSignalWatch.CloseCharts() { CCTRLWalkForward.RequireCallback().CloseAllCharts(); }
        /// <summary>The active chart window (else the first open one); null without charts.</summary>
        void global::AlbeTix.IOTSignalWatch.MainChartDetails(ref global::AlbeTix.IWindowInfo @oWindow) {
            var colWindows = ChartWindows();
            var oMain = global::OTUtility2008.modMain.goMainWindow as Form;
            Form oActive = oMain == null ? null : oMain.ActiveMdiChild;
            @oWindow = (global::AlbeTix.IWindowInfo)(colWindows.Contains(oActive) ? oActive : colWindows.Count > 0 ? colWindows[0] : null);
        }
        /// <summary>An indicator, stop or system of the program's plug-ins by its ProgID.</summary>
        global::AlbeTix.INSPlottable global::AlbeTix.IOTSignalWatch.CreatePlottable(global::System.String @sProgID) { return global::OTVotingEngine2008.CVotingEngineLib.CreatePlottableObject(@sProgID); }
        global::AlbeTix.INSIndicatorLib global::AlbeTix.IOTSignalWatch.IndicatorLib() { return new global::OTIndi2008.CIndicatorLib(); }
        /// <summary>The alert line of the symbol's charts that carries alert lAlertID is set on or off.</summary>
        void global::AlbeTix.IOTSignalWatch.EnableTrendlineAlert(global::System.String @sSymbol, global::System.String @sCountry, global::System.String @sExchange, global::AlbeTix.enuSymbolType @nSymbolType, global::System.Int32 @lAlertID, global::System.Boolean @bEnable, global::System.Int16 @nAlertLine) {
            foreach (Form oForm in ChartWindows(@sSymbol, 0, 0, true)) {
                foreach (var oGraph in GraphsOf(oForm)) if (HasTag(oGraph, @lAlertID)) oGraph.SetProperties((short)global::OTProcess2008.enuGraphAlertProperties.enuChartAlertSet, @bEnable);
                Redraw(oForm, "EnableTrendlineAlert");
            }
        }
        /// <summary>The symbol's charts are made again without the fulcrum (the fulcrum manager has let it go; the graphs' store does not keep fulcrums).</summary>
        void global::AlbeTix.IOTSignalWatch.RemoveFulcrum(global::System.String @sSymbol, global::System.String @sCountry, global::System.String @sExchange, global::AlbeTix.enuSymbolType @nSymbolType, global::System.Int32 @lFulcrumID) { CCTRLWalkForward.RequireCallback().ChartBookReload(false, @sSymbol); }
        /// <summary>The strategies' time frames and the main one that the data server has loaded.</summary>
        global::System.Int32 global::AlbeTix.IOTSignalWatch.LoadedPCs(ref global::AlbeTix.enuPeriodicity[] @anPeriodicities, ref global::System.Int16[] @anCompressions) {
            var oGlobals = global::OTUtility2008.modMain.goGlobals;
            var oServer = global::OTProcess2008.modMain.goDataServer;
            var colPeriods = new List<KeyValuePair<global::AlbeTix.enuPeriodicity, short>> { new KeyValuePair<global::AlbeTix.enuPeriodicity, short>(oGlobals.MainPeriodicity, oGlobals.MainCompression) };
            var oVote = global::OTUtility2008.modMain.goVote;
            for (int nPeriod = 0; oVote != null && nPeriod < oVote.NumPeriods; nPeriod++) {
                var oPeriod = oVote.get_Period(nPeriod);
                var tPC = new KeyValuePair<global::AlbeTix.enuPeriodicity, short>(oPeriod.Periodicity, oPeriod.Compression);
                if (!colPeriods.Contains(tPC)) colPeriods.Add(tPC);
            }
            colPeriods.RemoveAll(tPC => oServer == null || !oServer.PCLoaded(tPC.Key, tPC.Value));
            @anPeriodicities = colPeriods.ConvertAll(tPC => tPC.Key).ToArray();
            @anCompressions = colPeriods.ConvertAll(tPC => tPC.Value).ToArray();
            return colPeriods.Count;
        }
        /// <summary>oGraph goes on the symbol's chart in that period and into the graphs' store; False when the symbol is not charted so.</summary>
        global::System.Boolean global::AlbeTix.IOTSignalWatch.AddGraph(global::System.String @sSymbol, global::System.String @sCountry, global::System.String @sExchange, global::AlbeTix.enuSymbolType @nSymbolType, global::AlbeTix.enuPeriodicity @nPeriodicity, global::System.Int16 @nCompression, global::AlbeTix.IOTGraph @oGraph) {
            var colWindows = ChartWindows(@sSymbol, @nPeriodicity, @nCompression, false);
            if (colWindows.Count == 0 || @oGraph == null) return false;
            PlaceGraph(colWindows[0], @oGraph);
            StoreGraphs(colWindows[0], @oGraph, null);
            Redraw(colWindows[0], "AddGraph");
            return true;
        }
        /// <summary>The chart that holds oGraph stores and draws it as it is now; False when no chart holds it.</summary>
        global::System.Boolean global::AlbeTix.IOTSignalWatch.ChangeGraph(global::System.String @sSymbol, global::System.String @sCountry, global::System.String @sExchange, global::AlbeTix.enuSymbolType @nSymbolType, global::AlbeTix.enuPeriodicity @nPeriodicity, global::System.Int16 @nCompression, global::AlbeTix.IOTGraph @oGraph) {
            Form oForm = WindowOfGraph(@oGraph);
            if (oForm == null) return false;
            StoreGraphs(oForm, null, @oGraph);
            Redraw(oForm, "ChangeGraph");
            return true;
        }
        /// <summary>The chart that holds oGraph deletes it (as its delete tool does); False when no chart holds it.</summary>
        global::System.Boolean global::AlbeTix.IOTSignalWatch.DeleteGraph(global::System.String @sSymbol, global::System.String @sCountry, global::System.String @sExchange, global::AlbeTix.enuSymbolType @nSymbolType, global::AlbeTix.enuPeriodicity @nPeriodicity, global::System.Int16 @nCompression, global::AlbeTix.IOTGraph @oGraph) {
            Form oForm = WindowOfGraph(@oGraph);
            if (oForm == null) return false;
            object oDeleted = @oGraph;
            ((global::AlbeTix.IOTGraphManager)ChartOf(oForm)).DeleteGraph(ref oDeleted);
            Redraw(oForm, "DeleteGraph");
            return true;
        }
        /// <summary>The graph of type nGraphType tagged nTag on the symbol's chart in that period; null when there is none.</summary>
        global::AlbeTix.IOTGraph global::AlbeTix.IOTSignalWatch.GetGraph(global::System.String @sSymbol, global::System.String @sCountry, global::System.String @sExchange, global::AlbeTix.enuSymbolType @nSymbolType, global::AlbeTix.enuPeriodicity @nPeriodicity, global::System.Int16 @nCompression, global::AlbeTix.enuGraphType @nGraphType, global::System.Int32 @nTag) {
            foreach (Form oForm in ChartWindows(@sSymbol, @nPeriodicity, @nCompression, false))
                foreach (var oGraph in GraphsOf(oForm)) if (oGraph.Type == @nGraphType && HasTag(oGraph, @nTag)) return oGraph;
            return null;
        }
        /// <summary>A new chart-book page named sPageName, shown; False when the book has a page of that name.</summary>
        global::System.Boolean global::AlbeTix.IOTSignalWatch.CreatePage(global::System.String @sPageName) {
            object oBook = ChartBook();
            if (PageIndex(oBook, @sPageName) >= 0) return false;
            LateCall(oBook, "NewTab", @sPageName);
            return true;
        }
        /// <summary>The chart-book page sPageName is closed with its charts.</summary>
        void global::AlbeTix.IOTSignalWatch.DeletePage(global::System.String @sPageName) { if (SelectPage(@sPageName)) LateCall(ChartBook(), "RemoveTab"); }
        /// <summary>A chart of sSymbol on page sPageName, of the size and bars given (0: the program's); False when there is no such page or the symbol cannot be charted.</summary>
        global::System.Boolean global::AlbeTix.IOTSignalWatch.AddChart(global::System.String @sPageName, global::System.String @sSymbol, global::AlbeTix.enuPeriodicity @nPeriodicity, global::System.Int16 @nCompression, global::System.Int16 @nChartWidth, global::System.Int16 @nChartHeight, global::System.Int32 @nNumBars) {
            if (!SelectPage(@sPageName)) return false;
            // A new chart shows the bars the program's charts show (its chart periods), an open one is set to them.
            if (@nNumBars > 0) CCTRLWalkForward.RequireCallback().ChartDays = @nNumBars;
            Form oForm = OpenChart(@sSymbol, @nPeriodicity, @nCompression);
            if (oForm == null) return false;
            if (@nNumBars > 0 && Convert.ToInt32(LateGet(oForm, "ChartDays")) != @nNumBars) Interaction.CallByName(oForm, "ChartDays", CallType.Let, @nNumBars);
            if (@nChartWidth > 0) oForm.Width = @nChartWidth;
            if (@nChartHeight > 0) oForm.Height = @nChartHeight;
            Redraw(oForm, "AddChart");
            return true;
        }
        /// <summary>The picture of the symbol's chart on page sPageName as the chart's renderer draws it, saved to sPath (PNG, or BMP/JPEG/GIF by its extension).</summary>
        void global::AlbeTix.IOTSignalWatch.SaveChart(global::System.String @sPageName, global::System.String @sSymbol, global::AlbeTix.enuPeriodicity @nPeriodicity, global::System.Int16 @nCompression, global::System.String @sPath) {
            if (!SelectPage(@sPageName)) return;
            var colWindows = ChartWindows(@sSymbol, @nPeriodicity, @nCompression, false);
            var oRenderer = colWindows.Count == 0 ? null : ((global::AlbeTix.IOTGraph)ChartOf(colWindows[0])).PictureObject as global::OTUtility2008.CGDIPlus;
            if (oRenderer == null) return;
            oRenderer.Render();
            System.Drawing.Imaging.ImageFormat oFormat;
            switch (System.IO.Path.GetExtension(@sPath).ToLowerInvariant()) {
                case ".bmp": oFormat = System.Drawing.Imaging.ImageFormat.Bmp; break;
                case ".jpg": case ".jpeg": oFormat = System.Drawing.Imaging.ImageFormat.Jpeg; break;
                case ".gif": oFormat = System.Drawing.Imaging.ImageFormat.Gif; break;
                default: oFormat = System.Drawing.Imaging.ImageFormat.Png; break;
            }
            oRenderer.Frame.Save(@sPath, oFormat);
        }
        global::System.Int32 global::AlbeTix.IOTSignalWatch.MainHandle() { var oMain = global::OTUtility2008.modMain.goMainWindow; return oMain == null ? 0 : oMain.Handle; }
        /// <summary>Every focus-list symbol's position (its field Pos) is flat again, before the brokerage sets the open ones.</summary>
        global::System.Boolean global::AlbeTix.IOTSignalWatch.ResetOpenPositions() {
            var oDB = global::OTUtility2008.modMain.goGlobals.gdbProfile;
            if (oDB == null || !global::OTUtility2008.modDBUtils.DAOTableExists(oDB, "FocusList")) return false;
            var oRS = oDB.OpenRecordset("SELECT [Symbol], [Country] FROM [FocusList]");
            try {
                for (; !oRS.EOF; oRS.MoveNext()) {
                    var oSymbol = ((global::AlbeTix.IOTSignalWatch)this).GetSymbol(Convert.ToString(oRS.Fields["Symbol"].Value), Convert.ToString(oRS.Fields["Country"].Value));
                    oSymbol.SetLong("Pos", (int)global::AlbeTix.IOTUtility.enuPositionValue.Flat);
                }
            } finally { oRS.Close(); }
            return true;
        }
    }
}
