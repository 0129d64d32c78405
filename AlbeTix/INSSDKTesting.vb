' Three test entry points each take a ProgID string and return a Boolean. StatusObject is
' write-only, so a caller can supply an IOTProcessStatus but cannot read it back here.
Option Strict On
Option Explicit On
<System.Runtime.InteropServices.Guid("BEE4F800-EA45-4634-8D8A-798DE61BA0B9")> _
Public Interface INSSDKTesting
    Function TestIndicator(ByVal sProgID As String) As Boolean
    Function TestStop(ByVal sProgID As String) As Boolean
    Function TestSystem(ByVal sProgID As String) As Boolean

    WriteOnly Property StatusObject() As IOTProcessStatus
End Interface
