using System;
using System.Collections.Generic;
using System.Linq;
using G = global::OTUtility2008.modMain;

namespace PelriTia {
    /// <summary>
    /// The signal-watch control's profile, list, symbol, data, field, date and strategy members (what a pilot
    /// script reaches through goSignalWatch): each is served by the main program's own objects, the process
    /// callback and its command queue, the open profile, the data server, the symbol-list manager, the strategy
    /// manager and the trade periods.
    /// </summary>
    public partial class CCTRLSignalWatch {

        private static readonly OTProcess2008.CDPMgr moDPMgr = new OTProcess2008.CDPMgr();
        /// <summary>The profiles whose focus-list columns are filtered (EnableFLFilter).</summary>
        private static readonly List<string> mcolFLFilters = new List<string>();
        private static string msFLSort = "";

        private static global::AlbeTix.IOTDPMgr DPMgr { get { return moDPMgr; } }

        private static global::AlbeTix.INSTradePeriodPC MainTP() {
            return G.goTradePeriodMgr.DefaultTP(G.goGlobals.MainPeriodicity, G.goGlobals.MainCompression);
        }

        /// <summary>The symbol lists of the open profile; null before the manager runs.</summary>
        private static DordaZa.CSymbolListManager Lists() {
            var oManager = DordaZa.modMain.goSymbolListManager;
            return oManager != null && oManager.IsInitialized ? oManager : null;
        }

        private static DordaZa.CSymbolList FindList(string sList) {
            var oManager = Lists();
            return oManager == null || string.IsNullOrEmpty(sList) ? null : (oManager.FindListByName(sList) ?? oManager.FindListByID(sList));
        }

        private static IEnumerable<DordaZa.CSymbolList> AllLists(bool bAnalyzedOnly) {
            var oManager = Lists();
            if (oManager == null) return new DordaZa.CSymbolList[0];
            return oManager.GetLists(bAnalyzedOnly, "").Cast<DordaZa.CSymbolList>();
        }

        /// <summary>The main program's focus-list window (OTCore2008 frmFocusList) once it is made.</summary>
        private static System.Windows.Forms.Form FocusListForm() {
            foreach (System.Windows.Forms.Form oForm in System.Windows.Forms.Application.OpenForms) if (oForm.GetType().Name == "frmFocusList") return oForm;
            return null;
        }

        /// <summary>The list the focus list shows; My Symbols before it shows one.</summary>
        private static DordaZa.CSymbolList ShownList() {
            var oForm = FocusListForm();
            var oList = oForm == null ? null : oForm.GetType().GetProperty("SelectedList").GetValue(oForm, null) as DordaZa.CSymbolList;
            var oManager = Lists();
            return oList ?? (oManager == null ? null : oManager.FindListByID(DordaZa.CSymbolListManager.MYSYMBOLS_LIST_ID));
        }

        /// <summary>The symbol's bars in the main time frame from the data server (its reference freed after the read).</summary>
        private static T ReadBars<T>(string sSymbol, global::AlbeTix.enuPeriodicity nPeriodicity, short nCompression, Func<global::AlbeTix.IOTDP, T> delRead) {
            var tDPSymbol = new global::AlbeTix.tSymbol();
            global::AlbeTix.IOTRTData oRTData = null;
            tDPSymbol.sCountry = G.goTradePeriodMgr.DefaultCountry;
            tDPSymbol.sExchange = G.goTradePeriodMgr.DefaultExchange;
            tDPSymbol.nSymbolType = G.goProfile == null ? global::AlbeTix.enuSymbolType.Stock : G.goProfile.SymbolTypeEnum;
            CCTRLWalkForward.RequireCallback();
            var oDP = DPMgr.GetDataReference(sSymbol, "", "", default(global::AlbeTix.enuSymbolType), ref tDPSymbol, nPeriodicity, nCompression, false, ref oRTData);
            try { return delRead(oDP); } finally { if (oRTData != null) DPMgr.FreeDataReference(oRTData); }
        }

        /// <summary>A field of the symbol's last bar (Date, Open, High, Low, Close or Last, Volume, OpenInt); null when it has none.</summary>
        private static object LastBarField(string sSymbol, string sField) {
            return ReadBars<object>(sSymbol, G.goGlobals.MainPeriodicity, G.goGlobals.MainCompression, oDP => {
                if (oDP == null || oDP.NumRec == 0) return null;
                int nLast = oDP.NumRec - 1;
                switch (sField.ToUpperInvariant()) {
                    case "DATE": return oDP.get_Date(nLast);
                    case "OPEN": return oDP[nLast];
                    case "HIGH": return oDP.get_High(nLast);
                    case "LOW": return oDP.get_Low(nLast);
                    case "CLOSE": case "LAST": return oDP.get_Close(nLast);
                    case "VOLUME": return oDP.get_Volume(nLast);
                    case "OPENINT": return oDP.get_OpenInt(nLast);
                    default: return null;
                }
            });
        }

        /// <summary>A column of the symbol's row in the profile's FocusList table (the analysis' fields); null without one.</summary>
        private static object FocusListField(string sSymbol, string sField) {
            var oDB = G.goGlobals.gdbProfile;
            if (oDB == null || !global::OTUtility2008.modDBUtils.DAOTableExists(oDB, "FocusList") || !global::OTUtility2008.modDBUtils.DAOFieldExists(oDB, "FocusList", sField)) return null;
            var oQuery = oDB.CreateQueryDef("", "PARAMETERS [parSymbol] Text; SELECT [" + sField + "] FROM [FocusList] WHERE [Symbol] = [parSymbol]");
            oQuery.Parameters["parSymbol"].Value = sSymbol;
            var oRS = oQuery.OpenRecordset();
            try {
                if (oRS.EOF) return null;
                object vValue = oRS.Fields[sField].Value;
                if (vValue == null || vValue is DBNull) return null;
                if (vValue is short || vValue is byte || vValue is long) return Convert.ToInt32(vValue);
                return vValue;
            } finally { oRS.Close(); }
        }

