' Exposes math functions to the scripting language as thin wrappers around the native indicator
' routines reached through moIndicators, plus three functions served by plugins. Each array
' wrapper passes the whole input range, from index 0 to the last element, to the matching ind
' routine, which fills OutData. On success CleanData is applied to the result; on failure the VBA
' failure flag is raised and a zero-filled array as long as the input is returned instead.
' Overloads without a data argument read closing prices from _modMain.SymbolData and forward to
' the array overload of the same name. Exceptions accepted by FilterNativeException are logged,
' and the function then returns Nothing.
Imports AlbeTix
Imports OTIndicators2008
Imports System.Runtime.InteropServices

Imports Editor

Partial Public Module _modIndicators

#Region "INTERNAL INDICATOR LIBRARY OBJECT"

'Define the "Internal Indicator" object

#End Region

#Region "LANGUAGE FUNCTIONS"

''' <summary>
''' Registered as COSH in the Math category; the flow of this function is shared by every
''' single-array wrapper below.
''' </summary>
<CProperty("COSH", "", "Math", "", "", "", CProperty.enuLongsShorts.All)> <COTLanguageFunctions()> Public Function CoSineH(ByVal afData As Single()) As Single()
    'Dimension variables
    Dim ErrSource As String = String.Empty

    ' The Catch filter runs FilterNativeException before the stack unwinds, so an exception it
    ' rejects propagates to the caller unlogged. An exception it accepts is logged, and because
    ' CoSineH is never assigned on that path the caller receives Nothing.
    Try
        ' OutData starts as Nothing and only gets storage from the native routine or from the
        ' ReDim in the failure branch.
        Dim OutData() As Single
        'Process data
        If moIndicators.indCoSineH(0, afData.Length - 1, afData, OutData) Then
            ' Applied only after a successful native call, so the zero-filled fallback never
            ' passes through CleanData.
            Call CleanData(OutData)
        Else
            ' The failure is recorded through _SetVBAFailure instead of being thrown, so the
            ' caller still gets an array of matching length.
            Call _SetVBAFailure(True)
            ' The upper bound is afData.Length - 1, giving one zero per input element: a 5-element
            ' input yields indices 0..4, all 0. An empty input gives an upper bound of -1 and so a
            ' zero-length array. A Nothing input throws on .Length before the native call and goes
            ' to the filter.
            ReDim OutData(afData.Length - 1)
        End If

        'Return function value
        CoSineH = OutData
    Catch Ex As Exception When FilterNativeException(IntPtr.Zero, ErrSource)
        ' Inside a Catch block the VB runtime fills Err from the caught exception, so Err.Number
        ' and Err.Description describe Ex. Whatever ErrSource holds is appended after the managed
        ' stack trace.
        LogError(Ex, Err.Number, Err.Description, (Ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + ErrSource), False)
    End Try
End Function

''' <summary>
''' Parameterless CUMSUM uses the current symbol's closing prices and delegates to the array
''' overload, which does the native call and the failure handling.
''' </summary>
<CProperty("CUMSUM", "", "Math", "", "", "", CProperty.enuLongsShorts.All)> <COTLanguageFunctions()> Public Function CumulativeSum() As Single()
    'Dimension variables
    Dim ErrSource As String = String.Empty

    ' An exception rejected by the array overload's filter reaches this handler and is filtered
    ' again, as does any exception raised while reading ArrClose.
    Try
        'Return function value
        CumulativeSum = CumulativeSum(_modMain.SymbolData.ArrClose())
    Catch Ex As Exception When FilterNativeException(IntPtr.Zero, ErrSource)
        LogError(Ex, Err.Number, Err.Description, (Ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + ErrSource), False)
    End Try
