''' <summary>
''' Module of the results store that OTVotingEngine2008 imports (CStrategyManager). The helpers it used
''' (SQLFixup and the DAO helpers) live in OTUtility2008.modDBUtils, where their callers reach them.
''' </summary>
Public Module modFunctions
End Module
