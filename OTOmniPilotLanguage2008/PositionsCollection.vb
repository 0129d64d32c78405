' Holds position objects in a case-insensitive sorted list, keyed by a string built from symbol
' and country, and offers lookups, a count and enumeration through members that carry Editor
' attributes. Positions enter only through the Friend Add method, so code outside this assembly
' can read the collection but not fill it. Every public member wraps its work in a Try whose Catch
' runs only when FilterNativeException returns True. It then logs and leaves the block, so the
' member returns its type's default (0, False or Nothing) instead of throwing.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Imports AlbeTix
Imports OTUtility2008


Public Class PositionsCollection : Implements IEnumerable
    <CLSCompliant(False)>
    Public Const _CATEGORY As String = "Positions Collection"
    Private Const _NAMESPACE As String = "Broker.Positions"
    ''' <summary>
    ''' Keys come from Key, so a position for "IBM" in "US" is stored under "IBM;US", and
    ''' enumeration yields the values in key order.
    ''' </summary>
    Private mcolPositions As SortedList

    Public Sub New()
        ' The case-insensitive comparer lets Contains and GetPositionObject match regardless of
        ' letter case, so "ibm;us" and "IBM;US" are one key.
        mcolPositions = New SortedList(New CaseInsensitiveComparer)
    End Sub

    Friend Sub Add(ByVal oPosition As PositionObject)
        ' SortedList.Add throws ArgumentException when the key already exists, and there is no
        ' handler here. A second position for the same symbol and country, in any letter case,
        ' reaches the caller as that exception.
        mcolPositions.Add(Key(oPosition.Symbol, oPosition.Country), oPosition)
    End Sub

    <Editor.COTLanguageFunctions(), Editor.CProperty("Count", "", "Positions Collection", "", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property Count() As Integer
        Get
            ' sERROR_PREFIX starts empty and is handed to FilterNativeException, and whatever it
            ' holds afterwards is appended to the logged stack trace under a native-exception
            ' header; the same pattern repeats in every member below.
            Dim sERROR_PREFIX As String = String.Empty

            Try
                Return mcolPositions.Count
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERROR_PREFIX)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_PREFIX, False)
            End Try
        End Get
    End Property

    <Editor.COTLanguageFunctions(), Editor.CProperty("Contains", "", "Positions Collection", "Symbol, Country", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property Contains(ByVal sSymbol As String, ByVal sCountry As String) As Boolean
        Get
            Dim sERROR_PREFIX As String = String.Empty

            Try
                ' With Nothing replaced by an empty string, a call with no symbol and country "US"
                ' looks up ";US".
                If sSymbol Is Nothing Then sSymbol = ""
                If sCountry Is Nothing Then sCountry = ""

                Return mcolPositions.ContainsKey(Key(sSymbol, sCountry))
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERROR_PREFIX)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_PREFIX, False)
            End Try
        End Get
    End Property

    <Editor.COTLanguageFunctions(), Editor.CProperty("Contains", "", "Positions Collection", "SymbolObject", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property Contains(ByVal oSymbol As SymbolObject) As Boolean
        Get
            Dim sERROR_PREFIX As String = String.Empty

            Try
                ' A missing symbol object yields False before oSymbol.Symbol would be read.
                If oSymbol Is Nothing Then
                    Return False
                End If

                Return mcolPositions.ContainsKey(Key(oSymbol.Symbol, oSymbol.Country))
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERROR_PREFIX)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_PREFIX, False)
            End Try
        End Get
    End Property

    <Editor.COTLanguageFunctions(), Editor.CProperty("GetPositionObject", "", "Positions Collection", "SymbolObject", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public Function GetPositionObject(ByVal oSymbol As SymbolObject) As PositionObject
        Dim sERROR_PREFIX As String = String.Empty

        Try
            If oSymbol Is Nothing Then
                Return Nothing
            End If

            ' SortedList's indexer returns Nothing for an absent key rather than throwing, so an
            ' unknown symbol and country gives Nothing, just as a null oSymbol does above.
            Return CType(mcolPositions.Item(Key(oSymbol.Symbol, oSymbol.Country)), PositionObject)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERROR_PREFIX)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_PREFIX, False)
        End Try
    End Function
    <Editor.COTLanguageFunctions(), Editor.CProperty("GetPositionObject", "", "Positions Collection", "Symbol, Country", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public Function GetPositionObject(ByVal sSymbol As String, ByVal sCountry As String) As PositionObject
        Dim sERROR_PREFIX As String = String.Empty

        Try
            ' There is no null guard here: VB concatenation treats Nothing as empty, so
            ' Key(Nothing, Nothing) gives ";" and the lookup returns Nothing unless something was
            ' stored under that key.
            Return CType(mcolPositions.Item(Key(sSymbol, sCountry)), PositionObject)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERROR_PREFIX)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_PREFIX, False)
        End Try
    End Function

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Dim sERROR_PREFIX As String = String.Empty

        Try
            ' Enumerates the list's Values, so callers see PositionObject items in
            ' case-insensitive key order, not insertion order; adding to the list while
            ' enumerating invalidates this enumerator.
            Return mcolPositions.Values.GetEnumerator
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERROR_PREFIX)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_PREFIX, False)
        End Try
    End Function

    ''' <summary>
    ''' Builds the one key that Add, Contains and GetPositionObject all share, for example "MSFT"
    ''' and "US" give "MSFT;US".
    ''' </summary>
    Private Function Key(ByVal sSymbol As String, ByVal sCountry As String) As String
        Return sSymbol & ";" & sCountry
    End Function
End Class
