' Exposes technical indicators to the scripting language as functions that return one Single per
' bar, each computed through the shared indicator library object moIndicators. Most indicators
' come as an overload pair: the version that takes only numeric settings pulls the needed price
' series (close, high, low, volume) from SymbolData and hands them to the array overload, which
' calls the matching library routine. When the library reports success, its output is passed
' through CleanData before being returned. When it returns False, the script is flagged with
' _SetVBAFailure and gets a zero-filled array as long as the input series instead. Exceptions
' accepted by FilterNativeException are logged with the native position text, and the function
' then returns Nothing.
Imports AlbeTix
Imports OTIndicators2008
Imports Editor
Imports System.Runtime.InteropServices.Marshal
Partial Public Module _modIndicators
    ''' <summary>
    ''' Shared library instance behind every wrapper in this module. Each indicator function calls
    ''' through it without a check, so it has to hold an object before any indicator is evaluated.
    ''' </summary>
    Private moIndicators As CIndicatorLibBase

#Region "Bollinger Bands"
    ''' <summary>
    ''' The attribute's column list "C" names the one series this overload reads from SymbolData,
    ''' ArrClose. The three band functions share the library class name but differ in their tag:
    ''' lower is Shorts, middle None, upper Longs.
    ''' </summary>
    <COTLanguageFunctions(), CProperty("BOL_LOWER", _
                                       "OTIndi2008.CBollingerBands", _
                                       "Indicator", "", "", "C", _
                                       CProperty.enuLongsShorts.Shorts)> _
    Public Function BollingerBandLower(ByVal nPeriods As Integer, ByVal fDeviations As Single) As Single()
        ' Starts empty and is passed to FilterNativeException inside the Catch filter. Whatever it
        ' holds afterwards is appended to the log text under the native-info heading.
        Dim sErrPosition As String = String.Empty
        Try
            ' Delegates to the array overload with the symbol's closes, so both overloads share
            ' one calculation path and one failure behavior.
            Return BollingerBandLower(SymbolData.ArrClose, nPeriods, fDeviations)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrPosition)
            ' Runs only when the filter returned True; any other exception passes up to the
            ' caller. Err.Number and Err.Description come from the Visual Basic Err object, which
            ' the Catch fills from ex. Falling out of the Catch returns Nothing rather than an
            ' array.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrPosition, False)
        End Try
    End Function

    ''' <summary>
    ''' Array overload that accepts any Single series, not only the symbol's closes, so a script can
    ''' band another calculated series.
    ''' </summary>
    <COTLanguageFunctions(), CProperty("BOL_LOWER", _
                                       "OTIndi2008.CBollingerBands", _
                                       "Indicator", "", "", "C", _
                                       CProperty.enuLongsShorts.Shorts)> _
    Public Function BollingerBandLower(ByVal afData() As Single, ByVal nPeriods As Integer, ByVal fDeviations As Single) As Single()
        Dim sErrPosition As String = String.Empty
        Try
            ' The library fills all four bands in one call; this function keeps only the lower
            ' one.
            Dim afDataUpper() As Single, afDataWidth() As Single, afDataMiddle() As Single, afDataLower() As Single

            ' The library receives 0 and afData.Length as its range, then the source, period and
            ' deviation multiplier, then the four output arrays. Each band function repeats this
            ' full call, so asking for all three bands computes the indicator three times.
            If moIndicators.indBollingerBands(0, afData.Length, afData, nPeriods, fDeviations, afDataUpper, afDataWidth, afDataMiddle, afDataLower) = True Then
                Call CleanData(afDataLower)
            Else
                ' A False return from the library reaches the running script through
                ' _SetVBAFailure, not as an exception.
                Call _SetVBAFailure(True)
                ' Keeps the result the same length as the input even on failure: with 250 closes
                ' the caller gets 250 zeros, indexes 0 to 249, so bar-by-bar indexing in the
                ' script still lines up.
                ReDim afDataLower(afData.Length - 1)
            End If

            Return afDataLower
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrPosition)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrPosition, False)
        End Try
    End Function


    ''' <summary>
    ''' Middle-line counterpart of the lower band, tagged None instead of Shorts.
    ''' </summary>
    <COTLanguageFunctions(), CProperty("BOL_MIDDLE", _
                                       "OTIndi2008.CBollingerBands", _
                                       "Indicator", "", "", "C", _
                                       CProperty.enuLongsShorts.None)> _
    Public Function BollingerBandMiddle(ByVal nPeriods As Integer, ByVal fDeviations As Single) As Single()
        Dim sErrPosition As String = String.Empty
        Try
            ' Uses the symbol's closes exactly as the lower and upper band wrappers do.
            Return BollingerBandMiddle(SymbolData.ArrClose, nPeriods, fDeviations)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrPosition)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrPosition, False)
        End Try
    End Function


    <COTLanguageFunctions(), CProperty("BOL_MIDDLE", _
                                       "OTIndi2008.CBollingerBands", _
                                       "Indicator", "", "", "C", _
                                       CProperty.enuLongsShorts.None)> _
    Public Function BollingerBandMiddle(ByVal afData() As Single, ByVal nPeriods As Integer, ByVal fDeviations As Single) As Single()
        Dim sErrPosition As String = String.Empty
        Try
            Dim afDataUpper() As Single, afDataWidth() As Single, afDataMiddle() As Single, afDataLower() As Single

            ' Same library call and arguments as the lower and upper functions; only afDataMiddle
            ' is kept.
            If moIndicators.indBollingerBands(0, afData.Length, afData, nPeriods, fDeviations, afDataUpper, afDataWidth, afDataMiddle, afDataLower) = True Then
                Call CleanData(afDataMiddle)
            Else
                Call _SetVBAFailure(True)
                ' Zero-filled fallback sized from afData, so 30 closes give 30 zeros.
                ReDim afDataMiddle(afData.Length - 1)
            End If

            Return afDataMiddle
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrPosition)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrPosition, False)
        End Try
    End Function


    ''' <summary>
    ''' Upper band, the only one of the three tagged Longs.
    ''' </summary>
    <COTLanguageFunctions(), CProperty("BOL_UPPER", _
                                       "OTIndi2008.CBollingerBands", _
                                       "Indicator", "", "", "C", _
                                       CProperty.enuLongsShorts.Longs)> _
    Public Function BollingerBandUpper(ByVal nPeriods As Integer, ByVal fDeviations As Single) As Single()
        Dim sErrPosition As String = String.Empty
        Try
            Return BollingerBandUpper(SymbolData.ArrClose, nPeriods, fDeviations)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrPosition)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrPosition, False)
        End Try
    End Function


    <COTLanguageFunctions(), CProperty("BOL_UPPER", _
                                       "OTIndi2008.CBollingerBands", _
                                       "Indicator", "", "", "C", _
                                       CProperty.enuLongsShorts.Longs)> _
    Public Function BollingerBandUpper(ByVal afData() As Single, ByVal nPeriods As Integer, ByVal fDeviations As Single) As Single()
        Dim sErrPosition As String = String.Empty
        Try
            Dim afDataUpper() As Single, afDataWidth() As Single, afDataMiddle() As Single, afDataLower() As Single

            ' Same call again; only afDataUpper survives it.
            If moIndicators.indBollingerBands(0, afData.Length, afData, nPeriods, fDeviations, afDataUpper, afDataWidth, afDataMiddle, afDataLower) = True Then
                Call CleanData(afDataUpper)
            Else
                Call _SetVBAFailure(True)
                ReDim afDataUpper(afData.Length - 1)
            End If

            Return afDataUpper
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrPosition)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrPosition, False)
        End Try
    End Function

#End Region

#Region "Bull Power"
    ''' <summary>
    ''' The "H,C" column list matches the two series the parameterless overload passes, ArrHigh then
    ''' ArrClose.
    ''' </summary>
    <CProperty("BULL", _
                "OTIndi2008.CBullPower", _
                "Indicator", "", "", "H,C", _
                CProperty.enuLongsShorts.Both)> _
    <COTLanguageFunctions()> _
    Function BullPower(ByVal nPeriods As Integer) As Single()
        Dim sErrPosition As String = String.Empty
        Try
            ' Argument order is high first, then close, then the period, matching the array
            ' overload's signature.
            Return BullPower(SymbolData.ArrHigh, SymbolData.ArrClose, nPeriods)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrPosition)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrPosition, False)
        End Try
    End Function

    <COTLanguageFunctions(), _
    CProperty("BULL", _
                "OTIndi2008.CBullPower", _
                "Indicator", "", "", "H,C", _
                CProperty.enuLongsShorts.Both)> _
    Public Function BullPower(ByVal afHigh() As Single, ByVal afClose() As Single, ByVal nPeriods As Integer) As Single()
        Dim sErrPosition As String = String.Empty
        Try
            Dim afDataOut() As Single

            ' The bar count given to the library is taken from afHigh alone; afClose is passed as
            ' is with no length comparison here, and the fallback below is also sized from afHigh.
            If moIndicators.indBullPower(0, afHigh.Length, afHigh, afClose, nPeriods, afDataOut) = True Then
                Call CleanData(afDataOut)
            Else
                Call _SetVBAFailure(True)
                ' For 100 highs the fallback is 100 zeros, regardless of afClose's length.
                ReDim afDataOut(afHigh.Length - 1)
            End If

            Return afDataOut
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrPosition)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrPosition, False)
        End Try
    End Function

#End Region

#Region "Chaikin Money Flow"
    ''' <summary>
    ''' The "H,L,C,V" column list matches the four series forwarded below, in the same order.
    ''' </summary>
    <COTLanguageFunctions(), _
    CProperty("CHMF", _
                "OTIndi2008.CChaikinMoneyFlow", _
                "Indicator", "", "", "H,L,C,V", _
                CProperty.enuLongsShorts.Both)> _
    Function ChaikinMoneyFlow(ByVal nPeriods As Integer) As Single()
        Dim sErrPosition As String = String.Empty
        Try
            ' Volume is read from SymbolData.ArrVolume as Single, the same element type as the
            ' price series.
            Return ChaikinMoneyFlow(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, SymbolData.ArrVolume, nPeriods)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrPosition)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrPosition, False)
        End Try
    End Function

    <COTLanguageFunctions(), _
    CProperty("CHMF", _
                "OTIndi2008.CChaikinMoneyFlow", _
                "Indicator", "", "", "H,L,C,V", _
                CProperty.enuLongsShorts.Both)> _
    Public Function ChaikinMoneyFlow(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal afVolume() As Single, ByVal nPeriods As Integer) As Single()
        Dim sErrPosition As String = String.Empty
        Try
            Dim afDataOut() As Single

            ' For this routine the period comes before the four input arrays, unlike Bull Power
            ' where it follows them; keep that order if the call changes.
            If moIndicators.indChaikinMoneyFlow(0, afHigh.Length, nPeriods, afHigh, afLow, afClose, afVolume, afDataOut) = True Then
                Call CleanData(afDataOut)
            Else
                Call _SetVBAFailure(True)
                ' Fallback length follows afHigh, the array whose length is also passed as the bar
                ' count.
                ReDim afDataOut(afHigh.Length - 1)
            End If

            Return afDataOut
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrPosition)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrPosition, False)
        End Try
    End Function
