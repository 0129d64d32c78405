Imports System.Runtime.InteropServices

Imports AlbeTix
Imports Editor

Partial Public Module _modIndicators

#Region "Member data"

#End Region

#Region "Public methods - Triple exponential average (TRIX)"

    ''' <summary>
    ''' Triple exponential average (TRIX)
    ''' </summary>
    ''' <param name="afData">CLOSE Data data array.</param>
    ''' <param name="nPeriods">Specifies the period to use in the TEMA calculations.</param>
    ''' <returns>An array of values of the same size as the input data array.</returns>
    ''' <example>
    '''  <para>
    ''' <box type="note">   <b>LANGUAGE:   Basic</b> </box> </para>
    ''' <code>
    ''' Function OnBar()
    '''  Dim v1 as Variant
    '''      v1 = TripleExponentialAverage(14)
    ''' End Function
    ''' </code>
    ''' </example>
    <CProperty("TRIX", "OTIndi2008.CTrix", "Indicator", "", "", "C", CProperty.enuLongsShorts.LongsAndShorts), _
     COTLanguageFunctions()> _
    Public Function TripleExponentialAverage(ByVal afData() As Single, ByVal nPeriods As Integer) As Single()
        ' This is handed to FilterNativeException in the Catch filter, and whatever it holds
        ' afterwards is appended to the log entry. It starts empty so the log text is never built
        ' from an unset string.
        Dim strNativeTrace As String = String.Empty
        ' This is not allocated here. On success it holds whatever indTrix left in it; on failure
        ' it is allocated below.
        Dim afOut() As Single

        ' The When filter runs before the stack unwinds, which is the point where
        ' Marshal.GetExceptionPointers still describes the failing exception. Exceptions the
        ' filter rejects are not caught here and propagate to the caller.
        Try

            ' Passing 0 and afData.Length covers the whole input array. afData.Length is evaluated
            ' before the call, so a Nothing array throws here without reaching the library.
            If (moIndicators.indTrix(0, afData.Length, afData, nPeriods, afOut) = True) Then
                ' CleanData runs only on the success path. The zero-filled fallback in the Else
                ' branch is returned untouched.
                CleanData(afOut)
            Else
                ' This flags the running script as failed but still returns an array, so a script
                ' that indexes the result by bar number still gets a value.
                _SetVBAFailure(True)
                ' The upper bound Length - 1 gives one zero per input bar; for example, 250 bars
                ' gives indices 0..249, all 0. A zero-length input gives ReDim afOut(-1), which is
                ' an empty array.
                ReDim afOut(afData.Length - 1)
            End If

            ' The return value is assigned only after both branches. An exception caught below
            ' therefore leaves it at its default, Nothing, and the failure flag is not set on that
            ' path.
            TripleExponentialAverage = afOut

        Catch oEx As Exception When modOTError.FilterNativeException(IntPtr.Zero, strNativeTrace)
            ' Err.Number and Err.Description are populated from oEx on entry to the Catch block,
            ' so they describe the same exception as oEx.
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeTrace, False)
        End Try
    End Function

#End Region

#Region "Public methods - TRIX Momentum"

    ''' <summary>
    ''' TRIX Momentum
    ''' </summary>
    ''' <param name="nPeriods">The number of periods to use.</param>
    ''' <returns>An array of values of the same size as the input data array</returns>
    ''' <example>
    ''' <box type="note">   <b>LANGUAGE:   Basic</b> </box>
    ''' <code>
    '''' The code below adds the TRIX MOMENTUM(14) indicator to the chart.
    ''' Function OnBar()
    ''' Dim v as Variant
    '''      v = TrixMomentum(14)
    '''      Call Add2ndPlotStudy(9, v, RGB(255,0,0), "TrixMom(14)")
    ''' End Function
    ''' </code>
    ''' </example>
    <COTLanguageFunctions(), CProperty("TRIX_MOM", "OTIndi2008.CTrixMomentum", "Indicator", "", "", "C", CProperty.enuLongsShorts.LongsAndShorts)> _
    Public Function TrixMomentum(ByVal nPeriods As Integer) As Single()

        Dim strNativeTrace As String = String.Empty

        Try

            ' This overload only supplies the close series. All failure handling, including
            ' _SetVBAFailure, happens inside the array overload, so this Try mainly covers reading
            ' SymbolData.ArrClose.
            TrixMomentum = TrixMomentum(SymbolData.ArrClose, nPeriods)

        Catch oEx As Exception When modOTError.FilterNativeException(IntPtr.Zero, strNativeTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeTrace, False)
        End Try
    End Function


    ''' <summary>
    ''' TRIX Momentum
    ''' </summary>
    ''' <param name="afData">Specify an array of values.</param>
    ''' <param name="nPeriods">Specifies the period to use in the momentum calculation.</param>
    ''' <returns>Returns an array of values of the same size as the input data array.</returns>
    ''' <example>
    ''' <box type="note">   <b>LANGUAGE:   Basic</b> </box>
    ''' <code>
    ''' ' The code below displays the result of the TRIX MOMENTUM for the last bar in the Debug window (VB) and in the second plot (ODL).
    ''' Function OnBar()
    '''     Dim v As Variant
    '''     Dim afData() As Single
    '''          ArrayResize(afData, NumBars)
    '''          afData = c()
    '''          v = TrixMomentum(afData,14)
    '''          Call Add2ndPlotStudy(9, v, RGB(255,0,0), "TrixMomentum(14)")
    '''     End Function
    ''' </code>
    ''' </example>
    <CProperty("TRIX_MOM", "OTIndi2008.CTrixMomentum", "Indicator", "", "", "C", CProperty.enuLongsShorts.LongsAndShorts), _
   COTLanguageFunctions()> _
    Public Function TrixMomentum(ByVal afData() As Single, ByVal nPeriods As Integer) As Single()

        Dim strNativeTrace As String = String.Empty
        ' This follows the same pattern as TripleExponentialAverage: it stays unallocated until
        ' the library call or the fallback ReDim sets it.
        Dim afOut() As Single

        Try

            ' The whole array is passed from index 0, the result comes back through afOut, and the
            ' Boolean decides between the cleaned result and the zero fallback.
            If (moIndicators.indTrixMomentum(0, afData.Length, afData, nPeriods, afOut) = True) Then
                CleanData(afOut)
            Else
                _SetVBAFailure(True)
                ' The fallback length follows afData, which keeps the size promised in the returns
                ' tag even when the calculation fails.
                ReDim afOut(afData.Length - 1)
            End If

            TrixMomentum = afOut

        Catch oEx As Exception When modOTError.FilterNativeException(IntPtr.Zero, strNativeTrace)
            ' Only exceptions accepted by FilterNativeException reach this line; the function then
            ' returns Nothing rather than a zero array.
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeTrace, False)
        End Try
    End Function

