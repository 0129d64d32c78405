''' <summary>
''' Price fields 1 to 6; -1 marks invalid and 0 names no field.
''' </summary>
<System.Runtime.InteropServices.Guid("D43C481C-42AE-4a4f-B360-4D924E3346A5")>
Public Enum enuPrice
    enuInvalid = -1
    enuOpen = 1
    enuHigh
    enuLow
    enuClose
    enuVolume
    enuOpenInterest
End Enum
