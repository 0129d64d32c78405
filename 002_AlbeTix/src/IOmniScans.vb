Imports System.Runtime.InteropServices

<Guid("CF5B65CA-D772-4eb6-B77C-FE93CC68A7EF")> _
Public Interface IOmniScans
    Function GetStaticListsAnalyzedSQL(ByVal dbProfile As dao.Database) As String
    Function GetScanListsAnalyzedSQL(ByVal dbProfile As dao.Database) As String
    Function GetPositionsAnalyzedSQL() As String
    ''' <summary>
    ''' Besides the filter string, this reports through ByRef whether the list is static and whether
    ''' it exists.
    ''' </summary>
    Function GetListFilter(ByVal sListID As String, ByVal bAnalyzedOnly As Boolean, ByRef bStaticList As Boolean, ByRef bListExists As Boolean) As String
End Interface
