''' <summary>
''' Palette slot indices numbered 0 to 30 in declaration order, forming a contiguous zero-based run
''' of 31 slots from enuPalPrice to enuPalSysBlue.
''' </summary>
<System.Runtime.InteropServices.Guid("6408F8AB-2016-4A3B-BC72-8B2839C53DB2")>
Public Enum enuPCDPalette
    enuPalPrice = 0
    enuPalVolume
    enuPalScale
    enuPalScaleText
    enuPalBackground
    enuPalGridlines
    enuPalAsstlines
    enuPalAsstbuytag
    enuPalAsstselltag
    enuPalOverlayplot
    enuPalSysplot1
    enuPalSysplot2
    enuPalSysplot3
    enuPalSysplot4
    enuPalSysplot5
    enuPalBorder
    enuPalSigLong
    enuPalSigShort
    enuPalSigExit
    enuPalSidTxt
    enuPalSidTxtSel
    enuPalPcdMarkBT
    enuPalGraphText
    enuPalGraphLine
    enuPalGraphAlert
    enuPalGraphEights
    enuPalSysGenEntry
    enuPalSysGenExit
    enuPalSysConfirmEntry
    enuPalSysConfirmExit
    enuPalSysBlue
    ' Further names that callers use (added for the callers; see albetix notes).
    ePPCDPAL_AXISLINES = 31
    ePPCDPAL_BAR = 32
    ePPCDPAL_CANDLE = 33
    ePPCDPAL_DOTSINGLE = 34
    ePPCDPAL_FILL = 35
    ePPCDPAL_GRIDLINES = 36
    ePPCDPAL_LINE1 = 37
    ePPCDPAL_LINE2 = 38
    ePPCDPAL_TEXT = 39
End Enum