#End Region

#Region "Public methods - Typical Price"

    ''' <summary>
    ''' Typical Price
    ''' </summary>
    ''' <returns>An array of values of the same size as the input data array</returns>
    ''' <example>
    ''' <box type="note">   <b>LANGUAGE:   Basic</b> </box>
    ''' <code>
    '''' The code below adds the Typical Price indicator to the chart.
    ''' Function OnBar()
    ''' Dim v As Variant
    '''     v = TypicalPrice()
    '''     Call Add2ndPlotStudy(9, v, RGB(255,0,0), "TypicalPrice")
    ''' End Function
    ''' </code>
    ''' </example>
    <COTLanguageFunctions()> _
    <CProperty("TYPICAL", "OTIndi2008.CTypicalPrice", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.LongsAndShorts)> _
    Public Function TypicalPrice() As Single()

        Dim strNativeTrace As String = String.Empty

        Try

            ' The arrays are passed in H, L, C order, the same order as the "H,L,C" field list in
            ' the CProperty attribute above.
            TypicalPrice = TypicalPrice(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose)

        Catch oEx As Exception When modOTError.FilterNativeException(IntPtr.Zero, strNativeTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeTrace, False)
        End Try

    End Function

    ''' <summary>
    ''' Typical Price
    ''' </summary>
    ''' <param name="afHigh">Specifies the High data array.</param>
    ''' <param name="afLow">Specifies the Low data array.</param>
    ''' <param name="afClose">Specifies the Close data array.</param>
    ''' <returns>An array of values of the same size as the input data array.</returns>
    ''' <example>
    ''' <box type="note">   <b>LANGUAGE:   Basic</b> </box>
    ''' <para>
    ''' The code below displays the typical price indicator value for the last bar in the Debug window (VB) and in the second plot (ODL)</para>
    ''' <code>
    ''' Function OnBar()
    ''' Dim v As Variant
    '''     Dim afHigh() As Single
    '''     Dim afLow() As Single
    '''     Dim afClose() As Single
    '''         
    '''      ' Get the data into our temp arrays.
    '''         ArrayResize(afHigh, NumBars)
    '''         afHigh = h()
    '''     ArrayResize(afLow, NumBars)
    '''         afLow = l()
    '''      ArrayResize(afClose, NumBars)
    '''         afClose = c()
    '''         
    '''     v = TypicalPrice(afHigh, afLow, afClose)
    '''         Call Add2ndPlotStudy(9, v, RGB(255,0,0), "TypicalPrice")
    ''' End Function
    ''' </code>
    ''' </example>
    <CProperty("TYPICAL", "OTIndi2008.CTypicalPrice", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.LongsAndShorts), _
   COTLanguageFunctions()> _
    Public Function TypicalPrice(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single) As Single()

        Dim strNativeTrace As String = String.Empty
        Dim afOut() As Single

        Try

            ' Only afHigh's length is passed, so afLow and afClose are expected to be at least
            ' that long. The library receives no separate length for them.
            If (moIndicators.indTypicalPrice(0, afHigh.Length, afHigh, afLow, afClose, afOut) = True) Then
                ' The cleaned array is the one the library produced, so its length is whatever
                ' indTypicalPrice gave back.
                CleanData(afOut)
            Else
                _SetVBAFailure(True)
                ' The fallback is sized from afHigh as well, so on failure the result always
                ' matches the high series.
                ReDim afOut(afHigh.Length - 1)
            End If

            TypicalPrice = afOut

        Catch oEx As Exception When modOTError.FilterNativeException(IntPtr.Zero, strNativeTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeTrace, False)
        End Try
    End Function

#End Region