End Function
''' <summary>
''' Carries the same CUMSUM attribute as the parameterless overload, so both forms are listed under
''' one language name.
''' </summary>
<CProperty("CUMSUM", "", "Math", "", "", "", CProperty.enuLongsShorts.All)> <COTLanguageFunctions()> Public Function CumulativeSum(ByVal afData As Single()) As Single()
    'Dimension variables
    Dim ErrSource As String = String.Empty

    Try
        Dim OutData() As Single
        'Process data
        If moIndicators.indCumulativeSum(0, afData.Length - 1, afData, OutData) Then
            ' Cleanup runs on the running-total output only when indCumulativeSum reported
            ' success.
            Call CleanData(OutData)
        Else
            Call _SetVBAFailure(True)
            ' The fallback keeps the output aligned element for element with afData even though no
            ' running total was produced.
            ReDim OutData(afData.Length - 1)
        End If

        'Return function value
        CumulativeSum = OutData
    Catch Ex As Exception When FilterNativeException(IntPtr.Zero, ErrSource)
        LogError(Ex, Err.Number, Err.Description, (Ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + ErrSource), False)
    End Try
End Function

''' <summary>
''' Same flow as CoSineH, calling indExponential over indices 0 to afData.Length - 1.
''' </summary>
<CProperty("EXP", "", "Math", "", "", "", CProperty.enuLongsShorts.All)> <COTLanguageFunctions()> Public Function Exponential(ByVal afData As Single()) As Single()
    'Dimension variables
    Dim ErrSource As String = String.Empty

    Try
        Dim OutData() As Single
        'Process data
        If moIndicators.indExponential(0, afData.Length - 1, afData, OutData) Then
            Call CleanData(OutData)
        Else
            Call _SetVBAFailure(True)
            ' On failure a zero-filled array is returned.
            ReDim OutData(afData.Length - 1)
        End If

        'Return function value
        Exponential = OutData
    Catch Ex As Exception When FilterNativeException(IntPtr.Zero, ErrSource)
        LogError(Ex, Err.Number, Err.Description, (Ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + ErrSource), False)
    End Try
End Function

''' <summary>
''' FRAC wrapper: the data goes through indFracPortion with the same start and end indices as the
''' other wrappers.
''' </summary>
<CProperty("FRAC", "", "Math", "", "", "", CProperty.enuLongsShorts.All)> <COTLanguageFunctions()> Public Function Fraction(ByVal afData As Single()) As Single()
    'Dimension variables
    Dim ErrSource As String = String.Empty

    Try
        Dim OutData() As Single
        'Process data
        If moIndicators.indFracPortion(0, afData.Length - 1, afData, OutData) Then
            Call CleanData(OutData)
        Else
            Call _SetVBAFailure(True)
            ' The fallback length follows afData, so failure on a 3-element input returns three
            ' zeros.
            ReDim OutData(afData.Length - 1)
        End If

        'Return function value
        Fraction = OutData
    Catch Ex As Exception When FilterNativeException(IntPtr.Zero, ErrSource)
        LogError(Ex, Err.Number, Err.Description, (Ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + ErrSource), False)
    End Try
End Function

''' <summary>
''' Returns Int32 rather than Single. Unlike the other wrappers its success branch is empty, so
''' CleanData is never applied to the integer result.
''' </summary>
<CProperty("INT", "", "Math", "", "", "", CProperty.enuLongsShorts.All)> <COTLanguageFunctions()> Public Function GetInt(ByVal afData As Single()) As Int32()
    'Dimension variables
    Dim ErrSource As String = String.Empty

    Try
        ' Declared Int32, so the failure fallback below is an array of integer zeros.
        Dim OutData() As Int32
        'Process data
        If moIndicators.indInteger(0, afData.Length - 1, afData, OutData) Then
        Else
            Call _SetVBAFailure(True)
            ReDim OutData(afData.Length - 1)
        End If

        'Return function value
        GetInt = OutData
    Catch Ex As Exception When FilterNativeException(IntPtr.Zero, ErrSource)
        LogError(Ex, Err.Number, Err.Description, (Ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + ErrSource), False)
    End Try
End Function

''' <summary>
''' LOG wrapper over indLog, using the same full-range call and fallback.
''' </summary>
<CProperty("LOG", "", "Math", "", "", "", CProperty.enuLongsShorts.All)> <COTLanguageFunctions()> Public Function Logarithm(ByVal afData As Single()) As Single()
    'Dimension variables
    Dim ErrSource As String = String.Empty

    Try
        Dim OutData() As Single
        'Process data
        If moIndicators.indLog(0, afData.Length - 1, afData, OutData) Then
            Call CleanData(OutData)
        Else
            Call _SetVBAFailure(True)
            ' Input the native routine refuses is reported through the failure flag plus zeros,
            ' not through an exception.
            ReDim OutData(afData.Length - 1)
        End If

        'Return function value
        Logarithm = OutData
    Catch Ex As Exception When FilterNativeException(IntPtr.Zero, ErrSource)
        LogError(Ex, Err.Number, Err.Description, (Ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + ErrSource), False)
    End Try