        /// <summary>The database of profile sProfile ("" or the open one: its own), opened read-only and closed after delRead.</summary>
        private static T ReadProfileDB<T>(string sProfile, Func<dao.Database, T> delRead) {
            if (string.IsNullOrEmpty(sProfile) || string.Equals(sProfile, CCTRLWalkForward.CurrentProfileName(), StringComparison.OrdinalIgnoreCase)) {
                if (G.goGlobals.gdbProfile != null) return delRead(G.goGlobals.gdbProfile);
            }
            var oDB = global::OTUtility2008.modGlobals.goDBEngine.OpenDatabase(ProfilePath(sProfile), false, true);
            try { return delRead(oDB); } finally { oDB.Close(); }
        }

        private static string ProfilePath(string sProfile) {
            return global::OTUtility2008.modAppUtils.AppPath() + "\\Profiles\\" + sProfile + G.PROFILE_EXT;
        }

        private static List<string> ReadColumn(dao.Database oDB, string sTable, string sSQL) {
            var colValues = new List<string>();
            if (!global::OTUtility2008.modDBUtils.DAOTableExists(oDB, sTable)) return colValues;
            var oRS = oDB.OpenRecordset(sSQL);
            try { for (; !oRS.EOF; oRS.MoveNext()) colValues.Add(Convert.ToString(oRS.Fields[0].Value)); } finally { oRS.Close(); }
            return colValues;
        }

        private static string IniPath(string sFile) {
            return System.IO.Path.IsPathRooted(sFile) || sFile.StartsWith("\\") ? sFile : global::OTUtility2008.modAppUtils.AppPath() + "\\" + sFile;
        }

        private static bool Checked(global::AlbeTix.IOTSignalWatch.enuCheckState nState) { return nState == global::AlbeTix.IOTSignalWatch.enuCheckState.enuChecked; }

