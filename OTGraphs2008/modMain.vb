Option Explicit On

Friend Module modMain
    
    ' namespace name
    Friend Const PROJECT_NAME As String = "Graphical Objects Library"
    Friend Const PROJECT_NAME_SHORT As String = "Graphs"
    ''' <summary>
    ''' Holds the same text as the Namespace declaration in these files; keep the two in step if
    ''' either is renamed.
    ''' </summary>
    Friend Const PROJECT_NAMESPACE As String = "OTGraphs2008"
    
    ' used for the Assembly Attribute file
    '
    ' the path and filename of the strong name key file.
    ' Note: not everything is under source control, but we need
    ' to sign the assembly so we can store it in the GAC.
    Friend Const PROJECT_ASSEMBLY_KEY As String = "X:\VB60\Dlls\Graphs.snk"

End Module
