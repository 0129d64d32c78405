' Declares a contract for driving the application from outside: status and shutdown, profile open,
' close and reopen, mode switching, data-provider lookup, to-do runs, data reloads, bar
' advancement and trade dumps. OTStatus reports two Booleans through ByRef rather than a return
' value.
Option Explicit On 
Option Strict On

Imports System.Runtime.InteropServices

<Guid("4426FB46-CAA0-4DCF-91BB-FC6DDEE72A05")> _
Public Interface IOTWalkForward

    Sub OTStatus(ByRef bInitialized As Boolean, ByRef bExisting As Boolean)
    Sub CloseOT(ByVal nMethod As AlbeTix.enumShutdownMethod)
    Function OTPath() As String

    Sub ProcessCommands()
    Sub ChangeMode(ByVal nMode As AlbeTix.enuMode)
    Sub CloseProfile()
    Function OpenProfile(ByVal sProfileName As String) As Boolean
    Sub CloseOpenProfileWindow()
    ReadOnly Property ProfileName() As String

    Function GetDP(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType) As AlbeTix.IOTDP
    ''' <summary>
    ''' Adds periodicity and compression to the four-part key GetDP takes.
    ''' </summary>
    Function GetDPEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short) As AlbeTix.IOTDP

    Sub CloseAllCharts()
    ''' <summary>
    ''' Thirteen Boolean flags in fixed order, so swapping two still compiles. Named arguments such
    ''' as bTrain:=True guard against that. RunToDoDefault below keeps only bWaitForCompletion.
    ''' </summary>
    Sub RunToDo(ByVal bUpdateCOT As Boolean, ByVal bUpdatePortfolio As Boolean, ByVal bConfirmOrders As Boolean, ByVal bDownloadData As Boolean, ByVal bRunLists As Boolean, ByVal bRecalcAllOmniScanLists As Boolean, ByVal bAnalyze As Boolean, ByVal bForceALL As Boolean, ByVal bAnalyzeCurrentListOnly As Boolean, ByVal bTrain As Boolean, ByVal bIncludeGroupComponents As Boolean, ByVal bRunPortfolioSimulation As Boolean, ByVal bWaitForCompletion As Boolean)
    Sub RunToDoDefault(ByVal bWaitForCompletion As Boolean)
    ReadOnly Property ProfileDBPath() As String
    ReadOnly Property FloatingBackTestPeriod() As Boolean
    ReadOnly Property LimitDataToFTBTPeriod() As Boolean
    ''' <summary>
    ''' Takes no arguments, unlike IOTUtility's FreeDataReference.
    ''' </summary>
    Sub FreeDataReference()
    Sub ReOpenProfile()
    Function GetDPMgr() As AlbeTix.IOTDPMgr
    Function GetFLField(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByVal sStrategy As String, ByVal sField As String, ByVal bSymbols32 As Boolean) As Object
    Sub ReloadAllData()
    Sub SetModeReal()
    ''' <summary>
    ''' SetModeLab takes a market date and a Double starting balance, while SetModeReal takes
    ''' nothing.
    ''' </summary>
    Sub SetModeLab(ByVal dMarketdate As Date, ByVal dStartBal As Double)
    ''' <summary>
    ''' Each call returns a Date.
    ''' </summary>
    Function AdvanceBar() As Date
    ''' <summary>
    ''' Selects trades by strategy, periodicity, compression and a start and end date, and names an
    ''' output file.
    ''' </summary>
    Sub DumpTrades(ByVal sStrategy As String, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal dStartDate As Date, ByVal dEndDate As Date, ByVal sFile As String)
End Interface
