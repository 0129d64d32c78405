''' <summary>
''' Library object of the neural network solver; OTVotingEngine2008 keeps one in goNeuralNetworkLib. No
''' caller uses a member of it.
''' </summary>
<ComClass()> _
Public Class CNeuralNetworkLib
End Class
