using System;
using System.Runtime.InteropServices;

namespace PelriTia {
    /// <summary>
    /// The main program's walk-forward control (AlbeTix.IOTWalkForward), created by ProgID (027 Debug >
    /// Pattern Manager Tool, 011 Strategy Finder, the pilot language). It acts through the main
    /// program's process callback (OTUtility2008.modMain.goOTProcessCallback); members that are
    /// large jobs of the main program throw NotImplementedException.
    /// </summary>
    [ComVisible(true)]
    [Guid(modGUIDs.CCTRLWalkForwardClassID)]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("OT2008.CCtrlWalkforward")]
    public class CCTRLWalkForward : global::AlbeTix.IOTWalkForward {

        private static global::AlbeTix.IOTProcessCallback Callback { get { return global::OTUtility2008.modMain.goOTProcessCallback; } }

        internal static global::AlbeTix.IOTProcessCallback RequireCallback() {
            var oCallback = Callback;
            if (oCallback == null) throw new InvalidOperationException("The main program has not started.");
            return oCallback;
        }

        internal static string CurrentProfileName() {
            var oProfile = global::OTUtility2008.modMain.goProfile;
            return oProfile == null || oProfile.Name == null ? "" : oProfile.Name;
        }

        /// <summary>Asks the main program to open profile sProfileName; with bRunNow its commands run at once. True when that profile is open.</summary>
        internal static bool OpenProfileByName(string sProfileName, bool bRunNow) {
            var oCallback = RequireCallback();
            oCallback.CmdRequest(global::AlbeTix.enuCommandId.enuSelectProfile, sProfileName, global::AlbeTix.enuProcessRequire.PROCESS_APPMESSAGE);
            if (bRunNow) oCallback.ProcessCommands(true, false);
            return string.Equals(CurrentProfileName(), sProfileName, StringComparison.OrdinalIgnoreCase);
        }

        internal static void RequestShutdown(global::AlbeTix.enumShutdownMethod nMethod) {
            RequireCallback().CmdRequest(global::AlbeTix.enuCommandId.PROC_SHUTDOWN, nMethod, global::AlbeTix.enuProcessRequire.PROCESS_APPMESSAGE);
        }

        global::System.String global::AlbeTix.IOTWalkForward.ProfileName { get { return CurrentProfileName(); } }
        global::System.String global::AlbeTix.IOTWalkForward.ProfileDBPath { get { return global::OTUtility2008.modMain.goProfile == null ? "" : global::OTUtility2008.modMain.goProfile.ProfileDatabase; } }
        global::System.Boolean global::AlbeTix.IOTWalkForward.FloatingBackTestPeriod { get { throw new NotImplementedException(); } }
        global::System.Boolean global::AlbeTix.IOTWalkForward.LimitDataToFTBTPeriod { get { throw new NotImplementedException(); } }
        void global::AlbeTix.IOTWalkForward.OTStatus(ref global::System.Boolean @bInitialized, ref global::System.Boolean @bExisting) { @bInitialized = Callback != null && global::OTUtility2008.modMain.goGlobals.Mode != global::AlbeTix.enuMode.STARTUP_MODE; @bExisting = @bInitialized; }
        void global::AlbeTix.IOTWalkForward.CloseOT(global::AlbeTix.enumShutdownMethod @nMethod) { RequestShutdown(@nMethod); }
        global::System.String global::AlbeTix.IOTWalkForward.OTPath() { return global::OTUtility2008.modAppUtils.AppPath(); }
        void global::AlbeTix.IOTWalkForward.ProcessCommands() { RequireCallback().ProcessCommands(true, true); }
        void global::AlbeTix.IOTWalkForward.ChangeMode(global::AlbeTix.enuMode @nMode) { RequireCallback().CmdRequest(global::AlbeTix.enuCommandId.enuModeChangeProgramatically, @nMode, global::AlbeTix.enuProcessRequire.PROCESS_APPMESSAGE); }
        void global::AlbeTix.IOTWalkForward.CloseProfile() { throw new NotImplementedException(); }
        global::System.Boolean global::AlbeTix.IOTWalkForward.OpenProfile(global::System.String @sProfileName) { return OpenProfileByName(@sProfileName, true); }
        void global::AlbeTix.IOTWalkForward.CloseOpenProfileWindow() { throw new NotImplementedException(); }
        global::AlbeTix.IOTDP global::AlbeTix.IOTWalkForward.GetDP(global::System.String @sSymbol, global::System.String @sCountry, global::System.String @sExchange, global::AlbeTix.enuSymbolType @nSymbolType) { throw new NotImplementedException(); }
        global::AlbeTix.IOTDP global::AlbeTix.IOTWalkForward.GetDPEx(global::System.String @sSymbol, global::System.String @sCountry, global::System.String @sExchange, global::AlbeTix.enuSymbolType @nSymbolType, global::AlbeTix.enuPeriodicity @nPeriodicity, global::System.Int16 @nCompression) { throw new NotImplementedException(); }
        void global::AlbeTix.IOTWalkForward.CloseAllCharts() { RequireCallback().CloseAllCharts(); }
        void global::AlbeTix.IOTWalkForward.RunToDo(global::System.Boolean @bUpdateCOT, global::System.Boolean @bUpdatePortfolio, global::System.Boolean @bConfirmOrders, global::System.Boolean @bDownloadData, global::System.Boolean @bRunLists, global::System.Boolean @bRecalcAllOmniScanLists, global::System.Boolean @bAnalyze, global::System.Boolean @bForceALL, global::System.Boolean @bAnalyzeCurrentListOnly, global::System.Boolean @bTrain, global::System.Boolean @bIncludeGroupComponents, global::System.Boolean @bRunPortfolioSimulation, global::System.Boolean @bWaitForCompletion) {
            // The chosen steps are queued as the main program's commands; the steps it has no command for are not served.
            if (@bUpdateCOT || @bConfirmOrders || @bDownloadData || @bRunLists || @bRecalcAllOmniScanLists || @bAnalyze || @bIncludeGroupComponents) throw new NotImplementedException();
            var oCallback = RequireCallback();
            if (@bUpdatePortfolio) oCallback.CmdRequest(global::AlbeTix.enuCommandId.enuUpdatePortfolio, null, global::AlbeTix.enuProcessRequire.AllowOnlyOnce);
            if (@bTrain) oCallback.CmdRequest(global::AlbeTix.enuCommandId.enuTrainNeuralNetwork, null, global::AlbeTix.enuProcessRequire.AllowOnlyOnce);
            if (@bRunPortfolioSimulation) oCallback.CmdRequest(global::AlbeTix.enuCommandId.enuRunPortfolioSimulation, null, global::AlbeTix.enuProcessRequire.AllowOnlyOnce);
            if (@bWaitForCompletion) oCallback.ProcessCommands(true, true);
        }
        void global::AlbeTix.IOTWalkForward.RunToDoDefault(global::System.Boolean @bWaitForCompletion) { throw new NotImplementedException(); }
        void global::AlbeTix.IOTWalkForward.FreeDataReference() { /* this control holds no data references of its own (GetDP is not served) */ }
        void global::AlbeTix.IOTWalkForward.ReOpenProfile() { OpenProfileByName(CurrentProfileName(), false); }
        global::AlbeTix.IOTDPMgr global::AlbeTix.IOTWalkForward.GetDPMgr() { throw new NotImplementedException(); }
        global::System.Object global::AlbeTix.IOTWalkForward.GetFLField(global::System.String @sSymbol, global::System.String @sCountry, global::System.String @sExchange, global::AlbeTix.enuSymbolType @nSymbolType, global::System.String @sStrategy, global::System.String @sField, global::System.Boolean @bSymbols32) { throw new NotImplementedException(); }
        void global::AlbeTix.IOTWalkForward.ReloadAllData() { RequireCallback().CmdRequest(global::AlbeTix.enuCommandId.enuReloadAllData, null, global::AlbeTix.enuProcessRequire.PROCESS_APPMESSAGE); }
        void global::AlbeTix.IOTWalkForward.SetModeReal() { throw new NotImplementedException(); }
        void global::AlbeTix.IOTWalkForward.SetModeLab(global::System.DateTime @dMarketdate, global::System.Double @dStartBal) { throw new NotImplementedException(); }
        global::System.DateTime global::AlbeTix.IOTWalkForward.AdvanceBar() { throw new NotImplementedException(); }
        void global::AlbeTix.IOTWalkForward.DumpTrades(global::System.String @sStrategy, global::AlbeTix.enuPeriodicity @nPeriodicity, global::System.Int16 @nCompression, global::System.DateTime @dStartDate, global::System.DateTime @dEndDate, global::System.String @sFile) { throw new NotImplementedException(); }
    }
}
