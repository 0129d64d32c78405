''' <summary>Constants of the stops library (OTVotingEngine2008's CStrategyManager imports this module; it uses none yet).</summary>
Public Module modStopConstants
End Module
