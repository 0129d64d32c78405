Imports AlbeTix

Partial Public Class CTechnicalScans

    ''' <summary>
    ''' The technical scans of one symbol type (modDataGlobal creates one per initialized type).
    ''' </summary>
    Public Sub New(ByVal nSymbolType As enuSymbolType)
        mnSymbolType = nSymbolType
    End Sub

End Class
