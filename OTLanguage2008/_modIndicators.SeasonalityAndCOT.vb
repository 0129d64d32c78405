' Exposes chart-script functions that each return one indicator or math series as a Single array,
' one value per bar. Each array overload passes its inputs to a routine on the shared moIndicators
' object, starting at index 0. The routine hands back the result, and successful results are
' passed through CleanData. A failed call is reported through _SetVBAFailure(True) and answered
' with a zero-filled array as long as the first input. The parameterless overloads feed the
' current SymbolData series into their array overloads. The seasonality and COT functions instead
' ask module-level indicator objects for filter data, and only for COT symbols.
Imports Editor

Partial Public Module _modIndicators
    ''' <summary>
    ''' Module-level object that Seasonality asks for its series. It must reference an instance
    ''' before Seasonality runs, because Seasonality dereferences it with no Nothing check.
    ''' </summary>
    Private moSeasonality As OTIndi2008.CSeasonalityIndicator
    ''' <summary>
    ''' Module-level object behind COTNetLongs. Like the other two fields, it is shared by every
    ''' call in the module, so any state it keeps carries over from one call to the next.
    ''' </summary>
    Private moNetLongs As OTIndi2008.CCOTNetLongs
    ''' <summary>
    ''' Module-level object behind COTIndex. COTIndex writes its period count into this object's
    ''' parameter 0 on every call, so the value outlives the call and is seen by anyone else using
    ''' the object.
    ''' </summary>
    Private moCOTIndex As OTIndi2008.CCOTIndex

#Region "Indicators"
#Region "Non-Build-In"

    ''' ---------------------------------------------------------------------
    ''' <exclude />
    ''' <summary>   Volume Oscillator. </summary>
    ''' <param name="afData">   The data. </param>
    ''' <remarks></remarks>
    ''' ---------------------------------------------------------------------
    <CProperty("VOSC", "OTIndi2008.CVolOsc", "Indicator", "", "", "V", CProperty.enuLongsShorts.shrtNegative)> _
    <COTLanguageFunctions()> _
    <Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Security", "CA2128")> _
Public Function VolumeOscillator(ByVal afData() As Single, ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer) As Single()

        Const csFUNCTION_NAME As String = "VolumeOscillator"
        ' Starts empty and is passed to FilterNativeException inside the Catch filter. Whatever
        ' text it holds when the handler runs is appended to the logged stack trace, under the
        ' native-info heading.
        Dim sNativeExceptionInfo As String = String.Empty

        ' Every function in this module uses this same layout: compute into a local, repair it on
        ' failure, then assign the function result as the very last step inside the Try.
        Try
            Dim afResult() As Single

            ' indVolOsc reports success as a Boolean and returns the series through afResult.
            ' Start 0 and afData.Length as the count ask for the whole input series.
            If moIndicators.indVolOsc(0, afData.Length, afData, nPeriods1, nPeriods2, afResult) Then

                ' CleanData runs only on the success path. The zero-filled fallback built below
                ' never passes through it.
                CleanData(afResult)

            Else

                ' The failure flag is raised first, and the caller still gets a usable array in
                ' place of Nothing.
                _SetVBAFailure(True)

                ' ReDim fills a Single array with zeros. With 120 input bars this gives elements 0
                ' to 119, all 0. For an empty input, ReDim afResult(-1) gives a zero-length array.
                ' If afData is Nothing, the Length access throws before the indicator is ever
                ' called.
                ReDim afResult(afData.Length - 1)

            End If

            ' This assignment is the last statement in the Try. If anything above throws and the
            ' exception is caught, the function result is never set, and the caller receives
            ' Nothing instead of an array.
            VolumeOscillator = afResult

        Catch exError As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)

            ' The When filter runs FilterNativeException before the stack unwinds. If it returns
            ' False, this handler is skipped and the exception keeps propagating. Inside the
            ' Catch, VB has already filled Err.Number and Err.Description from exError, so they
            ' describe this exception.
            AlbeTix.modOTError.LogError(exError, Err.Number, Err.Description, _
                                exError.StackTrace & vbNewLine & vbNewLine & _
                                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                sNativeExceptionInfo, False)

        End Try

    End Function

    ''' ---------------------------------------------------------------------
    ''' <exclude />
    ''' <summary>   Volume price trend. </summary>
    ''' <param name="nPeriods">         The periods. </param>
    ''' <remarks></remarks>
    ''' ---------------------------------------------------------------------
    <COTLanguageFunctions()> _
    <CProperty("VPTR", "OTIndi2008.CVolPriceTrend", "Indicator", "", "", "C,V", CProperty.enuLongsShorts.shrtNegative)> _
    <Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Security", "CA2128")> _
Public Function VolumePriceTrend(ByVal nPeriods As Integer) As Single()

        Const csFUNCTION_NAME As String = "VolumePriceTrend1"
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            ' Uses the current symbol's closes and volumes. An exception caught inside the array
            ' overload does not reach this Catch, and this function then passes on the Nothing it
            ' returns. Only exceptions that the inner filter declines arrive here, where the same
            ' filter is evaluated again.
            VolumePriceTrend = VolumePriceTrend(SymbolData.ArrClose, SymbolData.ArrVolume, nPeriods)


        Catch exError As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)

            ' Same logging as in the array overload, so one failure path produces at most one log
            ' entry per handler that accepts it.
            AlbeTix.modOTError.LogError(exError, Err.Number, Err.Description, _
                                exError.StackTrace & vbNewLine & vbNewLine & _
                                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                sNativeExceptionInfo, False)

        End Try

    End Function

    ''' ---------------------------------------------------------------------
    ''' <exclude />
    ''' <summary>   Volume price trend. </summary>
    ''' <param name="afClose">          The close. </param>
    ''' <param name="afVolume">         The volume. </param>
    ''' <param name="nPeriods">         The periods. </param>
    ''' <remarks></remarks>
    ''' ---------------------------------------------------------------------
    <CProperty("VPTR", "OTIndi2008.CVolPriceTrend", "Indicator", "", "", "C,V", CProperty.enuLongsShorts.shrtNegative)> _
    <COTLanguageFunctions()> _
    <Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Security", "CA2128")> _
Public Function VolumePriceTrend(ByVal afClose() As Single, ByVal afVolume() As Single, ByVal nPeriods As Integer) As Single()

        Const csFUNCTION_NAME As String = "VolumePriceTrend"
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            Dim afResult() As Single

            ' The bar count comes from afClose alone, and afVolume is passed with no length of its
            ' own. The two arrays are used as parallel series over the same bars.
            If moIndicators.indVolumePriceTrend(0, afClose.Length, afClose, afVolume, nPeriods, afResult) Then

                CleanData(afResult)

            Else

                ' On failure the flag is raised, and the fallback length is taken from afClose,
                ' the same array that supplied the count.
                _SetVBAFailure(True)

                ' Zero-filled, one element per close. For example, 250 closes give an array of 250
                ' zeros.
                ReDim afResult(afClose.Length - 1)

            End If

            ' This is reached on both the success and failure paths, so the caller gets an array
            ' unless an exception was caught.
            VolumePriceTrend = afResult


        Catch exError As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)

            AlbeTix.modOTError.LogError(exError, Err.Number, Err.Description, _
                                exError.StackTrace & vbNewLine & vbNewLine & _
                                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                sNativeExceptionInfo, False)

        End Try

    End Function

    ''' ---------------------------------------------------------------------
    ''' <exclude />
    ''' <summary>   Weighted close price. </summary>
    ''' <remarks></remarks>
    ''' ---------------------------------------------------------------------
    <COTLanguageFunctions()> <CProperty("WCLOSE", "OTIndi2008.CWeightedClose", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.shrtNegative)> _
