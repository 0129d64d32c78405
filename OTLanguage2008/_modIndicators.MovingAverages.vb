Partial Public Module _modIndicators

    'declaration for defined indicator lib

#Region " Moving Average "

    ''' <summary>
    ''' Returns the Moving Average Adaptive for the data values given
    ''' </summary>
    ''' <param name="afData">Array of input data</param>
    ''' <param name="nFastPeriods">Fast Period value</param>
    ''' <param name="nSlowPeriods">Slow Period value </param>
    ''' <param name="nEffPeriods">Effective Period Value </param>
    ''' <returns>MAA array</returns>
    <Editor.CProperty("AMA", "", "Indicator", "14, 14, 14", "", "C", Editor.CProperty.enuLongsShorts.SHORT_INDI), Editor.COTLanguageFunctions()> _
    Public Function MovingAverageAdaptive(ByVal afData As Single(), _
        ByVal nFastPeriods As Integer, ByVal nSlowPeriods As Integer, ByVal nEffPeriods As Integer) As Single()

        ' Left as Nothing because the library fills it through its last argument. If an exception
        ' is caught before the function result is assigned, the caller receives Nothing rather
        ' than a zero-filled array.
        Dim asMAA() As Single = Nothing

        ' Starts empty and is handed to the native exception filter. Whatever it holds when the
        ' Catch body runs is appended to the logged stack text.
        Dim sFUNCTION_NAME As String = String.Empty

        ' The When filter is evaluated before the Catch body runs. If the filter returns False,
        ' the exception is not caught here and passes on to the caller.
        Try
            'calculate array
            If moIndicators.indMovingAverageAdaptive(0, afData.Length, afData, nFastPeriods, nSlowPeriods, nEffPeriods, asMAA) Then
                ' Only a successful result goes through CleanData. The failure branch below
                ' returns plain zeros that are never cleaned.
                Call CleanData(asMAA)
            Else
                ' The failure is recorded through the flag rather than thrown, and the function
                ' still goes on to return an array.
                Call _SetVBAFailure(True)
                ' ReDim without Preserve gives Singles of 0, one per input value. For 250 bars
                ' that is indices 0 to 249, all 0. An empty input gives ReDim(-1), which is an
                ' empty array.
                ReDim asMAA(afData.Length - 1)
            End If

            'return the array
            MovingAverageAdaptive = asMAA

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sFUNCTION_NAME)
            ' Err.Number and Err.Description reflect the caught exception. The last argument is
            ' False for every function in this module.
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFUNCTION_NAME, False)
        End Try
    End Function


    ''' <summary>
    ''' Returns the Moving Average Envelope Lower for the data values given
    ''' </summary>
    ''' <param name="nPeriods">Number of Periods</param>
    ''' <param name="nOffset">Number of offset values</param>
    ''' <param name="fPctAbove">Percentage above the average</param>
    ''' <param name="fPctBelow">Percentage below the average</param>
    ''' <returns>MAE array</returns>
    ''' <example>Dim mae() As Single = MovingAverageEnvelopeLower(30, 7, 2.5, 1.5)</example>
    <Editor.COTLanguageFunctions(), Editor.CProperty("ENV_LOWER", "", "Indicator", "9,1,1,0", "", "H,L", Editor.CProperty.enuLongsShorts.SHORT_GRAPH)> _
    Public Function MovingAverageEnvelopeLower(ByVal nPeriods As Integer, ByVal nOffset As Integer, _
                ByVal fPctAbove As Single, ByVal fPctBelow As Single) As Single()

        ' Starts empty and is filled or left empty by the filter, then written into the log text.
        Dim sFUNCTION_NAME As String = String.Empty

        ' The high and low series of the current symbol feed the array overload, which does the
        ' computation and has its own handler. This Catch only sees exceptions that overload's
        ' filter declines or that arise while reading SymbolData.
        Try
            'return the array
            MovingAverageEnvelopeLower = _
                MovingAverageEnvelopeLower(_modMain.SymbolData.ArrHigh, _modMain.SymbolData.ArrLow, _
                    nPeriods, nOffset, fPctAbove, fPctBelow)

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sFUNCTION_NAME)
            ' Reached only when the filter accepts the exception. The function then returns
            ' Nothing, since no result was assigned.
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFUNCTION_NAME, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the Moving Average Envelope Lower for the data values given
    ''' </summary>
    ''' <param name="afHigh">Array of high values</param>
    ''' <param name="afLow">Array of low values</param>
    ''' <param name="nPeriods">Number of Periods</param>
    ''' <param name="nOffset">Number of offset values</param>
    ''' <param name="fPctAbove">Percentage above the average</param>
    ''' <param name="fPctBelow">Percentage below the average</param>
    ''' <returns>MAE array</returns>
    <Editor.CProperty("ENV_LOWER", "", "Indicator", "9,1,1,0", "", "H,L", Editor.CProperty.enuLongsShorts.SHORT_GRAPH), Editor.COTLanguageFunctions()> _
    Public Function MovingAverageEnvelopeLower(ByVal afHigh() As Single, ByVal afLow() As Single, _
        ByVal nPeriods As Integer, ByVal nOffset As Integer, _
        ByVal fPctAbove As Single, ByVal fPctBelow As Single) As Single()

        ' One library call fills both bands. This overload keeps asMAE and discards asUpper.
        Dim asUpper() As Single = Nothing, asMAE() As Single = Nothing

        Dim sFUNCTION_NAME As String = String.Empty

        ' The count passed to the library comes from afHigh alone, and the same count applies to
        ' afLow. afLow is expected to hold at least as many values.
        Try
            'get array
            If moIndicators.indMovingAverageEnvelope(0, afHigh.Length, afHigh, afLow, _
                nPeriods, nOffset, fPctAbove, fPctBelow, asUpper, asMAE) Then

                ' Only the lower band is cleaned and returned. The upper band from the same call
                ' is dropped.
                Call CleanData(asMAE)
            Else
                Call _SetVBAFailure(True)
                ' Sized from afHigh so the placeholder matches the count given to the library.
                ReDim asMAE(afHigh.Length - 1)
            End If

            'return the array
            MovingAverageEnvelopeLower = asMAE

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sFUNCTION_NAME)
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFUNCTION_NAME, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the Moving Average Envelope Upper for the data values given
    ''' </summary>
    ''' <param name="nPeriods">Number of Periods</param>
    ''' <param name="nOffset">Number of offset values</param>
    ''' <param name="fPctAbove">Percentage above the average</param>
    ''' <param name="fPctBelow">Percentage below the average</param>
    ''' <returns>MAE array</returns>
    ''' <example>Dim mae() As Single = MovingAverageEnvelopeUpper(30, 7, 2.5, 1.5)</example>
    <Editor.COTLanguageFunctions(), Editor.CProperty("ENV_UPPER", "", "Indicator", "9,1,1,0", "", "H,L", Editor.CProperty.enuLongsShorts.LONG_GRAPH)> _
    Public Function MovingAverageEnvelopeUpper(ByVal nPeriods As Integer, ByVal nOffset As Integer, _
            ByVal fPctAbove As Single, ByVal fPctBelow As Single) As Single()

        ' Passed to the filter and then included in the log text.
        Dim sFUNCTION_NAME As String = String.Empty

        ' The upper-band wrapper mirrors the lower one and reads the same high and low arrays.
        Try
            'return the array
            MovingAverageEnvelopeUpper = _
                MovingAverageEnvelopeUpper(_modMain.SymbolData.ArrHigh, _modMain.SymbolData.ArrLow, _
                    nPeriods, nOffset, fPctAbove, fPctBelow)

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sFUNCTION_NAME)
            ' On a caught exception the result stays Nothing.
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFUNCTION_NAME, False)
        End Try
    End Function


    ''' <summary>
    ''' Returns the Moving Average Envelope Upper for the data values given
    ''' </summary>
    ''' <param name="afHigh">Array of high values</param>
    ''' <param name="afLow">Array of low values</param>
    ''' <param name="nPeriods">Number of Periods</param>
    ''' <param name="nOffset">Number of offset values</param>
    ''' <param name="fPctAbove">Percentage above the average</param>
    ''' <param name="fPctBelow">Percentage below the average</param>
    ''' <returns>MAE array</returns>
    <Editor.CProperty("ENV_UPPER", "", "Indicator", "9,1,1,0", "", "H,L", Editor.CProperty.enuLongsShorts.LONG_GRAPH), Editor.COTLanguageFunctions()> _
    Public Function MovingAverageEnvelopeUpper(ByVal afHigh() As Single, ByVal afLow() As Single, _
        ByVal nPeriods As Integer, ByVal nOffset As Integer, _
        ByVal fPctAbove As Single, ByVal fPctBelow As Single) As Single()

        ' The same shared call as the lower band, but here asUpper is returned and asMAE is
        ' dropped. Both overloads pass the same arguments, so the two bands describe one envelope.
        Dim asUpper() As Single = Nothing, asMAE() As Single = Nothing

        Dim sFUNCTION_NAME As String = String.Empty

        Try
            'get array
            If moIndicators.indMovingAverageEnvelope(0, afHigh.Length, afHigh, afLow, _
                nPeriods, nOffset, fPctAbove, fPctBelow, asUpper, asMAE) Then

                ' Cleaning touches only the band that is returned.
                Call CleanData(asUpper)
            Else
                Call _SetVBAFailure(True)
                ' A zero placeholder sized from afHigh, as in the lower band.
                ReDim asUpper(afHigh.Length - 1)
            End If

            'return the array
            MovingAverageEnvelopeUpper = asUpper

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sFUNCTION_NAME)
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFUNCTION_NAME, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the Exponential Moving Average for the data values given
    ''' </summary>
    ''' <param name="nPeriods">Number of Periods</param>
    ''' <returns>EMA array for passed periods</returns>
    ''' <example>Dim expmovavg() As Single = MovingAverageExponential(30)</example>
    <Editor.CProperty("EMA", "OTIndi2008.CExpMovAvg", "Indicator", "", "", "C", Editor.CProperty.enuLongsShorts.SHORT_INDI), Editor.COTLanguageFunctions()> _
    Public Function MovingAverageExponential(ByVal nPeriods As Integer) As Single()

        ' Filled through the filter for the log text.
        Dim sFUNCTION_NAME As String = String.Empty

        Try
            ' Uses the close array of the current symbol. Any other series must go through the
            ' array overload.
            Return MovingAverageExponential(_modMain.SymbolData.ArrClose, nPeriods)

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sFUNCTION_NAME)
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFUNCTION_NAME, False)
        End Try
    End Function


    ''' <summary>
    ''' Returns the Exponential Moving Average for the data values given
    ''' </summary>
    ''' <param name="afData">Array of input data (ie symbol.Close)</param>
    ''' <param name="nPeriods">Number of Periods</param>
    ''' <returns>EMA array for passed periods</returns>
    <Editor.CProperty("EMA", "OTIndi2008.CExpMovAvg", "Indicator", "", "", "C", Editor.CProperty.enuLongsShorts.SHORT_INDI), Editor.COTLanguageFunctions()> _
    Public Function MovingAverageExponential(ByVal afData() As Single, ByVal nPeriods As Integer) As Single()

        ' Receives the result from the library. On failure it is replaced below, so anything
        ' partly written by the library is discarded.
        Dim asEMA() As Single = Nothing

        Dim sFUNCTION_NAME As String = String.Empty

        Try
            'get array
            If moIndicators.indExpMovAvg(0, afData.Length, afData, nPeriods, asEMA) Then
                ' CleanData runs only after the library reports success.
                Call CleanData(asEMA)
            Else
                Call _SetVBAFailure(True)
                ' A zero placeholder the same length as afData. An empty afData yields an empty
                ' array.
                ReDim asEMA(afData.Length - 1)
            End If

            'return the array
            MovingAverageExponential = asEMA

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sFUNCTION_NAME)
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFUNCTION_NAME, False)
        End Try
    End Function


    ''' <summary>
    ''' Returns the Simple Moving Average for the data values given
    ''' </summary>
    ''' <param name="nPeriods">Number of periods</param>
    ''' <returns>sma array</returns>
    ''' <example>Dim simmovavg() As Single = MovingAverageSimple(25)</example>
    <Editor.CProperty("SMA", "OTIndi2008.CSimpleMovAvg", "Indicator", "", "", "C", Editor.CProperty.enuLongsShorts.SHORT_INDI), Editor.COTLanguageFunctions()> _
    Public Function MovingAverageSimple(ByVal nPeriods As Integer) As Single()

        ' Handed to the filter and appended to the log.
        Dim sFUNCTION_NAME As String = String.Empty

        Try
            ' Closing prices are the default series for the simple average.
            Return MovingAverageSimple(_modMain.SymbolData.ArrClose, nPeriods)

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sFUNCTION_NAME)
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFUNCTION_NAME, False)
        End Try
    End Function


    ''' <summary>
    ''' Returns the Simple Moving Average for the data values given
    ''' </summary>
    ''' <param name="afData">Array of input values</param>
    ''' <param name="nPeriods">Number of periods</param>
    ''' <returns>sma array</returns>
    <Editor.CProperty("SMA", "OTIndi2008.CSimpleMovAvg", "Indicator", "", "", "C", Editor.CProperty.enuLongsShorts.SHORT_INDI), Editor.COTLanguageFunctions()> _
    Public Function MovingAverageSimple(ByVal afData() As Single, ByVal nPeriods As Integer) As Single()

        ' Filled by the library through the last argument.
        Dim asSMA() As Single = Nothing

        Dim sFUNCTION_NAME As String = String.Empty

        Try
            ' Start 0 and count afData.Length cover the whole array. A Nothing array fails on
            ' .Length before the library is reached.
            If moIndicators.indSimpleMovAvg(0, afData.Length, afData, nPeriods, asSMA) Then
                ' Successful output is cleaned before it is returned.
                Call CleanData(asSMA)
            Else
                ' A False result sets the failure flag instead of raising an error.
                Call _SetVBAFailure(True)
                ' Replaces any partial output with zeros, one per input value.
                ReDim asSMA(afData.Length - 1)
            End If

            'return the array
            MovingAverageSimple = asSMA

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sFUNCTION_NAME)
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFUNCTION_NAME, False)
        End Try
    End Function


    ''' <summary>
    ''' Returns the Triangular Moving Average for the data values given
    ''' </summary>
    ''' <param name="nPeriods">Number of periods</param>
    ''' <returns>Triangular Moving Average</returns>
    ''' <example>Dim tma() As Single = MovingAverageTriangular(25)</example>
    <Editor.CProperty("TMA", "OTIndi2008.CTriangularMovingAverage", "Indicator", "", "", "C", Editor.CProperty.enuLongsShorts.SHORT_INDI), Editor.COTLanguageFunctions()> _
    Public Function MovingAverageTriangular(ByVal nPeriods As Integer) As Single()

        ' Passed to the filter, then used in the log text.
        Dim sFUNCTION_NAME As String = String.Empty

        Try
            ' Closing prices are the default series for the triangular average.
            Return MovingAverageTriangular(_modMain.SymbolData.ArrClose, nPeriods)

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sFUNCTION_NAME)
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFUNCTION_NAME, False)
        End Try
    End Function


    ''' <summary>
    ''' Returns the Triangular Moving Average for the data values given
    ''' </summary>
    ''' <param name="afData">Input array of data</param>
    ''' <param name="nPeriods">Number of periods</param>
    ''' <returns>Triangular Moving Average</returns>
    <Editor.COTLanguageFunctions(), Editor.CProperty("TMA", "OTIndi2008.CTriangularMovingAverage", "Indicator", "", "", "C", Editor.CProperty.enuLongsShorts.SHORT_INDI)> _
    Public Function MovingAverageTriangular(ByVal afData() As Single, ByVal nPeriods As Integer) As Single()

        ' Filled by the library.
        Dim asTMA() As Single = Nothing

        Dim sFUNCTION_NAME As String = String.Empty

        Try
            ' The whole array is processed from index 0.
            If moIndicators.indTriangularMovingAverage(0, afData.Length, afData, nPeriods, asTMA) Then
                ' Cleaning applies only to a successful result.
                Call CleanData(asTMA)
            Else
                ' Failure is flagged and execution continues to the placeholder.
                Call _SetVBAFailure(True)
                ' All zeros, with the same length as afData.
                ReDim asTMA(afData.Length - 1)
            End If

            'return the array
            MovingAverageTriangular = asTMA

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sFUNCTION_NAME)
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFUNCTION_NAME, False)
        End Try
    End Function


    ''' <summary>
    ''' Returns the Weighted Moving Average for the data values given
    ''' </summary>
    ''' <param name="nPeriods">Number of periods</param>
    ''' <returns>Weighted Moving Average</returns>
    ''' <example>Dim wma() As Single = MovingAverageWeighted(25)</example>
    <Editor.CProperty("WMA", "OTIndi2008.CWeightedMovAvg", "Indicator", "", "", "C", Editor.CProperty.enuLongsShorts.SHORT_INDI), Editor.COTLanguageFunctions()> _
    Public Function MovingAverageWeighted(ByVal nPeriods As Integer) As Single()

        ' Passed to the filter for the log.
        Dim sFUNCTION_NAME As String = String.Empty

        Try
            ' Closing prices are the default series for the weighted average.
            Return MovingAverageWeighted(_modMain.SymbolData.ArrClose, nPeriods)

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sFUNCTION_NAME)
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFUNCTION_NAME, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the Weighted Moving Average for the data values given
    ''' </summary>
    ''' <param name="afData">Input array of data</param>
    ''' <param name="nPeriods">Number of periods</param>
    ''' <returns>Weighted Moving Average</returns>
    ''' <example>Dim wma() As Single = MovingAverageWeighted({values}, 25)</example>
    <Editor.COTLanguageFunctions(), Editor.CProperty("WMA", "OTIndi2008.CWeightedMovAvg", "Indicator", "", "", "C", Editor.CProperty.enuLongsShorts.SHORT_INDI)> _
    Public Function MovingAverageWeighted(ByVal afData() As Single, ByVal nPeriods As Integer) As Single()

        ' Filled by the library.
        Dim asWMA() As Single = Nothing

        Dim sFUNCTION_NAME As String = String.Empty

        Try
            ' Processes afData from index 0 for its full length.
            If moIndicators.indWeightedMovAvg(0, afData.Length, afData, nPeriods, asWMA) Then
                ' Only successful output is cleaned.
                Call CleanData(asWMA)
            Else
                ' The failure is reported by flag, not by exception.
                Call _SetVBAFailure(True)
                ' A zero array the length of afData. Input of length 0 gives an empty array.
                ReDim asWMA(afData.Length - 1)
            End If

            'return the array
            MovingAverageWeighted = asWMA

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sFUNCTION_NAME)
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFUNCTION_NAME, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the Zero Lag Exponential Moving Average values for the passed data values given
    ''' </summary>
    ''' <param name="nPeriods">Number of periods</param>
    ''' <returns>ZEMA array</returns>
    <Editor.CProperty("ZMA", "OTIndi2008.CZeroLagExpMovAvg", "Indicator", "", "", "C", Editor.CProperty.enuLongsShorts.SHORT_INDI), Editor.COTLanguageFunctions()> _
    Public Function MovingAverageZeroLagExponential(ByVal nPeriods As Integer) As Single()

        ' Passed to the filter for the log.
        Dim sFUNCTION_NAME As String = String.Empty

        Try
            ' Closing prices are the default series for the zero-lag average.
            Return MovingAverageZeroLagExponential(_modMain.SymbolData.ArrClose, nPeriods)

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sFUNCTION_NAME)
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFUNCTION_NAME, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the Zero Lag Exponential Moving Average values for the data values given
    ''' </summary>
    ''' <param name="afData">Array of input data</param>
    ''' <param name="nPeriods">Number of periods</param>
    ''' <returns>ZEMA array</returns>
    <Editor.COTLanguageFunctions(), Editor.CProperty("ZMA", "OTIndi2008.CZeroLagExpMovAvg", "Indicator", "", "", "C", Editor.CProperty.enuLongsShorts.SHORT_INDI)> _
    Public Function MovingAverageZeroLagExponential(ByVal afData() As Single, ByVal nPeriods As Integer) As Single()

        ' Filled by the library.
        Dim asZEMA() As Single = Nothing

        Dim sFUNCTION_NAME As String = String.Empty

        Try
            ' The whole array is processed from index 0.
            If moIndicators.indZeroLagExponentialMovingAverage(0, afData.Length, afData, nPeriods, asZEMA) Then
                ' Cleaned only on success.
                Call CleanData(asZEMA)
            Else
                ' The failure is flagged and a placeholder follows.
                Call _SetVBAFailure(True)
                ' Zeros with the same length as afData.
                ReDim asZEMA(afData.Length - 1)
            End If

            'return  array
            MovingAverageZeroLagExponential = asZEMA

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sFUNCTION_NAME)
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFUNCTION_NAME, False)
        End Try
    End Function
