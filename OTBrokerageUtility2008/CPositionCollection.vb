' Stores positions in a DictionaryBase hashtable and exposes them only through a private
' IPositionCollection implementation. Each entry is keyed by a string that Key builds from account
' name, symbol, country, exchange and the numeric symbol type. Adding, looking up, replacing and
' removing all go through that key. The per-account queries, PositionsByAccount and the counts
' built on it, instead scan every stored value and match the account name exactly. IndexOfPosition
' matches the identity fields ignoring case and reports a position's place in enumeration order.
Imports AlbeTix
Public Class CPositionCollection
    Inherits System.Collections.DictionaryBase
    Implements IPositionCollection

    ''' <summary>
    ''' These DictionaryBase hooks do nothing, so inserts, replacements and removals go through with
    ''' no type or value checks. OnGet returns the stored value unchanged.
    ''' </summary>
    Protected Overrides Sub OnInsert(ByVal oKey As Object, ByVal oValue As Object)
    End Sub

    Protected Overrides Sub OnSet(ByVal oKey As Object, ByVal oOldValue As Object, ByVal oNewValue As Object)
    End Sub

    Protected Overrides Sub OnRemove(ByVal oKey As Object, ByVal oValue As Object)
    End Sub

    Protected Overrides Function OnGet(ByVal oKey As Object, ByVal oCurrentValue As Object) As Object
        Return oCurrentValue
    End Function

    ''' <summary>
    ''' Dictionary.Add raises an ArgumentException when an entry with the same key is already
    ''' stored. Existing entries are replaced through Item's setter instead.
    ''' </summary>
    Private Sub AddPosition(ByVal oPosition As IPosition) Implements IPositionCollection.AddPosition
        Dim sKey As String

        sKey = Key(oPosition.AccountName, oPosition.Symbol, oPosition.Country, oPosition.Exchange, oPosition.SymbolType)
        Me.Dictionary.Add(sKey, oPosition)
    End Sub

    Private Sub ClearPositions() Implements IPositionCollection.ClearPositions
        Me.Clear()
    End Sub

    Private Function ContainsPosition(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As Boolean Implements IPositionCollection.ContainsPosition
        Dim sKey As String

        sKey = Key(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)
        ContainsPosition = Dictionary.Contains(sKey)

    End Function

    ''' <summary>
    ''' Collects matching positions in hashtable enumeration order, growing the result by one slot
    ''' per match. When nothing matches it returns a zero-length array, not Nothing.
    ''' String.CompareTo is used, so account names that differ only in case do not match.
    ''' </summary>
    Private Function PositionsByAccount(ByVal sAccountName As String) As IPosition() Implements IPositionCollection.PositionsByAccount
        Dim aoAccountPositions(-1) As IPosition
        Dim nDict As Integer
        Dim oPosition As IPosition
        Dim eDictValues As System.Collections.IEnumerator

        eDictValues = Me.Dictionary.Values.GetEnumerator
        While eDictValues.MoveNext
            oPosition = eDictValues.Current
            If oPosition.AccountName.CompareTo(sAccountName) = 0 Then
                ReDim Preserve aoAccountPositions(nDict)
                aoAccountPositions(nDict) = oPosition
                nDict = nDict + 1
            End If
        End While

        PositionsByAccount = aoAccountPositions
    End Function

    ''' <summary>
    ''' Returns the zero-based place of the first match in Dictionary.Values enumeration order, or
    ''' -1 if there is none. That order is not insertion order and can change as entries are added
    ''' or removed. StrComp with CompareMethod.Text ignores case here, unlike the key-based lookups.
    ''' </summary>
    Private Function IndexOfPosition(ByVal oOpenPosition As IPosition) As Integer Implements IPositionCollection.IndexOfPosition
        Dim lIndex As Integer
        Dim oIPosition As IPosition
        Dim eValues As System.Collections.IEnumerator

        eValues = Me.Dictionary.Values.GetEnumerator()
        While eValues.MoveNext

            oIPosition = eValues.Current
            If StrComp(oIPosition.AccountName, oOpenPosition.AccountName, CompareMethod.Text) = 0 And
                StrComp(oIPosition.Symbol, oOpenPosition.Symbol, CompareMethod.Text) = 0 And
                StrComp(oIPosition.Country, oOpenPosition.Country, CompareMethod.Text) = 0 And
                StrComp(oIPosition.Exchange, oOpenPosition.Exchange, CompareMethod.Text) = 0 And
                oIPosition.SymbolType.CompareTo(oOpenPosition.SymbolType) = 0 Then
                IndexOfPosition = lIndex
                Exit Function
            End If
            lIndex = lIndex + 1
        End While

        Return -1
    End Function

    ''' <summary>
    ''' Removing a position whose key is not stored does nothing.
    ''' </summary>
    Private Sub RemovePosition(ByVal oPosition As IPosition) Implements IPositionCollection.RemovePosition
        Dim sKey As String

        sKey = Key(oPosition.AccountName, oPosition.Symbol, oPosition.Country, oPosition.Exchange, oPosition.SymbolType)
        If Dictionary.Contains(sKey) Then
            Dictionary.Remove(sKey)
        End If
    End Sub

    ''' <summary>
    ''' Counts the account's positions with CloseableQuantity above zero; negative quantities are
    ''' left out here.
    ''' </summary>
    Private Function NumLong(ByVal sAccountName As String) As Integer Implements IPositionCollection.NumLong
        Dim oPosition As IPosition

        For Each oPosition In PositionsByAccount(sAccountName)
            If oPosition.CloseableQuantity > 0 Then
                NumLong = NumLong + 1
            End If
        Next
    End Function

    ''' <summary>
    ''' Counts positions with any nonzero CloseableQuantity, whether positive or negative.
    ''' </summary>
    Private Function NumActive(ByVal sAccountName As String) As Integer Implements IPositionCollection.NumActive
        Dim oPosition As IPosition

        For Each oPosition In PositionsByAccount(sAccountName)
            If oPosition.CloseableQuantity <> 0 Then
                NumActive = NumActive + 1
            End If
        Next
    End Function

    ''' <summary>
    ''' Counts positions that have nothing closeable but some pending buy or sell quantity. For
    ''' example, CloseableQuantity 0 with PendingBuyQuantity 50 is counted, while CloseableQuantity
    ''' 10 with pending orders is not.
    ''' </summary>
    Private Function NumPending(ByVal sAccountName As String) As Integer Implements IPositionCollection.NumPending
        Dim oPosition As IPosition

        For Each oPosition In PositionsByAccount(sAccountName)
            If oPosition.CloseableQuantity = 0 And (oPosition.PendingBuyQuantity <> 0 Or oPosition.PendingSellQuantity <> 0) Then
                NumPending = NumPending + 1
            End If
        Next
    End Function

    ''' <summary>
    ''' Fills four parallel arrays, so index i in each describes the same position, and returns how
    ''' many positions were written. The arrays are resized only when the account has at least one
    ''' position. With none, they keep whatever the caller passed in and the result is 0.
    ''' </summary>
    Private Function GetSymbols(ByVal sAccountName As String, ByRef asSymbols() As String, ByRef asCountries() As String, ByRef asExchanges() As String, ByRef anSymbolTypes() As enuSymbolType) As Integer Implements IPositionCollection.GetSymbols
        Dim nSym As Integer
        Dim oPosition As IPosition

        For Each oPosition In PositionsByAccount(sAccountName)
            ReDim Preserve asSymbols(nSym)
            ReDim Preserve asCountries(nSym)
            ReDim Preserve asExchanges(nSym)
            ReDim Preserve anSymbolTypes(nSym)
            asSymbols(nSym) = oPosition.Symbol
            asCountries(nSym) = oPosition.Country
            asExchanges(nSym) = oPosition.Exchange
            anSymbolTypes(nSym) = oPosition.SymbolType
            nSym = nSym + 1
        Next

        GetSymbols = nSym
    End Function

    ''' <summary>
    ''' The getter returns Nothing for a key that is not stored. The setter replaces only an
    ''' existing entry and ignores an unknown key, so new positions must be added with AddPosition.
    ''' </summary>
    Private Property Item(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As IPosition Implements IPositionCollection.Item, IPositionCollection.Position
        Get
            Dim sKey As String

            sKey = Key(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)
            If Dictionary.Contains(sKey) Then
                Item = Dictionary.Item(sKey)
            Else
                Item = Nothing
            End If
        End Get
        Set(ByVal lValue As IPosition)
            Dim sKey As String

            sKey = Key(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)
            If Dictionary.Contains(sKey) Then
                Dictionary.Item(sKey) = lValue
            End If
        End Set
    End Property

    Private ReadOnly Property Positions() As IPosition() Implements IPositionCollection.Positions
        Get
            Dim aoPositions() As IPosition

            ' Holding the dictionary's lock keeps the count used for sizing consistent with the
            ' CopyTo against other code that locks the same object. ReDim to Count - 1 gives
            ' exactly Count slots, so an empty collection yields a zero-length array.
            SyncLock Me.Dictionary
                ReDim aoPositions(Dictionary.Count - 1)
                Dictionary.Values.CopyTo(aoPositions, 0)
            End SyncLock

            Positions = aoPositions
        End Get
    End Property

    Private ReadOnly Property NumPositions() As Integer Implements IPositionCollection.NumPositions
        Get
            NumPositions = Count
        End Get
    End Property

    Private ReadOnly Property PositionCount(ByVal sAccountName As String) As Integer Implements IPositionCollection.PositionCount, IPositionCollection.NumPositionsByAccount
        Get
            Dim aPositions() As IPosition

            aPositions = PositionsByAccount(sAccountName)
            If aPositions IsNot Nothing Then
                PositionCount = aPositions.Length
            End If
        End Get
    End Property

    ''' <summary>
    ''' For example, account "ACC", symbol "XYZ", country "US", exchange "EX" and a symbol type with
    ''' integer value 2 produce "ACC-XYZ-US-EX-2". Hashtable string keys match by ordinal equality,
    ''' so the key is case-sensitive.
    ''' </summary>
    Private Function Key(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As String
        Return sAccountName & "-" & sSymbol & "-" & sCountry & "-" & sExchange & "-" & CType(nSymbolType, Integer)
    End Function
End Class
