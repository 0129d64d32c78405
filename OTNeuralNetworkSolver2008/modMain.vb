''' <summary>
''' Holds project name and key-file constants, visible as Friend values throughout this assembly.
''' </summary>
Module modMain

Friend Const PROJECT_NAME As String = "Neural Network Solver"
Friend Const PROJECT_NAME_SHORT As String = "NeuralNetworkSolver"
Friend Const PROJECT_NAMESPACE As String = "OTNeuralNetworkSolver2008"
''' <summary>
''' Absolute path to a .snk strong-name key file, fixed to one drive.
''' </summary>
Friend Const PROJECT_ASSEMBLY_KEY As String = "X:\VB60\Dlls\NeuralNetworkSolver.snk"

End Module
