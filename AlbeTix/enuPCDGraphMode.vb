''' <summary>
''' Drawing-tool modes numbered 0 to 15, from enuGraphModeNone through enuGraphModeFulcrum, with 0
''' serving as the plain pointer that enuPointerMode aliases.
''' </summary>
<System.Runtime.InteropServices.Guid("349F27FC-2B77-45A8-A78C-744539E92882")>
Public Enum enuPCDGraphMode
    enuGraphModeNone = 0
    enuGraphModeLine
    enuGraphModeSupport
    enuGraphModeSegment
    enuGraphModeRay
    enuGraphModeText
    enuGraphModeAlert
    enuGraphModeEights
    enuGraphModeLongSignal
    enuGraphModeReinforcingLongSignal
    enuGraphModeShortSignal
    enuGraphModeReinforcingShortSignal
    enuGraphModeFibonacciRetracement
    enuGraphModeRewardRisk
    enuGraphModeDelete
    enuGraphModeFulcrum
    ' Further names that callers use (added for the callers; see albetix notes).
    enuPCDModeDaily = 16
    enuPointerMode = enuGraphModeNone
    enuTrendlineDelete = enuGraphModeDelete
    ' Names OTCore2008 uses.
    enuLineMode = enuGraphModeLine
    enuRayMode = enuGraphModeRay
    enuSegmentMode = enuGraphModeSegment
    enuTextLabelMode = enuGraphModeText
    enuFibonacciRetracementMode = enuGraphModeFibonacciRetracement
    ''' <summary>
    ''' The shapes from enuRectangleMode on have their own values 20 to 29 rather than aliasing the
    ''' 0 to 15 modes, so they share no number with an earlier tool.
    ''' </summary>
    enuRectangleMode = 20
    enuPolygonMode = 21
    enuTrendchannelMode = 22
    enuEllipseMode = 23
    enuFibonacciProjectionsMode = 24
    enuFibonacciExtensionsMode = 25
    enuFibonacciFanMode = 26
    enuGannFanMode = 27
    enuAndrewsPitchforkMode = 28
    enuZoomInMode = 29
End Enum