#End Region

#Region " Volume "

    ''' <summary>
    ''' Returns the Negative Volume Index for the data values given
    ''' </summary>
    ''' <returns>NVI array</returns>
    ''' <example>Dim nvi() As Single = NegativeVolumeIndex()</example>
    <Editor.COTLanguageFunctions(), _
    Editor.CProperty("NVI", "OTIndi2008.CNegVolIndex", "Indicator", "", "", "C,V", Editor.CProperty.enuLongsShorts.SHORT_INDI)> _
    Public Function NegativeVolumeIndex() As Single()

        ' Passed to the filter for the log.
        Dim sFUNCTION_NAME As String = String.Empty

        Try
            ' Close and volume of the current symbol. They are paired by index, so both must cover
            ' the same bars.
            Return NegativeVolumeIndex(_modMain.SymbolData.ArrClose, _modMain.SymbolData.ArrVolume)

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sFUNCTION_NAME)
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFUNCTION_NAME, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the Negative Volume Index for the data values given
    ''' </summary>
    ''' <param name="afClose">CLOSE array of OTClasses</param>
    ''' <param name="afVolume">VOLUME array of OTClasses</param>
    ''' <returns>NVI array</returns>
    <Editor.CProperty("NVI", "OTIndi2008.CNegVolIndex", "Indicator", "", "", "C,V", Editor.CProperty.enuLongsShorts.SHORT_INDI), _
    Editor.COTLanguageFunctions()> _
    Public Function NegativeVolumeIndex(ByVal afClose() As Single, ByVal afVolume() As Single) As Single()

        ' Filled by the library.
        Dim asNVI() As Single = Nothing

        Dim sFUNCTION_NAME As String = String.Empty

        Try
            ' The count comes from afClose, and afVolume is read for that same count. afVolume is
            ' expected to be at least as long.
            If moIndicators.indNegVolumeIndex(0, afClose.Length, afClose, afVolume, asNVI) Then
                ' Cleaned only on success.
                Call CleanData(asNVI)
            Else
                ' The failure is flagged and execution continues.
                Call _SetVBAFailure(True)
                ' Sized from afClose, matching the count passed to the library.
                ReDim asNVI(afClose.Length - 1)
            End If

            'return the array
            NegativeVolumeIndex = asNVI

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sFUNCTION_NAME)
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFUNCTION_NAME, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the On Balance Volume for the data values given
    ''' </summary>
    ''' <returns>OBV array</returns>
    ''' <example>Dim obv() As Single = OnBalanceVolume()</example>
    <Editor.COTLanguageFunctions(), _
    Editor.CProperty("OBV", "OTIndi2008.COnBalanceVolume", "Indicator", "", "", "C,V", Editor.CProperty.enuLongsShorts.SHORT_INDI)> _
    Public Function OnBalanceVolume() As Single()

        ' Passed to the filter for the log.
        Dim sFUNCTION_NAME As String = String.Empty

        Try
            ' Close and volume of the current symbol, paired by index.
            Return OnBalanceVolume(_modMain.SymbolData.ArrClose, _modMain.SymbolData.ArrVolume)

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sFUNCTION_NAME)
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFUNCTION_NAME, False)
        End Try
    End Function


    ''' <summary>
    ''' Returns the On Balance Volume for the data values given
    ''' </summary>
    ''' <param name="afClose">CLOSE array of OTClasses</param>
    ''' <param name="afVolume">VOLUME array</param>
    ''' <returns>OBV array</returns>
    ''' <example>Dim obv() As Single = OnBalanceVolume(array of close prices, array of volume values)</example>
    <Editor.CProperty("OBV", "OTIndi2008.COnBalanceVolume", "Indicator", "", "", "C,V", Editor.CProperty.enuLongsShorts.SHORT_INDI), _
    Editor.COTLanguageFunctions()> _
    Public Function OnBalanceVolume(ByVal afClose() As Single, ByVal afVolume() As Single) As Single()

        ' Filled by the library.
        Dim asOBV() As Single = Nothing

        Dim sFUNCTION_NAME As String = String.Empty

        Try
            ' The count comes from afClose and also applies to afVolume.
            If moIndicators.indOnBalanceVol(0, afClose.Length, afClose, afVolume, asOBV) Then
                ' Cleaned only on success.
                Call CleanData(asOBV)
            Else
                ' The failure is reported through the flag.
                Call _SetVBAFailure(True)
                ' Sized from afClose, like the count given to the library.
                ReDim asOBV(afClose.Length - 1)
            End If

            'return the array
            OnBalanceVolume = asOBV

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sFUNCTION_NAME)
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFUNCTION_NAME, False)
        End Try
    End Function


    ''' <summary>
    ''' Returns the Parabolic SAR values for the date values given
    ''' </summary>
    ''' <param name="fSARStep">SAR Step value</param>
    ''' <param name="fSARMax">SAR Max value</param>
    ''' <example>Dim sar() As Single = ParabolicSAR(0.02, 0.1)</example>
    <Editor.CProperty("SAR", "OTIndi2008.CParabolicSAR", "Indicator", "", "", "H,L,C", Editor.CProperty.enuLongsShorts.SHORT_INDI), Editor.COTLanguageFunctions()> _
    Public Function ParabolicSAR( _
            ByVal fSARStep As Single, ByVal fSARMax As Single) As Single()

        ' Passed to the filter for the log.
        Dim sFUNCTION_NAME As String = String.Empty

        ' High, low and close of the current symbol are all forwarded, in that order, with the
        ' step and maximum values.
        Try
            'do calculation
            Return _
                ParabolicSAR(_modMain.SymbolData.ArrHigh, _modMain.SymbolData.ArrLow, _modMain.SymbolData.ArrClose, _
                    fSARStep, fSARMax)

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sFUNCTION_NAME)
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFUNCTION_NAME, False)
        End Try
    End Function


    ''' <summary>
    ''' Returns the Parabolic SAR values for the date values given
    ''' </summary>
    ''' <param name="afHigh">HIGH array</param>
    ''' <param name="afLow">LOW array</param>
    ''' <param name="afClose">CLOSE array</param>
    ''' <param name="fSARStep">SAR Step value</param>
    ''' <param name="fSARMax">SAR Max value</param>
    <Editor.CProperty("SAR", "OTIndi2008.CParabolicSAR", "Indicator", "", "", "H,L,C", Editor.CProperty.enuLongsShorts.SHORT_INDI), Editor.COTLanguageFunctions()> _
    Public Function ParabolicSAR(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, _
            ByVal fSARStep As Single, ByVal fSARMax As Single) As Single()

        ' Filled by the library.
        Dim asSAR() As Single = Nothing

        Dim sFUNCTION_NAME As String = String.Empty

        ' afHigh.Length sets the count for all three series. afLow and afClose are expected to be
        ' at least as long.
        Try
            'make the call
            If moIndicators.indParabolicSAR(0, afHigh.Length, afHigh, afLow, afClose, _
                            fSARStep, fSARMax, asSAR) Then
                ' Cleaned only on success.
                Call CleanData(asSAR)
            Else
                ' The failure is flagged rather than raised.
                Call _SetVBAFailure(True)
                ' Sized from afHigh, like the count given to the library.
                ReDim asSAR(afHigh.Length - 1)
            End If

            'return the array
            ParabolicSAR = asSAR

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sFUNCTION_NAME)
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFUNCTION_NAME, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the Percentage VolumeOscillator for the volume values given
    ''' </summary>
    ''' <param name="nPeriods1">Period 1 of calculation</param>
    ''' <param name="nPeriods2">Period 2 of calculation</param>
    ''' <returns>Vector containing PVO values</returns>
    ''' <example>Dim PVO() As Single = PercentageVolumeOscillator(7, 30)</example>
    <Editor.CProperty("PCTVOL", "OTIndi2008.CPercVolOscillator", "Indicator", "", "", "V", Editor.CProperty.enuLongsShorts.SHORT_INDI), Editor.COTLanguageFunctions()> _
    Public Function PercentageVolumeOscillator(ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer) As Single()

        ' Passed to the filter for the log.
        Dim sFUNCTION_NAME As String = String.Empty

        Try
            ' Only the volume series of the current symbol is used.
            Return PercentageVolumeOscillator(_modMain.SymbolData.ArrVolume, nPeriods1, nPeriods2)

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sFUNCTION_NAME)
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFUNCTION_NAME, False)
        End Try
    End Function


    ''' <summary>
    ''' Returns the Percentage VolumeOscillator for the volume values given
    ''' </summary>
    ''' <param name="afVolume">VOLUME array</param>
    ''' <param name="nPeriods1">Period 1 of calculation</param>
    ''' <param name="nPeriods2">Period 2 of calculation</param>
    ''' <returns>Vector containing PVO values</returns>
    <Editor.CProperty("PCTVOL", "OTIndi2008.CPercVolOscillator", "Indicator", "", "", "V", Editor.CProperty.enuLongsShorts.SHORT_INDI), Editor.COTLanguageFunctions()> _
    Public Function PercentageVolumeOscillator(ByVal afVolume() As Single, ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer) As Single()

        ' Filled by the library.
        Dim asPVO() As Single = Nothing

        Dim sFUNCTION_NAME As String = String.Empty

        Try
            ' nPeriods1 and nPeriods2 are forwarded in that order. The example call uses 7 then
            ' 30.
            If moIndicators.indPercentageVolumeOscillator(0, afVolume.Length, afVolume, nPeriods1, _
                            nPeriods2, asPVO) Then
                ' Cleaned only on success.
                Call CleanData(asPVO)
            Else
                ' The failure is reported through the flag.
                Call _SetVBAFailure(True)
                ' Sized from afVolume.
                ReDim asPVO(afVolume.Length - 1)
            End If

            'return the array
            PercentageVolumeOscillator = asPVO

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sFUNCTION_NAME)
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFUNCTION_NAME, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the Positive Volume Index for the data values given
    ''' </summary>
    ''' <returns>PVI array</returns>
    ''' <example>Dim pvi() As Single = PositiveVolumeIndex()</example>
    <Editor.CProperty("PVI", "OTIndi2008.CPosVolIndex", "Indicator", "", "", "C,V", Editor.CProperty.enuLongsShorts.SHORT_INDI), Editor.COTLanguageFunctions()> _
    Public Function PositiveVolumeIndex() As Single()

        ' Passed to the filter for the log.
        Dim sFUNCTION_NAME As String = String.Empty

        Try
            ' Close and volume of the current symbol, paired by index.
            Return PositiveVolumeIndex(_modMain.SymbolData.ArrClose, _modMain.SymbolData.ArrVolume)

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sFUNCTION_NAME)
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFUNCTION_NAME, False)
        End Try
    End Function

#End Region

End Module
