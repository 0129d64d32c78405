Imports Xunit
Imports AlbeTix
Imports OTStrategyFinder2008
Imports CParam = OTStrategyWizard2008.CParam
Imports frmStrategyFinder = OTStrategyWizard2008.frmStrategyFinder

Public Class StrategyFinderTests

    Private Shared Function NewParam(ByVal sPath As String, ByVal nType As enuFieldType, ByVal fMin As Single, ByVal fMax As Single, ByVal fIncrement As Single, ByVal fValue As Single) As CParam
        Dim oParam As New CParam
        ' A backslash path such as "Trend\1\Length" becomes the parameter's name parts.
        oParam.asParam = sPath.Split("\"c)
        oParam.nType = nType
        oParam.fMin = fMin
        oParam.fMax = fMax
        oParam.fIncrement = fIncrement
        oParam.fValue = fValue
        Return oParam
    End Function

    <Fact>
    Public Sub ParameterGridExpandsToTheRightNumberOfCandidates()
        ' The permutation count is the product of each parameter's number of values, so every
        ' AddToExperiment multiplies the previous count.
        Dim oExperiment As New CExperiment

        frmStrategyFinder.AddToExperiment(oExperiment, NewParam("Trend\1\Length", enuFieldType.NumericField, 14, 14, 1, 14))
        ' A range of 14 to 14 has one value.
        Assert.Equal(1.0, oExperiment.CalculateStrategyPermutations())
        ' a range 1..3 step 1: three values
        frmStrategyFinder.AddToExperiment(oExperiment, NewParam("Trend\1\Entry\Fast", enuFieldType.NumericField, 1, 3, 1, 1))
        Assert.Equal(3.0, oExperiment.CalculateStrategyPermutations())
        ' a searched true/false: two values; a fixed one: one
        frmStrategyFinder.AddToExperiment(oExperiment, NewParam("Trend\1\Entry\Step 1\Cond 1\Use\Filter", enuFieldType.TrueFalseField, -1, 0, 1, -1))
        frmStrategyFinder.AddToExperiment(oExperiment, NewParam("Trend\1\Exit\Stop\Trail", enuFieldType.TrueFalseField, 0, 0, 1, 0))
        ' Running total: 3 × 2 × 1 = 6.
        Assert.Equal(6.0, oExperiment.CalculateStrategyPermutations())
        ' quarter steps from 0 to 1: five values
        frmStrategyFinder.AddToExperiment(oExperiment, NewParam("Trend\1\Exit\Stop\Size", enuFieldType.NumericField, 0, 1, 0.25!, 0))
        ' Running total: 6 × 5 = 30.
        Assert.Equal(30.0, oExperiment.CalculateStrategyPermutations())
    End Sub

    <Fact>
    Public Sub CandidatesAreRankedByTheirFitness()
        Dim oBT As New CEquityStatistics
        Dim oFT As New CEquityStatistics
        Using frm As New frmStrategyFinder
            frm.Initialize()
            ' The last argument is the fitness: 0.5, 2.0 and 0 must list "20", then "10", then
            ' "30", whatever order they were added in.
            frm.AddResult("10", oBT, oFT, 0, 1, 0.5!)
            frm.AddResult("20", oBT, oFT, 0, 2, 2.0!)
            frm.AddResult("30", oBT, oFT, 0, 3, 0)
            Assert.Equal({"20", "10", "30"}, Enumerable.Range(0, 3).Select(Function(i) CStr(frm.Statistics(i)("Parameters"))).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub EveryChildOfAnOddPopulationCanBeApplied()
        Const F As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Static
        ' Three members and no survivors, so Evolve must produce every member of the next
        ' population.
        Dim oExperiment As New CExperiment With {.PopulationSize = 3, .Survivors = 0}
        oExperiment.Add("Trend", "1", "Length", 5.0F, 15.0F, 5.0F)
        ' InitializePopulation and Evolve are not public, so they are invoked by reflection, as is
        ' the population field read below.
        GetType(CExperiment).GetMethod("InitializePopulation", F).Invoke(oExperiment, Nothing)
        GetType(CExperiment).GetMethod("Evolve", F).Invoke(oExperiment, Nothing)
        ' A genetic search applies each member's genes to the strategy by their names.
        For Each tMember As CExperiment.TypeChromosome In DirectCast(GetType(CExperiment).GetField("matPopulation", F).GetValue(oExperiment), CExperiment.TypeChromosome())
            Dim colList As New SortedList
            ' AddParameterValue is invoked with a null target, so it is a shared method; it must
            ' map each member's first gene to the "Trend" key the experiment was built with.
            GetType(CExperiment).GetMethod("AddParameterValue", F).Invoke(Nothing, {colList, tMember.anGenes(0)})
            Assert.True(colList.Contains("Trend"))
        Next
    End Sub

    <Fact>
    Public Sub OldWindowListsIterationsBeyond32767()
        Const F As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Using frm As New OTStrategyFinder2008.frmStrategyFinder
            ' The tables and their view are built and bound first, because Experiment_Progress
            ' writes its row into them.
            GetType(OTStrategyFinder2008.frmStrategyFinder).GetMethod("InitializeDataTables", F).Invoke(frm, Nothing)
            GetType(OTStrategyFinder2008.frmStrategyFinder).GetMethod("BindDataTables", F).Invoke(frm, Nothing)
            GetType(OTStrategyFinder2008.frmStrategyFinder).GetField("moExperiment", F).SetValue(frm, New CExperiment With {.Exhaustive = True})
            ' 40000 is beyond 32767, the largest Short, as the iteration count of an exhaustive
            ' search.
            frm.Experiment_Progress("", "5", New CEquityStatistics, New CEquityStatistics, 0, 40000, 40000)
            Dim oView As DataView = DirectCast(GetType(OTStrategyFinder2008.frmStrategyFinder).GetField("mdvStatistics", F).GetValue(frm), DataView)
            ' The Iteration column must hold 40000 unchanged.
            Assert.Equal(40000, CInt(oView(0)("Iteration")))
        End Using
    End Sub

End Class
