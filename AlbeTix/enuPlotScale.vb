''' <summary>
''' Scale kinds 0 to 2, with custom as the zero default.
''' </summary>
<System.Runtime.InteropServices.Guid("6ED5EC39-A811-4C09-826B-873F26EC0DA4")>
Public Enum enuPlotScale
    enuPlotScaleCustom = 0
    enuPlotScalePrice
    enuPlotScaleVolume
End Enum
