<System.Runtime.InteropServices.Guid("65A2A9B0-A9CC-4216-803C-A86778626A66")>
Public Enum enuPatternPower
    ''' <summary>
    ''' Power1 to Power5 equal 1 to 5. The toolbar-defined setting, -1, lies outside that range.
    ''' </summary>
    enuPatternPowerToolbarDefined = -1
    enuPatternPowerOff = 0
    enuPatternPower1
    enuPatternPower2
    enuPatternPower3
    enuPatternPower4
    enuPatternPower5
End Enum
