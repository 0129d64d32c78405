''' <summary>
''' Single-bit command flags from &amp;H1 to &amp;H1000 that combine with Or; for example, analyze
''' plus run strategies is &amp;H20 Or &amp;H40 = &amp;H60.
''' </summary>
<System.Runtime.InteropServices.Guid("879A6B6C-30C0-4e8c-9BF2-931138D65067")>
Public Enum enuSymbolCommand
    enuSymbolOnlyProcessIfExistingAsChart = &H1
    enuInterpretSymbolAsCommand = &H2
    enuSymbolCopyDataFields = &H4
    enuSymbolDownloadDataOnDemand = &H8
    enuSymbolDownloadDataForced = &H10
    enuSymbolAnalyze = &H20
    enuSymbolRunStrategies = &H40
    enuSymbolRunPatterns = &H80
    enuSymbolAnalyzeForceBT = &H100
    enuSymbolAnalyzeAsNeeded = &H200
    enuSymbolCacheData = &H400
    ' Further names that callers use (added for the callers; see albetix notes).
    enuAllocateResources = 2048
    enuAnalyze = enuSymbolAnalyze
    enuForceFLUpdate = &H1000
End Enum