        global::System.Boolean global::AlbeTix.IOTSignalWatch.FLVisible { get { return Callback != null && Callback.FLVisible; } set { CCTRLWalkForward.RequireCallback().FLVisible = value; } }
        /// <summary>A field of the symbol: its last bar's price fields, else a column of its focus-list row; null when it has none.</summary>
        global::System.Object global::AlbeTix.IOTSignalWatch.this[global::System.String @sSymbol, global::System.String @sField] { get { return LastBarField(@sSymbol, @sField) ?? FocusListField(@sSymbol, @sField); } }
        global::System.String global::AlbeTix.IOTSignalWatch.GameProfileName { get { return G.GAME_PROFILE_NAME; } }
        global::System.String global::AlbeTix.IOTSignalWatch.NewLabProfileName { get { return G.LABPROFNAME; } }
        /// <summary>The open profile's market date (its fixed date, the lab's or game's, else today).</summary>
        global::System.DateTime global::AlbeTix.IOTSignalWatch.ProfileDate { get { return G.goGlobals.OT_Now().Date; } }
        /// <summary>The main program's major and minor version as major * 100 + minor.</summary>
        global::System.Int16 global::AlbeTix.IOTSignalWatch.Version { get { var oVersion = CCTRLWalkForward.RequireCallback().GetType().Assembly.GetName().Version; return (short)(oVersion.Major * 100 + oVersion.Minor); } }
        /// <summary>The strategy whose signals the program shows (the Strategies toolbar's); setting it shows another.</summary>
        global::System.String global::AlbeTix.IOTSignalWatch.Strategy {
            get { return G.goVote == null ? "" : G.goVote.BestStrategy; }
            set {
                var oExecute = global::OTToolbars2008.modMain.goToolbarExecute;
                if (oExecute != null) oExecute.StrategiesSwitchStrategy(value);
                if (ToolBars != null) ToolBars.StrategiesStrategy = value;
            }
        }
        /// <summary>The focus list's sort column (a column title of its window); the rows are sorted by its text.</summary>
        global::System.String global::AlbeTix.IOTSignalWatch.FLSort {
            get { return msFLSort; }
            set {
                msFLSort = value ?? "";
                var oForm = FocusListForm();
                var lvSymbols = oForm == null ? null : FindControl<System.Windows.Forms.ListView>(oForm);
                if (lvSymbols == null) return;
                int nColumn = lvSymbols.Columns.Cast<System.Windows.Forms.ColumnHeader>().ToList().FindIndex(o => string.Equals(o.Text, msFLSort, StringComparison.OrdinalIgnoreCase));
                lvSymbols.ListViewItemSorter = nColumn < 0 ? null : new CColumnSorter(nColumn);
                if (nColumn >= 0) lvSymbols.Sort();
            }
        }
        /// <summary>The name of the list the focus list shows; setting a list's name shows that list.</summary>
        global::System.String global::AlbeTix.IOTSignalWatch.FLList {
            get { var oList = ShownList(); return oList == null ? "" : oList.ListName; }
            set {
                var oList = FindList(value);
                if (oList == null) return;
                if (FocusListForm() == null) CCTRLWalkForward.RequireCallback().FLVisible = true;
                var oForm = FocusListForm();
                oForm.GetType().GetMethod("ShowList").Invoke(oForm, new object[] { oList.ListID });
            }
        }
        /// <summary>The main time frame, as the Periodicity toolbar sets it.</summary>
        void global::AlbeTix.IOTSignalWatch.PeriodicityCompression(global::AlbeTix.enuPeriodicity @nPeriodicity, global::System.Int16 @nCompression) {
            var oExecute = global::OTToolbars2008.modMain.goToolbarExecute;
            if (oExecute != null) { oExecute.PeriodicitySetPeriodicityCompression(@nPeriodicity, @nCompression); } else { G.goGlobals.MainPeriodicity = @nPeriodicity; G.goGlobals.MainCompression = @nCompression; }
            if (ToolBars != null) ToolBars.PeriodicitySetPeriodicityCompression(@nPeriodicity, @nCompression);
        }
        global::System.Boolean global::AlbeTix.IOTSignalWatch.SymbolExists(global::System.String @sSymbol) { return CCTRLWalkForward.RequireCallback().frmFocusListSymbolExists(@sSymbol, false, ""); }
        /// <summary>Adds the symbol to the list the focus list shows (My Symbols at first); true when it is there.</summary>
        global::System.Boolean global::AlbeTix.IOTSignalWatch.AddSymbol(global::System.String @sSymbol, global::System.String @sCountry, global::System.String @sExchange, global::AlbeTix.enuSymbolType @nSymbolType) { return CCTRLWalkForward.RequireCallback().frmFocusListSymbolExists(@sSymbol.Trim().ToUpperInvariant(), true, ""); }
        global::System.DateTime global::AlbeTix.IOTSignalWatch.MakeTradeDate(global::System.DateTime @dDate) { return MainTP().MakeTradeDate(@dDate); }
        global::System.DateTime global::AlbeTix.IOTSignalWatch.PrevTradeDate(global::System.DateTime @dDate) { return MainTP().PrevTradeDate(@dDate); }
        global::System.DateTime global::AlbeTix.IOTSignalWatch.NextTradeDate(global::System.DateTime @dDate) { return MainTP().NextTradeDate(@dDate); }
        /// <summary>The field of the symbol's last real-time quote, as text ("" without one).</summary>
        global::System.String global::AlbeTix.IOTSignalWatch.GetRTField(global::System.String @sSymbol, global::AlbeTix.enuField @nFieldID) {
            var oData = OTProcess2008.modMain.goDataServer.GetReference(@sSymbol, G.goTradePeriodMgr.DefaultCountry, G.goTradePeriodMgr.DefaultExchange, G.goProfile == null ? global::AlbeTix.enuSymbolType.Stock : G.goProfile.SymbolTypeEnum, null);
            try { return ((global::AlbeTix.IOTRTData)oData).GetRTStatistic(@nFieldID); } finally { OTProcess2008.modMain.goDataServer.FreeReference(oData, null); }
        }
        /// <summary>Filters the focus list's columns of those profiles (CProfile's grey columns).</summary>
        void global::AlbeTix.IOTSignalWatch.EnableFLFilter(global::System.Int32 @nNumProfiles, ref global::System.String[] @asProfiles) {
            for (int i = 0; i < @nNumProfiles; i++) if (!mcolFLFilters.Contains(@asProfiles[i])) mcolFLFilters.Add(@asProfiles[i]);
            ApplyFLFilters();
        }
        void global::AlbeTix.IOTSignalWatch.DisableFLFilter(global::System.Int32 @nNumProfiles, ref global::System.String[] @asProfiles) {
            for (int i = 0; i < @nNumProfiles; i++) mcolFLFilters.Remove(@asProfiles[i]);
            ApplyFLFilters();
        }
        private static void ApplyFLFilters() {
            if (G.goProfile == null) return;
            G.goProfile.GreyReset();
            foreach (string sProfile in mcolFLFilters) G.goProfile.set_GreyColumn(sProfile, true);
            CCTRLWalkForward.RequireCallback().FLRefresh();
        }
        /// <summary>The data service's login as the program keeps it (application INI, section Login; the password is not kept).</summary>
        void global::AlbeTix.IOTSignalWatch.SetDataService(global::System.String @sServiceID, global::System.String @sUserName, global::System.String @sPassword, global::System.Boolean @bEndOfDay, global::System.Boolean @bIntraday, global::System.Boolean @bRealtime, global::System.Int16 @nTab) {
            G.goGlobals.goIni.SaveData("Login", "Service", @sServiceID);
            G.goGlobals.goIni.SaveData("Login", "UserName", @sUserName);
        }
        /// <summary>Data on demand (checked or unchecked; greyed leaves it) in the open profile's data settings. Nothing in the program reads an intraday setting.</summary>
        void global::AlbeTix.IOTSignalWatch.SetDataSettings(global::AlbeTix.IOTSignalWatch.enuCheckState @nOnDemand, global::AlbeTix.IOTSignalWatch.enuCheckState @nAllowIntraday) {
            if (@nOnDemand == global::AlbeTix.IOTSignalWatch.enuCheckState.enuGreyed) return;
            G.goGlobals.OnDemand = Checked(@nOnDemand);
            if (G.goProfileIni != null && OTProcess2008.modMain.goDataServer != null) OTProcess2008.modMain.goDataServer.SaveSettings(G.goProfileIni);
        }
        /// <summary>Each profile in turn: opened, then its To Do steps (data, portfolio, analysis) run to completion.</summary>
        void global::AlbeTix.IOTSignalWatch.RunAutoMode(global::System.Int32 @nNumProfiles, ref global::System.String[] @asProfiles, global::AlbeTix.IOTSignalWatch.enuCheckState @nCollectData, global::AlbeTix.IOTSignalWatch.enuCheckState @nUpdatePortfolio, global::AlbeTix.IOTSignalWatch.enuCheckState @nAnalyze, global::AlbeTix.IOTSignalWatch.enuCheckState @nOptionAsNeeded) {
            global::AlbeTix.IOTWalkForward oToDo = new CCTRLWalkForward();
            for (int i = 0; i < @nNumProfiles; i++) {
                if (!CCTRLWalkForward.OpenProfileByName(@asProfiles[i], true)) continue;
                oToDo.RunToDo(false, Checked(@nUpdatePortfolio), false, Checked(@nCollectData), false, false, Checked(@nAnalyze), !Checked(@nOptionAsNeeded), false, false, false, false, true);
            }
        }
        /// <summary>The date of the symbol's last bar in that time frame (the minimum date when it has none).</summary>
        global::System.DateTime global::AlbeTix.IOTSignalWatch.get_LastDPDate(global::System.String @sSymbol, global::AlbeTix.enuPeriodicity @nPeriodicity, global::System.Int16 @nCompression) {
            return ReadBars(@sSymbol, @nPeriodicity, @nCompression, oDP => oDP == null || oDP.NumRec == 0 ? DateTime.MinValue : oDP.get_Date(oDP.NumRec - 1));
        }
        /// <summary>An item of an INI file (a name without a folder: beside the main program).</summary>
        global::System.String global::AlbeTix.IOTSignalWatch.get_IniFile(global::System.String @sFile, global::System.String @sSection, global::System.String @sItem) { return global::OTUtility2008.CIni.LoadStringFromIni(IniPath(@sFile), @sSection, @sItem, ""); }
        void global::AlbeTix.IOTSignalWatch.set_IniFile(global::System.String @sFile, global::System.String @sSection, global::System.String @sItem, global::System.String @Value) { global::OTUtility2008.CIni.SaveStringToIni(IniPath(@sFile), @sSection, @sItem, @Value); }
        /// <summary>The symbol's data object of the data server, oNotify told of its changes until FreeDataReference.</summary>
        global::AlbeTix.IOTRTData global::AlbeTix.IOTSignalWatch.GetDataReference(global::System.String @sSymbol, global::System.String @sCountry, global::System.String @sExchange, global::AlbeTix.enuSymbolType @nSymbolType, global::AlbeTix.IOTDataNotify @oNotify) { return OTProcess2008.modMain.goDataServer.GetReference(@sSymbol, @sCountry, @sExchange, @nSymbolType, @oNotify); }
        global::AlbeTix.IOTRTData global::AlbeTix.IOTSignalWatch.GetDataReferenceEx(global::System.String @sSymbol, global::System.String @sCountry, global::System.String @sExchange, global::AlbeTix.enuSymbolType @nSymbolType, global::AlbeTix.IOTDataNotify @oNotify, global::AlbeTix.IOTDataNotifyTicks @oNotifyTicks) { return OTProcess2008.modMain.goDataServer.GetReferenceEx(@sSymbol, @sCountry, @sExchange, @nSymbolType, @oNotify, @oNotifyTicks); }
        void global::AlbeTix.IOTSignalWatch.FreeDataReference(global::AlbeTix.IOTRTData @oData, global::AlbeTix.IOTDataNotify @oNotify) { OTProcess2008.modMain.goDataServer.FreeReference((OTProcess2008.CRTData)@oData, @oNotify); }
        void global::AlbeTix.IOTSignalWatch.FreeDataReferenceEx(global::AlbeTix.IOTRTData @oData, global::AlbeTix.IOTDataNotify @oNotify, global::AlbeTix.IOTDataNotifyTicks @oNotifyTicks) { OTProcess2008.modMain.goDataServer.FreeReferenceEx((OTProcess2008.CRTData)@oData, @oNotify, @oNotifyTicks); }
        /// <summary>The registered stops (the voting engine's): their names and ProgIDs.</summary>
        global::System.Int32 global::AlbeTix.IOTSignalWatch.GetAllStops(ref global::System.String[] @SasNames, ref global::System.String[] @asProgIDs) {
            var colStops = OTVotingEngine2008.modSDK.gcolAllStops;
            int nCount = colStops == null ? 0 : colStops.Count;
            @SasNames = new string[nCount];
            @asProgIDs = new string[nCount];
            for (int i = 0; i < nCount; i++) { @SasNames[i] = Convert.ToString(colStops.GetKey(i)); @asProgIDs[i] = Convert.ToString(colStops.GetByIndex(i)); }
            return nCount;
        }
        /// <summary>The symbol of the active chart of the main window ("" without one).</summary>
        global::System.String global::AlbeTix.IOTSignalWatch.Symbol() {
            var oChart = (G.goMainWindow as System.Windows.Forms.Form)?.ActiveMdiChild;
            var oProperty = oChart == null ? null : oChart.GetType().GetProperty("Symbol");
            return oProperty == null ? "" : Convert.ToString(oProperty.GetValue(oChart, null));
        }
        /// <summary>The name of the active chart's symbol in the profile's data.</summary>
        global::System.String global::AlbeTix.IOTSignalWatch.SymbolName() {
            var oWatch = (global::AlbeTix.IOTSignalWatch)this;
            var tInfo = new global::AlbeTix.TypeSymbolInfo();
            string sSymbol = oWatch.Symbol();
            return sSymbol.Length > 0 && oWatch.GetSymbolInfo(sSymbol, "", "", default(global::AlbeTix.enuSymbolType), ref tInfo) ? tInfo.sName : "";
        }
        void global::AlbeTix.IOTSignalWatch.RefreshRowFL(global::System.String @sSymbol) { CCTRLWalkForward.RequireCallback().frmFocusListRefreshRow(@sSymbol, "", "", default(global::AlbeTix.enuSymbolType)); }
        global::System.Boolean global::AlbeTix.IOTSignalWatch.FLListExists(global::System.String @sList, global::System.Boolean @bEnabledOnly) { return AllLists(@bEnabledOnly).Any(o => string.Equals(o.ListName, @sList, StringComparison.OrdinalIgnoreCase)); }
        /// <summary>The query of a list (a scan's SQL; "" for a static list).</summary>
        global::System.String global::AlbeTix.IOTSignalWatch.GetFLQuery(global::System.String @sList) { var oList = FindList(@sList); return oList == null ? "" : oList.SQLTextActive ?? ""; }
        /// <summary>The names of the lists (bEnabledOnly: those analyzed).</summary>
        void global::AlbeTix.IOTSignalWatch.GetFLLists(global::System.Boolean @bEnabledOnly, ref global::System.Int32 @lNumLists, ref global::System.String[] @asLists) {
            @asLists = AllLists(@bEnabledOnly).Select(o => o.ListName).ToArray();
            @lNumLists = @asLists.Length;
        }
        void global::AlbeTix.IOTSignalWatch.GetListSymbols(global::System.String @sList, ref global::AlbeTix.tSymbol[] @atSymbols, ref global::System.Int32 @nNumSymbols) {
            var oList = FindList(@sList);
            @nNumSymbols = 0;
            if (oList == null || !oList.GetSymbolsUsedInVb60(ref @atSymbols, ref @nNumSymbols)) { @atSymbols = new global::AlbeTix.tSymbol[0]; @nNumSymbols = 0; }
        }
        /// <summary>The profile's data periods (its PeriodSettings table): periodicity, compression and whether it is analyzed.</summary>
        global::System.Int32 global::AlbeTix.IOTSignalWatch.GetProfileTimeframes(global::System.String @sProfile, ref global::AlbeTix.enuPeriodicity[] @anPeriodicity, ref global::System.Int32[] @anCompression, ref global::System.Boolean[] @abAnalysis) {
            var atRows = ReadProfileDB(@sProfile, oDB => {
                var colRows = new List<Tuple<int, int, bool>>();
                if (!global::OTUtility2008.modDBUtils.DAOTableExists(oDB, "PeriodSettings")) return colRows;
                var oRS = oDB.OpenRecordset("SELECT [Periodicity], [Compression], [Use] FROM [PeriodSettings] ORDER BY [Periodicity], [Compression]");
                try { for (; !oRS.EOF; oRS.MoveNext()) colRows.Add(Tuple.Create(Convert.ToInt32(oRS.Fields["Periodicity"].Value), Convert.ToInt32(oRS.Fields["Compression"].Value), Convert.ToInt32(oRS.Fields["Use"].Value) == 1)); } finally { oRS.Close(); }
                return colRows;
            });
            @anPeriodicity = atRows.Select(o => (global::AlbeTix.enuPeriodicity)o.Item1).ToArray();
            @anCompression = atRows.Select(o => o.Item2).ToArray();
            @abAnalysis = atRows.Select(o => o.Item3).ToArray();
            return atRows.Count;
        }
        /// <summary>The strategies the profile has enabled (its settings).</summary>
        global::System.String[] global::AlbeTix.IOTSignalWatch.GetProfileEnabledStrategies(global::System.String @sProfile) {
            if (string.IsNullOrEmpty(@sProfile) || string.Equals(@sProfile, CCTRLWalkForward.CurrentProfileName(), StringComparison.OrdinalIgnoreCase)) return G.goProfile == null ? new string[0] : (G.goProfile.GetEnabledStrategies() ?? new string[0]);
            var oIni = new global::OTUtility2008.CIni(ProfilePath(@sProfile), "Ini");
            var oProfile = new global::OTUtility2008.CProfile();
            try { oProfile.Name = @sProfile; oProfile.SetProfileIni(oIni); return oProfile.GetEnabledStrategies() ?? new string[0]; } finally { oProfile.Dispose(); oIni.Dispose(); }
        }
        /// <summary>The names of the profile's own (static) lists.</summary>
        global::System.String[] global::AlbeTix.IOTSignalWatch.GetProfileLists(global::System.String @sProfile) { return ReadProfileDB(@sProfile, oDB => ReadColumn(oDB, "Lists", "SELECT [ListName] FROM [Lists] ORDER BY [ListID]")).ToArray(); }
        global::System.Boolean global::AlbeTix.IOTSignalWatch.InList(global::System.String @sListName, global::System.String @sSymbol, global::System.String @sCountry, global::System.String @sExchange, global::AlbeTix.enuSymbolType @nSymbolType) { return DPMgr.InList(@sListName, @sSymbol, @sCountry, @sExchange, @nSymbolType); }
        /// <summary>The symbol's name, dates and last bar from the profile's data source.</summary>
        global::System.Boolean global::AlbeTix.IOTSignalWatch.GetSymbolInfo(global::System.String @sSymbol, global::System.String @sCountry, global::System.String @sExchange, global::AlbeTix.enuSymbolType @nSymbolType, ref global::AlbeTix.TypeSymbolInfo @tSymbolInfo) {
            var oLoadSave = G.goGlobals.goLSNSData;
            if (oLoadSave == null || !oLoadSave.GetSymbolInfo(@sCountry, @sSymbol, ref @tSymbolInfo)) return false;
            if (string.IsNullOrEmpty(@tSymbolInfo.sCountry)) @tSymbolInfo.sCountry = @sCountry;
            if (string.IsNullOrEmpty(@tSymbolInfo.sExchange)) @tSymbolInfo.sExchange = @sExchange;
            if (@tSymbolInfo.nSymbolType == 0) @tSymbolInfo.nSymbolType = @nSymbolType;
            return true;
        }
        /// <summary>Empties the (static) list the focus list shows.</summary>
        void global::AlbeTix.IOTSignalWatch.RemoveAllSymbols() {
            var oList = ShownList();
            if (oList == null || !oList.IsStatic || oList.StaticSymbols.Count == 0) return;
            Lists().DeleteStaticSymbol(oList, oList.StaticSymbols.Cast<object>().Select(Convert.ToString).ToArray());
            CCTRLWalkForward.RequireCallback().FLRefresh();
        }
        /// <summary>The symbols of another profile become symbols of My Symbols (File > Import > Symbol List's work).</summary>
        global::System.Boolean global::AlbeTix.IOTSignalWatch.ImportMySymbols(global::System.String @sProfile) { return CCTRLWalkForward.RequireCallback().ImportSymbols(ProfilePath(@sProfile), global::AlbeTix.enuScanList.enuScanListMySymbols, ""); }
        /// <summary>Every symbol of the profile's list sListName is added to the list the focus list shows.</summary>
        global::System.Boolean global::AlbeTix.IOTSignalWatch.ImportList(global::System.String @sProfile, global::System.String @sListName) {
            var oManager = Lists();
            if (oManager == null) return false;
            var oSource = ReadProfileDB(@sProfile, oDB => {
                if (!global::OTUtility2008.modDBUtils.DAOTableExists(oDB, "Lists")) return null;
                var oQuery = oDB.CreateQueryDef("", "PARAMETERS [parName] Text; SELECT [Script] FROM [Lists] WHERE [ListName] = [parName]");
                oQuery.Parameters["parName"].Value = @sListName;
                var oRS = oQuery.OpenRecordset();
                try {
                    if (oRS.EOF) return null;
                    var oList = new DordaZa.CSymbolList(@sListName);
                    oList.SetDefaultProperties(DordaZa.enuListType.enuStaticSymbolList);
                    return oManager.LoadOmniScript(Convert.ToString(oRS.Fields["Script"].Value), oList, false) ? oList : null;
                } finally { oRS.Close(); }
            });
            if (oSource == null) return false;
            var oCallback = CCTRLWalkForward.RequireCallback();
            bool bAll = true;
            foreach (object oSymbol in oSource.StaticSymbols) bAll &= oCallback.frmFocusListSymbolExists(Convert.ToString(oSymbol), true, "");
            return bAll;
        }
        /// <summary>A support e-mail through the program's web service (OTWeb2008's client; its server a setting of this machine).</summary>
        global::System.Boolean global::AlbeTix.IOTSignalWatch.SendEmail(global::System.Int32 @nCustNum, global::System.String @sFrom, global::System.String @sFromName, global::System.String @sTo, global::System.String @sToName, global::System.String @sSubject, global::System.String @sBody, global::System.Boolean @bHighPriority) {
            using (var oWeb = new global::OTWeb2008.CWebComm()) return oWeb.SendEMail(@nCustNum, @sFrom, @sFromName, @sTo, @sToName, @sSubject, @sBody, @bHighPriority);
        }
        /// <summary>The parameters of the loaded strategies (the strategy manager's, as the strategy finder varies them).</summary>
        global::AlbeTix.CSFData global::AlbeTix.IOTSignalWatch.GetParameterList() { return G.goVote == null ? null : G.goVote.GetSFParameterList(); }
        void global::AlbeTix.IOTSignalWatch.SetParameters(global::AlbeTix.CSFData @oData) { if (G.goVote != null) G.goVote.SetSFParameters(@oData); }
        /// <summary>Writes the loaded strategy sStrategy (with its parameters) back to its file.</summary>
        void global::AlbeTix.IOTSignalWatch.SaveStrategy(global::System.String @sStrategy) {
            string sPath = global::OTUtility2008.modAppUtils.AppPath() + "\\Strategies\\" + @sStrategy + ".ots";
            var oManager = G.goVote as OTVotingEngine2008.CStrategyManager;
            var oStrategy = oManager == null ? null : oManager.GetStrategy(sPath);
            if (oStrategy != null) oStrategy.SaveSettings(sPath, true);
        }
        /// <summary>The statistics of the strategy's trades in the main time frame (back test and forward test), as report data.</summary>
        global::AlbeTix.CSFData global::AlbeTix.IOTSignalWatch.GetPerformanceDetailReport(global::System.String @sStrategy) {
            var oOrders = new global::OTReportingEngine2008.COrders();
            var tSettings = default(global::AlbeTix.TypeAnalyzeSettings);
            var colReport = new System.Collections.SortedList();
            var oData = new global::AlbeTix.CSFData();
            try {
                oOrders.Initialize(@sStrategy, ref tSettings);
                oOrders.LoadOrders(G.goGlobals.MainPeriodicity, G.goGlobals.MainCompression);
                foreach (bool bBackTest in new[] { true, false }) {
                    string sTest = bBackTest ? "BackTest" : "ForwardTest";
                    colReport[sTest + " Trades"] = oOrders.NumberofTrades("", bBackTest, global::AlbeTix.enuTradeTypes.TT_ALL);
                    colReport[sTest + " Profitable Trades"] = oOrders.ProfitableTrades("", bBackTest, global::AlbeTix.enuTradeTypes.TT_ALL);
                    colReport[sTest + " Hit Rate"] = oOrders.AverageHitRate("", bBackTest, global::AlbeTix.enuTradeTypes.TT_ALL);
                    colReport[sTest + " Average Net Profit %"] = oOrders.AverageNetProfitPct("", bBackTest, global::AlbeTix.enuTradeTypes.TT_ALL);
                    colReport[sTest + " Average APR"] = oOrders.AverageAPR("", bBackTest, global::AlbeTix.enuTradeTypes.TT_ALL);
                }
            } finally { oOrders.Dispose(); }
            oData.SetReportData(colReport);
            return oData;
        }
        /// <summary>The trading subscription is checked by the web service, whose stand-in always refuses: trading stays as the licence leaves it (off).</summary>
        void global::AlbeTix.IOTSignalWatch.PerformNirvanaSubCheck() { global::AlbeTix.modOTError.Log("Subscription check: not subscribed; trading stays disabled."); }
        /// <summary>The symbols of the list sListName in the main time frame as the table sTableName of the profile (OTReportingEngine2008 COrders' work; it needs the OmniScan lists).</summary>
        void global::AlbeTix.IOTSignalWatch.CreateListSymbolsTable(global::System.String @sTableName, global::System.String @sListName, global::AlbeTix.enuPeriodicity @nPeriodicity, global::System.Int16 @nCompression) {
            var oList = FindList(@sListName);
            global::AlbeTix.IOmniScans oScans = OTProcess2008.modMain.goOmniScans;
            new global::OTReportingEngine2008.COrders().CreateListSymbolsTable(global::AlbeTix.enuScanList.slCustom, oList == null ? "" : oList.ListID, @nPeriodicity, @nCompression, @sTableName, ref oScans);
        }
        void global::AlbeTix.IOTSignalWatch.DeleteListSymbolsTable(global::System.String @sTableName) { if (G.goGlobals.gdbProfile != null) global::OTUtility2008.modDBUtils.DAODeleteTable(G.goGlobals.gdbProfile, @sTableName); }
        /// <summary>A list computed again (a scan's query evaluated) and the focus list shown again; false for an unknown list.</summary>
        global::System.Boolean global::AlbeTix.IOTSignalWatch.RefreshList(global::System.String @sListID) {
            var oList = Lists() == null ? null : Lists().FindListByID(@sListID);
            if (oList == null) return false;
            if (!oList.IsStatic) oList.Evaluate();
            CCTRLWalkForward.RequireCallback().FLRefresh();
            return true;
        }
        /// <summary>Sets a numeric column of the symbol's row in the profile's FocusList table; false when there is no such row or column.</summary>
        global::System.Boolean global::AlbeTix.IOTSignalWatch.SetFieldLong(global::System.String @sSymbol, global::System.String @sCountry, global::System.String @sField, global::System.Int32 @nValue) {
            var oDB = G.goGlobals.gdbProfile;
            if (oDB == null || !global::OTUtility2008.modDBUtils.DAOTableExists(oDB, "FocusList") || !global::OTUtility2008.modDBUtils.DAOFieldExists(oDB, "FocusList", @sField)) return false;
            var oQuery = oDB.CreateQueryDef("", "PARAMETERS [parValue] Long, [parSymbol] Text, [parCountry] Text; UPDATE [FocusList] SET [" + @sField + "] = [parValue] WHERE [Symbol] = [parSymbol] AND ([parCountry] = '' OR [Country] = [parCountry])");
            oQuery.Parameters["parValue"].Value = @nValue;
            oQuery.Parameters["parSymbol"].Value = @sSymbol;
            oQuery.Parameters["parCountry"].Value = @sCountry ?? "";
            oQuery.Execute();
            return oQuery.RecordsAffected > 0;
        }
        global::AlbeTix.INSTimeZoneMgr global::AlbeTix.IOTSignalWatch.TimeZoneMgr() { return new CTimeZoneMgr(); }
        /// <summary>The brokerage agreement is checked by the web service, whose stand-in always refuses: not agreed.</summary>
        global::System.Boolean global::AlbeTix.IOTSignalWatch.DoBrokerageAgreementCheck() { return false; }
        /// <summary>Whether the open profile keeps a fixed market date (its setting).</summary>
        void global::AlbeTix.IOTSignalWatch.SetMarketDateMode(global::System.Boolean @bFixed) { if (G.goProfile != null) G.goProfile.FixedMarketDate = @bFixed; }
        void global::AlbeTix.IOTSignalWatch.SetMarketDate(global::System.DateTime @dMarketDate) { if (G.goProfile != null) G.goProfile.MarketDate = @dMarketDate; }