Public Function WeightedClose() As Single()

        Const csFUNCTION_NAME As String = "WeightedClose1"
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            ' Feeds the current symbol's high, low and close series, in that order, to the array
            ' overload. The argument order must match that overload's parameter list.
            WeightedClose = WeightedClose(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose)

        Catch exError As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)

            AlbeTix.modOTError.LogError(exError, Err.Number, Err.Description, _
                                exError.StackTrace & vbNewLine & vbNewLine & _
                                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                sNativeExceptionInfo, False)

        End Try

    End Function

    ''' ---------------------------------------------------------------------
    ''' <exclude />
    ''' <summary>   Weighted close price. </summary>
    ''' <remarks></remarks>
    ''' ---------------------------------------------------------------------
    <COTLanguageFunctions()> <CProperty("WCLOSE", "OTIndi2008.CWeightedClose", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.shrtNegative)> _
Public Function WeightedClose(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single) As Single()

        Const csFUNCTION_NAME As String = "WeightedClose"
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            Dim afResult() As Single

            ' The count is taken from afHigh. afLow and afClose are passed without their own
            ' lengths, so all three are used as series of afHigh's length.
            If moIndicators.indWeightedClose(0, afHigh.Length, afHigh, afLow, afClose, afResult) Then

                CleanData(afResult)

            Else

                _SetVBAFailure(True)

                ' The fallback length follows afHigh, matching the count passed to the routine
                ' above.
                ReDim afResult(afHigh.Length - 1)

            End If

            WeightedClose = afResult

        Catch exError As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)

            AlbeTix.modOTError.LogError(exError, Err.Number, Err.Description, _
                                exError.StackTrace & vbNewLine & vbNewLine & _
                                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                sNativeExceptionInfo, False)

        End Try

    End Function

    ''' ---------------------------------------------------------------------
    ''' <exclude />
    ''' <summary>   Welles Wilders Equivalence Volatility. </summary>
    ''' <param name="nPeriods">         The periods. </param>
    ''' <remarks></remarks>
    ''' ---------------------------------------------------------------------
    <COTLanguageFunctions()> <CProperty("ATR", "OTIndi2008.CWildersVolatility", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.shrtNegative)> _
Public Function WildersVolatility(ByVal nPeriods As Integer) As Single()

        Const csFUNCTION_NAME As String = "WildersVolatility"
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            ' Uses the current symbol's high, low and close with the caller's period count. The
            ' period count is passed through untouched, and the indicator routine decides what
            ' periods that are zero or out of range mean.
            WildersVolatility = WildersVolatility(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, nPeriods)


        Catch exError As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)

            AlbeTix.modOTError.LogError(exError, Err.Number, Err.Description, _
                                exError.StackTrace & vbNewLine & vbNewLine & _
                                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                sNativeExceptionInfo, False)

        End Try

    End Function

    ''' ---------------------------------------------------------------------
    ''' <exclude />
    ''' <summary>   Welles Wilders Equivalence Volatility. </summary>
    ''' <param name="nPeriods">         The periods. </param>
    ''' <remarks></remarks>
    ''' ---------------------------------------------------------------------
    <COTLanguageFunctions()> <CProperty("ATR", "OTIndi2008.CWildersVolatility", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.shrtNegative)> _
Public Function WildersVolatility(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal nPeriods As Integer) As Single()

        Const csFUNCTION_NAME As String = "WildersVolatility"
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            Dim afResult() As Single

            ' nPeriods follows the three price series and comes just before the output array.
            ' Success is reported as a Boolean, as with the other routines of this shape.
            If moIndicators.indWildersVolatility(0, afHigh.Length, afHigh, afLow, afClose, nPeriods, afResult) Then

                CleanData(afResult)

            Else

                _SetVBAFailure(True)

                ' Zero-filled fallback sized from afHigh. For example, 500 highs give a
                ' 500-element array of zeros.
                ReDim afResult(afHigh.Length - 1)

            End If

            WildersVolatility = afResult

        Catch exError As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)

            AlbeTix.modOTError.LogError(exError, Err.Number, Err.Description, _
                                exError.StackTrace & vbNewLine & vbNewLine & _
                                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                sNativeExceptionInfo, False)

        End Try

    End Function

    ''' ---------------------------------------------------------------------
    ''' <exclude />
    ''' <summary>   Williams percent r. </summary>
    ''' <param name="nPeriods">         The periods. </param>
    ''' <remarks></remarks>
    ''' ---------------------------------------------------------------------
    <COTLanguageFunctions()> <CProperty("WILR", "OTIndi2008.CWILLR", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.shrtNegative)> _
Public Function WilliamsPercentR(ByVal nPeriods As Integer) As Single()

        Const csFUNCTION_NAME As String = "WilliamsPercentR"
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            ' Uses the current symbol's high, low and close with the caller's period count.
            WilliamsPercentR = WilliamsPercentR(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, nPeriods)


        Catch exError As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)

            AlbeTix.modOTError.LogError(exError, Err.Number, Err.Description, _
                                exError.StackTrace & vbNewLine & vbNewLine & _
                                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                sNativeExceptionInfo, False)

        End Try

    End Function

    ''' ---------------------------------------------------------------------
    ''' <exclude />
    ''' <summary>   Williams percent r. </summary>
    ''' <param name="nPeriods">         The periods. </param>
    ''' <remarks></remarks>
    ''' ---------------------------------------------------------------------
    <COTLanguageFunctions()> <CProperty("WILR", "OTIndi2008.CWILLR", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.shrtNegative)> _
Public Function WilliamsPercentR(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal nPeriods As Integer) As Single()

        Const csFUNCTION_NAME As String = "WilliamsPercentR"
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            Dim afResult() As Single

            ' indWillR takes the same argument shape as indWildersVolatility: start, count, the
            ' three series, the period count and the output.
            If moIndicators.indWillR(0, afHigh.Length, afHigh, afLow, afClose, nPeriods, afResult) Then

                CleanData(afResult)

            Else

                _SetVBAFailure(True)

                ' On failure the caller still gets a zero array as long as afHigh, so script code
                ' that indexes by bar does not meet Nothing.
                ReDim afResult(afHigh.Length - 1)

            End If

            WilliamsPercentR = afResult

        Catch exError As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)

            AlbeTix.modOTError.LogError(exError, Err.Number, Err.Description, _
                                exError.StackTrace & vbNewLine & vbNewLine & _
                                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                sNativeExceptionInfo, False)

        End Try

    End Function
#End Region

#Region "Build-In"

    ''' ---------------------------------------------------------------------
    ''' <summary>			Maximum value of the close over the last -nDaysBack- periods. </summary>
    ''' 
    ''' <example>	Plot a 250-period maximum indicator in the symbol data window:
    ''' <br/><br/><code>
    '''     PlotStyle "graph", "red", "thin", "xy"
    ''' Plot Maximum(250), "Maximum"
    ''' </code></example>
    ''' 
    ''' <param name="nDaysBack">         The number of periods.</param>
    ''' <returns>An array containing the indicator line.</returns>
    ''' 
    ''' <remarks>If no argument is specified, 250 periods will be used.</remarks>		
    <COTLanguageFunctions()> <CProperty("MAX", "", "Indicator", "250", "", "H", CProperty.enuLongsShorts.shrtNegative)> _
