Namespace FileService
    ' OTVBA2008 imports Editor.FileService; nothing in it is called. The namespace holds this marker so
    ' that the import names something.
    Friend Module modFileService
    End Module
End Namespace