#End Region

#Region "Chaikin Oscillator"
    ''' <summary>
    ''' Takes no settings; the oscillator is computed from the four series alone.
    ''' </summary>
    <COTLanguageFunctions(), _
    CProperty("CHOSC", _
                "OTIndi2008.CChaikinOsc", _
                "Indicator", "", "", "H,L,C,V", _
                CProperty.enuLongsShorts.Both)> _
    Function ChaikinOscillator() As Single()
        Dim sErrPosition As String = String.Empty
        Try
            ' Forwards the same four series as Chaikin Money Flow, just without a period.
            Return ChaikinOscillator(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, SymbolData.ArrVolume)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrPosition)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrPosition, False)
        End Try
    End Function

    <COTLanguageFunctions(), _
    CProperty("CHOSC", _
                "OTIndi2008.CChaikinOsc", _
                "Indicator", "", "", "H,L,C,V", _
                CProperty.enuLongsShorts.Both)> _
    Function ChaikinOscillator(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal afVolume() As Single) As Single()
        Dim sErrPosition As String = String.Empty
        Try
            Dim afDataOut() As Single

            ' The range arguments are 0 and afHigh.Length, followed directly by the four series
            ' and the output array.
            If moIndicators.indChaikinOsc(0, afHigh.Length, afHigh, afLow, afClose, afVolume, afDataOut) = True Then
                Call CleanData(afDataOut)
            Else
                Call _SetVBAFailure(True)
                ReDim afDataOut(afHigh.Length - 1)
            End If

            Return afDataOut
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrPosition)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrPosition, False)
        End Try
    End Function
#End Region

#Region "Chaikin Volatility"
    ''' <summary>
    ''' Uses only highs and lows, as the "H,L" column list states.
    ''' </summary>
    <COTLanguageFunctions(), _
    CProperty("CHVTY", _
                "OTIndi2008.CChaikinVolatility", _
                "Indicator", "", "", "H,L", _
                CProperty.enuLongsShorts.Both)> _
    Function ChaikinVolatility(ByVal nPeriods As Integer) As Single()
        Dim sErrPosition As String = String.Empty
        Try
            ' Passes ArrHigh and ArrLow plus the period to the array overload.
            Return ChaikinVolatility(SymbolData.ArrHigh, SymbolData.ArrLow, nPeriods)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrPosition)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrPosition, False)
        End Try
    End Function

    <COTLanguageFunctions(), _
    CProperty("CHVTY", _
                "OTIndi2008.CChaikinVolatility", _
                "Indicator", "", "", "H,L", _
                CProperty.enuLongsShorts.Both)> _
    Function ChaikinVolatility(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal nPeriods As Integer) As Single()
        Dim sErrPosition As String = String.Empty
        Try
            Dim afDataOut() As Single

            ' The period follows the two price arrays here, before the output array.
            If moIndicators.indChaikinVolatility(0, afHigh.Length, afHigh, afLow, nPeriods, afDataOut) = True Then
                Call CleanData(afDataOut)
            Else
                Call _SetVBAFailure(True)
                ReDim afDataOut(afHigh.Length - 1)
            End If

            Return afDataOut
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrPosition)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrPosition, False)
        End Try
    End Function