Public Function Maximum(ByVal nDaysBack As Integer) As Single()

        Const csFUNCTION_NAME As String = "Maximum1"
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            ' Takes the maximum over the current symbol's closes.
            Maximum = Maximum(SymbolData.ArrClose, nDaysBack)


        Catch exError As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)

            AlbeTix.modOTError.LogError(exError, Err.Number, Err.Description, _
                                exError.StackTrace & vbNewLine & vbNewLine & _
                                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                sNativeExceptionInfo, False)

        End Try

    End Function

    ''' ---------------------------------------------------------------------
    ''' <exclude />
    ''' <summary>   Moving maximum. </summary>
    ''' <param name="afData">   The data. </param>
    ''' <param name="nDaysBack">        The days back. </param>
    ''' <remarks></remarks>
    ''' ---------------------------------------------------------------------
    <COTLanguageFunctions()> <CProperty("MAX", "", "Indicator", "250", "", "H", CProperty.enuLongsShorts.shrtNegative)> _
Public Function Maximum(ByVal afData() As Single, ByVal nDaysBack As Integer) As Single()

        Const csFUNCTION_NAME As String = "Maximum"
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            Dim afResult() As Single

            ' Unlike the Boolean-returning routines above, indMovingMaximum returns the array
            ' directly and signals failure with Nothing. Its window length comes before the data
            ' array, not after it.
            afResult = moIndicators.indMovingMaximum(0, afData.Length, nDaysBack, afData)

            ' Nothing is the only failure signal checked here. A non-Nothing array of any length
            ' is treated as success and passed to CleanData.
            If afResult Is Nothing Then
                ' Zero-filled, with the same length as afData. The failure flag is set afterwards,
                ' and the order of these two steps does not change the result.
                ReDim afResult(afData.Length - 1)
                _SetVBAFailure(True)
            Else
                CleanData(afResult)
            End If

            ' Assigned last, so a caught exception leaves the result as Nothing.
            Maximum = afResult


        Catch exError As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)

            AlbeTix.modOTError.LogError(exError, Err.Number, Err.Description, _
                                exError.StackTrace & vbNewLine & vbNewLine & _
                                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                sNativeExceptionInfo, False)

        End Try

    End Function

    ''' ---------------------------------------------------------------------
    ''' <summary>			Minimum value of the close over the last -nDaysBack- periods. </summary>
    ''' 
    ''' <example>	Plot a 250-period minimum indicator in the symbol data window:
    ''' <br/><br/><code>
    '''     PlotStyle "Graph", "Red", "Thin", "xy"
    ''' Plot Minimum(250), "Minimum"
    ''' </code></example>
    ''' 
    ''' <param name="nDaysBack">         The number of periods.</param>
    ''' <returns>An array containing the indicator line.</returns>
    ''' 
    ''' <remarks>If no argument is specified, 250 periods will be used.</remarks>		
    <CProperty("MIN", "", "Indicator", "250", "", "L", CProperty.enuLongsShorts.shrtNegative)> _
    <COTLanguageFunctions()> Public Function Minimum(ByVal nDaysBack As Integer) As Single()

        Const csFUNCTION_NAME As String = "Minimum1"
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            ' Takes the minimum over the current symbol's closes. It uses the same overload
            ' pattern as Maximum.
            Minimum = Minimum(SymbolData.ArrClose, nDaysBack)


        Catch exError As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)

            AlbeTix.modOTError.LogError(exError, Err.Number, Err.Description, _
                                exError.StackTrace & vbNewLine & vbNewLine & _
                                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                sNativeExceptionInfo, False)

        End Try

    End Function

    ''' ---------------------------------------------------------------------
    ''' <exclude />
    ''' <summary>   Moving minimum. </summary>
    ''' <param name="afData">   The data. </param>
    ''' <param name="nDaysBack">        The days back. </param>
    ''' <remarks></remarks>
    ''' ---------------------------------------------------------------------
    <CProperty("MIN", "", "Indicator", "250", "", "L", CProperty.enuLongsShorts.shrtNegative)> _
    <COTLanguageFunctions()> Public Function Minimum(ByVal afData() As Single, ByVal nDaysBack As Integer) As Single()

        Const csFUNCTION_NAME As String = "Minimum"
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            Dim afResult() As Single

            ' Same contract as indMovingMinimum's counterpart in Maximum: the window comes before
            ' the data, and the array is returned with Nothing meaning failure.
            afResult = moIndicators.indMovingMinimum(0, afData.Length, nDaysBack, afData)

            ' Here the failure flag is raised before the fallback array is built, the reverse of
            ' Maximum's order. The outcome is the same: the flag is set and a zero array as long
            ' as afData is returned.
            If afResult Is Nothing Then
                _SetVBAFailure(True)
                ReDim afResult(afData.Length - 1)
            Else
                CleanData(afResult)
            End If

            Minimum = afResult


        Catch exError As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)

            AlbeTix.modOTError.LogError(exError, Err.Number, Err.Description, _
                                exError.StackTrace & vbNewLine & vbNewLine & _
                                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                sNativeExceptionInfo, False)

        End Try

    End Function

#End Region
#End Region

#Region "Custom Indicators"

    ''' ---------------------------------------------------------------------
    ''' <exclude />
    ''' <summary>   Simple moving average. </summary>
    ''' <remarks></remarks>
    ''' ---------------------------------------------------------------------
    <COTLanguageFunctions()> <CProperty("AVG", "OTIndi2008.CSimpleMovAvg", "Indicator", "", "", "C", CProperty.enuLongsShorts.shrtPositive)> _
