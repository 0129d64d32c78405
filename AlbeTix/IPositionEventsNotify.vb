' Declares a listener told of additions, removals and updates to positions and to history
' positions, each call passing the affected IPosition, with Name identifying the listener.
Option Strict On
Option Explicit On

<System.Runtime.InteropServices.Guid("FDB598C9-77C5-40C5-98D3-39A1143A730B")> _
Public Interface IPositionEventsNotify
    Sub PositionAdded(ByVal oPosition As IPosition)
    Sub PositionRemoved(ByVal oPosition As IPosition)
    Sub PositionUpdated(ByVal oPosition As IPosition)

    Sub PositionHistoryAdded(ByVal oPosition As IPosition)
    Sub PositionHistoryRemoved(ByVal oPosition As IPosition)
    Sub PositionHistoryUpdated(ByVal oPosition As IPosition)

    ReadOnly Property Name() As String
End Interface
