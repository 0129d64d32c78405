' Declares how a lab session is driven: started at a date with starting capital, continued, ended,
' stepped bar by bar at a periodicity and compression, and inspected through info views and its
' broker client.
Option Strict On
Imports System.Runtime.InteropServices

<Guid("E0DAE3D3-1789-4A97-8330-D945EDA3BD7C")> _
Public Interface ILabControl
    Inherits IDisposable

    Sub StartLabSession(ByVal dStartDate As DateTime, ByVal dStartingCapital As Double)
    Sub ContinueLabSession()
    Sub EndLabSession()

    Sub AdvanceBar(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)

    Sub ShowAccountInfo()
    Sub ShowPositionInfo()
    Sub ShowOrderInfo()
    Sub ShowNotifications()

    ReadOnly Property Client() As IBrokerClient

End Interface
