''' <summary>
''' Single-bit modifier flags that combine with Or, so Shift plus Ctrl is 3.
''' </summary>
<System.Runtime.InteropServices.Guid("8C33BCF3-0255-4B26-B42D-9416F3854CB5")>
Public Enum enuKeyMasks
    enuShiftMask = &H1
    enuCtrlMask = &H2
    enuAltMask = &H4
End Enum
