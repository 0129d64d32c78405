Partial Public Class CBlockClassicARM2R2Voting

    Public Sub New()
        moVote = New CBlockVoting
        moARM2R2 = New CBlockARM2R2
        ' Runs only after both children exist, because it casts and reads both.
        SynchronizeVoteProperties()
    End Sub

End Class
