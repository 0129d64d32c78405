' Wraps indicator routines on moIndicators as script-callable functions, each exposed as a pair of
' overloads. The short overload reads the current symbol's high, low and/or close arrays from
' SymbolData and forwards them to the array overload. The array overload calls one moIndicators
' routine starting at index 0 and returns one of that routine's output arrays. On success the kept
' array goes through CleanData. When the routine reports failure, the VBA failure flag is raised
' and a zero-filled array as long as the first input is returned instead, so a caller still gets
' one value per bar; an exception accepted by FilterNativeException is logged and the function
' returns Nothing.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports AlbeTix.modOTError
Imports AlbeTix.CIndicatorLibBase
Imports Editor
Imports Editor.CProperty
Imports AlbeTix.CEnums
Imports OTUtility2008.modUtilityMain

Partial Public Module _modIndicators


#Region "Private Variables"

#End Region


#Region "Indicator Language Functions"

    ''' <summary>
    ''' Middle band of the close series: reads SymbolData.ArrClose and delegates to the array
    ''' overload below. Its attribute values are identical to that overload's, so both forms carry
    ''' the same metadata.
    ''' </summary>
    <CProperty("SEB_MIDDLE", "", "Indicator", "14, 14, 0", "", "C", 2)> _
    <COTLanguageFunctions()> _
    Public Function StandardErrorBandMid(ByVal nLRPeriods As Integer, ByVal nSmoothingPeriods As Integer, ByVal nOffset As Integer) As Single()

        Const cFunctionName As String = "StandardErrorBandMid"

        ' Starts empty and is written only by FilterNativeException while the When clause is being
        ' evaluated, before the Catch body reads it.
        Dim sExceptionInfo As String = String.Empty

        Try

            ' An exception raised while reading SymbolData.ArrClose, or one that leaves the array
            ' overload, is tested by the same filter below.
            Return StandardErrorBandMid(SymbolData.ArrClose, nLRPeriods, nSmoothingPeriods, nOffset)

        Catch Exc As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)

            ' Err is set from Exc on entry to the Catch, so Number and Description describe this
            ' exception. After logging, no Return runs, so the caller receives Nothing rather than
            ' an array.
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try

    End Function

    ''' <summary>
    ''' Runs the standard error band routine over any caller-supplied series and returns the second
    ''' of its three outputs.
    ''' </summary>
    <CProperty("SEB_MIDDLE", "", "Indicator", "14, 14, 0", "", "C", 2)> _
    <COTLanguageFunctions()> _
    Public Function StandardErrorBandMid(ByVal afData() As Single, ByVal nLRPeriods As Integer, ByVal nSmoothingPeriods As Integer, ByVal nOffset As Integer) As Single()

        Const cFunctionName As String = "StandardErrorBandMid"

        Dim sExceptionInfo As String = String.Empty

        Try
            ' The routine returns its results through these three arrays, which are passed in as
            ' Nothing; only afStdErrMid is kept here. The upper-band overload makes the same call,
            ' so asking for both bands computes everything twice.
            Dim fLRSlope() As Single = Nothing
            Dim afStdErrMid() As Single = Nothing
            Dim afStdErrUpper() As Single = Nothing

            ' Start index 0 and count afData.Length cover every bar. nLRPeriods, nSmoothingPeriods
            ' and nOffset are passed through unchanged, with no range check in this method.
            If moIndicators.indStandardErrorBands(0, afData.Length, afData, nLRPeriods, nSmoothingPeriods, nOffset, fLRSlope, afStdErrMid, afStdErrUpper) Then
                ' Only the kept output goes through CleanData; fLRSlope and afStdErrUpper are
                ' discarded when the method returns.
                CleanData(afStdErrMid)

            Else

                ' The failure is signalled through _SetVBAFailure rather than by throwing, so
                ' execution continues and an array is still returned.
                _SetVBAFailure(True)

                ' ReDim to Length - 1 yields Length zero-valued elements. For example, 250 bars
                ' give indices 0 to 249, all 0. An empty input gives ReDim(-1), which is an empty
                ' array.
                ReDim afStdErrMid(afData.Length - 1)

            End If

            Return afStdErrMid

        Catch Exc As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)

            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try

    End Function

    ''' <summary>
    ''' Upper band of the close series: the same forwarding pattern as the middle-band wrapper, with
    ''' the same period defaults in the attribute.
    ''' </summary>
    <CProperty("SEB_UPPER", "", "Indicator", "14, 14, 0", "", "C", 0)> _
    <COTLanguageFunctions()> _
    Public Function StandardErrorBandUpper(ByVal nLRPeriods As Integer, ByVal nSmoothingPeriods As Integer, ByVal nOffset As Integer) As Single()

        Const cFunctionName As String = "StandardErrorBandUpper"

        Dim sExceptionInfo As String = String.Empty

        Try

            Return StandardErrorBandUpper(SymbolData.ArrClose, nLRPeriods, nSmoothingPeriods, nOffset)

        Catch Exc As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)

            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try

    End Function

    <CProperty("SEB_UPPER", "", "Indicator", "14, 14, 0", "", "C", 0)> _
    <COTLanguageFunctions()> _
    Public Function StandardErrorBandUpper(ByVal afData() As Single, ByVal nLRPeriods As Integer, ByVal nSmoothingPeriods As Integer, ByVal nOffset As Integer) As Single()

        Const cFunctionName As String = "StandardErrorBandUpper"

        Dim sExceptionInfo As String = String.Empty

        Try
            Dim fLRSlope() As Single = Nothing
            Dim afStdErrMid() As Single = Nothing
            Dim afStdErrUpper() As Single = Nothing

            ' Identical call and argument order to the middle-band overload; the only difference
            ' is that this one keeps the third output array where that one keeps the second.
            If moIndicators.indStandardErrorBands(0, afData.Length, afData, nLRPeriods, nSmoothingPeriods, nOffset, fLRSlope, afStdErrMid, afStdErrUpper) Then
                CleanData(afStdErrUpper)

            Else

                _SetVBAFailure(True)

                ' The fallback has the same length rule as the middle band: one zero per input
                ' bar.
                ReDim afStdErrUpper(afData.Length - 1)

            End If

            Return afStdErrUpper

        Catch Exc As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)

            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try

    End Function

    ''' <summary>
    ''' Reads high, low and close from SymbolData, in that order, matching the H,L,C string in the
    ''' attribute, and forwards all three with the period arguments.
    ''' </summary>
    <CProperty("STO", "OTIndi2008.CStochastics", "Indicator", "", "", "H,L,C", 2)> _
    <COTLanguageFunctions()> _
    Public Function Stochastics(ByVal nPeriodK As Integer, ByVal nPeriodKslow As Integer, ByVal nPeriodD As Integer) As Single()

        Const cFunctionName As String = "Stochastics"

        Dim sExceptionInfo As String = String.Empty

        Try

            Return Stochastics(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, nPeriodK, nPeriodKslow, nPeriodD)

        Catch Exc As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)

            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try

    End Function

    <CProperty("STO", "OTIndi2008.CStochastics", "Indicator", "", "", "H,L,C", 2)> _
    <COTLanguageFunctions()> _
    Public Function Stochastics(ByVal afHigh() As Single, ByVal afLow() As Single, _
                                ByVal afClose() As Single, ByVal nPeriodK As Integer, _
                                ByVal nPeriodKslow As Integer, ByVal nPeriodD As Integer) As Single()

        Const cFunctionName As String = "Stochastics"

        Dim sExceptionInfo As String = String.Empty

        Try
            ' indStochastic returns two arrays. afStoD is passed in its ninth argument position
            ' and afStoK in its tenth, and this overload keeps the ninth.
            Dim afStoK() As Single = Nothing
            Dim afStoD() As Single = Nothing

            ' Both the count and the fallback size come from afHigh.Length. afLow and afClose are
            ' passed as they are, with no length check against afHigh in this method.
            If moIndicators.indStochastic(0, afHigh.Length, afHigh, afLow, afClose, nPeriodK, nPeriodKslow, nPeriodD, afStoD, afStoK) Then
                CleanData(afStoD)

            Else

                _SetVBAFailure(True)

                ' Sized from afHigh, so the zero-filled fallback has as many entries as the high
                ' series.
                ReDim afStoD(afHigh.Length - 1)

            End If

            Return afStoD

        Catch Exc As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)

            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try

    End Function

    ''' <summary>
    ''' Same inputs and period roles as Stochastics, with the three periods forwarded positionally
    ''' under their l-prefixed names.
    ''' </summary>
    <CProperty("STO_D", "OTIndi2008.CStochastics", "Indicator", "", "", "H,L,C", 2)> _
    <COTLanguageFunctions()> _
    Public Function StochasticDPerc(ByVal lPeriodK As Integer, ByVal lPeriodKslow As Integer, ByVal lPeriodD As Integer) As Single()

        Const cFunctionName As String = "StochasticDPerc"

        Dim sExceptionInfo As String = String.Empty

        Try

            Return StochasticDPerc(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, lPeriodK, lPeriodKslow, lPeriodD)

        Catch Exc As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)

            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try

    End Function

    <CProperty("STO_D", "OTIndi2008.CStochastics", "Indicator", "", "", "H,L,C", 2)> _
    <COTLanguageFunctions()> _
    Public Function StochasticDPerc(ByVal afHigh() As Single, ByVal afLow() As Single, _
                                    ByVal afClose() As Single, ByVal lPeriodK As Integer, _
                                    ByVal lPeriodKslow As Integer, ByVal lPeriodD As Integer) As Single()

        Const cFunctionName As String = "StochasticDPerc"

        Dim sExceptionInfo As String = String.Empty

        Try
            Dim afStoK() As Single = Nothing
            Dim afStoD() As Single = Nothing

            ' Makes the same indStochastic call as Stochastics, in the same argument order, but
            ' keeps afStoK, the tenth-position output. The two functions differ only in which
            ' output array they return, so reordering afStoD and afStoK here would swap their
            ' results.
            If moIndicators.indStochastic(0, afHigh.Length, afHigh, afLow, afClose, lPeriodK, lPeriodKslow, lPeriodD, afStoD, afStoK) Then
                CleanData(afStoK)

            Else

                _SetVBAFailure(True)

                ' The fallback is sized from afHigh, as in Stochastics.
                ReDim afStoK(afHigh.Length - 1)

            End If

            Return afStoK

        Catch Exc As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)

            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try

    End Function

    ''' <summary>
    ''' Forecast over the close series; only a period count is forwarded along with
    ''' SymbolData.ArrClose.
    ''' </summary>
    <CProperty("TSF", "OTIndi2008.CTimeSeriesForecast", "Indicator", "", "", "C", 2)> _
    <COTLanguageFunctions()> _
    Public Function TimeSeriesForecast(ByVal nPeriods As Integer) As Single()

        Const cFunctionName As String = "TimeSeriesForecast"

        Dim sExceptionInfo As String = String.Empty

        Try

            Return TimeSeriesForecast(SymbolData.ArrClose, nPeriods)

        Catch Exc As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)

            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try

    End Function

    <CProperty("TSF", "OTIndi2008.CTimeSeriesForecast", "Indicator", "", "", "C", 2)> _
    <COTLanguageFunctions()> _
    Public Function TimeSeriesForecast(ByVal afData() As Single, ByVal nPeriods As Integer) As Single()

        Const cFunctionName As String = "TimeSeriesForecast"

        Dim sExceptionInfo As String = String.Empty

        Try
            ' The single output array is filled by the routine and is the only result.
            Dim afTSF() As Single = Nothing

            ' Unlike the other calls in this module, the second argument here is the last index,
            ' afData.Length - 1, rather than the element count. For 250 bars it receives 249.
            If moIndicators.indTimeSeriesForecast(0, afData.Length - 1, nPeriods, afData, afTSF) Then
                CleanData(afTSF)

            Else

                _SetVBAFailure(True)

                ' The fallback still has afData.Length elements, so its size does not follow the
                ' Length - 1 passed to the routine.
                ReDim afTSF(afData.Length - 1)

            End If

            Return afTSF

        Catch Exc As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)

            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try

    End Function

    ''' <summary>
    ''' Lower trading band from high and low. fPercent is declared Integer, so only whole-number
    ''' percentages can be passed despite the f prefix.
    ''' </summary>
    <CProperty("TB_LOWER", "OTIndi2008.CPriceEnvelopes", "Indicator", "", "", "H,L", 1)> _
    <COTLanguageFunctions()> _
    Public Function TradingBandLower(ByVal nPeriods As Integer, ByVal fPercent As Integer) As Single()

        Const cFunctionName As String = "TradingBandLower"

        Dim sExceptionInfo As String = String.Empty

        Try

            Return TradingBandLower(SymbolData.ArrHigh, SymbolData.ArrLow, nPeriods, fPercent)

        Catch Exc As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)

            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try

    End Function

    <CProperty("TB_LOWER", "OTIndi2008.CPriceEnvelopes", "Indicator", "", "", "H,L", 1)> _
    <COTLanguageFunctions()> _
    Public Function TradingBandLower(ByVal afHigh() As Single, ByVal afLow() As Single, _
                                     ByVal nPeriods As Integer, ByVal fPercent As Integer) As Single()

        Const cFunctionName As String = "TradingBandLower"

        Dim sExceptionInfo As String = String.Empty

        Try
            ' indPriceEnvelopes fills two arrays, and this overload names its first output slot
            ' afMid.
            Dim afMid() As Single = Nothing
            Dim afLower() As Single = Nothing

            ' Start 0 and count afHigh.Length cover every bar. This overload keeps the second
            ' output, afLower, and discards the first.
            If moIndicators.indPriceEnvelopes(0, afHigh.Length, afHigh, afLow, nPeriods, fPercent, afMid, afLower) Then
                CleanData(afLower)

            Else

                _SetVBAFailure(True)

                ' The fallback is sized from afHigh; afLow is not consulted for the length.
                ReDim afLower(afHigh.Length - 1)

            End If

            Return afLower

        Catch Exc As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)

            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try

    End Function

    ''' <summary>
    ''' Upper trading band: the same inputs and attribute pattern as the lower band, with a
    ''' different final attribute value.
    ''' </summary>
    <CProperty("TB_UPPER", "OTIndi2008.CPriceEnvelopes", "Indicator", "", "", "H,L", 0)> _
    <COTLanguageFunctions()> _
    Public Function TradingBandUpper(ByVal nPeriods As Integer, ByVal fPercent As Integer) As Single()

        Const cFunctionName As String = "TradingBandUpper"

        Dim sExceptionInfo As String = String.Empty

        Try

            Return TradingBandUpper(SymbolData.ArrHigh, SymbolData.ArrLow, nPeriods, fPercent)

        Catch Exc As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)

            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try

    End Function

    <CProperty("TB_UPPER", "OTIndi2008.CPriceEnvelopes", "Indicator", "", "", "H,L", 0)> _
    <COTLanguageFunctions()> _
    Public Function TradingBandUpper(ByVal afHigh() As Single, ByVal afLow() As Single, _
                                     ByVal nPeriods As Integer, ByVal fPercent As Integer) As Single()

        Const cFunctionName As String = "TradingBandUpper"

        Dim sExceptionInfo As String = String.Empty

        Try
            Dim afUpper() As Single = Nothing
            Dim afLower() As Single = Nothing

            ' Same routine and inputs as TradingBandLower, but here the first output slot is kept.
            ' Requesting both bands runs the envelope calculation twice.
            If moIndicators.indPriceEnvelopes(0, afHigh.Length, afHigh, afLow, nPeriods, fPercent, afUpper, afLower) Then
                CleanData(afUpper)

            Else

                _SetVBAFailure(True)

                ' The zero-filled fallback matches the lower band's length rule.
                ReDim afUpper(afHigh.Length - 1)

            End If

            Return afUpper

        Catch Exc As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)

            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try

    End Function

    ''' <summary>
    ''' Reads high, low and close from SymbolData and forwards two period counts in the order given.
    ''' </summary>
    <CProperty("TRCI", "OTIndi2008.CTradingChannelIndex", "Indicator", "", "", "H,L,C", 2)> _
    <COTLanguageFunctions()> _
    Public Function TradingChannelIndex(ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer) As Single()

        Const cFunctionName As String = "TradingChannelIndex"

        Dim sExceptionInfo As String = String.Empty

        Try

            Return TradingChannelIndex(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, nPeriods1, nPeriods2)

        Catch Exc As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)

            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try

    End Function

    <CProperty("TRCI", "OTIndi2008.CTradingChannelIndex", "Indicator", "", "", "H,L,C", 2)> _
    <COTLanguageFunctions()> _
    Public Function TradingChannelIndex(ByVal afHigh() As Single, ByVal afLow() As Single, _
                                        ByVal afClose() As Single, ByVal nPeriods1 As Integer, _
                                        ByVal nPeriods2 As Integer) As Single()
        Const cFunctionName As String = "TradingChannelIndex"

        Dim sExceptionInfo As String = String.Empty

        Try
            Dim afTRCI() As Single = Nothing

            ' nPeriods1 and nPeriods2 reach the routine in that order after the three price
            ' arrays, and the routine fills one output.
            If moIndicators.indTradingChannelIndex(0, afHigh.Length, afHigh, afLow, afClose, nPeriods1, nPeriods2, afTRCI) Then
                CleanData(afTRCI)

            Else

                _SetVBAFailure(True)

                ' The fallback length follows afHigh, as elsewhere in this module.
                ReDim afTRCI(afHigh.Length - 1)

            End If

            Return afTRCI

        Catch Exc As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)

            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try

    End Function

    ''' <summary>
    ''' Takes no parameters; the result depends only on the high and low series read from
    ''' SymbolData.
    ''' </summary>
    <CProperty("TRA", "OTIndi2008.CTradingRange", "Indicator", "", "", "H,L", 2)> _
    <COTLanguageFunctions()> _
    Public Function TradingRange() As Single()

        Const cFunctionName As String = "TradingRange"

        Dim sExceptionInfo As String = String.Empty

        Try

            ' Exceptions from reading either array or from the overload reach the filter below.
            Return TradingRange(SymbolData.ArrHigh, SymbolData.ArrLow)

        Catch Exc As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)

            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try

    End Function

    <CProperty("TRA", "OTIndi2008.CTradingRange", "Indicator", "", "", "H,L", 2)> _
    <COTLanguageFunctions()> _
    Public Function TradingRange(ByVal afHigh() As Single, ByVal afLow() As Single) As Single()

        Const cFunctionName As String = "TradingRange"

        Dim sExceptionInfo As String = String.Empty

        Try
            Dim afTRA() As Single = Nothing

            ' Only two inputs, high and low, plus the start index and count; the routine returns a
            ' single array.
            If moIndicators.indTradingRange(0, afHigh.Length, afHigh, afLow, afTRA) Then
                CleanData(afTRA)

            Else

                _SetVBAFailure(True)

                ' On failure the result has one zero per high value.
                ReDim afTRA(afHigh.Length - 1)

            End If

            Return afTRA

        Catch Exc As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)

            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try

    End Function

    ''' <summary>
    ''' Takes no parameters; it reads high, low and close and passes them on unchanged.
    ''' </summary>
    <CProperty("TRC", "OTIndi2008.CTradingRangeToClose", "Indicator", "", "", "H,L,C", 2)> _
    <COTLanguageFunctions()> _
    Public Function TradingRangeToClose() As Single()

        Const cFunctionName As String = "TradingRangeToClose"

        Dim sExceptionInfo As String = String.Empty

        Try

            Return TradingRangeToClose(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose)

        Catch Exc As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)

            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try

    End Function

    <CProperty("TRC", "OTIndi2008.CTradingRangeToClose", "Indicator", "", "", "H,L,C", 2)> _
    <COTLanguageFunctions()> _
    Public Function TradingRangeToClose(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single) As Single()

        Const cFunctionName As String = "TradingRangeToClose"

        Dim sExceptionInfo As String = String.Empty

        Try
            Dim afTRC() As Single = Nothing

            ' The routine combines high, low and close into one output array, using start 0 and
            ' the count from afHigh.
            If moIndicators.indTradingRangeToClose(0, afHigh.Length, afHigh, afLow, afClose, afTRC) Then
                CleanData(afTRC)

            Else

                _SetVBAFailure(True)

                ' As in the other multi-series overloads, the fallback size depends on afHigh
                ' only.
                ReDim afTRC(afHigh.Length - 1)

            End If

            Return afTRC

        Catch Exc As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)

            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try

    End Function

    ''' <summary>
    ''' Close-based index taking two period counts that are forwarded in order.
    ''' </summary>
    <CProperty("TRII", "OTIndi2008.CTrendIntensityIndex", "Indicator", "", "", "C", 2)> _
    <COTLanguageFunctions()> _
    Public Function TrendIntensityIndex(ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer) As Single()

        Const cFunctionName As String = "TrendIntensityIndex"

        Dim sExceptionInfo As String = String.Empty

        Try

            Return TrendIntensityIndex(SymbolData.ArrClose, nPeriods1, nPeriods2)

        Catch Exc As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)

            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try

    End Function

    <CProperty("TRII", "OTIndi2008.CTrendIntensityIndex", "Indicator", "", "", "C", 2)> _
    <COTLanguageFunctions()> _
    Public Function TrendIntensityIndex(ByVal afData() As Single, ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer) As Single()

        Const cFunctionName As String = "TrendIntensityIndex"

        Dim sExceptionInfo As String = String.Empty

        Try
            Dim afTRII() As Single = Nothing

            ' afData is both the input and the source of the count. nPeriods1 precedes nPeriods2
            ' in the routine's argument list.
            If moIndicators.indTrendIntensityIndex(0, afData.Length, afData, nPeriods1, nPeriods2, afTRII) Then
                CleanData(afTRII)

            Else

                _SetVBAFailure(True)

                ' An empty afData gives an empty fallback array through ReDim(-1).
                ReDim afTRII(afData.Length - 1)

            End If

            Return afTRII

        Catch Exc As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)

            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try

    End Function

    ''' <summary>
    ''' Forwards the close series and nPeriods to the array overload; exceptions that reach this
    ''' level are filtered and logged like every other wrapper, and the function then returns
    ''' Nothing.
    ''' </summary>
    <CProperty("TRIX", "OTIndi2008.CTrix", "Indicator", "", "", "C", 2)> _
    <COTLanguageFunctions()> _
    Public Function TripleExponentialAverage(ByVal nPeriods As Integer) As Single()

        Const cFunctionName As String = "TripleExponentialAverage"

        Dim sExceptionInfo As String = String.Empty

        Try

            Return TripleExponentialAverage(SymbolData.ArrClose, nPeriods)

        Catch Exc As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)

            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try

    End Function

#End Region


End Module
