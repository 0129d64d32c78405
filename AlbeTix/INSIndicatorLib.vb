' Declares the COM-visible contract for a library of numeric series functions over Single arrays.
' Each member takes a start record, then either a record count or an end record, then one or more
' input arrays and Integer, Single or Double settings. Most members return a Boolean and write
' their results into ByRef output arrays; a few return the result directly instead. Callers such
' as INSMeasure.Transform receive an implementation and pass in their own arrays. Because the
' arrays are ByRef, an implementation may replace the caller's array object as well as fill it.
' Option Strict forces explicit narrowing conversions at call sites.
Option Strict On
Option Explicit On
''' <summary>
''' The fixed Guid gives the interface a stable identity under COM interop, and COM clients bind to
''' members by their order, so changing the Guid or reordering members changes the contract those
''' clients see.
''' </summary>
<System.Runtime.InteropServices.Guid("9894F5A9-6671-41D7-BDE7-59C915E49DBB")> _
Public Interface INSIndicatorLib
    ''' <summary>
    ''' Takes high, low, close and volume with no period argument, so the span of records is set
    ''' only by lStartRec and lNumRec, and afAccumDist receives the result.
    ''' </summary>
    Function indAccumDist(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afAccumDist() As Single) As Boolean
    ''' <summary>
    ''' One lPeriods value drives four ByRef outputs, so a caller must supply arrays for afADX,
    ''' afADXR, afPlusDIp and afMinusDIp even when only one of them is wanted.
    ''' </summary>
    Function indADX(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afADX() As Single, ByRef afADXR() As Single, ByRef afPlusDIp() As Single, ByRef afMinusDIp() As Single) As Boolean
    ''' <summary>
    ''' Mirrors indBullPower, taking the low series where that member takes the high series; both
    ''' share one period and one output.
    ''' </summary>
    Function indBearPower(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afBearPower() As Single) As Boolean
    Function indBullPower(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afBullPower() As Single) As Boolean
    ''' <summary>
    ''' indCCI and indCCINirvana share the same parameter shape and differ only in the period being
    ''' named lPeriods here and nPeriods there, so either can be swapped in at a call site without
    ''' changing the arguments.
    ''' </summary>
    Function indCCI(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afCCI() As Single) As Boolean
    Function indCCINirvana(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal nPeriods As Integer, ByRef afCCI() As Single) As Boolean
    ''' <summary>
    ''' Uses the same four inputs as indAccumDist with no period argument, writing into
    ''' afChaikinOsc.
    ''' </summary>
    Function indChaikinOsc(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afChaikinOsc() As Single) As Boolean
    ''' <summary>
    ''' Takes a generic afValues series rather than a named price field, so any array can be passed
    ''' as input, including the output of another member of this interface.
    ''' </summary>
    Function indExpMovAvg(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues() As Single, ByVal lPeriods As Integer, ByRef afExpMovAvg() As Single) As Boolean
    ''' <summary>
    ''' The only price input is named afHigh, yet any Single series can be passed in that slot. The
    ''' two periods are numbered rather than named short and long, so their order must match what
    ''' the implementation expects.
    ''' </summary>
    Function indMACD(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByVal lPeriod1 As Integer, ByVal lPeriod2 As Integer, ByRef afMACD() As Single) As Boolean
    Function indMomentum(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afMomentum() As Single) As Boolean
    ''' <summary>
    ''' Its output parameter is named afAccumDist, the same name indAccumDist uses, so the parameter
    ''' name alone does not show which member filled an array.
    ''' </summary>
    Function indMoneyFlowIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByVal lPeriods As Integer, ByRef afAccumDist() As Single) As Boolean
    ''' <summary>
    ''' indNegVolumeIndexExp and indPosVolumeIndexExp share the close-and-volume shape of
    ''' indNegVolumeIndex and indPosVolumeIndex further down. The two pairs differ only in member
    ''' name and in spelling afVolume versus afVol.
    ''' </summary>
    Function indNegVolumeIndexExp(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afNegVolume() As Single) As Boolean
    Function indPosVolumeIndexExp(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afPosVolume() As Single) As Boolean
    ''' <summary>
    ''' Takes close and volume and writes one output, with no period argument.
    ''' </summary>
    Function indOnBalanceVol(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOBVolume() As Single) As Boolean
    Function indPriceRateOfChange(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afROC() As Single) As Boolean
    ''' <summary>
    ''' Takes an Integer array, anTBO, ahead of the close series, unlike the Single inputs
    ''' elsewhere, and fills two outputs, afSlope and afIntercept, from one lPeriods value.
    ''' </summary>
    Function indLeastSquaresFit(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef anTBO() As Integer, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afSlope() As Single, ByRef afIntercept() As Single) As Boolean
    Function indRelStrengthIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afRSI() As Single) As Boolean
    ''' <summary>
    ''' indExpMovAvg, indSimpleMovAvg, indStdDev, indStdErrReg, indVariance and indWeightedMovAvg
    ''' all share the shape values, period, output, so the same argument list fits each of them.
    ''' </summary>
    Function indSimpleMovAvg(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues() As Single, ByVal lPeriods As Integer, ByRef afMovAvg() As Single) As Boolean
    Function indStdDev(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues() As Single, ByVal lPeriods As Integer, ByRef afStdDev() As Single) As Boolean
    Function indStdErrReg(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues() As Single, ByVal lPeriods As Integer, ByRef afStdErr() As Single) As Boolean
    ''' <summary>
    ''' Three periods are passed in the order K, K-slow, D, followed by two outputs, afKPerc then
    ''' afDPerc. All three periods are Integer, so swapping two of them is not caught by the
    ''' compiler.
    ''' </summary>
    Function indStochastic(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriodK As Integer, ByVal lPeriodKSlow As Integer, ByVal lPeriodD As Integer, ByRef afKPerc() As Single, ByRef afDPerc() As Single) As Boolean
    ''' <summary>
    ''' indTrix and indTrixMomentum share the same shape: close, one period, one output.
    ''' </summary>
    Function indTrix(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afTrix() As Single) As Boolean
    Function indTrixMomentum(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afTrixMomentum() As Single) As Boolean
    Function indVariance(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues() As Single, ByVal lPeriods As Integer, ByRef afVariance() As Single) As Boolean
    ''' <summary>
    ''' lType is a plain Integer rather than one of the enumerations used elsewhere, so the compiler
    ''' puts no limit on the values a caller passes. The open series is also taken alongside high,
    ''' low, close and volume.
    ''' </summary>
    Function indVolAccumulation(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByVal lPeriods As Integer, ByVal lType As Integer, ByRef afVolAccumulation() As Single) As Boolean
    ''' <summary>
    ''' indVolOsc and indPercentageVolumeOscillator take the same volume series and two numbered
    ''' periods, and differ only in member and output names.
    ''' </summary>
    Function indVolOsc(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afVolume() As Single, ByVal lPeriods1 As Integer, ByVal lPeriods2 As Integer, ByRef afVolOsc() As Single) As Boolean
    Function indWeightedMovAvg(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues() As Single, ByVal lPeriods As Integer, ByRef afWeightedMovAvg() As Single) As Boolean
    Function indWillR(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afWILLR() As Single) As Boolean
    ''' <summary>
    ''' The outputs, anPeaks and anValleys, are Integer arrays rather than Single series.
    ''' indFibonacciRetracements takes the same two Integer array types as inputs, so this member's
    ''' results can be handed straight to it.
    ''' </summary>
    Function indZigZagOld(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByVal fPercentAdjusted As Single, ByRef anPeaks() As Integer, ByRef anValleys() As Integer) As Boolean
    ''' <summary>
    ''' indMin and indMax return one Single for the whole range instead of a Boolean, so they give
    ''' no separate success flag and fill no output array.
    ''' </summary>
    Function indMin(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues() As Single) As Single
    Function indMax(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues() As Single) As Single
    ''' <summary>
    ''' indMinArray and indMaxArray take two input series and hand back a Single array as the
    ''' function result rather than through a ByRef argument.
    ''' </summary>
    Function indMinArray(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues1() As Single, ByRef afValues2() As Single) As Single()
    Function indMaxArray(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues1() As Single, ByRef afValues2() As Single) As Single()
    ''' <summary>
    ''' Uses high, low and volume with the period named lNumPeriods; no close series is taken.
    ''' </summary>
    Function indEaseOfMovement(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afVol() As Single, ByVal lNumPeriods As Integer, ByRef afEOM() As Single) As Boolean
    Function indNegVolumeIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByRef afVol() As Single, ByRef afVI() As Single) As Boolean
    Function indPosVolumeIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByRef afVol() As Single, ByRef afVI() As Single) As Boolean
    Function indVolumePriceTrend(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByRef afVol() As Single, ByVal lNumPeriods As Integer, ByRef afVPT() As Single) As Boolean
    ''' <summary>
    ''' Takes two separately named periods, one for ATR and one for the median, alongside open,
    ''' high, low and close.
    ''' </summary>
    Function indVolatilityBreakout(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriodsATR As Integer, ByVal lPeriodsMedian As Integer, ByRef afVolatilityBreak() As Single) As Boolean
    ''' <summary>
    ''' indAccumulationSwingIndex takes lPeriods plus the Single fLimitMove. indSwingIndex further
    ''' down takes the same open, high, low, close and fLimitMove but no period.
    ''' </summary>
    Function indAccumulationSwingIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriods As Integer, ByVal fLimitMove As Single, ByRef afAccSwingIndex() As Single) As Boolean
    ''' <summary>
    ''' A single input series feeds three outputs, up, down and oscillator, all sharing one lPeriod.
    ''' </summary>
    Function indAroonOscillator(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues() As Single, ByVal lPeriod As Integer, ByRef afAroonUp() As Single, ByRef afAroonDown() As Single, ByRef afAroonOsc() As Single) As Boolean
    Function indBalanceOfPower(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afBOP() As Single) As Boolean
    ''' <summary>
    ''' Only high and low are taken, and the period is spelled lPeriod rather than lPeriods.
    ''' </summary>
    Function indChaikinVolatility(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByVal lPeriod As Integer, ByRef afChaikinVolatility() As Single) As Boolean
    Function indDetrendedPriceOscillator(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByVal lPeriod As Integer, ByRef afDPO() As Single) As Boolean
    ''' <summary>
    ''' Takes close and volume with no period argument.
    ''' </summary>
    Function indForceIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afForceIndex() As Single) As Boolean
    ''' <summary>
    ''' Writes two outputs, upper then lower channel, from high, low, close and one period.
    ''' </summary>
    Function indKeltnerChannel(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afKeltnerChUp() As Single, ByRef afKeltnerChDown() As Single) As Boolean
    ''' <summary>
    ''' Three numbered periods feed a single output, and the input is the generic afValues rather
    ''' than a price field.
    ''' </summary>
    Function indMACDHistogram(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues() As Single, ByVal lPeriod1 As Integer, ByVal lPeriod2 As Integer, ByVal lPeriod3 As Integer, ByRef afMACDValues() As Single) As Boolean
    ''' <summary>
    ''' Takes only high and low and no period; indTypicalPrice and indWeightedClose take high, low
    ''' and close in the same way.
    ''' </summary>
    Function indMedianPrice(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afMedianPrice() As Single) As Boolean
    Function indPercentageVolumeOscillator(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afVolume() As Single, ByVal lPeriod1 As Integer, ByVal lPeriod2 As Integer, ByRef afPercentageVolOsc() As Single) As Boolean
    ''' <summary>
    ''' Here the two periods are named short and long, unlike the numbered lPeriod1 and lPeriod2 of
    ''' indMACD and indVolOsc, which makes the intended order explicit in the declaration.
    ''' </summary>
    Function indPriceOscillator(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByVal lPeriodShort As Integer, ByVal lPeriodLong As Integer, ByRef afPriceOscillator() As Single) As Boolean
    ''' <summary>
    ''' Takes two periods: lPeriods and a separate lStdDevPeriods.
    ''' </summary>
    Function indRelativeVolatilityIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByVal lPeriods As Integer, ByVal lStdDevPeriods As Integer, ByRef afRVI() As Single) As Boolean
    Function indSwingIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal fLimitMove As Single, ByRef afSwingIndex() As Single) As Boolean
    ''' <summary>
    ''' indTradingChannelIndex takes two numbered periods, while indTrendIntensityIndex below names
    ''' its periods major and minor, with major first.
    ''' </summary>
    Function indTradingChannelIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriod1 As Integer, ByVal lPeriod2 As Integer, ByRef afTCI() As Single) As Boolean
    Function indTrendIntensityIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByVal lMajorPeriod As Integer, ByVal lMinorPeriod As Integer, ByRef afTII() As Single) As Boolean
    ''' <summary>
    ''' indTriangularMovingAverage and indZeroLagExponentialMovingAverage share the shape price,
    ''' lPeriod, output.
    ''' </summary>
    Function indTriangularMovingAverage(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afPrice() As Single, ByVal lPeriod As Integer, ByRef afTMA() As Single) As Boolean
    Function indTypicalPrice(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afTypicalPrice() As Single) As Boolean
    ''' <summary>
    ''' Takes three numbered periods and writes one output. All three periods are Integer, so their
    ''' order is not checked beyond type.
    ''' </summary>
    Function indUltimateOscillator(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriod1 As Integer, ByVal lPeriod2 As Integer, ByVal lPeriod3 As Integer, ByRef afUltimateOsc() As Single) As Boolean
    Function indVerticalHorizontalFilter(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByVal lPeriod As Integer, ByRef afVHF() As Single) As Boolean
    Function indVolatilityRatio(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriod As Integer, ByRef afVolatilityRatio() As Single) As Boolean
    ''' <summary>
    ''' Takes two periods, one for volatility and one for the moving average, with high, low and
    ''' close as input.
    ''' </summary>
    Function indVolatilityPriceRatio(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lVolPeriods As Integer, ByVal lMAPeriods As Integer, ByRef afVolatilityPriceRatio() As Single) As Boolean
    Function indWildersVolatility(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriod As Integer, ByRef afWVI() As Single) As Boolean
    Function indZeroLagExponentialMovingAverage(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afPrice() As Single, ByVal lPeriod As Integer, ByRef afZEMA() As Single) As Boolean
    ''' <summary>
    ''' indHighestHigh and indLowestLow each take one series, one period and one output: high for
    ''' the first and low for the second.
    ''' </summary>
    Function indHighestHigh(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByVal lPeriods As Integer, ByRef afHighestHigh() As Single) As Boolean
    ''' <summary>
    ''' Has the longest parameter list in the interface. It takes a Single fValue with an
    ''' enuPriceUnit nUnits, a separate lATRPeriods, and two Boolean flags named for gaps up and
    ''' gaps down. The afCount result array is Single, not Integer.
    ''' </summary>
    Function indGapCounter(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriods As Integer, ByVal fValue As Single, ByVal nUnits As enuPriceUnit, ByVal lATRPeriods As Integer, ByVal bCountGapUp As Boolean, ByVal bCountGapDown As Boolean, ByRef afCount() As Single) As Boolean
    Function indLowestLow(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afLow() As Single, ByVal lPeriods As Integer, ByRef afLowestLow() As Single) As Boolean
    ''' <summary>
    ''' Unlike most members, lPeriods comes before the arrays, and target close precedes reference
    ''' close, so positional calls must keep that order.
    ''' </summary>
    Function indBeta(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal lPeriods As Integer, ByRef afTargetClose() As Single, ByRef afReferenceClose() As Single, ByRef afBeta() As Single) As Boolean
    ''' <summary>
    ''' fDeviations is a Single. The four outputs are named only afDest1 to afDest4, so the role of
    ''' each must be taken from the implementation.
    ''' </summary>
    Function indBollingerBands(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByVal lPeriods As Integer, ByVal fDeviations As Single, ByRef afDest1() As Single, ByRef afDest2() As Single, ByRef afDest3() As Single, ByRef afDest4() As Single) As Boolean
    Function indChoppiness(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afChoppiness() As Single) As Boolean
    ''' <summary>
    ''' nUnitType is an enuUnitType, and as in indBeta the period precedes the target and reference
    ''' close arrays.
    ''' </summary>
    Function indRelativeStrength(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal lPeriods As Integer, ByVal nUnitType As enuUnitType, ByRef afTargetClose() As Single, ByRef afReferenceClose() As Single, ByRef afRelativeStrength() As Single) As Boolean
    Function indRunningAveragePrice(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByRef afRunAvgPrice() As Single) As Boolean
    ''' <summary>
    ''' Takes three Integer settings (regression periods, smoothing periods and offset), then three
    ''' outputs in lower, mid, upper order.
    ''' </summary>
    Function indStandardErrorBands(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afPrice() As Single, ByVal lLRPeriods As Integer, ByVal lSmoothingPeriods As Integer, ByVal lOffSet As Integer, ByRef afLower() As Single, ByRef afMid() As Single, ByRef afUpper() As Single) As Boolean
    ''' <summary>
    ''' indLinearRegressionCurve and indLinearRegressionLine have identical signatures, down to the
    ''' output being named afLinRegCurve in both, so only the member name tells them apart at a call
    ''' site.
    ''' </summary>
    Function indLinearRegressionCurve(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afData() As Single, ByVal lPeriods As Integer, ByRef afLinRegCurve() As Single) As Boolean
    Function indLinearRegressionLine(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afData() As Single, ByVal lPeriods As Integer, ByRef afLinRegCurve() As Single) As Boolean
    ''' <summary>
    ''' Adds an lMAPeriods value to the regression period; indLinearRegressionSlopeHistogram below
    ''' adds two such values.
    ''' </summary>
    Function indLinearRegressionMovingAverage(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afData() As Single, ByVal lPeriods As Integer, ByVal lMAPeriods As Integer, ByRef afLinRegMA() As Single) As Boolean
    Function indLinearRegressionSlopeHistogram(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afData() As Single, ByVal lPeriods As Integer, ByVal lMAPeriods1 As Integer, ByVal lMAPeriods2 As Integer, ByRef afLinRegSlopeHist() As Single) As Boolean
    ''' <summary>
    ''' Mixes Double arguments, dMargin and dPriceFactor, with a Single commission. Under Option
    ''' Strict a Double passed as fCommission needs an explicit narrowing conversion, while Single
    ''' values widen into the Double slots implicitly.
    ''' </summary>
    Function indCommoditySelectionIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal dMargin As Double, ByVal dPriceFactor As Double, ByVal lPeriods As Integer, ByVal fCommission As Single, ByRef afCommSelIndex() As Single) As Boolean
    ''' <summary>
    ''' Writes two outputs, high then low, and takes an Integer lOffset after the period.
    ''' </summary>
    Function indDonchianChannels(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByVal lPeriods As Integer, ByVal lOffset As Integer, ByRef afHighResult() As Single, ByRef afLowResult() As Single) As Boolean
    ''' <summary>
    ''' lStdDevs is declared Integer, so a fractional number of deviations cannot be passed.
    ''' </summary>
    Function indInertia(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByVal lRVIPeriods As Integer, ByVal lStdDevs As Integer, ByVal lMovAvgPeriods As Integer, ByRef afInertia() As Single) As Boolean
    Function indMarketFacilitationIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afVolume() As Single, ByRef afMarketFacIndex() As Single) As Boolean
    ''' <summary>
    ''' Takes two periods, lMAPeriods and lMIPeriods, and uses high and low only.
    ''' </summary>
    Function indMassIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByVal lMAPeriods As Integer, ByVal lMIPeriods As Integer, ByRef afMassIndex() As Single) As Boolean
    ''' <summary>
    ''' Three periods, named fast, slow and efficiency, feed one output.
    ''' </summary>
    Function indMovingAverageAdaptive(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afPrice() As Single, ByVal lFastPeriods As Integer, ByVal lSlowPeriods As Integer, ByVal lEffPeriods As Integer, ByRef afMovAvgAdapt() As Single) As Boolean
    ''' <summary>
    ''' Takes separate above and below percentages plus an offset, unlike indPriceEnvelopes, which
    ''' takes a single fPercent and no offset.
    ''' </summary>
    Function indMovingAverageEnvelope(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByVal lMAPeriods As Integer, ByVal lOffset As Integer, ByVal fPctAbove As Single, ByVal fPctBelow As Single, ByRef afEnvHigh() As Single, ByRef afEnvLow() As Single) As Boolean
    ''' <summary>
    ''' indMovingSum takes a record count and writes afMovingSum, while indSummation further down
    ''' takes lEndRec and puts lPeriods before the data.
    ''' </summary>
    Function indMovingSum(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afData() As Single, ByVal lPeriods As Integer, ByRef afMovingSum() As Single) As Boolean
    ''' <summary>
    ''' Step and maximum are Single values, and there is no Integer period.
    ''' </summary>
    Function indParabolicSAR(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal fSARStep As Single, ByVal fSARMax As Single, ByRef afParabolicSAR() As Single) As Boolean
    ''' <summary>
    ''' Takes two look-back bounds, minimum then maximum, and writes three outputs: high, low and
    ''' sum.
    ''' </summary>
    Function indRandomWalk(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lLBMin As Integer, ByVal lLBMax As Integer, ByRef afRWIHigh() As Single, ByRef afRWILow() As Single, ByRef afRWISum() As Single) As Boolean
    ''' <summary>
    ''' Takes high, low and close and writes one output, with no period.
    ''' </summary>
    Function indTrueRange(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afTrueRange() As Single) As Boolean
    Function indPriceEnvelopes(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByVal lPeriods As Integer, ByVal fPercent As Single, ByRef afHighResult() As Single, ByRef afLowResult() As Single) As Boolean
    ''' <summary>
    ''' indTradingRange and indTradingRangeToClose both write to a parameter named afTradingRange;
    ''' the second also takes close.
    ''' </summary>
    Function indTradingRange(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afTradingRange() As Single) As Boolean
    Function indTradingRangeToClose(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afTradingRange() As Single) As Boolean
    Function indWeightedClose(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afWeightedClose() As Single) As Boolean
    ''' <summary>
    ''' Takes the Integer peak and valley arrays as ByRef inputs next to high and low. It fills five
    ''' outputs (upper, lower and the three-, four- and five-eighths levels), so five arrays must be
    ''' supplied.
    ''' </summary>
    Function indFibonacciRetracements(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef anPeaks() As Integer, ByRef anValleys() As Integer, ByRef afUpperLevel() As Single, ByRef afLowerLevel() As Single, ByRef afThreeEights() As Single, ByRef afFourEights() As Single, ByRef afFiveEights() As Single) As Boolean
    ''' <summary>
    ''' lPeriods precedes the arrays, and two outputs follow the close series: afSLope then
    ''' afLinRegression.
    ''' </summary>
    Function indLinearRegressionSlope(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal lPeriods As Integer, ByRef afClose() As Single, ByRef afSLope() As Single, ByRef afLinRegression() As Single) As Boolean
    ''' <summary>
    ''' The period comes first, then high, low, close and volume, then the output.
    ''' </summary>
    Function indChaikinMoneyFlow(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal lPeriods As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVol() As Single, ByRef afChaikinMoney() As Single) As Boolean
    ''' <summary>
    ''' From here to indTimeSeriesForecast, and again from indSummation to indLog10, the second
    ''' parameter is named lEndRec instead of lNumRec, and any period comes before the arrays.
    ''' Callers should check which quantity the implementation expects in that slot.
    ''' </summary>
    Function indChandeMomentumOscillator(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal lPeriods As Integer, ByRef afClose() As Single, ByRef afChandeMomentumOscillator() As Single) As Boolean
    ''' <summary>
    ''' indDirectionalIndexMinus and indDirectionalIndexPlus share one signature apart from the
    ''' output name.
    ''' </summary>
    Function indDirectionalIndexMinus(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal lPeriods As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afMinusDI() As Single) As Boolean
    Function indDirectionalIndexPlus(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal lPeriods As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afPlusDI() As Single) As Boolean
    ''' <summary>
    ''' Takes two numbered periods and writes two outputs: the oscillator and afTrigger.
    ''' </summary>
    Function indForecastOscillator(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal lPeriods1 As Integer, ByVal lPeriods2 As Integer, ByRef afClose() As Single, ByRef afForecastOscillator() As Single, ByRef afTrigger() As Single) As Boolean
    ''' <summary>
    ''' Takes one period and four inputs including volume, and writes two outputs: the oscillator
    ''' and afTrigger.
    ''' </summary>
    Function indKlingerOscillator(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal lPeriods As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afKlingerOscillator() As Single, ByRef afTrigger() As Single) As Boolean
    Function indTimeSeriesForecast(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal lPeriods As Integer, ByRef afClose() As Single, ByRef afTimeSeriesForecast() As Single) As Boolean
    ''' <summary>
    ''' indMovingMinimum and indMovingMaximum return their result as a Single array rather than
    ''' through a ByRef output, and take the period before the values.
    ''' </summary>
    Function indMovingMinimum(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal lPeriods As Integer, ByRef afValues() As Single) As Single()
    ''' <summary>
    ''' The second parameter here is nNumRec, with an n prefix, and a separate lLookBack follows the
    ''' moving-average period.
    ''' </summary>
    Function indMACrossOverCount(ByVal lStartRec As Integer, ByVal nNumRec As Integer, ByRef afClose() As Single, ByVal lPeriod As Integer, ByVal lLookBack As Integer, ByRef afMAXOverCountValues() As Single) As Boolean
    Function indMovingMaximum(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal lPeriods As Integer, ByRef afValues() As Single) As Single()
    Function indSummation(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal lPeriods As Integer, ByRef afData() As Single, ByRef afSummation() As Single) As Boolean
    ''' <summary>
    ''' Takes no period, only one input and one output; most of the single-array functions below
    ''' share that shape.
    ''' </summary>
    Function indCumulativeSum(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afCumuSum() As Single) As Boolean
    Function indFracPortion(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afFraction() As Single) As Boolean
    ''' <summary>
    ''' The output, anInteger, is an Integer array, so results come back as whole numbers, unlike
    ''' the Single outputs of the neighbouring functions.
    ''' </summary>
    Function indInteger(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef anInteger() As Integer) As Boolean
    Function indLog(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afLog() As Single) As Boolean
    Function indAbsoluteValue(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afAbsolute() As Single) As Boolean
    Function indExponential(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afExp() As Single) As Boolean
    ''' <summary>
    ''' The exponent dblPow is a single Double passed before the arrays, not a per-record series.
    ''' </summary>
    Function indRaiseToPower(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal dblPow As Double, ByRef afData() As Single, ByRef afResult() As Single) As Boolean
    Function indRoundTheArray(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afRound() As Single) As Boolean
    ''' <summary>
    ''' Unlike the single-array functions around it, takes a period, placed before the data.
    ''' </summary>
    Function indMidPoint(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal lPeriods As Integer, ByRef afData() As Single, ByRef afMid() As Single) As Boolean
    Function indNegateTheArray(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afNeg() As Single) As Boolean
    Function indSquareRoot(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afSqRoot() As Single) As Boolean
    Function indSine(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afSine() As Single) As Boolean
    Function indCoSine(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afCoSine() As Single) As Boolean
    Function indTan(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afTan() As Single) As Boolean
    ''' <summary>
    ''' indAddArrays through indRemainder each take two input arrays and one output, with afData1
    ''' first and afData2 second. For subtraction, division and remainder, the order of the two
    ''' arrays must match what the implementation expects.
    ''' </summary>
    Function indAddArrays(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData1() As Single, ByRef afData2() As Single, ByRef afAddition() As Single) As Boolean
    Function indSubtractArrays(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData1() As Single, ByRef afData2() As Single, ByRef afSubtract() As Single) As Boolean
    Function indMultiplyArrays(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData1() As Single, ByRef afData2() As Single, ByRef afMultiply() As Single) As Boolean
    Function indDivideArrays(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData1() As Single, ByRef afData2() As Single, ByRef afDivide() As Single) As Boolean
    Function indRemainder(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData1() As Single, ByRef afData2() As Single, ByRef afMod() As Single) As Boolean
    ''' <summary>
    ''' lType is a plain Integer, as in indVolAccumulation, so the compiler does not limit the
    ''' values passed.
    ''' </summary>
    Function indMode(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal lPeriods As Integer, ByVal lType As Integer, ByRef afData() As Single, ByRef afMode() As Single) As Boolean
    Function indACoSine(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afACoSine() As Single) As Boolean
    Function indASine(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afASine() As Single) As Boolean
    Function indATan(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afATan() As Single) As Boolean
    ''' <summary>
    ''' indATan2 is the one trigonometric member that takes two input arrays, afData1 then afData2.
    ''' </summary>
    Function indATan2(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData1() As Single, ByRef afData2() As Single, ByRef afATan2() As Single) As Boolean
    Function indCoSineH(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afCoSineH() As Single) As Boolean
    Function indSineH(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afSineH() As Single) As Boolean
    Function indTanH(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afTanH() As Single) As Boolean
    Function indLog10(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afLogTen() As Single) As Boolean
    ''' <summary>
    ''' Returns to lNumRec as the second parameter. fRange is a Single, and three outputs (upper,
    ''' lower and range) must be supplied.
    ''' </summary>
    Function indVolatilityBreakoutRange(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriods As Integer, ByVal fRange As Single, ByRef afUpper() As Single, ByRef afLower() As Single, ByRef afRange() As Single) As Boolean
End Interface
