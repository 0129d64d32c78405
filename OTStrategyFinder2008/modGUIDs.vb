''' <summary>
''' Holds the GUID strings for the assembly and for the class and interface IDs of the COM-visible
''' library class.
''' </summary>
Friend Module modGUIDs
    ' Class ID and Interface ID
    Friend Const ASSEMBLY_GUID = "6D377A0A-9251-4AED-A8F1-48A5086D2FBB"
    Friend Const CStrategyFinderLibClassId = "7C4D6172-E1AC-4063-9DD8-41FD84E9B4D8"
    Friend Const CStrategyFinderLibInterfaceId = "407E8DCE-F1A6-4734-B09E-7B67CA44C305"
End Module