End Function

''' <summary>
''' LOG10 wrapper over indLog10; its flow is the same as Logarithm.
''' </summary>
<CProperty("LOG10", "", "Math", "", "", "", CProperty.enuLongsShorts.All)> <COTLanguageFunctions()> Public Function Logarithm10(ByVal afData As Single()) As Single()
    'Dimension variables
    Dim ErrSource As String = String.Empty

    Try
        Dim OutData() As Single
        'Process data
        If moIndicators.indLog10(0, afData.Length - 1, afData, OutData) Then
            Call CleanData(OutData)
        Else
            Call _SetVBAFailure(True)
            ' Zero fallback sized from afData.
            ReDim OutData(afData.Length - 1)
        End If

        'Return function value
        Logarithm10 = OutData
    Catch Ex As Exception When FilterNativeException(IntPtr.Zero, ErrSource)
        LogError(Ex, Err.Number, Err.Description, (Ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + ErrSource), False)
    End Try
End Function

''' <summary>
''' Parameterless-data MID: nPeriods is passed through unchanged, with closing prices as the series.
''' </summary>
<CProperty("MID", "", "Math", "", "", "", CProperty.enuLongsShorts.All)> <COTLanguageFunctions()> Public Function MidPoint(ByVal nPeriods As Int32) As Single()
    'Dimension variables
    Dim ErrSource As String = String.Empty

    Try
        'Return function value
        MidPoint = MidPoint(_modMain.SymbolData.ArrClose(), nPeriods)
    Catch Ex As Exception When FilterNativeException(IntPtr.Zero, ErrSource)
        LogError(Ex, Err.Number, Err.Description, (Ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + ErrSource), False)
    End Try
End Function
''' <summary>
''' The wrapper does no check of nPeriods against afData.Length. If indMidPoint returns False for
''' the given period, the caller gets the flag and the zero fallback.
''' </summary>
<CProperty("MID", "", "Math", "", "", "", CProperty.enuLongsShorts.All)> <COTLanguageFunctions()> Public Function MidPoint(ByVal afData As Single(), ByVal nPeriods As Int32) As Single()
    'Dimension variables
    Dim ErrSource As String = String.Empty

    Try
        Dim OutData() As Single
        'Process data
        If moIndicators.indMidPoint(0, afData.Length - 1, nPeriods, afData, OutData) Then
            Call CleanData(OutData)
        Else
            Call _SetVBAFailure(True)
            ReDim OutData(afData.Length - 1)
        End If

        'Return function value
        MidPoint = OutData
    Catch Ex As Exception When FilterNativeException(IntPtr.Zero, ErrSource)
        LogError(Ex, Err.Number, Err.Description, (Ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + ErrSource), False)
    End Try
End Function

''' <summary>
''' Takes two series. Both the end index passed to indRemainder and the fallback length come from
''' afData1 alone; afData2 is handed over as given.
''' </summary>
<CProperty("MOD", "", "Math", "", "", "", CProperty.enuLongsShorts.All)> <COTLanguageFunctions()> Public Function Remainder(ByVal afData1 As Single(), ByVal afData2 As Single()) As Single()
    'Dimension variables
    Dim ErrSource As String = String.Empty

    Try
        Dim OutData() As Single
        'Process data
        If moIndicators.indRemainder(0, afData1.Length - 1, afData1, afData2, OutData) Then
            Call CleanData(OutData)
        Else
            Call _SetVBAFailure(True)
            ' With a 4-element afData1 the fallback has 4 zeros whatever the length of afData2.
            ReDim OutData(afData1.Length - 1)
        End If

        'Return function value
        Remainder = OutData
    Catch Ex As Exception When FilterNativeException(IntPtr.Zero, ErrSource)
        LogError(Ex, Err.Number, Err.Description, (Ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + ErrSource), False)
    End Try
End Function

