Imports Xunit
Imports OTNeuralNetworkSolver2008

''' <summary>
''' The score block's network: trained by frmNNRun from the samples in the strategy database,
''' stored there, loaded back and run.
''' </summary>
Public Class CNeuralNetworkTests

    <Fact>
    Public Sub TrainsOnCollectedSamplesStoresAndLoadsBack()
        ' A fresh GUID-named file per run keeps runs from sharing a database.
        Dim sPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "NNTest_" & Guid.NewGuid.ToString("N") & ".ots")
        Dim db As DAO.Database = OTUtility2008.goDBEngine.CreateDatabase(sPath, ";LANGID=0x0409;CP=1252;COUNTRY=0")
        ' The table name begins with the block name "B1" that Run and LoadNetwork later use.
        ' Target, Input1 and Input2 are the sample columns.
        db.Execute("CREATE TABLE [B1_Data-L] ([Rec] INT NOT NULL, [Symbol] TEXT(255) NOT NULL, [Date] DATE NOT NULL, [TargetDate] DATE NOT NULL, [Target] FLOAT NOT NULL, [Input1] FLOAT NOT NULL, [Input2] FLOAT NOT NULL, Primary Key ([Rec]))")
        ' The fixed seed 3 makes the 40 samples the same on every run.
        Dim oRnd As New Random(3), afX(39, 1) As Single
        For i As Integer = 0 To 39
            afX(i, 0) = CSng(oRnd.NextDouble * 10) : afX(i, 1) = CSng(oRnd.NextDouble * 10)
            ' The target is 100 when the inputs sum to more than 10, else 0. Invariant culture
            ' keeps the decimal point a '.' inside the SQL text.
            db.Execute("INSERT INTO [B1_Data-L] VALUES (" & i & ", 'IBM', #1/2/2026#, #1/3/2026#, " & If(afX(i, 0) + afX(i, 1) > 10, 100, 0) & ", " & afX(i, 0).ToString(Globalization.CultureInfo.InvariantCulture) & ", " & afX(i, 1).ToString(Globalization.CultureInfo.InvariantCulture) & ")")
        Next
        db.Close()

        ' Two inputs and three hidden neurons, 2000 epochs, training the long side.
        Dim oLong As New CNeuralNetwork With {.Path = sPath, .Inputs = 2, .Epochs = 2000, .Precision = 0, .Automatic = False, .HiddenNeurons = 3, .TrainFor = CNeuralNetwork.enuTrainFor.enuTrainLong}
        Using oRun As New frmNNRun
            oRun.Run("B1", Nothing, Nothing, oLong, New CNeuralNetwork With {.Path = sPath}, Nothing, Nothing, True)
        End Using

        Dim oLoaded As New CNeuralNetwork With {.Path = sPath}
        ' Only oLong was trained, and only the call with True finds a stored network.
        Assert.True(oLoaded.LoadNetwork(True, "B1", "", Date.MinValue, 0))
        Assert.False(oLoaded.LoadNetwork(False, "B1", "", Date.MinValue, 0))
        Dim nRight As Integer
        For i As Integer = 0 To 39
            ' Each input is rescaled by its column index (0, 1), and the output is mapped back
            ' with index 2 to the 0–100 target scale. It is then compared with 50.
            Dim fScore As Single = oLoaded.InvRescale(oLoaded.RunNetwork(New Single() {oLoaded.Rescale(afX(i, 0), 0), oLoaded.Rescale(afX(i, 1), 1)}), 2)
            If (fScore > 50) = (afX(i, 0) + afX(i, 1) > 10) Then nRight += 1
        Next
        ' At least 36 of 40, i.e. 90 %, must fall on the right side of the boundary.
        Assert.True(nRight >= 36, nRight & " of 40 right")
        IO.File.Delete(sPath)
    End Sub

End Class
