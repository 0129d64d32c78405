' Declares a list of past positions addressed by integer index as well as by reference.
' AddPosition returns an Integer, and RemovePositionAt and the default property take an index.
Option Strict On
Option Explicit On


<System.Runtime.InteropServices.Guid("A391407A-6929-4C81-9689-66D531BD64FB")> _
Public Interface IPositionHistoryList

    Sub ClearPositions()
    Function AddPosition(ByVal oHistPosition As IPosition) As Integer
    Sub RemovePosition(ByVal oHistPosition As IPosition)
    Sub RemovePositionAt(ByVal nIndex As Integer)
    Function IndexOfPosition(ByVal oHistPosition As IPosition) As Integer
    Function PositionsByAccount(ByVal sAccountName As String) As IPosition()

    ''' <summary>
    ''' Keyed by integer index, unlike IPositionCollection, which uses the five-part security key.
    ''' </summary>
    Default Property Position(ByVal nIndex As Integer) As IPosition
    ReadOnly Property Positions() As IPosition()
    ReadOnly Property NumPositions() As Integer
    ' Members the implementers in the tree hold (aligned with them).
    Property Item(ByVal nIndex As Integer) As IPosition
End Interface
