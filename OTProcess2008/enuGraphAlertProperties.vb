''' <summary>
''' Properties of a chart graph that carries an alert (OTCore2008 CChart's alert menu reads and sets them
''' through IOTGraph.GetProperties/SetProperties). Numbered above the general graph properties so
''' that a graph which does not carry alerts answers none of them.
''' </summary>
Public Enum enuGraphAlertProperties
    enuChartAlertSet = 1000
    enuChartAlertAddModfificationTime = 1001
    enuChartAlertDeleteModificationTime = 1002
    enuChartAlertMouseHorizon = 1003
    enuChartAlertBreakSlope = 1004
End Enum