#Region "Public methods - Ultimate Oscillator"

    ''' <summary>
    ''' Ultimate Oscillator
    ''' </summary>
    ''' <param name="nPeriods1">Specifies the short period to use in the Ultimate calculation.</param>
    ''' <param name="nPeriods2">Specifies the medium period to use in the Ultimate calculation.</param>
    ''' <param name="nPeriods3">Specifies the long period to use in the Ultimate calculation.</param>
    ''' <returns>An array of values of the same size as the input data array.</returns>
    ''' <example>
    ''' <box type="note">   <b>LANGUAGE:   Basic</b> </box>
    ''' <code>
    '''' The code below adds the LR Ultimate Oscillator indicator to the chart with given periods
    ''' Function OnBar()
    '''     Dim v As Variant
    '''       v = UltimateOscillator(5,7,14)
    ''' End Function
    ''' </code>
    ''' </example>
    <COTLanguageFunctions()> _
     <CProperty("ULT", "OTIndi2008.CUltimateOscillator", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.LongsAndShorts)> _
    Public Function UltimateOscillator(ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer, ByVal nPeriods3 As Integer) As Single()

        Dim strNativeTrace As String = String.Empty

        Try

            ' The three periods keep their positions as short, medium and long, as the parameter
            ' docs describe. Reordering them here would silently change which window each one
            ' drives.
            UltimateOscillator = UltimateOscillator(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, nPeriods1, nPeriods2, nPeriods3)

        Catch oEx As Exception When modOTError.FilterNativeException(IntPtr.Zero, strNativeTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Ultimate Oscillator
    ''' </summary>
    ''' <param name="afHigh">Specifies the High data array.</param>
    ''' <param name="afLow">Specifies the Low data array.</param> 
    ''' <param name="afClose">Specifies the Close data array.</param>
    ''' <param name="nPeriods1">Specifies the short period to use in the Ultimate calculation.</param>
    ''' <param name="nPeriods2">Specifies the medium period to use in the Ultimate calculation.</param>
    ''' <param name="nPeriods3">Specifies the long period to use in the Ultimate calculation.</param>
    ''' <returns>An array of values of the same size as the input data array.</returns>
    ''' <example>
    ''' <box type="note">   <b>LANGUAGE:   Basic</b> </box>
    ''' <code>
    '''' The code below adds the LR Ultimate indicator to the chart using specified periods
    ''' Function OnBar()
    '''  Dim v As Variant
    '''       Dim afHigh() As Single
    '''         Dim afLow() As Single
    '''         Dim afClose() As Single
    '''         
    '''      ' Get the data into our temp arrays.
    '''         ArrayResize(afHigh, NumBars)
    '''         afHigh = h()
    '''     ArrayResize(afLow, NumBars)
    '''         afLow = l()
    '''      ArrayResize(afClose, NumBars)
    '''         afClose = c()
    '''         
    '''     v = UltimateOscillator(afHigh, afLow, afClose, 5,7,14)
    ''' End Function
    ''' </code>
    ''' </example>
    <CProperty("ULT", "OTIndi2008.CUltimateOscillator", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.LongsAndShorts), _
  COTLanguageFunctions()> _
    Public Function UltimateOscillator(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer, ByVal nPeriods3 As Integer) As Single()

        Dim strNativeTrace As String = String.Empty
        Dim afOut() As Single

        Try

            ' The count again comes from afHigh alone. All three price arrays and the three
            ' periods go to the library in one call.
            If (moIndicators.indUltimateOscillator(0, afHigh.Length, afHigh, afLow, afClose, nPeriods1, nPeriods2, nPeriods3, afOut) = True) Then
                CleanData(afOut)
            Else
                _SetVBAFailure(True)
                ' On failure the zero array has afHigh's length, the same rule used by the other
                ' H,L,C indicators in this module.
                ReDim afOut(afHigh.Length - 1)
            End If

            UltimateOscillator = afOut

        Catch oEx As Exception When modOTError.FilterNativeException(IntPtr.Zero, strNativeTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeTrace, False)
        End Try
    End Function

#End Region

#Region "Public methods - Vertical Horizontal Filter "

    ''' <summary>
    ''' Vertical Horizontal Filter
    ''' </summary>
    ''' <param name="nPeriods">Specifies the period to use in the Vertical Horizontal Filter calculation.</param>
    ''' <returns>An array of values of the same size as the input data array.</returns>
    ''' <example>
    ''' <box type="note">   <b>LANGUAGE:   Basic</b> </box>
    ''' <code>
    '''' The code below adds Vertical Horizontal Filter indicator to the chart with the specified period
    ''' Function OnBar()
    ''' Dim v As Variant
    '''     v = VerticalHorizontalFilter(14)
    '''     Call Add2ndPlotStudy(9, v, RGB(255,0,0), "VHF(14)")
    ''' End Function
    ''' </code>
    ''' </example>
    <CProperty("VHF", "OTIndi2008.CVerticalHorizontalFilter", "Indicator", "", "", "C", CProperty.enuLongsShorts.LongsAndShorts), _
   COTLanguageFunctions()> _
    Public Function VerticalHorizontalFilter(ByVal nPeriods As Integer) As Single()

        Dim strNativeTrace As String = String.Empty

        Try

            ' This uses only the close series, matching the "C" field list on the attribute.
            VerticalHorizontalFilter = VerticalHorizontalFilter(SymbolData.ArrClose, nPeriods)

        Catch oEx As Exception When modOTError.FilterNativeException(IntPtr.Zero, strNativeTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Vertical Horizontal Filter.
    ''' </summary>
    ''' <param name="afData">Data array.</param>
    ''' <param name="nPeriods">Specifies the period to use in the Vertical Horizontal Filter calculation.</param>
    ''' <returns>An array of values of the same size as the input data array.</returns>
    ''' <example>
    ''' <box type="note">   <b>LANGUAGE:   Basic</b> </box>
    ''' <code>
    '''' The code below displays in the Debug window (VB) the Vertical Horizontal Filter value for the last bar
    ''' Function OnBar()
    ''' Dim v As Variant
    '''     Dim afData() As Single
    '''         ArrayResize(afData, NumBars)
    '''         afData = c()
    '''         
    '''     v = VerticalHorizontalFilter(afData, 14)
    '''     Call Debug( v(NumBars - 1) )
    ''' End Function
    ''' </code>
    ''' </example>
    <CProperty("VHF", "OTIndi2008.CVerticalHorizontalFilter", "Indicator", "", "", "C", CProperty.enuLongsShorts.LongsAndShorts), _
   COTLanguageFunctions()> _
    Public Function VerticalHorizontalFilter(ByVal afData() As Single, ByVal nPeriods As Integer) As Single()

        Dim strNativeTrace As String = String.Empty
        Dim afOut() As Single

        Try

            ' The whole close array is passed. nPeriods goes to the library exactly as the script
            ' supplied it.
            If (moIndicators.indVerticalHorizontalFilter(0, afData.Length, afData, nPeriods, afOut) = True) Then
                CleanData(afOut)
            Else
                _SetVBAFailure(True)
                ' The fallback length follows afData, giving one zero per bar.
                ReDim afOut(afData.Length - 1)
            End If

            VerticalHorizontalFilter = afOut

        Catch oEx As Exception When modOTError.FilterNativeException(IntPtr.Zero, strNativeTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeTrace, False)
        End Try
    End Function

