' Exposes a set of indicator calculations to the scripting language, mostly as pairs of overloads.
' The short overload reads the current symbol's price arrays from SymbolData and forwards them to
' the array overload. The array overload asks the shared moIndicators object to compute the series
' starting at bar 0. On success the chosen output goes through CleanData. On failure
' _SetVBAFailure(True) is raised and a zero-filled array with one element per input bar is
' returned instead. Exceptions accepted by the FilterNativeException filter are logged with native
' stack text, and the function's return value is left unassigned, which is Nothing.
Option Strict Off
Option Explicit On
Imports AlbeTix

Imports OTIndi2008
Imports OTEditor2008

Partial Public Module _modIndicators

    ''' <summary>
    ''' Takes the input series directly rather than reading SymbolData, so the caller decides which
    ''' array is detrended; the attribute lists C as its data column.
    ''' </summary>
    <Editor.CProperty("DPO", "OTIndi2008.CDetrendedPriceOscillator", "Indicator", "", "", "C", Editor.CProperty.enuLongsShorts.Both)> _
    <Editor.COTLanguageFunctions()> _
    Public Function DetrendedPriceOscillator(ByVal afData() As Single, ByVal nPeriods As Integer) As Single()

        '--------------------------------------------------------------------

        Dim sStackInfo As String = String.Empty
        ' Declared with no bounds. The indDetrendedPriceOscillator call below receives it with
        ' start 0 and afData.Length, so a 250-bar series gives 0 and 250, and fills it on success.
        ' Otherwise the ReDim in the failure branch allocates it.
        Dim afRet() As Single

        '--------------------------------------------------------------------

        Try

            '----------------------------------------------------------------    
            ' can only have bars from
            If moIndicators.indDetrendedPriceOscillator(0, afData.Length, _
                  afData, nPeriods, afRet) Then
                '----------------------------------------------------------------    
                CleanData(afRet)
            Else
                ' Reached when the indicator call returns False. The failure flag is raised, but
                ' execution continues, so the script still receives an array rather than an
                ' exception.
                _SetVBAFailure(True)
                ' ReDim to Length - 1 gives one zero per input bar: 250 bars yield indices 0 to
                ' 249, all 0. An empty input gives ReDim afRet(-1), which is a zero-length array.
                ReDim afRet(afData.Length - 1)
            End If
            ' Assigning to the function name sets the return value. CleanData ran only on the
            ' success path, so the zero array from the failure branch is returned exactly as
            ' allocated.
            DetrendedPriceOscillator = afRet
            '----------------------------------------------------------------    

        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sStackInfo)
            ' The When clause runs FilterNativeException before the stack unwinds, while
            ' sStackInfo is still empty; exceptions it rejects propagate to the caller untouched.
            ' For accepted ones, the log text joins the managed stack trace, a blank line, the
            ' NATIVE EXCEPTION INFO/STACK header and sStackInfo. A Nothing afData failing on
            ' .Length also goes through this filter. The return value is assigned only as the last
            ' statement of the Try, so after this handler the function returns Nothing.
            LogError(exception, Err.Number, Err.Description, exception.StackTrace + ControlChars.CrLf + ControlChars.CrLf + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.CrLf + sStackInfo, False)

        End Try

        '--------------------------------------------------------------------

    End Function
    ''' <summary>
    ''' Script-facing form with only a period count. It pulls high, low and close for the current
    ''' symbol from SymbolData, matching the H,L,C column list in the attribute.
    ''' </summary>
    <Editor.CProperty("DI_MINUS", "OTIndi2008.CDirectionalIndexMinus", "Indicator", "", "", "H,L,C", Editor.CProperty.enuLongsShorts.Both)> _
    <Editor.COTLanguageFunctions()> _
    Public Function DirectionalIndexMinus(ByVal nPeriods As Integer) As Single()

        '--------------------------------------------------------------------

        Dim sStackInfo As String = String.Empty

        '--------------------------------------------------------------------

        Try

            ' Resolves by argument count to the four-parameter overload below, not to itself. An
            ' exception that the inner overload's filter rejects is offered to this filter as
            ' well.
            DirectionalIndexMinus = DirectionalIndexMinus(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, nPeriods)

        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sStackInfo)
            ' Only sees exceptions raised while reading SymbolData or passed on by the inner
            ' overload. When it fires, DirectionalIndexMinus returns Nothing.
            LogError(exception, Err.Number, Err.Description, exception.StackTrace + ControlChars.CrLf + ControlChars.CrLf + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.CrLf + sStackInfo, False)

        End Try

        '--------------------------------------------------------------------

    End Function
    ''' <summary>
    ''' Array form. Only afHigh's length sets both the range handed to the indicator and the size of
    ''' the failure array, so the three series are expected to cover the same bars.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("DI_MINUS", "OTIndi2008.CDirectionalIndexMinus", "Indicator", "", "", "H,L,C", Editor.CProperty.enuLongsShorts.Both)> _
    Public Function DirectionalIndexMinus(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal nPeriods As Integer) As Single()

        '--------------------------------------------------------------------

        Dim sStackInfo As String = String.Empty
        ' Left unallocated until indDirectionalIndexMinus fills it. That call receives 0 and
        ' afHigh.Length - 1, so 100 bars give 0 and 99; the DPO, Donchian, ease-of-movement, force
        ' and gap calls pass Length instead.
        Dim afRet() As Single

        '--------------------------------------------------------------------

        Try

            '----------------------------------------------------------------    
            ' can only have bars from
            If moIndicators.indDirectionalIndexMinus(0, afHigh.Length - 1, _
                   nPeriods, afHigh, afLow, afClose, afRet) Then
                '----------------------------------------------------------------    
                CleanData(afRet)
            Else
                ' A False return does not throw. The flag is set and a zero series is substituted,
                ' so scripts keep running.
                _SetVBAFailure(True)
                ' Sized from afHigh: 100 high values produce 100 zeros at indices 0 to 99.
                ReDim afRet(afHigh.Length - 1)
            End If
            ' Returns either the cleaned indicator output or the zero array.
            DirectionalIndexMinus = afRet
            '----------------------------------------------------------------    

        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sStackInfo)
            ' A Nothing afHigh fails on .Length before the indicator is called, and it is logged
            ' here only if the filter accepts it.
            LogError(exception, Err.Number, Err.Description, exception.StackTrace + ControlChars.CrLf + ControlChars.CrLf + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.CrLf + sStackInfo, False)

        End Try

        '--------------------------------------------------------------------

    End Function
    ''' <summary>
    ''' Plus-side counterpart of DirectionalIndexMinus, with the same H,L,C inputs and the same
    ''' single period parameter.
    ''' </summary>
    <Editor.CProperty("DI_PLUS", "OTIndi2008.CDirectionalIndexPlus", "Indicator", "", "", "H,L,C", Editor.CProperty.enuLongsShorts.Both)> _
    <Editor.COTLanguageFunctions()> _
    Public Function DirectionalIndexPlus(ByVal nPeriods As Integer) As Single()

        '--------------------------------------------------------------------

        Dim sStackInfo As String = String.Empty

        '--------------------------------------------------------------------

        Try

            ' Forwards the current symbol's high, low and close arrays; the four arguments select
            ' the array overload.
            DirectionalIndexPlus = DirectionalIndexPlus(SymbolData.ArrHigh, _
                    SymbolData.ArrLow, SymbolData.ArrClose, nPeriods)

        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sStackInfo)
            ' The return value stays Nothing when this handler runs.
            LogError(exception, Err.Number, Err.Description, exception.StackTrace + ControlChars.CrLf + ControlChars.CrLf + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.CrLf + sStackInfo, False)

        End Try

        '--------------------------------------------------------------------

    End Function
    ''' <summary>
    ''' Array form. afHigh's length alone drives the range passed to the indicator and the size of
    ''' the fallback array.
    ''' </summary>
    <Editor.CProperty("DI_PLUS", "OTIndi2008.CDirectionalIndexPlus", "Indicator", "", "", "H,L,C", Editor.CProperty.enuLongsShorts.Both)> _
    <Editor.COTLanguageFunctions()> _
    Public Function DirectionalIndexPlus(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal nPeriods As Integer) As Single()

        '--------------------------------------------------------------------

        Dim sStackInfo As String = String.Empty
        ' Filled by indDirectionalIndexPlus. It gets 0 and afHigh.Length - 1 as its range and
        ' nPeriods before the arrays, the same argument order as the minus call.
        Dim afRet() As Single

        '--------------------------------------------------------------------

        Try

            '----------------------------------------------------------------    
            ' can only have bars from
            If moIndicators.indDirectionalIndexPlus(0, afHigh.Length - 1, _
                      nPeriods, afHigh, afLow, afClose, afRet) Then
                '----------------------------------------------------------------    
                CleanData(afRet)
            Else
                ' On a False return the failure flag is set instead of an error being raised.
                _SetVBAFailure(True)
                ' Zero-filled with afHigh.Length elements; an empty afHigh gives a zero-length
                ' array.
                ReDim afRet(afHigh.Length - 1)
            End If
            DirectionalIndexPlus = afRet
            '----------------------------------------------------------------    

        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sStackInfo)
            ' Logs with the same managed-plus-native layout; the caller receives Nothing.
            LogError(exception, Err.Number, Err.Description, exception.StackTrace + ControlChars.CrLf + ControlChars.CrLf + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.CrLf + sStackInfo, False)

        End Try

        '--------------------------------------------------------------------

    End Function


    ''' <summary>
    ''' Upper band of the pair that shares the CDonchianChannels entry. It is tagged Longs, while
    ''' the lower band is tagged Shorts, and it takes an offset besides the period count.
    ''' </summary>
    <Editor.CProperty("DC_UPPER", "OTIndi2008.CDonchianChannels", "Indicator", "", "", "H,L", Editor.CProperty.enuLongsShorts.Longs), Editor.COTLanguageFunctions()> _
        Public Function DonchianChannelUpper(ByVal nPeriods As Integer, ByVal nOffset As Integer) As Single()

        '--------------------------------------------------------------------

        Dim sStackInfo As String = String.Empty

        '--------------------------------------------------------------------

        Try

            ' Forwards only high and low, matching the H,L columns; nPeriods and nOffset pass
            ' through unchanged.
            DonchianChannelUpper = DonchianChannelUpper(SymbolData.ArrHigh, SymbolData.ArrLow, _
                    nPeriods, nOffset)

        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sStackInfo)
            ' Reached only for exceptions from reading SymbolData or passed on by the array
            ' overload; the result is then Nothing.
            LogError(exception, Err.Number, Err.Description, exception.StackTrace + ControlChars.CrLf + ControlChars.CrLf + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.CrLf + sStackInfo, False)

        End Try

        '--------------------------------------------------------------------

    End Function
    ''' <summary>
    ''' Computes both bands in one indDonchianChannels call, with start 0 and afHigh.Length, and
    ''' keeps only the upper band. A script that asks for both upper and lower therefore runs the
    ''' calculation twice.
    ''' </summary>
    <Editor.CProperty("DC_UPPER", "OTIndi2008.CDonchianChannels", "Indicator", "", "", "H,L", Editor.CProperty.enuLongsShorts.Longs), Editor.COTLanguageFunctions()> _
    Public Function DonchianChannelUpper(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal nPeriods As Integer, ByVal nOffset As Integer) As Single()

        '--------------------------------------------------------------------

        Dim sStackInfo As String = String.Empty
        ' Receives the upper band, the only array this overload returns.
        Dim afUpper() As Single
        ' Receives the lower band, which this overload discards; it exists because the indicator
        ' call writes both outputs.
        Dim afLower() As Single

        '--------------------------------------------------------------------

        Try

            '----------------------------------------------------------------    
            ' can only have bars from
            If moIndicators.indDonchianChannels(0, afHigh.Length, _
                     afHigh, afLow, nPeriods, nOffset, afUpper, afLower) Then
                '----------------------------------------------------------------    
                CleanData(afUpper)
            Else
                ' Failure path: the flag is set and the upper band is replaced.
                _SetVBAFailure(True)
                ' One zero per high value; afLower plays no part on this path.
                ReDim afUpper(afHigh.Length - 1)
            End If
            ' The upper band, whether cleaned or zero-filled, becomes the result.
            DonchianChannelUpper = afUpper
            '----------------------------------------------------------------    

        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sStackInfo)
            ' Any accepted exception leaves DonchianChannelUpper returning Nothing.
            LogError(exception, Err.Number, Err.Description, exception.StackTrace + ControlChars.CrLf + ControlChars.CrLf + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.CrLf + sStackInfo, False)

        End Try

        '--------------------------------------------------------------------

    End Function
    ''' <summary>
    ''' Lower-band wrapper with the same parameters as DonchianChannelUpper.
    ''' </summary>
    <Editor.CProperty("DC_LOWER", "OTIndi2008.CDonchianChannels", "Indicator", "", "", "H,L", Editor.CProperty.enuLongsShorts.Shorts), Editor.COTLanguageFunctions()> _
    Public Function DonchianChannelLower(ByVal nPeriods As Integer, ByVal nOffset As Integer) As Single()

        '--------------------------------------------------------------------

        Dim sStackInfo As String = String.Empty

        '--------------------------------------------------------------------

        Try

            ' Same forwarding as the upper wrapper; the array overload below decides which band
            ' comes back.
            DonchianChannelLower = DonchianChannelLower(SymbolData.ArrHigh, SymbolData.ArrLow, _
                    nPeriods, nOffset)

        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sStackInfo)
            ' The caller receives Nothing after this is logged.
            LogError(exception, Err.Number, Err.Description, exception.StackTrace + ControlChars.CrLf + ControlChars.CrLf + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.CrLf + sStackInfo, False)

        End Try

        '--------------------------------------------------------------------

    End Function
    ''' <summary>
    ''' Mirror of the upper array overload: the same indDonchianChannels call with start 0 and
    ''' afHigh.Length, returning afLower instead.
    ''' </summary>
    <Editor.CProperty("DC_LOWER", "OTIndi2008.CDonchianChannels", "Indicator", "", "", "H,L", Editor.CProperty.enuLongsShorts.Shorts), Editor.COTLanguageFunctions()> _
    Public Function DonchianChannelLower(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal nPeriods As Integer, ByVal nOffset As Integer) As Single()

        '--------------------------------------------------------------------

        Dim sStackInfo As String = String.Empty
        ' Filled by the call, then dropped.
        Dim afUpper() As Single
        ' The band this overload cleans and returns.
        Dim afLower() As Single

        '--------------------------------------------------------------------

        Try

            '----------------------------------------------------------------    
            ' can only have bars from
            If moIndicators.indDonchianChannels(0, afHigh.Length, _
                     afHigh, afLow, nPeriods, nOffset, afUpper, afLower) Then
                '----------------------------------------------------------------    
                CleanData(afLower)
            Else
                ' A failed call flags the failure and substitutes zeros for the lower band.
                _SetVBAFailure(True)
                ' Length matches afHigh, not afLow, so 40 highs give 40 zeros.
                ReDim afLower(afHigh.Length - 1)
            End If
            ' Returns the lower band or its zero replacement.
            DonchianChannelLower = afLower
            '----------------------------------------------------------------    

        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sStackInfo)
            ' An exception accepted by the filter ends here with a Nothing result.
            LogError(exception, Err.Number, Err.Description, exception.StackTrace + ControlChars.CrLf + ControlChars.CrLf + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.CrLf + sStackInfo, False)

        End Try

        '--------------------------------------------------------------------

    End Function
    ''' <summary>
    ''' Ease-of-movement wrapper reading H, L and V; the volume series comes from
    ''' SymbolData.ArrVolume.
    ''' </summary>
    <Editor.CProperty("EOM", "OTIndi2008.CEaseofMovement", "Indicator", "", "", "H,L,V", Editor.CProperty.enuLongsShorts.Both), Editor.COTLanguageFunctions()> _
        Public Function EaseOfMovement(ByVal nPeriods As Integer) As Single()

        '--------------------------------------------------------------------

        Dim sStackInfo As String = String.Empty

        '--------------------------------------------------------------------

        Try

            ' Forwards high, low and volume plus nPeriods; close is not passed.
            EaseOfMovement = EaseOfMovement(SymbolData.ArrHigh, SymbolData.ArrLow, _
                        SymbolData.ArrVolume, nPeriods)

        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sStackInfo)
            ' Logged in the common format; the result is Nothing.
            LogError(exception, Err.Number, Err.Description, exception.StackTrace + ControlChars.CrLf + ControlChars.CrLf + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.CrLf + sStackInfo, False)

        End Try

        '--------------------------------------------------------------------

    End Function
    ''' <summary>
    ''' Array form. afHigh.Length sets both the bar count passed, with start 0 and count
    ''' afHigh.Length, and the size of the fallback array.
    ''' </summary>
    <Editor.CProperty("EOM", "OTIndi2008.CEaseofMovement", "Indicator", "", "", "H,L,V", Editor.CProperty.enuLongsShorts.Both), Editor.COTLanguageFunctions()> _
    Public Function EaseOfMovement(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afVolume() As Single, ByVal nPeriods As Integer) As Single()

        '--------------------------------------------------------------------

        Dim sStackInfo As String = String.Empty
        ' Filled by indEaseOfMovement on success.
        Dim afRet() As Single

        '--------------------------------------------------------------------

        Try

            '----------------------------------------------------------------    
            ' can only have bars from
            If moIndicators.indEaseOfMovement(0, afHigh.Length, _
                   afHigh, afLow, afVolume, nPeriods, afRet) Then
                '----------------------------------------------------------------    
                CleanData(afRet)

            Else
                ' The failure flag is raised when indEaseOfMovement returns False.
                _SetVBAFailure(True)
                ' Zeros sized from afHigh: 30 highs give indices 0 to 29.
                ReDim afRet(afHigh.Length - 1)
            End If
            ' Returns the cleaned output or the zeros.
            EaseOfMovement = afRet
            '----------------------------------------------------------------    

        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sStackInfo)
            ' The result is Nothing after a logged exception.
            LogError(exception, Err.Number, Err.Description, exception.StackTrace + ControlChars.CrLf + ControlChars.CrLf + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.CrLf + sStackInfo, False)

        End Try

        '--------------------------------------------------------------------

    End Function
    ''' <summary>
    ''' Force index takes no parameters at all; its only inputs are close and volume from the
    ''' current symbol.
    ''' </summary>
    <Editor.CProperty("FORCE", "OTIndi2008.CForceIndex", "Indicator", "", "", "C,V", Editor.CProperty.enuLongsShorts.Both), Editor.COTLanguageFunctions()> _
        Public Function ForceIndex() As Single()

        '--------------------------------------------------------------------

        Dim sStackInfo As String = String.Empty

        '--------------------------------------------------------------------

        Try

            ' Both arrays come from SymbolData, so the range covers every close loaded for the
            ' symbol.
            ForceIndex = ForceIndex(SymbolData.ArrClose, SymbolData.ArrVolume)

        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sStackInfo)
            ' Only exceptions from SymbolData access or passed on by the array overload arrive
            ' here.
            LogError(exception, Err.Number, Err.Description, exception.StackTrace + ControlChars.CrLf + ControlChars.CrLf + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.CrLf + sStackInfo, False)

        End Try

        '--------------------------------------------------------------------

    End Function
    ''' <summary>
    ''' Array form. afClose's length, not afVolume's, sets the range and the fallback size.
    ''' </summary>
    <Editor.CProperty("FORCE", "OTIndi2008.CForceIndex", "Indicator", "", "", "C,V", Editor.CProperty.enuLongsShorts.Both), Editor.COTLanguageFunctions()> _
    Public Function ForceIndex(ByVal afClose() As Single, ByVal afVolume() As Single) As Single()

        '--------------------------------------------------------------------

        Dim sStackInfo As String = String.Empty
        ' Filled by indForceIndex, which is given start 0 and afClose.Length; 60 closes give 0 and
        ' 60.
        Dim afRet() As Single

        '--------------------------------------------------------------------

        Try

            '----------------------------------------------------------------    
            ' can only have bars from
            If moIndicators.indForceIndex(0, afClose.Length, _
                   afClose, afVolume, afRet) Then
                '----------------------------------------------------------------    
                CleanData(afRet)
            Else
                ' On a False return the flag is set and the series is replaced below.
                _SetVBAFailure(True)
                ' One zero per close.
                ReDim afRet(afClose.Length - 1)
            End If
            ' Returns the force series or the zero array.
            ForceIndex = afRet
            '----------------------------------------------------------------    

        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sStackInfo)
            ' After logging, ForceIndex returns Nothing.
            LogError(exception, Err.Number, Err.Description, exception.StackTrace + ControlChars.CrLf + ControlChars.CrLf + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.CrLf + sStackInfo, False)

        End Try

        '--------------------------------------------------------------------

    End Function
    ''' <summary>
    ''' Forecast oscillator wrapper with two period counts, both forwarded untouched together with
    ''' the close series.
    ''' </summary>
    <Editor.CProperty("FOSC", "OTIndi2008.CForecastOscillator", "Indicator", "", "", "C", Editor.CProperty.enuLongsShorts.Both), Editor.COTLanguageFunctions()> _
        Public Function ForecastOscillator(ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer) As Single()

        '--------------------------------------------------------------------

        Dim sStackInfo As String = String.Empty

        '--------------------------------------------------------------------

        Try

            ' Selects the three-argument array overload.
            ForecastOscillator = ForecastOscillator(SymbolData.ArrClose, nPeriods1, nPeriods2)

        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sStackInfo)
            ' The result is Nothing if an accepted exception lands here.
            LogError(exception, Err.Number, Err.Description, exception.StackTrace + ControlChars.CrLf + ControlChars.CrLf + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.CrLf + sStackInfo, False)

        End Try

        '--------------------------------------------------------------------

    End Function
    ''' <summary>
    ''' A single indForecastOscillator call produces both the oscillator and its trigger. This
    ''' overload returns the oscillator, and ForecastOscillatorTrigger repeats the same call to
    ''' return the other output.
    ''' </summary>
    <Editor.CProperty("FOSC", "OTIndi2008.CForecastOscillator", "Indicator", "", "", "C", Editor.CProperty.enuLongsShorts.Both), Editor.COTLanguageFunctions()> _
    Public Function ForecastOscillator(ByVal afData() As Single, ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer) As Single()

        '--------------------------------------------------------------------

        Dim sStackInfo As String = String.Empty
        ' The oscillator output, cleaned and returned.
        Dim afOsc() As Single
        ' The trigger output, filled by the call but discarded here.
        Dim afTrigger() As Single

        '--------------------------------------------------------------------

        Try

            '----------------------------------------------------------------    
            ' can only have bars from
            If moIndicators.indForecastOscillator(0, afData.Length - 1, _
                 nPeriods1, nPeriods2, afData, afOsc, afTrigger) Then
                '----------------------------------------------------------------    
                CleanData(afOsc)
            Else
                ' A failed calculation sets the flag instead of throwing.
                _SetVBAFailure(True)
                ' Zero array with afData.Length elements, even though the call itself was given
                ' afData.Length - 1.
                ReDim afOsc(afData.Length - 1)
            End If
            ' Returns the oscillator or its zero replacement.
            ForecastOscillator = afOsc
            '----------------------------------------------------------------    

        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sStackInfo)
            ' Logged in the shared format; ForecastOscillator then returns Nothing.
            LogError(exception, Err.Number, Err.Description, exception.StackTrace + ControlChars.CrLf + ControlChars.CrLf + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.CrLf + sStackInfo, False)

        End Try

        '--------------------------------------------------------------------

    End Function
    ''' <summary>
    ''' Trigger line of the same forecast calculation, tagged Medium instead of Both. Its parameters
    ''' mirror ForecastOscillator, so the same values give both series from identical settings.
    ''' </summary>
    <Editor.CProperty("FOSC_TRIGGER", "OTIndi2008.CForecastOscillator", "Indicator", "", "", "C", Editor.CProperty.enuLongsShorts.Medium), Editor.COTLanguageFunctions()> _
        Public Function ForecastOscillatorTrigger(ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer) As Single()

        '--------------------------------------------------------------------

        Dim sStackInfo As String = String.Empty

        '--------------------------------------------------------------------

        Try

            ' Forwards the close series and both period counts to the array overload below.
            ForecastOscillatorTrigger = ForecastOscillatorTrigger(SymbolData.ArrClose, nPeriods1, nPeriods2)

        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sStackInfo)
            ' This wrapper returns Nothing when the handler runs.
            LogError(exception, Err.Number, Err.Description, exception.StackTrace + ControlChars.CrLf + ControlChars.CrLf + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.CrLf + sStackInfo, False)

        End Try

        '--------------------------------------------------------------------

    End Function
    ''' <summary>
    ''' Same call as ForecastOscillator, with start 0 and afData.Length - 1, but keeps the trigger:
    ''' 120 closes give 0 and 119.
    ''' </summary>
    <Editor.CProperty("FOSC_TRIGGER", "OTIndi2008.CForecastOscillator", "Indicator", "", "", "C", Editor.CProperty.enuLongsShorts.Medium), Editor.COTLanguageFunctions()> _
    Public Function ForecastOscillatorTrigger(ByVal afData() As Single, ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer) As Single()

        '--------------------------------------------------------------------

        Dim sStackInfo As String = String.Empty
        ' Discarded in this overload.
        Dim afOsc() As Single
        ' The output this overload cleans and returns.
        Dim afTrigger() As Single

        '--------------------------------------------------------------------

        Try

            '----------------------------------------------------------------    
            ' can only have bars from
            If moIndicators.indForecastOscillator(0, afData.Length - 1, _
                     nPeriods1, nPeriods2, afData, afOsc, afTrigger) Then
                '----------------------------------------------------------------    
                CleanData(afTrigger)
            Else
                ' On failure the flag is set and the trigger is replaced.
                _SetVBAFailure(True)
                ' One zero per input value.
                ReDim afTrigger(afData.Length - 1)
            End If
            ' Returns the trigger or the zero array.
            ForecastOscillatorTrigger = afTrigger
            '----------------------------------------------------------------    

        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sStackInfo)
            ' An accepted exception leaves ForecastOscillatorTrigger returning Nothing.
            LogError(exception, Err.Number, Err.Description, exception.StackTrace + ControlChars.CrLf + ControlChars.CrLf + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.CrLf + sStackInfo, False)

        End Try

        '--------------------------------------------------------------------

    End Function
    ''' <summary>
    ''' Gap counter with four script parameters. The attribute's fourth field holds four
    ''' comma-separated values, matching those parameters in count, and it is the only entry here
    ''' besides the other GAP names with an empty class field. The units argument is typed
    ''' enuPriceUnit.
    ''' </summary>
    <Editor.CProperty("GAP", "", "Indicator", "50,2,3,14", "", "O,H,L,C", Editor.CProperty.enuLongsShorts.Both), Editor.COTLanguageFunctions()> _
     Public Function GapCounter(ByVal nPeriods As Integer, ByVal fValue As Single, ByVal enuUnits As enuPriceUnit, ByVal nATRPeriods As Integer) As Single()

        '--------------------------------------------------------------------

        Dim sStackInfo As String = String.Empty

        '--------------------------------------------------------------------

        Try

            ' Passes all four price series, open first, followed by the four parameters in
            ' declaration order.
            GapCounter = GapCounter(SymbolData.ArrOpen, SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, nPeriods, _
                fValue, enuUnits, nATRPeriods)

        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sStackInfo)
            ' The result is Nothing after logging.
            LogError(exception, Err.Number, Err.Description, exception.StackTrace + ControlChars.CrLf + ControlChars.CrLf + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.CrLf + sStackInfo, False)

        End Try

        '--------------------------------------------------------------------

    End Function
    ''' <summary>
    ''' Array form. afOpen's length drives the range, with start 0 and count afOpen.Length, and the
    ''' size of the fallback array.
    ''' </summary>
    <Editor.CProperty("GAP", "", "Indicator", "50,2,3,14", "", "O,H,L,C", Editor.CProperty.enuLongsShorts.Both), Editor.COTLanguageFunctions()> _
     Public Function GapCounter(ByVal afOpen() As Single, ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal nPeriods As Integer, ByVal fValue As Single, ByVal enuUnits As enuPriceUnit, ByVal nATRPeriods As Integer) As Single()

        '--------------------------------------------------------------------

        Dim sStackInfo As String = String.Empty
        ' Filled by indGapCounter on success.
        Dim afRet() As Single

        '--------------------------------------------------------------------

        Try

            '----------------------------------------------------------------    
            ' can only have bars from
            Dim bIncludeDownGaps As Boolean = True
            ' With both include flags True, this overload asks the gap counter for both gap
            ' directions.
            Dim bIncludeUpGaps As Boolean = True
            ' The two flags go after nATRPeriods and before the output array, down flag first and
            ' then up flag.
            If moIndicators.indGapCounter(0, afOpen.Length, _
                afOpen, afHigh, afLow, afClose, nPeriods, fValue, enuUnits, nATRPeriods, bIncludeDownGaps, bIncludeUpGaps, afRet) Then
                '----------------------------------------------------------------    
                CleanData(afRet)
            Else
                ' A False return sets the failure flag.
                _SetVBAFailure(True)
                ' Zeros sized from afOpen: 80 opens give indices 0 to 79.
                ReDim afRet(afOpen.Length - 1)
            End If
            ' Returns the count series or the zero array.
            GapCounter = afRet
            '----------------------------------------------------------------    

        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sStackInfo)
            ' GapCounter returns Nothing when this handler runs.
            LogError(exception, Err.Number, Err.Description, exception.StackTrace + ControlChars.CrLf + ControlChars.CrLf + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.CrLf + sStackInfo, False)

        End Try

        '--------------------------------------------------------------------

    End Function
    ''' <summary>
    ''' Same four parameters and defaults as GAP, registered under the GAP_DOWN name.
    ''' </summary>
    <Editor.CProperty("GAP_DOWN", "", "Indicator", "50,2,3,14", "", "O,H,L,C", Editor.CProperty.enuLongsShorts.Both), Editor.COTLanguageFunctions()> _
            Public Function GapCounterDown(ByVal nPeriods As Integer, ByVal fValue As Single, ByVal enuUnits As enuPriceUnit, ByVal nATRPeriods As Integer) As Single()

        '--------------------------------------------------------------------

        Dim sStackInfo As String = String.Empty

        '--------------------------------------------------------------------

        Try

            ' Forwards the four price arrays and the parameters to the eight-argument overload.
            GapCounterDown = GapCounterDown(SymbolData.ArrOpen, SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, nPeriods, _
                        fValue, enuUnits, nATRPeriods)

        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sStackInfo)
            ' Only exceptions from SymbolData access or passed on by the array overload reach this
            ' handler.
            LogError(exception, Err.Number, Err.Description, exception.StackTrace + ControlChars.CrLf + ControlChars.CrLf + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.CrLf + sStackInfo, False)

        End Try

        '--------------------------------------------------------------------

    End Function
    ''' <summary>
    ''' Uses the same indGapCounter call as GapCounter, differing only in the values of the two
    ''' include flags.
    ''' </summary>
    <Editor.CProperty("GAP_DOWN", "", "Indicator", "50,2,3,14", "", "O,H,L,C", Editor.CProperty.enuLongsShorts.Both), Editor.COTLanguageFunctions()> _
    Public Function GapCounterDown(ByVal afOpen() As Single, ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal nPeriods As Integer, ByVal fValue As Single, ByVal enuUnits As enuPriceUnit, ByVal nATRPeriods As Integer) As Single()

        '--------------------------------------------------------------------

        Dim sStackInfo As String = String.Empty
        ' Filled by indGapCounter on success.
        Dim afRet() As Single

        '--------------------------------------------------------------------

        Try

            '----------------------------------------------------------------    
            ' can only have bars from
            Dim bIncludeDownGaps As Boolean = False
            Dim bIncludeUpGaps As Boolean = True
            ' Same arguments and order as in GapCounter, including start 0 and afOpen.Length; 80
            ' bars give 0 and 80.
            If moIndicators.indGapCounter(0, afOpen.Length, _
                afOpen, afHigh, afLow, afClose, nPeriods, fValue, enuUnits, nATRPeriods, bIncludeDownGaps, bIncludeUpGaps, afRet) Then
                '----------------------------------------------------------------    
                CleanData(afRet)
            Else
                ' The failure flag is raised instead of an error.
                _SetVBAFailure(True)
                ' One zero per open value.
                ReDim afRet(afOpen.Length - 1)
            End If
            ' Returns the count series or zeros.
            GapCounterDown = afRet
            '----------------------------------------------------------------    

        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sStackInfo)
            ' After logging, GapCounterDown returns Nothing.
            LogError(exception, Err.Number, Err.Description, exception.StackTrace + ControlChars.CrLf + ControlChars.CrLf + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.CrLf + sStackInfo, False)

        End Try

        '--------------------------------------------------------------------

    End Function
    ''' <summary>
    ''' GAP_UP wrapper; like the other short forms, it reads open, high, low and close from
    ''' SymbolData.
    ''' </summary>
    <Editor.CProperty("GAP_UP", "", "Indicator", "50,2,3,14", "", "O,H,L,C", Editor.CProperty.enuLongsShorts.Both), Editor.COTLanguageFunctions()> _
    Public Function GapCounterUp(ByVal nPeriods As Integer, ByVal fValue As Single, ByVal enuUnits As enuPriceUnit, ByVal nATRPeriods As Integer) As Single()

        '--------------------------------------------------------------------

        Dim sStackInfo As String = String.Empty

        '--------------------------------------------------------------------

        Try

            ' Forwards to the eight-argument overload, with the four price arrays before the
            ' parameters.
            GapCounterUp = GapCounterUp(SymbolData.ArrOpen, SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, nPeriods, _
                fValue, enuUnits, nATRPeriods)

        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sStackInfo)
            ' The return value stays Nothing when this handler runs.
            LogError(exception, Err.Number, Err.Description, exception.StackTrace + ControlChars.CrLf + ControlChars.CrLf + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.CrLf + sStackInfo, False)

        End Try

        '--------------------------------------------------------------------

    End Function

End Module
