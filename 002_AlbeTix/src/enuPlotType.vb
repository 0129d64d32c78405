<System.Runtime.InteropServices.Guid("436CF65E-4961-40E8-985D-BE3180AD5447")>
Public Enum enuPlotType
    enuPlotTypeNone = 0
    enuPlotTypeSystem
    enuPlotTypeIndicator
    enuPlotTypeFilter
    enuPlotTypeStops
    enuPlotTypePatterns
    enuPlotTypeTradePlans
    enuPlotTypeMeasurement
    ''' <summary>
    ''' enuNumPlotTypes is 8, the count of the types above it. It only stays the count while it
    ''' remains last.
    ''' </summary>
    enuNumPlotTypes
End Enum
