' Holds order objects in a SortedList keyed by symbol and country joined with a semicolon and
' compared case-insensitively, so lookups for "abc;x" and "ABC;X" hit the same entry. Orders enter
' only through the Friend Add method. The public members count, test, fetch and enumerate them,
' each building its key through Key so that all of them agree on the format. Errors that
' modOTError.FilterNativeException accepts are logged, and the member then returns its type's
' default value: 0, False or Nothing.
Option Strict On
Option Explicit On

Imports Microsoft.VisualBasic
Imports OTUtility2008
Imports AlbeTix
Imports System
Imports System.Windows.Forms
Imports System.Collections
Imports System.Runtime.InteropServices

Public Class OrdersCollection
Implements IEnumerable

    <CLSCompliant(False)> Public Const _CATEGORY As String = "Orders Collection"
    Private Const _NAMESPACE As String = "Broker.Orders"
    ''' <summary>
    ''' Maps key strings to OrderObject instances, which the SortedList keeps in key order.
    ''' </summary>
    Private mcolOrders As SortedList

    Public Sub New()
        mcolOrders = New SortedList(New System.Collections.CaseInsensitiveComparer)
    End Sub

    ''' <summary>
    ''' SortedList.Add throws when an entry with the same key, ignoring case, already exists. A
    ''' second order for one symbol and country is therefore rejected rather than replacing the
    ''' first.
    ''' </summary>
    Friend Sub Add(ByVal oOrder As OrderObject)
        mcolOrders.Add(Key(oOrder.Symbol, oOrder.Country), oOrder)
    End Sub

    <Editor.CProperty("Count", "", "Orders Collection", "", "", "", _
           Editor.CProperty.enuLongsShorts.SHORT_TYPE, _NAMESPACE), Editor.COTLanguageFunctions()> _
    Public ReadOnly Property Count() As Integer
        Get
            Dim sTrace As String = String.Empty

            Try

                Return mcolOrders.Count()

            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sTrace)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Nothing arguments are turned into empty strings, so Contains(Nothing, "X") looks up the key
    ''' ";X".
    ''' </summary>
    <Editor.CProperty("Contains", "", "Orders Collection", "Symbol, Country", "", "", _
            Editor.CProperty.enuLongsShorts.SHORT_TYPE, _NAMESPACE), Editor.COTLanguageFunctions()> _
    Public ReadOnly Property Contains(ByVal sSymbol As String, ByVal sCountry As String) As Boolean
        Get
            Dim sTrace As String = String.Empty

            Try
                If IsNothing(sSymbol) = True Then sSymbol = ""
                If IsNothing(sCountry) = True Then sCountry = ""

                Return mcolOrders.ContainsKey(Key(sSymbol, sCountry))

            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sTrace)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' A missing SymbolObject reports False instead of throwing.
    ''' </summary>
    <Editor.CProperty("Contains", "", "Orders Collection", "Symbol", "", "", _
            Editor.CProperty.enuLongsShorts.SHORT_TYPE, _NAMESPACE), Editor.COTLanguageFunctions()> _
    Public ReadOnly Property Contains(ByVal oSymbol As SymbolObject) As Boolean
        Get
            Dim sTrace As String = String.Empty

            Try
                If IsNothing(oSymbol) = True Then
                    Return False
                Else
                    Return mcolOrders.ContainsKey(Key(oSymbol.Symbol, oSymbol.Country))
                End If

            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sTrace)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' The SortedList indexer yields Nothing for an absent key, so an unknown symbol returns
    ''' Nothing rather than raising an exception.
    ''' </summary>
    <Editor.CProperty("GetOrderObject", "", "Orders Collection", "SymbolObject", "", "", _
        Editor.CProperty.enuLongsShorts.SHORT_TYPE, _NAMESPACE), Editor.COTLanguageFunctions()> _
    Public Function GetOrderObject(ByVal oSymbol As SymbolObject) As OrderObject
        Dim sTrace As String = String.Empty

        Try
            If IsNothing(oSymbol) = True Then
                Return Nothing
            Else
                Return CType(mcolOrders(Key(oSymbol.Symbol, oSymbol.Country)), OrderObject)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Unlike Contains, this overload does not normalize its arguments. The &amp; operator in Key
    ''' treats Nothing as an empty string, though, so the same key results.
    ''' </summary>
    <Editor.CProperty("GetOrderObject", "", "Orders Collection", "Symbol, Country", "", "", _
        Editor.CProperty.enuLongsShorts.SHORT_TYPE, _NAMESPACE), Editor.COTLanguageFunctions()> _
    Public Function GetOrderObject(ByVal sSymbol As String, ByVal sCountry As String) As OrderObject
        Dim sTrace As String = String.Empty

        Try
            Return CType(mcolOrders(Key(sSymbol, sCountry)), OrderObject)

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Enumerates the OrderObject values in the sorted order of their keys. The enumerator reads
    ''' the live list, so adding an order while a caller is iterating makes the next MoveNext throw.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator _
    Implements System.Collections.IEnumerable.GetEnumerator
        Dim sTrace As String = String.Empty

        Try
            Return mcolOrders.Values.GetEnumerator

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try

    End Function

    ''' <summary>
    ''' Builds the lookup key as symbol, a semicolon, then country. Every member must build keys
    ''' this way so they match the keys stored by Add.
    ''' </summary>
    Private Function Key(ByVal sSymbol As String, _
                         ByVal sCountry As String) As String
        Return sSymbol & ";" & sCountry

    End Function

End Class
