<System.Runtime.InteropServices.Guid("E7969702-A5D0-4F88-9088-9C04B1A20832")>
Public Enum enuMousePointers
    ''' <summary>
    ''' Members are listed alphabetically, not by value, so every value must stay explicit. Together
    ''' they cover 0 to 15, plus 99.
    ''' </summary>
    enuArrow = 1
    enuArrowHourGlass = 13
    enuArrowQuestion = 14
    enuCrossHair = 2
    enuCustom = 99
    enuDefault = 0
    enuHourGlass = 11
    enuIBeam = 3
    enuIconPointer = 4
    enuNoDrop = 12
    enuSizeAll = 15
    enuSizeNESW = 6
    enuSizeNS = 7
    enuSizeNWSE = 8
    enuSizePointer = 5
    enuSizeWE = 9
    enuUpArrow = 10
    ' Further names that callers use (added for the callers; see albetix notes).
    HourGlass = enuHourGlass
    omCopy = 100
    omCustom = enuCustom
    omDefault = enuDefault
End Enum
