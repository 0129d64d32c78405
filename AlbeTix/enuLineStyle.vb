<System.Runtime.InteropServices.Guid("ACA4B070-712C-40F5-8101-2D544198EDA8")>
Public Enum enuLineStyle
    ''' <summary>
    ''' Solid is 0, the value an unset field holds. Explicit values run up to 4.
    ''' </summary>
    enuLineStyleSolid = 0
    enuLineStyleDash = 1
    enuLineStyleDot = 2
    enuLineStyleDashDot = 3
    enuLineStyleDashDotDot = 4
    ' Further names that callers use (added for the callers; see albetix notes).
    Solid = enuLineStyleSolid
    eSolid = enuLineStyleSolid
    enuStyleSolid = enuLineStyleSolid
End Enum