Public Function Average(ByVal nDaysBack As Integer) As Single()

        Const csFUNCTION_NAME As String = "Average1"
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            ' Averages the current symbol's closes over nDaysBack bars.
            Average = Average(SymbolData.ArrClose, nDaysBack)


        Catch exError As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)

            AlbeTix.modOTError.LogError(exError, Err.Number, Err.Description, _
                                exError.StackTrace & vbNewLine & vbNewLine & _
                                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                sNativeExceptionInfo, False)

        End Try

    End Function

    ''' ---------------------------------------------------------------------
    ''' <exclude />
    ''' <summary>   Simple moving average. </summary>
    ''' <param name="afData">   The data. </param>
    ''' <param name="nDaysBack">        The days back. </param>
    ''' <remarks></remarks>
    ''' ---------------------------------------------------------------------
    <COTLanguageFunctions()> <CProperty("AVG", "OTIndi2008.CSimpleMovAvg", "Indicator", "", "", "C", CProperty.enuLongsShorts.shrtPositive)> _
Public Function Average(ByVal afData() As Single, ByVal nDaysBack As Integer) As Single()

        Const csFUNCTION_NAME As String = "Average"
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            ' Hands the work entirely to MovingAverageSimple. No CleanData call, failure flag or
            ' fallback array is applied here, so whatever that function returns, including
            ' Nothing, is passed straight back.
            Average = MovingAverageSimple(afData, nDaysBack)


        Catch exError As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)

            AlbeTix.modOTError.LogError(exError, Err.Number, Err.Description, _
                                exError.StackTrace & vbNewLine & vbNewLine & _
                                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                sNativeExceptionInfo, False)

        End Try

    End Function

    ''' ---------------------------------------------------------------------
    ''' <exclude />
    ''' <summary>   Seasonality. </summary>
    ''' <remarks></remarks>
    ''' ---------------------------------------------------------------------
    <COTLanguageFunctions()> <CProperty("SEA", "OTIndi2008.CSeasonalityIndicator", "Indicator", "", "", "", CProperty.enuLongsShorts.shrtNegative)> _
