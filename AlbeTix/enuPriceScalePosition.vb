<System.Runtime.InteropServices.Guid("6F7BDC6F-594E-462C-82BD-1D0B91D41CAA")>
Public Enum enuPriceScalePosition
    ''' <summary>
    ''' Right is 0, the value an unset field holds, and Left is 1.
    ''' </summary>
    enuPriceScaleRight = 0
    enuPriceScaleLeft
    ' Further names that callers use (added for the callers; see albetix notes).
    Left = enuPriceScaleLeft
End Enum
