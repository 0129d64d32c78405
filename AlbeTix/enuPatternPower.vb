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
    ' Further names that callers use (added for the callers; see albetix notes).
    Low = 6
    PAT_5POINT = enuPatternPower5
    PAT_NONE = enuPatternPowerOff
    PowerDT = 9
    PowerPotentialC = 10
    _None = enuPatternPowerOff
End Enum
