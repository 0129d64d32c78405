/*
 * Lets outside clients drive the main program through the signal-watch interface, mostly by
 * forwarding each member to the program's shared globals, broker manager, toolbars and process
 * callback, or to the static helpers of CCTRLWalkForward. Notification subscribers sit in one
 * static dictionary that every instance shares. Each entry is keyed by a handle and tagged with
 * the interface type it subscribed through, and Subscribers<T> is the read side that other code
 * uses to raise notifications. One lock serializes all access to that dictionary. Members that
 * need the callback throw through RequireCallback before the main program has set it, while
 * Initialized and CommandCount only report that it is missing.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace PelriTia {
    /// <summary>
    /// The main program's signal-watch control (AlbeTix.IOTSignalWatch), created by ProgID
    /// (OTCore2008 Debug > Pattern Manager Tool, the pilot language's StartOT). It acts through the main
    /// program's process callback (OTUtility2008.modMain.goOTProcessCallback), which the program
    /// sets at its start; it keeps the notification subscriptions of its clients.
    /// </summary>
    [ComVisible(true)]
    [Guid(modGUIDs.CCTRLSignalWatchClassID)]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("OT2008.CCTRLSignalWatch")]
    public partial class CCTRLSignalWatch : global::AlbeTix.IOTSignalWatch {
        /// <summary>
        /// Guards mcolSubscribers; it is static like the dictionary, so subscriptions made through
        /// any instance share one lock.
        /// </summary>
        private static readonly object moLock = new object();
        /// <summary>Subscribers by handle, each with the kind of notification it subscribed to (analyze, order, alert, position, broker or fulcrum).</summary>
        private static readonly Dictionary<string, KeyValuePair<Type, object>> mcolSubscribers = new Dictionary<string, KeyValuePair<Type, object>>();

        /// <summary>
        /// Reads the global on every use, so it reflects a callback set after this control was
        /// created, and is null before the program sets it.
        /// </summary>
        private static global::AlbeTix.IOTProcessCallback Callback { get { return global::OTUtility2008.modMain.goOTProcessCallback; } }

        /// <summary>Registers oNotifee; an empty sHandle gets a new handle, which is returned.</summary>
        private static string Subscribe<T>(T oNotifee, string sHandle) where T : class {
            // A null notifee is rejected before any handle is issued or stored.
            if (oNotifee == null) throw new ArgumentNullException("oNotifee");
            // Format "N" gives 32 hex digits without hyphens. A handle supplied by the caller is
            // kept, so subscribing again with the same handle replaces the earlier entry, even one
            // of another kind.
            if (string.IsNullOrEmpty(sHandle)) sHandle = Guid.NewGuid().ToString("N");
            // Stores the static type T, not the notifee's runtime type, so an object implementing
            // several notify interfaces is found only under the kind it subscribed with.
            lock (moLock) { mcolSubscribers[sHandle] = new KeyValuePair<Type, object>(typeof(T), oNotifee); }
            return sHandle;
        }

        private static void Unsubscribe(string sHandle) {
            // A null or empty handle is ignored, and removing an unknown handle does nothing.
            if (string.IsNullOrEmpty(sHandle)) return;
            lock (moLock) { mcolSubscribers.Remove(sHandle); }
        }

        /// <summary>The subscribers of one kind (e.g. AlbeTix.INSAnalyzeNotify), for the parts that raise the notifications; one that subscribed to another kind is not told.</summary>
        public static T[] Subscribers<T>() where T : class {
            // Builds a new array under the lock, so callers can loop over it while others
            // subscribe or unsubscribe; it is empty when nobody subscribed to T.
            lock (moLock) {
                var colList = new List<T>();
                // Exact type equality, not assignability: only entries stored with typeof(T)
                // match.
                foreach (var oItem in mcolSubscribers.Values) if (oItem.Key == typeof(T)) colList.Add((T)oItem.Value);
                return colList.ToArray();
            }
        }

        global::AlbeTix.enuPeriodicity global::AlbeTix.IOTSignalWatch.Periodicity { get { return global::OTUtility2008.modMain.goGlobals.MainPeriodicity; } }
        global::System.Int16 global::AlbeTix.IOTSignalWatch.Compression { get { return global::OTUtility2008.modMain.goGlobals.MainCompression; } }
        /// <summary>
        /// The setter only queues the mode-change request and, unlike SwitchMode in
        /// CCTRLWalkForward, does not process commands afterwards, while the getter reads
        /// goGlobals.Mode.
        /// </summary>
        global::AlbeTix.enuMode global::AlbeTix.IOTSignalWatch.Mode { get { return global::OTUtility2008.modMain.goGlobals.Mode; } set { CCTRLWalkForward.RequireCallback().CmdRequest(global::AlbeTix.enuCommandId.enuModeChangeProgramatically, value, global::AlbeTix.enuProcessRequire.PROCESS_APPMESSAGE); } }
        global::System.String global::AlbeTix.IOTSignalWatch.ProfileName { get { return CCTRLWalkForward.CurrentProfileName(); } }
        global::System.String global::AlbeTix.IOTSignalWatch.AppPath { get { return global::OTUtility2008.modAppUtils.AppPath(); } }
        /// <summary>
        /// True once the main program has set its process callback.
        /// </summary>
        global::System.Boolean global::AlbeTix.IOTSignalWatch.Initialized { get { return Callback != null; } }
        /// <summary>
        /// Returns 0 rather than throwing when there is no callback.
        /// </summary>
        global::System.Int32 global::AlbeTix.IOTSignalWatch.CommandCount { get { return Callback == null ? 0 : Callback.ProcessSymbolCmdCount(); } }
        /// <summary>
        /// bBypassQueue becomes bRunNow; the result is the case-insensitive comparison of the open
        /// profile's name with sProfileName.
        /// </summary>
        global::System.Boolean global::AlbeTix.IOTSignalWatch.OpenProfile(global::System.String @sProfileName, global::System.Boolean @bBypassQueue) { return CCTRLWalkForward.OpenProfileByName(@sProfileName, @bBypassQueue); }
        /// <summary>
        /// The queued close is processed right away, so the profile is closed by the time this
        /// returns, as in CCTRLWalkForward.CloseProfile.
        /// </summary>
        void global::AlbeTix.IOTSignalWatch.CloseProfile() { var oCallback = CCTRLWalkForward.RequireCallback(); oCallback.CmdRequest(global::AlbeTix.enuCommandId.enuCloseProfile, null, global::AlbeTix.enuProcessRequire.PROCESS_APPMESSAGE); oCallback.ProcessCommands(true, false); }
        private static global::OTToolbars2008.CToolBars ToolBars { get { return global::OTToolbars2008.modMain.goToolBars; } }

        /// <summary>The brokerage toolbar lists the brokers with sBroker (null: the default broker) selected, and the default broker's connection.</summary>
        private static void ShowBrokers(string sBroker) {
            // Without toolbars nothing is shown; ShowConnection returns the same way.
            if (ToolBars == null) return;
            var oManager = global::OTUtility2008.modMain.goBrokerManager;
            string[] asBrokers = null;
            // BrokerList fills asBrokers through the ref parameter.
            oManager.BrokerList(ref asBrokers);
            var oClient = oManager.DefaultBroker;
            // Only null means the default broker; an empty string is passed on as given, and with
            // no default broker null becomes "".
            if (sBroker == null) sBroker = oClient == null ? "" : oClient.Name;
            // The connected and paper flags come from the default broker even when sBroker names
            // another one.
            ToolBars.BrokerageInitializeBrokerList(ref asBrokers, sBroker, oClient != null && oClient.Connected, oClient != null && oClient.PaperBased);
        }

        private static void ShowConnection(bool bConnected) {
            if (ToolBars == null) return;
            var oClient = global::OTUtility2008.modMain.goBrokerManager.DefaultBroker;
            // The connected state is the caller's value; only the paper flag is read from the
            // default broker.
            ToolBars.BrokerConnectionStatus(bConnected, oClient != null && oClient.PaperBased);
        }

        /// <summary>
        /// Hands back the main window object through the ref parameter.
        /// </summary>
        void global::AlbeTix.IOTSignalWatch.MainWindowDetails(ref global::AlbeTix.IWindowInfo @oWindow) { @oWindow = global::OTUtility2008.modMain.goMainWindow; }
        void global::AlbeTix.IOTSignalWatch.CloseOT() { CCTRLWalkForward.RequestShutdown(global::AlbeTix.enumShutdownMethod.enuExitOT); }
        /// <summary>
        /// A caller's empty handle is replaced by a new one written back to sHandle; a non-empty
        /// handle is kept and overwrites any entry under it.
        /// </summary>
        void global::AlbeTix.IOTSignalWatch.SubscribeAnalyzeNotification(global::AlbeTix.INSAnalyzeNotify @oNotifee, ref global::System.String @sHandle) { @sHandle = Subscribe(@oNotifee, @sHandle); }
        void global::AlbeTix.IOTSignalWatch.UnSubscribeAnalyzeNotification(global::System.String @sHandle) { Unsubscribe(@sHandle); }
        void global::AlbeTix.IOTSignalWatch.SubscribeOrderNotification(global::AlbeTix.IOrderEventsNotify @oNotifee, ref global::System.String @sHandle) { @sHandle = Subscribe(@oNotifee, @sHandle); }
        void global::AlbeTix.IOTSignalWatch.UnSubscribeOrderNotification(global::System.String @sHandle) { Unsubscribe(@sHandle); }
        void global::AlbeTix.IOTSignalWatch.SubscribeAlertNotification(global::AlbeTix.IAlertNotify @oNotifee, ref global::System.String @sHandle) { @sHandle = Subscribe(@oNotifee, @sHandle); }
        /// <summary>
        /// sName is used as the subscription handle, like sHandle in the other unsubscribe members.
        /// </summary>
        void global::AlbeTix.IOTSignalWatch.UnSubscribeAlertNotification(global::System.String @sName) { Unsubscribe(@sName); }
        void global::AlbeTix.IOTSignalWatch.SubscribeFulcrumNotification(global::AlbeTix.IFulcrumNotify @oNotifee, ref global::System.String @sHandle) { @sHandle = Subscribe(@oNotifee, @sHandle); }
        void global::AlbeTix.IOTSignalWatch.UnSubscribeFulcrumNotification(global::System.String @sName) { Unsubscribe(@sName); }
        void global::AlbeTix.IOTSignalWatch.SubscribePositionNotification(global::AlbeTix.IPositionEventsNotify @oNotifee, ref global::System.String @sHandle) { @sHandle = Subscribe(@oNotifee, @sHandle); }
        void global::AlbeTix.IOTSignalWatch.UnSubscribePositionNotification(global::System.String @sHandle) { Unsubscribe(@sHandle); }
        void global::AlbeTix.IOTSignalWatch.SubscribeBrokerNotification(global::AlbeTix.IBrokerEventsNotify @oNotifee, ref global::System.String @sHandle) { @sHandle = Subscribe(@oNotifee, @sHandle); }
        void global::AlbeTix.IOTSignalWatch.UnSubscribeBrokerNotification(global::System.String @sHandle) { Unsubscribe(@sHandle); }
        /// <summary>
        /// Does nothing when no process is running.
        /// </summary>
        void global::AlbeTix.IOTSignalWatch.CancelProcess() { if (global::AlbeTix.modMain.goProcess != null) global::AlbeTix.modMain.goProcess.CancelProcess(); }
        global::System.Boolean global::AlbeTix.IOTSignalWatch.ProcessIsCancellable() { return global::AlbeTix.modMain.goProcess != null && global::AlbeTix.modMain.goProcess.ProcessIsCancelable; }
        /// <summary>
        /// Only the symbol reaches ChartBookReload; false asks for that one symbol's chart.
        /// </summary>
        void global::AlbeTix.IOTSignalWatch.RefreshChart(global::System.String @sSymbol, global::System.String @sCountry, global::System.String @sExchange, global::AlbeTix.enuSymbolType @nSymbolType) { CCTRLWalkForward.RequireCallback().ChartBookReload(false, @sSymbol); }
        /// <summary>
        /// True with an empty symbol asks for every chart.
        /// </summary>
        void global::AlbeTix.IOTSignalWatch.RefreshCharts() { CCTRLWalkForward.RequireCallback().ChartBookReload(true, ""); }
        /// <summary>The symbol from the open profile's symbols (the program's OTProcess2008.CSymbol, found by its full name as CreateObject finds a class).</summary>
        global::AlbeTix.INSSymbol global::AlbeTix.IOTSignalWatch.GetSymbol(global::System.String @sSymbol, global::System.String @sCountry) { var oSymbol = (global::AlbeTix.INSSymbol)global::System.Activator.CreateInstance(global::System.Type.GetType("OTProcess2008.CSymbol, OTProcess2008", true)); oSymbol.Initialize(@sSymbol, @sCountry, "", default(global::AlbeTix.enuSymbolType)); return oSymbol; }
        /// <summary>
        /// Only the chart reload happens here, and only when bRemoveChart is set.
        /// </summary>
        void global::AlbeTix.IOTSignalWatch.RemoveTrendlineAlert(global::System.String @sSymbol, global::System.String @sCountry, global::System.String @sExchange, global::AlbeTix.enuSymbolType @nSymbolType, global::System.Int32 @lAlertID, global::System.Boolean @bRemoveChart) { if (@bRemoveChart) CCTRLWalkForward.RequireCallback().ChartBookReload(false, @sSymbol); }
        void global::AlbeTix.IOTSignalWatch.SetBroker(global::System.String @sBroker) { ShowBrokers(@sBroker); }
        void global::AlbeTix.IOTSignalWatch.NotificationsAlert(global::System.Boolean @bEnable) { if (ToolBars != null) ToolBars.BrokerNotificationsAlert(@bEnable); }
        /// <summary>
        /// Passing null selects the default broker in the refreshed list.
        /// </summary>
        void global::AlbeTix.IOTSignalWatch.RefreshBrokerList() { ShowBrokers(null); }
        /// <summary>
        /// The disconnect and reconnect members only update the toolbar's connection display.
        /// </summary>
        void global::AlbeTix.IOTSignalWatch.BrokerDisconnected() { ShowConnection(false); }
        void global::AlbeTix.IOTSignalWatch.BrokerReconnected() { ShowConnection(true); }
    }
}
