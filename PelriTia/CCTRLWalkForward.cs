/*
 * Lets outside clients drive the main program through the walk-forward interface. It queues
 * command requests on the program's process callback and reads profile and mode state from the
 * shared globals. Static helpers such as RequireCallback, CurrentProfileName, OpenProfileByName
 * and RequestShutdown are also used by CCTRLSignalWatch. Each instance keeps a data manager
 * created on first use, plus the real-time data references taken by GetDPEx until
 * FreeDataReference returns them. Mode changes update the lab state in the globals and the
 * broker's lab control before SwitchMode queues and processes the mode command. RunToDo queues
 * data, portfolio and training commands, can wait for them, then runs the analysis and queues the
 * simulation.
 */
using System;
using System.Runtime.InteropServices;

namespace PelriTia {
    /// <summary>
    /// The main program's walk-forward control (AlbeTix.IOTWalkForward), created by ProgID (OTCore2008 Debug >
    /// Pattern Manager Tool, OTStrategyWizard2008 Strategy Finder, the pilot language). It acts through the main
    /// program's process callback (OTUtility2008.modMain.goOTProcessCallback); members that are
    /// served by the open profile (goProfile), the data server (OTProcess2008 CDPMgr), the strategy
    /// manager's results (OTReportingEngine2008 COrders) and the brokerage's lab control.
    /// </summary>
    [ComVisible(true)]
    [Guid(modGUIDs.CCTRLWalkForwardClassID)]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("OT2008.CCtrlWalkforward")]
    public class CCTRLWalkForward : global::AlbeTix.IOTWalkForward {

        /// <summary>
        /// Read on every use, so it is null until the main program sets its callback.
        /// </summary>
        private static global::AlbeTix.IOTProcessCallback Callback { get { return global::OTUtility2008.modMain.goOTProcessCallback; } }

        /// <summary>
        /// The guard before any command: throws InvalidOperationException instead of letting a null
        /// callback fail later.
        /// </summary>
        internal static global::AlbeTix.IOTProcessCallback RequireCallback() {
            var oCallback = Callback;
            if (oCallback == null) throw new InvalidOperationException("The main program has not started.");
            return oCallback;
        }

        internal static string CurrentProfileName() {
            var oProfile = global::OTUtility2008.modMain.goProfile;
            // Never null: "" without a profile or without a name.
            return oProfile == null || oProfile.Name == null ? "" : oProfile.Name;
        }

        /// <summary>Asks the main program to open profile sProfileName; with bRunNow its commands run at once. True when that profile is open.</summary>
        internal static bool OpenProfileByName(string sProfileName, bool bRunNow) {
            // Throws before anything is queued when the callback is missing.
            var oCallback = RequireCallback();
            oCallback.CmdRequest(global::AlbeTix.enuCommandId.enuSelectProfile, sProfileName, global::AlbeTix.enuProcessRequire.PROCESS_APPMESSAGE);
            // Without bRunNow the request stays queued here, so the check below is true only if
            // the current name already matches at that point.
            if (bRunNow) oCallback.ProcessCommands(true, false);
            // Ordinal and case-insensitive, so "Stocks" and "STOCKS" count as the same profile.
            return string.Equals(CurrentProfileName(), sProfileName, StringComparison.OrdinalIgnoreCase);
        }

        internal static void RequestShutdown(global::AlbeTix.enumShutdownMethod nMethod) {
            // The shutdown is only queued, not processed here.
            RequireCallback().CmdRequest(global::AlbeTix.enuCommandId.PROC_SHUTDOWN, nMethod, global::AlbeTix.enuProcessRequire.PROCESS_APPMESSAGE);
        }

        global::System.String global::AlbeTix.IOTWalkForward.ProfileName { get { return CurrentProfileName(); } }
        /// <summary>
        /// "" when no profile is open or the profile database is missing.
        /// </summary>
        global::System.String global::AlbeTix.IOTWalkForward.ProfileDBPath { get { var oDB = global::OTUtility2008.modMain.goGlobals.gdbProfile; return global::OTUtility2008.modMain.goProfile == null || oDB == null ? "" : oDB.Name; } }
        global::System.Boolean global::AlbeTix.IOTWalkForward.FloatingBackTestPeriod { get { return global::OTUtility2008.modMain.goProfile != null && global::OTUtility2008.modMain.goProfile.FloatingBTPeriod; } }
        /// <summary>
        /// False without the profile ini; otherwise the stored "Time Periods" value, defaulting to
        /// false, is converted to a Boolean.
        /// </summary>
        global::System.Boolean global::AlbeTix.IOTWalkForward.LimitDataToFTBTPeriod { get { return global::OTUtility2008.modMain.goProfileIni != null && Convert.ToBoolean(global::OTUtility2008.modMain.goProfileIni.LoadData("Time Periods", "LimitDataToFTBTPeriod", false)); } }
        /// <summary>
        /// Both outputs carry the same value: false with no callback or while the program is still
        /// in startup mode.
        /// </summary>
        void global::AlbeTix.IOTWalkForward.OTStatus(ref global::System.Boolean @bInitialized, ref global::System.Boolean @bExisting) { @bInitialized = Callback != null && global::OTUtility2008.modMain.goGlobals.Mode != global::AlbeTix.enuMode.STARTUP_MODE; @bExisting = @bInitialized; }
        void global::AlbeTix.IOTWalkForward.CloseOT(global::AlbeTix.enumShutdownMethod @nMethod) { RequestShutdown(@nMethod); }
        global::System.String global::AlbeTix.IOTWalkForward.OTPath() { return global::OTUtility2008.modAppUtils.AppPath(); }
        /// <summary>
        /// Processes whatever commands are queued at that moment.
        /// </summary>
        void global::AlbeTix.IOTWalkForward.ProcessCommands() { RequireCallback().ProcessCommands(true, true); }
        void global::AlbeTix.IOTWalkForward.ChangeMode(global::AlbeTix.enuMode @nMode) { RequireCallback().CmdRequest(global::AlbeTix.enuCommandId.enuModeChangeProgramatically, @nMode, global::AlbeTix.enuProcessRequire.PROCESS_APPMESSAGE); }
        void global::AlbeTix.IOTWalkForward.CloseProfile() {
            var oCallback = RequireCallback();
            oCallback.CmdRequest(global::AlbeTix.enuCommandId.enuCloseProfile, null, global::AlbeTix.enuProcessRequire.PROCESS_APPMESSAGE);
            oCallback.ProcessCommands(true, false);
        }
        /// <summary>
        /// Always processes the request at once, unlike the signal-watch OpenProfile, whose caller
        /// chooses.
        /// </summary>
        global::System.Boolean global::AlbeTix.IOTWalkForward.OpenProfile(global::System.String @sProfileName) { return OpenProfileByName(@sProfileName, true); }
        void global::AlbeTix.IOTWalkForward.CloseOpenProfileWindow() {
            // The main program's File > Open Profile window, when it is showing
            string sTitle = global::AlbeTix.modLocalize.TL("Open Profile");
            // Matching forms are collected first because closing one while looping over
            // Application.OpenForms would change that collection during the loop.
            var aoForms = new System.Collections.Generic.List<System.Windows.Forms.Form>();
            // The match is on the exact localized title text.
            foreach (System.Windows.Forms.Form oForm in System.Windows.Forms.Application.OpenForms) if (oForm.Text == sTitle) aoForms.Add(oForm);
            foreach (var oForm in aoForms) oForm.Close();
        }
        global::AlbeTix.IOTDP global::AlbeTix.IOTWalkForward.GetDP(global::System.String @sSymbol, global::System.String @sCountry, global::System.String @sExchange, global::AlbeTix.enuSymbolType @nSymbolType) {
            var oGlobals = global::OTUtility2008.modMain.goGlobals;
            // Uses the program's main periodicity and compression as the time frame.
            return ((global::AlbeTix.IOTWalkForward)this).GetDPEx(@sSymbol, @sCountry, @sExchange, @nSymbolType, oGlobals.MainPeriodicity, oGlobals.MainCompression);
        }
        /// <summary>The bars of a symbol from the data server; the reference is held until FreeDataReference.</summary>
        global::AlbeTix.IOTDP global::AlbeTix.IOTWalkForward.GetDPEx(global::System.String @sSymbol, global::System.String @sCountry, global::System.String @sExchange, global::AlbeTix.enuSymbolType @nSymbolType, global::AlbeTix.enuPeriodicity @nPeriodicity, global::System.Int16 @nCompression) {
            var tDPSymbol = new global::AlbeTix.tSymbol();
            global::AlbeTix.IOTRTData oRTData = null;
            // Only the guard: it throws before the data manager is created or used.
            RequireCallback();
            // GetDataReference fills tDPSymbol and oRTData through ref parameters.
            var oDP = DPMgr().GetDataReference(@sSymbol, @sCountry, @sExchange, @nSymbolType, ref tDPSymbol, @nPeriodicity, @nCompression, false, ref oRTData);
            // Every call that returns a reference adds one, so repeated calls hold several until
            // FreeDataReference releases them all.
            if (oRTData != null) mcolDataReferences.Add(oRTData);
            return oDP;
        }
        void global::AlbeTix.IOTWalkForward.CloseAllCharts() { RequireCallback().CloseAllCharts(); }
        void global::AlbeTix.IOTWalkForward.RunToDo(global::System.Boolean @bUpdateCOT, global::System.Boolean @bUpdatePortfolio, global::System.Boolean @bConfirmOrders, global::System.Boolean @bDownloadData, global::System.Boolean @bRunLists, global::System.Boolean @bRecalcAllOmniScanLists, global::System.Boolean @bAnalyze, global::System.Boolean @bForceALL, global::System.Boolean @bAnalyzeCurrentListOnly, global::System.Boolean @bTrain, global::System.Boolean @bIncludeGroupComponents, global::System.Boolean @bRunPortfolioSimulation, global::System.Boolean @bWaitForCompletion) {
            // The data and the portfolio first (queued commands of the main program), then the analysis, then the simulation over its results.
            var oCallback = RequireCallback();
            // COT reports have no source in the main program here (no COT download server).
            if (@bUpdateCOT) global::AlbeTix.modOTError.Log("To Do: COT updates are not available.");
            // The lists: the data layer's OmniScan update, of the selected lists or (bRecalcAllOmniScanLists) all; its entitlement decides.
            if (@bRunLists || @bRecalcAllOmniScanLists) {
                // Uses the data layer's shared scan object when there is one, otherwise a new one
                // for this call.
                var oScans = global::OTProcess2008.modMain.goOmniScans ?? new global::DordaZa.COmniScans();
                var oProfile = global::OTUtility2008.modMain.goProfile;
                // The symbol type comes from the open profile, or stock without one; the last
                // argument is true unless all lists are to be recalculated. A false result is only
                // logged.
                if (!oScans.UpdateLists(oProfile == null ? global::AlbeTix.enuSymbolType.enuStock : oProfile.SymbolTypeEnum, true, true, !@bRecalcAllOmniScanLists)) global::AlbeTix.modOTError.Log("To Do: the OmniScan lists were not updated.");
            }
            // AllowOnlyOnce on these requests: the data reload, portfolio update, training and
            // simulation each pass it.
            if (@bDownloadData) oCallback.CmdRequest(global::AlbeTix.enuCommandId.enuReloadAllData, true, global::AlbeTix.enuProcessRequire.AllowOnlyOnce);
            if (@bUpdatePortfolio || @bConfirmOrders) oCallback.CmdRequest(global::AlbeTix.enuCommandId.enuUpdatePortfolio, null, global::AlbeTix.enuProcessRequire.AllowOnlyOnce);
            if (@bTrain) oCallback.CmdRequest(global::AlbeTix.enuCommandId.enuTrainNeuralNetwork, null, global::AlbeTix.enuProcessRequire.AllowOnlyOnce);
            // This first wait processes the data, portfolio and training requests before the
            // analysis below starts.
            if (@bWaitForCompletion) oCallback.ProcessCommands(true, true);
            // The analysis: the strategies over the focus list (bForceALL: the back tests again), at once
            if (@bAnalyze) {
                // The lab market date in lab mode, otherwise today.
                var dMarket = global::OTUtility2008.modMain.goGlobals.LabModeBegin ? global::OTUtility2008.modMain.goGlobals.LabMarketDate : DateTime.Today;
                // The same date goes into both date arguments, and the lab flag is passed along.
                oCallback.RunTestsAndSignals(@bForceALL, true, dMarket, dMarket, 0, global::OTUtility2008.modMain.goGlobals.LabModeBegin, global::AlbeTix.enuNeuralNetworkPass._None, @bIncludeGroupComponents, false, false);
            }
            if (@bRunPortfolioSimulation) oCallback.CmdRequest(global::AlbeTix.enuCommandId.enuRunPortfolioSimulation, null, global::AlbeTix.enuProcessRequire.AllowOnlyOnce);
            // The second wait processes the queued simulation before returning; without it the
            // simulation only stays queued.
            if (@bWaitForCompletion) oCallback.ProcessCommands(true, true);
        }
        /// <summary>The To Do list as the program runs it by default: the portfolio, then the analysis of the focus list.</summary>
        void global::AlbeTix.IOTWalkForward.RunToDoDefault(global::System.Boolean @bWaitForCompletion) {
            ((global::AlbeTix.IOTWalkForward)this).RunToDo(false, true, false, false, false, false, true, false, false, false, false, false, @bWaitForCompletion);
        }
        /// <summary>
        /// Real-time references handed out by GetDPEx, owned by this instance until
        /// FreeDataReference.
        /// </summary>
        private readonly System.Collections.Generic.List<global::AlbeTix.IOTRTData> mcolDataReferences = new System.Collections.Generic.List<global::AlbeTix.IOTRTData>();
        private global::AlbeTix.IOTDPMgr moDPMgr;
        /// <summary>
        /// Created on first use and then reused, so GetDPEx, FreeDataReference and GetDPMgr all
        /// work with the same manager for this instance.
        /// </summary>
        private global::AlbeTix.IOTDPMgr DPMgr() { return moDPMgr ?? (moDPMgr = new global::OTProcess2008.CDPMgr()); }
        void global::AlbeTix.IOTWalkForward.FreeDataReference() {
            // Each reference is freed through the same manager that issued it, and the list is
            // then cleared so a second call frees nothing twice.
            foreach (var oRTData in mcolDataReferences) DPMgr().FreeDataReference(oRTData);
            mcolDataReferences.Clear();
        }
        /// <summary>
        /// Asks to open the current name again without processing; with no profile the name is "".
        /// </summary>
        void global::AlbeTix.IOTWalkForward.ReOpenProfile() { OpenProfileByName(CurrentProfileName(), false); }
        global::AlbeTix.IOTDPMgr global::AlbeTix.IOTWalkForward.GetDPMgr() { return DPMgr(); }
        /// <summary>A field of the symbol's row in the profile's focus list of sStrategy (FocusList_strategy; the FocusList table without a strategy); Nothing without one.</summary>
        global::System.Object global::AlbeTix.IOTWalkForward.GetFLField(global::System.String @sSymbol, global::System.String @sCountry, global::System.String @sExchange, global::AlbeTix.enuSymbolType @nSymbolType, global::System.String @sStrategy, global::System.String @sField, global::System.Boolean @bSymbols32) {
            var oDB = global::OTUtility2008.modMain.goGlobals.gdbProfile;
            // With strategy "Trend" the table is "FocusList_Trend"; null or empty uses
            // "FocusList".
            string sTable = string.IsNullOrEmpty(@sStrategy) ? "FocusList" : "FocusList_" + @sStrategy;
            // Returns null when there is no profile database or the table does not exist.
            if (oDB == null || !global::OTUtility2008.modDBUtils.DAOTableExists(oDB, sTable)) return null;
            // The query matches only on Symbol and Type, which are bound as parameters; country,
            // exchange and bSymbols32 play no part in it.
            var oQuery = oDB.CreateQueryDef("", "PARAMETERS [parSymbol] Text, [parType] Long; SELECT [" + @sField + "] FROM [" + sTable + "] WHERE [Symbol] = [parSymbol] AND [Type] = [parType]");
            oQuery.Parameters["parSymbol"].Value = @sSymbol;
            oQuery.Parameters["parType"].Value = (int)@nSymbolType;
            var oRS = oQuery.OpenRecordset();
            // Null when no row matches; otherwise the first row's field. The finally block closes
            // the recordset even if the read throws.
            try { return oRS.EOF ? null : oRS.Fields[@sField].Value; } finally { oRS.Close(); }
        }
        void global::AlbeTix.IOTWalkForward.ReloadAllData() { RequireCallback().CmdRequest(global::AlbeTix.enuCommandId.enuReloadAllData, null, global::AlbeTix.enuProcessRequire.PROCESS_APPMESSAGE); }
        void global::AlbeTix.IOTWalkForward.SetModeReal() {
            var oGlobals = global::OTUtility2008.modMain.goGlobals;
            // The broker's lab session is ended only when lab mode had begun and a broker manager
            // exists.
            if (oGlobals.LabModeBegin && global::OTUtility2008.modMain.goBrokerManager != null) global::OTUtility2008.modMain.goBrokerManager.LabControl.EndLabSession();
            oGlobals.LabModeBegin = false;
            // SwitchMode processes the mode command at once, after the globals already say the lab
            // has ended.
            SwitchMode(global::AlbeTix.enuMode.REAL_MODE);
        }
        /// <summary>Lab mode from dMarketdate: a new lab account holding dStartBal, the market date the lab's.</summary>
        void global::AlbeTix.IOTWalkForward.SetModeLab(global::System.DateTime @dMarketdate, global::System.Double @dStartBal) {
            var oGlobals = global::OTUtility2008.modMain.goGlobals;
            // The broker's lab session starts before the globals switch to the lab date and flag.
            if (global::OTUtility2008.modMain.goBrokerManager != null) global::OTUtility2008.modMain.goBrokerManager.LabControl.StartLabSession(@dMarketdate, @dStartBal);
            oGlobals.LabMarketDate = @dMarketdate;
            oGlobals.LabModeBegin = true;
            SwitchMode(global::AlbeTix.enuMode.LAB_MODE);
        }
        /// <summary>The lab's next bar: the brokerage fills its orders on it and the market date moves to it.</summary>
        global::System.DateTime global::AlbeTix.IOTWalkForward.AdvanceBar() {
            var oGlobals = global::OTUtility2008.modMain.goGlobals;
            var oTP = global::OTUtility2008.modMain.goTradePeriodMgr.DefaultTP(oGlobals.MainPeriodicity, oGlobals.MainCompression);
            // The trade period for the main time frame gives the next trade date after the current
            // lab date, and the market date moves there before the broker fills orders on that
            // bar.
            oGlobals.LabMarketDate = oTP.NextTradeDate(oGlobals.LabMarketDate);
            if (global::OTUtility2008.modMain.goBrokerManager != null) global::OTUtility2008.modMain.goBrokerManager.LabControl.AdvanceBar(oGlobals.MainPeriodicity, oGlobals.MainCompression);
            return oGlobals.LabMarketDate;
        }
        /// <summary>The strategy's back-test trades between the dates, as CSV lines to sFile (OTReportingEngine2008 COrders).</summary>
        void global::AlbeTix.IOTWalkForward.DumpTrades(global::System.String @sStrategy, global::AlbeTix.enuPeriodicity @nPeriodicity, global::System.Int16 @nCompression, global::System.DateTime @dStartDate, global::System.DateTime @dEndDate, global::System.String @sFile) {
            // A new COrders object is used for each call.
            new global::OTReportingEngine2008.COrders().DumpTrades(@sStrategy, @nPeriodicity, @nCompression, @dStartDate, @dEndDate, @sFile);
        }
        /// <summary>
        /// Queues the mode change, then processes commands so the mode has changed before the
        /// caller goes on; throws without a callback.
        /// </summary>
        private static void SwitchMode(global::AlbeTix.enuMode nMode) {
            var oCallback = RequireCallback();
            oCallback.CmdRequest(global::AlbeTix.enuCommandId.enuModeChangeProgramatically, nMode, global::AlbeTix.enuProcessRequire.PROCESS_APPMESSAGE);
            oCallback.ProcessCommands(true, false);
        }
    }
}
