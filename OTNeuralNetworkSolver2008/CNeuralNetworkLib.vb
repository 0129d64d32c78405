''' <summary>
''' Library object of the neural network solver; 001 keeps one in goNeuralNetworkLib. No
''' caller uses a member of it.
''' </summary>
<ComClass()> _
Public Class CNeuralNetworkLib
End Class
