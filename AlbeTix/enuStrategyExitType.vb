''' <summary>
''' Exit kinds numbered 0 to 2, with enuAny as the zero default.
''' </summary>
<System.Runtime.InteropServices.Guid("E482F88E-6F04-4065-874B-7434B6948C8C")>
Public Enum enuStrategyExitType
    enuAny = 0
    enuMechanical
    enuNextPivotPoint
End Enum
