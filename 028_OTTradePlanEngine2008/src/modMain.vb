Friend Module modMain
    Friend Const PROJECT_NAME As String = "Trade Plan Engine Library"
    Friend Const PROJECT_NAME_SHORT As String = "TradePlanEngine"
    ''' <summary>
    ''' Must match the Namespace statement that encloses these modules.
    ''' </summary>
    Friend Const PROJECT_NAMESPACE As String = "OTTradePlanEngine2008"
    
    Friend Const PROJECT_ASSEMBLY_KEY As String = "X:\VB60\Dlls\TradePlanEngine.snk"
End Module
