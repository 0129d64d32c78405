''' <summary>
''' Indicator categories numbered 0 to 8 with no gaps; 0 is the unknown category, so a
''' zero-initialized field reads as unknown.
''' </summary>
<System.Runtime.InteropServices.Guid("23390217-570D-4B1F-8012-76F251EAECC8")>
Public Enum enuIndicatorType
    enuIndicatorTypeUnknown = 0
    enuIndicatorTypePriceBased = 1
    enuIndicatorTypePriceEnvelope = 2
    enuIndicatorTypeZeroBased = 3
    enuIndicatorTypeOscillator = 4
    enuIndicatorTypeLevel = 5
    enuIndicatorTypeAccumulation = 6
    enuIndicatorTypeCustomFilter = 7
    enuIndicatorTypeVolumeBased = 8
End Enum