        private static T FindControl<T>(System.Windows.Forms.Control oParent) where T : System.Windows.Forms.Control {
            foreach (System.Windows.Forms.Control oChild in oParent.Controls) { var oFound = oChild as T ?? FindControl<T>(oChild); if (oFound != null) return oFound; }
            return null;
        }

        /// <summary>Orders the focus list's rows by the text of one column.</summary>
        private sealed class CColumnSorter : System.Collections.IComparer {
            private readonly int mnColumn;
            public CColumnSorter(int nColumn) { mnColumn = nColumn; }
            public int Compare(object x, object y) {
                var oX = (System.Windows.Forms.ListViewItem)x; var oY = (System.Windows.Forms.ListViewItem)y;
                return string.Compare(oX.SubItems.Count > mnColumn ? oX.SubItems[mnColumn].Text : "", oY.SubItems.Count > mnColumn ? oY.SubItems[mnColumn].Text : "", StringComparison.CurrentCultureIgnoreCase);
            }
        }
            /// <summary>
        /// Time-zone conversions for the brokerage (IOTUtility.ConvertDate): the program's zones are the system's
        /// zones under their Windows names ("Eastern" is "Eastern Standard Time"); the system zone is this machine's.
        /// </summary>
        private sealed class CTimeZoneMgr : global::AlbeTix.INSTimeZoneMgr {
            private static readonly Dictionary<global::AlbeTix.enuNSTimeZone, string> mcolNames = new Dictionary<global::AlbeTix.enuNSTimeZone, string> {
                { global::AlbeTix.enuNSTimeZone.enuTZUSArizona, "US Mountain" }, { global::AlbeTix.enuNSTimeZone.enuTZUSIndiana, "US Eastern" },
                { global::AlbeTix.enuNSTimeZone.enuTZESouthAmerica, "E. South America" }, { global::AlbeTix.enuNSTimeZone.enuTZWEurope, "W. Europe" },
                { global::AlbeTix.enuNSTimeZone.enuTZEEurope, "E. Europe" }, { global::AlbeTix.enuNSTimeZone.enuTZEAfrica, "E. Africa" },
                { global::AlbeTix.enuNSTimeZone.enuTZWCentralAfrica, "W. Central Africa" }, { global::AlbeTix.enuNSTimeZone.enuTZNCentralAsia, "N. Central Asia" },
                { global::AlbeTix.enuNSTimeZone.enuTZWAustralia, "W. Australia" }, { global::AlbeTix.enuNSTimeZone.enuTZCenAustralia, "Cen. Australia" },
                { global::AlbeTix.enuNSTimeZone.enuTZEAustralia, "E. Australia" }, { global::AlbeTix.enuNSTimeZone.enuTZSEAsia, "SE Asia" },
            };
            private global::AlbeTix.enuNSTimeZone mnSystem = global::AlbeTix.enuNSTimeZone.enuTZSystem;