Public Function Seasonality() As Single()

        Const csFUNCTION_NAME As String = "Seasonality"
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            ' Filled by GetEntryFilterData on success and returned to the caller. The other two
            ' outputs receive values that this function never reads.
            Dim afFilterData() As Single
            Dim afDummy() As Single
            Dim bIsFilter As Boolean

            ' Only COT symbols are handled. Any other symbol type raises the failure flag and gets
            ' a zero series, without the seasonality object being consulted.
            If (SymbolData.SymbolType = AlbeTix.enuSymbolType.sytCOT) Then

                ' Receives the whole SymbolData and the shared moIndicators, and returns a Boolean
                ' success flag, with the series in afFilterData. Nothing sets any parameter on
                ' moSeasonality before this call, so the object's current state is what governs
                ' the result.
                If (moSeasonality.GetEntryFilterData(SymbolData, moIndicators, afFilterData, afDummy, bIsFilter)) Then
                    CleanData(afFilterData)
                Else
                    _SetVBAFailure(True)
                    ' The fallback is sized from the symbol's high series, not from any returned
                    ' array. For example, a COT symbol with 300 bars whose filter call fails gets
                    ' 300 zeros.
                    ReDim afFilterData(SymbolData.ArrHigh.Length - 1)
                End If

            Else

                _SetVBAFailure(True)
                ' Non-COT symbols get the same zero-filled fallback, with one element per high
                ' bar.
                ReDim afFilterData(SymbolData.ArrHigh.Length - 1)

            End If

            ' Reached on all non-exception paths. If GetEntryFilterData or an array access throws
            ' and the exception is caught, Seasonality returns Nothing.
            Seasonality = afFilterData


        Catch exError As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)

            AlbeTix.modOTError.LogError(exError, Err.Number, Err.Description, _
                                exError.StackTrace & vbNewLine & vbNewLine & _
                                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                sNativeExceptionInfo, False)

        End Try

    End Function

    ''' ---------------------------------------------------------------------
    ''' <exclude />
    ''' <summary>   COT Index. </summary>
    ''' <remarks></remarks>
    ''' ---------------------------------------------------------------------
    <COTLanguageFunctions()> <CProperty("COT_INDEX", "OTIndi2008.CCOTIndex", "Indicator", "", "", "", CProperty.enuLongsShorts.shrtNegative)> _
Public Function COTIndex(ByVal nPeriods As Integer) As Single()

        Const csFUNCTION_NAME As String = "COTIndex"
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            Dim afFilterData() As Single
            Dim afDummy() As Single
            Dim bIsFilter As Boolean

            ' Written before the symbol-type check, so even a call on a non-COT symbol changes
            ' parameter 0 on the shared moCOTIndex, and the value stays there after the call. No
            ' range check is made on nPeriods here.
            moCOTIndex.ParameterValue(0) = nPeriods

            ' Same gate as Seasonality: only COT symbols reach the indicator object.
            If (SymbolData.SymbolType = AlbeTix.enuSymbolType.sytCOT) Then

                ' Uses the period count just stored in parameter 0. Reordering these steps would
                ' compute the index with whatever value an earlier call left behind.
                If (moCOTIndex.GetEntryFilterData(SymbolData, moIndicators, afFilterData, afDummy, bIsFilter)) Then
                    CleanData(afFilterData)
                Else
                    _SetVBAFailure(True)
                    ' Zero fallback with one element per high bar of the current symbol.
                    ReDim afFilterData(SymbolData.ArrHigh.Length - 1)
                End If

            Else

                _SetVBAFailure(True)
                ' Non-COT symbols end here with the failure flag raised. The parameter written
                ' above has already been changed.
                ReDim afFilterData(SymbolData.ArrHigh.Length - 1)

            End If

            ' Assigned last. A caught exception leaves COTIndex returning Nothing.
            COTIndex = afFilterData


        Catch exError As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)

            AlbeTix.modOTError.LogError(exError, Err.Number, Err.Description, _
                                exError.StackTrace & vbNewLine & vbNewLine & _
                                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                sNativeExceptionInfo, False)

        End Try

    End Function

    ''' ---------------------------------------------------------------------
    ''' <exclude />
    ''' <summary>   COT net longs. </summary>
    ''' <remarks></remarks>
    ''' ---------------------------------------------------------------------
    <CProperty("COT_NET", "OTIndi2008.CCOTNetLongs", "Indicator", "", "", "", CProperty.enuLongsShorts.shrtNegative)> _
    <COTLanguageFunctions()> Public Function COTNetLongs() As Single()

        Const csFUNCTION_NAME As String = "COTNetLongs"
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            Dim afFilterData() As Single
            Dim afDummy() As Single
            Dim bIsFilter As Boolean

            ' COTNetLongs takes no arguments and sets no parameters, so its output depends only on
            ' SymbolData and moNetLongs's current state.
            If (SymbolData.SymbolType = AlbeTix.enuSymbolType.sytCOT) Then

                ' Same call shape as the other COT objects. The two discarded outputs are required
                ' by the signature, and only afFilterData is kept.
                If (moNetLongs.GetEntryFilterData(SymbolData, moIndicators, afFilterData, afDummy, bIsFilter)) Then
                    CleanData(afFilterData)
                Else
                    _SetVBAFailure(True)
                    ReDim afFilterData(SymbolData.ArrHigh.Length - 1)
                End If

            Else

                _SetVBAFailure(True)
                ' Fallback for non-COT symbols, sized from the high series like the other filter
                ' functions.
                ReDim afFilterData(SymbolData.ArrHigh.Length - 1)

            End If

            COTNetLongs = afFilterData


        Catch exError As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)

            AlbeTix.modOTError.LogError(exError, Err.Number, Err.Description, _
                                exError.StackTrace & vbNewLine & vbNewLine & _
                                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                sNativeExceptionInfo, False)

        End Try

    End Function

    ''' ---------------------------------------------------------------------
    ''' <exclude />
    ''' <summary>   abs. </summary>
    ''' <param name="afData">   The data. </param>
    ''' <remarks></remarks>
    ''' ---------------------------------------------------------------------
    <COTLanguageFunctions()> <CProperty("ABS", "", "Math", "", "", "", CProperty.enuLongsShorts.shrtNegative)> _