#End Region

#Region "Chande Momentum Oscillator"
    ''' <summary>
    ''' Single-series indicator over closes, like the Bollinger wrappers.
    ''' </summary>
    <COTLanguageFunctions(), _
    CProperty("CMO", _
                "OTIndi2008.CChandeMomentum", _
                "Indicator", "", "", "C", _
                CProperty.enuLongsShorts.Both)> _
    Function ChandeMomentumOscillator(ByVal nPeriods As Integer) As Single()
        Dim sErrPosition As String = String.Empty
        Try
            ' Passes ArrClose and the period to the array overload.
            Return ChandeMomentumOscillator(SymbolData.ArrClose, nPeriods)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrPosition)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrPosition, False)
        End Try
    End Function

    <COTLanguageFunctions(), _
    CProperty("CMO", _
                "OTIndi2008.CChandeMomentum", _
                "Indicator", "", "", "C", _
                CProperty.enuLongsShorts.Both)> _
    Function ChandeMomentumOscillator(ByVal afData() As Single, ByVal nPeriods As Integer) As Single()
        Dim sErrPosition As String = String.Empty
        Try
            Dim afDataOut() As Single

            ' The period precedes the data array in this library call, as with Chaikin Money Flow.
            If moIndicators.indChandeMomentumOscillator(0, afData.Length - 1, nPeriods, afData, afDataOut) = True Then
                Call CleanData(afDataOut)
            Else
                Call _SetVBAFailure(True)
                ' The zero-filled fallback is sized from the full afData length, so 50 inputs give
                ' 50 zeros.
                ReDim afDataOut(afData.Length - 1)
            End If

            Return afDataOut
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrPosition)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrPosition, False)
        End Try
    End Function
#End Region

#Region "Choppiness Index"
    ''' <summary>
    ''' The "H,L,C" column list matches the three series forwarded below.
    ''' </summary>
    <COTLanguageFunctions(), _
    CProperty("CHP", _
                "OTIndi2008.CChoppiness", _
                "Indicator", "", "", "H,L,C", _
                CProperty.enuLongsShorts.Both)> _
    Function Choppiness(ByVal nPeriods As Integer) As Single()
        Dim sErrPosition As String = String.Empty
        Try
            ' High, low and close are forwarded in that order, followed by the period.
            Return Choppiness(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, nPeriods)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrPosition)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrPosition, False)
        End Try
    End Function

    <COTLanguageFunctions(), _
    CProperty("CHP", _
                "OTIndi2008.CChoppiness", _
                "Indicator", "", "", "H,L,C", _
                CProperty.enuLongsShorts.Both)> _
    Function Choppiness(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal nPeriods As Integer) As Single()
        Dim sErrPosition As String = String.Empty
        Try
            Dim afDataOut() As Single

            ' The count comes from afHigh; the low and close arrays are passed alongside without a
            ' length check in this function.
            If moIndicators.indChoppiness(0, afHigh.Length, afHigh, afLow, afClose, nPeriods, afDataOut) = True Then
                Call CleanData(afDataOut)
            Else
                Call _SetVBAFailure(True)
                ReDim afDataOut(afHigh.Length - 1)
            End If

            Return afDataOut
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrPosition)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrPosition, False)
        End Try
    End Function
