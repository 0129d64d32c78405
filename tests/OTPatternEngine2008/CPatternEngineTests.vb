Imports Xunit
Imports AlbeTix
Imports OTPatternEngine2008

''' <summary>The double-top rule of the pattern engine on a hand-made series.</summary>
Public Class CPatternEngineTests

    ''' <summary>Bars with high = mid + 0.5, low = mid - 0.5, close = mid, one day apart.</summary>
    Friend Class CTestDP
        Inherits CNSDPBase
        ''' <summary>
        ''' Fills the base class's count, high, low, close and date arrays directly, one bar per mid
        ''' value.
        ''' </summary>
        Public Sub New(ByVal afMid() As Single)
            mlNumRec = afMid.Length
            ReDim mafHigh(mlNumRec - 1), mafLow(mlNumRec - 1), mafClose(mlNumRec - 1), madDate(mlNumRec - 1)
            For i As Integer = 0 To mlNumRec - 1
                mafHigh(i) = afMid(i) + 0.5F : mafLow(i) = afMid(i) - 0.5F : mafClose(i) = afMid(i)
                madDate(i) = #1/1/2008#.AddDays(i)
            Next
        End Sub
        ''' <summary>
        ''' No other periodicity, symbol or data packet is available from this series.
        ''' </summary>
        Public Overrides ReadOnly Property TradePeriod(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As INSTradePeriodPC
            Get
                Return Nothing
            End Get
        End Property
        Public Overrides Function GetDP(ByVal nType As enuDPConfirmation, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As CNSDPBase
            Return Nothing
        End Function
        Public Overrides Function GetDPEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As CNSDPBase
            Return Nothing
        End Function
    End Class

    <Fact>
    Public Sub DoubleTopCompletesOnNecklineBreak()
        ' The peaks of 110 sit at bars 2 and 6 with a trough of 100 at bar 4. Bar 8's close of 99
        ' falls below that trough.
        Dim oDP As New CTestDP({100, 105, 110, 105, 100, 105, 110, 105, 99, 97})
        Dim oInfo As New CPatternInfo
        ' The patterns are evaluated as of bar 9, the last bar.
        Call New CPatternManager().GetFinalPatterns(oDP, oInfo, 9)
        Assert.Equal(CPatternEngineLib.DOUBLE_TOP, oInfo.FinalPattern(enuPatternPower.enuPatternPower1))
        Assert.Equal(enuPatternDirection.enuShortRecent, oInfo.FinalDirection(enuPatternPower.enuPatternPower1))
        ' Completion is dated at bar 8, the first close under the trough.
        Assert.Equal(oDP.Date(8), oInfo.FinalDate(enuPatternPower.enuPatternPower1))
        ' From 110 down to 100 is only 9.1 %.
        Assert.Equal("", oInfo.FinalPattern(enuPatternPower.enuPatternPower5))   ' 10 % swings: no second peak
        ' A second peak 7 % above the first is no double top.
        Dim colFound = New CPatternEngineLib().FindPatterns(New CTestDP({100, 105, 110, 105, 100, 108, 118, 105, 99, 97}), New OTIndi2008.CIndicatorLib, 9, enuPatternPower.enuPatternPower1)
        Assert.DoesNotContain(colFound, Function(o) o.Name = CPatternEngineLib.DOUBLE_TOP)
    End Sub

End Class
