Imports Xunit
Imports AlbeTix
Imports OTLoadSave2008

''' <summary>File > Import data file: the CSV loader OTCore2008 calls.</summary>
Public Class CLSCSVTests

    <Fact>
    Public Sub LoadsHeaderedFileSortedAndInfersWeekly()
        ' The file name carries the symbol, which GetSymbolInfo later reports as "MSFT".
        Dim sFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "MSFT.csv")
        ' The rows are written out of date order and exactly 7 days apart.
        IO.File.WriteAllLines(sFile, {"Date,Open,High,Low,Close,Volume", "2026-12-11,3,4,2,3.5,1000", "2026-12-04,1,2,0.5,1.5,900", "2026-12-18,5,6,4,5.5,1100"})
        Dim oLoader As New CLSCSV, adDate() As Date = Nothing, afO() As Single = Nothing, afH() As Single = Nothing, afL() As Single = Nothing
        Dim afC() As Single = Nothing, afV() As Single = Nothing, afOI() As Single = Nothing, dUpdated As Date
        oLoader.Initialize(Nothing, Nothing, False)

        ' The return value is the number of bars loaded.
        Assert.Equal(3, oLoader.LoadData("", "", "", CType(0, enuSymbolType), sFile, CType(0, enuProfileMode), 0, Now, enuPeriodicity.INFERRED, 0, adDate, afO, afH, afL, afC, afV, afOI, dUpdated))
        ' The rows come back in ascending date order, whatever their order in the file.
        Assert.Equal({#12/4/2026#, #12/11/2026#, #12/18/2026#}, adDate)
        Assert.Equal({1.5F, 3.5F, 5.5F}, afC)
        Assert.Equal(900.0F, afV(0))

        Dim sKey As String = Nothing, sSymbol As String = Nothing, sDesc As String = Nothing, nType As enuSymbolType, nPeriodicity As enuPeriodicity, nCompression As Short
        oLoader.GetSymbolInfo(sKey, sSymbol, sDesc, nType, nPeriodicity, nCompression)
        Assert.Equal("MSFT", sSymbol)
        ' With INFERRED asked for, the 7-day spacing of the dates yields weekly.
        Assert.Equal(enuPeriodicity.enuPeriodWeekly, nPeriodicity)
        IO.File.Delete(sFile)
    End Sub

End Class
