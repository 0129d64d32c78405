<System.Runtime.InteropServices.Guid("08B177F4-AE8A-459D-8B66-37C7650394ED")>
Public Enum enuService
    enuServiceQuotes = &H1
    enuServiceIntraday = &H2
    enuServiceHistorical = &H4
    ''' <summary>
    ''' enuServiceAll is &amp;HFFFF, so it also sets bits that no service here uses.
    ''' </summary>
    enuServiceAll = &HFFFF
    ' Further names that callers use (added for the callers; see albetix notes).
    RTS_DEFAULT_SERVICE = 8
End Enum
