<System.Runtime.InteropServices.Guid("AC483015-9B23-4FD7-A618-1753C8887A0C")>
Public Enum enuRTStartup
    ''' <summary>
    ''' enuAlways is 0, enuRTProfile 1 and enuManual 2.
    ''' </summary>
    enuAlways = 0
    enuRTProfile
    enuManual
    ' Further names that callers use (added for the callers; see albetix notes).
    StartupRTFromMenu = enuManual
End Enum