Public Function Absolute(ByVal afData() As Single) As Single()

        Const csFUNCTION_NAME As String = "Absolute"
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            Dim afResult() As Single

            ' Element-wise math routine with the same Boolean-plus-output shape as the indicators.
            ' The second argument is passed exactly as written, and any change to it must match
            ' what indAbsoluteValue expects.
            If moIndicators.indAbsoluteValue(0, afData.Length - 1, afData, afResult) Then

                CleanData(afResult)

            Else

                _SetVBAFailure(True)

                ' On failure the caller still gets a zero-filled array as long as afData. Five
                ' inputs give five zeros.
                ReDim afResult(afData.Length - 1)

            End If

            Absolute = afResult


        Catch exError As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)

            AlbeTix.modOTError.LogError(exError, Err.Number, Err.Description, _
                                exError.StackTrace & vbNewLine & vbNewLine & _
                                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                sNativeExceptionInfo, False)

        End Try

    End Function

    ''' ---------------------------------------------------------------------
    ''' <exclude />
    ''' <summary>   Arccosine. </summary>
    ''' <param name="afData">   The data. </param>
    ''' <remarks></remarks>
    ''' ---------------------------------------------------------------------
    <COTLanguageFunctions()> <CProperty("ACOS", "", "Math", "", "", "", CProperty.enuLongsShorts.shrtNegative)> _
