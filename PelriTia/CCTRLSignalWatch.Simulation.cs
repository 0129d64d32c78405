namespace PelriTia {
    /// <summary>
    /// The signal-watch control's members that the portfolio simulation (OTCore2008 CPortfolioSimulation) calls: the open
    /// profile's analysis settings, the market date and a portfolio account's orders.
    /// </summary>
    public partial class CCTRLSignalWatch {
        /// <summary>The program's market date (lab, game, fixed profile date or now), as a trade date of oTP when one is given.</summary>
        global::System.DateTime global::AlbeTix.IOTSignalWatch.GetMarketDate(global::AlbeTix.INSTradePeriodPC @oTP) { var dNow = global::OTUtility2008.modMain.goGlobals.OT_Now(); return @oTP == null ? dNow : @oTP.MakeTradeDate(dNow); }
        /// <summary>A portfolio account's positions and cash as the portfolio simulation's orders (the brokerage's paper accounts).</summary>
        global::System.Int32 global::AlbeTix.IOTSignalWatch.GetSimulationOrdersFromPortfolio(global::System.String @sAccountName, ref global::AlbeTix.CEquityOrder[] @aoOrders) { return global::OTUtility2008.modMain.goBrokerManager.GetSimulationOrdersFromPortfolio(@sAccountName, ref @aoOrders); }
        /// <summary>The open profile's analysis settings (test periods) for the time frame; False without a profile.</summary>
        global::System.Boolean global::AlbeTix.IOTSignalWatch.GetAnalyzeSettings(global::AlbeTix.enuPeriodicity @nPeriodicity, global::System.Int16 @nCompression, ref global::AlbeTix.TypeAnalyzeSettings @tSettings) { var oProfile = global::OTUtility2008.modMain.goProfile; return oProfile != null && oProfile.GetAnalyzeSettings(@nPeriodicity, @nCompression, ref @tSettings); }
    }
}
