''' <summary>
''' Holds project-wide name constants: the display name, the short name, the root namespace and the
''' location of the key file used to sign the assembly.
''' </summary>
Friend Module modMain
    'constants
    Friend Const PROJECT_NAME As String = "Strategy Finder"
    Friend Const PROJECT_NAME_SHORT As String = "StrategyFinder"
    Friend Const PROJECT_NAMESPACE As String = "OTStrategyFinder2008"

    'Assembly Signing Key
    Friend Const PROJECT_ASSEMBLY_KEY As String = "X:\VB60\Dlls\StrategyFinder.snk"
End Module
