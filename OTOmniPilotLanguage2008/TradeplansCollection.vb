' Holds trade plan objects keyed by a symbol and country pair, and exposes counting, membership
' tests, lookup and enumeration through attributed members. Add stores each plan under a composite
' key built by Key, and every lookup rebuilds that same key so the case-insensitive sorted list
' can match it. Each public member runs inside a Try whose filter calls FilterNativeException,
' which fills sNativeStack before the handler logs it. When the filter returns False, the
' exception propagates to the caller.
Imports System.Runtime.InteropServices
Imports Editor
Imports AlbeTix
Public Class TradeplansCollection
    Implements System.Collections.IEnumerable

    Const _NAMESPACE = "Broker.Tradeplans"

    <CLSCompliant(False)> Public Const _CATEGORY As String = "Tradeplans Collection"

    ''' <summary>
    ''' Keys are "symbol;country" strings and values are TradeplanObject instances, kept sorted by
    ''' key.
    ''' </summary>
    Private mcolTradeplans As SortedList


    Public Sub New()
        MyBase.New()

        ' With this comparer, "msft;us" and "MSFT;US" count as the same key for Add, ContainsKey
        ' and the indexer.
        Dim Comparer1 As New CaseInsensitiveComparer()

        mcolTradeplans = New SortedList(Comparer1)
    End Sub

    Friend Sub Add(ByVal oTradeplan As TradeplanObject)
        ' SortedList.Add throws ArgumentException when a plan with the same symbol and country
        ' already exists, even if only the letter case differs. Because Add is Friend, only code
        ' in this assembly can fill the collection.
        mcolTradeplans.Add(Key(oTradeplan.Symbol, oTradeplan.Country), oTradeplan)
    End Sub


    <COTLanguageFunctions()> _
        <CProperty( _
        "Count", "", _
        _CATEGORY, "", "", "", CProperty.enuLongsShorts.ALL, _
        _NAMESPACE)> _
        Public ReadOnly Property Count() As System.Int32
        Get
            Const sPROCEDURE As String = "Count"
            Dim sNativeStack As String = String.Empty

            Try
                Return mcolTradeplans.Count

            Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeStack) = True
                ' If the filter accepts the exception, the getter ends without a Return after
                ' logging, so Count yields 0.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sNativeStack, False)
            End Try
        End Get
    End Property

    <COTLanguageFunctions()> _
        <CProperty( _
        "Contains", "", _
        _CATEGORY, "Symbol, Country", "", "", CProperty.enuLongsShorts.ALL, _
        _NAMESPACE)> _
        Public Overloads ReadOnly Property Contains(ByVal sSymbol As String, ByVal sCountry As String) As Boolean
        Get
            Const sPROCEDURE As String = "Contains"
            Dim sNativeStack As String = String.Empty

            Try
                ' Nothing is turned into an empty string. For example, (Nothing, "US") looks up
                ' the key ";US".
                If sSymbol Is Nothing Then sSymbol = ""
                If sCountry Is Nothing Then sCountry = ""

                Return mcolTradeplans.ContainsKey(Key(sSymbol, sCountry))

            Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeStack) = True
                ' After logging, the getter falls through and yields False.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sNativeStack, False)
            End Try
        End Get
    End Property

    <COTLanguageFunctions()> _
        <CProperty( _
        "Contains", "", _
        _CATEGORY, "SymbolObject", "", "", CProperty.enuLongsShorts.ALL, _
        _NAMESPACE)> _
        Public Overloads ReadOnly Property Contains(ByVal oSymbol As SymbolObject) As Boolean
        Get
            Const sPROCEDURE As String = "Contains"
            Dim sNativeStack As String = String.Empty

            Try
                ' A missing symbol object reports False instead of dereferencing Nothing.
                If oSymbol Is Nothing Then
                    Return False
                End If

                Return mcolTradeplans.ContainsKey(Key(oSymbol.Symbol, oSymbol.Country))

            Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeStack) = True
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sNativeStack, False)
            End Try
        End Get
    End Property

    <COTLanguageFunctions()> _
        <CProperty( _
        "GetTradeplanObject", "", _
        _CATEGORY, "SymbolObject", "", "", CProperty.enuLongsShorts.ALL, _
        _NAMESPACE)> _
        Public Overloads Function GetTradeplanObject(ByVal oSymbol As SymbolObject) As TradeplanObject
        Const sPROCEDURE As String = "GetTradeplanObject"

        Dim sNativeStack As String = String.Empty

        Try
            If oSymbol Is Nothing Then
                Return Nothing
            End If

            ' The SortedList indexer returns Nothing for an absent key, so a symbol without a plan
            ' yields Nothing rather than an exception.
            Return CType(mcolTradeplans(Key(oSymbol.Symbol, oSymbol.Country)), TradeplanObject)
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeStack) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sNativeStack, False)
        End Try
    End Function

    <CProperty( _
        "GetTradeplanObject", "", _
        _CATEGORY, "Symbol, Country", "", "", CProperty.enuLongsShorts.ALL, _
        _NAMESPACE)> _
    <COTLanguageFunctions()> _
    Public Overloads Function GetTradeplanObject(ByVal sSymbol As String, ByVal sCountry As String) As TradeplanObject
        Const sPROCEDURE As String = "GetTradeplanObject"

        Dim sNativeStack As String = String.Empty

        Try
            ' This overload has no null check. The & operator in Key treats Nothing as an empty
            ' string, so Key(Nothing, "US") gives ";US".
            Return CType(mcolTradeplans(Key(sSymbol, sCountry)), TradeplanObject)
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeStack) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sNativeStack, False)
        End Try
    End Function

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Const sPROCEDURE As String = "GetEnumerator"
        Dim sNativeStack As String = String.Empty

        Try
            ' Only the stored plans are enumerated, in sorted key order. Adding a plan during
            ' enumeration makes the enumerator throw InvalidOperationException on its next
            ' MoveNext.
            Return mcolTradeplans.Values.GetEnumerator()

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeStack) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sNativeStack, False)
        End Try
    End Function

    Private Function Key(ByVal sSymbol As String, ByVal sCountry As String) As String
        ' For example, Key("IBM", "US") returns "IBM;US". Add and all the lookups depend on this
        ' exact format.
        Return sSymbol & ";" & sCountry
    End Function
End Class
