Option Strict Off
Option Explicit On

''' <summary>
''' The indicator library behind AlbeTix.INSIndicatorLib (goIndiLib). Every ind* member computes the
''' records lStartRec to lStartRec + lNumRec - 1 (or to lEndRec where the member takes lEndRec) and
''' writes them into the output arrays at the same indexes, sizing an output that is missing or too
''' short. Records before a value exists (the first period - 1 bars of a window) get 0. A member
''' returns False, leaving its outputs untouched, when a series is missing or shorter than the
''' range, when a period is below one, or when the range holds fewer records than the periods need.
''' </summary>
Public Class CIndicatorLib
    Inherits CIndicatorLibBase


    Public Overrides Function indAccumDist(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afAccumDist() As Single) As Boolean
        ' e is the last record of the range, so a start of 10 with 5 records covers 10 to 14. A
        ' count of zero or less puts e before s, which InRange rejects. Every member built on a
        ' count repeats this step.
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        If Not InRange(s, e, afHigh, afLow, afClose, afVolume) Then Return False
        ' AccDist runs its total from record s, so the first output is already that bar's own
        ' close location value times volume. A bar whose high equals its low adds 0, because Div
        ' returns 0 for a zero range.
        Put(afAccumDist, AccDist(afHigh, afLow, afClose, afVolume, s, e), s, e, s)
        Return True
    End Function

    ''' <summary>
    ''' The periods chain up. DirMove gives the DIs from s + lPeriods, the seed of the DX average
    ''' needs lPeriods more values, and ADXR looks lPeriods further back. With lPeriods 14 and s 0,
    ''' the DIs start at 14, ADX at 27 and ADXR at 41. PeriodsOK only demands s + lPeriods &lt;= e,
    ''' so the later outputs stay 0 when the range is shorter.
    ''' </summary>
    Public Overrides Function indADX(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afADX() As Single, ByRef afADXR() As Single, ByRef afPlusDIp() As Single, ByRef afMinusDIp() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' lPeriods + 1 records are the least that gives one DI value. Record s has no prior bar,
        ' so the first of the lPeriods directional moves is at s + 1.
        If Not InRange(s, e, afHigh, afLow, afClose) OrElse Not PeriodsOK(s, e, lPeriods + 1) Then Return False
        Dim adPDI As Double() = Nothing, adMDI As Double() = Nothing, adDX As Double() = Nothing
        DirMove(afHigh, afLow, afClose, s, e, lPeriods, adPDI, adMDI, adDX)
        Dim nFirst As Integer = s + lPeriods
        ' Seeding at nFirst keeps the zero DX records before s + lPeriods out of the average. On
        ' return nFirst is s + 2 * lPeriods - 1, the first ADX value.
        Dim adADX As Double() = Wilder(adDX, e, lPeriods, nFirst)
        Dim adADXR As Double() = NewD(e)
        ' The loop starts lPeriods after the first ADX value, so i - lPeriods never reaches a zero
        ' record. With lPeriods 14, ADXR(41) = (ADX(41) + ADX(27)) / 2.
        For i As Integer = nFirst + lPeriods To e
            adADXR(i) = (adADX(i) + adADX(i - lPeriods)) / 2
        Next
        Put(afADX, adADX, s, e, nFirst)
        Put(afADXR, adADXR, s, e, nFirst + lPeriods)
        Put(afPlusDIp, adPDI, s, e, s + lPeriods)
        Put(afMinusDIp, adMDI, s, e, s + lPeriods)
        Return True
    End Function

    Public Overrides Function indBearPower(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afBearPower() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Elder's bear power: low minus the exponential average of the close.
        If Not InRange(s, e, afLow, afClose) OrElse Not PeriodsOK(s, e, lPeriods) Then Return False
        Dim nFirst As Integer = s
        ' Ema moves nFirst to s + lPeriods - 1, where the seed average of the first lPeriods
        ' closes lands. The subtraction loop and Put both start there, and earlier records come
        ' out 0.
        Dim adEma As Double() = Ema(ToD(afClose, e), e, lPeriods, nFirst)
        For i As Integer = nFirst To e
            ' The result overwrites the average in place; each record is read before it is
            ' written, so nothing is lost.
            adEma(i) = afLow(i) - adEma(i)
        Next
        Put(afBearPower, adEma, s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indBullPower(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afBullPower() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Elder's bull power: high minus the exponential average of the close.
        If Not InRange(s, e, afHigh, afClose) OrElse Not PeriodsOK(s, e, lPeriods) Then Return False
        Dim nFirst As Integer = s
        ' The records line up as in indBearPower: the first value is at s + lPeriods - 1, and the
        ' high replaces the low.
        Dim adEma As Double() = Ema(ToD(afClose, e), e, lPeriods, nFirst)
        For i As Integer = nFirst To e
            adEma(i) = afHigh(i) - adEma(i)
        Next
        Put(afBullPower, adEma, s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indCCI(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afCCI() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        If Not InRange(s, e, afHigh, afLow, afClose) OrElse Not PeriodsOK(s, e, lPeriods) Then Return False
        ' Cci starts at s and gives its first value at s + lPeriods - 1, the end of the first full
        ' window. A window whose typical prices are all equal has a zero mean deviation and gives
        ' 0.
        Put(afCCI, Cci(afHigh, afLow, afClose, s, e, lPeriods), s, e, s + lPeriods - 1)
        Return True
    End Function

    ''' <summary>The commodity channel index under the program's own name: the same calculation as indCCI.</summary>
    Public Overrides Function indCCINirvana(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal nPeriods As Integer, ByRef afCCI() As Single) As Boolean
        ' nPeriods is passed on unchanged, so validation, outputs and the return value are exactly
        ' those of indCCI.
        Return indCCI(lStartRec, lNumRec, afHigh, afLow, afClose, nPeriods, afCCI)
    End Function

    Public Overrides Function indChaikinOsc(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afChaikinOsc() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' 3-period minus 10-period exponential average of the accumulation/distribution line.
        If Not InRange(s, e, afHigh, afLow, afClose, afVolume) OrElse Not PeriodsOK(s, e, 10) Then Return False
        ' The accumulation line starts at s with that bar's own contribution, so both averages can
        ' be seeded from s.
        Dim adAD As Double() = AccDist(afHigh, afLow, afClose, afVolume, s, e)
        ' After the averages, nFast is s + 2 and nSlow is s + 9. Only the later one bounds the
        ' output, which is why ten records are required.
        Dim nFast As Integer = s, nSlow As Integer = s
        Dim adFast As Double() = Ema(adAD, e, 3, nFast), adSlow As Double() = Ema(adAD, e, 10, nSlow)
        ' Results overwrite adSlow in place. Each subtraction reads adSlow(i) before writing it,
        ' so it still uses the original slow value.
        For i As Integer = nSlow To e
            adSlow(i) = adFast(i) - adSlow(i)
        Next
        Put(afChaikinOsc, adSlow, s, e, nSlow)
        Return True
    End Function

    Public Overrides Function indExpMovAvg(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues() As Single, ByVal lPeriods As Integer, ByRef afExpMovAvg() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        If Not InRange(s, e, afValues) OrElse Not PeriodsOK(s, e, lPeriods) Then Return False
        Dim nFirst As Integer = s
        ' Visual Basic evaluates arguments from left to right, so Ema runs before Put reads its
        ' last argument, and the ByRef nFirst already holds s + lPeriods - 1 when it reaches Put.
        ' Every member that passes an averaging call and its nFirst to Put together relies on this
        ' order.
        Put(afExpMovAvg, Ema(ToD(afValues, e), e, lPeriods, nFirst), s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indMACD(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByVal lPeriod1 As Integer, ByVal lPeriod2 As Integer, ByRef afMACD() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Exponential average over lPeriod1 minus exponential average over lPeriod2.
        If Not InRange(s, e, afHigh) OrElse Not PeriodsOK(s, e, lPeriod1, lPeriod2) Then Return False
        ' Both averages run over the same Double copy of the series, and each sets its own first
        ' index.
        Dim adData As Double() = ToD(afHigh, e), nF1 As Integer = s, nF2 As Integer = s
        Dim ad1 As Double() = Ema(adData, e, lPeriod1, nF1), ad2 As Double() = Ema(adData, e, lPeriod2, nF2)
        ' The difference starts at the later of the two first indexes. With 12 and 26 from s 0,
        ' the first value is at 25.
        Dim nFirst As Integer = Math.Max(nF1, nF2)
        For i As Integer = nFirst To e
            ad1(i) -= ad2(i)
        Next
        Put(afMACD, ad1, s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indMomentum(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afMomentum() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        If Not InRange(s, e, afClose) OrElse Not PeriodsOK(s, e, lPeriods + 1) Then Return False
        Dim adOut As Double() = NewD(e)
        ' The loop begins at s + lPeriods, so record i - lPeriods is never before s. Closes of 50
        ' at s and 53 five bars later, with lPeriods 5, give 3 at s + 5. CDbl makes the difference
        ' in Double rather than Single.
        For i As Integer = s + lPeriods To e
            adOut(i) = CDbl(afClose(i)) - afClose(i - lPeriods)
        Next
        Put(afMomentum, adOut, s, e, s + lPeriods)
        Return True
    End Function

    Public Overrides Function indMoneyFlowIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByVal lPeriods As Integer, ByRef afAccumDist() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        If Not InRange(s, e, afHigh, afLow, afClose, afVolume) OrElse Not PeriodsOK(s, e, lPeriods + 1) Then Return False
        ' Typical price is (high + low + close) / 3. The positive and negative flows start as zero
        ' arrays sized to e + 1.
        Dim adTP As Double() = Typical(afHigh, afLow, afClose, s, e), adPos As Double() = NewD(e), adNeg As Double() = NewD(e)
        ' A bar's raw flow is typical price times volume. It goes to the positive side when the
        ' typical price rose from the prior bar, to the negative side when it fell, and to neither
        ' side when it is unchanged. Record s has no prior bar and stays 0 on both sides.
        For i As Integer = s + 1 To e
            If adTP(i) > adTP(i - 1) Then adPos(i) = adTP(i) * afVolume(i)
            If adTP(i) < adTP(i - 1) Then adNeg(i) = adTP(i) * afVolume(i)
        Next
        Dim nFirst As Integer = s + 1, nF2 As Integer = s + 1
        ' Summing from s + 1 leaves the empty record s out, so the first full sum of lPeriods
        ' flows is at s + lPeriods. PeriodsOK(lPeriods + 1) keeps that record inside the range.
        adPos = MovSum(adPos, e, lPeriods, nFirst)
        adNeg = MovSum(adNeg, e, lPeriods, nF2)
        For i As Integer = nFirst To e
            ' The index is 100 times the positive share of the total flow, so 300 positive and 100
            ' negative give 75. A window with no flow at all gives 50 instead of dividing by zero.
            adPos(i) = If(adPos(i) + adNeg(i) = 0, 50, 100 * adPos(i) / (adPos(i) + adNeg(i)))
        Next
        Put(afAccumDist, adPos, s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indNegVolumeIndexExp(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afNegVolume() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' This member shares VolIndex with indNegVolumeIndex, so both give the same result for the
        ' same input.
        Return VolIndex(s, e, afClose, afVolume, afNegVolume, False)
    End Function

    Public Overrides Function indPosVolumeIndexExp(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afPosVolume() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' This member shares VolIndex with indPosVolumeIndex, so both give the same result for the
        ' same input.
        Return VolIndex(s, e, afClose, afVolume, afPosVolume, True)
    End Function

    Public Overrides Function indOnBalanceVol(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOBVolume() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        If Not InRange(s, e, afClose, afVolume) Then Return False
        ' The line is 0 on record s, the first record written.
        Dim adOut As Double() = NewD(e)
        For i As Integer = s + 1 To e
            ' Math.Sign gives 1, -1 or 0, so a bar adds its volume when the close rose, subtracts
            ' it when the close fell, and leaves the total unchanged otherwise. Volumes of 500 on
            ' a rise and then 200 on a fall give 0, 500, 300.
            adOut(i) = adOut(i - 1) + Math.Sign(afClose(i) - afClose(i - 1)) * CDbl(afVolume(i))
        Next
        Put(afOBVolume, adOut, s, e, s)
        Return True
    End Function

    Public Overrides Function indPriceRateOfChange(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afROC() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        If Not InRange(s, e, afClose) OrElse Not PeriodsOK(s, e, lPeriods + 1) Then Return False
        Dim adOut As Double() = NewD(e)
        For i As Integer = s + lPeriods To e
            ' Div returns 0 when the close lPeriods bars back is 0. Otherwise a move from 50 to 55
            ' gives 100 * 5 / 50 = 10.
            adOut(i) = 100 * Div(CDbl(afClose(i)) - afClose(i - lPeriods), afClose(i - lPeriods))
        Next
        Put(afROC, adOut, s, e, s + lPeriods)
        Return True
    End Function

    Public Overrides Function indLeastSquaresFit(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef anTBO() As Integer, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afSlope() As Single, ByRef afIntercept() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Least-squares line of the close against the bar offsets in anTBO over the last lPeriods bars.
        If Not InRange(s, e, afClose) OrElse anTBO Is Nothing OrElse anTBO.Length <= e OrElse Not PeriodsOK(s, e, lPeriods) Then Return False
        Dim adSlope As Double() = NewD(e), adIntercept As Double() = NewD(e)
        For i As Integer = s + lPeriods - 1 To e
            ' The four sums are rebuilt for each window instead of being slid along, which costs
            ' lPeriods steps per record.
            Dim dSx As Double = 0, dSy As Double = 0, dSxx As Double = 0, dSxy As Double = 0
            For j As Integer = i - lPeriods + 1 To i
                ' The x products go through CDbl, so squaring a large Integer offset is done in
                ' Double and cannot overflow as an Integer.
                dSx += anTBO(j) : dSy += afClose(j) : dSxx += CDbl(anTBO(j)) * anTBO(j) : dSxy += CDbl(anTBO(j)) * afClose(j)
            Next
            ' When every x in the window is the same, the denominator is 0. Div then gives a slope
            ' of 0, and the intercept is the mean close. As an example, x 0, 1, 2 against closes
            ' 1, 2, 4 gives slope 1.5 and intercept 5 / 6.
            adSlope(i) = Div(lPeriods * dSxy - dSx * dSy, lPeriods * dSxx - dSx * dSx)
            adIntercept(i) = (dSy - adSlope(i) * dSx) / lPeriods
        Next
        Put(afSlope, adSlope, s, e, s + lPeriods - 1)
        Put(afIntercept, adIntercept, s, e, s + lPeriods - 1)
        Return True
    End Function

    Public Overrides Function indRelStrengthIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afRSI() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        If Not InRange(s, e, afClose) OrElse Not PeriodsOK(s, e, lPeriods + 1) Then Return False
        Dim nFirst As Integer = s
        ' Rsi takes the close changes from s + 1, so its first value is at s + lPeriods.
        ' PeriodsOK(lPeriods + 1) keeps that record in the range. A window with neither gains nor
        ' losses gives 50.
        Put(afRSI, Rsi(ToD(afClose, e), e, lPeriods, nFirst), s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indSimpleMovAvg(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues() As Single, ByVal lPeriods As Integer, ByRef afMovAvg() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        If Not InRange(s, e, afValues) OrElse Not PeriodsOK(s, e, lPeriods) Then Return False
        Dim nFirst As Integer = s
        ' The first value is at s + lPeriods - 1, the mean of records s to s + lPeriods - 1.
        ' Records before it get 0 rather than a partial average.
        Put(afMovAvg, Sma(ToD(afValues, e), e, lPeriods, nFirst), s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indStdDev(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues() As Single, ByVal lPeriods As Integer, ByRef afStdDev() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        If Not InRange(s, e, afValues) OrElse Not PeriodsOK(s, e, lPeriods) Then Return False
        Dim nFirst As Integer = s
        ' StdDev divides by lPeriods, not lPeriods - 1, so values 2, 4 and 6 give sqrt(8 / 3),
        ' about 1.63.
        Put(afStdDev, StdDev(ToD(afValues, e), e, lPeriods, nFirst), s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indStdErrReg(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues() As Single, ByVal lPeriods As Integer, ByRef afStdErr() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        If Not InRange(s, e, afValues) OrElse Not PeriodsOK(s, e, lPeriods) Then Return False
        Dim nFirst As Integer = s, adSlope As Double() = Nothing, adErr As Double() = Nothing
        ' Only the standard error from LinReg is kept. It uses lPeriods - 2 degrees of freedom, so
        ' a period of 1 or 2 gives 0 at every record.
        LinReg(ToD(afValues, e), e, lPeriods, nFirst, adSlope, adErr)
        Put(afStdErr, adErr, s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indStochastic(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriodK As Integer, ByVal lPeriodKSlow As Integer, ByVal lPeriodD As Integer, ByRef afKPerc() As Single, ByRef afDPerc() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' %K = 100 * (close - lowest low) / (highest high - lowest low) over lPeriodK, smoothed by a
        ' simple average over lPeriodKSlow; %D is the simple average of %K over lPeriodD.
        If Not InRange(s, e, afHigh, afLow, afClose) OrElse Not PeriodsOK(s, e, lPeriodK, lPeriodKSlow, lPeriodD) Then Return False
        Dim nFirst As Integer = s, nF2 As Integer = s
        ' Both extremes start at s and end with nFirst and nF2 at s + lPeriodK - 1, so nFirst
        ' alone marks where raw %K begins.
        Dim adHH As Double() = Extreme(ToD(afHigh, e), e, lPeriodK, nFirst, True), adLL As Double() = Extreme(ToD(afLow, e), e, lPeriodK, nF2, False)
        Dim adK As Double() = NewD(e)
        For i As Integer = nFirst To e
            ' A window whose highest high equals its lowest low gives 0 through Div. A highest
            ' high of 20, a lowest low of 10 and a close of 15 give 50.
            adK(i) = 100 * Div(afClose(i) - adLL(i), adHH(i) - adLL(i))
        Next
        ' Smoothing from nFirst keeps the zero records before the first raw %K out of the average,
        ' and moves nFirst on by lPeriodKSlow - 1. PeriodsOK checks each period alone, so when the
        ' periods chained together exceed the range, the later records of %K or %D come out 0.
        adK = Sma(adK, e, lPeriodKSlow, nFirst)
        ' %D is seeded at the smoothed %K's first index. That index is copied, so nFirst still
        ' marks %K for Put.
        Dim nFirstD As Integer = nFirst
        Dim adD As Double() = Sma(adK, e, lPeriodD, nFirstD)
        Put(afKPerc, adK, s, e, nFirst)
        Put(afDPerc, adD, s, e, nFirstD)
        Return True
    End Function

    Public Overrides Function indTrix(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afTrix() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Three chained averages each push the first value lPeriods - 1 further, and the percent
        ' change adds one more. The first TRIX value is therefore at s + 3 * lPeriods - 2, and
        ' PeriodsOK(3 * lPeriods - 1) keeps it inside the range. lPeriods 15 from s 0 gives 43.
        If Not InRange(s, e, afClose) OrElse Not PeriodsOK(s, e, 3 * lPeriods - 1) Then Return False
        Dim nFirst As Integer = s
        Put(afTrix, Trix(ToD(afClose, e), e, lPeriods, nFirst), s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indTrixMomentum(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afTrixMomentum() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Momentum of TRIX: TRIX minus its value lPeriods bars earlier.
        If Not InRange(s, e, afClose) OrElse Not PeriodsOK(s, e, 4 * lPeriods - 1) Then Return False
        Dim nFirst As Integer = s
        Dim adTrix As Double() = Trix(ToD(afClose, e), e, lPeriods, nFirst), adOut As Double() = NewD(e)
        ' i - lPeriods is never before the first TRIX value, so the difference never reads a zero
        ' placeholder.
        For i As Integer = nFirst + lPeriods To e
            adOut(i) = adTrix(i) - adTrix(i - lPeriods)
        Next
        Put(afTrixMomentum, adOut, s, e, nFirst + lPeriods)
        Return True
    End Function

    Public Overrides Function indVariance(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues() As Single, ByVal lPeriods As Integer, ByRef afVariance() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        If Not InRange(s, e, afValues) OrElse Not PeriodsOK(s, e, lPeriods) Then Return False
        Dim nFirst As Integer = s
        ' Variance divides by lPeriods, as StdDev does, so values 2, 4 and 6 give 8 / 3.
        Put(afVariance, Variance(ToD(afValues, e), e, lPeriods, nFirst), s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indVolAccumulation(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByVal lPeriods As Integer, ByVal lType As Integer, ByRef afVolAccumulation() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Volume accumulation: the volume share above the bar's midpoint, V * (C - (H + L) / 2) / (H - L),
        ' summed over lPeriods (lType 0) or run from the first bar (any other lType).
        If Not InRange(s, e, afOpen, afHigh, afLow, afClose, afVolume) OrElse Not PeriodsOK(s, e, lPeriods) Then Return False
        Dim adVA As Double() = NewD(e)
        For i As Integer = s To e
            ' The midpoint is computed in Double. A bar whose high equals its low adds 0 through
            ' Div. High 12, low 8, close 11 and volume 1000 give (11 - 10) / 4 * 1000 = 250.
            adVA(i) = afVolume(i) * Div(afClose(i) - (CDbl(afHigh(i)) + afLow(i)) / 2, CDbl(afHigh(i)) - afLow(i))
        Next
        Dim nFirst As Integer = s
        ' lType 0 gives a moving sum whose first value is at s + lPeriods - 1. Any other value
        ' runs the total from s, so every record from s is valid and nFirst stays s.
        If lType = 0 Then
            adVA = MovSum(adVA, e, lPeriods, nFirst)
        Else
            For i As Integer = s + 1 To e
                adVA(i) += adVA(i - 1)
            Next
        End If
        Put(afVolAccumulation, adVA, s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indVolOsc(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afVolume() As Single, ByVal lPeriods1 As Integer, ByVal lPeriods2 As Integer, ByRef afVolOsc() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Simple average of the volume over lPeriods1 minus that over lPeriods2.
        If Not InRange(s, e, afVolume) OrElse Not PeriodsOK(s, e, lPeriods1, lPeriods2) Then Return False
        Dim adData As Double() = ToD(afVolume, e), nF1 As Integer = s, nF2 As Integer = s
        ' The two averages have their first values at s + lPeriods1 - 1 and s + lPeriods2 - 1.
        Dim ad1 As Double() = Sma(adData, e, lPeriods1, nF1), ad2 As Double() = Sma(adData, e, lPeriods2, nF2)
        ' The difference starts at the later of the two, so neither side reads a zero placeholder.
        Dim nFirst As Integer = Math.Max(nF1, nF2)
        For i As Integer = nFirst To e
            ad1(i) -= ad2(i)
        Next
        Put(afVolOsc, ad1, s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indWeightedMovAvg(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues() As Single, ByVal lPeriods As Integer, ByRef afWeightedMovAvg() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        If Not InRange(s, e, afValues) OrElse Not PeriodsOK(s, e, lPeriods) Then Return False
        Dim nFirst As Integer = s
        ' Wma weighs the newest value lPeriods and the oldest 1, over the sum 1 + ... + lPeriods.
        ' With lPeriods 3 and values 1, 2, 3 (oldest first), it gives (1 + 4 + 9) / 6, about 2.33.
        ' The first value is at s + lPeriods - 1.
        Put(afWeightedMovAvg, Wma(ToD(afValues, e), e, lPeriods, nFirst), s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indWillR(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afWILLR() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Williams %R: -100 * (highest high - close) / (highest high - lowest low), from -100 to 0.
        If Not InRange(s, e, afHigh, afLow, afClose) OrElse Not PeriodsOK(s, e, lPeriods) Then Return False
        Dim nFirst As Integer = s, nF2 As Integer = s
        Dim adHH As Double() = Extreme(ToD(afHigh, e), e, lPeriods, nFirst, True), adLL As Double() = Extreme(ToD(afLow, e), e, lPeriods, nF2, False)
        For i As Integer = nFirst To e
            ' adHH is overwritten with the result in the same statement that reads it. A highest
            ' high of 20, a lowest low of 10 and a close of 12 give -100 * 8 / 10 = -80. A flat
            ' window gives 0.
            adHH(i) = -100 * Div(adHH(i) - afClose(i), adHH(i) - adLL(i))
        Next
        Put(afWILLR, adHH, s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indZigZagOld(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByVal fPercentAdjusted As Single, ByRef anPeaks() As Integer, ByRef anValleys() As Integer) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Marks each confirmed swing: anPeaks(i) = 1 at a high followed by a fall of fPercentAdjusted
        ' percent, anValleys(i) = 1 at a low followed by a rise of as much; all other records 0.
        If Not InRange(s, e, afHigh, afLow) OrElse fPercentAdjusted <= 0 Then Return False
        ' The working arrays span 0 to e and start at 0, so only confirmed swings get a 1.
        Dim anP(e) As Integer, anV(e) As Integer
        ' nDir is 0 until the first swing, then -1 after a peak and 1 after a valley. nHi and nLo
        ' hold the highest and lowest bar since the last turn, and both start at s.
        Dim nDir As Integer = 0, nHi As Integer = s, nLo As Integer = s
        For i As Integer = s + 1 To e
            If afHigh(i) > afHigh(nHi) Then nHi = i
            If afLow(i) < afLow(nLo) Then nLo = i
            ' A peak is confirmed when a later low falls fPercentAdjusted percent below the
            ' running high, but only while not already heading down. nHi < i stops a bar from
            ' confirming its own high. With 5 percent and a high of 100, a later low of 95 or less
            ' marks the peak, and low tracking restarts at i.
            If nDir >= 0 AndAlso afLow(i) <= afHigh(nHi) * (1 - fPercentAdjusted / 100) AndAlso nHi < i Then
                anP(nHi) = 1 : nDir = -1 : nLo = i
            ElseIf nDir <= 0 AndAlso afHigh(i) >= afLow(nLo) * (1 + fPercentAdjusted / 100) AndAlso nLo < i Then
                anV(nLo) = 1 : nDir = 1 : nHi = i
            End If
        Next
        ' PutInt copies every record from s to e, zeros included, and creates or grows the
        ' caller's arrays as needed.
        PutInt(anPeaks, anP, s, e)
        PutInt(anValleys, anV, s, e)
        Return True
    End Function

    Public Overrides Function indMin(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues() As Single) As Single
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        Dim fMin As Single = Single.MaxValue
        ' The scan stops at the end of afValues even when the range reaches past it. An empty
        ' scan, such as a count of zero, returns Single.MaxValue.
        For i As Integer = s To Math.Min(e, afValues.Length - 1)
            If afValues(i) < fMin Then fMin = afValues(i)
        Next
        Return fMin
    End Function

    Public Overrides Function indMax(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues() As Single) As Single
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        Dim fMax As Single = Single.MinValue
        ' The scan is bounded the same way as in indMin. An empty scan returns Single.MinValue,
        ' the most negative Single.
        For i As Integer = s To Math.Min(e, afValues.Length - 1)
            If afValues(i) > fMax Then fMax = afValues(i)
        Next
        Return fMax
    End Function

    Public Overrides Function indMinArray(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues1() As Single, ByRef afValues2() As Single) As Single()
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Element-wise minimum; a missing first series gives a copy of the second.
        Dim afOut(e) As Single
        For i As Integer = s To e
            ' The result is a new array of e + 1 values, and records before s are 0. afValues2
            ' must hold every record to e. A first series that is missing, or that ends early,
            ' gives way to the second from its end onward.
            If afValues1 Is Nothing OrElse i >= afValues1.Length Then afOut(i) = afValues2(i) Else afOut(i) = Math.Min(afValues1(i), afValues2(i))
        Next
        Return afOut
    End Function

    Public Overrides Function indMaxArray(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues1() As Single, ByRef afValues2() As Single) As Single()
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        Dim afOut(e) As Single
        For i As Integer = s To e
            ' This is the same rule as indMinArray, with the larger value taken.
            If afValues1 Is Nothing OrElse i >= afValues1.Length Then afOut(i) = afValues2(i) Else afOut(i) = Math.Max(afValues1(i), afValues2(i))
        Next
        Return afOut
    End Function

    Public Overrides Function indEaseOfMovement(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afVol() As Single, ByVal lNumPeriods As Integer, ByRef afEOM() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Midpoint move divided by the box ratio (volume / 10000) / (high - low), averaged over lNumPeriods.
        If Not InRange(s, e, afHigh, afLow, afVol) OrElse Not PeriodsOK(s, e, lNumPeriods + 1) Then Return False
        Dim adEMV As Double() = NewD(e)
        For i As Integer = s + 1 To e
            ' The midpoint move is today's high-low midpoint minus yesterday's, computed in
            ' Double.
            Dim dMove As Double = (CDbl(afHigh(i)) + afLow(i)) / 2 - (CDbl(afHigh(i - 1)) + afLow(i - 1)) / 2
            ' Dividing by the box ratio (volume / 10000) / (high - low) is written as a product. A
            ' move of 1 with a range of 2 and volume 20000 gives 1 * 2 / 2 = 1. Zero volume gives
            ' 0 through Div.
            adEMV(i) = Div(dMove * (CDbl(afHigh(i)) - afLow(i)), afVol(i) / 10000.0)
        Next
        Dim nFirst As Integer = s + 1
        ' Values exist from s + 1, so averaging from there puts the first result at s +
        ' lNumPeriods. PeriodsOK(lNumPeriods + 1) keeps it in the range.
        Put(afEOM, Sma(adEMV, e, lNumPeriods, nFirst), s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indNegVolumeIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByRef afVol() As Single, ByRef afVI() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Delegates to VolIndex with bPositive False, the same call indNegVolumeIndexExp makes.
        Return VolIndex(s, e, afClose, afVol, afVI, False)
    End Function

    Public Overrides Function indPosVolumeIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByRef afVol() As Single, ByRef afVI() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Delegates to VolIndex with bPositive True, the same call indPosVolumeIndexExp makes.
        Return VolIndex(s, e, afClose, afVol, afVI, True)
    End Function

    Public Overrides Function indVolumePriceTrend(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByRef afVol() As Single, ByVal lNumPeriods As Integer, ByRef afVPT() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Running sum of volume * percent change of the close, smoothed by a simple average over lNumPeriods.
        If Not InRange(s, e, afClose, afVol) OrElse Not PeriodsOK(s, e, lNumPeriods) Then Return False
        Dim adVPT As Double() = NewD(e)
        For i As Integer = s + 1 To e
            ' The trend is 0 at record s and grows by volume times the fractional close change. A
            ' close going from 50 to 51 on volume 1000 adds 20. A prior close of 0 adds nothing.
            adVPT(i) = adVPT(i - 1) + afVol(i) * Div(CDbl(afClose(i)) - afClose(i - 1), afClose(i - 1))
        Next
        Dim nFirst As Integer = s
        ' The average includes the zero at record s, so its first value is at s + lNumPeriods - 1.
        Put(afVPT, Sma(adVPT, e, lNumPeriods, nFirst), s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indVolatilityBreakout(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriodsATR As Integer, ByVal lPeriodsMedian As Integer, ByRef afVolatilityBreak() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Ratio of volatility (simple average of the true range over lPeriodsATR) to the typical
        ' range (simple average of high - low over lPeriodsMedian); above 1 marks a breakout.
        If Not InRange(s, e, afOpen, afHigh, afLow, afClose) OrElse Not PeriodsOK(s, e, lPeriodsATR, lPeriodsMedian) Then Return False
        Dim adRange As Double() = NewD(e)
        For i As Integer = s To e
            adRange(i) = CDbl(afHigh(i)) - afLow(i)
        Next
        Dim nF1 As Integer = s, nF2 As Integer = s
        ' TrueRange uses high - low for record s, which has no prior close. The two averages have
        ' first values at s + lPeriodsATR - 1 and s + lPeriodsMedian - 1.
        Dim adATR As Double() = Sma(TrueRange(afHigh, afLow, afClose, s, e), e, lPeriodsATR, nF1)
        adRange = Sma(adRange, e, lPeriodsMedian, nF2)
        Dim nFirst As Integer = Math.Max(nF1, nF2)
        For i As Integer = nFirst To e
            ' The ratio starts at the later first index. An average range of 0 gives 0.
            adATR(i) = Div(adATR(i), adRange(i))
        Next
        Put(afVolatilityBreak, adATR, s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indAccumulationSwingIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriods As Integer, ByVal fLimitMove As Single, ByRef afAccSwingIndex() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Running sum of Wilder's swing index; lPeriods > 0 limits the sum to the last lPeriods bars.
        If Not InRange(s, e, afOpen, afHigh, afLow, afClose) OrElse fLimitMove <= 0 OrElse lPeriods < 0 Then Return False
        Dim adSI As Double() = NewD(e)
        ' Record s has no prior bar, so its swing index stays 0.
        For i As Integer = s + 1 To e
            adSI(i) = SwingIdx(afOpen, afHigh, afLow, afClose, i, fLimitMove)
        Next
        Dim nFirst As Integer = s
        If lPeriods > 0 Then
            ' This test runs before anything is written, so a False return still leaves
            ' afAccSwingIndex untouched.
            If Not PeriodsOK(s, e, lPeriods + 1) Then Return False
            nFirst = s + 1
            ' Summing from s + 1 leaves the empty record s out, so the first sum of lPeriods swing
            ' values is at s + lPeriods.
            adSI = MovSum(adSI, e, lPeriods, nFirst)
        Else
            For i As Integer = s + 1 To e
                ' The running total includes record s's 0, so every record from s is valid.
                adSI(i) += adSI(i - 1)
            Next
        End If
        Put(afAccSwingIndex, adSI, s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indAroonOscillator(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues() As Single, ByVal lPeriod As Integer, ByRef afAroonUp() As Single, ByRef afAroonDown() As Single, ByRef afAroonOsc() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Aroon up/down: 100 * (lPeriod - bars since the highest/lowest value of the last lPeriod + 1 bars) / lPeriod.
        If Not InRange(s, e, afValues) OrElse Not PeriodsOK(s, e, lPeriod + 1) Then Return False
        Dim adUp As Double() = NewD(e), adDown As Double() = NewD(e), adOsc As Double() = NewD(e)
        For i As Integer = s + lPeriod To e
            Dim nHi As Integer = i, nLo As Integer = i
            ' The scan goes backwards from i - 1 and replaces only on a strictly higher or lower
            ' value, so ties go to the most recent bar. With lPeriod 5 and the highest value 2
            ' bars back, up = 100 * (5 - 2) / 5 = 60. A new high at i gives 100, and a high
            ' lPeriod bars back gives 0.
            For j As Integer = i - 1 To i - lPeriod Step -1
                If afValues(j) > afValues(nHi) Then nHi = j
                If afValues(j) < afValues(nLo) Then nLo = j
            Next
            adUp(i) = 100.0 * (lPeriod - (i - nHi)) / lPeriod
            adDown(i) = 100.0 * (lPeriod - (i - nLo)) / lPeriod
            ' Both lines run from 0 to 100, so the oscillator runs from -100 to 100.
            adOsc(i) = adUp(i) - adDown(i)
        Next
        Put(afAroonUp, adUp, s, e, s + lPeriod)
        Put(afAroonDown, adDown, s, e, s + lPeriod)
        Put(afAroonOsc, adOsc, s, e, s + lPeriod)
        Return True
    End Function

    Public Overrides Function indBalanceOfPower(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afBOP() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Simple average over lPeriods of (close - open) / (high - low).
        If Not InRange(s, e, afOpen, afHigh, afLow, afClose) OrElse Not PeriodsOK(s, e, lPeriods) Then Return False
        Dim adBOP As Double() = NewD(e)
        For i As Integer = s To e
            ' A bar whose high equals its low gives 0. Close 11, open 10, high 12 and low 8 give
            ' 0.25.
            adBOP(i) = Div(CDbl(afClose(i)) - afOpen(i), CDbl(afHigh(i)) - afLow(i))
        Next
        Dim nFirst As Integer = s
        Put(afBOP, Sma(adBOP, e, lPeriods, nFirst), s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indChaikinVolatility(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByVal lPeriod As Integer, ByRef afChaikinVolatility() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Percent change over lPeriod bars of the lPeriod exponential average of high - low.
        If Not InRange(s, e, afHigh, afLow) OrElse Not PeriodsOK(s, e, 2 * lPeriod) Then Return False
        Dim adRange As Double() = NewD(e)
        For i As Integer = s To e
            adRange(i) = CDbl(afHigh(i)) - afLow(i)
        Next
        Dim nFirst As Integer = s
        ' The average of the range is ready at s + lPeriod - 1.
        adRange = Ema(adRange, e, lPeriod, nFirst)
        Dim adOut As Double() = NewD(e)
        ' The comparison lPeriod bars later needs a second span, so the first output is at s + 2 *
        ' lPeriod - 1, as PeriodsOK(2 * lPeriod) requires. An average of 2 rising to 2.5 gives 25.
        For i As Integer = nFirst + lPeriod To e
            adOut(i) = 100 * Div(adRange(i) - adRange(i - lPeriod), adRange(i - lPeriod))
        Next
        Put(afChaikinVolatility, adOut, s, e, nFirst + lPeriod)
        Return True
    End Function

    Public Overrides Function indDetrendedPriceOscillator(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByVal lPeriod As Integer, ByRef afDPO() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Close lPeriod / 2 + 1 bars ago minus the lPeriod simple average.
        If Not InRange(s, e, afClose) OrElse Not PeriodsOK(s, e, lPeriod) Then Return False
        ' nShift is lPeriod \ 2 + 1, so 20 gives 11.
        Dim nFirst As Integer = s, nShift As Integer = lPeriod \ 2 + 1
        Dim adSma As Double() = Sma(ToD(afClose, e), e, lPeriod, nFirst)
        ' The average normally starts later than s + nShift. Only for lPeriod 1 or 2 is the shift
        ' the longer of the two, and taking the later one keeps i - nShift at or after s. With
        ' lPeriod 1, the average starts at s, the shift is 1, and the first output is at s + 1.
        nFirst = Math.Max(nFirst, s + nShift)
        For i As Integer = nFirst To e
            adSma(i) = afClose(i - nShift) - adSma(i)
        Next
        Put(afDPO, adSma, s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indForceIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afForceIndex() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' One record is not enough, because the first value needs a prior close.
        If Not InRange(s, e, afClose, afVolume) OrElse e = s Then Return False
        Dim adOut As Double() = NewD(e)
        For i As Integer = s + 1 To e
            ' A close up 2 on volume 300 gives 600. Record s stays 0 and is written as 0.
            adOut(i) = (CDbl(afClose(i)) - afClose(i - 1)) * afVolume(i)
        Next
        Put(afForceIndex, adOut, s, e, s + 1)
        Return True
    End Function

    Public Overrides Function indKeltnerChannel(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afKeltnerChUp() As Single, ByRef afKeltnerChDown() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Simple average of the typical price plus/minus the simple average of high - low, both over lPeriods.
        If Not InRange(s, e, afHigh, afLow, afClose) OrElse Not PeriodsOK(s, e, lPeriods) Then Return False
        Dim adRange As Double() = NewD(e)
        For i As Integer = s To e
            adRange(i) = CDbl(afHigh(i)) - afLow(i)
        Next
        Dim nFirst As Integer = s, nF2 As Integer = s
        ' Both averages start at s and have their first values at s + lPeriods - 1.
        Dim adMid As Double() = Sma(Typical(afHigh, afLow, afClose, s, e), e, lPeriods, nFirst)
        ' nF2 receives the same first index as nFirst, so the band loop can use either.
        adRange = Sma(adRange, e, lPeriods, nF2)
        Dim adUp As Double() = NewD(e), adDown As Double() = NewD(e)
        For i As Integer = nFirst To e
            adUp(i) = adMid(i) + adRange(i)
            adDown(i) = adMid(i) - adRange(i)
        Next
        Put(afKeltnerChUp, adUp, s, e, nFirst)
        Put(afKeltnerChDown, adDown, s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indMACDHistogram(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues() As Single, ByVal lPeriod1 As Integer, ByVal lPeriod2 As Integer, ByVal lPeriod3 As Integer, ByRef afMACDValues() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' MACD (lPeriod1, lPeriod2) minus its lPeriod3 exponential average (the signal line).
        If Not InRange(s, e, afValues) OrElse Not PeriodsOK(s, e, lPeriod1, lPeriod2, lPeriod3) Then Return False
        Dim afMACD As Single() = Nothing
        ' indMACD fills a local array that Put sizes to e + 1, with zeros before its first value.
        ' The MACD passes through Single, so the signal line is built from rounded values.
        If Not indMACD(s, e - s + 1, afValues, lPeriod1, lPeriod2, afMACD) Then Return False
        ' nFirst repeats indMACD's first valid record, so the signal average starts on real values
        ' and not on the zeros before them.
        Dim nFirst As Integer = s + Math.Max(lPeriod1, lPeriod2) - 1
        ' PeriodsOK checked each period alone, so this combined test rejects a range that fits
        ' every period but not their chain. With 12, 26 and 9 from s 0, the histogram starts at
        ' 33, and the range must reach it.
        If nFirst + lPeriod3 - 1 > e Then Return False
        Dim adMACD As Double() = ToD(afMACD, e), nSig As Integer = nFirst
        Dim adSig As Double() = Ema(adMACD, e, lPeriod3, nSig)
        For i As Integer = nSig To e
            ' The histogram overwrites the signal array in place. Each record reads the signal
            ' before replacing it.
            adSig(i) = adMACD(i) - adSig(i)
        Next
        Put(afMACDValues, adSig, s, e, nSig)
        Return True
    End Function

    Public Overrides Function indMedianPrice(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afMedianPrice() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        If Not InRange(s, e, afHigh, afLow) Then Return False
        Dim adOut As Double() = NewD(e)
        For i As Integer = s To e
            ' The midpoint is computed in Double, so adding two large Singles cannot overflow
            ' Single.
            adOut(i) = (CDbl(afHigh(i)) + afLow(i)) / 2
        Next
        Put(afMedianPrice, adOut, s, e, s)
        Return True
    End Function

    Public Overrides Function indPercentageVolumeOscillator(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afVolume() As Single, ByVal lPeriod1 As Integer, ByVal lPeriod2 As Integer, ByRef afPercentageVolOsc() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' 100 * (EMA(volume, lPeriod1) - EMA(volume, lPeriod2)) / EMA(volume, lPeriod2).
        If Not InRange(s, e, afVolume) OrElse Not PeriodsOK(s, e, lPeriod1, lPeriod2) Then Return False
        Dim adData As Double() = ToD(afVolume, e), nF1 As Integer = s, nF2 As Integer = s
        Dim ad1 As Double() = Ema(adData, e, lPeriod1, nF1), ad2 As Double() = Ema(adData, e, lPeriod2, nF2)
        Dim nFirst As Integer = Math.Max(nF1, nF2)
        For i As Integer = nFirst To e
            ' A slow average of 0 gives 0. A fast average of 220 against a slow average of 200
            ' gives 10.
            ad1(i) = 100 * Div(ad1(i) - ad2(i), ad2(i))
        Next
        Put(afPercentageVolOsc, ad1, s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indPriceOscillator(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByVal lPeriodShort As Integer, ByVal lPeriodLong As Integer, ByRef afPriceOscillator() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' 100 * (SMA(close, short) - SMA(close, long)) / SMA(close, long).
        If Not InRange(s, e, afClose) OrElse Not PeriodsOK(s, e, lPeriodShort, lPeriodLong) Then Return False
        Dim adData As Double() = ToD(afClose, e), nF1 As Integer = s, nF2 As Integer = s
        Dim ad1 As Double() = Sma(adData, e, lPeriodShort, nF1), ad2 As Double() = Sma(adData, e, lPeriodLong, nF2)
        Dim nFirst As Integer = Math.Max(nF1, nF2)
        For i As Integer = nFirst To e
            ' The long average is the divisor. A short average of 105 against a long average of
            ' 100 gives 5; a long average of 0 gives 0.
            ad1(i) = 100 * Div(ad1(i) - ad2(i), ad2(i))
        Next
        Put(afPriceOscillator, ad1, s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indRelativeVolatilityIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByVal lPeriods As Integer, ByVal lStdDevPeriods As Integer, ByRef afRVI() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' The combined check alone would pass a period of 0 beside a larger one, so each period
        ' below one is also refused on its own.
        If Not InRange(s, e, afClose) OrElse Not PeriodsOK(s, e, lPeriods + lStdDevPeriods) OrElse lPeriods < 1 OrElse lStdDevPeriods < 1 Then Return False
        Dim nFirst As Integer = s
        ' Rvi returns its first value at s + max(lStdDevPeriods - 1, 1) + lPeriods - 1. With 10
        ' and 14, that is s + 22.
        Put(afRVI, Rvi(ToD(afClose, e), e, lPeriods, lStdDevPeriods, nFirst), s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indSwingIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal fLimitMove As Single, ByRef afSwingIndex() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' A single record is refused because the swing index needs the prior bar. fLimitMove must
        ' be positive because the result is scaled by dividing by it.
        If Not InRange(s, e, afOpen, afHigh, afLow, afClose) OrElse fLimitMove <= 0 OrElse e = s Then Return False
        Dim adSI As Double() = NewD(e)
        For i As Integer = s + 1 To e
            ' Record s keeps 0. The first valid record passed to Put is s + 1.
            adSI(i) = SwingIdx(afOpen, afHigh, afLow, afClose, i, fLimitMove)
        Next
        Put(afSwingIndex, adSI, s, e, s + 1)
        Return True
    End Function

    Public Overrides Function indTradingChannelIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriod1 As Integer, ByVal lPeriod2 As Integer, ByRef afTCI() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Bressert's trading channel index: a CCI-like ratio of the typical price to its lPeriod1
        ' exponential average and mean deviation, smoothed by a lPeriod2 exponential average.
        If Not InRange(s, e, afHigh, afLow, afClose) OrElse Not PeriodsOK(s, e, 2 * lPeriod1 + lPeriod2 - 2) OrElse lPeriod2 < 1 Then Return False
        Dim adTP As Double() = Typical(afHigh, afLow, afClose, s, e), nFirst As Integer = s
        ' After this average, nFirst is s + lPeriod1 - 1. The absolute deviations start there, so
        ' the second average is seeded from real values.
        Dim adEsa As Double() = Ema(adTP, e, lPeriod1, nFirst), adDev As Double() = NewD(e)
        For i As Integer = nFirst To e
            adDev(i) = Math.Abs(adTP(i) - adEsa(i))
        Next
        Dim nF2 As Integer = nFirst
        ' nF2 ends at s + 2 * lPeriod1 - 2, the first record holding both the average and its
        ' smoothed deviation.
        adDev = Ema(adDev, e, lPeriod1, nF2)
        Dim adCI As Double() = NewD(e)
        For i As Integer = nF2 To e
            ' A zero averaged deviation gives 0. A typical price 3 above its average, with an
            ' averaged deviation of 1, gives 3 / 0.015 = 200.
            adCI(i) = Div(adTP(i) - adEsa(i), 0.015 * adDev(i))
        Next
        ' The final average moves nF2 on by lPeriod2 - 1 before Put reads it.
        Put(afTCI, Ema(adCI, e, lPeriod2, nF2), s, e, nF2)
        Return True
    End Function

    Public Overrides Function indTrendIntensityIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByVal lMajorPeriod As Integer, ByVal lMinorPeriod As Integer, ByRef afTII() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Share (percent) of the positive deviations from the lMajorPeriod simple average among the
        ' last lMinorPeriod deviations.
        If Not InRange(s, e, afClose) OrElse Not PeriodsOK(s, e, lMajorPeriod + lMinorPeriod - 1) OrElse lMajorPeriod < 1 OrElse lMinorPeriod < 1 Then Return False
        Dim nFirst As Integer = s
        Dim adSma As Double() = Sma(ToD(afClose, e), e, lMajorPeriod, nFirst), adOut As Double() = NewD(e)
        ' The major average first exists at s + lMajorPeriod - 1. The first full set of
        ' lMinorPeriod deviations ends lMinorPeriod - 1 bars later, and every deviation read is
        ' therefore real.
        For i As Integer = nFirst + lMinorPeriod - 1 To e
            Dim dPos As Double = 0, dNeg As Double = 0
            For j As Integer = i - lMinorPeriod + 1 To i
                If afClose(j) > adSma(j) Then dPos += afClose(j) - adSma(j) Else dNeg += adSma(j) - afClose(j)
            Next
            ' Deviations of +2, +1 and -1 give 100 * 3 / 4 = 75. A window where every close equals
            ' its average gives 50.
            adOut(i) = If(dPos + dNeg = 0, 50, 100 * dPos / (dPos + dNeg))
        Next
        Put(afTII, adOut, s, e, nFirst + lMinorPeriod - 1)
        Return True
    End Function

    Public Overrides Function indTriangularMovingAverage(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afPrice() As Single, ByVal lPeriod As Integer, ByRef afTMA() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Simple average of the simple average: over (lPeriod + 1) \ 2, then over lPeriod \ 2 + 1.
        If Not InRange(s, e, afPrice) OrElse Not PeriodsOK(s, e, lPeriod) Then Return False
        Dim nFirst As Integer = s
        ' The inner average moves nFirst by (lPeriod + 1) \ 2 - 1 and the outer by lPeriod \ 2.
        ' For odd or even lPeriod these add up to lPeriod - 1, so the first value is always at s +
        ' lPeriod - 1. lPeriod 10 uses spans of 5 and 6.
        Dim adOut As Double() = Sma(Sma(ToD(afPrice, e), e, (lPeriod + 1) \ 2, nFirst), e, lPeriod \ 2 + 1, nFirst)
        Put(afTMA, adOut, s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indTypicalPrice(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afTypicalPrice() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        If Not InRange(s, e, afHigh, afLow, afClose) Then Return False
        ' Typical produces (high + low + close) / 3 for each record from s.
        Put(afTypicalPrice, Typical(afHigh, afLow, afClose, s, e), s, e, s)
        Return True
    End Function

    Public Overrides Function indUltimateOscillator(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriod1 As Integer, ByVal lPeriod2 As Integer, ByVal lPeriod3 As Integer, ByRef afUltimateOsc() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        If Not InRange(s, e, afHigh, afLow, afClose) OrElse Not PeriodsOK(s, e, lPeriod1 + 1, lPeriod2 + 1, lPeriod3 + 1) Then Return False
        Dim adBP As Double() = NewD(e), adTR As Double() = NewD(e)
        ' Buying pressure and true range here both measure from the lower of the low and the prior
        ' close. Record s has no prior close and stays 0 in both, unlike TrueRange, which gives it
        ' high - low.
        For i As Integer = s + 1 To e
            adBP(i) = afClose(i) - Math.Min(afLow(i), afClose(i - 1))
            adTR(i) = Math.Max(afHigh(i), afClose(i - 1)) - Math.Min(afLow(i), afClose(i - 1))
        Next
        ' nFirst is the first record where all three sums exist. Each sum starts at s + 1 and is
        ' full from s + its period.
        Dim adOut As Double() = NewD(e), nFirst As Integer = s + Math.Max(lPeriod1, Math.Max(lPeriod2, lPeriod3))
        ' The weights 4, 2 and 1 go to the first, second and third period in that order, and they
        ' add up to 7, the divisor below.
        Dim anP() As Integer = {lPeriod1, lPeriod2, lPeriod3}, adW() As Double = {4, 2, 1}
        For k As Integer = 0 To 2
            Dim nF1 As Integer = s + 1, nF2 As Integer = s + 1
            Dim adB As Double() = MovSum(adBP, e, anP(k), nF1), adT As Double() = MovSum(adTR, e, anP(k), nF2)
            For i As Integer = nFirst To e
                ' A window with no true range adds 0 for that period.
                adOut(i) += adW(k) * Div(adB(i), adT(i))
            Next
        Next
        For i As Integer = nFirst To e
            ' Ratios of 0.6, 0.5 and 0.4 give 100 * (2.4 + 1.0 + 0.4) / 7, about 54.3.
            adOut(i) = 100 * adOut(i) / 7
        Next
        Put(afUltimateOsc, adOut, s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indVerticalHorizontalFilter(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByVal lPeriod As Integer, ByRef afVHF() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' (highest close - lowest close) / sum of absolute close changes, over lPeriod bars.
        If Not InRange(s, e, afClose) OrElse Not PeriodsOK(s, e, lPeriod + 1) Then Return False
        Dim adOut As Double() = NewD(e)
        ' Each window holds lPeriod changes reaching back to close i - lPeriod, which is why
        ' values begin at s + lPeriod. The highest and lowest come from the lPeriod closes i -
        ' lPeriod + 1 to i.
        For i As Integer = s + lPeriod To e
            Dim dHi As Double = afClose(i), dLo As Double = afClose(i), dSum As Double = 0
            For j As Integer = i - lPeriod + 1 To i
                dHi = Math.Max(dHi, afClose(j)) : dLo = Math.Min(dLo, afClose(j))
                dSum += Math.Abs(CDbl(afClose(j)) - afClose(j - 1))
            Next
            ' A window without any change gives 0. A spread of 4 against total movement of 10
            ' gives 0.4.
            adOut(i) = Div(dHi - dLo, dSum)
        Next
        Put(afVHF, adOut, s, e, s + lPeriod)
        Return True
    End Function

    Public Overrides Function indVolatilityRatio(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriod As Integer, ByRef afVolatilityRatio() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Schwager's volatility ratio: today's true range over the range of the prior lPeriod bars
        ' (highest of high and prior close minus lowest of low and prior close).
        If Not InRange(s, e, afHigh, afLow, afClose) OrElse Not PeriodsOK(s, e, lPeriod + 2) Then Return False
        Dim adTR As Double() = TrueRange(afHigh, afLow, afClose, s, e), adOut As Double() = NewD(e)
        ' Each bar j before i uses close j - 1, so the first bar whose whole look-back lies in the
        ' range is s + lPeriod + 1. PeriodsOK(lPeriod + 2) requires exactly that. The current bar
        ' is not part of its own reference range.
        For i As Integer = s + lPeriod + 1 To e
            Dim dHi As Double = Double.MinValue, dLo As Double = Double.MaxValue
            For j As Integer = i - lPeriod To i - 1
                dHi = Math.Max(dHi, Math.Max(afHigh(j), afClose(j - 1)))
                dLo = Math.Min(dLo, Math.Min(afLow(j), afClose(j - 1)))
            Next
            ' A true range of 3 against a reference range of 6 gives 0.5. A zero reference range
            ' gives 0.
            adOut(i) = Div(adTR(i), dHi - dLo)
        Next
        Put(afVolatilityRatio, adOut, s, e, s + lPeriod + 1)
        Return True
    End Function

    Public Overrides Function indVolatilityPriceRatio(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lVolPeriods As Integer, ByVal lMAPeriods As Integer, ByRef afVolatilityPriceRatio() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Percent of the close that the lVolPeriods average true range is, smoothed by a lMAPeriods simple average.
        If Not InRange(s, e, afHigh, afLow, afClose) OrElse Not PeriodsOK(s, e, lVolPeriods + lMAPeriods - 1) OrElse lVolPeriods < 1 OrElse lMAPeriods < 1 Then Return False
        Dim nFirst As Integer = s
        ' The average true range comes from the Wilder helper and is ready at s + lVolPeriods - 1.
        ' The average of the percentages adds lMAPeriods - 1, giving s + lVolPeriods + lMAPeriods
        ' - 2, which the combined check keeps in range.
        Dim adATR As Double() = Wilder(TrueRange(afHigh, afLow, afClose, s, e), e, lVolPeriods, nFirst)
        For i As Integer = nFirst To e
            ' An ATR of 2 on a close of 50 gives 4. A close of 0 gives 0.
            adATR(i) = 100 * Div(adATR(i), afClose(i))
        Next
        Put(afVolatilityPriceRatio, Sma(adATR, e, lMAPeriods, nFirst), s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indWildersVolatility(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriod As Integer, ByRef afWVI() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Wilder's average true range.
        If Not InRange(s, e, afHigh, afLow, afClose) OrElse Not PeriodsOK(s, e, lPeriod) Then Return False
        Dim nFirst As Integer = s
        ' Record s's true range is high - low, and the seed average includes it. The first value
        ' is at s + lPeriod - 1.
        Put(afWVI, Wilder(TrueRange(afHigh, afLow, afClose, s, e), e, lPeriod, nFirst), s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indZeroLagExponentialMovingAverage(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afPrice() As Single, ByVal lPeriod As Integer, ByRef afZEMA() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Exponential average of price + (price - price (lPeriod - 1) / 2 bars ago).
        If Not InRange(s, e, afPrice) OrElse Not PeriodsOK(s, e, lPeriod + (lPeriod - 1) \ 2) Then Return False
        ' nLag is (lPeriod - 1) \ 2. lPeriod 10 gives 4; lPeriod 1 gives 0, where the adjusted
        ' value is the price itself.
        Dim nLag As Integer = (lPeriod - 1) \ 2, adData As Double() = NewD(e)
        For i As Integer = s + nLag To e
            ' 2 * price - older price is the price plus its change over nLag bars. Prices of 10,
            ' then 12 four bars later, give 14.
            adData(i) = 2.0 * afPrice(i) - afPrice(i - nLag)
        Next
        ' The average starts where the adjusted values do, so the first value is at s + nLag +
        ' lPeriod - 1. PeriodsOK(lPeriod + nLag) guards that bound.
        Dim nFirst As Integer = s + nLag
        Put(afZEMA, Ema(adData, e, lPeriod, nFirst), s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indHighestHigh(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByVal lPeriods As Integer, ByRef afHighestHigh() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        If Not InRange(s, e, afHigh) OrElse Not PeriodsOK(s, e, lPeriods) Then Return False
        Dim nFirst As Integer = s
        ' The first value is at s + lPeriods - 1. Records before it hold 0 rather than a partial
        ' maximum, unlike indMovingMaximum.
        Put(afHighestHigh, Extreme(ToD(afHigh, e), e, lPeriods, nFirst, True), s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indGapCounter(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriods As Integer, ByVal fValue As Single, ByVal nUnits As enuPriceUnit, ByVal lATRPeriods As Integer, ByVal bCountGapUp As Boolean, ByVal bCountGapDown As Boolean, ByRef afCount() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Counts, over the last lPeriods bars, the opening gaps (up: low above the prior high; down:
        ' high below the prior low) at least fValue wide, in points, percent of the prior close, or
        ' multiples of the lATRPeriods average true range.
        If Not InRange(s, e, afOpen, afHigh, afLow, afClose) OrElse Not PeriodsOK(s, e, lPeriods + 1) Then Return False
        Dim adATR As Double() = NewD(e), nATRFirst As Integer = s
        ' Only the ATR unit needs the average true range and its own period check. For other
        ' units, adATR stays zero and nATRFirst stays s.
        If nUnits = enuPriceUnit.enuPriceUnitATR Then
            If Not PeriodsOK(s, e, lATRPeriods) Then Return False
            adATR = Wilder(TrueRange(afHigh, afLow, afClose, s, e), e, lATRPeriods, nATRFirst)
        End If
        Dim adGap As Double() = NewD(e)
        ' With ATR units, a bar is tested only once the prior bar holds an average, from s +
        ' lATRPeriods. Otherwise testing starts at s + 1, the first bar with a prior bar. Untested
        ' bars count 0.
        For i As Integer = Math.Max(s + 1, nATRFirst + 1) To e
            ' dUp is the gap above the prior high and dDown the gap below the prior low. Each is
            ' positive only when that gap exists.
            Dim dUp As Double = CDbl(afLow(i)) - afHigh(i - 1), dDown As Double = CDbl(afLow(i - 1)) - afHigh(i), dMin As Double
            Select Case nUnits
                ' The minimum width uses the prior bar's average or close. 2 percent of a prior
                ' close of 50 gives 1.0; 1.5 ATR with a prior ATR of 2 gives 3.
                Case enuPriceUnit.enuPriceUnitATR : dMin = fValue * adATR(i - 1)
                Case enuPriceUnit.enuPriceUnitPercent : dMin = fValue / 100.0 * afClose(i - 1)
                Case Else : dMin = fValue
            End Select
            ' A gap exactly at the minimum counts. Each direction adds at most 1 per bar, and only
            ' when its flag is set.
            If bCountGapUp AndAlso dUp > 0 AndAlso dUp >= dMin Then adGap(i) += 1
            If bCountGapDown AndAlso dDown > 0 AndAlso dDown >= dMin Then adGap(i) += 1
        Next
        Dim nFirst As Integer = s + 1
        ' Counting from s + 1 leaves record s out, so the first count over lPeriods bars is at s +
        ' lPeriods. PeriodsOK(lPeriods + 1) keeps that record in the range.
        Put(afCount, MovSum(adGap, e, lPeriods, nFirst), s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indLowestLow(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afLow() As Single, ByVal lPeriods As Integer, ByRef afLowestLow() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        If Not InRange(s, e, afLow) OrElse Not PeriodsOK(s, e, lPeriods) Then Return False
        Dim nFirst As Integer = s
        ' The lowest low over the last lPeriods values. The first value is at s + lPeriods - 1 and
        ' earlier records are 0.
        Put(afLowestLow, Extreme(ToD(afLow, e), e, lPeriods, nFirst, False), s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indBeta(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal lPeriods As Integer, ByRef afTargetClose() As Single, ByRef afReferenceClose() As Single, ByRef afBeta() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Covariance of the one-bar returns of target and reference over lPeriods, divided by the
        ' variance of the reference returns.
        If Not InRange(s, e, afTargetClose, afReferenceClose) OrElse Not PeriodsOK(s, e, lPeriods + 1) Then Return False
        Dim adT As Double() = NewD(e), adR As Double() = NewD(e), adOut As Double() = NewD(e)
        For i As Integer = s + 1 To e
            ' Returns start at s + 1. A prior close of 0 gives a return of 0.
            adT(i) = Div(CDbl(afTargetClose(i)) - afTargetClose(i - 1), afTargetClose(i - 1))
            adR(i) = Div(CDbl(afReferenceClose(i)) - afReferenceClose(i - 1), afReferenceClose(i - 1))
        Next
        ' The first window of lPeriods returns ends at s + lPeriods.
        For i As Integer = s + lPeriods To e
            Dim dMt As Double = 0, dMr As Double = 0, dCov As Double = 0, dVar As Double = 0
            For j As Integer = i - lPeriods + 1 To i
                dMt += adT(j) : dMr += adR(j)
            Next
            ' The means are taken over each window's own returns before the deviations are summed.
            dMt /= lPeriods : dMr /= lPeriods
            For j As Integer = i - lPeriods + 1 To i
                dCov += (adT(j) - dMt) * (adR(j) - dMr) : dVar += (adR(j) - dMr) ^ 2
            Next
            ' Covariance and variance share the same divisor, so it cancels in the ratio. A
            ' reference that never moved gives 0.
            adOut(i) = Div(dCov, dVar)
        Next
        Put(afBeta, adOut, s, e, s + lPeriods)
        Return True
    End Function

    Public Overrides Function indBollingerBands(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByVal lPeriods As Integer, ByVal fDeviations As Single, ByRef afDest1() As Single, ByRef afDest2() As Single, ByRef afDest3() As Single, ByRef afDest4() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' afDest1 upper band, afDest2 band width (upper - lower), afDest3 middle band (simple
        ' average), afDest4 lower band; the bands lie fDeviations standard deviations from the middle.
        If Not InRange(s, e, afClose) OrElse Not PeriodsOK(s, e, lPeriods) Then Return False
        Dim adData As Double() = ToD(afClose, e), nFirst As Integer = s, nF2 As Integer = s
        ' Both helpers start at s and end with the same first index, s + lPeriods - 1, so nFirst
        ' serves all four outputs. StdDev divides by lPeriods.
        Dim adMid As Double() = Sma(adData, e, lPeriods, nFirst), adSD As Double() = StdDev(adData, e, lPeriods, nF2)
        Dim adUp As Double() = NewD(e), adWidth As Double() = NewD(e), adLow As Double() = NewD(e)
        For i As Integer = nFirst To e
            adUp(i) = adMid(i) + fDeviations * adSD(i)
            adLow(i) = adMid(i) - fDeviations * adSD(i)
            ' A middle band of 100, a deviation of 2 and fDeviations 2 give bands of 104 and 96
            ' and a width of 8.
            adWidth(i) = adUp(i) - adLow(i)
        Next
        Put(afDest1, adUp, s, e, nFirst)
        Put(afDest2, adWidth, s, e, nFirst)
        Put(afDest3, adMid, s, e, nFirst)
        Put(afDest4, adLow, s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indChoppiness(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afChoppiness() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' 100 * log10(sum of true ranges / (highest high - lowest low)) / log10(lPeriods).
        If Not InRange(s, e, afHigh, afLow, afClose) OrElse Not PeriodsOK(s, e, lPeriods) OrElse lPeriods < 2 Then Return False
        Dim nFirst As Integer = s, nF2 As Integer = s, nF3 As Integer = s
        ' The first true range in the sum is record s's high - low. All three windows end at s +
        ' lPeriods - 1.
        Dim adSum As Double() = MovSum(TrueRange(afHigh, afLow, afClose, s, e), e, lPeriods, nFirst)
        Dim adHH As Double() = Extreme(ToD(afHigh, e), e, lPeriods, nF2, True), adLL As Double() = Extreme(ToD(afLow, e), e, lPeriods, nF3, False)
        For i As Integer = nFirst To e
            ' A flat window, or a zero true-range sum, gives 0 instead of a log of 0. True ranges
            ' summing to 30 over a window with a range of 10, and lPeriods 14, give 100 * log10(3)
            ' / log10(14), about 41.6.
            adSum(i) = If(adHH(i) > adLL(i) AndAlso adSum(i) > 0, 100 * Math.Log10(adSum(i) / (adHH(i) - adLL(i))) / Math.Log10(lPeriods), 0)
        Next
        Put(afChoppiness, adSum, s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indRelativeStrength(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal lPeriods As Integer, ByVal nUnitType As enuUnitType, ByRef afTargetClose() As Single, ByRef afReferenceClose() As Single, ByRef afRelativeStrength() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' enuUnitPrice: ratio of target to reference close, relative to that ratio lPeriods bars ago
        ' (1 = even); otherwise: percent return of the target over lPeriods bars minus that of the reference.
        If Not InRange(s, e, afTargetClose, afReferenceClose) OrElse Not PeriodsOK(s, e, lPeriods + 1) Then Return False
        Dim adOut As Double() = NewD(e)
        For i As Integer = s + lPeriods To e
            Dim k As Integer = i - lPeriods
            If nUnitType = enuUnitType.enuUnitPrice Then
                ' Closes of 110 and 100 now, against 100 and 100 lPeriods ago, give (110 / 100) /
                ' (100 / 100) = 1.1. Any zero divisor makes that ratio 0.
                adOut(i) = Div(Div(afTargetClose(i), afReferenceClose(i)), Div(afTargetClose(k), afReferenceClose(k)))
            Else
                ' A target going from 100 to 110 and a reference going from 100 to 105 give 100 *
                ' (1.1 - 1.05) = 5.
                adOut(i) = 100 * (Div(afTargetClose(i), afTargetClose(k)) - Div(afReferenceClose(i), afReferenceClose(k)))
            End If
        Next
        Put(afRelativeStrength, adOut, s, e, s + lPeriods)
        Return True
    End Function

    Public Overrides Function indRunningAveragePrice(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByRef afRunAvgPrice() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        If Not InRange(s, e, afClose) Then Return False
        Dim adOut As Double() = NewD(e), dSum As Double = 0
        For i As Integer = s To e
            dSum += afClose(i)
            ' Closes of 10, 12 and 14 give 10, 11 and 12. The divisor i - s + 1 is never 0.
            adOut(i) = dSum / (i - s + 1)
        Next
        Put(afRunAvgPrice, adOut, s, e, s)
        Return True
    End Function

    Public Overrides Function indStandardErrorBands(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afPrice() As Single, ByVal lLRPeriods As Integer, ByVal lSmoothingPeriods As Integer, ByVal lOffSet As Integer, ByRef afLower() As Single, ByRef afMid() As Single, ByRef afUpper() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Middle: lSmoothingPeriods simple average of the lLRPeriods regression line's end value;
        ' bands: middle plus/minus twice the equally smoothed standard error; all moved lOffSet bars forward.
        If Not InRange(s, e, afPrice) OrElse Not PeriodsOK(s, e, lLRPeriods + lSmoothingPeriods - 1) OrElse lLRPeriods < 1 OrElse lSmoothingPeriods < 1 Then Return False
        Dim nFirst As Integer = s, adSlope As Double() = Nothing, adErr As Double() = Nothing
        ' The regression value and its standard error both start at s + lLRPeriods - 1.
        Dim adLR As Double() = LinReg(ToD(afPrice, e), e, lLRPeriods, nFirst, adSlope, adErr)
        ' nF2 copies that index, so each of the two averages moves its own counter.
        Dim nF2 As Integer = nFirst
        ' After the averages, nFirst is s + lLRPeriods + lSmoothingPeriods - 2.
        adLR = Sma(adLR, e, lSmoothingPeriods, nFirst)
        adErr = Sma(adErr, e, lSmoothingPeriods, nF2)
        Dim adLow As Double() = NewD(e), adMid As Double() = NewD(e), adUp As Double() = NewD(e)
        ' The loop reads record i - lOffSet inside the averaged span. A positive offset starts the
        ' output lOffSet bars late. A negative one stops it that many bars before e, leaving those
        ' end records 0.
        For i As Integer = Math.Max(nFirst + lOffSet, nFirst) To Math.Min(e, e + lOffSet)
            adMid(i) = adLR(i - lOffSet)
            adUp(i) = adMid(i) + 2 * adErr(i - lOffSet)
            adLow(i) = adMid(i) - 2 * adErr(i - lOffSet)
        Next
        ' Put gets the shifted first record, so the records before it come out 0.
        nFirst = Math.Max(nFirst + lOffSet, nFirst)
        Put(afLower, adLow, s, e, nFirst)
        Put(afMid, adMid, s, e, nFirst)
        Put(afUpper, adUp, s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indLinearRegressionCurve(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afData() As Single, ByVal lPeriods As Integer, ByRef afLinRegCurve() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' End value of the least-squares line over the last lPeriods bars, bar by bar.
        If Not InRange(s, e, afData) OrElse Not PeriodsOK(s, e, lPeriods) Then Return False
        Dim nFirst As Integer = s, adSlope As Double() = Nothing, adErr As Double() = Nothing
        ' Each bar gets the end value of the line fitted to its last lPeriods bars, starting at s
        ' + lPeriods - 1. Values 1, 2, 4 give 0.833 + 1.5 * 2, about 3.83.
        Put(afLinRegCurve, LinReg(ToD(afData, e), e, lPeriods, nFirst, adSlope, adErr), s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indLinearRegressionLine(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afData() As Single, ByVal lPeriods As Integer, ByRef afLinRegCurve() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' The least-squares line fitted to the last lPeriods bars of the range, drawn over those bars.
        If Not InRange(s, e, afData) OrElse Not PeriodsOK(s, e, lPeriods) Then Return False
        ' Starting LinReg at e - lPeriods + 1 makes it fit only the single window ending at e.
        Dim nFirst As Integer = e - lPeriods + 1, adSlope As Double() = Nothing, adErr As Double() = Nothing
        Dim adLR As Double() = LinReg(ToD(afData, e), e, lPeriods, nFirst, adSlope, adErr), adOut As Double() = NewD(e)
        For i As Integer = e - lPeriods + 1 To e
            ' Each bar of that window gets the line's value there, which is the end value minus
            ' the slope times the bars to the end. With an end value of 3.83 and slope 1.5, the
            ' bar two before e gets 0.83.
            adOut(i) = adLR(e) - adSlope(e) * (e - i)
        Next
        ' Records before the fitted window come out 0.
        Put(afLinRegCurve, adOut, s, e, e - lPeriods + 1)
        Return True
    End Function

    Public Overrides Function indLinearRegressionMovingAverage(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afData() As Single, ByVal lPeriods As Integer, ByVal lMAPeriods As Integer, ByRef afLinRegMA() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' lMAPeriods simple average of the linear regression curve.
        If Not InRange(s, e, afData) OrElse Not PeriodsOK(s, e, lPeriods + lMAPeriods - 1) OrElse lPeriods < 1 OrElse lMAPeriods < 1 Then Return False
        Dim nFirst As Integer = s, adSlope As Double() = Nothing, adErr As Double() = Nothing
        Dim adLR As Double() = LinReg(ToD(afData, e), e, lPeriods, nFirst, adSlope, adErr)
        ' The average is seeded from the regression's first value at s + lPeriods - 1, so its own
        ' first value is at s + lPeriods + lMAPeriods - 2.
        Put(afLinRegMA, Sma(adLR, e, lMAPeriods, nFirst), s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indLinearRegressionSlopeHistogram(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afData() As Single, ByVal lPeriods As Integer, ByVal lMAPeriods1 As Integer, ByVal lMAPeriods2 As Integer, ByRef afLinRegSlopeHist() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Exponential average over lMAPeriods1 minus that over lMAPeriods2 of the regression slope.
        If Not InRange(s, e, afData) OrElse Not PeriodsOK(s, e, lPeriods + Math.Max(lMAPeriods1, lMAPeriods2) - 1) OrElse lPeriods < 1 OrElse lMAPeriods1 < 1 OrElse lMAPeriods2 < 1 Then Return False
        Dim nFirst As Integer = s, adSlope As Double() = Nothing, adErr As Double() = Nothing
        ' Only the slope output of LinReg is used here.
        LinReg(ToD(afData, e), e, lPeriods, nFirst, adSlope, adErr)
        Dim nF1 As Integer = nFirst, nF2 As Integer = nFirst
        ' Both averages start at the slope's first value.
        Dim ad1 As Double() = Ema(adSlope, e, lMAPeriods1, nF1), ad2 As Double() = Ema(adSlope, e, lMAPeriods2, nF2)
        ' The histogram begins at the later of their first records, s + lPeriods +
        ' max(lMAPeriods1, lMAPeriods2) - 2.
        nFirst = Math.Max(nF1, nF2)
        For i As Integer = nFirst To e
            ad1(i) -= ad2(i)
        Next
        Put(afLinRegSlopeHist, ad1, s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indCommoditySelectionIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal dMargin As Double, ByVal dPriceFactor As Double, ByVal lPeriods As Integer, ByVal fCommission As Single, ByRef afCommSelIndex() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Wilder's CSI: ADXR * ATR * (big point value / sqrt(margin)) * 1 / (150 + commission) * 100,
        ' with ADXR and ATR over lPeriods and dPriceFactor as the big point value.
        Dim afADX As Single() = Nothing, afADXR As Single() = Nothing, afPDI As Single() = Nothing, afMDI As Single() = Nothing
        ' dMargin must be above 0 for the square root below. indADX gets this member's own range,
        ' fails on the same tests, and otherwise fills afADXR, sized to e + 1, from s + 3 *
        ' lPeriods - 1.
        If dMargin <= 0 OrElse Not indADX(s, e - s + 1, afHigh, afLow, afClose, lPeriods, afADX, afADXR, afPDI, afMDI) Then Return False
        Dim nFirst As Integer = s
        ' The ATR comes from the Wilder helper and is ready at s + lPeriods - 1.
        Dim adATR As Double() = Wilder(TrueRange(afHigh, afLow, afClose, s, e), e, lPeriods, nFirst), adOut As Double() = NewD(e)
        ' ADXR is the later of the two inputs, so the output follows its first record.
        nFirst = s + 3 * lPeriods - 1
        For i As Integer = nFirst To e
            adOut(i) = afADXR(i) * adATR(i) * (dPriceFactor / Math.Sqrt(dMargin)) * (1 / (150 + fCommission)) * 100
        Next
        Put(afCommSelIndex, adOut, s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indDonchianChannels(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByVal lPeriods As Integer, ByVal lOffset As Integer, ByRef afHighResult() As Single, ByRef afLowResult() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Highest high and lowest low of the last lPeriods bars, moved lOffset bars forward.
        If Not InRange(s, e, afHigh, afLow) OrElse Not PeriodsOK(s, e, lPeriods) OrElse lOffset < 0 Then Return False
        Dim nFirst As Integer = s, nF2 As Integer = s
        Dim adHH As Double() = Extreme(ToD(afHigh, e), e, lPeriods, nFirst, True), adLL As Double() = Extreme(ToD(afLow, e), e, lPeriods, nF2, False)
        Dim adH As Double() = NewD(e), adL As Double() = NewD(e)
        ' Each value is read from record i - lOffset, so it lands lOffset bars after its window.
        ' The first value is at s + lPeriods - 1 + lOffset; a negative offset is refused.
        For i As Integer = nFirst + lOffset To e
            adH(i) = adHH(i - lOffset) : adL(i) = adLL(i - lOffset)
        Next
        Put(afHighResult, adH, s, e, nFirst + lOffset)
        Put(afLowResult, adL, s, e, nFirst + lOffset)
        Return True
    End Function

    Public Overrides Function indInertia(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByVal lRVIPeriods As Integer, ByVal lStdDevs As Integer, ByVal lMovAvgPeriods As Integer, ByRef afInertia() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Dorsey's inertia: linear regression curve over lMovAvgPeriods of the refined RVI (average of
        ' the RVI of the highs and of the lows, lRVIPeriods smoothing, lStdDevs standard deviation periods).
        If Not InRange(s, e, afHigh, afLow) OrElse lRVIPeriods < 1 OrElse lStdDevs < 1 OrElse lMovAvgPeriods < 1 OrElse Not PeriodsOK(s, e, lRVIPeriods + lStdDevs + lMovAvgPeriods - 1) Then Return False
        Dim nF1 As Integer = s, nF2 As Integer = s
        ' Both series go through Rvi with the same periods, so nF1 and nF2 come out equal.
        Dim adH As Double() = Rvi(ToD(afHigh, e), e, lRVIPeriods, lStdDevs, nF1), adL As Double() = Rvi(ToD(afLow, e), e, lRVIPeriods, lStdDevs, nF2)
        ' The average starts at the later of the two first indexes, which here are the same.
        Dim nFirst As Integer = Math.Max(nF1, nF2)
        For i As Integer = nFirst To e
            adH(i) = (adH(i) + adL(i)) / 2
        Next
        Dim adSlope As Double() = Nothing, adErr As Double() = Nothing
        ' The inertia is LinReg's end value over lMovAvgPeriods of the averaged RVI. It first
        ' appears lMovAvgPeriods - 1 records after the RVI does.
        Put(afInertia, LinReg(adH, e, lMovAvgPeriods, nFirst, adSlope, adErr), s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indMarketFacilitationIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afVolume() As Single, ByRef afMarketFacIndex() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        If Not InRange(s, e, afHigh, afLow, afVolume) Then Return False
        Dim adOut As Double() = NewD(e)
        For i As Integer = s To e
            ' High 12 and low 8 on volume 1000 give 0.004. Zero volume gives 0.
            adOut(i) = Div(CDbl(afHigh(i)) - afLow(i), afVolume(i))
        Next
        Put(afMarketFacIndex, adOut, s, e, s)
        Return True
    End Function

    Public Overrides Function indMassIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByVal lMAPeriods As Integer, ByVal lMIPeriods As Integer, ByRef afMassIndex() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Sum over lMIPeriods of EMA(high - low) / EMA(EMA(high - low)), both over lMAPeriods.
        If Not InRange(s, e, afHigh, afLow) OrElse lMAPeriods < 1 OrElse lMIPeriods < 1 OrElse Not PeriodsOK(s, e, 2 * lMAPeriods + lMIPeriods - 2) Then Return False
        Dim adRange As Double() = NewD(e)
        For i As Integer = s To e
            adRange(i) = CDbl(afHigh(i)) - afLow(i)
        Next
        Dim nFirst As Integer = s
        Dim ad1 As Double() = Ema(adRange, e, lMAPeriods, nFirst)
        Dim nF1 As Integer = nFirst
        ' The second average is seeded from the first one's first value, so after both, nFirst is
        ' s + 2 * lMAPeriods - 2.
        Dim ad2 As Double() = Ema(ad1, e, lMAPeriods, nFirst)
        For i As Integer = nFirst To e
            ' A zero double average gives 0. In a steady range the ratio stays near 1, so the sum
            ' stays near lMIPeriods.
            ad2(i) = Div(ad1(i), ad2(i))
        Next
        ' Summing lMIPeriods ratios puts the first value at s + 2 * lMAPeriods + lMIPeriods - 3,
        ' the record the combined check keeps in range. 9 and 25 from s 0 give 40.
        Put(afMassIndex, MovSum(ad2, e, lMIPeriods, nFirst), s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indMovingAverageAdaptive(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afPrice() As Single, ByVal lFastPeriods As Integer, ByVal lSlowPeriods As Integer, ByVal lEffPeriods As Integer, ByRef afMovAvgAdapt() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Kaufman's adaptive average: efficiency ratio over lEffPeriods scales the smoothing between
        ' the lFastPeriods and lSlowPeriods exponential weights (squared).
        If Not InRange(s, e, afPrice) OrElse lFastPeriods < 1 OrElse lSlowPeriods < 1 OrElse Not PeriodsOK(s, e, lEffPeriods + 1) Then Return False
        ' The fast and slow weights use 2 / (n + 1): 2 periods give 0.667 and 30 give 0.0645.
        Dim dFast As Double = 2.0 / (lFastPeriods + 1), dSlow As Double = 2.0 / (lSlowPeriods + 1), adOut As Double() = NewD(e)
        ' The average is seeded with the price at s + lEffPeriods, the first bar with a full
        ' efficiency window. PeriodsOK(lEffPeriods + 1) keeps that bar in range.
        adOut(s + lEffPeriods) = afPrice(s + lEffPeriods)
        For i As Integer = s + lEffPeriods + 1 To e
            Dim dVol As Double = 0
            ' The volatility is the sum of lEffPeriods bar-to-bar moves ending at i.
            For j As Integer = i - lEffPeriods + 1 To i
                dVol += Math.Abs(CDbl(afPrice(j)) - afPrice(j - 1))
            Next
            ' The efficiency ratio is the net move over lEffPeriods divided by that volatility,
            ' from 0 to 1; no movement gives 0 and the slow weight. Squaring the scaled weight
            ' gives 0.444 at a ratio of 1 and about 0.0042 at a ratio of 0, with the weights
            ' above.
            Dim dSC As Double = (Div(Math.Abs(CDbl(afPrice(i)) - afPrice(i - lEffPeriods)), dVol) * (dFast - dSlow) + dSlow) ^ 2
            ' Each bar moves the average that fraction of the way toward the price.
            adOut(i) = adOut(i - 1) + dSC * (afPrice(i) - adOut(i - 1))
        Next
        Put(afMovAvgAdapt, adOut, s, e, s + lEffPeriods)
        Return True
    End Function

    Public Overrides Function indMovingAverageEnvelope(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByVal lMAPeriods As Integer, ByVal lOffset As Integer, ByVal fPctAbove As Single, ByVal fPctBelow As Single, ByRef afEnvHigh() As Single, ByRef afEnvLow() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Simple averages (lMAPeriods) of the high raised by fPctAbove percent and of the low lowered
        ' by fPctBelow percent, moved lOffset bars forward.
        If Not InRange(s, e, afHigh, afLow) OrElse Not PeriodsOK(s, e, lMAPeriods) OrElse lOffset < 0 Then Return False
        Dim nFirst As Integer = s, nF2 As Integer = s
        Dim adH As Double() = Sma(ToD(afHigh, e), e, lMAPeriods, nFirst), adL As Double() = Sma(ToD(afLow, e), e, lMAPeriods, nF2)
        Dim adUp As Double() = NewD(e), adDown As Double() = NewD(e)
        ' With lOffset 0, each envelope sits on its own bar. 2 percent above an average high of 50
        ' gives 51.
        For i As Integer = nFirst + lOffset To e
            adUp(i) = adH(i - lOffset) * (1 + fPctAbove / 100.0)
            adDown(i) = adL(i - lOffset) * (1 - fPctBelow / 100.0)
        Next
        Put(afEnvHigh, adUp, s, e, nFirst + lOffset)
        Put(afEnvLow, adDown, s, e, nFirst + lOffset)
        Return True
    End Function

    Public Overrides Function indMovingSum(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afData() As Single, ByVal lPeriods As Integer, ByRef afMovingSum() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        If Not InRange(s, e, afData) OrElse Not PeriodsOK(s, e, lPeriods) Then Return False
        Dim nFirst As Integer = s
        ' The first value is at s + lPeriods - 1. Earlier records are 0 rather than partial sums.
        Put(afMovingSum, MovSum(ToD(afData, e), e, lPeriods, nFirst), s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indParabolicSAR(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal fSARStep As Single, ByVal fSARMax As Single, ByRef afParabolicSAR() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Wilder's parabolic stop and reverse, starting long; the acceleration grows by fSARStep at
        ' each new extreme up to fSARMax.
        If Not InRange(s, e, afHigh, afLow, afClose) OrElse e = s OrElse fSARStep <= 0 OrElse fSARMax < fSARStep Then Return False
        Dim adOut As Double() = NewD(e)
        ' The direction starts long when the second close is at or above the first, and short
        ' otherwise.
        Dim bLong As Boolean = afClose(s + 1) >= afClose(s)
        ' A long start uses the first high as the extreme point and the first low as the stop; a
        ' short start uses the reverse. Record s receives that starting stop.
        Dim dAF As Double = fSARStep, dEP As Double = If(bLong, afHigh(s), afLow(s)), dSAR As Double = If(bLong, afLow(s), afHigh(s))
        adOut(s) = dSAR
        For i As Integer = s + 1 To e
            ' The stop moves the acceleration fraction of the way toward the extreme. A stop of
            ' 100, an extreme of 110 and a factor of 0.02 give 100.2.
            dSAR += dAF * (dEP - dSAR)
            If bLong Then
                ' A long stop may not rise above the lows of the two prior bars. At s + 1, both
                ' indexes point at record s.
                dSAR = Math.Min(dSAR, Math.Min(afLow(i - 1), afLow(Math.Max(s, i - 2))))
                ' A low below the stop reverses to short. The stop jumps to the last extreme high,
                ' the extreme becomes this low, and the factor resets to fSARStep.
                If afLow(i) < dSAR Then
                    bLong = False : dSAR = dEP : dEP = afLow(i) : dAF = fSARStep
                ElseIf afHigh(i) > dEP Then
                    ' A new high raises the extreme and adds fSARStep to the factor, capped at
                    ' fSARMax.
                    dEP = afHigh(i) : dAF = Math.Min(dAF + fSARStep, fSARMax)
                End If
            Else
                ' Short uses the mirror rules: the stop may not fall below the highs of the two
                ' prior bars, and a high above it reverses to long.
                dSAR = Math.Max(dSAR, Math.Max(afHigh(i - 1), afHigh(Math.Max(s, i - 2))))
                If afHigh(i) > dSAR Then
                    bLong = True : dSAR = dEP : dEP = afHigh(i) : dAF = fSARStep
                ElseIf afLow(i) < dEP Then
                    dEP = afLow(i) : dAF = Math.Min(dAF + fSARStep, fSARMax)
                End If
            End If
            adOut(i) = dSAR
        Next
        Put(afParabolicSAR, adOut, s, e, s)
        Return True
    End Function

    Public Overrides Function indRandomWalk(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lLBMin As Integer, ByVal lLBMax As Integer, ByRef afRWIHigh() As Single, ByRef afRWILow() As Single, ByRef afRWISum() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Poulos' random walk index: the largest, over lookbacks n from lLBMin to lLBMax, of
        ' (high - low n bars ago) / (ATR(n) * sqrt(n)) for afRWIHigh and (high n bars ago - low) /
        ' (ATR(n) * sqrt(n)) for afRWILow; afRWISum = afRWIHigh - afRWILow.
        If Not InRange(s, e, afHigh, afLow, afClose) OrElse lLBMin < 1 OrElse lLBMax < lLBMin OrElse Not PeriodsOK(s, e, lLBMax + 1) Then Return False
        ' Record s's true range is high - low.
        Dim adTR As Double() = TrueRange(afHigh, afLow, afClose, s, e)
        Dim adHi As Double() = NewD(e), adLo As Double() = NewD(e), adSum As Double() = NewD(e)
        For i As Integer = s + lLBMax To e
            For n As Integer = lLBMin To lLBMax
                Dim dATR As Double = 0
                ' The true ranges of the last n bars are summed afresh for each lookback.
                For j As Integer = i - n + 1 To i
                    dATR += adTR(j)
                Next
                ' dATR becomes the average true range times sqrt(n). An average of 2 over 4 bars
                ' gives 4.
                dATR = dATR / n * Math.Sqrt(n)
                ' Starting from 0 and keeping the largest ratio means a negative ratio never
                ' shows. With the dATR above, a high 6 above the low 4 bars back gives 1.5. A zero
                ' dATR gives 0.
                adHi(i) = Math.Max(adHi(i), Div(CDbl(afHigh(i)) - afLow(i - n), dATR))
                adLo(i) = Math.Max(adLo(i), Div(CDbl(afHigh(i - n)) - afLow(i), dATR))
            Next
            adSum(i) = adHi(i) - adLo(i)
        Next
        Put(afRWIHigh, adHi, s, e, s + lLBMax)
        Put(afRWILow, adLo, s, e, s + lLBMax)
        Put(afRWISum, adSum, s, e, s + lLBMax)
        Return True
    End Function

    Public Overrides Function indTrueRange(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afTrueRange() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        If Not InRange(s, e, afHigh, afLow, afClose) Then Return False
        ' TrueRange gives high - low for record s, and the larger reach to the prior close for
        ' later records.
        Put(afTrueRange, TrueRange(afHigh, afLow, afClose, s, e), s, e, s)
        Return True
    End Function

    Public Overrides Function indPriceEnvelopes(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByVal lPeriods As Integer, ByVal fPercent As Single, ByRef afHighResult() As Single, ByRef afLowResult() As Single) As Boolean
        ' Delegates with an offset of 0 and the same percent on both sides, so validation and
        ' first records are those of indMovingAverageEnvelope.
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Simple average (lPeriods) of the high raised by fPercent percent, and of the low lowered by as much.
        Return indMovingAverageEnvelope(s, e - s + 1, afHigh, afLow, lPeriods, 0, fPercent, fPercent, afHighResult, afLowResult)
    End Function

    Public Overrides Function indTradingRange(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afTradingRange() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        If Not InRange(s, e, afHigh, afLow) Then Return False
        Dim adOut As Double() = NewD(e)
        For i As Integer = s To e
            ' The range is computed in Double, so the subtraction is not rounded in Single.
            adOut(i) = CDbl(afHigh(i)) - afLow(i)
        Next
        Put(afTradingRange, adOut, s, e, s)
        Return True
    End Function

    Public Overrides Function indTradingRangeToClose(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afTradingRange() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Range over close: 100 * (high - low) / close.
        If Not InRange(s, e, afHigh, afLow, afClose) Then Return False
        Dim adOut As Double() = NewD(e)
        For i As Integer = s To e
            ' High 12, low 8 and close 50 give 8. A close of 0 gives 0.
            adOut(i) = 100 * Div(CDbl(afHigh(i)) - afLow(i), afClose(i))
        Next
        Put(afTradingRange, adOut, s, e, s)
        Return True
    End Function

    Public Overrides Function indWeightedClose(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afWeightedClose() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        If Not InRange(s, e, afHigh, afLow, afClose) Then Return False
        Dim adOut As Double() = NewD(e)
        For i As Integer = s To e
            ' The close counts twice. High 12, low 8 and close 11 give 42 / 4 = 10.5.
            adOut(i) = (CDbl(afHigh(i)) + afLow(i) + 2.0 * afClose(i)) / 4
        Next
        Put(afWeightedClose, adOut, s, e, s)
        Return True
    End Function

    Public Overrides Function indFibonacciRetracements(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef anPeaks() As Integer, ByRef anValleys() As Integer, ByRef afUpperLevel() As Single, ByRef afLowerLevel() As Single, ByRef afThreeEights() As Single, ByRef afFourEights() As Single, ByRef afFiveEights() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' From the latest peak and valley marked (non-zero) in anPeaks / anValleys up to each bar:
        ' upper = peak high, lower = valley low, and the 3/8, 4/8 and 5/8 levels between them.
        If Not InRange(s, e, afHigh, afLow) OrElse anPeaks Is Nothing OrElse anValleys Is Nothing OrElse anPeaks.Length <= e OrElse anValleys.Length <= e Then Return False
        Dim adU As Double() = NewD(e), adL As Double() = NewD(e), ad3 As Double() = NewD(e), ad4 As Double() = NewD(e), ad5 As Double() = NewD(e)
        ' nFirst starts past e. If no peak-and-valley pair is ever seen, Put writes 0 for the
        ' whole range.
        Dim nPeak As Integer = -1, nValley As Integer = -1, nFirst As Integer = e + 1
        For i As Integer = s To e
            ' Only marks inside the range count, and the latest one at or before i wins, including
            ' one at i itself.
            If anPeaks(i) <> 0 Then nPeak = i
            If anValleys(i) <> 0 Then nValley = i
            If nPeak >= 0 AndAlso nValley >= 0 Then
                If nFirst > e Then nFirst = i
                adU(i) = afHigh(nPeak) : adL(i) = afLow(nValley)
                ' A peak high of 120 and a valley low of 100 give 107.5, 110 and 112.5. The levels
                ' always run up from the valley, whichever of the two came last.
                ad3(i) = adL(i) + 3 / 8.0 * (adU(i) - adL(i))
                ad4(i) = adL(i) + 4 / 8.0 * (adU(i) - adL(i))
                ad5(i) = adL(i) + 5 / 8.0 * (adU(i) - adL(i))
            End If
        Next
        Put(afUpperLevel, adU, s, e, nFirst)
        Put(afLowerLevel, adL, s, e, nFirst)
        Put(afThreeEights, ad3, s, e, nFirst)
        Put(afFourEights, ad4, s, e, nFirst)
        Put(afFiveEights, ad5, s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indLinearRegressionSlope(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal lPeriods As Integer, ByRef afClose() As Single, ByRef afSLope() As Single, ByRef afLinRegression() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        If Not InRange(s, e, afClose) OrElse Not PeriodsOK(s, e, lPeriods) Then Return False
        Dim nFirst As Integer = s, adSlope As Double() = Nothing, adErr As Double() = Nothing
        ' Slope and end value come from the same LinReg call and share the first record s +
        ' lPeriods - 1.
        Dim adLR As Double() = LinReg(ToD(afClose, e), e, lPeriods, nFirst, adSlope, adErr)
        Put(afSLope, adSlope, s, e, nFirst)
        Put(afLinRegression, adLR, s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indChaikinMoneyFlow(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal lPeriods As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVol() As Single, ByRef afChaikinMoney() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Sum over lPeriods of close location value * volume, divided by the sum of volume.
        If Not InRange(s, e, afHigh, afLow, afClose, afVol) OrElse Not PeriodsOK(s, e, lPeriods) Then Return False
        Dim adMF As Double() = NewD(e)
        For i As Integer = s To e
            ' The close location value runs from -1 at the low to 1 at the high. A zero-range bar
            ' contributes 0.
            adMF(i) = Div((CDbl(afClose(i)) - afLow(i)) - (CDbl(afHigh(i)) - afClose(i)), CDbl(afHigh(i)) - afLow(i)) * afVol(i)
        Next
        Dim nFirst As Integer = s, nF2 As Integer = s
        adMF = MovSum(adMF, e, lPeriods, nFirst)
        ' Volume is summed over the same windows, so both sums have their first values at s +
        ' lPeriods - 1.
        Dim adV As Double() = MovSum(ToD(afVol, e), e, lPeriods, nF2)
        For i As Integer = nFirst To e
            ' A window without volume gives 0.
            adMF(i) = Div(adMF(i), adV(i))
        Next
        Put(afChaikinMoney, adMF, s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indChandeMomentumOscillator(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal lPeriods As Integer, ByRef afClose() As Single, ByRef afChandeMomentumOscillator() As Single) As Boolean
        ' This member takes the last record itself, not a count.
        Dim s As Integer = lStartRec, e As Integer = lEndRec
        ' 100 * (sum of up moves - sum of down moves) / (sum of both) over lPeriods bars.
        If Not InRange(s, e, afClose) OrElse Not PeriodsOK(s, e, lPeriods + 1) Then Return False
        Dim adUp As Double() = NewD(e), adDown As Double() = NewD(e)
        For i As Integer = s + 1 To e
            Dim dChg As Double = CDbl(afClose(i)) - afClose(i - 1)
            ' An unchanged close adds 0 to the down side.
            If dChg > 0 Then adUp(i) = dChg Else adDown(i) = -dChg
        Next
        Dim nFirst As Integer = s + 1, nF2 As Integer = s + 1
        adUp = MovSum(adUp, e, lPeriods, nFirst)
        adDown = MovSum(adDown, e, lPeriods, nF2)
        For i As Integer = nFirst To e
            ' Up moves summing 6 and down moves summing 2 give 100 * 4 / 8 = 50. A motionless
            ' window gives 0.
            adUp(i) = 100 * Div(adUp(i) - adDown(i), adUp(i) + adDown(i))
        Next
        Put(afChandeMomentumOscillator, adUp, s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indDirectionalIndexMinus(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal lPeriods As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afMinusDI() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lEndRec
        If Not InRange(s, e, afHigh, afLow, afClose) OrElse Not PeriodsOK(s, e, lPeriods + 1) Then Return False
        Dim adPDI As Double() = Nothing, adMDI As Double() = Nothing, adDX As Double() = Nothing
        ' DirMove computes all three series, and only -DI is kept, from s + lPeriods.
        DirMove(afHigh, afLow, afClose, s, e, lPeriods, adPDI, adMDI, adDX)
        Put(afMinusDI, adMDI, s, e, s + lPeriods)
        Return True
    End Function

    Public Overrides Function indDirectionalIndexPlus(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal lPeriods As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afPlusDI() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lEndRec
        If Not InRange(s, e, afHigh, afLow, afClose) OrElse Not PeriodsOK(s, e, lPeriods + 1) Then Return False
        Dim adPDI As Double() = Nothing, adMDI As Double() = Nothing, adDX As Double() = Nothing
        ' The same DirMove call as indDirectionalIndexMinus; only +DI is kept, from s + lPeriods.
        DirMove(afHigh, afLow, afClose, s, e, lPeriods, adPDI, adMDI, adDX)
        Put(afPlusDI, adPDI, s, e, s + lPeriods)
        Return True
    End Function

    Public Overrides Function indForecastOscillator(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal lPeriods1 As Integer, ByVal lPeriods2 As Integer, ByRef afClose() As Single, ByRef afForecastOscillator() As Single, ByRef afTrigger() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lEndRec
        ' 100 * (close - prior bar's time series forecast over lPeriods1) / close; the trigger is its
        ' lPeriods2 exponential average.
        If Not InRange(s, e, afClose) OrElse lPeriods2 < 1 OrElse Not PeriodsOK(s, e, lPeriods1 + lPeriods2) Then Return False
        Dim nFirst As Integer = s
        Dim adTSF As Double() = Tsf(ToD(afClose, e), e, lPeriods1, nFirst), adFO As Double() = NewD(e)
        ' The forecast for bar i is the one made at bar i - 1, so the oscillator starts one record
        ' after the first forecast, at s + lPeriods1.
        nFirst += 1
        For i As Integer = nFirst To e
            ' A close of 102 against a forecast of 100 gives about 1.96. A close of 0 gives 0.
            adFO(i) = 100 * Div(afClose(i) - adTSF(i - 1), afClose(i))
        Next
        Dim nF2 As Integer = nFirst
        Put(afForecastOscillator, adFO, s, e, nFirst)
        ' The trigger starts lPeriods2 - 1 records after the oscillator, at s + lPeriods1 +
        ' lPeriods2 - 1. The combined PeriodsOK check keeps that record in range.
        Put(afTrigger, Ema(adFO, e, lPeriods2, nF2), s, e, nF2)
        Return True
    End Function

    Public Overrides Function indKlingerOscillator(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal lPeriods As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afKlingerOscillator() As Single, ByRef afTrigger() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lEndRec
        ' Volume force (volume signed by the trend of high + low + close) : 34 minus 55 bar
        ' exponential averages; the trigger is its lPeriods exponential average.
        If Not InRange(s, e, afHigh, afLow, afClose, afVolume) OrElse lPeriods < 1 OrElse Not PeriodsOK(s, e, 55 + lPeriods) Then Return False
        Dim adVF As Double() = NewD(e)
        For i As Integer = s + 1 To e
            Dim dNow As Double = CDbl(afHigh(i)) + afLow(i) + afClose(i), dPrev As Double = CDbl(afHigh(i - 1)) + afLow(i - 1) + afClose(i - 1)
            ' A sum of high, low and close equal to the prior bar's counts as falling, so volume
            ' is negative on such bars. Record s has no prior bar and keeps 0.
            adVF(i) = If(dNow > dPrev, 1, -1) * CDbl(afVolume(i))
        Next
        Dim nF1 As Integer = s + 1, nFirst As Integer = s + 1
        ' Both averages start at s + 1. The 34-bar one is ready at s + 34 and the 55-bar one at s
        ' + 55, where the oscillator begins.
        Dim ad34 As Double() = Ema(adVF, e, 34, nF1), ad55 As Double() = Ema(adVF, e, 55, nFirst)
        For i As Integer = nFirst To e
            ad55(i) = ad34(i) - ad55(i)
        Next
        Dim nF2 As Integer = nFirst
        Put(afKlingerOscillator, ad55, s, e, nFirst)
        ' The trigger starts lPeriods - 1 records later, at s + 54 + lPeriods, which PeriodsOK(55
        ' + lPeriods) keeps in range.
        Put(afTrigger, Ema(ad55, e, lPeriods, nF2), s, e, nF2)
        Return True
    End Function

    Public Overrides Function indTimeSeriesForecast(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal lPeriods As Integer, ByRef afClose() As Single, ByRef afTimeSeriesForecast() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lEndRec
        If Not InRange(s, e, afClose) OrElse Not PeriodsOK(s, e, lPeriods) Then Return False
        Dim nFirst As Integer = s
        ' Tsf adds one slope to the line's end value, carrying it one bar past the window. The
        ' first value is at s + lPeriods - 1.
        Put(afTimeSeriesForecast, Tsf(ToD(afClose, e), e, lPeriods, nFirst), s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indMovingMinimum(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal lPeriods As Integer, ByRef afValues() As Single) As Single()
        ' The result is a new array, not a filled argument, and it is Nothing when the range or
        ' period is invalid.
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Lowest value of the last lPeriods records (fewer at the start of the range).
        Return MovingExtreme(s, e, lPeriods, afValues, False)
    End Function

    Public Overrides Function indMACrossOverCount(ByVal lStartRec As Integer, ByVal nNumRec As Integer, ByRef afClose() As Single, ByVal lPeriod As Integer, ByVal lLookBack As Integer, ByRef afMAXOverCountValues() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + nNumRec - 1
        ' Number of closes crossing the lPeriod simple average (either way) within the last lLookBack bars.
        If Not InRange(s, e, afClose) OrElse lLookBack < 1 OrElse Not PeriodsOK(s, e, lPeriod + 1) Then Return False
        Dim nFirst As Integer = s
        Dim adSma As Double() = Sma(ToD(afClose, e), e, lPeriod, nFirst), adX As Double() = NewD(e)
        For i As Integer = nFirst + 1 To e
            ' A cross is a change of side between consecutive bars that does not end on the
            ' average. Above, touching, then below counts once, at the bar that closes below.
            If Math.Sign(afClose(i) - adSma(i)) <> Math.Sign(afClose(i - 1) - adSma(i - 1)) AndAlso afClose(i) <> adSma(i) Then adX(i) = 1
        Next
        Dim adOut As Double() = NewD(e)
        For i As Integer = nFirst + 1 To e
            ' The window of lLookBack bars is cut at the first bar that can cross, so early counts
            ' cover fewer bars. Each sum is rebuilt, costing lLookBack steps per record.
            For j As Integer = Math.Max(nFirst + 1, i - lLookBack + 1) To i
                adOut(i) += adX(j)
            Next
        Next
        ' The first valid record is s + lPeriod, one past the average's first value, since a
        ' crossing needs two bars.
        Put(afMAXOverCountValues, adOut, s, e, nFirst + 1)
        Return True
    End Function

    Public Overrides Function indMovingMaximum(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal lPeriods As Integer, ByRef afValues() As Single) As Single()
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        Return MovingExtreme(s, e, lPeriods, afValues, True)
    End Function

    Public Overrides Function indSummation(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal lPeriods As Integer, ByRef afData() As Single, ByRef afSummation() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lEndRec
        If Not InRange(s, e, afData) OrElse Not PeriodsOK(s, e, lPeriods) Then Return False
        Dim nFirst As Integer = s
        ' The same moving sum as indMovingSum, but this member takes the last record rather than a
        ' count.
        Put(afSummation, MovSum(ToD(afData, e), e, lPeriods, nFirst), s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indCumulativeSum(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afCumuSum() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lEndRec
        If Not InRange(s, e, afData) Then Return False
        Dim adOut As Double() = NewD(e), dSum As Double = 0
        For i As Integer = s To e
            dSum += afData(i)
            ' The running total starts at s. Records before s are not added.
            adOut(i) = dSum
        Next
        Put(afCumuSum, adOut, s, e, s)
        Return True
    End Function

    Public Overrides Function indFracPortion(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afFraction() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lEndRec
        ' The sign of the input is kept: -2.75 gives -0.75.
        Return Each1(s, e, afData, afFraction, Function(x) x - Math.Truncate(x))
    End Function

    Public Overrides Function indInteger(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef anInteger() As Integer) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lEndRec
        If Not InRange(s, e, afData) Then Return False
        Dim anOut(e) As Integer
        For i As Integer = s To e
            ' Fix truncates toward zero: -2.75 gives -2 and 2.75 gives 2.
            anOut(i) = CInt(Fix(afData(i)))
        Next
        ' PutInt creates or grows anInteger as Put does and copies s to e.
        PutInt(anInteger, anOut, s, e)
        Return True
    End Function

    Public Overrides Function indLog(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afLog() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lEndRec
        ' Math.Log is the natural logarithm. Zero gives negative infinity and negatives give NaN,
        ' which Put stores as 0.
        Return Each1(s, e, afData, afLog, Function(x) Math.Log(x))
    End Function

    Public Overrides Function indAbsoluteValue(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afAbsolute() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lEndRec
        Return Each1(s, e, afData, afAbsolute, Function(x) Math.Abs(x))
    End Function

    Public Overrides Function indExponential(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afExp() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lEndRec
        Return Each1(s, e, afData, afExp, Function(x) Math.Exp(x))
    End Function

    Public Overrides Function indRaiseToPower(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal dblPow As Double, ByRef afData() As Single, ByRef afResult() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lEndRec
        ' Results that are not real numbers, such as a negative base with a fractional power, come
        ' out 0.
        Return Each1(s, e, afData, afResult, Function(x) Math.Pow(x, dblPow))
    End Function

    Public Overrides Function indRoundTheArray(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afRound() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lEndRec
        ' Rounds away from zero: 2.5 gives 3 and -2.5 gives -3.
        Return Each1(s, e, afData, afRound, Function(x) Math.Round(x, MidpointRounding.AwayFromZero))
    End Function

    Public Overrides Function indMidPoint(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal lPeriods As Integer, ByRef afData() As Single, ByRef afMid() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lEndRec
        ' (highest + lowest) / 2 of the last lPeriods values.
        If Not InRange(s, e, afData) OrElse Not PeriodsOK(s, e, lPeriods) Then Return False
        Dim nFirst As Integer = s, nF2 As Integer = s
        ' Both extremes cover the same window and start at s + lPeriods - 1.
        Dim adHi As Double() = Extreme(ToD(afData, e), e, lPeriods, nFirst, True), adLo As Double() = Extreme(ToD(afData, e), e, lPeriods, nF2, False)
        For i As Integer = nFirst To e
            adHi(i) = (adHi(i) + adLo(i)) / 2
        Next
        Put(afMid, adHi, s, e, nFirst)
        Return True
    End Function

    Public Overrides Function indNegateTheArray(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afNeg() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lEndRec
        Return Each1(s, e, afData, afNeg, Function(x) -x)
    End Function

    Public Overrides Function indSquareRoot(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afSqRoot() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lEndRec
        ' Negative inputs give NaN from Math.Sqrt and are stored as 0.
        Return Each1(s, e, afData, afSqRoot, Function(x) Math.Sqrt(x))
    End Function

    Public Overrides Function indSine(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afSine() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lEndRec
        Return Each1(s, e, afData, afSine, Function(x) Math.Sin(x))
    End Function

    Public Overrides Function indCoSine(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afCoSine() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lEndRec
        Return Each1(s, e, afData, afCoSine, Function(x) Math.Cos(x))
    End Function

    Public Overrides Function indTan(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afTan() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lEndRec
        Return Each1(s, e, afData, afTan, Function(x) Math.Tan(x))
    End Function

    Public Overrides Function indAddArrays(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData1() As Single, ByRef afData2() As Single, ByRef afAddition() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lEndRec
        Return Each2(s, e, afData1, afData2, afAddition, Function(x, y) x + y)
    End Function

    Public Overrides Function indSubtractArrays(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData1() As Single, ByRef afData2() As Single, ByRef afSubtract() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lEndRec
        Return Each2(s, e, afData1, afData2, afSubtract, Function(x, y) x - y)
    End Function

    Public Overrides Function indMultiplyArrays(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData1() As Single, ByRef afData2() As Single, ByRef afMultiply() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lEndRec
        Return Each2(s, e, afData1, afData2, afMultiply, Function(x, y) x * y)
    End Function

    Public Overrides Function indDivideArrays(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData1() As Single, ByRef afData2() As Single, ByRef afDivide() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lEndRec
        ' A divisor of 0 gives 0 through Div.
        Return Each2(s, e, afData1, afData2, afDivide, Function(x, y) Div(x, y))
    End Function

    Public Overrides Function indRemainder(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData1() As Single, ByRef afData2() As Single, ByRef afMod() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lEndRec
        ' This is truncated division, so the remainder takes the sign of the dividend: -7 and 3
        ' give -1. A divisor of 0 gives 0.
        Return Each2(s, e, afData1, afData2, afMod, Function(x, y) If(y = 0, 0, x - y * Math.Truncate(x / y)))
    End Function

    Public Overrides Function indMode(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal lPeriods As Integer, ByVal lType As Integer, ByRef afData() As Single, ByRef afMode() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lEndRec
        ' Most frequent value among the last lPeriods values (values compared after rounding to
        ' lType decimals, 0 when lType is negative); ties go to the most recent value.
        If Not InRange(s, e, afData) OrElse Not PeriodsOK(s, e, lPeriods) Then Return False
        ' The number of decimals is clamped to 0 through 7.
        Dim nDec As Integer = Math.Max(0, Math.Min(lType, 7)), adOut As Double() = NewD(e)
        For i As Integer = s + lPeriods - 1 To e
            Dim nBest As Integer = 0
            ' Candidates are tried from the newest value back, and only a strictly higher count
            ' replaces the best. Among tied values the most recent therefore wins: window 1, 2, 2,
            ' 1 (oldest first) gives 1. Counting each candidate against the whole window costs
            ' lPeriods squared steps per record.
            For j As Integer = i To i - lPeriods + 1 Step -1
                Dim nCount As Integer = 0, dVal As Double = Math.Round(afData(j), nDec)
                For k As Integer = i - lPeriods + 1 To i
                    If Math.Round(afData(k), nDec) = dVal Then nCount += 1
                Next
                If nCount > nBest Then nBest = nCount : adOut(i) = dVal
            Next
        Next
        ' The first value is at s + lPeriods - 1, the end of the first full window.
        Put(afMode, adOut, s, e, s + lPeriods - 1)
        Return True
    End Function

    Public Overrides Function indACoSine(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afACoSine() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lEndRec
        ' Inputs outside -1 to 1 give NaN, which is stored as 0.
        Return Each1(s, e, afData, afACoSine, Function(x) Math.Acos(x))
    End Function

    Public Overrides Function indASine(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afASine() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lEndRec
        ' Inputs outside -1 to 1 give NaN, which is stored as 0.
        Return Each1(s, e, afData, afASine, Function(x) Math.Asin(x))
    End Function

    Public Overrides Function indATan(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afATan() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lEndRec
        Return Each1(s, e, afData, afATan, Function(x) Math.Atan(x))
    End Function

    Public Overrides Function indATan2(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData1() As Single, ByRef afData2() As Single, ByRef afATan2() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lEndRec
        ' The first series is the y and the second the x of Math.Atan2, so the result keeps the
        ' quadrant of the pair.
        Return Each2(s, e, afData1, afData2, afATan2, Function(y, x) Math.Atan2(y, x))
    End Function

    Public Overrides Function indCoSineH(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afCoSineH() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lEndRec
        Return Each1(s, e, afData, afCoSineH, Function(x) Math.Cosh(x))
    End Function

    Public Overrides Function indSineH(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afSineH() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lEndRec
        Return Each1(s, e, afData, afSineH, Function(x) Math.Sinh(x))
    End Function

    Public Overrides Function indTanH(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afTanH() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lEndRec
        Return Each1(s, e, afData, afTanH, Function(x) Math.Tanh(x))
    End Function

    Public Overrides Function indLog10(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afLogTen() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lEndRec
        ' Zero and negative inputs have no real log10 and come out 0.
        Return Each1(s, e, afData, afLogTen, Function(x) Math.Log10(x))
    End Function

    Public Overrides Function indVolatilityBreakoutRange(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriods As Integer, ByVal fRange As Single, ByRef afUpper() As Single, ByRef afLower() As Single, ByRef afRange() As Single) As Boolean
        Dim s As Integer = lStartRec, e As Integer = lStartRec + lNumRec - 1
        ' Prior close plus/minus fRange times the prior bar's lPeriods average true range;
        ' afRange (when given) receives fRange * ATR.
        If Not InRange(s, e, afHigh, afLow, afClose) OrElse Not PeriodsOK(s, e, lPeriods + 1) Then Return False
        Dim nFirst As Integer = s
        ' The ATR comes from the Wilder helper and is ready at s + lPeriods - 1. Record s
        ' contributes high - low.
        Dim adATR As Double() = Wilder(TrueRange(afHigh, afLow, afClose, s, e), e, lPeriods, nFirst)
        Dim adUp As Double() = NewD(e), adLow As Double() = NewD(e), adRange As Double() = NewD(e)
        ' Each bar's bands come from the prior bar's close and ATR, so they exist from s +
        ' lPeriods. fRange 2 with a prior ATR of 1.5 and a prior close of 50 gives 53 and 47.
        For i As Integer = nFirst + 1 To e
            adRange(i) = fRange * adATR(i - 1)
            adUp(i) = afClose(i - 1) + adRange(i)
            adLow(i) = afClose(i - 1) - adRange(i)
        Next
        Put(afUpper, adUp, s, e, nFirst + 1)
        Put(afLower, adLow, s, e, nFirst + 1)
        Put(afRange, adRange, s, e, nFirst + 1)
        Return True
    End Function

#Region "Shared series helpers"
    ' Every helper works on Double copies indexed like the caller's arrays (0 to e). nFirst is the
    ' first index holding a valid value: on entry for the input, on return for the result.

    ''' <summary>True when the range is not empty and every series holds the records lStartRec to lEndRec.</summary>
    Private Shared Function InRange(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal ParamArray aafData As Single()()) As Boolean
        ' A negative start would index before the arrays, and a count of zero or less puts the end
        ' before the start.
        If lStartRec < 0 OrElse lEndRec < lStartRec Then Return False
        For Each afData As Single() In aafData
            ' A Nothing series fails the test rather than being skipped.
            If afData Is Nothing OrElse afData.Length <= lEndRec Then Return False
        Next
        Return True
    End Function

    ''' <summary>True when each period is at least one and no longer than the range.</summary>
    Private Shared Function PeriodsOK(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal ParamArray alPeriods() As Integer) As Boolean
        For Each lPeriods As Integer In alPeriods
            ' The range length is lEndRec - lStartRec + 1, so records 5 to 14 admit periods 1 to
            ' 10.
            If lPeriods < 1 OrElse lPeriods > lEndRec - lStartRec + 1 Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Indexes 0 to e are copied, not just the range, so helpers can use the caller's indexes
    ''' unchanged. The source must hold index e.
    ''' </summary>
    Private Shared Function ToD(ByVal afData() As Single, ByVal e As Integer) As Double()
        Dim adData(e) As Double
        For i As Integer = 0 To e
            adData(i) = afData(i)
        Next
        Return adData
    End Function

    ''' <summary>
    ''' e is the last index, so the array holds e + 1 zeros, and helper results line up with the
    ''' caller's records.
    ''' </summary>
    Private Shared Function NewD(ByVal e As Integer) As Double()
        Dim adData(e) As Double
        Return adData
    End Function

    ''' <summary>
    ''' Every ratio in this library goes through here, so a zero denominator gives 0 rather than
    ''' infinity or NaN.
    ''' </summary>
    Private Shared Function Div(ByVal dNum As Double, ByVal dDen As Double) As Double
        If dDen = 0 Then Return 0
        Return dNum / dDen
    End Function

    ''' <summary>
    ''' Writes the result for records s to e into afOut (grown to e + 1 records when shorter);
    ''' records before nFirst, which have no value yet, get 0.
    ''' </summary>
    Private Shared Sub Put(ByRef afOut() As Single, ByVal adData() As Double, ByVal s As Integer, ByVal e As Integer, ByVal nFirst As Integer)
        ' A missing output becomes a new array of e + 1 zeros, and a short one is grown with its
        ' values kept. A longer one keeps its size, along with its records before s and after e.
        If afOut Is Nothing Then
            ReDim afOut(e)
        ElseIf afOut.Length <= e Then
            ReDim Preserve afOut(e)
        End If
        For i As Integer = s To e
            ' Records before nFirst, and NaN or infinite values such as a log of 0, are stored as
            ' 0.
            If i >= nFirst AndAlso Not Double.IsNaN(adData(i)) AndAlso Not Double.IsInfinity(adData(i)) Then
                afOut(i) = CSng(adData(i))
            Else
                afOut(i) = 0
            End If
        Next
    End Sub

    ''' <summary>
    ''' The running sum starts at nFirst. Each step adds the newest value and, once the window is
    ''' full, drops the value p records back, so the cost per record does not depend on p. With
    ''' nFirst 3 and p 3, the first average covers records 3 to 5 and is stored at 5, and nFirst
    ''' becomes 5. If nFirst + p - 1 lies past e, nothing is written and nFirst returns past e.
    ''' </summary>
    Private Shared Function Sma(ByVal adData() As Double, ByVal e As Integer, ByVal p As Integer, ByRef nFirst As Integer) As Double()
        Dim adOut As Double() = NewD(e), dSum As Double = 0
        For i As Integer = nFirst To e
            dSum += adData(i)
            ' Values before nFirst were never added, so nothing is removed for them.
            If i - p >= nFirst Then dSum -= adData(i - p)
            If i >= nFirst + p - 1 Then adOut(i) = dSum / p
        Next
        nFirst += p - 1
        Return adOut
    End Function

    Private Shared Function MovSum(ByVal adData() As Double, ByVal e As Integer, ByVal p As Integer, ByRef nFirst As Integer) As Double()
        ' The sum is the average times p, so it carries the average's rounding and shares its
        ' first record.
        Dim adOut As Double() = Sma(adData, e, p, nFirst)
        For i As Integer = nFirst To e
            adOut(i) *= p
        Next
        Return adOut
    End Function

    ''' <summary>Exponential average with weight 2 / (p + 1), seeded with the simple average of the first p values.</summary>
    Private Shared Function Ema(ByVal adData() As Double, ByVal e As Integer, ByVal p As Integer, ByRef nFirst As Integer) As Double()
        ' p 9 weighs each new value 0.2.
        Return Smooth(adData, e, p, nFirst, 2.0 / (p + 1))
    End Function

    ''' <summary>Wilder's average (weight 1 / p), seeded like Ema.</summary>
    Private Shared Function Wilder(ByVal adData() As Double, ByVal e As Integer, ByVal p As Integer, ByRef nFirst As Integer) As Double()
        ' p 14 weighs each new value 1 / 14, slower than Ema's 2 / 15 for the same p.
        Return Smooth(adData, e, p, nFirst, 1.0 / p)
    End Function

    Private Shared Function Smooth(ByVal adData() As Double, ByVal e As Integer, ByVal p As Integer, ByRef nFirst As Integer, ByVal dK As Double) As Double()
        Dim nStart As Integer = nFirst
        Dim adOut As Double() = Sma(adData, e, p, nFirst)
        ' The recursion starts one record after the seed average, and each value moves the
        ' fraction dK of the way toward the new input. The nFirst set by Sma is therefore also the
        ' result's first record.
        For i As Integer = nFirst + 1 To e
            adOut(i) = adOut(i - 1) + dK * (adData(i) - adOut(i - 1))
        Next
        Return adOut
    End Function

    ''' <summary>Linearly weighted average, the newest value weighing p.</summary>
    Private Shared Function Wma(ByVal adData() As Double, ByVal e As Integer, ByVal p As Integer, ByRef nFirst As Integer) As Double()
        ' dDen is 1 + 2 + ... + p, so p 3 gives 6.
        Dim adOut As Double() = NewD(e), dDen As Double = p * (p + 1) / 2.0
        For i As Integer = nFirst + p - 1 To e
            Dim dSum As Double = 0
            For j As Integer = 0 To p - 1
                dSum += adData(i - j) * (p - j)
            Next
            adOut(i) = dSum / dDen
        Next
        nFirst += p - 1
        Return adOut
    End Function

    ''' <summary>Population variance over p values.</summary>
    Private Shared Function Variance(ByVal adData() As Double, ByVal e As Integer, ByVal p As Integer, ByRef nFirst As Integer) As Double()
        Dim adOut As Double() = NewD(e)
        ' Each window takes two passes, the mean and then the squared deviations. The window sums
        ' are rebuilt, not slid along.
        For i As Integer = nFirst + p - 1 To e
            Dim dSum As Double = 0, dSq As Double = 0
            For j As Integer = i - p + 1 To i
                dSum += adData(j)
            Next
            Dim dMean As Double = dSum / p
            For j As Integer = i - p + 1 To i
                dSq += (adData(j) - dMean) ^ 2
            Next
            adOut(i) = dSq / p
        Next
        nFirst += p - 1
        Return adOut
    End Function

    Private Shared Function StdDev(ByVal adData() As Double, ByVal e As Integer, ByVal p As Integer, ByRef nFirst As Integer) As Double()
        Dim nStart As Integer = nFirst
        Dim adOut As Double() = Variance(adData, e, p, nFirst)
        For i As Integer = nFirst To e
            adOut(i) = Math.Sqrt(adOut(i))
        Next
        Return adOut
    End Function

    ''' <summary>Highest (bMax) or lowest value of the last p values.</summary>
    Private Shared Function Extreme(ByVal adData() As Double, ByVal e As Integer, ByVal p As Integer, ByRef nFirst As Integer, ByVal bMax As Boolean) As Double()
        Dim adOut As Double() = NewD(e)
        For i As Integer = nFirst + p - 1 To e
            ' The window starts at the newest value and compares the p - 1 values before it.
            Dim dExt As Double = adData(i)
            For j As Integer = i - p + 1 To i - 1
                If (bMax AndAlso adData(j) > dExt) OrElse (Not bMax AndAlso adData(j) < dExt) Then dExt = adData(j)
            Next
            adOut(i) = dExt
        Next
        nFirst += p - 1
        Return adOut
    End Function

    ''' <summary>
    ''' Least-squares line over the last p values against x = 0 to p - 1: returns the line's value at
    ''' the newest bar and fills the slope and the standard error of the estimate (p - 2 degrees of freedom).
    ''' </summary>
    Private Shared Function LinReg(ByVal adData() As Double, ByVal e As Integer, ByVal p As Integer, ByRef nFirst As Integer, ByRef adSlope As Double(), ByRef adStdErr As Double()) As Double()
        Dim adOut As Double() = NewD(e)
        adSlope = NewD(e) : adStdErr = NewD(e)
        ' The sums of x = 0 to p - 1 and of x squared are the same for every window, so they are
        ' computed once. p 3 gives 3 and 5.
        Dim dSx As Double = p * (p - 1) / 2.0, dSxx As Double = (p - 1) * p * (2 * p - 1) / 6.0
        For i As Integer = nFirst + p - 1 To e
            Dim dSy As Double = 0, dSxy As Double = 0
            For j As Integer = 0 To p - 1
                dSy += adData(i - p + 1 + j)
                dSxy += j * adData(i - p + 1 + j)
            Next
            ' For p 1 the denominator is 0 and Div gives a slope of 0, so the end value is the
            ' single input.
            Dim dB As Double = Div(p * dSxy - dSx * dSy, p * dSxx - dSx * dSx)
            Dim dA As Double = (dSy - dB * dSx) / p
            adSlope(i) = dB
            ' The end value is the line at x = p - 1, the newest bar.
            adOut(i) = dA + dB * (p - 1)
            ' Fewer than three points leave no degrees of freedom, so the error stays 0.
            If p > 2 Then
                Dim dRes As Double = 0
                For j As Integer = 0 To p - 1
                    dRes += (adData(i - p + 1 + j) - (dA + dB * j)) ^ 2
                Next
                ' Values 1, 2, 4 leave residuals 1/6, -1/3 and 1/6, a squared sum of 1/6, and an
                ' error of sqrt(1/6), about 0.41.
                adStdErr(i) = Math.Sqrt(dRes / (p - 2))
            End If
        Next
        nFirst += p - 1
        Return adOut
    End Function

    ''' <summary>True range; the first record has no prior close and uses high - low.</summary>
    Private Shared Function TrueRange(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal s As Integer, ByVal e As Integer) As Double()
        Dim adOut As Double() = NewD(e)
        For i As Integer = s To e
            If i = s Then
                adOut(i) = CDbl(afHigh(i)) - afLow(i)
            Else
                ' High 10, low 8 and a prior close of 7 give 10 - 7 = 3.
                adOut(i) = Math.Max(afHigh(i), afClose(i - 1)) - Math.Min(afLow(i), afClose(i - 1))
            End If
        Next
        Return adOut
    End Function

    ''' <summary>Wilder's directional movement: +DI, -DI and DX, valid from s + p.</summary>
    Private Shared Sub DirMove(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal s As Integer, ByVal e As Integer, ByVal p As Integer, ByRef adPlusDI As Double(), ByRef adMinusDI As Double(), ByRef adDX As Double())
        Dim adTR As Double() = TrueRange(afHigh, afLow, afClose, s, e), adPDM As Double() = NewD(e), adMDM As Double() = NewD(e)
        adPlusDI = NewD(e) : adMinusDI = NewD(e) : adDX = NewD(e)
        For i As Integer = s + 1 To e
            Dim dUp As Double = CDbl(afHigh(i)) - afHigh(i - 1), dDown As Double = CDbl(afLow(i - 1)) - afLow(i)
            ' Only the larger of the up and down moves counts, and only when it is positive. Equal
            ' moves give neither.
            If dUp > dDown AndAlso dUp > 0 Then adPDM(i) = dUp
            If dDown > dUp AndAlso dDown > 0 Then adMDM(i) = dDown
        Next
        Dim dTR As Double = 0, dPDM As Double = 0, dMDM As Double = 0
        For i As Integer = s + 1 To e
            ' The first p moves, s + 1 to s + p, are added up. After that, each total loses a p-th
            ' of itself before the new value is added. The DIs are ratios of these totals, so the
            ' scaling cancels.
            If i <= s + p Then
                dTR += adTR(i) : dPDM += adPDM(i) : dMDM += adMDM(i)
            Else
                dTR += adTR(i) - dTR / p : dPDM += adPDM(i) - dPDM / p : dMDM += adMDM(i) - dMDM / p
            End If
            If i >= s + p Then
                adPlusDI(i) = 100 * Div(dPDM, dTR)
                adMinusDI(i) = 100 * Div(dMDM, dTR)
                ' +DI 30 and -DI 10 give DX 50. Both at 0 give 0.
                adDX(i) = 100 * Div(Math.Abs(adPlusDI(i) - adMinusDI(i)), adPlusDI(i) + adMinusDI(i))
            End If
        Next
    End Sub

    ''' <summary>Accumulation/distribution line: running sum of the close location value times volume.</summary>
    Private Shared Function AccDist(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal afVolume() As Single, ByVal s As Integer, ByVal e As Integer) As Double()
        Dim adOut As Double() = NewD(e), dAD As Double = 0
        For i As Integer = s To e
            ' High 12, low 8, close 11 and volume 1000 add (3 - 1) / 4 * 1000 = 500.
            dAD += Div((CDbl(afClose(i)) - afLow(i)) - (CDbl(afHigh(i)) - afClose(i)), CDbl(afHigh(i)) - afLow(i)) * afVolume(i)
            adOut(i) = dAD
        Next
        Return adOut
    End Function

    ''' <summary>Relative strength index of a series with Wilder's smoothing, valid from nFirst + p.</summary>
    Private Shared Function Rsi(ByVal adData() As Double, ByVal e As Integer, ByVal p As Integer, ByRef nFirst As Integer) As Double()
        Dim adUp As Double() = NewD(e), adDown As Double() = NewD(e)
        ' Changes start one after nFirst, since each needs the prior value.
        For i As Integer = nFirst + 1 To e
            Dim dChg As Double = adData(i) - adData(i - 1)
            If dChg > 0 Then adUp(i) = dChg Else adDown(i) = -dChg
        Next
        nFirst += 1
        ' Both averages start at the first change and end at the same record, the original nFirst
        ' + p.
        Dim nF2 As Integer = nFirst
        adUp = Wilder(adUp, e, p, nFirst)
        adDown = Wilder(adDown, e, p, nF2)
        Dim adOut As Double() = NewD(e)
        For i As Integer = nFirst To e
            ' A window with no movement at all gives 50, as do equal average gains and losses.
            adOut(i) = If(adUp(i) + adDown(i) = 0, 50, 100 * adUp(i) / (adUp(i) + adDown(i)))
        Next
        Return adOut
    End Function

    ''' <summary>Wilder's swing index for record i (i &gt; 0) with limit move fLimit.</summary>
    Private Shared Function SwingIdx(ByVal afOpen() As Single, ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal i As Integer, ByVal fLimit As Single) As Double
        Dim dC As Double = afClose(i), dCy As Double = afClose(i - 1), dOpen As Double = afOpen(i), dOy As Double = afOpen(i - 1)
        Dim dH As Double = afHigh(i), dL As Double = afLow(i)
        Dim dA As Double = Math.Abs(dH - dCy), dB As Double = Math.Abs(dL - dCy), dHL As Double = dH - dL, dCO As Double = Math.Abs(dCy - dOy)
        Dim dR As Double
        ' R follows whichever is largest: the distance from the prior close to the high, to the
        ' low, or the bar's range. The earlier test wins ties.
        If dA >= dB AndAlso dA >= dHL Then
            dR = dA - 0.5 * dB + 0.25 * dCO
        ElseIf dB >= dA AndAlso dB >= dHL Then
            dR = dB - 0.5 * dA + 0.25 * dCO
        Else
            dR = dHL + 0.25 * dCO
        End If
        ' The last factor is the larger of those two distances over the limit move.
        Return 50 * Div((dC - dCy) + 0.5 * (dC - dOpen) + 0.25 * (dCy - dOy), dR) * Div(Math.Max(dA, dB), fLimit)
    End Function

    ''' <summary>Relative volatility index (Dorsey) of one series: standard deviation split by up and down closes.</summary>
    Private Shared Function Rvi(ByVal adData() As Double, ByVal e As Integer, ByVal p As Integer, ByVal lStdDevPeriods As Integer, ByRef nFirst As Integer) As Double()
        Dim nF As Integer = nFirst
        Dim adSD As Double() = StdDev(adData, e, lStdDevPeriods, nF)
        Dim adUp As Double() = NewD(e), adDown As Double() = NewD(e)
        ' Comparisons need the prior value, so the first record is at least nFirst + 1, even when
        ' lStdDevPeriods is 1.
        nF = Math.Max(nF, nFirst + 1)
        For i As Integer = nF To e
            ' The deviation goes to the up side on a rise, to the down side on a fall, and to
            ' neither when unchanged.
            If adData(i) > adData(i - 1) Then adUp(i) = adSD(i) Else If adData(i) < adData(i - 1) Then adDown(i) = adSD(i)
        Next
        Dim nF2 As Integer = nF
        adUp = Wilder(adUp, e, p, nF)
        adDown = Wilder(adDown, e, p, nF2)
        Dim adOut As Double() = NewD(e)
        For i As Integer = nF To e
            adOut(i) = If(adUp(i) + adDown(i) = 0, 50, 100 * adUp(i) / (adUp(i) + adDown(i)))
        Next
        ' The first valid record handed back is the original nFirst + max(lStdDevPeriods - 1, 1) +
        ' p - 1.
        nFirst = nF
        Return adOut
    End Function
#End Region

#Region "More helpers"
    Private Shared Function Typical(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal s As Integer, ByVal e As Integer) As Double()
        Dim adOut As Double() = NewD(e)
        For i As Integer = s To e
            ' High 12, low 8 and close 10 give 10.
            adOut(i) = (CDbl(afHigh(i)) + afLow(i) + afClose(i)) / 3
        Next
        Return adOut
    End Function

    ''' <summary>Commodity channel index: (typical price - its average) / (0.015 * mean deviation).</summary>
    Private Shared Function Cci(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal s As Integer, ByVal e As Integer, ByVal p As Integer) As Double()
        Dim adTP As Double() = Typical(afHigh, afLow, afClose, s, e), nFirst As Integer = s
        Dim adSma As Double() = Sma(adTP, e, p, nFirst), adOut As Double() = NewD(e)
        For i As Integer = nFirst To e
            Dim dDev As Double = 0
            For j As Integer = i - p + 1 To i
                ' The mean deviation is taken around the current window's average, not each bar's
                ' own average.
                dDev += Math.Abs(adTP(j) - adSma(i))
            Next
            ' A typical price 3 above its average, with a mean deviation of 1, gives 3 / 0.015 =
            ' 200.
            adOut(i) = Div(adTP(i) - adSma(i), 0.015 * dDev / p)
        Next
        Return adOut
    End Function

    ''' <summary>
    ''' Positive (bPositive) or negative volume index: starts at 1000 and moves with the close's
    ''' percent change only on bars whose volume rose (positive) or fell (negative).
    ''' </summary>
    Private Shared Function VolIndex(ByVal s As Integer, ByVal e As Integer, ByVal afClose() As Single, ByVal afVolume() As Single, ByRef afOut() As Single, ByVal bPositive As Boolean) As Boolean
        If Not InRange(s, e, afClose, afVolume) Then Return False
        Dim adOut As Double() = NewD(e)
        ' The index starts at 1000 on record s.
        adOut(s) = 1000
        For i As Integer = s + 1 To e
            adOut(i) = adOut(i - 1)
            If (bPositive AndAlso afVolume(i) > afVolume(i - 1)) OrElse (Not bPositive AndAlso afVolume(i) < afVolume(i - 1)) Then
                ' A qualifying bar scales the index by the close's change: 1000 with a close going
                ' from 50 to 51 becomes 1020. A prior close of 0 leaves it unchanged.
                adOut(i) += adOut(i - 1) * Div(CDbl(afClose(i)) - afClose(i - 1), afClose(i - 1))
            End If
        Next
        Put(afOut, adOut, s, e, s)
        Return True
    End Function

    ''' <summary>TRIX: one-bar percent change of the triple exponential average.</summary>
    Private Shared Function Trix(ByVal adData() As Double, ByVal e As Integer, ByVal p As Integer, ByRef nFirst As Integer) As Double()
        ' Each nested average seeds from the previous one's first value, moving nFirst by p - 1
        ' three times.
        Dim adE3 As Double() = Ema(Ema(Ema(adData, e, p, nFirst), e, p, nFirst), e, p, nFirst), adOut As Double() = NewD(e)
        For i As Integer = nFirst + 1 To e
            ' This is the percent change of the triple average, so an average of 100 moving to 101
            ' gives 1.
            adOut(i) = 100 * Div(adE3(i) - adE3(i - 1), adE3(i - 1))
        Next
        nFirst += 1
        Return adOut
    End Function

    ''' <summary>Time series forecast: the regression line over p bars carried one bar ahead.</summary>
    Private Shared Function Tsf(ByVal adData() As Double, ByVal e As Integer, ByVal p As Integer, ByRef nFirst As Integer) As Double()
        Dim adSlope As Double() = Nothing, adErr As Double() = Nothing
        Dim adOut As Double() = LinReg(adData, e, p, nFirst, adSlope, adErr)
        For i As Integer = nFirst To e
            ' Adding one slope carries the line from x = p - 1 to x = p.
            adOut(i) += adSlope(i)
        Next
        Return adOut
    End Function

    Private Shared Sub PutInt(ByRef anOut() As Integer, ByVal anData() As Integer, ByVal s As Integer, ByVal e As Integer)
        If anOut Is Nothing Then
            ReDim anOut(e)
        ElseIf anOut.Length <= e Then
            ReDim Preserve anOut(e)
        End If
        ' Every record from s to e is copied unchanged; unlike Put, there is no first index or
        ' value screening.
        For i As Integer = s To e
            anOut(i) = anData(i)
        Next
    End Sub

    ''' <summary>Highest (bMax) or lowest of the last lPeriods values, over fewer values at the start of the range.</summary>
    Private Shared Function MovingExtreme(ByVal s As Integer, ByVal e As Integer, ByVal lPeriods As Integer, ByVal afValues() As Single, ByVal bMax As Boolean) As Single()
        ' Nothing signals invalid input. The period is not checked against the range, so a longer
        ' period just uses every record back to s.
        If Not InRange(s, e, afValues) OrElse lPeriods < 1 Then Return Nothing
        Dim afOut(e) As Single
        For i As Integer = s To e
            Dim fExt As Single = afValues(i)
            ' j never goes below s, so early windows are shorter: lPeriods 5 at s + 1 looks only
            ' at s and s + 1.
            For j As Integer = Math.Max(s, i - lPeriods + 1) To i - 1
                If (bMax AndAlso afValues(j) > fExt) OrElse (Not bMax AndAlso afValues(j) < fExt) Then fExt = afValues(j)
            Next
            afOut(i) = fExt
        Next
        Return afOut
    End Function

    ''' <summary>Applies fn to each record from s to e (values without a real result give 0).</summary>
    Private Shared Function Each1(ByVal s As Integer, ByVal e As Integer, ByVal afData() As Single, ByRef afOut() As Single, ByVal fn As Func(Of Double, Double)) As Boolean
        If Not InRange(s, e, afData) Then Return False
        Dim adOut As Double() = NewD(e)
        For i As Integer = s To e
            ' fn sees each value widened to Double.
            adOut(i) = fn(afData(i))
        Next
        ' Results without a real value come out 0 through Put.
        Put(afOut, adOut, s, e, s)
        Return True
    End Function

    Private Shared Function Each2(ByVal s As Integer, ByVal e As Integer, ByVal afData1() As Single, ByVal afData2() As Single, ByRef afOut() As Single, ByVal fn As Func(Of Double, Double, Double)) As Boolean
        If Not InRange(s, e, afData1, afData2) Then Return False
        Dim adOut As Double() = NewD(e)
        For i As Integer = s To e
            ' Both values are widened to Double before fn runs, and Put screens the results as in
            ' Each1.
            adOut(i) = fn(afData1(i), afData2(i))
        Next
        Put(afOut, adOut, s, e, s)
        Return True
    End Function
#End Region

End Class
