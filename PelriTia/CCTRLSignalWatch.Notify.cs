/*
 * Relays the brokerage engine's callbacks to this control's own subscribers. Each alert, fulcrum,
 * order, order-notification, position and broker method gets an event and passes the same
 * arguments, unchanged, to every object that Subscribers<T>() yields for the matching interface.
 * Every interface method goes through the generic Notify<T>, so all of them share its order and
 * its behaviour when a subscriber throws. Each interface's Name reports one shared constant, so
 * the engine sees the control under a single name whichever kind of notification it holds. Nothing
 * is kept between calls, and a callback with no subscribers of its kind does nothing.
 */
using System;

namespace PelriTia {
    /// <summary>
    /// The signal-watch control as the brokerage engine's notification target (IBrokerManager.Initialize):
    /// each alert, fulcrum, order, order-notification, position and broker event goes on to the
    /// subscribers of that kind.
    /// </summary>
    public partial class CCTRLSignalWatch : global::AlbeTix.IAlertNotify, global::AlbeTix.IFulcrumNotify, global::AlbeTix.IOrderEventsNotify,
        global::AlbeTix.IPositionEventsNotify, global::AlbeTix.IOrderNotificationEventsNotify, global::AlbeTix.IBrokerEventsNotify {

        /// <summary>
        /// The one name returned by all six Name properties below; changing it renames the control
        /// for every notification kind at once.
        /// </summary>
        private const string NOTIFY_NAME = "CCTRLSignalWatch";

        /// <summary>
        /// Calls delNotify once for each subscriber of type T, in the order Subscribers&lt;T&gt;()
        /// yields them; the class constraint lets T be any of the notify interfaces.
        /// </summary>
        private static void Notify<T>(Action<T> delNotify) where T : class {
            // No exception is caught here, so a subscriber that throws keeps the later ones from
            // hearing the event, and the exception goes back to whoever called the interface
            // method.
            foreach (T oNotifee in Subscribers<T>()) delNotify(oNotifee);
        }

        string global::AlbeTix.IAlertNotify.Name { get { return NOTIFY_NAME; } }
        /// <summary>
        /// The alert is passed through as is, so every subscriber gets the same reference, and a
        /// change one subscriber makes to it is seen by those after it.
        /// </summary>
        void global::AlbeTix.IAlertNotify.AlertFired(global::AlbeTix.IAlert oAlert) { Notify<global::AlbeTix.IAlertNotify>(o => o.AlertFired(oAlert)); }

        string global::AlbeTix.IFulcrumNotify.Name { get { return NOTIFY_NAME; } }
        void global::AlbeTix.IFulcrumNotify.FulcrumFired(global::AlbeTix.IFulcrum oFulcrum) { Notify<global::AlbeTix.IFulcrumNotify>(o => o.FulcrumFired(oFulcrum)); }

        string global::AlbeTix.IOrderEventsNotify.Name { get { return NOTIFY_NAME; } }
        /// <summary>
        /// Each order stage (submitted, acknowledged, executed, replace placed or rejected,
        /// removed) has its own method, so a subscriber learns the stage from which method is
        /// called.
        /// </summary>
        void global::AlbeTix.IOrderEventsNotify.OrderSubmitted(global::AlbeTix.IOrder oOrder) { Notify<global::AlbeTix.IOrderEventsNotify>(o => o.OrderSubmitted(oOrder)); }
        void global::AlbeTix.IOrderEventsNotify.OrderAcknowledged(global::AlbeTix.IOrder oOrder) { Notify<global::AlbeTix.IOrderEventsNotify>(o => o.OrderAcknowledged(oOrder)); }
        void global::AlbeTix.IOrderEventsNotify.OrderExecuted(global::AlbeTix.IOrder oOrder) { Notify<global::AlbeTix.IOrderEventsNotify>(o => o.OrderExecuted(oOrder)); }
        void global::AlbeTix.IOrderEventsNotify.OrderReplacePlaced(global::AlbeTix.IOrder oOrder) { Notify<global::AlbeTix.IOrderEventsNotify>(o => o.OrderReplacePlaced(oOrder)); }
        void global::AlbeTix.IOrderEventsNotify.OrderReplaceRejected(global::AlbeTix.IOrder oOrder) { Notify<global::AlbeTix.IOrderEventsNotify>(o => o.OrderReplaceRejected(oOrder)); }
        void global::AlbeTix.IOrderEventsNotify.OrderRemoved(global::AlbeTix.IOrder oOrder) { Notify<global::AlbeTix.IOrderEventsNotify>(o => o.OrderRemoved(oOrder)); }
        /// <summary>
        /// The error text goes to every subscriber along with the order, passed as given with no
        /// check.
        /// </summary>
        void global::AlbeTix.IOrderEventsNotify.OrderSubmissionError(global::AlbeTix.IOrder oOrder, string sError) { Notify<global::AlbeTix.IOrderEventsNotify>(o => o.OrderSubmissionError(oOrder, sError)); }
        void global::AlbeTix.IOrderEventsNotify.OrderHistoryAdded(global::AlbeTix.IOrder oOrder) { Notify<global::AlbeTix.IOrderEventsNotify>(o => o.OrderHistoryAdded(oOrder)); }
        void global::AlbeTix.IOrderEventsNotify.OrderHistoryRemoved(global::AlbeTix.IOrder oOrder) { Notify<global::AlbeTix.IOrderEventsNotify>(o => o.OrderHistoryRemoved(oOrder)); }

        string global::AlbeTix.IPositionEventsNotify.Name { get { return NOTIFY_NAME; } }
        /// <summary>
        /// Live position events and position-history events are relayed by separate methods, so a
        /// subscriber of this interface receives both kinds.
        /// </summary>
        void global::AlbeTix.IPositionEventsNotify.PositionAdded(global::AlbeTix.IPosition oPosition) { Notify<global::AlbeTix.IPositionEventsNotify>(o => o.PositionAdded(oPosition)); }
        void global::AlbeTix.IPositionEventsNotify.PositionRemoved(global::AlbeTix.IPosition oPosition) { Notify<global::AlbeTix.IPositionEventsNotify>(o => o.PositionRemoved(oPosition)); }
        void global::AlbeTix.IPositionEventsNotify.PositionUpdated(global::AlbeTix.IPosition oPosition) { Notify<global::AlbeTix.IPositionEventsNotify>(o => o.PositionUpdated(oPosition)); }
        void global::AlbeTix.IPositionEventsNotify.PositionHistoryAdded(global::AlbeTix.IPosition oPosition) { Notify<global::AlbeTix.IPositionEventsNotify>(o => o.PositionHistoryAdded(oPosition)); }
        void global::AlbeTix.IPositionEventsNotify.PositionHistoryRemoved(global::AlbeTix.IPosition oPosition) { Notify<global::AlbeTix.IPositionEventsNotify>(o => o.PositionHistoryRemoved(oPosition)); }
        void global::AlbeTix.IPositionEventsNotify.PositionHistoryUpdated(global::AlbeTix.IPosition oPosition) { Notify<global::AlbeTix.IPositionEventsNotify>(o => o.PositionHistoryUpdated(oPosition)); }

        string global::AlbeTix.IOrderNotificationEventsNotify.Name { get { return NOTIFY_NAME; } }
        /// <summary>
        /// These go only to the objects that Subscribers&lt;IOrderNotificationEventsNotify&gt;()
        /// yields, apart from the order events above.
        /// </summary>
        void global::AlbeTix.IOrderNotificationEventsNotify.OrderNotificationSubmitted(global::AlbeTix.IOrder oOrder) { Notify<global::AlbeTix.IOrderNotificationEventsNotify>(o => o.OrderNotificationSubmitted(oOrder)); }
        void global::AlbeTix.IOrderNotificationEventsNotify.OrderNotificationAcknowledged(global::AlbeTix.IOrder oOrder) { Notify<global::AlbeTix.IOrderNotificationEventsNotify>(o => o.OrderNotificationAcknowledged(oOrder)); }
        void global::AlbeTix.IOrderNotificationEventsNotify.OrderNotificationRemoved(global::AlbeTix.IOrder oOrder) { Notify<global::AlbeTix.IOrderNotificationEventsNotify>(o => o.OrderNotificationRemoved(oOrder)); }
        void global::AlbeTix.IOrderNotificationEventsNotify.OrderNotificationHistoryAdded(global::AlbeTix.IOrder oOrder) { Notify<global::AlbeTix.IOrderNotificationEventsNotify>(o => o.OrderNotificationHistoryAdded(oOrder)); }
        void global::AlbeTix.IOrderNotificationEventsNotify.OrderNotificationHistoryDeleted(global::AlbeTix.IOrder oOrder) { Notify<global::AlbeTix.IOrderNotificationEventsNotify>(o => o.OrderNotificationHistoryDeleted(oOrder)); }

        string global::AlbeTix.IBrokerEventsNotify.Name { get { return NOTIFY_NAME; } }
        /// <summary>
        /// The broker's name and the logon outcome are relayed as given; trading and quote
        /// connections each have their own three methods, so a subscriber can tell them apart.
        /// </summary>
        void global::AlbeTix.IBrokerEventsNotify.OnLogon(string sBroker, bool bSucceeded) { Notify<global::AlbeTix.IBrokerEventsNotify>(o => o.OnLogon(sBroker, bSucceeded)); }
        void global::AlbeTix.IBrokerEventsNotify.OnConnect(string sBroker) { Notify<global::AlbeTix.IBrokerEventsNotify>(o => o.OnConnect(sBroker)); }
        void global::AlbeTix.IBrokerEventsNotify.OnDisconnect(string sBroker) { Notify<global::AlbeTix.IBrokerEventsNotify>(o => o.OnDisconnect(sBroker)); }
        void global::AlbeTix.IBrokerEventsNotify.QuotesOnLogon(string sBroker, bool bSucceeded) { Notify<global::AlbeTix.IBrokerEventsNotify>(o => o.QuotesOnLogon(sBroker, bSucceeded)); }
        void global::AlbeTix.IBrokerEventsNotify.QuotesOnConnect(string sBroker) { Notify<global::AlbeTix.IBrokerEventsNotify>(o => o.QuotesOnConnect(sBroker)); }
        void global::AlbeTix.IBrokerEventsNotify.QuotesOnDisconnect(string sBroker) { Notify<global::AlbeTix.IBrokerEventsNotify>(o => o.QuotesOnDisconnect(sBroker)); }
    }
}
