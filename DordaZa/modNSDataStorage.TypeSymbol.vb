''' <summary>
''' The constructor that callers use for TypeSymbol (symbol, country, exchange, type).
''' </summary>
Partial Public Module modNSDataStorage

    Partial Public Structure TypeSymbol
        Public Sub New(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nType As AlbeTix.enuSymbolType)
            Me.sSymbol = sSymbol
            ' The name is not known here; empty, so the record writers can measure it.
            Me.sName = ""
            Me.sCountry = sCountry
            Me.sExchange = sExchange
            Me.nType = nType
        End Sub
    End Structure

End Module
