' Declares a store of positions addressed by a five-part key: account name, symbol, country,
' exchange and symbol type. Positions are put in with AddPosition and taken out with
' RemovePosition or ClearPositions. Lookups use either the full key or an IPosition reference, and
' the per-account counts and lists filter by account name.
Option Strict On
Option Explicit On


<System.Runtime.InteropServices.Guid("1BDF9FD4-40DE-4EE8-A49B-78BD4EFCAB29")> _
Public Interface IPositionCollection

    Sub ClearPositions()
    Sub RemovePosition(ByVal oPosition As IPosition)
    Function ContainsPosition(ByVal sAccountName As String, _
            ByVal sSymbol As String, _
            ByVal sCountry As String, _
            ByVal sExchange As String, _
            ByVal nSymbolType As enuSymbolType) As Boolean

    Function IndexOfPosition(ByVal oPosition As IPosition) As Integer
    Function PositionsByAccount(ByVal sAccountName As String) As IPosition()

    Sub AddPosition(ByVal oPosition As IPosition)

    Function NumLong(ByVal sAccountName As String) As Integer
    Function NumActive(ByVal sAccountName As String) As Integer
    Function NumPending(ByVal sAccountName As String) As Integer
    ''' <summary>
    ''' The four arrays come back through ByRef and run in parallel, so element i of each describes
    ''' the same security and they must be read at the same index.
    ''' </summary>
    Function GetSymbols(ByVal sAccountName As String, ByRef asSymbols() As String, ByRef asCountries() As String, _
                        ByRef asExchanges() As String, ByRef anSymbolTypes() As enuSymbolType) As Integer

    ''' <summary>
    ''' Default property with the same five-part key as ContainsPosition, so it can be used as
    ''' oCollection(account, symbol, country, exchange, type).
    ''' </summary>
    Default Property Position(ByVal sAccountName As String, _
            ByVal sSymbol As String, _
            ByVal sCountry As String, _
            ByVal sExchange As String, _
            ByVal nSymbolType As enuSymbolType) As IPosition

    ReadOnly Property Positions() As IPosition()
    ReadOnly Property NumPositions() As Integer
    ReadOnly Property NumPositionsByAccount(ByVal sAccountName As String) As Integer
    ' Members the implementers in the tree hold (aligned with them).
    Property Item(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As IPosition
    ''' <summary>
    ''' Takes an account name, as NumPositionsByAccount does.
    ''' </summary>
    ReadOnly Property PositionCount(ByVal sAccountName As String) As Integer
End Interface