Public Function Acosine(ByVal afData() As Single) As Single()

        Const csFUNCTION_NAME As String = "Acosine"
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            Dim afResult() As Single

            ' Element-wise arccosine through moIndicators. Handling of inputs outside the
            ' routine's domain is left to that routine, and a False result falls through to the
            ' zero array below.
            If moIndicators.indACoSine(0, afData.Length - 1, afData, afResult) Then

                CleanData(afResult)

            Else

                _SetVBAFailure(True)

                ReDim afResult(afData.Length - 1)

            End If

            Acosine = afResult


        Catch exError As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)

            AlbeTix.modOTError.LogError(exError, Err.Number, Err.Description, _
                                exError.StackTrace & vbNewLine & vbNewLine & _
                                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                sNativeExceptionInfo, False)

        End Try

    End Function

    ''' ---------------------------------------------------------------------
    ''' <exclude />
    ''' <summary>   Arcsine. </summary>
    ''' <param name="afData">   The data. </param>
    ''' <remarks></remarks>
    ''' ---------------------------------------------------------------------
    <COTLanguageFunctions()> <CProperty("ASIN", "", "Math", "", "", "", CProperty.enuLongsShorts.shrtNegative)> _
Public Function Asine(ByVal afData() As Single) As Single()

        Const csFUNCTION_NAME As String = "Asine"
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            Dim afResult() As Single

            ' Element-wise arcsine with the same argument layout as Acosine.
            If moIndicators.indASine(0, afData.Length - 1, afData, afResult) Then

                CleanData(afResult)

            Else

                _SetVBAFailure(True)

                ReDim afResult(afData.Length - 1)

            End If

            Asine = afResult


        Catch exError As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)

            AlbeTix.modOTError.LogError(exError, Err.Number, Err.Description, _
                                exError.StackTrace & vbNewLine & vbNewLine & _
                                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                sNativeExceptionInfo, False)

        End Try

    End Function

    ''' ---------------------------------------------------------------------
    ''' <exclude />
    ''' <summary>   Arctangent. </summary>
    ''' <param name="afData">   The data. </param>
    ''' <remarks></remarks>
    ''' ---------------------------------------------------------------------
    <COTLanguageFunctions()> <CProperty("ATAN", "", "Math", "", "", "", CProperty.enuLongsShorts.shrtNegative)> _
