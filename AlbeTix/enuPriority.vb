''' <summary>
''' High is 0, so an unset field reads as high priority.
''' </summary>
<System.Runtime.InteropServices.Guid("AC2F8FCB-DE4D-4357-88C8-2911149452B5")>
Public Enum enuPriority
    enuPriorityHigh = 0
    enuPriorityNormal
    enuPriorityLow
    enuPrioritySystem
End Enum
