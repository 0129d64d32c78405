''' <summary>
''' Module of the load/save library that OTCore2008 imports (mdiMain_Tools_File_Edit, frmChartOptions).
''' No caller names a member of it.
''' </summary>
Public Module modLoadSave
End Module

Namespace OTXml

    ''' <summary>Module that OTCore2008 frmChartOptions imports; no caller names a member of it.</summary>
    Public Module modXml
    End Module

End Namespace