#End Region

#Region "Public methods - Volatility Breakout"

    ''' <summary>
    ''' Volatility Breakout
    ''' </summary>
    ''' <param name="nPeriods1">Specify the first period to be used in the  SMA (Volatility) calculation.</param>
    ''' <param name="nPeriods2">Specify the second period to be used in the SMA (High-Low Range) calculation (See below).</param>
    ''' <returns>An array of values of the same size as the input data array.</returns>
    ''' <example>
    ''' <box type="note">   <b>LANGUAGE:   Basic</b> </box>
    ''' <code>
    '''' The code below adds the Volatility Breakout indicator to the chart.
    ''' Function OnBar()
    ''' Dim v As Variant
    '''     v = VolatilityBreakout(14, 5)
    '''     Call Add2ndPlotStudy(9, v, RGB(255,0,0), "VolatilityBreakout")
    ''' End Function
    ''' </code>
    ''' </example>
    <CProperty("VTY_BREAK", "OTIndi2008.CVolatilityBreakout", "Indicator", "", "", "O,H,L,C", CProperty.enuLongsShorts.LongsAndShorts), _
    COTLanguageFunctions()> _
    Public Function VolatilityBreakout(ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer) As Single()

        Dim strNativeTrace As String = String.Empty

        Try

            ' Open is passed first, then high, low and close, matching the "O,H,L,C" field list on
            ' the attribute.
            VolatilityBreakout = VolatilityBreakout(SymbolData.ArrOpen, SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, nPeriods1, nPeriods2)

        Catch oEx As Exception When modOTError.FilterNativeException(IntPtr.Zero, strNativeTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Volatility Breakout
    ''' </summary>
    ''' <param name="afOpen">Specifies the Open data array.</param>
    ''' <param name="afHigh">Specifies the High data array.</param>
    ''' <param name="afLow">Specifies the Low data array.</param> 
    ''' <param name="afClose">Specifies the Close data array.</param> 
    ''' <param name="nPeriods1">Specify the first period to be used in the  SMA (Volatility) calculation.</param>
    ''' <param name="nPeriods2">Specify the second period to be used in the SMA (High-Low Range) calculation (See below).</param>
    ''' <returns>An array of values of the same size as the input data array.</returns>
    ''' <example>
    ''' <box type="note">   <b>LANGUAGE:   Basic</b> </box>
    ''' <code>
    '''' The code below adds the Volatility Breakout indicator to the chart.
    ''' Function OnBar()
    '''     Dim v As Variant
    '''     Dim afOpen() As Single
    '''         Dim afHigh() As Single
    '''         Dim afLow() As Single
    '''         Dim afClose() As Single
    '''         
    '''      ' Get the data into our temp arrays.
    '''         ArrayResize(afOpen, NumBars)
    '''         afOpen = o()
    '''     ArrayResize(afHigh, NumBars)
    '''         afHigh = h()
    '''      ArrayResize(afLow, NumBars)
    '''         afLow = l()
    '''      ArrayResize(afClose, NumBars)
    '''         afClose = c()
    '''     v = VolatilityBreakout(afOpen, afHigh, afLow, afClose, 14, 5)
    '''     Call Add2ndPlotStudy(9, v, RGB(255,0,0), "VolatilityBreakout")
    ''' End Function
    ''' </code>
    ''' </example>
    <CProperty("VTY_BREAK", "OTIndi2008.CVolatilityBreakout", "Indicator", "", "", "O,H,L,C", CProperty.enuLongsShorts.LongsAndShorts), _
   COTLanguageFunctions()> _
    Public Function VolatilityBreakout(ByVal afOpen() As Single, ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, _
                                         ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer) As Single()

        Dim strNativeTrace As String = String.Empty
        Dim afOut() As Single

        Try

            ' Here the length comes from afOpen, not afHigh, so afOpen is the array every other
            ' input must match.
            If (moIndicators.indVolatilityBreakout(0, afOpen.Length, afOpen, afHigh, afLow, afClose, nPeriods1, nPeriods2, afOut) = True) Then
                CleanData(afOut)
            Else
                _SetVBAFailure(True)
                ' The fallback is sized from afOpen for the same reason.
                ReDim afOut(afOpen.Length - 1)
            End If

            VolatilityBreakout = afOut

        Catch oEx As Exception When modOTError.FilterNativeException(IntPtr.Zero, strNativeTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeTrace, False)
        End Try
    End Function

#End Region

