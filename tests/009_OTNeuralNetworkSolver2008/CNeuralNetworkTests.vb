Imports Xunit
Imports OTNeuralNetworkSolver2008

''' <summary>The score block's network: rescale, train, run, and keep what it learned when serialized.</summary>
Public Class CNeuralNetworkTests

    <Fact>
    Public Sub LearnsLinearlySeparableSetAndSurvivesSerialization()
        Dim oNN As New CNeuralNetwork With {.Inputs = 2, .Epochs = 2000, .Precision = 0, .SamplesOutOfRange = 0}
        Dim afX(39, 1) As Single, afY(39) As Single, oRnd As New Random(3)
        For i As Integer = 0 To 39
            afX(i, 0) = CSng(oRnd.NextDouble * 10) : afX(i, 1) = CSng(oRnd.NextDouble * 10)
            afY(i) = If(afX(i, 0) + afX(i, 1) > 10, 100, 0)
        Next
        oNN.RescaleDataSet(2, afX, afY, afX, afY, 39, Nothing, True)
        oNN.Train(afX, afY, 39)

        Dim oStream As New IO.MemoryStream, oFormatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
        oFormatter.Serialize(oStream, oNN)
        oStream.Position = 0
        Dim oCopy As CNeuralNetwork = DirectCast(oFormatter.Deserialize(oStream), CNeuralNetwork)
        For i As Integer = 0 To 39
            Dim fOut As Single = oCopy.RunNetwork(New Single() {afX(i, 0), afX(i, 1)})
            Assert.True((fOut > 0.5) = (afY(i) > 0.5), "sample " & i)
        Next
        Assert.Equal(100.0F, oCopy.InvRescale(1, 2))
    End Sub

End Class
