''' <summary>
''' Entry points for commands. A general command is given by ID with an untyped data object. A
''' symbol command uses many Boolean flags to choose which steps run for one symbol and bar size,
''' among them data download, analysis, strategies, patterns, group statistics and caching.
''' </summary>
<System.Runtime.InteropServices.Guid("A8A3746A-4D48-45FC-A881-1E5E56B1C361")> _
Public Interface ICommandProcessor
    Sub ProcessGeneralCommand(ByVal nCommand As enuCommandId, ByVal oData As Object)
    Sub PerformSymbolCommand(ByVal sList As String, ByVal sGroup As String, _
    ByVal sSymbol As String, ByVal sCountry As String, _
    ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, _
    ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, _
    ByVal bCopyFields As Boolean, _
    ByVal bDataOnDemandOnly As Boolean, _
    ByVal bDataDownload As Boolean, ByVal bAnalyze As Boolean, _
    ByVal bRTAnalyzeAsNeeded As Boolean, ByVal bRunStrategies As Boolean, _
    ByVal bRunPatterns As Boolean, ByVal bForceBT As Boolean, _
    ByVal bCalcGroupStats As Boolean, _
    ByVal bCacheData As Boolean, ByVal nTrainingPass As enuNeuralNetworkPass)

End Interface
