' Declares a keyed collection reachable both by position and by key, with a count, add, clear,
' removal, key lookup, and key and value views.
Option Strict On
Imports System.Runtime.InteropServices

<Guid("7E3EF600-AC84-46D5-9588-A254F1DA176D")> _
Public Interface INSCollection

    ReadOnly Property Count() As Integer

    Sub Add(ByVal oKey As Object, ByVal oValue As Object)
    Sub Clear()
    ''' <summary>
    ''' Contains takes a value, not a key; IndexOfKey is the key-side lookup and returns an Integer
    ''' position.
    ''' </summary>
    Function Contains(ByVal oValue As Object) As Boolean

    ''' <summary>
    ''' Item and Remove are overloaded on Integer and Object; an Integer argument binds to the index
    ''' overload, so an Integer key has to be passed typed as Object to reach the key overload.
    ''' </summary>
    Default Property Item(ByVal nIndex As Integer) As Object
    Default Property Item(ByVal oKey As Object) As Object

    ReadOnly Property Key(ByVal nIndex As Integer) As Object

    Sub Remove(ByVal nIndex As Integer)
    Sub Remove(ByVal oKey As Object)

    Function IndexOfKey(ByVal oKey As Object) As Integer

    ReadOnly Property Values() As System.Collections.ICollection
    ReadOnly Property Keys() As System.Collections.ICollection

End Interface