            /// <summary>The Windows name of a zone: its own name split before capitals (SAPacific: "SA Pacific Standard Time").</summary>
            private static string ZoneName(global::AlbeTix.enuNSTimeZone nZone) {
                string sName;
                if (!mcolNames.TryGetValue(nZone, out sName)) sName = System.Text.RegularExpressions.Regex.Replace(nZone.ToString().Substring(5), "(?<=[a-z])(?=[A-Z])|(?<=[A-Z])(?=[A-Z][a-z])", " ");
                return sName + " Standard Time";
            }

            private TimeZoneInfo Zone(global::AlbeTix.enuNSTimeZone nZone) {
                if (nZone == global::AlbeTix.enuNSTimeZone.enuTZSystem || nZone == global::AlbeTix.enuNSTimeZone.None || nZone == global::AlbeTix.enuNSTimeZone.NST_DEFAULT) return mnSystem == global::AlbeTix.enuNSTimeZone.enuTZSystem ? TimeZoneInfo.Local : Zone(mnSystem);
                return TimeZoneInfo.FindSystemTimeZoneById(ZoneName(nZone));
            }

            /// <summary>Without bUseDST the zone's standard offset applies all year.</summary>
            private DateTime ToUtc(DateTime dDate, global::AlbeTix.enuNSTimeZone nZone, bool bUseDST) {
                var oZone = Zone(nZone);
                dDate = DateTime.SpecifyKind(dDate, DateTimeKind.Unspecified);
                return bUseDST ? TimeZoneInfo.ConvertTimeToUtc(dDate, oZone) : DateTime.SpecifyKind(dDate - oZone.BaseUtcOffset, DateTimeKind.Utc);
            }

