<System.Runtime.InteropServices.Guid("E21584EF-BBC7-4FF5-BD10-FBCBD965B983")>
Public Enum enuMouseButtons
    ''' <summary>
    ''' One bit per button, so one value can hold several buttons. Left plus right gives 3.
    ''' </summary>
    enuLeftButton = &H1
    enuRightButton = &H2
    enuMiddleButton = &H4
    ' Further names that callers use (added for the callers; see albetix notes).
    enuLeft = enuLeftButton
    enuLeftButtonMask = enuLeftButton
    leftButton = enuLeftButton
    mbRightButton = enuRightButton
    rightButton = enuRightButton
End Enum