''' <summary>
''' Applies MODE to closing prices, forwarding both nPeriods and nType untouched.
''' </summary>
<CProperty("MODE", "", "Math", "", "", "", CProperty.enuLongsShorts.All)> <COTLanguageFunctions()> Public Function Mode(ByVal nPeriods As Integer, ByVal nType As Integer) As Single()
    'Dimension variables
    Dim ErrSource As String = String.Empty

    Try
        'Return function value
        Mode = Mode(_modMain.SymbolData.ArrClose(), nPeriods, nType)
    Catch Ex As Exception When FilterNativeException(IntPtr.Zero, ErrSource)
        LogError(Ex, Err.Number, Err.Description, (Ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + ErrSource), False)
    End Try
End Function
''' <summary>
''' Array form of MODE. nType and nPeriods go to indMode ahead of the data, and neither is validated
''' in this wrapper.
''' </summary>
<CProperty("MODE", "", "Math", "", "", "", CProperty.enuLongsShorts.All)> <COTLanguageFunctions()> Public Function Mode(ByVal afData As Single(), ByVal nPeriods As Integer, ByVal nType As Integer) As Single()
    'Dimension variables
    Dim ErrSource As String = String.Empty

    Try
        Dim OutData() As Single
        'Process data
        If moIndicators.indMode(0, afData.Length - 1, nPeriods, nType, afData, OutData) Then
            Call CleanData(OutData)
        Else
            Call _SetVBAFailure(True)
            ' Zero fallback sized from afData.
            ReDim OutData(afData.Length - 1)
        End If

        'Return function value
        Mode = OutData
    Catch Ex As Exception When FilterNativeException(IntPtr.Zero, ErrSource)
        LogError(Ex, Err.Number, Err.Description, (Ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + ErrSource), False)
    End Try
End Function

''' <summary>
''' POWER: the exponent is a Double while the data and the result stay Single. The exponent is
''' passed to indRaiseToPower before the input array.
''' </summary>
<CProperty("POWER", "", "Math", "", "", "", CProperty.enuLongsShorts.All)> <COTLanguageFunctions()> Public Function Power(ByVal afData As Single(), ByVal dblExponent As Double) As Single()
    'Dimension variables
    Dim ErrSource As String = String.Empty

    Try
        Dim OutData() As Single
        'Process data
        If moIndicators.indRaiseToPower(0, afData.Length - 1, dblExponent, afData, OutData) Then
            Call CleanData(OutData)
        Else
            Call _SetVBAFailure(True)
            ' Failure yields zeros rather than afData unchanged.
            ReDim OutData(afData.Length - 1)
        End If

        'Return function value
        Power = OutData
    Catch Ex As Exception When FilterNativeException(IntPtr.Zero, ErrSource)
        LogError(Ex, Err.Number, Err.Description, (Ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + ErrSource), False)
    End Try
End Function


''' <summary>
''' ROUND wrapper over indRoundTheArray; the result is Single, unlike GetInt's Int32 output.
''' </summary>
<CProperty("ROUND", "", "Math", "", "", "", CProperty.enuLongsShorts.All)> <COTLanguageFunctions()> Public Function Round(ByVal afData As Single()) As Single()
    'Dimension variables
    Dim ErrSource As String = String.Empty

    Try
        Dim OutData() As Single
        'Process data
        If moIndicators.indRoundTheArray(0, afData.Length - 1, afData, OutData) Then
            Call CleanData(OutData)
        Else
            Call _SetVBAFailure(True)
            ' Zero fallback sized from afData.
            ReDim OutData(afData.Length - 1)
        End If

        'Return function value
        Round = OutData
    Catch Ex As Exception When FilterNativeException(IntPtr.Zero, ErrSource)
        LogError(Ex, Err.Number, Err.Description, (Ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + ErrSource), False)
    End Try
End Function

