''' <summary>
''' Holds nothing itself: callers create it to reach this assembly's embedded resources (the
''' drag cursor, the long and short icons).
''' </summary>
Public Class VotingEngineResource
End Class

''' <summary>
''' OTVotingEngine2008 CStrategyManager imports this module; its constants stand in AlbeTix.modVotingEngineConstants.
''' </summary>
Public Module modVotingEngineConstants
End Module
