''' <summary>
''' Report kinds numbered 0 to 19 in declaration order, running from the strategy and symbol
''' performance reports through the portfolio reports to the trade reports.
''' </summary>
<System.Runtime.InteropServices.Guid("9D00781A-FB90-45A3-B5F0-1192D1E240F9")>
Public Enum enuReportTypes
    enuStrategyPerformanceDetail = 0
    enuSymbolPerformanceDetail
    enuStrategyPerformanceSummary
    enuSymbolPerformanceSummary
    enuStrategyPortfolioSimulation
    enuSymbolPortfolioSimulation
    enuVoteLineSummary
    enuVoteLineReport
    enuSystemsSummary
    enuSystemsPerformance
    enuGARuleSummary
    enuPortfolioAccountSummary
    enuPortfolioOrdersPending
    enuPortfolioOpenPositions
    enuPortfolioClosedPositions
    enuPortfolioTransactionHistory
    enuPortfolioScheduleD
    enuPortfolioEquity
    enuTradeReport
    enuTradesStatsReport
    ' Further names that callers use (added for the callers; see albetix notes).
    AccountReport = enuPortfolioAccountSummary
    ClosedPositionsReport = enuPortfolioClosedPositions
    ClosedPositionsReportScheduleD = enuPortfolioScheduleD
    OpenOrdersReport = enuPortfolioOrdersPending
    OpenPositionsReport = enuPortfolioOpenPositions
    REPORT_VOTELINE_REPORT = enuVoteLineReport
    REPORT_VOTELINE_SUMMARY = enuVoteLineSummary
    TransactionReport = enuPortfolioTransactionHistory
    ''' <summary>
    ''' eDetailPerformance and eSummaryPerformance point to the per-symbol reports (1 and 3), not
    ''' the per-strategy ones (0 and 2).
    ''' </summary>
    eDetailPerformance = enuSymbolPerformanceDetail
    eEquityPerformance = 29
    eSummaryPerformance = enuSymbolPerformanceSummary
End Enum
