Option Strict Off
Option Explicit On

''' <summary>
''' One date bin of a hot-strategy-finder run.
''' </summary>
Public Structure TypeHotStrategyFinderBin
    ''' <summary>
    ''' Begin and end are both written and read back as OLE Automation dates by the run's ToBinary
    ''' and FromBinary.
    ''' </summary>
    Public dDateBegin As Date
    Public dDateEnd As Date
End Structure

''' <summary>
''' One strategy's results over a run: its statistics per bin and over all bins, the value it was
''' ranked on per bin, and its rank.
''' </summary>
Public Structure TypeHotStrategyFinderResults
    Public sStrategy As String
    Public nRank As Integer
    Public atBinStats() As TypeHotStrategyFinderStats
    Public tCumulativeStats As TypeHotStrategyFinderStats
    Public afBinStatValues() As Single
End Structure

''' <summary>
''' A whole hot-strategy-finder run as it is saved with the profile: the test periods, the dates,
''' the bins and every strategy's results. FromBinary reads what ToBinary wrote.
''' </summary>
Public Structure TypeHotStrategyFinderRunResults
    Public dBTStartDate As Date
    Public dBTEndDate As Date
    Public dFTStartDate As Date
    Public dFTEndDate As Date
    Public adDate() As Date
    Public atBins() As TypeHotStrategyFinderBin
    Public atResults() As TypeHotStrategyFinderResults
    Public abPlot() As Boolean
    Public afBinMinValues() As Single
    Public afBinMaxValues() As Single

    ''' <summary>
    ''' Writes the run in a fixed order: the four test-period dates, the date list, and the bins.
    ''' Then, for each strategy, its name, rank, cumulative stats, bin stats and bin stat values.
    ''' Then the plot flags and the bin minimum and maximum values. FromBinary reads the same order,
    ''' so a field added here must be added there at the same place.
    ''' </summary>
    Public Sub ToBinary(ByVal oBin As System.IO.BinaryWriter)
        ' Dates go out as OLE Automation doubles and come back through Date.FromOADate.
        oBin.Write(dBTStartDate.ToOADate)
        oBin.Write(dBTEndDate.ToOADate)
        oBin.Write(dFTStartDate.ToOADate)
        oBin.Write(dFTEndDate.ToOADate)
        ' Each array is preceded by its count, or -1 when the array is Nothing, so an empty array
        ' and a missing one stay apart after a round trip.
        WriteCount(oBin, adDate)
        If adDate IsNot Nothing Then
            For Each dDate As Date In adDate
                oBin.Write(dDate.ToOADate)
            Next
        End If
        WriteCount(oBin, atBins)
        If atBins IsNot Nothing Then
            For Each tBin As TypeHotStrategyFinderBin In atBins
                oBin.Write(tBin.dDateBegin.ToOADate)
                oBin.Write(tBin.dDateEnd.ToOADate)
            Next
        End If
        WriteCount(oBin, atResults)
        If atResults IsNot Nothing Then
            For Each tResult As TypeHotStrategyFinderResults In atResults
                ' BinaryWriter.Write(String) rejects Nothing, so a missing strategy name is
                ' written as an empty string and reads back as empty, not Nothing.
                oBin.Write(If(tResult.sStrategy, String.Empty))
                oBin.Write(tResult.nRank)
                ' The cumulative stats come before the bin stats count, and FromBinary relies on
                ' this order.
                tResult.tCumulativeStats.ToBinary(oBin)
                WriteCount(oBin, tResult.atBinStats)
                If tResult.atBinStats IsNot Nothing Then
                    For Each tStats As TypeHotStrategyFinderStats In tResult.atBinStats
                        tStats.ToBinary(oBin)
                    Next
                End If
                WriteSingles(oBin, tResult.afBinStatValues)
            Next
        End If
        WriteCount(oBin, abPlot)
        If abPlot IsNot Nothing Then
            For Each bPlot As Boolean In abPlot
                oBin.Write(bPlot)
            Next
        End If
        WriteSingles(oBin, afBinMinValues)
        WriteSingles(oBin, afBinMaxValues)
    End Sub

    Public Sub FromBinary(ByVal oBin As System.IO.BinaryReader)
        Dim n As Integer
        dBTStartDate = Date.FromOADate(oBin.ReadDouble)
        dBTEndDate = Date.FromOADate(oBin.ReadDouble)
        dFTStartDate = Date.FromOADate(oBin.ReadDouble)
        dFTEndDate = Date.FromOADate(oBin.ReadDouble)
        n = oBin.ReadInt32
        ' A count of -1 gives Nothing and skips the loop; a count of 0 gives an empty array. For
        ' example, 3 followed by three doubles rebuilds a three-date array.
        adDate = If(n < 0, Nothing, New Date(n - 1) {})
        For i As Integer = 0 To n - 1
            adDate(i) = Date.FromOADate(oBin.ReadDouble)
        Next
        n = oBin.ReadInt32
        atBins = If(n < 0, Nothing, New TypeHotStrategyFinderBin(n - 1) {})
        For i As Integer = 0 To n - 1
            atBins(i).dDateBegin = Date.FromOADate(oBin.ReadDouble)
            atBins(i).dDateEnd = Date.FromOADate(oBin.ReadDouble)
        Next
        n = oBin.ReadInt32
        atResults = If(n < 0, Nothing, New TypeHotStrategyFinderResults(n - 1) {})
        For i As Integer = 0 To n - 1
            atResults(i).sStrategy = oBin.ReadString
            atResults(i).nRank = oBin.ReadInt32
            ' Array elements are variables, so this call fills the structure stored in the array
            ' rather than a copy.
            atResults(i).tCumulativeStats.FromBinary(oBin)
            Dim nStats As Integer = oBin.ReadInt32
            ' The per-strategy bin stats use the same count rule as the top-level arrays.
            atResults(i).atBinStats = If(nStats < 0, Nothing, New TypeHotStrategyFinderStats(nStats - 1) {})
            For j As Integer = 0 To nStats - 1
                atResults(i).atBinStats(j).FromBinary(oBin)
            Next
            atResults(i).afBinStatValues = ReadSingles(oBin)
        Next
        n = oBin.ReadInt32
        abPlot = If(n < 0, Nothing, New Boolean(n - 1) {})
        For i As Integer = 0 To n - 1
            abPlot(i) = oBin.ReadBoolean
        Next
        afBinMinValues = ReadSingles(oBin)
        afBinMaxValues = ReadSingles(oBin)
    End Sub

    ''' <summary>
    ''' The element count, or -1 for a missing array, so a missing array reads back as Nothing.
    ''' </summary>
    Private Shared Sub WriteCount(ByVal oBin As System.IO.BinaryWriter, ByVal aValues As Array)
        oBin.Write(If(aValues Is Nothing, -1, aValues.Length))
    End Sub
    ''' <summary>
    ''' Writes the count first, then each Single as four bytes; ReadSingles reverses this and
    ''' returns Nothing for -1.
    ''' </summary>
    Private Shared Sub WriteSingles(ByVal oBin As System.IO.BinaryWriter, ByVal afValues() As Single)
        WriteCount(oBin, afValues)
        If afValues IsNot Nothing Then
            For Each fValue As Single In afValues
                oBin.Write(fValue)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Reads what WriteSingles wrote. For a count of 0 it returns an empty array, since
    ''' afValues(-1) has no elements; a truncated stream makes ReadSingle throw
    ''' EndOfStreamException.
    ''' </summary>
    Private Shared Function ReadSingles(ByVal oBin As System.IO.BinaryReader) As Single()
        Dim n As Integer = oBin.ReadInt32
        If n < 0 Then Return Nothing
        Dim afValues(n - 1) As Single
        For i As Integer = 0 To n - 1
            afValues(i) = oBin.ReadSingle
        Next
        Return afValues
    End Function
End Structure
