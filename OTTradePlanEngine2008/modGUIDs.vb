''' <summary>
''' Holds this assembly's GUID as a string constant for project-wide use.
''' </summary>
Friend Module modGUIDs
    Friend Const ASSEMBLY_GUID As String = "BB6C854C-8B30-4CEF-85BE-5CBB1C30BB71"
End Module