''' <summary>
''' SIN wrapper over indSine over the full index range.
''' </summary>
<CProperty("SIN", "", "Math", "", "", "", CProperty.enuLongsShorts.All)> <COTLanguageFunctions()> Public Function Sine(ByVal afData As Single()) As Single()
    'Dimension variables
    Dim ErrSource As String = String.Empty

    Try
        Dim OutData() As Single
        'Process data
        If moIndicators.indSine(0, afData.Length - 1, afData, OutData) Then
            Call CleanData(OutData)
        Else
            Call _SetVBAFailure(True)
            ' Zero fallback sized from afData.
            ReDim OutData(afData.Length - 1)
        End If

        'Return function value
        Sine = OutData
    Catch Ex As Exception When FilterNativeException(IntPtr.Zero, ErrSource)
        LogError(Ex, Err.Number, Err.Description, (Ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + ErrSource), False)
    End Try
End Function

''' <summary>
''' SINH wrapper over indSineH.
''' </summary>
<CProperty("SINH", "", "Math", "", "", "", CProperty.enuLongsShorts.All)> <COTLanguageFunctions()> Public Function SineH(ByVal afData As Single()) As Single()
    'Dimension variables
    Dim ErrSource As String = String.Empty

    Try
        Dim OutData() As Single
        'Process data
        If moIndicators.indSineH(0, afData.Length - 1, afData, OutData) Then
            Call CleanData(OutData)
        Else
            Call _SetVBAFailure(True)
            ' Zero fallback sized from afData.
            ReDim OutData(afData.Length - 1)
        End If

        'Return function value
        SineH = OutData
    Catch Ex As Exception When FilterNativeException(IntPtr.Zero, ErrSource)
        LogError(Ex, Err.Number, Err.Description, (Ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + ErrSource), False)
    End Try
End Function

''' <summary>
''' SQRT wrapper over indSquareRoot. Whether the native routine accepts a given input is signalled
''' only by its Boolean return.
''' </summary>
<CProperty("SQRT", "", "Math", "", "", "", CProperty.enuLongsShorts.All)> <COTLanguageFunctions()> Public Function SquareRoot(ByVal afData As Single()) As Single()
    'Dimension variables
    Dim ErrSource As String = String.Empty

    Try
        Dim OutData() As Single
        'Process data
        If moIndicators.indSquareRoot(0, afData.Length - 1, afData, OutData) Then
            Call CleanData(OutData)
        Else
            Call _SetVBAFailure(True)
            ' Zero fallback on a False return from indSquareRoot.
            ReDim OutData(afData.Length - 1)
        End If

        'Return function value
        SquareRoot = OutData
    Catch Ex As Exception When FilterNativeException(IntPtr.Zero, ErrSource)
        LogError(Ex, Err.Number, Err.Description, (Ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + ErrSource), False)
    End Try
End Function

''' <summary>
''' SUM over closing prices for nPeriods, delegating to the array overload.
''' </summary>
<CProperty("SUM", "", "Math", "", "", "", CProperty.enuLongsShorts.All)> <COTLanguageFunctions()> Public Function Summation(ByVal nPeriods As Integer) As Single()
    'Dimension variables
    Dim ErrSource As String = String.Empty

    Try
        'Return function value
        Summation = Summation(_modMain.SymbolData.ArrClose(), nPeriods)
    Catch Ex As Exception When FilterNativeException(IntPtr.Zero, ErrSource)
        LogError(Ex, Err.Number, Err.Description, (Ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + ErrSource), False)
    End Try
End Function
''' <summary>
''' Array form of SUM. nPeriods is passed to indSummation between the end index and the data.
''' </summary>
<CProperty("SUM", "", "Math", "", "", "", CProperty.enuLongsShorts.All)> <COTLanguageFunctions()> Public Function Summation(ByVal afData As Single(), ByVal nPeriods As Integer) As Single()
    'Dimension variables
    Dim ErrSource As String = String.Empty

    Try
        Dim OutData() As Single
        'Process data
        If moIndicators.indSummation(0, afData.Length - 1, nPeriods, afData, OutData) Then
            Call CleanData(OutData)
        Else
            Call _SetVBAFailure(True)
            ' Zero fallback sized from afData.
            ReDim OutData(afData.Length - 1)
        End If

        'Return function value
        Summation = OutData
    Catch Ex As Exception When FilterNativeException(IntPtr.Zero, ErrSource)
        LogError(Ex, Err.Number, Err.Description, (Ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + ErrSource), False)
    End Try
End Function

