''' <summary>
''' One trained pair of networks of a dynamic (per date step) or clustering (per individual)
''' score block, with the period its samples were collected over and the end of its use.
''' </summary>
<Serializable()> _
Public Class CDynamicClusterNetwork

    Public LongNeuralNetwork As CNeuralNetwork
    Public ShortNeuralNetwork As CNeuralNetwork
    Public Individual As Integer
    Public Symbol As String
    Public TrainedLong As Boolean
    Public TrainedShort As Boolean
    Public StartDataCollection As Date
    Public EndDataCollection As Date
    Public EndAnalysis As Date

End Class
