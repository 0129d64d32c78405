' Exposes a set of price-series indicators as script-callable functions, each a thin wrapper
' around a matching moIndicators.indXxx routine that fills an output array and returns a success
' flag. Most indicators come in pairs: an overload taking only periods reads the current symbol's
' series from SymbolData and forwards them to an overload taking explicit arrays. On success the
' computed array is passed through CleanData and returned. On failure _SetVBAFailure(True) is
' raised and a zero-filled array the same length as the input is returned, so callers still get
' one value per bar. Exceptions accepted by FilterNativeException are logged with any native stack
' text, and the function then returns Nothing.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports Editor
Imports AlbeTix
Imports AlbeTix.modIndicators

Partial Public Module _modIndicators

    ''' <summary>
    ''' Unlike the other indicators, this has no SymbolData overload, so callers must pass all four
    ''' series. The bar count handed to indGapCounter comes from afOpen alone, so the high, low and
    ''' close arrays are expected to match it.
    ''' </summary>
    <CProperty("GAP_UP", "", "Indicator", "50,2,3,14", "", "O,H,L,C", CProperty.enuLongsShorts.[long])> <COTLanguageFunctions()> Public Function GapCounterUp(ByVal afOpen() As Single, ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal nPeriods As Integer, ByVal fValue As Single, ByVal enuUnits As enuPriceUnit, ByVal nATRPeriods As Integer) As Single()
        ' Declared outside the Try so that the exception filter can pass it to
        ' FilterNativeException and the Catch block can append it to the logged stack trace.
        Dim strStack As String = String.Empty
        Try

            ' These two flags are passed to indGapCounter as fixed values; nothing in this
            ' function reads them afterwards.
            Dim bMakeSafe As Boolean = True
            Dim bUnsafe As Boolean = False
            Dim afReturnVal() As Single

            ' The leading 0 and afOpen.Length give the start index and bar count. Units and ATR
            ' periods are forwarded unchanged, so fValue is read in whatever unit enuUnits
            ' selects.
            If moIndicators.indGapCounter(0, afOpen.Length, afOpen, afHigh, afLow, afClose, nPeriods, fValue, enuUnits, nATRPeriods, bMakeSafe, bUnsafe, afReturnVal) Then
                ' Computed output always goes through CleanData before it reaches the caller, and
                ' every indicator in this module follows the same rule.
                CleanData(afReturnVal)
                GapCounterUp = afReturnVal
            Else
                ' Records the failure for the caller to see, instead of throwing.
                _SetVBAFailure(True)
                ' ReDim gives upper bound Length - 1, so 100 input bars give 100 zeros. An empty
                ' input gives ReDim (-1), which is a zero-length array.
                ReDim GapCounterUp(afOpen.Length - 1)
            End If


        Catch ex As Exception When FilterNativeException(IntPtr.Zero, strStack)
            ' Reached only when the filter returns True, and no return value has been assigned on
            ' this path, so the function yields Nothing. If the filter returns False, the
            ' exception propagates to the caller.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Reads the highs of the current symbol and delegates to the array overload. Any failure
    ''' handling and CleanData happen there.
    ''' </summary>
    <CProperty("HHV", "OTIndi2008.CHighestHigh", "Indicator", "", "", "H", CProperty.enuLongsShorts.[long])> <COTLanguageFunctions()> Public Function HighestHigh(ByVal nPeriods As Integer) As Single()
        Dim strStack As String = String.Empty
        Try

            ' VB resolves this call to the two-argument overload by its signature, so it is not a
            ' recursive call to this function.
            HighestHigh = HighestHigh(SymbolData.ArrHigh, nPeriods)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Computes the indicator over any single series, not only highs, because the caller chooses
    ''' afData.
    ''' </summary>
    <CProperty("HHV", "OTIndi2008.CHighestHigh", "Indicator", "", "", "H", CProperty.enuLongsShorts.[long])> <COTLanguageFunctions()> Public Function HighestHigh(ByVal afData() As Single, ByVal nPeriods As Integer) As Single()
        Dim strStack As String = String.Empty
        Try

            Dim afReturnVal() As Single

            ' The whole array is processed, starting at index 0, with a count of afData.Length.
            If moIndicators.indHighestHigh(0, afData.Length, afData, nPeriods, afReturnVal) Then
                CleanData(afReturnVal)
                HighestHigh = afReturnVal
            Else
                _SetVBAFailure(True)
                ' The fallback array matches afData in length, so bar indexes stay aligned with
                ' the input even when nothing was computed.
                ReDim HighestHigh(afData.Length - 1)
            End If


        Catch ex As Exception When FilterNativeException(IntPtr.Zero, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Feeds the current symbol's highs and lows to the explicit-array overload. The three period
    ''' and deviation settings are passed through untouched.
    ''' </summary>
    <CProperty("INERTIA", "OTIndi2008.CInertia", "Indicator", "", "", "H,L", CProperty.enuLongsShorts.[long])> <COTLanguageFunctions()> Public Function Inertia(ByVal nRVIPeriods As Integer, ByVal nStdDevs As Integer, ByVal nMovAvgPeriods As Integer) As Single()
        Dim strStack As String = String.Empty
        Try

            Inertia = Inertia(SymbolData.ArrHigh, SymbolData.ArrLow, nRVIPeriods, nStdDevs, nMovAvgPeriods)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' The bar count is taken from afHigh only, so afLow must be at least as long.
    ''' </summary>
    <CProperty("INERTIA", "OTIndi2008.CInertia", "Indicator", "", "", "H,L", CProperty.enuLongsShorts.[long])> <COTLanguageFunctions()> Public Function Inertia(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal nRVIPeriods As Integer, ByVal nStdDevs As Integer, ByVal nMovAvgPeriods As Integer) As Single()
        Dim strStack As String = String.Empty
        Try

            Dim afReturnVal() As Single

            ' Argument order matters here: the arrays come before the three integer settings, and
            ' the single output is last.
            If moIndicators.indInertia(0, afHigh.Length, afHigh, afLow, nRVIPeriods, nStdDevs, nMovAvgPeriods, afReturnVal) Then
                CleanData(afReturnVal)
                Inertia = afReturnVal
            Else
                _SetVBAFailure(True)
                ReDim Inertia(afHigh.Length - 1)
            End If


        Catch ex As Exception When FilterNativeException(IntPtr.Zero, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Supplies the current symbol's high, low and close series to the array overload that returns
    ''' the lower band.
    ''' </summary>
    <CProperty("KLT_LOWER", "OTIndi2008.CKeltnerChannel", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.none)> <COTLanguageFunctions()> Public Function KeltnerChannelLower(ByVal nPeriods As Integer) As Single()
        Dim strStack As String = String.Empty
        Try

            KeltnerChannelLower = KeltnerChannelLower(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, nPeriods)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' This overload and KeltnerChannelUpper make the same indKeltnerChannel call. They differ only
    ''' in which of its two output arrays they hand back.
    ''' </summary>
    <CProperty("KLT_LOWER", "OTIndi2008.CKeltnerChannel", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.none)> <COTLanguageFunctions()> Public Function KeltnerChannelLower(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal nPeriods As Integer) As Single()
        Dim strStack As String = String.Empty
        Try
            Dim afReturnVal() As Single
            Dim afMiddleBand() As Single

            ' Two output arrays are filled by this call. This overload returns the last one,
            ' afReturnVal, and discards afMiddleBand.
            If moIndicators.indKeltnerChannel(0, afHigh.Length, afHigh, afLow, afClose, nPeriods, afMiddleBand, afReturnVal) Then
                CleanData(afReturnVal)
                KeltnerChannelLower = afReturnVal
            Else
                _SetVBAFailure(True)
                ReDim KeltnerChannelLower(afHigh.Length - 1)
            End If


        Catch ex As Exception When FilterNativeException(IntPtr.Zero, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Mirrors KeltnerChannelLower, forwarding the same three SymbolData series to the array
    ''' overload.
    ''' </summary>
    <CProperty("KLT_UPPER", "OTIndi2008.CKeltnerChannel", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.[short])> <COTLanguageFunctions()> Public Function KeltnerChannelUpper(ByVal nPeriods As Integer) As Single()
        Dim strStack As String = String.Empty
        Try

            KeltnerChannelUpper = KeltnerChannelUpper(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, nPeriods)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Shares the indKeltnerChannel call with KeltnerChannelLower, but returns the other output
    ''' array.
    ''' </summary>
    <CProperty("KLT_UPPER", "OTIndi2008.CKeltnerChannel", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.[short])> <COTLanguageFunctions()> Public Function KeltnerChannelUpper(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal nPeriods As Integer) As Single()
        Dim strStack As String = String.Empty
        Try

            Dim afReturnVal() As Single
            Dim afMiddleBand() As Single

            ' Here the array in the afMiddleBand position is cleaned and returned, and afReturnVal
            ' is discarded. This is the reverse of the lower-band overload.
            If moIndicators.indKeltnerChannel(0, afHigh.Length, afHigh, afLow, afClose, nPeriods, afMiddleBand, afReturnVal) Then
                CleanData(afMiddleBand)
                KeltnerChannelUpper = afMiddleBand
            Else
                _SetVBAFailure(True)
                ReDim KeltnerChannelUpper(afHigh.Length - 1)
            End If


        Catch ex As Exception When FilterNativeException(IntPtr.Zero, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Uses Return rather than assigning to the function name. Either way the array overload's
    ''' result, including its zero-filled fallback, passes straight through.
    ''' </summary>
    <CProperty("KVO", "OTIndi2008.CKlingerOscillator", "Indicator", "", "", "H,L,C,V", CProperty.enuLongsShorts.[long])> <COTLanguageFunctions()> Public Function KlingerOscillator(ByVal nPeriods As Integer) As Single()
        Dim strStack As String = String.Empty
        Try

            ' Forwards the volume series as well, because the oscillator needs four inputs.
            Return KlingerOscillator(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, SymbolData.ArrVolume, nPeriods)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' The oscillator line is the first of two outputs from indKlingerOscillator. The trigger
    ''' output is filled but dropped here, and KlingerOscillatorTrigger returns it instead.
    ''' </summary>
    <CProperty("KVO", "OTIndi2008.CKlingerOscillator", "Indicator", "", "", "H,L,C,V", CProperty.enuLongsShorts.[long])> <COTLanguageFunctions()> Public Function KlingerOscillator(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal afVolume() As Single, ByVal nPeriods As Integer) As Single()
        Dim strStack As String = String.Empty
        Try
            Dim afReturnVal() As Single
            Dim afTrigger() As Single

            ' The argument layout differs from most calls in this module. The second argument is
            ' afClose.Length - 1, and nPeriods comes before the arrays. The fallback array is
            ' still sized to afClose.Length.
            If moIndicators.indKlingerOscillator(0, afClose.Length - 1, nPeriods, afHigh, afLow, afClose, afVolume, afReturnVal, afTrigger) Then
                CleanData(afReturnVal)
                KlingerOscillator = afReturnVal
            Else
                _SetVBAFailure(True)
                ReDim KlingerOscillator(afClose.Length - 1)
            End If


        Catch ex As Exception When FilterNativeException(IntPtr.Zero, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Same input set as KlingerOscillator, but routed to the overload that returns the second
    ''' output series.
    ''' </summary>
    <CProperty("KVO_TRIGGER", "OTIndi2008.CKlingerOscillator", "Indicator", "", "", "H,L,C,V", CProperty.enuLongsShorts.both)> <COTLanguageFunctions()> Public Function KlingerOscillatorTrigger(ByVal nPeriods As Integer) As Single()
        Dim strStack As String = String.Empty
        Try

            Return KlingerOscillatorTrigger(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, SymbolData.ArrVolume, nPeriods)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Makes the same indKlingerOscillator call as KlingerOscillator and keeps the other output.
    ''' </summary>
    <CProperty("KVO_TRIGGER", "OTIndi2008.CKlingerOscillator", "Indicator", "", "", "H,L,C,V", CProperty.enuLongsShorts.both)> <COTLanguageFunctions()> Public Function KlingerOscillatorTrigger(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal afVolume() As Single, ByVal nPeriods As Integer) As Single()
        Dim strStack As String = String.Empty
        Try
            Dim afKVO() As Single
            Dim afReturnVal() As Single

            ' Here the oscillator line lands in afKVO and is discarded, while the last output
            ' argument, afReturnVal, is cleaned and returned.
            If moIndicators.indKlingerOscillator(0, afClose.Length - 1, nPeriods, afHigh, afLow, afClose, afVolume, afKVO, afReturnVal) Then
                CleanData(afReturnVal)
                KlingerOscillatorTrigger = afReturnVal
            Else
                _SetVBAFailure(True)
                ReDim KlingerOscillatorTrigger(afClose.Length - 1)
            End If


        Catch ex As Exception When FilterNativeException(IntPtr.Zero, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Applies the regression curve to the current symbol's closes through the array overload.
    ''' </summary>
    <CProperty("LNREG", "OTIndi2008.CLinearRegressionCurve", "Indicator", "", "", "C", CProperty.enuLongsShorts.[long])> <COTLanguageFunctions()> Public Function LinearRegressionCurve(ByVal nPeriods As Integer) As Single()
        Dim strStack As String = String.Empty
        Try

            LinearRegressionCurve = LinearRegressionCurve(SymbolData.ArrClose, nPeriods)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Accepts any series, so scripts can apply the curve to derived data rather than raw closes.
    ''' </summary>
    <CProperty("LNREG", "OTIndi2008.CLinearRegressionCurve", "Indicator", "", "", "C", CProperty.enuLongsShorts.[long])> <COTLanguageFunctions()> Public Function LinearRegressionCurve(ByVal afData() As Single, ByVal nPeriods As Integer) As Single()
        Dim strStack As String = String.Empty
        Try

            Dim afReturnVal() As Single

            ' Output is a single array covering the same index range as afData, starting at 0.
            If moIndicators.indLinearRegressionCurve(0, afData.Length, afData, nPeriods, afReturnVal) Then
                CleanData(afReturnVal)
                LinearRegressionCurve = afReturnVal
            Else
                _SetVBAFailure(True)
                ReDim LinearRegressionCurve(afData.Length - 1)
            End If


        Catch ex As Exception When FilterNativeException(IntPtr.Zero, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Applies the regression line to the current symbol's closes through the array overload.
    ''' </summary>
    <CProperty("LNREG_LINE", "OTIndi2008.CLinearRegressionLine", "Indicator", "", "", "C", CProperty.enuLongsShorts.[long])> <COTLanguageFunctions()> Public Function LinearRegressionLine(ByVal nPeriods As Integer) As Single()
        Dim strStack As String = String.Empty
        Try

            LinearRegressionLine = LinearRegressionLine(SymbolData.ArrClose, nPeriods)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Array form of the regression line. On failure it follows the same rule as its siblings: a
    ''' flagged failure and a zero-filled array of afData's length.
    ''' </summary>
    <CProperty("LNREG_LINE", "OTIndi2008.CLinearRegressionLine", "Indicator", "", "", "C", CProperty.enuLongsShorts.[long])> <COTLanguageFunctions()> Public Function LinearRegressionLine(ByVal afData() As Single, ByVal nPeriods As Integer) As Single()
        Dim strStack As String = String.Empty
        Try

            Dim afReturnVal() As Single


            ' The call shape matches indLinearRegressionCurve: start, count, data, periods, then
            ' output.
            If moIndicators.indLinearRegressionLine(0, afData.Length, afData, nPeriods, afReturnVal) Then
                CleanData(afReturnVal)
                LinearRegressionLine = afReturnVal
            Else
                _SetVBAFailure(True)
                ReDim LinearRegressionLine(afData.Length - 1)
            End If


        Catch ex As Exception When FilterNativeException(IntPtr.Zero, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Applies the slope calculation to the current symbol's closes through the array overload.
    ''' </summary>
    <CProperty("LNREG_SLOPE", "OTIndi2008.CLinearRegressionSlope", "Indicator", "", "", "C", CProperty.enuLongsShorts.[long])> <COTLanguageFunctions()> Public Function LinearRegressionSlope(ByVal nPeriods As Integer) As Single()
        Dim strStack As String = String.Empty
        Try

            LinearRegressionSlope = LinearRegressionSlope(SymbolData.ArrClose, nPeriods)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Only the first of the two outputs from indLinearRegressionSlope is returned to the caller.
    ''' </summary>
    <CProperty("LNREG_SLOPE", "OTIndi2008.CLinearRegressionSlope", "Indicator", "", "", "C", CProperty.enuLongsShorts.[long])> <COTLanguageFunctions()> Public Function LinearRegressionSlope(ByVal afData() As Single, ByVal nPeriods As Integer) As Single()
        Dim strStack As String = String.Empty
        Try
            Dim afReturnVal() As Single
            Dim afReturnVal2() As Single

            ' nPeriods precedes afData in this call, unlike the curve and line calls. afReturnVal2
            ' is filled but never read.
            If moIndicators.indLinearRegressionSlope(0, afData.Length, nPeriods, afData, afReturnVal, afReturnVal2) Then
                CleanData(afReturnVal)
                LinearRegressionSlope = afReturnVal
            Else
                _SetVBAFailure(True)
                ReDim LinearRegressionSlope(afData.Length - 1)
            End If


        Catch ex As Exception When FilterNativeException(IntPtr.Zero, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Forwards the closes and all three period settings to the array overload.
    ''' </summary>
    <CProperty("LNREG_HIST", "OTIndi2008.CLinearRegressionSlopeHist", "Indicator", "", "", "C", CProperty.enuLongsShorts.[long])> <COTLanguageFunctions()> Public Function LinearRegressionSlopeHistogram(ByVal nPeriods As Integer, ByVal nMAPeriods1 As Integer, ByVal nMAPeriods2 As Integer) As Single()
        Dim strStack As String = String.Empty
        Try

            LinearRegressionSlopeHistogram = LinearRegressionSlopeHistogram(SymbolData.ArrClose, nPeriods, nMAPeriods1, nMAPeriods2)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' The two extra period arguments are passed through unchanged to
    ''' indLinearRegressionSlopeHistogram, which owns their meaning.
    ''' </summary>
    <CProperty("LNREG_HIST", "OTIndi2008.CLinearRegressionSlopeHist", "Indicator", "", "", "C", CProperty.enuLongsShorts.[long])> <COTLanguageFunctions()> Public Function LinearRegressionSlopeHistogram(ByVal afData() As Single, ByVal nPeriods As Integer, ByVal nMAPeriods1 As Integer, ByVal nMAPeriods2 As Integer) As Single()
        Dim strStack As String = String.Empty
        Try

            Dim afReturnVal() As Single

            ' One output array is produced, and it is cleaned on success like every other
            ' indicator here.
            If moIndicators.indLinearRegressionSlopeHistogram(0, afData.Length, afData, nPeriods, nMAPeriods1, nMAPeriods2, afReturnVal) Then
                CleanData(afReturnVal)
                LinearRegressionSlopeHistogram = afReturnVal
            Else
                _SetVBAFailure(True)
                ReDim LinearRegressionSlopeHistogram(afData.Length - 1)
            End If


        Catch ex As Exception When FilterNativeException(IntPtr.Zero, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Reads the current symbol's lows and delegates to the array overload, as HighestHigh does for
    ''' highs.
    ''' </summary>
    <CProperty("LLV", "OTIndi2008.CLowestLow", "Indicator", "", "", "L", CProperty.enuLongsShorts.[long])> <COTLanguageFunctions()> Public Function LowestLow(ByVal nPeriods As Integer) As Single()
        Dim strStack As String = String.Empty
        Try

            LowestLow = LowestLow(SymbolData.ArrLow, nPeriods)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Like HighestHigh's array form, it works on any caller-supplied series.
    ''' </summary>
    <CProperty("LLV", "OTIndi2008.CLowestLow", "Indicator", "", "", "L", CProperty.enuLongsShorts.[long])> <COTLanguageFunctions()> Public Function LowestLow(ByVal afData() As Single, ByVal nPeriods As Integer) As Single()
        Dim strStack As String = String.Empty
        Try
            Dim afReturnVal() As Single

            ' Range and output handling match indHighestHigh: start at 0, count afData.Length, one
            ' result array.
            If moIndicators.indLowestLow(0, afData.Length, afData, nPeriods, afReturnVal) Then
                CleanData(afReturnVal)
                LowestLow = afReturnVal
            Else
                _SetVBAFailure(True)
                ' The zero-filled fallback keeps one slot per input bar, so downstream indexing by
                ' bar number still works after a failure.
                ReDim LowestLow(afData.Length - 1)
            End If


        Catch ex As Exception When FilterNativeException(IntPtr.Zero, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack, False)
        End Try

    End Function

End Module