''' <summary>
''' TAN wrapper over indTan.
''' </summary>
<CProperty("TAN", "", "Math", "", "", "", CProperty.enuLongsShorts.All)> <COTLanguageFunctions()> Public Function Tangent(ByVal afData As Single()) As Single()
    'Dimension variables
    Dim ErrSource As String = String.Empty

    Try
        Dim OutData() As Single
        'Process data
        If moIndicators.indTan(0, afData.Length - 1, afData, OutData) Then
            Call CleanData(OutData)
        Else
            Call _SetVBAFailure(True)
            ' Zero fallback sized from afData.
            ReDim OutData(afData.Length - 1)
        End If

        'Return function value
        Tangent = OutData
    Catch Ex As Exception When FilterNativeException(IntPtr.Zero, ErrSource)
        LogError(Ex, Err.Number, Err.Description, (Ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + ErrSource), False)
    End Try
End Function

''' <summary>
''' TANH wrapper over indTanH.
''' </summary>
<CProperty("TANH", "", "Math", "", "", "", CProperty.enuLongsShorts.All)> <COTLanguageFunctions()> Public Function Tangenth(ByVal afData As Single()) As Single()
    'Dimension variables
    Dim ErrSource As String = String.Empty

    Try
        Dim OutData() As Single
        'Process data
        If moIndicators.indTanH(0, afData.Length - 1, afData, OutData) Then
            Call CleanData(OutData)
        Else
            Call _SetVBAFailure(True)
            ' Zero fallback sized from afData.
            ReDim OutData(afData.Length - 1)
        End If

        'Return function value
        Tangenth = OutData
    Catch Ex As Exception When FilterNativeException(IntPtr.Zero, ErrSource)
        LogError(Ex, Err.Number, Err.Description, (Ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + ErrSource), False)
    End Try
End Function

''' <summary>
''' Listed in the Plugins category, with the class name OTTrendBreak2008.CTBIndicator in the second
''' CProperty argument. The values come from PluginData under the name "TB Indicator" and get no
''' CleanData or fallback array here.
''' </summary>
<CProperty("TB", "OTTrendBreak2008.CTBIndicator", "Plugins", "", "", "", CProperty.enuLongsShorts.All)> <COTLanguageFunctions()> Public Function TrendBreak(ByVal nPeriod As Integer) As Single()
    'Dimension variables
    Dim ErrSource As String = String.Empty

    Try
        'Return function value
        TrendBreak = PluginData("TB Indicator", True, New Single() {nPeriod})
    Catch Ex As Exception When FilterNativeException(IntPtr.Zero, ErrSource)
        ' A plugin failure that throws is logged here, and the function then returns Nothing.
        LogError(Ex, Err.Number, Err.Description, (Ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + ErrSource), False)
    End Try
End Function

''' <summary>
''' Plugins category, with the class name TradabilityIndex2008.CPriceRetracement, read through
''' PluginData under "Price Retracement".
''' </summary>
<CProperty("PRT", "TradabilityIndex2008.CPriceRetracement", "Plugins", "", "", "", CProperty.enuLongsShorts.All)> <COTLanguageFunctions()> Public Function PriceRetracement(ByVal nPoint As Integer, ByVal nPriceType As Integer) As Single()
    'Dimension variables
    Dim ErrSource As String = String.Empty

    Try
        'Return function value
        PriceRetracement = PluginData("Price Retracement", True, New Single() {nPoint, nPriceType})
    Catch Ex As Exception When FilterNativeException(IntPtr.Zero, ErrSource)
        LogError(Ex, Err.Number, Err.Description, (Ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + ErrSource), False)
    End Try
End Function

''' <summary>
''' Plugins category, with the class name TradabilityIndex2008.CRetracement, read through PluginData
''' under "Retracement".
''' </summary>
<CProperty("RET", "TradabilityIndex2008.CRetracement", "Plugins", "", "", "", CProperty.enuLongsShorts.All)> <COTLanguageFunctions()> Public Function Retracement(ByVal nTerm As Integer, ByVal nPoint As Integer) As Single()
    'Dimension variables
    Dim ErrSource As String = String.Empty

    Try
        'Return function value
        Retracement = PluginData("Retracement", True, New Single() {nTerm, nPoint})
    Catch Ex As Exception When FilterNativeException(IntPtr.Zero, ErrSource)
        ' A thrown plugin failure is logged through the shared handler, and the function returns
        ' Nothing.
        LogError(Ex, Err.Number, Err.Description, (Ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + ErrSource), False)
    End Try
End Function
#End Region

End Module
