Option Strict Off
Option Explicit On

''' <summary>
''' Settings of one portfolio simulation run (the dialog's parameters).
''' </summary>
<System.Runtime.InteropServices.Guid(CEquityParameters_GUID)> Public Class CEquityParameters
    ''' <summary>
    ''' Public fields with no initializers: until a caller fills them, flags read False, numbers 0,
    ''' strings Nothing and dates the Date default, so a caller reading a run's settings must set
    ''' every field it relies on.
    ''' </summary>
    Public bAdvisorFilter As Boolean
    Public bMaxAmount As Boolean
    Public bMaxPercent As Boolean
    Public bMaxShares As Boolean
    Public bMinAmount As Boolean
    Public bMinPercent As Boolean
    Public bMinShares As Boolean
    Public bProfitFactor As Boolean
    Public bReturnDrawdownRatio As Boolean
    Public bTradeinIncrementsOf As Boolean
    Public bWorstDrawdown As Boolean
    Public bWorstTrade As Boolean
    ''' <summary>
    ''' The three dates are independent fields; nothing in this class keeps dBTStartDate before
    ''' dBTEndDate or relates either to dFTEndDate.
    ''' </summary>
    Public dBTStartDate As Date
    Public dBTEndDate As Date
    Public dFTEndDate As Date
    Public dblMaxAmount As Double
    Public dblMinAmount As Double
    Public dblStartingBalance As Double
    Public fAdvisorFilter As Single
    Public fMaxPercent As Single
    Public fMinPercent As Single
    Public fProfitFactor As Single
    Public fReturnDrawdownRatio As Single
    Public fWorstDrawdown As Single
    Public fWorstTrade As Single
    Public nAllocationMode As Integer
    Public nLeverage As Integer
    Public nMaxShares As Integer
    Public nMinShares As Integer
    Public nTestPeriod As Integer
    Public nTradeSource As Integer
    Public nTradeinIncrementsOf As Integer
    Public sProfile As String
    Public sStrategy As String
    Public nPeriodicity As enuPeriodicity
    Public nCompression As Short
    Public tCommissions As TypeTradeCommissions
    ' Fields OTCore2008 (frmPortfolioSimulation, frmPortfolioSimulationSettings) reads and writes.
    Public sAccount As String
    Public sList As String
    Public sSymbol As String
    Public dStartDate As Date
    Public dEndDate As Date
End Class

''' <summary>
''' One order as the portfolio simulation replays it.
''' </summary>
<System.Runtime.InteropServices.Guid(CEquityOrder_GUID)> Public Class CEquityOrder
    ''' <summary>
    ''' As in CEquityParameters, every field is public and an unset one keeps its type's default;
    ''' each class's Guid attribute takes its value from a constant named after that class.
    ''' </summary>
    Public bCash As Boolean
    Public bExit As Boolean
    Public bLong As Boolean
    Public bNewPosition As Boolean
    Public dDate As Date
    Public dMargin As Double
    Public dPriceFactor As Double
    Public fCommissions As Single
    Public fCurrentPrice As Single
    Public fInvestment As Single
    Public fPreviousPrice As Single
    Public fQuantity As Single
    Public nADV As Integer
    Public sCountry As String
    Public sExchange As String
    Public sSymbol As String
    Public nSymbolType As enuSymbolType
End Class

''' <summary>
''' Running state of one simulation method during a portfolio simulation.
''' </summary>
<System.Runtime.InteropServices.Guid(CEquityRunDetails_GUID)> Public Class CEquityRunDetails
    Public bConstraintsMet As Boolean
    Public dABSInvested As Double
    Public dAvgLoss As Double
    Public dAvgProfit As Double
    Public dCurrentBP As Double
    Public dCurrentEquity As Double
    Public dEquityAtLastOrder As Double
    Public dMargin As Double
    Public dMaximumLoss As Double
    Public dOptimalF As Double
    Public nNumLosers As Integer
    Public nNumPositionsClosed As Integer
    Public nNumWinners As Integer
    ''' <summary>
    ''' Typed Object, so any value can be stored here, and under Option Strict Off its members are
    ''' reached by late binding at run time.
    ''' </summary>
    Public tOptimizedParams As Object
End Class

''' <summary>
''' Results of one simulation method over a portfolio simulation.
''' </summary>
<System.Runtime.InteropServices.Guid(CEquityStatistics_GUID)> Public Class CEquityStatistics
    ''' <summary>
    ''' The class computes none of these statistics; each holds only what the code filling it
    ''' stores.
    ''' </summary>
    Public sMethodName As String
    Public dblStartingEquity As Double
    Public dblEndingEquity As Double
    Public dblAveLossDollar As Double
    Public dblAvgWinDollar As Double
    Public dblHR As Double
    Public fAvgGainPercent As Single
    Public fGainStandardDeviation As Single
    Public fMaxDrawDownPercent As Single
    Public fROI As Single
    Public fReturnDrawDownRatio As Single
    Public nNumberOfTrades As Integer
End Class

''' <summary>
''' One box of a point-and-figure chart.
''' </summary>
<System.Runtime.InteropServices.Guid(CPNFBox_GUID)> Public Class CPNFBox
    ''' <summary>
    ''' Boxes and columns refer to each other by integer index rather than by object reference;
    ''' CCalculationsBase.PointAndFigureData hands out the box and column arrays together with
    ''' separate counts (nNumColumns, nNumBoxes).
    ''' </summary>
    Public nBox As Integer
    Public nColumn As Integer
    Public nBoxColIndex As Integer
    Public nDirection As Integer
    Public fBoxPrice As Single
    Public nPriceIndex As Integer
    Public nPriceIndexNextBox As Integer
End Class

''' <summary>
''' One column of a point-and-figure chart; anBox holds the indexes of its boxes.
''' </summary>
<System.Runtime.InteropServices.Guid(CPNFColumn_GUID)> Public Class CPNFColumn
    Public nDirection As Integer
    Public nFirstBoxIndex As Integer
    Public nLastBoxIndex As Integer
    Public nNumBoxes As Integer
    ''' <summary>
    ''' anBox starts as Nothing, and nothing in this class keeps nNumBoxes equal to anBox.Length.
    ''' </summary>
    Public anBox As Integer()
End Class