Public Function Atangent(ByVal afData() As Single) As Single()

        Const csFUNCTION_NAME As String = "Atangent"
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            Dim afResult() As Single

            ' Element-wise arctangent with the same argument layout as the other single-input math
            ' functions.
            If moIndicators.indATan(0, afData.Length - 1, afData, afResult) Then

                CleanData(afResult)

            Else

                _SetVBAFailure(True)

                ReDim afResult(afData.Length - 1)

            End If

            Atangent = afResult


        Catch exError As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)

            AlbeTix.modOTError.LogError(exError, Err.Number, Err.Description, _
                                exError.StackTrace & vbNewLine & vbNewLine & _
                                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                sNativeExceptionInfo, False)

        End Try

    End Function

    ''' ---------------------------------------------------------------------
    ''' <exclude />
    ''' <summary>   Arctangent 2. </summary>
    ''' <param name="afData1">  The first data. </param>
    ''' <param name="afData2">  The second data. </param>
    ''' <remarks></remarks>
    ''' ---------------------------------------------------------------------
    <CProperty("ATAN2", "", "Math", "", "", "", CProperty.enuLongsShorts.shrtNegative)> _
    <COTLanguageFunctions()> _
Public Function Atangent2(ByVal afData1() As Single, ByVal afData2() As Single) As Single()

        Const csFUNCTION_NAME As String = "Atangent2"
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            Dim afResult() As Single

            ' Takes two input series. The bound comes from afData1 alone, and afData2 is passed
            ' without its own length.
            If moIndicators.indATan2(0, afData1.Length - 1, afData1, afData2, afResult) Then

                CleanData(afResult)

            Else

                _SetVBAFailure(True)

                ' The fallback length follows afData1, so the result matches the first argument
                ' even when afData2 differs in length.
                ReDim afResult(afData1.Length - 1)

            End If

            Atangent2 = afResult


        Catch exError As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)

            AlbeTix.modOTError.LogError(exError, Err.Number, Err.Description, _
                                exError.StackTrace & vbNewLine & vbNewLine & _
                                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                sNativeExceptionInfo, False)

        End Try

    End Function

    ''' ---------------------------------------------------------------------
    ''' <exclude />
    ''' <summary>   Cosine. </summary>
    ''' <param name="afData">   The data. </param>
    ''' <remarks></remarks>
    ''' ---------------------------------------------------------------------
    <COTLanguageFunctions()> <CProperty("COS", "", "Math", "", "", "", CProperty.enuLongsShorts.shrtNegative)> _
Public Function CoSine(ByVal afData() As Single) As Single()

        Const csFUNCTION_NAME As String = "CoSine"
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            Dim afResult() As Single

            ' Element-wise cosine through moIndicators, using the same bound and output convention
            ' as the other math functions.
            If moIndicators.indCoSine(0, afData.Length - 1, afData, afResult) Then

                CleanData(afResult)

            Else

                _SetVBAFailure(True)

                ' Zero-filled fallback. Note that, when the routine fails, cosine's zero result
                ' stands in for values that would otherwise be near 1.
                ReDim afResult(afData.Length - 1)

            End If

            ' Assigned last inside the Try. A caught exception makes CoSine return Nothing rather
            ' than the fallback array.
            CoSine = afResult


        Catch exError As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)

            AlbeTix.modOTError.LogError(exError, Err.Number, Err.Description, _
                                exError.StackTrace & vbNewLine & vbNewLine & _
                                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                sNativeExceptionInfo, False)

        End Try

    End Function
#End Region

End Module
