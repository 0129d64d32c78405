Imports Xunit

''' <summary>The genetic algorithm's knowledge bases as OTVotingEngine2008 CTesting checks them.</summary>
Public Class GeneticAlgorithmTests

    <Fact>
    Public Sub CheckKBsTellsTrainedBasesFromCollectedData()
        ' A unique folder under the temp path holds the knowledge-base files, and Finally deletes
        ' it with its contents.
        Dim sFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "kb_" & Guid.NewGuid().ToString("N"))
        Dim GA As New OTGeneticAlgorithmSolver2008.CGeneticAlgorithm("GA Signals", 10, sFolder)
        Dim bLong As Boolean, bShort As Boolean, bData As Boolean
        IO.Directory.CreateDirectory(sFolder)
        Try
            GA.CheckKBs(bLong, bShort, bData)
            ' An empty folder sets none of the three flags.
            Assert.False(bLong Or bShort Or bData)
            ' One long base with content and one empty short base: CheckKBs then reports only the
            ' long base as trained, while bData becomes True.
            IO.File.WriteAllText(IO.Path.Combine(sFolder, "GA Signals_Long.kb"), "1;0.5")
            IO.File.WriteAllText(IO.Path.Combine(sFolder, "GA Signals_Short.kb"), "")
            GA.CheckKBs(bLong, bShort, bData)
            Assert.True(bLong)
            Assert.False(bShort)
            Assert.True(bData)
        Finally
            IO.Directory.Delete(sFolder, True)
        End Try
    End Sub

End Class
