' Declares a test-support contract whose members build data sets and profiles, dump data, check
' bar counts and create plots. CreatePlot returns an IOTSystemPlotEx, tying test plotting to that
' interface.
Imports System.Runtime.InteropServices

<Guid("CF5C37F8-82EC-4839-B8AA-1DF2ECEF5263")> _
Public Interface IOTTesting
    ''' <summary>
    ''' The Boolean return comes with two ByRef outputs, a results string and a failure count.
    ''' </summary>
    Function RunTests(ByRef sResults As String, ByRef nFailedTests As Integer) As Boolean
    Sub CreateDataSet(ByVal nDataSet As Integer, ByVal oDP As AlbeTix.IOTDP, ByVal nNumRec As Integer, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal bZZ As Boolean)
    Sub DumpData(ByVal oDP As AlbeTix.IOTDP, ByVal sSymbol As String)
    ''' <summary>
    ''' aoDP and nNumSymbols are both ByRef, so the array and its count come back to the caller
    ''' together.
    ''' </summary>
    Sub GetFocusListData(ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByRef aoDP() As AlbeTix.IOTDP, ByRef nNumSymbols As Integer)
    Sub CreateStandardProfile(ByVal sProfileName As String, ByVal bFutures As Boolean, ByVal sImportList As String, ByVal nNumBarsToLoad As Integer)
    Function CheckMinBars(ByVal nNumBars As Integer, ByRef sError As String) As Boolean
    Function CreatePlot(ByVal sPlotName As String, ByVal oDP As AlbeTix.IOTDP, ByVal oGraphMgr As AlbeTix.IOTGraphManager) As AlbeTix.IOTSystemPlotEx
    ReadOnly Property GetDP() As AlbeTix.IOTDP
    ReadOnly Property GetGraphManager() As AlbeTix.IOTGraphManager
    Property Testing() As Boolean
    ''' <summary>
    ''' Returns a Boolean and fills symbol, country, exchange and type through ByRef, the same
    ''' four-part symbol key the other interfaces use.
    ''' </summary>
    Function FLRandomSymbol(ByRef sSymbol As String, ByRef sCountry As String, ByRef sExchange As String, ByRef nType As AlbeTix.enuSymbolType) As Boolean
End Interface