            private DateTime FromUtc(DateTime dDate, global::AlbeTix.enuNSTimeZone nZone, bool bUseDST) {
                var oZone = Zone(nZone);
                dDate = DateTime.SpecifyKind(dDate, DateTimeKind.Utc);
                return DateTime.SpecifyKind(bUseDST ? TimeZoneInfo.ConvertTimeFromUtc(dDate, oZone) : dDate + oZone.BaseUtcOffset, DateTimeKind.Unspecified);
            }

            public global::AlbeTix.enuNSTimeZone SystemTimeZone { get { return mnSystem; } set { mnSystem = value; } }
            public DateTime ConvertDate(DateTime dDate, global::AlbeTix.enuNSTimeZone nTZFrom, global::AlbeTix.enuNSTimeZone nTZTo, bool bUseDST) { return FromUtc(ToUtc(dDate, nTZFrom, bUseDST), nTZTo, bUseDST); }
            public DateTime ConvertDateToUTC(DateTime dTZDate, global::AlbeTix.enuNSTimeZone nTZFrom, bool bUseDST) { return DateTime.SpecifyKind(ToUtc(dTZDate, nTZFrom, bUseDST), DateTimeKind.Unspecified); }
            public DateTime ConvertDateFromUTC(DateTime dUTCDate, global::AlbeTix.enuNSTimeZone nTZTo, bool bUseDST) { return FromUtc(dUTCDate, nTZTo, bUseDST); }
            public string GetTimeZoneDisplayName(global::AlbeTix.enuNSTimeZone nTimeZoneId) { return Zone(nTimeZoneId).DisplayName; }
        }
    }
}
