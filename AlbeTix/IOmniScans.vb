Imports System.Runtime.InteropServices

''' <summary>
''' The Guid fixes this interface's COM identity, so changing it makes it a different interface to
''' COM clients.
''' </summary>
<Guid("CF5B65CA-D772-4eb6-B77C-FE93CC68A7EF")> _
Public Interface IOmniScans
    ''' <summary>
    ''' Both list SQL builders take an open DAO Database for the profile and return the query as
    ''' text, while GetPositionsAnalyzedSQL below takes no database argument.
    ''' </summary>
    Function GetStaticListsAnalyzedSQL(ByVal dbProfile As dao.Database) As String
    Function GetScanListsAnalyzedSQL(ByVal dbProfile As dao.Database) As String
    Function GetPositionsAnalyzedSQL() As String
    ''' <summary>
    ''' Besides the filter string, this reports through ByRef whether the list is static and whether
    ''' it exists.
    ''' </summary>
    Function GetListFilter(ByVal sListID As String, ByVal bAnalyzedOnly As Boolean, ByRef bStaticList As Boolean, ByRef bListExists As Boolean) As String
    ' Members the implementers in the tree hold (aligned with them).
    Sub Initialize(ByVal sProfileDatabase As String, ByVal nSymbolType As enuSymbolType, ByVal bMaintenance As Boolean)
    ''' <summary>
    ''' Terminate pairs with Initialize above, which alone receives the profile database path,
    ''' symbol type and maintenance flag.
    ''' </summary>
    Sub Terminate()
    ''' <summary>
    ''' The three Boolean flags are independent, so callers may ask for technical data, fundamental
    ''' data or both, with bSelectedOnly as a separate limit; success comes back as the Boolean
    ''' result.
    ''' </summary>
    Function UpdateLists(ByVal nSymbolType As enuSymbolType, ByVal bTechnical As Boolean, ByVal bFundamental As Boolean, ByVal bSelectedOnly As Boolean) As Boolean
    Function FieldsLastUpdated() As DateTime
    ''' <summary>
    ''' GetSubGroups, GetGroups and GetSectors each fill a pair of parallel ByRef arrays, IDs and
    ''' names, and return an Integer, so pass array variables rather than expressions.
    ''' </summary>
    Function GetSubGroups(ByRef anSubGroupIDs() As Integer, ByRef anSubGroupNames() As String) As Integer
    Function GetGroups(ByRef anGroupIDs() As Integer, ByRef anGroupNames() As String) As Integer
    Function GetSectors(ByRef anSectorIDs() As Integer, ByRef anSectorNames() As String) As Integer
    Function IsFolderAnalyzed(ByVal sFolderId As String) As Boolean
    Function IsListAnalyzed(ByVal sListId As String) As Boolean
    ReadOnly Property IsInitialized() As Boolean
    ReadOnly Property IsEntitledForOmniScans() As Boolean
    ReadOnly Property LastEntitledDate() As DateTime
    ''' <summary>
    ''' Unlike FieldsLastUpdated, the quote time is asked for per country and symbol type, as are
    ''' DatabasePath and ReleaseCacheFileMemory.
    ''' </summary>
    Function QuotesLastUpdated(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType) As DateTime
    ReadOnly Property IsInstalled() As Boolean
    ReadOnly Property IsCorrupted() As Boolean
    Function DatabasePath(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType) As String
    Function GetComponentFilter(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As String
    Function SymbolClass(ByVal sClass As String) As enuSymbolClass
    Function IsGroupSymbolClass(ByVal sClass As String) As Boolean
    Function IsGroupSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As Boolean
    Function CacheFileEndDate() As DateTime
    Sub SetCacheFileNumBars(ByVal nNumBars As Integer)
    Sub ReleaseCacheFileMemory(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType)
    Function GetInputSymbol(ByVal sStartSymbol As String, ByRef sInputSymbol As String) As Boolean
    ''' <summary>
    ''' Correlation, Beta and RelativeStrength share one signature: a child and a parent INSDP in, a
    ''' Single out.
    ''' </summary>
    Function Correlation(ByVal oChildDP As INSDP, ByVal oParentDP As INSDP) As Single
    Function Beta(ByVal oChildDP As INSDP, ByVal oParentDP As INSDP) As Single
    Function RelativeStrength(ByVal oChildDP As INSDP, ByVal oParentDP As INSDP) As Single
    ''' <summary>
    ''' The value comes back through ByRef dValue, apart from the Boolean result, and tSymbol is
    ''' also passed ByRef.
    ''' </summary>
    Function GetFieldDouble(ByRef tSymbol As tSymbol, ByVal sField As String, ByRef dValue As Double) As Boolean
    ''' <summary>
    ''' asField and asCaption come with nNumFields as an explicit count, and tSettings is ByRef so
    ''' the callee may write into the caller's structure; CloseGroupTraderSettings takes the same
    ''' structure along with bSaveSettings.
    ''' </summary>
    Function DoGroupTraderSettings(ByVal bModal As Boolean, ByRef asField() As String, ByRef asCaption() As String, ByVal nNumFields As Integer, ByRef tSettings As TypeGroupTraderSettings) As Boolean
    Sub CloseGroupTraderSettings(ByVal bSaveSettings As Boolean, ByRef tSettings As TypeGroupTraderSettings)
End Interface
