''' <summary>
''' Module of the results store that OTVotingEngine2008 modMain imports. No caller names a member of it.
''' </summary>
Public Module modBarData
End Module
