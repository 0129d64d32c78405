''' <summary>
''' Values run from -9999 to -9995, far from the positive enuFulcrumProp IDs.
''' </summary>
<System.Runtime.InteropServices.Guid("AF37BA11-FD6D-401E-8580-1A673D91FD0F")>
Public Enum enuGraphProp
    enuGraphPropChartZone = -9999
    enuGraphPropDataPeriod = -9998
    enuGraphPropDataCompression = -9997
    enuGraphType = -9996
    enuGraphActive = -9995
    ' Names of the portfolio-simulation graphs (callers' enuGraphProperties).
    enuMapPeriodicity = enuGraphPropDataPeriod
    enuMapCompression = enuGraphPropDataCompression
    enuCAT1 = -9994
    ' Further names that callers use (added for the callers; see albetix notes).
    ChartZone = enuGraphPropChartZone
End Enum
