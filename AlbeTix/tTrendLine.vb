''' <summary>
''' Holds one trend line's Single slope and intercept with five Short markers; a default instance is
''' all zeros.
''' </summary>
<System.Runtime.InteropServices.Guid("E078B30B-2076-4B2F-AFF4-D75C7FA0815B")> _
Public Structure tTrendLine
    Public fSlope As Single
    Public fIntercept As Single
    Public nStart As Short
    Public nBroken As Short
    Public nStop As Short
    Public nStopValid As Short
    Public nValid As Short
End Structure
