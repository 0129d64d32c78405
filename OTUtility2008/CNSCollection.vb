Option Strict Off
Option Explicit On

''' <summary>A keyed collection kept in key order (INSCollection); Item(Integer) reaches an entry by position.</summary>
Public Class CNSCollection
    Implements INSCollection

    ''' <summary>
    ''' Uses the default comparer, so keys must be mutually comparable; entries stay sorted by key,
    ''' and a position shifts whenever a smaller key is added or removed.
    ''' </summary>
    Private ReadOnly mcolItems As New SortedList

    ''' <summary>The object to lock while enumerating or changing the collection from several threads.</summary>
    Public ReadOnly Property SyncRoot() As Object
        Get
            ' Locking this object guards only code that also locks it; the list itself is not
            ' synchronized.
            Return mcolItems.SyncRoot
        End Get
    End Property

    Public Overridable ReadOnly Property Count() As Integer Implements INSCollection.Count
        Get
            Return mcolItems.Count
        End Get
    End Property

    Public Overridable Sub Add(ByVal oKey As Object, ByVal oValue As Object) Implements INSCollection.Add
        ' Throws on a duplicate or Nothing key. Example: adding "b" then "a" leaves "a" at
        ' position 0 and "b" at 1.
        mcolItems.Add(oKey, oValue)
    End Sub

    Public Overridable Sub Clear() Implements INSCollection.Clear
        mcolItems.Clear()
    End Sub

    Public Function Contains(ByVal oValue As Object) As Boolean Implements INSCollection.Contains
        ' Searches values, not keys, one by one.
        Return mcolItems.ContainsValue(oValue)
    End Function

    ''' <summary>
    ''' An Integer argument binds to this overload, so an Integer key must be passed typed As Object
    ''' to be looked up by key.
    ''' </summary>
    Default Public Property Item(ByVal nIndex As Integer) As Object Implements INSCollection.Item
        Get
            Return mcolItems.GetByIndex(nIndex)
        End Get
        Set(ByVal value As Object)
            ' Replaces the value at an existing position; a position outside 0 to Count - 1
            ' throws.
            mcolItems.SetByIndex(nIndex, value)
        End Set
    End Property

    Default Public Property Item(ByVal oKey As Object) As Object Implements INSCollection.Item
        Get
            ' Returns Nothing for an absent key; the setter adds a missing key rather than
            ' throwing.
            Return mcolItems(oKey)
        End Get
        Set(ByVal value As Object)
            mcolItems(oKey) = value
        End Set
    End Property

    Public ReadOnly Property Key(ByVal nIndex As Integer) As Object Implements INSCollection.Key
        Get
            Return mcolItems.GetKey(nIndex)
        End Get
    End Property

    Public Sub Remove(ByVal nIndex As Integer) Implements INSCollection.Remove
        mcolItems.RemoveAt(nIndex)
    End Sub

    Public Sub Remove(ByVal oKey As Object) Implements INSCollection.Remove
        ' An absent key is ignored.
        mcolItems.Remove(oKey)
    End Sub

    Public Function IndexOfKey(ByVal oKey As Object) As Integer Implements INSCollection.IndexOfKey
        ' Returns -1 when the key is absent.
        Return mcolItems.IndexOfKey(oKey)
    End Function

    Public ReadOnly Property Values() As ICollection Implements INSCollection.Values
        Get
            ' A live view in key order, so its positions match Item(Integer) and Key.
            Return mcolItems.Values
        End Get
    End Property

    Public ReadOnly Property Keys() As ICollection Implements INSCollection.Keys
        Get
            Return mcolItems.Keys
        End Get
    End Property

End Class
