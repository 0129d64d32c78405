''' <summary>Constants of the stops library (001's CStrategyManager imports this module; it uses none yet).</summary>
Public Module modStopConstants
End Module
