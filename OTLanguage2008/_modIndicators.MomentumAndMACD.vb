' Exposes momentum, money-flow, MACD and moving-average indicators to the scripting language. Most
' indicators come as a pair of overloads: one reads bar series from SymbolData, and one takes
' explicit arrays and calls the matching moIndicators routine with 0 and the input length. On
' success, the array overload passes the routine's output through CleanData. On failure it calls
' _SetVBAFailure(True) and returns a zero-filled array as long as the input. MovingAverage picks
' an averaging routine from a one-letter type code. The MACD trigger runs two routines in
' sequence. Every method logs the exceptions its filter accepts and then returns whatever result
' it had assigned.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports AlbeTix
Imports Editor

Partial Public Module _modIndicators

    ' -----------------------------------------------------------------
    '  Market Facilitation Index
    ' -----------------------------------------------------------------
    <COTLanguageFunctions(), _
     CProperty("MAFI", _
               "OTIndi2008.CMarketFacilitationIndex", _
               "Indicator", "", "", "H,L,V", CProperty.enuLongsShorts.SHORTS_NONE)> _
    Public Function MarketFacilitationIndex() As Single()
        ' Starts empty and is passed to FilterNativeException; the Catch body below then puts the
        ' managed stack trace in front of whatever this variable holds.
        Dim nativeStackTrace As String = String.Empty
        Try
            ' The array overload does all the work, fed with the current symbol's High, Low and
            ' Volume series. This matches the "H,L,V" field in the attribute. If an exception is
            ' caught, the function name is never assigned, so the caller gets Nothing.
            MarketFacilitationIndex = MarketFacilitationIndex(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrVolume)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, nativeStackTrace)
            ' Log text layout: managed trace, a blank line, a fixed header, then the native
            ' details gathered during filtering.
            nativeStackTrace = ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStackTrace
            ' VB fills the Err object when a Catch block takes an exception, so Err.Number and
            ' Err.Description describe this exception.
            modOTError.LogError(ex, Err.Number, Err.Description, nativeStackTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Carries the same MAFI registration as the parameterless overload, so both signatures appear
    ''' under one name with the same series list.
    ''' </summary>
    <COTLanguageFunctions(), _
     CProperty("MAFI", _
               "OTIndi2008.CMarketFacilitationIndex", _
               "Indicator", "", "", "H,L,V", CProperty.enuLongsShorts.SHORTS_NONE)> _
    Public Function MarketFacilitationIndex(ByVal afHigh() As Single, _
                                            ByVal afLow() As Single, _
                                            ByVal afVolume() As Single) As Single()
        ' data is assigned only inside the Try, so a caught exception makes this overload return
        ' Nothing rather than an array.
        Dim data(), TempArray() As Single
        Dim nativeStackTrace As String = String.Empty
        Try
            ' Only afHigh's length is passed as the bar count; afLow and afVolume are not checked
            ' against it here. The result comes back through TempArray, and the True/False return
            ' picks the path below.
            If moIndicators.indMarketFacilitationIndex(0, CInt(afHigh.Length), afHigh, afLow, afVolume, TempArray) = True Then
                ' Only the successful native output goes through CleanData; the zero-filled
                ' fallback in the Else branch skips it.
                CleanData(TempArray)
            Else
                ' Flags the failure for the script layer but still returns an array, so callers
                ' that index by bar don't receive Nothing.
                _SetVBAFailure(True)
                ' VB array bounds are upper bounds. With 250 bars, New Single(249) gives 250
                ' zeros, and empty input gives New Single(-1), an empty array. Either way the
                ' output length matches the input length.
                TempArray = New Single(CInt(afHigh.Length) - 1) {}
            End If
            data = TempArray
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, nativeStackTrace)
            nativeStackTrace = ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStackTrace
            modOTError.LogError(ex, Err.Number, Err.Description, nativeStackTrace, False)
        End Try
        Return data
    End Function
    ' -----------------------------------------------------------------
    '  Mass Index
    ' -----------------------------------------------------------------
    <COTLanguageFunctions(), _
         CProperty("MASSI", _
                   "OTIndi2008.CMassIndex", _
                   "Indicator", "", "", "H,L", CProperty.enuLongsShorts.SHORTS_NONE)> _
    Public Function MassIndex(ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer) As Single()
        ' Same error-capture setup as the other parameterless overloads.
        Dim nativeStackTrace As String = String.Empty
        Try
            ' Passes High and Low from the current symbol, with both period arguments in the same
            ' order as received.
            MassIndex = MassIndex(SymbolData.ArrHigh, SymbolData.ArrLow, nPeriods1, nPeriods2)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, nativeStackTrace)
            nativeStackTrace = ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStackTrace
            modOTError.LogError(ex, Err.Number, Err.Description, nativeStackTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Attribute order is reversed here compared with the parameterless overload; the registration
    ''' values are identical.
    ''' </summary>
    <CProperty("MASSI", _
               "OTIndi2008.CMassIndex", _
               "Indicator", "", "", "H,L", CProperty.enuLongsShorts.SHORTS_NONE), COTLanguageFunctions()> _
    Public Function MassIndex(ByVal afHigh() As Single, _
                              ByVal afLow() As Single, _
                              ByVal nPeriods1 As Integer, _
                              ByVal nPeriods2 As Integer) As Single()
        ' As with every array overload here, data stays unassigned and the method returns Nothing
        ' if the Catch runs.
        Dim data(), tempArray() As Single
        Dim nativeStackTrace As String = String.Empty
        Try
            ' Both period counts go to the routine unchecked; this method never tests their range.
            ' Failure is detected only through the routine's False return.
            If moIndicators.indMassIndex(0, CInt(afHigh.Length), afHigh, afLow, nPeriods1, nPeriods2, tempArray) = True Then
                CleanData(tempArray)
            Else
                ' On failure the flag is set before the zero fallback is built, matching every
                ' other indicator in this module.
                _SetVBAFailure(True)
                ' The fallback is sized from afHigh. With 100 High values, New Single(99) gives
                ' 100 zeros, whatever afLow's length is.
                tempArray = New Single(CInt(afHigh.Length) - 1) {}
            End If
            data = tempArray
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, nativeStackTrace)
            nativeStackTrace = ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStackTrace
            modOTError.LogError(ex, Err.Number, Err.Description, nativeStackTrace, False)
        End Try
        Return data
    End Function
    ' -----------------------------------------------------------------
    '  Median Price
    ' -----------------------------------------------------------------
    <COTLanguageFunctions(), _
         CProperty("MP", _
                   "OTIndi2008.CMedianPrice", _
                   "Indicator", "", "", "H,L", CProperty.enuLongsShorts.SHORTS_NONE)> _
    Public Function MedianPrice() As Single()
        ' Same error-capture setup as the other parameterless overloads.
        Dim nativeStackTrace As String = String.Empty
        Try
            ' Takes no parameters beyond the series; it uses High and Low from SymbolData, as
            ' listed by "H,L".
            MedianPrice = MedianPrice(SymbolData.ArrHigh, SymbolData.ArrLow)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, nativeStackTrace)
            nativeStackTrace = ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStackTrace
            modOTError.LogError(ex, Err.Number, Err.Description, nativeStackTrace, False)
        End Try
    End Function

    <COTLanguageFunctions(), _
         CProperty("MP", _
                   "OTIndi2008.CMedianPrice", _
                   "Indicator", "", "", "H,L", CProperty.enuLongsShorts.SHORTS_NONE)> _
    Public Function MedianPrice(ByVal afHigh() As Single, ByVal afLow() As Single) As Single()
        Dim data(), tempArray() As Single
        Dim nativeStackTrace As String = String.Empty
        Try
            ' Needs no period argument; the output depends only on each bar's High and Low as
            ' handled by the native routine.
            If moIndicators.indMedianPrice(0, CInt(afHigh.Length), afHigh, afLow, tempArray) = True Then
                CleanData(tempArray)
            Else
                _SetVBAFailure(True)
                ' Zero-filled fallback with one element per High value.
                tempArray = New Single(CInt(afHigh.Length) - 1) {}
            End If
            data = tempArray
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, nativeStackTrace)
            nativeStackTrace = ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStackTrace
            modOTError.LogError(ex, Err.Number, Err.Description, nativeStackTrace, False)
        End Try
        Return data
    End Function
    ' -----------------------------------------------------------------
    '  Momentum Index
    ' -----------------------------------------------------------------
    <COTLanguageFunctions(), _
        CProperty("MOM", _
                  "OTIndi2008.CMomentum", _
                  "Indicator", "", "", "C", CProperty.enuLongsShorts.SHORTS_NONE)> _
    Public Function Momentum(ByVal nPeriods As Integer) As Single()
        ' Same error-capture setup as the other parameterless overloads.
        Dim nativeStackTrace As String = String.Empty
        Try
            ' Only the close series is used, matching the single "C" entry in the attribute.
            Momentum = Momentum(SymbolData.ArrClose, nPeriods)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, nativeStackTrace)
            nativeStackTrace = ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStackTrace
            modOTError.LogError(ex, Err.Number, Err.Description, nativeStackTrace, False)
        End Try
    End Function

    <COTLanguageFunctions(), _
        CProperty("MOM", _
                  "OTIndi2008.CMomentum", _
                  "Indicator", "", "", "C", CProperty.enuLongsShorts.SHORTS_NONE)> _
    Public Function Momentum(ByVal afClose() As Single, ByVal nPeriods As Integer) As Single()
        Dim data(), tempArray() As Single
        Dim nativeStackTrace As String = String.Empty
        Try
            ' nPeriods is forwarded as given; the routine's True/False return decides between the
            ' cleaned output and the zero fallback.
            If moIndicators.indMomentum(0, CInt(afClose.Length), afClose, nPeriods, tempArray) = True Then
                CleanData(tempArray)
            Else
                _SetVBAFailure(True)
                ' With 30 closes, New Single(29) gives 30 zeros, so the failed result stays
                ' aligned with the input bars.
                tempArray = New Single(CInt(afClose.Length) - 1) {}
            End If
            data = tempArray
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, nativeStackTrace)
            nativeStackTrace = ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStackTrace
            modOTError.LogError(ex, Err.Number, Err.Description, nativeStackTrace, False)
        End Try
        Return data
    End Function
    ' -----------------------------------------------------------------
    '  Money Flow Index
    ' -----------------------------------------------------------------
    <COTLanguageFunctions(), _
          CProperty("MFI", _
                    "OTIndi2008.CMoneyFlowIndex", _
                    "Indicator", "", "", "H,L,C,V", CProperty.enuLongsShorts.SHORTS_NONE)> _
    Public Function MoneyFlowIndex(ByVal nPeriods As Integer) As Single()
        ' Same error-capture setup as the other parameterless overloads.
        Dim nativeStackTrace As String = String.Empty
        Try
            ' Forwards four series in High, Low, Close, Volume order, the same order as the
            ' "H,L,C,V" field. The array overload expects this order.
            MoneyFlowIndex = MoneyFlowIndex(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, SymbolData.ArrVolume, nPeriods)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, nativeStackTrace)
            nativeStackTrace = ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStackTrace
            modOTError.LogError(ex, Err.Number, Err.Description, nativeStackTrace, False)
        End Try
    End Function

    <COTLanguageFunctions(), _
        CProperty("MFI", _
                  "OTIndi2008.CMoneyFlowIndex", _
                  "Indicator", "", "", "H,L,C,V", CProperty.enuLongsShorts.SHORTS_NONE)> _
    Public Function MoneyFlowIndex(ByVal afHigh() As Single, _
                                   ByVal afLow() As Single, _
                                   ByVal afClose() As Single, _
                                   ByVal afVolume() As Single, _
                                   ByVal nPeriods As Integer) As Single()
        Dim data(), tempArray() As Single
        Dim nativeStackTrace As String = String.Empty
        Try
            ' afHigh's length is the bar count for all four series; the other three arrays are not
            ' length-checked in this method.
            If moIndicators.indMoneyFlowIndex(0, CInt(afHigh.Length), afHigh, afLow, afClose, afVolume, nPeriods, tempArray) = True Then
                CleanData(tempArray)
            Else
                _SetVBAFailure(True)
                ' The fallback is sized from afHigh, the same array that supplied the count above.
                tempArray = New Single(CInt(afHigh.Length) - 1) {}
            End If
            data = tempArray
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, nativeStackTrace)
            nativeStackTrace = ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStackTrace
            modOTError.LogError(ex, Err.Number, Err.Description, nativeStackTrace, False)
        End Try
        Return data
    End Function
    ' -----------------------------------------------------------------
    '  Moving Average X-Over Count
    ' -----------------------------------------------------------------
    <CProperty("MA_XOCOUNT", _
               "", _
               "Indicator", "14,100", "", "C", CProperty.enuLongsShorts.SHORTS_NONE), COTLanguageFunctions()> _
    Public Function MACrossOverCount(ByVal nPeriods As Integer, _
                                      ByVal nLookBack As Integer) As Single()
        ' Same error-capture setup as the other parameterless overloads.
        Dim nativeStackTrace As String = String.Empty
        Try
            ' Calls MAXoverCount directly rather than this method's own array overload; both
            ' routes end in indMACrossOverCount with the same arguments.
            MACrossOverCount = MAXoverCount(SymbolData.ArrClose, nPeriods, nLookBack)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, nativeStackTrace)
            nativeStackTrace = ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStackTrace
            modOTError.LogError(ex, Err.Number, Err.Description, nativeStackTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Array form registered under MA_XOCOUNT with the "14,100" field, two values for the two
    ''' numeric parameters.
    ''' </summary>
    <CProperty("MA_XOCOUNT", _
               "", _
               "Indicator", "14,100", "", "C", CProperty.enuLongsShorts.SHORTS_NONE), COTLanguageFunctions()> _
    Public Function MACrossOverCount(ByVal afData() As Single, _
                                     ByVal nPeriods As Integer, _
                                     ByVal nLookBack As Integer) As Single()
        Dim data() As Single
        Dim nativeStackTrace As String = String.Empty
        Try
            ' Delegates entirely to MAXoverCount, so success, failure flagging and the zero
            ' fallback all happen there. This Catch only sees exceptions that escape it.
            data = MAXoverCount(afData, nPeriods, nLookBack)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, nativeStackTrace)
            nativeStackTrace = ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStackTrace
            modOTError.LogError(ex, Err.Number, Err.Description, nativeStackTrace, False)
        End Try
        Return data
    End Function

    ''' <summary>
    ''' Shares the MA_XOCOUNT registration with MACrossOverCount, so two method names map to one
    ''' attribute entry.
    ''' </summary>
    <CProperty("MA_XOCOUNT", _
               "", _
               "Indicator", "14,100", "", "C", CProperty.enuLongsShorts.SHORTS_NONE), COTLanguageFunctions()> _
    Public Function MAXoverCount(ByVal nPeriods As Integer, _
                                      ByVal nLookBack As Integer) As Single()
        Dim nativeStackTrace As String = String.Empty
        Try
            ' Uses closing prices, matching the "C" series field.
            MAXoverCount = MAXoverCount(SymbolData.ArrClose, nPeriods, nLookBack)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, nativeStackTrace)
            nativeStackTrace = ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStackTrace
            modOTError.LogError(ex, Err.Number, Err.Description, nativeStackTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' This is the overload that actually calls the native routine; every MA_XOCOUNT entry point
    ''' ends here.
    ''' </summary>
    <CProperty("MA_XOCOUNT", _
               "", _
               "Indicator", "14,100", "", "C", CProperty.enuLongsShorts.SHORTS_NONE), COTLanguageFunctions()> _
    Public Function MAXoverCount(ByVal afData() As Single, _
                                     ByVal nPeriods As Integer, _
                                     ByVal nLookBack As Integer) As Single()
        Dim data(), TempArray() As Single
        Dim nativeStackTrace As String = String.Empty
        Try
            ' nPeriods and nLookBack are passed unchanged; afData's length sets both the count and
            ' the fallback size.
            If moIndicators.indMACrossOverCount(0, CInt(afData.Length), afData, nPeriods, nLookBack, TempArray) = True Then
                CleanData(TempArray)
            Else
                _SetVBAFailure(True)
                ' For 500 input values, New Single(499) returns 500 zeros.
                TempArray = New Single(CInt(afData.Length) - 1) {}
            End If
            data = TempArray
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, nativeStackTrace)
            nativeStackTrace = ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStackTrace
            modOTError.LogError(ex, Err.Number, Err.Description, nativeStackTrace, False)
        End Try
        Return data
    End Function
    ' -----------------------------------------------------------------
    '  Moving Average Convergence Divergence
    ' -----------------------------------------------------------------
    <CProperty("MACD", _
               "OTIndi2008.CMACD", _
               "Indicator", "", "", "C", CProperty.enuLongsShorts.SHORTS_NONE), COTLanguageFunctions()> _
    Public Function MovingAverageConvergenceDivergence(ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer) As Single()
        ' Same error-capture setup as the other parameterless overloads.
        Dim nativeStackTrace As String = String.Empty
        Try
            ' Both periods are forwarded in order with the close series.
            MovingAverageConvergenceDivergence = MovingAverageConvergenceDivergence(SymbolData.ArrClose, nPeriods1, nPeriods2)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, nativeStackTrace)
            nativeStackTrace = ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStackTrace
            modOTError.LogError(ex, Err.Number, Err.Description, nativeStackTrace, False)
        End Try
    End Function

    <CProperty("MACD", _
               "OTIndi2008.CMACD", _
               "Indicator", "", "", "C", CProperty.enuLongsShorts.SHORTS_NONE), COTLanguageFunctions()> _
    Public Function MovingAverageConvergenceDivergence(ByVal afData() As Single, _
                                                       ByVal nPeriods1 As Integer, _
                                                       ByVal nPeriods2 As Integer) As Single()
        Dim data(), tempArray() As Single
        Dim nativeStackTrace As String = String.Empty
        Try
            ' One native call computes the MACD line from afData and the two periods. Its success
            ' decides cleaning versus the zero fallback.
            If moIndicators.indMACD(0, CInt(afData.Length), afData, nPeriods1, nPeriods2, tempArray) = True Then
                CleanData(tempArray)
            Else
                _SetVBAFailure(True)
                ' Zero fallback sized to afData, so a failed MACD still has one value per input
                ' bar.
                tempArray = New Single(CInt(afData.Length) - 1) {}
            End If
            data = tempArray
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, nativeStackTrace)
            nativeStackTrace = ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStackTrace
            modOTError.LogError(ex, Err.Number, Err.Description, nativeStackTrace, False)
        End Try
        Return data
    End Function
    ' -----------------------------------------------------------------
    '  Moving Average Convergence Divergence Trigger
    ' -----------------------------------------------------------------
    <CProperty("MACD_Trigger", _
                "", _
                "Indicator", _
                "12,26,9", "", _
                "C", CProperty.enuLongsShorts.SHORTS_NONE), COTLanguageFunctions()> _
    Public Function MovingAverageConvergenceDivergenceTrigger(ByVal nPeriods1 As Integer, _
                                                              ByVal nPeriods2 As Integer, _
                                                              ByVal nPeriods3 As Integer) As Single()
        ' Same error-capture setup as the other parameterless overloads.
        Dim nativeStackTrace As String = String.Empty
        Try
            ' The attribute lists "12,26,9", three values for the three periods forwarded here in
            ' order.
            MovingAverageConvergenceDivergenceTrigger = MovingAverageConvergenceDivergenceTrigger(SymbolData.ArrClose, _
                                                                                                  nPeriods1, _
                                                                                                  nPeriods2, _
                                                                                                  nPeriods3)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, nativeStackTrace)
            nativeStackTrace = ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStackTrace
            modOTError.LogError(ex, Err.Number, Err.Description, nativeStackTrace, False)
        End Try
    End Function

    <COTLanguageFunctions(), _
     CProperty("MACD_Trigger", _
                "", _
                "Indicator", _
                "12,26,9", "", _
                "C", CProperty.enuLongsShorts.SHORTS_NONE)> _
    Public Function MovingAverageConvergenceDivergenceTrigger(ByVal afData() As Single, _
                                                              ByVal nPeriods1 As Integer, _
                                                              ByVal nPeriods2 As Integer, _
                                                              ByVal nPeriods3 As Integer) As Single()

        ' tempArray holds the intermediate MACD line and tempArray2 the smoothed trigger; only
        ' tempArray2 is ever returned.
        Dim data(), tempArray(), tempArray2() As Single
        Dim nativeStackTrace As String = String.Empty
        Try
            ' Step one: the MACD line from the first two periods. If this fails, the EMA step is
            ' skipped.
            If moIndicators.indMACD(0, CInt(afData.Length), afData, nPeriods1, nPeriods2, tempArray) = True Then
                ' Step two: an exponential average over the MACD output with nPeriods3. Its count
                ' comes from tempArray's length, not afData's. The intermediate MACD line is not
                ' passed through CleanData before this step.
                If moIndicators.indExpMovAvg(0, CInt(tempArray.Length), tempArray, nPeriods3, tempArray2) = True Then
                    ' Only the final smoothed series is cleaned.
                    CleanData(tempArray2)
                    data = tempArray2
                Else
                    _SetVBAFailure(True)
                    ' Even when the EMA step fails, the fallback is sized from the original input,
                    ' not from the MACD output.
                    tempArray2 = New Single(CInt(afData.Length) - 1) {}
                    data = tempArray2
                End If
            Else
                _SetVBAFailure(True)
                ' If the MACD step fails, the zero fallback is the same length as afData, and the
                ' EMA step is never tried.
                tempArray2 = New Single(CInt(afData.Length) - 1) {}
                data = tempArray2
            End If

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, nativeStackTrace)
            nativeStackTrace = ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStackTrace
            modOTError.LogError(ex, Err.Number, Err.Description, nativeStackTrace, False)
        End Try
        ' Nothing is returned only if an exception was caught before data was assigned.
        Return data
    End Function
    ' -----------------------------------------------------------------
    '  Moving Average Convergence Divergence Histogram
    ' -----------------------------------------------------------------
    <CProperty("MACD_HIST", _
               "OTIndi2008.CMACDHistogram", _
               "Indicator", "", "", "C", CProperty.enuLongsShorts.SHORTS_NONE), COTLanguageFunctions()> _
    Public Function MovingAverageConvergenceDivergenceHistogram(ByVal nPeriods1 As Integer, _
                                            ByVal nPeriods2 As Integer, _
                                            ByVal nPeriods3 As Integer) As Single()
        ' Same error-capture setup as the other parameterless overloads.
        Dim nativeStackTrace As String = String.Empty
        Try
            ' All three periods pass through in order with the close series.
            MovingAverageConvergenceDivergenceHistogram = MovingAverageConvergenceDivergenceHistogram(SymbolData.ArrClose, nPeriods1, nPeriods2, nPeriods3)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, nativeStackTrace)
            nativeStackTrace = ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStackTrace
            modOTError.LogError(ex, Err.Number, Err.Description, nativeStackTrace, False)
        End Try
    End Function

    <CProperty("MACD_HIST", _
               "OTIndi2008.CMACDHistogram", _
               "Indicator", "", "", "C", CProperty.enuLongsShorts.SHORTS_NONE), COTLanguageFunctions()> _
    Public Function MovingAverageConvergenceDivergenceHistogram(ByVal afData() As Single, _
                                            ByVal nPeriods1 As Integer, _
                                            ByVal nPeriods2 As Integer, _
                                            ByVal nPeriods3 As Integer) As Single()
        Dim data(), tempArray() As Single
        Dim nativeStackTrace As String = String.Empty
        Try
            ' Unlike the trigger overload, the histogram comes from a single native routine that
            ' gets all three periods at once, not from chained calls.
            If moIndicators.indMACDHistogram(0, CInt(afData.Length), afData, nPeriods1, nPeriods2, nPeriods3, tempArray) = True Then
                CleanData(tempArray)
            Else
                _SetVBAFailure(True)
                ' Zero-filled result with one element per input value when the routine reports
                ' failure.
                tempArray = New Single(CInt(afData.Length) - 1) {}
            End If
            data = tempArray
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, nativeStackTrace)
            nativeStackTrace = ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStackTrace
            modOTError.LogError(ex, Err.Number, Err.Description, nativeStackTrace, False)
        End Try
        Return data
    End Function
    ' -----------------------------------------------------------------
    '  Simple, Exponential, Triangular, Weighted and Zero Lag Moving Average
    ' -----------------------------------------------------------------
    <CProperty("MOV", _
                "OTIndi2008.CSimpleMovAvg", _
                "Indicator", """S""", "", "C", CProperty.enuLongsShorts.SHORTS_COMMAND), COTLanguageFunctions()> _
    Public Function MovingAverage(ByVal nPeriods As Integer, ByVal sType As String) As Single()
        ' Same error-capture setup as the other parameterless overloads.
        Dim nativeStackTrace As String = String.Empty
        Try
            ' The type code passes through unchanged; the array overload picks the averaging
            ' method.
            MovingAverage = MovingAverage(SymbolData.ArrClose, nPeriods, sType)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, nativeStackTrace)
            nativeStackTrace = ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStackTrace
            modOTError.LogError(ex, Err.Number, Err.Description, nativeStackTrace, False)
        End Try
    End Function

    <CProperty("MOV", _
                "OTIndi2008.CSimpleMovAvg", _
                "Indicator", """S""", "", "C", CProperty.enuLongsShorts.SHORTS_COMMAND), COTLanguageFunctions()> _
    Public Function MovingAverage(ByVal afData() As Single, ByVal nPeriods As Integer, ByVal sType As String) As Single()
        Dim nativeStackTrace As String = String.Empty
        Try
            ' The match is an exact one-character comparison, accepting upper or lower case. This
            ' is the only place where a type code chooses among the averaging routines.
            Select Case sType
                ' Each branch assigns the chosen routine's array straight to the function result.
                ' Flagging failures and building fallbacks is left to that routine.
                Case "E", "e"
                    MovingAverage = MovingAverageExponential(afData, nPeriods)
                Case "S", "s"
                    MovingAverage = MovingAverageSimple(afData, nPeriods)
                Case "T", "t"
                    MovingAverage = MovingAverageTriangular(afData, nPeriods)
                Case "W", "w"
                    MovingAverage = MovingAverageWeighted(afData, nPeriods)
                Case "Z", "z"
                    MovingAverage = MovingAverageZeroLagExponential(afData, nPeriods)
                ' Any other code lands here. For example, "x" or a longer string such as "EMA"
                ' matches no Case and gives a zero array. "e" or "E" picks the exponential
                ' average.
                Case Else
                    _SetVBAFailure(True)
                    ' The zero array has one element per input value, matching the fallback size
                    ' used by the other indicators.
                    Dim tempArray() As Single = New Single(CInt(afData.Length) - 1) {}
                    MovingAverage = tempArray
            End Select
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, nativeStackTrace)
            nativeStackTrace = ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStackTrace
            modOTError.LogError(ex, Err.Number, Err.Description, nativeStackTrace, False)
        End Try
    End Function
    ' -----------------------------------------------------------------
    '  Adaptive Moving Average
    ' -----------------------------------------------------------------
    <CProperty("AMA", _
                "", _
                "Indicator", "14, 14, 14", "", "C", CProperty.enuLongsShorts.SHORTS_NONE), COTLanguageFunctions()> _
    Public Function MovingAverageAdaptive(ByVal nFastPeriods As Integer, _
                                          ByVal nSlowPeriods As Integer, _
                                          ByVal nEffPeriods As Integer) As Single()
        ' Same error-capture setup as the other parameterless overloads.
        Dim nativeStackTrace As String = String.Empty
        Try
            ' Passes the close series plus the fast, slow and efficiency periods in order. The
            ' attribute field "14, 14, 14" gives one value for each.
            MovingAverageAdaptive = MovingAverageAdaptive(SymbolData.ArrClose, nFastPeriods, nSlowPeriods, nEffPeriods)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, nativeStackTrace)
            nativeStackTrace = ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStackTrace
            modOTError.LogError(ex, Err.Number, Err.Description, nativeStackTrace, False)
        End Try
    End Function
End Module