#End Region

#Region "Commodity Channel Index"
    ''' <summary>
    ''' Uses the same three series as Choppiness, in the same order.
    ''' </summary>
    <COTLanguageFunctions(), _
    CProperty("CCI", _
                "OTIndi2008.CCCI", _
                "Indicator", "", "", "H,L,C", _
                CProperty.enuLongsShorts.Both)> _
    Function CommodityChannelIndex(ByVal nPeriods As Integer) As Single()
        Dim sErrPosition As String = String.Empty
        Try
            ' Forwards ArrHigh, ArrLow and ArrClose with the period.
            Return CommodityChannelIndex(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, nPeriods)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrPosition)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrPosition, False)
        End Try
    End Function

    <COTLanguageFunctions(), _
    CProperty("CCI", _
                "OTIndi2008.CCCI", _
                "Indicator", "", "", "H,L,C", _
                CProperty.enuLongsShorts.Both)> _
    Function CommodityChannelIndex(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal nPeriods As Integer) As Single()
        Dim sErrPosition As String = String.Empty
        Try
            Dim afDataOut() As Single

            ' The period follows the three price arrays in this library call.
            If moIndicators.indCCI(0, afHigh.Length, afHigh, afLow, afClose, nPeriods, afDataOut) = True Then
                Call CleanData(afDataOut)
            Else
                Call _SetVBAFailure(True)
                ReDim afDataOut(afHigh.Length - 1)
            End If

            Return afDataOut
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrPosition)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrPosition, False)
        End Try
    End Function

#End Region

#Region "Commodity Selection Index"
    ''' <summary>
    ''' Besides the period, takes a commission value that is passed unchanged to the library.
    ''' </summary>
    <COTLanguageFunctions(), _
    CProperty("CSI", _
                "OTIndi2008.CCommoditySelectionIndex", _
                "Indicator", "", "", "H,L,C", _
                CProperty.enuLongsShorts.Both)> _
    Function CommoditySelectionIndex(ByVal nPeriods As Integer, ByVal fCommission As Single) As Single()
        Dim sErrPosition As String = String.Empty
        Try
            ' Forwards the three price series, the period and the commission to the array
            ' overload.
            Return CommoditySelectionIndex(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, nPeriods, fCommission)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrPosition)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrPosition, False)
        End Try
    End Function

    <COTLanguageFunctions(), _
    CProperty("CSI", _
                "OTIndi2008.CCommoditySelectionIndex", _
                "Indicator", "", "", "H,L,C", _
                CProperty.enuLongsShorts.Both)> _
    Function CommoditySelectionIndex(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal nPeriods As Integer, ByVal fCommission As Single) As Single()
        Dim sErrPosition As String = String.Empty
        Try
            Dim afDataOut() As Single
            ' SymbolData is viewed through IOTDP to obtain the symbol object; the futures check
            ' below still reads SymbolData directly.
            Dim oDP As IOTDP = SymbolData

            ' Fetched before the inner Try, so the Finally disposes it on every path that follows,
            ' including the non-futures branch and an exception from the library.
            Dim oSymbol As INSSymbol = oDP.GetSymbolObject()
            Try
            ' Only futures get a real calculation; the call passes the contract's Margin and
            ' PriceFactor read from oSymbol alongside the period and commission.
            If SymbolData.SymbolType = enuSymbolType.Futures Then
                ' Margin and PriceFactor sit between the price arrays and the period in this
                ' library call.
                If moIndicators.indCommoditySelectionIndex(0, afHigh.Length, afHigh, afLow, afClose, oSymbol.Margin, oSymbol.PriceFactor, nPeriods, fCommission, afDataOut) = True Then
                   Call CleanData(afDataOut)
                Else
                    Call _SetVBAFailure(True)
                    ReDim afDataOut(afHigh.Length - 1)
                End If
            Else
                ' Any non-futures symbol is handled like a library failure: the script is flagged
                ' and receives zeros, one per element of afHigh.
                Call _SetVBAFailure(True)
                ReDim afDataOut(afHigh.Length - 1)
            End If
            Finally
                ' The Finally runs before the outer Catch filter's handler logs anything, so the
                ' symbol is released even when the function ends up returning Nothing.
                oSymbol.Dispose()
            End Try

            ' Whichever branch ran, the array returned here has either library output or
            ' afHigh.Length zeros.
            Return afDataOut
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrPosition)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrPosition, False)
        End Try
    End Function

#End Region

#Region "Detrended Price Oscillator"
    ''' <summary>
    ''' Closes-only indicator with a single period setting, tagged Both.
    ''' </summary>
    <COTLanguageFunctions(), _
    CProperty("DPO", _
                "OTIndi2008.CDetrendedPriceOscillator", _
                "Indicator", "", "", "C", _
                CProperty.enuLongsShorts.Both)> _
    Function DetrendedPriceOscillator(ByVal nPeriods As Integer) As Single()
        Dim sErrPosition As String = String.Empty
        Try
            ' Forwards ArrClose and the period to the array overload, following the same pattern
            ' as the other single-series indicators.
            Return DetrendedPriceOscillator(SymbolData.ArrClose, nPeriods)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrPosition)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrPosition, False)
        End Try
    End Function
#End Region

End Module
