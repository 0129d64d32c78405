Option Strict On
Option Explicit On

Imports ITradePlan = AlbeTix.ITradePlan

''''<summary>
'''' This class handles the activities required to support caching of trade plans
''''</summary>
Friend Class CTradePlanCache

    Private Const KEY_SEP As Char = ";"c

    Friend Sub New()
    End Sub

    ' WARNING: note the use of SORTED LIST - this may cause confusion if not understood!
    Private mcolCachedPlans As SortedList = New SortedList()

    Friend Function Contains( _
                             ByVal sSymbol As String, _
                             ByVal sCountry As String, _
                             ByVal sExchange As String, _
                             ByVal nSymbolType As AlbeTix.enuSymbolType) As Boolean

        Dim sKey As String

        ' Built the same way as in Add, so only plans stored through Add are found.
        sKey = CacheKey( _
                       sSymbol, _
                       sCountry, _
                       sExchange, _
                       nSymbolType)

        Return (mcolCachedPlans.Contains(sKey))

    End Function

    Friend Sub Add( _
                   ByVal sSymbol As String, _
                   ByVal sCountry As String, _
                   ByVal sExchange As String, _
                   ByVal nSymbolType As AlbeTix.enuSymbolType, _
                   ByVal oTradePlan As AlbeTix.ITradePlan)


        Dim sKey As String
        Dim bCached As Boolean

        sKey = CacheKey( _
                       sSymbol, _
                       sCountry, _
                       sExchange, _
                       nSymbolType)

        ' SortedList.Add throws on an existing key, so the check comes first. Adding a second plan
        ' under the same key is silently ignored and the first plan is kept.
        bCached = mcolCachedPlans.Contains(sKey)

        If Not bCached Then

            'NOTE sorted lists use an IComparer (e.g. StringComparer) to determine order 
            'of the keys. StringComparer is implemented to do simple compare by charcode
            'NOT case sensitive, so not sure what order will be determined by this. We 
            'are not using the order of the collection anyway (just content) so probably
            'not of any consequence.
            mcolCachedPlans.Add(sKey, oTradePlan)

        End If

    End Sub

    ''''<summary>
    '''' Remove the plan from the cache
    ''''</summary>
    Friend Sub Remove( _
                    ByVal sSymbol As String, _
                    ByVal sCountry As String, _
                    ByVal sExchange As String, _
                    ByVal nSymbolType As AlbeTix.enuSymbolType)

        Dim sKey As String
        Dim bCached As Boolean

        sKey = CacheKey( _
                       sSymbol, _
                       sCountry, _
                       sExchange, _
                       nSymbolType)

        bCached = mcolCachedPlans.Contains(sKey)

        If bCached Then
            mcolCachedPlans.Remove(sKey)
        End If

    End Sub

    ''''<summary>
    '''' Return the plan from the cache (or Nothing if not present)
    ''''</summary>
    Friend Function GetPlan( _
            ByVal sSymbol As String, _
            ByVal sCountry As String, _
            ByVal sExchange As String, _
            ByVal nSymbolType As AlbeTix.enuSymbolType) As AlbeTix.ITradePlan

        Dim sKey As String

        sKey = CacheKey(sSymbol, sCountry, sExchange, nSymbolType)

        Return GetPlan(sKey)

    End Function

    ''''<summary>
    '''' Return the plan from the cache (or Nothing if not present)
    ''''</summary>
    Friend Function GetPlan(ByVal sCacheKey As String) As AlbeTix.ITradePlan

        ' The key must be built by CacheKey, or no plan will match.
        Dim bIsCached As Boolean

        bIsCached = mcolCachedPlans.Contains(sCacheKey)

        If bIsCached Then
            Return CType(mcolCachedPlans.Item(sCacheKey), AlbeTix.ITradePlan)
        Else
            Return Nothing
        End If

    End Function

    Friend ReadOnly Property CachedPlans() As Collections.ICollection
        Get

            ' Values is a live view of the list in key order, not a copy. Adding or removing plans
            ' while enumerating it makes the enumeration fail.
            Return mcolCachedPlans.Values

        End Get
    End Property

    ''''<summary>
    '''' Generate the cache key
    ''''</summary>
    Friend Shared Function CacheKey( _
            ByVal sSymbol As String, _
            ByVal sCountry As String, _
            ByVal sExchange As String, _
            ByVal nSymbolType As AlbeTix.enuSymbolType) As String

        ' The key is the symbol, country and exchange joined by ";" and followed by the symbol
        ' type, e.g. "ABC", "US", "NYSE" give "ABC;US;NYSE;" plus the type. A Nothing part adds
        ' nothing to the key, so it matches an empty string.
        Return sSymbol & KEY_SEP & sCountry & KEY_SEP & sExchange & KEY_SEP & nSymbolType

    End Function

End Class