#Region "Public methods - Volatility Breakout Lower Range"

    ''' <summary>
    ''' Volatility Breakout Lower Range. 
    ''' </summary>
    ''' <param name="nPeriods">Specify the period to be used in the Lower Range calculation.</param>
    ''' <param name="fPercent">Percent.</param>
    ''' <returns>An array of values of the same size as the input data array.</returns>
    ''' <example>
    ''' <box type="note">   <b>LANGUAGE:   Basic</b> </box>
    ''' <code>
    '''' The code below adds the Volatility Breakout Lower Range indicator to the chart.
    ''' Function OnBar()
    ''' Dim v1 As Variant
    '''     v1 = VolatilityBreakoutLower(14,6 )
    '''      Call Add2ndPlotStudy(9, v1, RGB(255,0,0), "VolatilityBreakoutLower")
    ''' End Function
    ''' </code>
    ''' </example>
    <COTLanguageFunctions()> _
    <CProperty("VTYB_LOWER", "OTIndi2008.CVolatilityBreakoutBands", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.ShortModeOnly)> _
    Public Function VolatilityBreakoutLower(ByVal nPeriods As Integer, ByVal fPercent As Single) As Single()

        Dim strNativeTrace As String = String.Empty

        Try

            ' fPercent is passed positionally and becomes fRange in the array overload.
            VolatilityBreakoutLower = VolatilityBreakoutLower(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, nPeriods, fPercent)

        Catch oEx As Exception When modOTError.FilterNativeException(IntPtr.Zero, strNativeTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Volatility Breakout Lower Range
    ''' </summary>
    ''' <param name="afHigh">Specifies the High data array.</param>
    ''' <param name="afLow">Specifies the Low data array.</param> 
    ''' <param name="afClose">Specifies the Close data array.</param> 
    ''' <param name="nPeriods">Specify the period to be used in the Volatility Breakout Lower Range calculation.</param>
    ''' <param name="fRange">Percent.</param>
    ''' <returns>An array of values of the same size as the input data array.</returns>
    ''' <example>
    ''' <box type="note">   <b>LANGUAGE:   Basic</b> </box>
    ''' <code>
    '''' The code below adds the Volatility Breakout Lower Range indicator to the chart.
    ''' Function OnBar()
    ''' Dim v As Variant
    '''     Dim afHigh() As Single
    '''         Dim afLow() As Single
    '''         Dim afClose() As Single
    '''         
    '''      ' Get the data into our temp arrays.
    '''         ArrayResize(afHigh, NumBars)
    '''         afHigh = h()
    '''     ArrayResize(afLow, NumBars)
    '''         afLow = l()
    '''      ArrayResize(afClose, NumBars)
    '''         afClose = c()
    '''         
    '''     v = VolatilityBreakoutLower(afHigh, afLow, afClose, 14, 6)
    '''     Call Add2ndPlotStudy(9, v, RGB(255,0,0), "VolatilityBreakoutLower")
    ''' End Function
    ''' </code>
    ''' </example>
    <COTLanguageFunctions()> _
   <CProperty("VTYB_LOWER", "OTIndi2008.CVolatilityBreakoutBands", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.ShortModeOnly)> _
    Public Function VolatilityBreakoutLower(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal nPeriods As Integer, ByVal fRange As Single) As Single()

        ' This is a placeholder for the companion band. The lower band carries the ShortModeOnly
        ' tag and the upper band LongModeOnly, although both share CVolatilityBreakoutBands.
        Dim strNativeTrace As String = String.Empty
        ' indVolatilityBreakoutRange fills both bands in one call, so both arrays are declared
        ' even though this overload returns only afLower.
        Dim afUpper As Single()
        Dim afLower() As Single

        Try

            ' The last argument is passed as Nothing. afUpper is computed alongside afLower and
            ' then discarded.
            If (moIndicators.indVolatilityBreakoutRange(0, afHigh.Length, afHigh, afLow, afClose, nPeriods, fRange, afUpper, afLower, Nothing) = True) Then
                ' Only the band being returned is cleaned.
                CleanData(afLower)
            Else
                _SetVBAFailure(True)
                ' The fallback replaces afLower whatever the call left in it, sized from afHigh.
                ReDim afLower(afHigh.Length - 1)
            End If

            VolatilityBreakoutLower = afLower

        Catch oEx As Exception When modOTError.FilterNativeException(IntPtr.Zero, strNativeTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeTrace, False)
        End Try
    End Function

#End Region

#Region "Public methods - Volatility Breakout Upper Range"

    ''' <summary>
    ''' Volatility Breakout Upper Range
    ''' </summary>
    ''' <param name="nPeriods">Specify the period to be used in the Upper Range calculation.</param>
    ''' <param name="fRange">Percent.</param>
    ''' <returns>An array of values of the same size as the input data array.</returns>
    ''' <example>
    ''' <box type="note">   <b>LANGUAGE:   Basic</b> </box>
    ''' <code>
    '''' The code below adds the Volatility Breakout Upper Range indicator to the chart.
    ''' Function OnBar()
    ''' Dim v1 As Variant
    '''     v1 = VolatilityBreakoutUpper(14, 6)
    '''     Call Add2ndPlotStudy(9, v1, RGB(255,0,0), "VolatilityBreakoutUpper")
    ''' End Function
    ''' </code>
    ''' </example>
    <CProperty("VTYB_UPPER", "OTIndi2008.CVolatilityBreakoutBands", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.LongModeOnly)> _
    <COTLanguageFunctions()> _
    Public Function VolatilityBreakoutUpper(ByVal nPeriods As Integer, ByVal fRange As Single) As Single()

        Dim strNativeTrace As String = String.Empty

        Try

            ' The arguments go to the array overload in the same H, L, C order as the attribute's
            ' field list; fRange is passed unchanged.
            VolatilityBreakoutUpper = VolatilityBreakoutUpper(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, nPeriods, fRange)

        Catch oEx As Exception When modOTError.FilterNativeException(IntPtr.Zero, strNativeTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Volatility Breakout Upper Range
    ''' </summary>
    ''' <param name="afHigh">Specifies the High data array.</param> 
    ''' <param name="afLow">Specifies the Low data array.</param> 
    ''' <param name="afClose">specifies the Close data array.</param> 
    ''' <param name="nPeriods">Specify the period to be used in the Volatility Breakout Upper Range calculation.</param>
    ''' <param name="fRange">Percent.</param>
    ''' <returns>An array of values of the same size as the input data array.</returns>
    ''' <example>
    ''' <box type="note">   <b>LANGUAGE:   Basic</b> </box>
    ''' <code>
    '''' The code below adds the VolatilityBreakoutUpper indicator to the chart.
    ''' Function OnBar()
    '''     Dim v as Variant
    '''     Dim afHigh() As Single
    '''         Dim afLow() As Single
    '''         Dim afClose() As Single
    '''         
    '''      ' Get the data into our temp arrays.
    '''         ArrayResize(afHigh, NumBars)
    '''         afHigh = h()
    '''     ArrayResize(afLow, NumBars)
    '''         afLow = l()
    '''      ArrayResize(afClose, NumBars)
    '''         afClose = c()
    '''         
    '''     v = VolatilityBreakoutUpper(afHigh, afLow, afClose, 14, 6)
    '''     Call Add2ndPlotStudy(9, v, RGB(255,0,0), "VolatilityBreakoutUpper")
    ''' End Function
    ''' </code>
    ''' </example>
    <CProperty("VTYB_UPPER", "OTIndi2008.CVolatilityBreakoutBands", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.LongModeOnly)> _
    <COTLanguageFunctions()> _
    Public Function VolatilityBreakoutUpper(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal nPeriods As Integer, ByVal fRange As Single) As Single()

        Dim strNativeTrace As String = String.Empty
        ' This is the same paired call as VolatilityBreakoutLower. Here afLower is the discarded
        ' band.
        Dim afUpper As Single()
        Dim afLower() As Single

        Try

            ' The arguments are identical to the lower-band call, so both functions get their
            ' bands from one calculation with the same inputs.
            If (moIndicators.indVolatilityBreakoutRange(0, afHigh.Length, afHigh, afLow, afClose, nPeriods, fRange, afUpper, afLower, Nothing) = True) Then
                ' Only afUpper is cleaned, because it is the only band returned.
                CleanData(afUpper)
            Else
                _SetVBAFailure(True)
                ' The fallback is sized from afHigh, matching the count passed to the library.
                ReDim afUpper(afHigh.Length - 1)
            End If

            VolatilityBreakoutUpper = afUpper

        Catch oEx As Exception When modOTError.FilterNativeException(IntPtr.Zero, strNativeTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeTrace, False)
        End Try
    End Function

#End Region

#Region "Public methods - Volatility/Price Ratio"

    ''' <summary>
    ''' Volatility/Price Ratio 
    ''' </summary>
    ''' <param name="nPeriods1">Specifies the first period to be used in the calculation.</param>
    ''' <param name="nPeriods2">Specifies the second period to be used in the calculation.</param>
    ''' <returns>An array of values of the same size as the input data array.</returns>
    ''' <example>
    ''' <box type="note">   <b>LANGUAGE:   Basic</b> </box>
    ''' <code>
    '''' The code below adds the Volatility/Price Ratio indicator to the chart.
    ''' Function OnBar()
    ''' Dim v As Variant
    '''      v = VolatilityPriceRatio(14, 5)
    '''     Call Add2ndPlotStudy(9, v, RGB(255,0,0), "VolatilityPriceRatio")
    ''' End Function
    ''' </code>
    ''' </example>
    <COTLanguageFunctions()> _
   <CProperty("VTY_PRICE", "OTIndi2008.CVolatilityPriceRatio", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.LongsAndShorts)> _
    Public Function VolatilityPriceRatio(ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer) As Single()

        Dim strNativeTrace As String = String.Empty

        Try

            ' The high, low and close series and both periods are forwarded in order; no argument
            ' is changed on the way.
            VolatilityPriceRatio = VolatilityPriceRatio(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, nPeriods1, nPeriods2)

        Catch oEx As Exception When modOTError.FilterNativeException(IntPtr.Zero, strNativeTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Volatility/Price Ratio 
    ''' </summary>
    ''' <param name="afHigh">Specifies the High data array.</param> 
    ''' <param name="afLow">Specifies the Low data array.</param> 
    ''' <param name="afClose">Specifies the Close data array</param> 
    ''' <param name="nPeriods1">Specifies the first period to be used in the calculation.</param>
    ''' <param name="nPeriods2">Specifies the second period to be used in the calculation.</param>
    ''' <returns>An array of values of the same size as the input data array.</returns>
    ''' <example>
    ''' <box type="note">   <b>LANGUAGE:   Basic</b> </box>
    ''' <code>
    '''' The code below adds the Volatility/Price Ratio indicator to the chart.
    ''' Function OnBar()
    '''     Dim v As Variant
    '''     Dim afHigh() As Single
    '''         Dim afLow() As Single
    '''         Dim afClose() As Single
    '''         
    '''      ' Get the data into our temp arrays.
    '''         ArrayResize(afHigh, NumBars)
    '''       afHigh = h()
    '''     ArrayResize(afLow, NumBars)
    '''         afLow = l()
    '''      ArrayResize(afClose, NumBars)
    '''         afClose = c()
    '''
    '''     v = VolatilityPriceRatio(afHigh, afLow, afClose, 14, 5)
    '''     Call Add2ndPlotStudy(9, v, RGB(255,0,0), "VolatilityPriceRatio")
    ''' End Function
    ''' </code>
    ''' </example>
    <CProperty("VTY_PRICE", "OTIndi2008.CVolatilityPriceRatio", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.LongsAndShorts), _
  COTLanguageFunctions()> _
    Public Function VolatilityPriceRatio(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, _
                                         ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer) As Single()

        Dim strNativeTrace As String = String.Empty
        Dim afOut() As Single

        Try

            ' The count comes from afHigh, so afLow and afClose must cover at least that many
            ' bars.
            If (moIndicators.indVolatilityPriceRatio(0, afHigh.Length, afHigh, afLow, afClose, nPeriods1, nPeriods2, afOut) = True) Then
                CleanData(afOut)
            Else
                _SetVBAFailure(True)
                ' On failure this returns one zero per bar of afHigh.
                ReDim afOut(afHigh.Length - 1)
            End If

            VolatilityPriceRatio = afOut

        Catch oEx As Exception When modOTError.FilterNativeException(IntPtr.Zero, strNativeTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeTrace, False)
        End Try
    End Function

#End Region

#Region "Public methods - Volatility Ratio"

    ''' <summary>
    ''' Volatility Ratio
    ''' </summary>
    ''' <param name="nPeriods">Specify the period to be used in the Volatility Ratio calculation.</param>
    ''' <returns>An array of values of the same size as the input data array.</returns>
    ''' <example>
    ''' <box type="note">   <b>LANGUAGE:   Basic</b> </box>
    ''' <code>
    '''' The code below adds the Volatility Ratio indicator to the chart.
    ''' Function OnBar()
    ''' Dim v As Variant
    '''     v = VolatilityRatio(14)
    '''     Call Add2ndPlotStudy(9, v, RGB(255,0,0), "VolatilityRatio")
    ''' End Function
    ''' </code>
    ''' </example>
    <CProperty("VTY_RATIO", "OTIndi2008.CVolatilityRatio", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.LongsAndShorts), _
   COTLanguageFunctions()> _
    Public Function VolatilityRatio(ByVal nPeriods As Integer) As Single()

        Dim strNativeTrace As String = String.Empty

        Try

            ' This forwards the H, L, C series named in the attribute with the single period.
            VolatilityRatio = VolatilityRatio(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, nPeriods)

        Catch oEx As Exception When modOTError.FilterNativeException(IntPtr.Zero, strNativeTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Volatility Ratio
    ''' </summary>
    ''' <param name="afHigh">Specifies the High data array.</param> 
    ''' <param name="afLow">Specifies the Low data array.</param> 
    ''' <param name="afClose">Specifies the Close data array.</param> 
    ''' <param name="nPeriods">Specify the period to be used in the Volatility Ratio.</param>
    ''' <returns>An array of values of the same size as the input data array.</returns>
    ''' <example>
    ''' <box type="note">   <b>LANGUAGE:   Basic</b> </box>
    ''' <code>
    '''' The code below adds the Volatility Ratio indicator to the chart.
    ''' Function OnBar()
    '''  Dim v As Variant
    '''     Dim afHigh() As Single
    '''         Dim afLow() As Single
    '''         Dim afClose() As Single
    '''         
    '''      ' Get the data into our temp arrays.
    '''         ArrayResize(afHigh, NumBars)
    '''         afHigh = h()
    '''     ArrayResize(afLow, NumBars)
    '''         afLow = l()
    '''      ArrayResize(afClose, NumBars)
    '''         afClose = c()
    '''     v = VolatilityRatio(afHigh, afLow, afClose, 14)
    '''     Call Add2ndPlotStudy(9, v, RGB(255,0,0), "VolatilityRatio")
    ''' End Function
    ''' </code>
    ''' </example>
    <CProperty("VTY_RATIO", "OTIndi2008.CVolatilityRatio", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.LongsAndShorts), _
  COTLanguageFunctions()> _
    Public Function VolatilityRatio(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single _
                                    , ByVal nPeriods As Integer) As Single()

        Dim strNativeTrace As String = String.Empty
        Dim afOut() As Single

        Try

            ' The whole range of afHigh is passed, and the result comes back through afOut as in
            ' the other wrappers.
            If (moIndicators.indVolatilityRatio(0, afHigh.Length, afHigh, afLow, afClose, nPeriods, afOut) = True) Then
                CleanData(afOut)
            Else
                _SetVBAFailure(True)
                ' The fallback length follows afHigh.
                ReDim afOut(afHigh.Length - 1)
            End If

            VolatilityRatio = afOut

        Catch oEx As Exception When modOTError.FilterNativeException(IntPtr.Zero, strNativeTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeTrace, False)
        End Try
    End Function

#End Region

#Region "Public methods - Volume Accumulation"

    ''' <summary>
    ''' Volume Accumulation. 
    ''' </summary>
    ''' <param name="nPeriods">Specifies the number of periods in the weighted period for the moving average calculation.</param>
    ''' <returns>An array of values of the same size as the input data array.</returns>
    ''' <example>
    ''' <box type="note">   <b>LANGUAGE:   Basic</b> </box>
    ''' <code>
    '''' The code below adds the Volume Accumulation indicator to the chart.
    ''' Function OnBar()
    '''     Dim v As Variant
    '''     v = VolumeAccumulation(14)
    '''     Call Add2ndPlotStudy(9, v, RGB(255,0,0), "VolumeAccumulation")
    ''' End Function
    ''' </code>
    ''' </example>
    <CProperty("VACC", "OTIndi2008.CVolAccumulation", "Indicator", "", "", "O,H,L,C,V", CProperty.enuLongsShorts.LongsAndShorts), _
   COTLanguageFunctions()> _
    Public Function VolumeAccumulation(ByVal nPeriods As Integer) As Single()

        Dim strNativeTrace As String = String.Empty

        Try

            ' All five series are read from SymbolData, matching the "O,H,L,C,V" field list on the
            ' attribute.
            VolumeAccumulation = VolumeAccumulation(SymbolData.ArrOpen, SymbolData.ArrHigh, SymbolData.ArrLow, _
                                                    SymbolData.ArrClose, SymbolData.ArrVolume, nPeriods)

        Catch oEx As Exception When modOTError.FilterNativeException(IntPtr.Zero, strNativeTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Volume Accumulation. 
    ''' </summary>
    ''' <param name="afOpen">Specifies the Open data array.</param> 
    ''' <param name="afHigh">Specifies the High data array.</param> 
    ''' <param name="afLow">Specifies the Low data array.</param>
    ''' <param name="afClose">Specifies the Close data array.</param> 
    ''' <param name="afVolume">Specifies the Volume data array.</param> 
    ''' <param name="nPeriods">Specifies period to use in the vol accumulation calculations.</param>
    ''' <returns>An array of values of the same size as the input data array.</returns>
    ''' <example>
    ''' <box type="note">   <b>LANGUAGE:   Basic</b> </box>
    ''' <code>
    '''' The code below adds the Volume Accumulation indicator to the chart.
    ''' Function OnBar()
    ''' Dim v As Variant
    '''     Dim afOpen() As Single
    '''         Dim afHigh() As Single
    '''         Dim afLow() As Single
    '''         Dim afClose() As Single
    '''         Dim afVolume() As Single
    '''         
    '''      ' Get the data into our temp arrays.
    '''         ArrayResize(afOpen, NumBars)
    '''         afOpen = o()
    '''     ArrayResize(afHigh, NumBars)
    '''         afHigh = h()
    '''         ArrayResize(afLow, NumBars)
    '''         afLow = l()
    '''      ArrayResize(afClose, NumBars)
    '''         afClose = c()
    '''      ArrayResize(afVolume, NumBars)
    '''         afVolume = v()
    '''     
    '''     v = VolumeAccumulation(afOpen, afHigh, afLow, afClose, afVolume,14)
    '''     Call Add2ndPlotStudy(9, v, RGB(255,0,0), "VolumeAccumulation")
    ''' End Function
    ''' </code>
    ''' </example>
    <CProperty("VACC", "OTIndi2008.CVolAccumulation", "Indicator", "", "", "O,H,L,C,V", CProperty.enuLongsShorts.LongsAndShorts), _
   COTLanguageFunctions()> _
    Public Function VolumeAccumulation(ByVal afOpen() As Single, ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, _
                                           ByVal afVolume() As Single, ByVal nPeriods As Integer) As Single()

        Dim strNativeTrace As String = String.Empty
        Dim afOut() As Single

        Try
            ' nMethod is fixed at 0 for every call. Scripts have no parameter through which to
            ' pick another value.
            Dim nMethod As Integer = 0
            ' The count comes from afOpen, so the high, low, close and volume arrays are expected
            ' to match its length.
            If (moIndicators.indVolAccumulation(0, afOpen.Length, afOpen, afHigh, afLow, afClose, afVolume, nPeriods, nMethod, afOut) = True) Then
                CleanData(afOut)
            Else
                _SetVBAFailure(True)
                ' On failure this returns one zero per bar of afOpen.
                ReDim afOut(afOpen.Length - 1)
            End If

            VolumeAccumulation = afOut

        Catch oEx As Exception When modOTError.FilterNativeException(IntPtr.Zero, strNativeTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeTrace, False)
        End Try
    End Function

#End Region

#Region "Public methods - Volume Oscillator"

    ''' <summary>
    ''' Volume Oscillator. 
    ''' </summary>
    ''' <param name="nPeriods1">Specifies the start of the period used in the calculation.</param> 
    ''' <param name="nPeriods2">Specifies the end of the period used in the calculation.</param> 
    ''' <returns>An array of values of the same size as the input data array.</returns>
    ''' <example>
    ''' <box type="note">   <b>LANGUAGE:   Basic</b> </box>
    ''' <code>
    '''' The code below adds the Volume Oscillator indicator to the chart.
    ''' Function OnBar()
    '''     Dim v As Variant
    '''     v = VolumeOscillator(14, 5)
    '''     Call Add2ndPlotStudy(9, v, RGB(255,0,0), "VolumeOscillator")
    ''' End Function
    ''' </code>
    ''' </example>
    <CProperty("VOSC", "OTIndi2008.CVolOsc", "Indicator", "", "", "V", CProperty.enuLongsShorts.LongsAndShorts), _
   COTLanguageFunctions()> _
    Public Function VolumeOscillator(ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer) As Single()

        Dim strNativeTrace As String = String.Empty

        Try

            ' This forwards only the volume series, matching the "V" field list. Both periods keep
            ' the order the script gave them.
            VolumeOscillator = VolumeOscillator(SymbolData.ArrVolume, nPeriods1, nPeriods2)

        Catch oEx As Exception When modOTError.FilterNativeException(IntPtr.Zero, strNativeTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeTrace, False)
        End Try
    End Function

#End Region

End Module
