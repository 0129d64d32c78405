Option Strict Off
Option Explicit On

''' <summary>
''' Common plumbing of the indicator classes that callers create by ProgID "OTIndi2008.&lt;Class&gt;"
''' (OTProcess2008 CAnalyze.CreateIndicatorObject, OTCore2008 chart templates, OTLanguage2008 script attributes): parameters,
''' lines and their styles, symbol, plotting and entry-filter data. Each class names its
''' parameters and lines and computes the lines with the indicator library in Compute.
''' </summary>
Public MustInherit Class CIndicatorCore
    Inherits CIndicatorBase

    ''' <summary>
    ''' Long display name, returned unchanged by both Description and Summary; nothing else in this
    ''' class reads it.
    ''' </summary>
    Private msName As String
    ''' <summary>
    ''' Abbreviation, returned by both ShortName and Abbreviation; ShortNameParam puts it at the
    ''' front, so CompareTo orders instances by it before their parameter values.
    ''' </summary>
    Private msAbbreviation As String
    ''' <summary>
    ''' Indicator type fixed at construction; IndicatorType reports it, and Plot uses it to choose
    ''' between price plotting and full-scale plotting.
    ''' </summary>
    Private mnType As enuIndicatorType
    ''' <summary>
    ''' Parameter names with any trailing "!" removed. It is parallel by index to mafParam and
    ''' mabFloat, so all three must keep the same length, which the NumParameters setter does.
    ''' </summary>
    Private masParamName() As String
    ''' <summary>
    ''' Current parameter values, read by P and F in each Compute. This is the very array the
    ''' subclass constructor passed in, and NumParameters reports its length.
    ''' </summary>
    Private mafParam() As Single
    ''' <summary>
    ''' True for a parameter whose constructor name ended in "!". It decides ParameterType, the min,
    ''' max and increment, and whether WarmupPeriod counts that parameter as a period.
    ''' </summary>
    Private mabFloat() As Boolean
    ''' <summary>
    ''' Line names, fixed at construction. Their count sets NumLines and the size of the jagged
    ''' array that Plot and GetEntryFilterData hand to Compute.
    ''' </summary>
    Private masLineName() As String
    ''' <summary>
    ''' Per-line colour, parallel to masLineName. It starts from LineColorDefault, and the LineColor
    ''' setter can replace it.
    ''' </summary>
    Private malLineColor() As Integer
    ''' <summary>
    ''' Per-line style, parallel to masLineName. The constructor leaves each entry at the enum's
    ''' zero value and only the LineStyle setter changes it.
    ''' </summary>
    Private manLineStyle() As enuLineStyle
    ''' <summary>
    ''' Per-line width, parallel to masLineName. The constructor sets each entry to 1, the same as
    ''' LineWidthDefault.
    ''' </summary>
    Private manLineWidth() As Short
    ''' <summary>
    ''' Starts True and changes only through the Enabled setter; no other member here reads it.
    ''' </summary>
    Private mbEnabled As Boolean = True
    ''' <summary>
    ''' Empty until SetSymbol runs. CRelativeStrength.Compute takes an empty Symbol to mean it
    ''' should fetch DEFAULT_REFERENCE instead.
    ''' </summary>
    Private msSymbol As String = String.Empty
    Private msCountry As String = String.Empty
    Private msExchange As String = String.Empty
    ''' <summary>
    ''' Left at the enum's zero value until SetSymbol stores one.
    ''' </summary>
    Private mnSymbolType As enuSymbolType
    ''' <summary>
    ''' Five-entry palette shared by all instances. LineColorDefault cycles through it by line
    ''' index, so a sixth line gets the first colour again.
    ''' </summary>
    Private Shared ReadOnly malDefaultColor() As Integer = {&HFF0000, &HFF, &H8000, &H808080, &H800080}

    ''' <summary>asParamName entries ending in "!" take fractional values; the others are whole periods.</summary>
    Protected Sub New(ByVal sName As String, ByVal sAbbreviation As String, ByVal nType As enuIndicatorType, ByVal asParamName() As String, ByVal afParam() As Single, ByVal asLineName() As String)
        ' Stored as given; Description and Summary both return it.
        msName = sName
        msAbbreviation = sAbbreviation
        mnType = nType
        ' Sizes the name and fractional-flag arrays to the parameter count. For a class with no
        ' parameters, ReDim to -1 gives empty arrays, so every loop over parameters runs zero
        ' times.
        ReDim masParamName(asParamName.Length - 1), mabFloat(asParamName.Length - 1)
        For i As Integer = 0 To asParamName.Length - 1
            ' The "!" suffix is the only source of the fractional flag. "Deviations!" yields True,
            ' and "Periods" yields False.
            mabFloat(i) = asParamName(i).EndsWith("!")
            ' Strips every trailing "!", so "Deviations!" is shown and validated under the name
            ' "Deviations".
            masParamName(i) = asParamName(i).TrimEnd("!"c)
        Next
        ' Keeps the subclass's own array, not a copy. It must have one value per entry of
        ' asParamName, because ParameterName, ParameterType and the range checks index the
        ' parallel arrays with the same index.
        mafParam = afParam
        masLineName = asLineName
        ' Sizes the three per-line arrays to the line count. Line settings therefore exist for
        ' exactly the lines that Compute is expected to fill.
        ReDim malLineColor(asLineName.Length - 1), manLineStyle(asLineName.Length - 1), manLineWidth(asLineName.Length - 1)
        For i As Integer = 0 To asLineName.Length - 1
            ' Line i starts with palette entry i Mod 5. For a three-line class such as Bollinger
            ' Bands, the lines get palette entries 0, 1 and 2.
            malLineColor(i) = LineColorDefault(i)
            ' Width 1 for every line, matching LineWidthDefault.
            manLineWidth(i) = 1
        Next
    End Sub

    ''' <summary>Fills one array per line (aafLines(i)) for the records of oDP; False when it cannot.</summary>
    Protected MustOverride Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal aafLines As Single()()) As Boolean

    ''' <summary>
    ''' Whole-number view of a parameter for library period arguments. CInt rounds half to even, so
    ''' a stored 14 gives 14, 2.5 gives 2 and 3.5 gives 4.
    ''' </summary>
    Protected Function P(ByVal nIndex As Integer) As Integer
        Return CInt(mafParam(nIndex))
    End Function

    ''' <summary>
    ''' Raw fractional value for parameters such as deviations, step or percent; no rounding is
    ''' applied.
    ''' </summary>
    Protected Function F(ByVal nIndex As Integer) As Single
        Return mafParam(nIndex)
    End Function

    ''' <summary>
    ''' Classic floor pivots from the prior bar (or, with bDaily, the prior day's bars): pivot
    ''' (H + L + C) / 3, R1 = 2P - L, S1 = 2P - H, R2 = P + (H - L), S2 = P - (H - L).
    ''' </summary>
    Protected Shared Function FloorPivots(ByVal oDP As INSDP, ByVal bDaily As Boolean, ByVal aafLines As Single()()) As Boolean
        ' The record count bounds every index used below; each bar i reads bar i - 1.
        Dim nNumRec As Integer = oDP.NumRec
        ' With fewer than two bars there is no prior bar to pivot from, so the caller draws
        ' nothing.
        If nNumRec < 2 Then Return False
        ' Allocates all five output arrays, replacing whatever Compute received. The caller's
        ' array must have at least five slots, which the five line names of both pivot classes
        ' provide, in the order Pivot, R1, S1, R2, S2.
        For k As Integer = 0 To 4
            ReDim aafLines(k)(nNumRec - 1)
        Next
        ' The basis values fH, fL and fC persist across iterations. In daily mode one basis serves
        ' every bar of a day, and bHave stays False until the first basis exists.
        Dim fH As Single, fL As Single, fC As Single, bHave As Boolean
        ' Seeds the running high and low of the current day with bar 0, because the loop starts at
        ' bar 1 and would otherwise never include bar 0 in its day's range.
        Dim fDayH As Single = oDP.High(0), fDayL As Single = oDP.Low(0)
        ' Bar 0 is never written, so all five lines stay 0 there.
        For i As Integer = 1 To nNumRec - 1
            If bDaily Then
                ' Compares only the calendar date parts, so any change of day between bar i - 1
                ' and bar i marks bar i as the first bar of a new day. The records are taken to be
                ' in time order.
                If oDP.Date(i).Date <> oDP.Date(i - 1).Date Then
                    ' Freezes the just-finished day as the basis: its running high and low, plus
                    ' the close of its last bar (i - 1). Every bar of the new day then uses this
                    ' one basis.
                    fH = fDayH : fL = fDayL : fC = oDP.Close(i - 1) : bHave = True
                    ' Restarts the running range with the new day's first bar, so the next day
                    ' change passes this whole day's range.
                    fDayH = oDP.High(i) : fDayL = oDP.Low(i)
                Else
                    ' Same day: the running range widens. Highs 10 then 11 and lows 9 then 8 leave
                    ' fDayH = 11 and fDayL = 8.
                    fDayH = Math.Max(fDayH, oDP.High(i)) : fDayL = Math.Min(fDayL, oDP.Low(i))
                End If
            Else
                ' Intraday mode: each bar's basis is simply the previous bar's high, low and
                ' close.
                fH = oDP.High(i - 1) : fL = oDP.Low(i - 1) : fC = oDP.Close(i - 1) : bHave = True
            End If
            ' In daily mode the bars of the first day in the data have no completed prior day, so
            ' they keep 0 on all five lines.
            If bHave Then
                ' Worked example: H = 12, L = 8, C = 10 gives P = (12 + 8 + 10) / 3 = 10.
                Dim fP As Single = (fH + fL + fC) / 3
                aafLines(0)(i) = fP
                ' With P = 10 and L = 8, R1 = 20 - 8 = 12.
                aafLines(1)(i) = 2 * fP - fL
                ' With P = 10 and H = 12, S1 = 20 - 12 = 8.
                aafLines(2)(i) = 2 * fP - fH
                ' With P = 10 and a range of 12 - 8 = 4, R2 = 14.
                aafLines(3)(i) = fP + (fH - fL)
                ' With P = 10 and a range of 4, S2 = 10 - 4 = 6, so S2 and R2 sit symmetrically
                ' about the pivot.
                aafLines(4)(i) = fP - (fH - fL)
            End If
        Next
        ' Returns True whenever there are two or more bars, even in daily mode when no day change
        ' occurred and every value stayed 0.
        Return True
    End Function

    ''' <summary>
    ''' Reports the type given to the constructor, the same value that decides Plot's path.
    ''' </summary>
    Public Overrides ReadOnly Property IndicatorType() As enuIndicatorType
        Get
            Return mnType
        End Get
    End Property

    ''' <summary>
    ''' Computes fresh lines on every call, then draws each line with its own colour, style and
    ''' width. No computed data is kept between calls.
    ''' </summary>
    Public Overrides Sub Plot(ByVal oDP As INSDP, ByVal oIndicators As INSIndicatorLib, ByVal oPlot As IOTSystemPlot, ByVal oSignals As INSVoteLine)
        ' One slot per line name, each starting as Nothing; Compute fills slot i for line i.
        Dim aafLines(masLineName.Length - 1)() As Single
        ' On a missing packet, an empty packet or a failed Compute, the method leaves without
        ' drawing anything. Later steps therefore may assume every line slot exists and covers
        ' NumRec records.
        If oDP Is Nothing OrElse oDP.NumRec = 0 OrElse Not Compute(oDP, oIndicators, aafLines) Then Exit Sub
        ' The same afMin and afMax variables go to every PlotFullIndicator call and then to
        ' PlotFullScaleAuto, so all lines of one indicator share a single scale call.
        Dim afMin() As Single = Nothing, afMax() As Single = Nothing
        ' Only the price-based and price-envelope types go on the price path; every other type,
        ' such as oscillator, zero-based or level, goes on the full-scale path.
        Dim bPrice As Boolean = mnType = enuIndicatorType.enuIndicatorTypePriceBased OrElse mnType = enuIndicatorType.enuIndicatorTypePriceEnvelope
        For i As Integer = 0 To aafLines.Length - 1
            If bPrice Then
                ' Each line spans records 0 to NumRec - 1. Leading bars that Compute left at 0 are
                ' drawn with the rest.
                oPlot.PlotPriceIndicator(0, oDP.NumRec - 1, aafLines(i), malLineColor(i), manLineStyle(i), manLineWidth(i))
            Else
                ' Non-price lines also pass the shared afMin and afMax.
                oPlot.PlotFullIndicator(0, oDP.NumRec - 1, aafLines(i), malLineColor(i), manLineStyle(i), manLineWidth(i), afMin, afMax)
            End If
        Next
        ' Called once after all lines are drawn, and only on the full-scale path; price lines get
        ' no scale call.
        If Not bPrice Then oPlot.PlotFullScaleAuto(afMin, afMax)
    End Sub

    ''' <summary>The first line serves longs and the last line shorts (the same line for a one-line indicator).</summary>
    Public Overrides Function GetEntryFilterData(ByVal oDP As INSDP, ByVal oIndicators As INSIndicatorLib, ByRef afLongIndicator As Single(), ByRef afShortIndicator As Single(), ByRef bSeperateArrays As Boolean) As Boolean
        ' Same one-slot-per-line array that Plot builds, computed afresh per call.
        Dim aafLines(masLineName.Length - 1)() As Single
        ' A missing or empty packet or a failed Compute returns False, and the ByRef outputs stay
        ' as the caller passed them.
        If oDP Is Nothing OrElse oDP.NumRec = 0 OrElse Not Compute(oDP, oIndicators, aafLines) Then Return False
        ' For Bollinger Bands (Upper, Middle, Lower), longs get Upper and shorts get Lower; Middle
        ' is not used here.
        afLongIndicator = aafLines(0)
        ' For a one-line indicator, index 0 and Length - 1 coincide, so both outputs refer to the
        ' same array.
        afShortIndicator = aafLines(aafLines.Length - 1)
        ' True exactly when there are two or more lines, that is, when the long and short outputs
        ' are different arrays.
        bSeperateArrays = aafLines.Length > 1
        Return True
    End Function

    Public Overrides ReadOnly Property LibraryID() As Integer
        Get
            ' Every class here reports library ID 0.
            Return 0
        End Get
    End Property

    ''' <summary>The class name without its leading C: the plug-in loader (OTVotingEngine2008 modSDK) refuses names with white space.</summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            ' Drops exactly one leading character: CSimpleMovAvg yields "SimpleMovAvg". Renaming a
            ' class therefore changes this public name, and the result is only correct for class
            ' names that start with the one-letter prefix.
            Return Me.GetType().Name.Substring(1)
        End Get
    End Property

    Public Overrides ReadOnly Property MenuCategory() As String
        Get
            ' Every indicator class here appears under the same menu category.
            Return "Indicators"
        End Get
    End Property

    Public Overrides ReadOnly Property ParameterName(ByVal nIndex As Integer) As String
        Get
            ' The index must be below the parameter count; beyond it the array access throws
            ' IndexOutOfRangeException.
            Return masParamName(nIndex)
        End Get
    End Property

    Public Overrides Property LineColor(ByVal nIndex As Integer) As Integer
        Get
            Return malLineColor(nIndex)
        End Get
        Set(ByVal lValue As Integer)
            ' Replaces the constructor's palette colour for this instance only; Plot reads it on
            ' the next call.
            malLineColor(nIndex) = lValue
        End Set
    End Property

    Public Overrides ReadOnly Property LineColorDefault(ByVal nIndex As Integer) As Integer
        Get
            ' The modulus keeps any non-negative index inside the five-entry palette: index 5
            ' gives entry 0 and index 6 gives entry 1.
            Return malDefaultColor(nIndex Mod malDefaultColor.Length)
        End Get
    End Property

    Public Overrides ReadOnly Property Proprietary() As Boolean
        Get
            ' Every class here reports False.
            Return False
        End Get
    End Property

    Public Overrides Property Enabled() As Boolean
        Get
            Return mbEnabled
        End Get
        Set(ByVal bValue As Boolean)
            ' Stored only; no method in this class checks it before computing or plotting.
            mbEnabled = bValue
        End Set
    End Property

    Public Overrides ReadOnly Property ShortName() As String
        Get
            ' Same value as Abbreviation; the two properties cannot differ.
            Return msAbbreviation
        End Get
    End Property

    Public Overrides ReadOnly Property Abbreviation() As String
        Get
            Return msAbbreviation
        End Get
    End Property

    Public Overrides ReadOnly Property Description() As String
        Get
            ' Same value as Summary; both come from the constructor's long name.
            Return msName
        End Get
    End Property

    Public Overrides ReadOnly Property Summary() As String
        Get
            Return msName
        End Get
    End Property

    Public Overrides ReadOnly Property SignalsBased() As Boolean
        Get
            ' The base reports False, and no class here overrides it.
            Return False
        End Get
    End Property

    Public Overrides Property NumParameters() As Integer
        Get
            ' The count is the length of the value array, so constructors must pass as many values
            ' as names.
            Return mafParam.Length
        End Get
        Set(ByVal nValue As Integer)
            ' Resizes all three parallel arrays together and keeps existing entries. New slots get
            ' value 0, name Nothing and flag False, which makes them whole-number periods. Setting
            ' 0 leaves empty arrays.
            ReDim Preserve mafParam(nValue - 1), masParamName(nValue - 1), mabFloat(nValue - 1)
        End Set
    End Property

    Public Overrides ReadOnly Property ParameterType(ByVal nIndex As Integer) As enuParamType
        Get
            ' The type follows only the "!" flag: "Step!" of Parabolic SAR is Float, and "Periods"
            ' is Period.
            Return If(mabFloat(nIndex), enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod)
        End Get
    End Property

    Public Overrides Property ParameterValue(ByVal nIndex As Integer) As Single
        Get
            ' Same value that P and F read during Compute.
            Return mafParam(nIndex)
        End Get
        Set(ByVal fValue As Single)
            ' No range check is made on assignment; ValidParameters reports out-of-range values
            ' afterwards.
            mafParam(nIndex) = fValue
        End Set
    End Property

    Public Overrides Property ParameterValueString(ByVal nIndex As Integer) As String
        Get
            ' The invariant culture always writes a dot decimal point, for example "0.02",
            ' whatever the machine's locale. ShortNameParam builds its text from this.
            Return mafParam(nIndex).ToString(Globalization.CultureInfo.InvariantCulture)
        End Get
        Set(ByVal sValue As String)
            ' Parses with the invariant culture, so "0.02" reads the same on every locale. Text
            ' that is not a number makes Single.Parse throw instead of leaving the old value.
            mafParam(nIndex) = Single.Parse(sValue, Globalization.CultureInfo.InvariantCulture)
        End Set
    End Property

    Public Overrides ReadOnly Property ParameterFixedValueString(ByVal nIndex As Integer) As String
        Get
            ' There is no separate fixed value; this is the current value's text.
            Return ParameterValueString(nIndex)
        End Get
    End Property

    Public Overrides ReadOnly Property ParameterOptimized(ByVal nIndex As Integer) As Boolean
        Get
            ' No parameter reports itself as optimised.
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property ParameterMinValue(ByVal nIndex As Integer) As Single
        Get
            ' Fractional parameters may go down to 0; period parameters must be at least 1.
            ' ValidParameters and ParameterDisplayMin both read this.
            Return If(mabFloat(nIndex), 0, 1)
        End Get
    End Property

    Public Overrides ReadOnly Property ParameterMaxValue(ByVal nIndex As Integer) As Single
        Get
            ' Fractional parameters go up to 100000 and periods up to 1000. A period of 1001 fails
            ' ValidParameters.
            Return If(mabFloat(nIndex), 100000, 1000)
        End Get
    End Property

    Public Overrides ReadOnly Property ParameterIncrementValue(ByVal nIndex As Integer) As Single
        Get
            ' Fractional parameters step by 0.01 and periods by whole bars.
            Return If(mabFloat(nIndex), 0.01F, 1)
        End Get
    End Property

    Public Overrides ReadOnly Property ParameterFixedValue(ByVal nIndex As Integer) As Single
        Get
            ' Same as the current value; nothing separate is stored.
            Return mafParam(nIndex)
        End Get
    End Property

    Public Overrides ReadOnly Property ParameterDisplayMin(ByVal nIndex As Integer) As Single
        Get
            ' The display range equals the validation range.
            Return ParameterMinValue(nIndex)
        End Get
    End Property

    Public Overrides ReadOnly Property ParameterDisplayMax(ByVal nIndex As Integer) As Single
        Get
            ' The display maximum equals the validation maximum, so the two cannot drift apart.
            Return ParameterMaxValue(nIndex)
        End Get
    End Property

    Public Overrides Function ParameterDisplayEnum(ByVal nIndex As Integer, ByRef anValues() As Integer, ByRef asNames() As String) As Integer
        ' Returns 0 and leaves both arrays untouched: no parameter here has an enumerated list of
        ' choices.
        Return 0
    End Function

    Public Overrides ReadOnly Property ParameterUsesUnit(ByVal nIndex As Integer) As Boolean
        Get
            ' No parameter carries a unit.
            Return False
        End Get
    End Property

    ''' <summary>Bars needed before the first value: the longest period (of afMaxParm when given).</summary>
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        ' afMaxParm is used only when it has at least one value per parameter; a shorter or
        ' missing array falls back to the current values.
        Dim afParam() As Single = If(afMaxParm IsNot Nothing AndAlso afMaxParm.Length >= mafParam.Length, afMaxParm, mafParam)
        ' Stays 0 for classes with no period parameter, such as Parabolic SAR or Typical Price.
        Dim nWarmup As Integer = 0
        For i As Integer = 0 To mafParam.Length - 1
            ' Fractional parameters are skipped. Bollinger Bands (20, 2) gives 20, MACD Histogram
            ' (12, 26, 9) gives 26, and a period of 2.5 counts as 2 after CInt.
            If Not mabFloat(i) Then nWarmup = Math.Max(nWarmup, CInt(afParam(i)))
        Next
        Return nWarmup
    End Function

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        ' Checks in parameter order and stops at the first failure, so only one error is reported
        ' per call.
        For i As Integer = 0 To mafParam.Length - 1
            If mafParam(i) < ParameterMinValue(i) OrElse mafParam(i) > ParameterMaxValue(i) Then
                ' Example text: "Periods must lie between 1 and 1000." The bounds are concatenated
                ' with the current culture's number format.
                sErrorDescription = masParamName(i) & " must lie between " & ParameterMinValue(i) & " and " & ParameterMaxValue(i) & "."
                Return False
            End If
        Next
        Return True
    End Function

    Public Overrides ReadOnly Property NumLines() As Integer
        Get
            ' Fixed by the constructor; no setter exists, so the per-line arrays never need
            ' resizing.
            Return masLineName.Length
        End Get
    End Property

    Public Overrides ReadOnly Property LineName(ByVal nIndex As Integer) As String
        Get
            ' The index must be below NumLines.
            Return masLineName(nIndex)
        End Get
    End Property

    Public Overrides ReadOnly Property LineStyleDefault(ByVal nIndex As Integer) As enuLineStyle
        Get
            ' Solid for every line, whatever the index.
            Return enuLineStyle.enuLineStyleSolid
        End Get
    End Property

    Public Overrides ReadOnly Property LineWidthDefault(ByVal nIndex As Integer) As Short
        Get
            ' Width 1 for every line, matching the constructor.
            Return 1
        End Get
    End Property

    Public Overrides Property LineStyle(ByVal nIndex As Integer) As enuLineStyle
        Get
            ' Reads the per-line value that the LineStyle setter may have changed.
            Return manLineStyle(nIndex)
        End Get
        Set(ByVal nValue As enuLineStyle)
            ' Plot uses this style for line nIndex on its next call.
            manLineStyle(nIndex) = nValue
        End Set
    End Property

    Public Overrides Property LineWidth(ByVal nIndex As Integer) As Short
        Get
            Return manLineWidth(nIndex)
        End Get
        Set(ByVal nValue As Short)
            ' Plot passes this width for line nIndex on its next call.
            manLineWidth(nIndex) = nValue
        End Set
    End Property

    Public Overrides ReadOnly Property PlotType() As enuPlotType
        Get
            ' Every class here reports the indicator plot type.
            Return enuPlotType.enuPlotTypeIndicator
        End Get
    End Property

    ''' <summary>
    ''' Stores the four values with no checks. Compute reads them only in CRelativeStrength, where a
    ''' non-empty symbol replaces DEFAULT_REFERENCE as the comparison series.
    ''' </summary>
    Public Overrides Sub SetSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
        msSymbol = sSymbol
        msCountry = sCountry
        msExchange = sExchange
        mnSymbolType = nSymbolType
    End Sub

    Public Overrides ReadOnly Property Symbol() As String
        Get
            ' Empty until SetSymbol runs; CRelativeStrength tests for that with
            ' String.IsNullOrEmpty.
            Return msSymbol
        End Get
    End Property

    Public Overrides ReadOnly Property Country() As String
        Get
            ' Used by CRelativeStrength only when a symbol was set; otherwise the data packet's
            ' own country is used.
            Return msCountry
        End Get
    End Property

    Public Overrides ReadOnly Property Exchange() As String
        Get
            ' Used together with Symbol and Country for the reference data.
            Return msExchange
        End Get
    End Property

    Public Overrides ReadOnly Property SymbolType() As enuSymbolType
        Get
            ' Holds the enum's zero value until SetSymbol stores one.
            Return mnSymbolType
        End Get
    End Property

    Public Overrides Function CompareTo(ByVal oPlottable As INSPlottable) As Integer
        ' Orders by the abbreviation-plus-values text, ignoring case, ordinally. "SMA(20)" sorts
        ' before "SMA(50)", and "bol(20,2)" compares equal to "BOL(20,2)".
        Return String.Compare(ShortNameParam, oPlottable.ShortNameParam, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>The abbreviation with the parameter values, e.g. "SMA(20)".</summary>
    Public Overrides ReadOnly Property ShortNameParam() As String
        Get
            ' Parameterless classes show only the abbreviation, for example "CHO".
            If mafParam.Length = 0 Then Return msAbbreviation
            Dim asValues(mafParam.Length - 1) As String
            For i As Integer = 0 To mafParam.Length - 1
                ' Uses the invariant-culture text, so Parabolic SAR gives "SAR(0.02,0.2)" on any
                ' locale.
                asValues(i) = ParameterValueString(i)
            Next
            ' Values are joined by commas with no spaces: Bollinger Bands gives "BOL(20,2)".
            Return msAbbreviation & "(" & String.Join(",", asValues) & ")"
        End Get
    End Property

    ''' <summary>
    ''' Nothing to release; the instance holds only managed arrays and strings.
    ''' </summary>
    Public Overrides Sub Dispose()
    End Sub

End Class

''' <summary>Bollinger Bands (ProgID OTIndi2008.CBollingerBands).</summary>
Public Class CBollingerBands
    Inherits CIndicatorCore

    ''' <summary>
    ''' Each subclass constructor only describes itself to CIndicatorCore; all the shared behaviour
    ''' comes from the base.
    ''' </summary>
    Public Sub New()
        ' "Deviations!" makes the second parameter fractional, so it ranges 0 to 100000 in 0.01
        ' steps and WarmupPeriod ignores it. As a price envelope, all three lines are drawn on the
        ' price path.
        MyBase.New("Bollinger Bands", "BOL", enuIndicatorType.enuIndicatorTypePriceEnvelope, New String() {"Periods", "Deviations!"}, New Single() {20, 2}, New String() {"Upper", "Middle", "Lower"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        ' Each Compute reads all six price series up front, whether or not its library call uses
        ' them. N is the record count, and Plot has already made sure it is not 0.
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Starts as Nothing and is not read after the call; no line of this class corresponds to
        ' it.
        Dim afW() As Single = Nothing
        ' The line arrays go to the library in line-name order Upper, Middle, Lower. P(0) is the
        ' whole-number period and F(1) the fractional deviation count.
        Return oLib.indBollingerBands(0, N, C, P(0), F(1), L(0), afW, L(1), L(2))
    End Function

End Class

''' <summary>Bull Power (ProgID OTIndi2008.CBullPower).</summary>
Public Class CBullPower
    Inherits CIndicatorCore

    Public Sub New()
        ' One period parameter with default 13. Zero-based indicators go on the full-scale
        ' plotting path.
        MyBase.New("Bull Power", "BULL", enuIndicatorType.enuIndicatorTypeZeroBased, New String() {"Periods"}, New Single() {13}, New String() {"Bull Power"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Uses the high and close series only; the library's result is this method's result.
        Return oLib.indBullPower(0, N, H, C, P(0), L(0))
    End Function

End Class

''' <summary>Commodity Channel Index (ProgID OTIndi2008.CCCI).</summary>
Public Class CCCI
    Inherits CIndicatorCore

    Public Sub New()
        ' The oscillator type sends this line to the full-scale path.
        MyBase.New("Commodity Channel Index", "CCI", enuIndicatorType.enuIndicatorTypeOscillator, New String() {"Periods"}, New Single() {14}, New String() {"CCI"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' High, low and close feed the single CCI line.
        Return oLib.indCCI(0, N, H, Lo, C, P(0), L(0))
    End Function

End Class

''' <summary>Chaikin Money Flow (ProgID OTIndi2008.CChaikinMoneyFlow).</summary>
Public Class CChaikinMoneyFlow
    Inherits CIndicatorCore

    Public Sub New()
        ' Default period 21, which is also what WarmupPeriod reports with the defaults.
        MyBase.New("Chaikin Money Flow", "CMF", enuIndicatorType.enuIndicatorTypeZeroBased, New String() {"Periods"}, New Single() {21}, New String() {"CMF"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Here the period comes before the price series in the argument list, unlike most calls in
        ' this file; argument order follows each library routine.
        Return oLib.indChaikinMoneyFlow(0, N, P(0), H, Lo, C, V, L(0))
    End Function

End Class

''' <summary>Chaikin Oscillator (ProgID OTIndi2008.CChaikinOsc).</summary>
Public Class CChaikinOsc
    Inherits CIndicatorCore

    Public Sub New()
        ' No parameters: ShortNameParam is "CHO", WarmupPeriod is 0 and ValidParameters always
        ' returns True.
        MyBase.New("Chaikin Oscillator", "CHO", enuIndicatorType.enuIndicatorTypeZeroBased, New String() {}, New Single() {}, New String() {"Chaikin Oscillator"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Uses high, low, close and volume with no period argument.
        Return oLib.indChaikinOsc(0, N, H, Lo, C, V, L(0))
    End Function

End Class

''' <summary>Chaikin Volatility (ProgID OTIndi2008.CChaikinVolatility).</summary>
Public Class CChaikinVolatility
    Inherits CIndicatorCore

    Public Sub New()
        MyBase.New("Chaikin Volatility", "CHV", enuIndicatorType.enuIndicatorTypeZeroBased, New String() {"Periods"}, New Single() {10}, New String() {"Chaikin Volatility"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' High and low only, with one period.
        Return oLib.indChaikinVolatility(0, N, H, Lo, P(0), L(0))
    End Function

End Class

''' <summary>Chande Momentum Oscillator (ProgID OTIndi2008.CChandeMomentum).</summary>
Public Class CChandeMomentum
    Inherits CIndicatorCore

    Public Sub New()
        ' A one-line oscillator, so GetEntryFilterData returns the same array for longs and
        ' shorts.
        MyBase.New("Chande Momentum Oscillator", "CMO", enuIndicatorType.enuIndicatorTypeOscillator, New String() {"Periods"}, New Single() {14}, New String() {"CMO"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' The second argument is N - 1 here, not N as in most Compute methods; a call copied
        ' between classes must keep each routine's own form.
        Return oLib.indChandeMomentumOscillator(0, N - 1, P(0), C, L(0))
    End Function

End Class

''' <summary>Choppiness Index (ProgID OTIndi2008.CChoppiness).</summary>
Public Class CChoppiness
    Inherits CIndicatorCore

    Public Sub New()
        MyBase.New("Choppiness Index", "CHOP", enuIndicatorType.enuIndicatorTypeOscillator, New String() {"Periods"}, New Single() {14}, New String() {"Choppiness"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' High, low and close with one period.
        Return oLib.indChoppiness(0, N, H, Lo, C, P(0), L(0))
    End Function

End Class

''' <summary>Commodity Selection Index (ProgID OTIndi2008.CCommoditySelectionIndex).</summary>
Public Class CCommoditySelectionIndex
    Inherits CIndicatorCore

    Public Sub New()
        ' Three fractional parameters follow Periods, so only Periods counts toward WarmupPeriod
        ' (14 by default). Commission defaults to 0, which is allowed for fractional parameters.
        MyBase.New("Commodity Selection Index", "CSI", enuIndicatorType.enuIndicatorTypeLevel, New String() {"Periods", "Margin!", "Big Point Value!", "Commission!"}, New Single() {14, 1000, 50, 0}, New String() {"CSI"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' The library order is Margin, Big Point Value, Periods, Commission, which differs from
        ' the parameter order. Reordering the constructor's names requires remapping these
        ' indices.
        Return oLib.indCommoditySelectionIndex(0, N, H, Lo, C, F(1), F(2), P(0), F(3), L(0))
    End Function

End Class

''' <summary>Detrended Price Oscillator (ProgID OTIndi2008.CDetrendedPriceOscillator).</summary>
Public Class CDetrendedPriceOscillator
    Inherits CIndicatorCore

    Public Sub New()
        ' Default period 20.
        MyBase.New("Detrended Price Oscillator", "DPO", enuIndicatorType.enuIndicatorTypeZeroBased, New String() {"Periods"}, New Single() {20}, New String() {"DPO"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Close only.
        Return oLib.indDetrendedPriceOscillator(0, N, C, P(0), L(0))
    End Function

End Class

''' <summary>Directional Index Minus (ProgID OTIndi2008.CDirectionalIndexMinus).</summary>
Public Class CDirectionalIndexMinus
    Inherits CIndicatorCore

    Public Sub New()
        ' The abbreviation contains an underscore and no spaces, so ShortNameParam reads
        ' "DI_MINUS(14)".
        MyBase.New("Directional Index Minus", "DI_MINUS", enuIndicatorType.enuIndicatorTypeOscillator, New String() {"Periods"}, New Single() {14}, New String() {"-DI"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Passes N - 1 as the second argument, like the other directional call below.
        Return oLib.indDirectionalIndexMinus(0, N - 1, P(0), H, Lo, C, L(0))
    End Function

End Class

''' <summary>Directional Index Plus (ProgID OTIndi2008.CDirectionalIndexPlus).</summary>
Public Class CDirectionalIndexPlus
    Inherits CIndicatorCore

    Public Sub New()
        MyBase.New("Directional Index Plus", "DI_PLUS", enuIndicatorType.enuIndicatorTypeOscillator, New String() {"Periods"}, New Single() {14}, New String() {"+DI"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Same argument form as the minus line: N - 1, the period, then high, low and close.
        Return oLib.indDirectionalIndexPlus(0, N - 1, P(0), H, Lo, C, L(0))
    End Function

End Class

''' <summary>Donchian Channels (ProgID OTIndi2008.CDonchianChannels).</summary>
Public Class CDonchianChannels
    Inherits CIndicatorCore

    Public Sub New()
        ' "Offset" has no "!", so it is a whole-number period parameter. It counts toward
        ' WarmupPeriod and must lie within 1 to 1000 for ValidParameters.
        MyBase.New("Donchian Channels", "DON", enuIndicatorType.enuIndicatorTypePriceEnvelope, New String() {"Periods", "Offset"}, New Single() {20, 0}, New String() {"Upper", "Lower"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Both whole-number parameters go through P; the outputs are Upper then Lower, so entry
        ' filters give Upper to longs and Lower to shorts.
        Return oLib.indDonchianChannels(0, N, H, Lo, P(0), P(1), L(0), L(1))
    End Function

End Class

''' <summary>Ease of Movement (ProgID OTIndi2008.CEaseofMovement).</summary>
Public Class CEaseofMovement
    Inherits CIndicatorCore

    Public Sub New()
        ' Zero-based type, full-scale path.
        MyBase.New("Ease of Movement", "EOM", enuIndicatorType.enuIndicatorTypeZeroBased, New String() {"Periods"}, New Single() {14}, New String() {"EOM"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' High, low and volume with one period.
        Return oLib.indEaseOfMovement(0, N, H, Lo, V, P(0), L(0))
    End Function

End Class

''' <summary>Exponential Moving Average (ProgID OTIndi2008.CExpMovAvg).</summary>
Public Class CExpMovAvg
    Inherits CIndicatorCore

    Public Sub New()
        ' Price-based, so the line is drawn on the price path with no scale call.
        MyBase.New("Exponential Moving Average", "EMA", enuIndicatorType.enuIndicatorTypePriceBased, New String() {"Periods"}, New Single() {20}, New String() {"EMA"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' A single period over closes.
        Return oLib.indExpMovAvg(0, N, C, P(0), L(0))
    End Function

End Class

''' <summary>Force Index (ProgID OTIndi2008.CForceIndex).</summary>
Public Class CForceIndex
    Inherits CIndicatorCore

    Public Sub New()
        ' No parameters, so this indicator's warmup is 0.
        MyBase.New("Force Index", "FI", enuIndicatorType.enuIndicatorTypeZeroBased, New String() {}, New Single() {}, New String() {"Force Index"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Close and volume only.
        Return oLib.indForceIndex(0, N, C, V, L(0))
    End Function

End Class

''' <summary>Forecast Oscillator (ProgID OTIndi2008.CForecastOscillator).</summary>
Public Class CForecastOscillator
    Inherits CIndicatorCore

    Public Sub New()
        ' Two period parameters and two lines. Both count toward warmup, so the defaults give 14.
        MyBase.New("Forecast Oscillator", "FO", enuIndicatorType.enuIndicatorTypeZeroBased, New String() {"Periods", "Trigger"}, New Single() {14, 3}, New String() {"Forecast Oscillator", "Trigger"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Passes N - 1 and both periods before the close series; L(1) receives the trigger line.
        Return oLib.indForecastOscillator(0, N - 1, P(0), P(1), C, L(0), L(1))
    End Function

End Class

''' <summary>Highest High (ProgID OTIndi2008.CHighestHigh).</summary>
Public Class CHighestHigh
    Inherits CIndicatorCore

    Public Sub New()
        ' Price-based single line over highs.
        MyBase.New("Highest High", "HH", enuIndicatorType.enuIndicatorTypePriceBased, New String() {"Periods"}, New Single() {20}, New String() {"Highest High"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' High series only.
        Return oLib.indHighestHigh(0, N, H, P(0), L(0))
    End Function

End Class

''' <summary>Inertia (ProgID OTIndi2008.CInertia).</summary>
Public Class CInertia
    Inherits CIndicatorCore

    Public Sub New()
        ' Three period parameters; WarmupPeriod reports the largest, 20 by default.
        MyBase.New("Inertia", "INERTIA", enuIndicatorType.enuIndicatorTypeOscillator, New String() {"RVI Periods", "StdDev Periods", "Regression Periods"}, New Single() {14, 10, 20}, New String() {"Inertia"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' High and low only; the three periods are passed in parameter order.
        Return oLib.indInertia(0, N, H, Lo, P(0), P(1), P(2), L(0))
    End Function

End Class

''' <summary>Keltner Channel (ProgID OTIndi2008.CKeltnerChannel).</summary>
Public Class CKeltnerChannel
    Inherits CIndicatorCore

    Public Sub New()
        ' A two-line envelope with Upper and Lower, so entry filters use separate arrays.
        MyBase.New("Keltner Channel", "KLT", enuIndicatorType.enuIndicatorTypePriceEnvelope, New String() {"Periods"}, New Single() {20}, New String() {"Upper", "Lower"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' High, low and close with one period.
        Return oLib.indKeltnerChannel(0, N, H, Lo, C, P(0), L(0), L(1))
    End Function

End Class

''' <summary>Klinger Oscillator (ProgID OTIndi2008.CKlingerOscillator).</summary>
Public Class CKlingerOscillator
    Inherits CIndicatorCore

    Public Sub New()
        ' One parameter but two lines: the KVO line and its trigger.
        MyBase.New("Klinger Oscillator", "KVO", enuIndicatorType.enuIndicatorTypeZeroBased, New String() {"Trigger Periods"}, New Single() {13}, New String() {"KVO", "Trigger"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' N - 1 form, with volume among the inputs; L(1) receives the trigger.
        Return oLib.indKlingerOscillator(0, N - 1, P(0), H, Lo, C, V, L(0), L(1))
    End Function

End Class

''' <summary>Linear Regression Curve (ProgID OTIndi2008.CLinearRegressionCurve).</summary>
Public Class CLinearRegressionCurve
    Inherits CIndicatorCore

    Public Sub New()
        ' Price-based regression line over closes.
        MyBase.New("Linear Regression Curve", "LRC", enuIndicatorType.enuIndicatorTypePriceBased, New String() {"Periods"}, New Single() {14}, New String() {"Regression Curve"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Close with one period.
        Return oLib.indLinearRegressionCurve(0, N, C, P(0), L(0))
    End Function

End Class

''' <summary>Linear Regression Line (ProgID OTIndi2008.CLinearRegressionLine).</summary>
Public Class CLinearRegressionLine
    Inherits CIndicatorCore

    Public Sub New()
        MyBase.New("Linear Regression Line", "LRL", enuIndicatorType.enuIndicatorTypePriceBased, New String() {"Periods"}, New Single() {14}, New String() {"Regression Line"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Same inputs as the regression curve but a different library routine.
        Return oLib.indLinearRegressionLine(0, N, C, P(0), L(0))
    End Function

End Class

''' <summary>Linear Regression Slope (ProgID OTIndi2008.CLinearRegressionSlope).</summary>
Public Class CLinearRegressionSlope
    Inherits CIndicatorCore

    Public Sub New()
        ' The slope is zero-based, so it goes on the full-scale path unlike the two regression
        ' lines above.
        MyBase.New("Linear Regression Slope", "LRS", enuIndicatorType.enuIndicatorTypeZeroBased, New String() {"Periods"}, New Single() {14}, New String() {"Slope"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Starts as Nothing and is not read after the call; only L(0) becomes the plotted line.
        Dim afLR() As Single = Nothing
        Return oLib.indLinearRegressionSlope(0, N, P(0), C, L(0), afLR)
    End Function

End Class

''' <summary>Linear Regression Slope Histogram (ProgID OTIndi2008.CLinearRegressionSlopeHist).</summary>
Public Class CLinearRegressionSlopeHist
    Inherits CIndicatorCore

    Public Sub New()
        ' Three period parameters; the defaults give a warmup of 26.
        MyBase.New("Linear Regression Slope Histogram", "LRSH", enuIndicatorType.enuIndicatorTypeZeroBased, New String() {"Periods", "MA Periods 1", "MA Periods 2"}, New Single() {14, 12, 26}, New String() {"Histogram"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Close with all three periods, in parameter order.
        Return oLib.indLinearRegressionSlopeHistogram(0, N, C, P(0), P(1), P(2), L(0))
    End Function

End Class

''' <summary>Lowest Low (ProgID OTIndi2008.CLowestLow).</summary>
Public Class CLowestLow
    Inherits CIndicatorCore

    Public Sub New()
        ' Price-based single line over lows.
        MyBase.New("Lowest Low", "LL", enuIndicatorType.enuIndicatorTypePriceBased, New String() {"Periods"}, New Single() {20}, New String() {"Lowest Low"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Low series only.
        Return oLib.indLowestLow(0, N, Lo, P(0), L(0))
    End Function

End Class

''' <summary>MACD (ProgID OTIndi2008.CMACD).</summary>
Public Class CMACD
    Inherits CIndicatorCore

    Public Sub New()
        ' Two periods and a single line; no signal line is produced here.
        MyBase.New("MACD", "MACD", enuIndicatorType.enuIndicatorTypeZeroBased, New String() {"Fast Periods", "Slow Periods"}, New Single() {12, 26}, New String() {"MACD"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Fast then slow period, in parameter order.
        Return oLib.indMACD(0, N, C, P(0), P(1), L(0))
    End Function

End Class

''' <summary>MACD Histogram (ProgID OTIndi2008.CMACDHistogram).</summary>
Public Class CMACDHistogram
    Inherits CIndicatorCore

    Public Sub New()
        ' MACD_HIST with three periods; the defaults give a warmup of 26.
        MyBase.New("MACD Histogram", "MACD_HIST", enuIndicatorType.enuIndicatorTypeZeroBased, New String() {"Fast Periods", "Slow Periods", "Signal Periods"}, New Single() {12, 26, 9}, New String() {"Histogram"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Fast, slow and signal periods in parameter order.
        Return oLib.indMACDHistogram(0, N, C, P(0), P(1), P(2), L(0))
    End Function

End Class

''' <summary>Market Facilitation Index (ProgID OTIndi2008.CMarketFacilitationIndex).</summary>
Public Class CMarketFacilitationIndex
    Inherits CIndicatorCore

    Public Sub New()
        ' No parameters; the abbreviation "MFI" is taken here, so the Money Flow Index below uses
        ' "MFIX".
        MyBase.New("Market Facilitation Index", "MFI", enuIndicatorType.enuIndicatorTypeLevel, New String() {}, New Single() {}, New String() {"MFI"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' High, low and volume, with no period.
        Return oLib.indMarketFacilitationIndex(0, N, H, Lo, V, L(0))
    End Function

End Class

''' <summary>Mass Index (ProgID OTIndi2008.CMassIndex).</summary>
Public Class CMassIndex
    Inherits CIndicatorCore

    Public Sub New()
        ' Two periods; the defaults give a warmup of 25.
        MyBase.New("Mass Index", "MASS", enuIndicatorType.enuIndicatorTypeLevel, New String() {"MA Periods", "Sum Periods"}, New Single() {9, 25}, New String() {"Mass Index"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' High and low, then the MA and sum periods.
        Return oLib.indMassIndex(0, N, H, Lo, P(0), P(1), L(0))
    End Function

End Class

''' <summary>Median Price (ProgID OTIndi2008.CMedianPrice).</summary>
Public Class CMedianPrice
    Inherits CIndicatorCore

    Public Sub New()
        ' No parameters, so the line starts with the first bar and warmup is 0.
        MyBase.New("Median Price", "MED", enuIndicatorType.enuIndicatorTypePriceBased, New String() {}, New Single() {}, New String() {"Median Price"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' High and low only.
        Return oLib.indMedianPrice(0, N, H, Lo, L(0))
    End Function

End Class

''' <summary>Momentum (ProgID OTIndi2008.CMomentum).</summary>
Public Class CMomentum
    Inherits CIndicatorCore

    Public Sub New()
        ' A single period over closes.
        MyBase.New("Momentum", "MOM", enuIndicatorType.enuIndicatorTypeZeroBased, New String() {"Periods"}, New Single() {14}, New String() {"Momentum"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Close with one period.
        Return oLib.indMomentum(0, N, C, P(0), L(0))
    End Function

End Class

''' <summary>Money Flow Index (ProgID OTIndi2008.CMoneyFlowIndex).</summary>
Public Class CMoneyFlowIndex
    Inherits CIndicatorCore

    Public Sub New()
        ' "MFIX" keeps ShortNameParam distinct from the Market Facilitation Index, which CompareTo
        ' would otherwise treat as equal for the same values.
        MyBase.New("Money Flow Index", "MFIX", enuIndicatorType.enuIndicatorTypeOscillator, New String() {"Periods"}, New Single() {14}, New String() {"Money Flow Index"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' High, low, close and volume, with the period last.
        Return oLib.indMoneyFlowIndex(0, N, H, Lo, C, V, P(0), L(0))
    End Function

End Class

''' <summary>Negative Volume Index (ProgID OTIndi2008.CNegVolIndex).</summary>
Public Class CNegVolIndex
    Inherits CIndicatorCore

    Public Sub New()
        ' Accumulation type, which goes on the full-scale path.
        MyBase.New("Negative Volume Index", "NVI", enuIndicatorType.enuIndicatorTypeAccumulation, New String() {}, New Single() {}, New String() {"NVI"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Close and volume, with no period.
        Return oLib.indNegVolumeIndex(0, N, C, V, L(0))
    End Function

End Class

''' <summary>On Balance Volume (ProgID OTIndi2008.COnBalanceVolume).</summary>
Public Class COnBalanceVolume
    Inherits CIndicatorCore

    Public Sub New()
        MyBase.New("On Balance Volume", "OBV", enuIndicatorType.enuIndicatorTypeAccumulation, New String() {}, New Single() {}, New String() {"OBV"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Close and volume only.
        Return oLib.indOnBalanceVol(0, N, C, V, L(0))
    End Function

End Class

''' <summary>Parabolic SAR (ProgID OTIndi2008.CParabolicSAR).</summary>
Public Class CParabolicSAR
    Inherits CIndicatorCore

    Public Sub New()
        ' Both parameters are fractional. WarmupPeriod is 0, the range is 0 to 100000 and
        ' ShortNameParam is "SAR(0.02,0.2)".
        MyBase.New("Parabolic SAR", "SAR", enuIndicatorType.enuIndicatorTypePriceBased, New String() {"Step!", "Maximum!"}, New Single() {0.02F, 0.2F}, New String() {"SAR"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Step and maximum go through F unrounded; CInt would turn both defaults into 0.
        Return oLib.indParabolicSAR(0, N, H, Lo, C, F(0), F(1), L(0))
    End Function

End Class

''' <summary>Percentage Volume Oscillator (ProgID OTIndi2008.CPercVolOscillator).</summary>
Public Class CPercVolOscillator
    Inherits CIndicatorCore

    Public Sub New()
        ' Two whole-number periods over volume.
        MyBase.New("Percentage Volume Oscillator", "PVO", enuIndicatorType.enuIndicatorTypeZeroBased, New String() {"Fast Periods", "Slow Periods"}, New Single() {12, 26}, New String() {"PVO"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Volume only, with fast then slow period.
        Return oLib.indPercentageVolumeOscillator(0, N, V, P(0), P(1), L(0))
    End Function

End Class

''' <summary>Positive Volume Index (ProgID OTIndi2008.CPosVolIndex).</summary>
Public Class CPosVolIndex
    Inherits CIndicatorCore

    Public Sub New()
        ' No parameters; accumulation type.
        MyBase.New("Positive Volume Index", "PVI", enuIndicatorType.enuIndicatorTypeAccumulation, New String() {}, New Single() {}, New String() {"PVI"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Close and volume.
        Return oLib.indPosVolumeIndex(0, N, C, V, L(0))
    End Function

End Class

''' <summary>Price Envelopes (ProgID OTIndi2008.CPriceEnvelopes).</summary>
Public Class CPriceEnvelopes
    Inherits CIndicatorCore

    Public Sub New()
        ' The abbreviation is "TB", so ShortNameParam reads "TB(20,5)". Percent is fractional, so
        ' only the period counts toward warmup.
        MyBase.New("Price Envelopes", "TB", enuIndicatorType.enuIndicatorTypePriceEnvelope, New String() {"Periods", "Percent!"}, New Single() {20, 5}, New String() {"Upper", "Lower"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' High and low with a whole-number period and a fractional percent, giving Upper then
        ' Lower.
        Return oLib.indPriceEnvelopes(0, N, H, Lo, P(0), F(1), L(0), L(1))
    End Function

End Class

''' <summary>Price Oscillator (ProgID OTIndi2008.CPriceOscillator).</summary>
Public Class CPriceOscillator
    Inherits CIndicatorCore

    Public Sub New()
        ' Short then long period, with defaults 10 and 20.
        MyBase.New("Price Oscillator", "PO", enuIndicatorType.enuIndicatorTypeZeroBased, New String() {"Short Periods", "Long Periods"}, New Single() {10, 20}, New String() {"Price Oscillator"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Close with both periods, in parameter order.
        Return oLib.indPriceOscillator(0, N, C, P(0), P(1), L(0))
    End Function

End Class

''' <summary>Price Rate of Change (ProgID OTIndi2008.CPriceRateChange).</summary>
Public Class CPriceRateChange
    Inherits CIndicatorCore

    Public Sub New()
        ' A single period, default 12.
        MyBase.New("Price Rate of Change", "ROC", enuIndicatorType.enuIndicatorTypeZeroBased, New String() {"Periods"}, New Single() {12}, New String() {"ROC"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Close with one period.
        Return oLib.indPriceRateOfChange(0, N, C, P(0), L(0))
    End Function

End Class

''' <summary>Random Walk Index (ProgID OTIndi2008.CRandomWalk).</summary>
Public Class CRandomWalk
    Inherits CIndicatorCore

    Public Sub New()
        ' Two lookbacks; with the defaults the warmup is 10.
        MyBase.New("Random Walk Index", "RWI", enuIndicatorType.enuIndicatorTypeLevel, New String() {"Minimum Lookback", "Maximum Lookback"}, New Single() {2, 10}, New String() {"RWI High", "RWI Low"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Starts as Nothing and is not read after the call; only the two RWI lines are plotted.
        Dim afSum() As Single = Nothing
        ' L(0) gets RWI High and L(1) gets RWI Low, so entry filters give High to longs and Low to
        ' shorts.
        Return oLib.indRandomWalk(0, N, H, Lo, C, P(0), P(1), L(0), L(1), afSum)
    End Function

End Class

''' <summary>Relative Strength Index (ProgID OTIndi2008.CRelStrengthIndex).</summary>
Public Class CRelStrengthIndex
    Inherits CIndicatorCore

    Public Sub New()
        ' A one-line oscillator with a period of 14.
        MyBase.New("Relative Strength Index", "RSI", enuIndicatorType.enuIndicatorTypeOscillator, New String() {"Periods"}, New Single() {14}, New String() {"RSI"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Close with one period.
        Return oLib.indRelStrengthIndex(0, N, C, P(0), L(0))
    End Function

End Class

''' <summary>
''' Relative Strength (ProgID OTIndi2008.CRelativeStrength): the percent return of the symbol over
''' Periods bars minus that of the reference symbol. The reference is the indicator's own symbol
''' (SetSymbol; "$SPX" when none is set, as OTLanguage2008's RelativeStrength defaults it), with the country,
''' exchange and type given there (else the symbol's), in the symbol's periodicity. Its bars are lined
''' up by date: each bar takes the reference's last close on or before its date; the bars before the
''' reference's first one stay 0.
''' </summary>
Public Class CRelativeStrength
    Inherits CIndicatorCore

    ''' <summary>
    ''' Fetched only while no symbol was set through SetSymbol.
    ''' </summary>
    Public Const DEFAULT_REFERENCE As String = "$SPX"

    Public Sub New()
        MyBase.New("Relative Strength", "RS", enuIndicatorType.enuIndicatorTypeLevel, New String() {"Periods"}, New Single() {14}, New String() {"Relative Strength"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        ' oRef is chosen once per Compute. Each call fetches the reference afresh through GetDPEx.
        Dim N As Integer = oDP.NumRec, oRef As INSDP
        If String.IsNullOrEmpty(Symbol) Then
            ' With no symbol set, the default reference uses the data packet's own country,
            ' exchange and type.
            oRef = oDP.GetDPEx(DEFAULT_REFERENCE, oDP.Country, oDP.Exchange, oDP.SymbolType, oDP.Periodicity, oDP.Compression)
        Else
            ' With a symbol set, the stored country, exchange and type are used; only periodicity
            ' and compression come from the data packet.
            oRef = oDP.GetDPEx(Symbol, Country, Exchange, SymbolType, oDP.Periodicity, oDP.Compression)
        End If
        ' A reference with no bars yields False, and Plot then draws nothing.
        If oRef Is Nothing OrElse oRef.NumRec = 0 Then Return False
        ' nRef = -1 means no reference bar is on or before the current bar yet. nFirst records the
        ' first bar that has one.
        Dim afRefClose(N - 1) As Single, nRef As Integer = -1, nFirst As Integer = -1
        ' A single forward pass over both series; it relies on both being in ascending date order.
        For i As Integer = 0 To N - 1
            ' Advances through every reference bar dated on or before bar i, so nRef ends at the
            ' last such bar. Reference bars 1 and 3 against symbol bars 1, 2, 3 and 4 give nRef
            ' values 0, 0, 1 and 1.
            Do While nRef + 1 < oRef.NumRec AndAlso oRef.Date(nRef + 1) <= oDP.Date(i)
                nRef += 1
            Loop
            ' Bars before the first reference bar keep 0 in afRefClose.
            If nRef >= 0 Then
                afRefClose(i) = oRef.Close(nRef)
                ' With symbol bars 0 to 3 and the first reference bar dated at symbol bar 1,
                ' nFirst becomes 1.
                If nFirst < 0 Then nFirst = i
            End If
        Next
        ' If every reference bar is dated after the last symbol bar, nothing lines up and the
        ' result is False.
        If nFirst < 0 Then Return False
        ' Allocated at full length, so the bars before nFirst keep 0 on the line.
        L(0) = New Single(N - 1) {}
        ' Starts at nFirst with count N - nFirst: with N = 4 and nFirst = 1, the library covers
        ' bars 1 to 3. The percent unit is fixed here and no parameter changes it.
        Return oLib.indRelativeStrength(nFirst, N - nFirst, P(0), enuUnitType.ePercent, oDP.ArrClose, afRefClose, L(0))
    End Function

End Class

''' <summary>Relative Volatility Index (ProgID OTIndi2008.CRelativeVolatilityIndex).</summary>
Public Class CRelativeVolatilityIndex
    Inherits CIndicatorCore

    Public Sub New()
        ' Two periods; with the defaults the warmup is 14.
        MyBase.New("Relative Volatility Index", "RVI", enuIndicatorType.enuIndicatorTypeOscillator, New String() {"Periods", "StdDev Periods"}, New Single() {14, 10}, New String() {"RVI"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Close with both periods.
        Return oLib.indRelativeVolatilityIndex(0, N, C, P(0), P(1), L(0))
    End Function

End Class

''' <summary>Running Average Price (ProgID OTIndi2008.CRunningAveragePrice).</summary>
Public Class CRunningAveragePrice
    Inherits CIndicatorCore

    Public Sub New()
        ' No parameters; price-based.
        MyBase.New("Running Average Price", "RAP", enuIndicatorType.enuIndicatorTypePriceBased, New String() {}, New Single() {}, New String() {"Running Average"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Close only.
        Return oLib.indRunningAveragePrice(0, N, C, L(0))
    End Function

End Class

''' <summary>Simple Moving Average (ProgID OTIndi2008.CSimpleMovAvg).</summary>
Public Class CSimpleMovAvg
    Inherits CIndicatorCore

    Public Sub New()
        ' The default 20 gives ShortNameParam "SMA(20)".
        MyBase.New("Simple Moving Average", "SMA", enuIndicatorType.enuIndicatorTypePriceBased, New String() {"Periods"}, New Single() {20}, New String() {"SMA"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' The same routine also serves CCOTNetLongs for its smoothing.
        Return oLib.indSimpleMovAvg(0, N, C, P(0), L(0))
    End Function

End Class

''' <summary>Standard Deviation (ProgID OTIndi2008.CStandardDev).</summary>
Public Class CStandardDev
    Inherits CIndicatorCore

    Public Sub New()
        ' Level type, on the full-scale path.
        MyBase.New("Standard Deviation", "STDDEV", enuIndicatorType.enuIndicatorTypeLevel, New String() {"Periods"}, New Single() {20}, New String() {"Standard Deviation"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Close with one period.
        Return oLib.indStdDev(0, N, C, P(0), L(0))
    End Function

End Class

''' <summary>Stochastics (ProgID OTIndi2008.CStochastics).</summary>
Public Class CStochastics
    Inherits CIndicatorCore

    Public Sub New()
        ' Three periods and two lines, %K and %D, so entry filters give %K to longs and %D to
        ' shorts.
        MyBase.New("Stochastics", "STO", enuIndicatorType.enuIndicatorTypeOscillator, New String() {"K Periods", "K Slowing", "D Periods"}, New Single() {14, 3, 3}, New String() {"%K", "%D"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' High, low and close, then K periods, K slowing and D periods in parameter order.
        Return oLib.indStochastic(0, N, H, Lo, C, P(0), P(1), P(2), L(0), L(1))
    End Function

End Class

''' <summary>Time Series Forecast (ProgID OTIndi2008.CTimeSeriesForecast).</summary>
Public Class CTimeSeriesForecast
    Inherits CIndicatorCore

    Public Sub New()
        ' Price-based forecast over closes.
        MyBase.New("Time Series Forecast", "TSF", enuIndicatorType.enuIndicatorTypePriceBased, New String() {"Periods"}, New Single() {14}, New String() {"TSF"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Passes N - 1 and the period before the close series.
        Return oLib.indTimeSeriesForecast(0, N - 1, P(0), C, L(0))
    End Function

End Class

''' <summary>Trading Channel Index (ProgID OTIndi2008.CTradingChannelIndex).</summary>
Public Class CTradingChannelIndex
    Inherits CIndicatorCore

    Public Sub New()
        ' Channel then average period; with the defaults the warmup is 21.
        MyBase.New("Trading Channel Index", "TCI", enuIndicatorType.enuIndicatorTypeOscillator, New String() {"Channel Periods", "Average Periods"}, New Single() {10, 21}, New String() {"TCI"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' High, low and close with both periods.
        Return oLib.indTradingChannelIndex(0, N, H, Lo, C, P(0), P(1), L(0))
    End Function

End Class

''' <summary>Trading Range (ProgID OTIndi2008.CTradingRange).</summary>
Public Class CTradingRange
    Inherits CIndicatorCore

    Public Sub New()
        ' No parameters; level type.
        MyBase.New("Trading Range", "TRA", enuIndicatorType.enuIndicatorTypeLevel, New String() {}, New Single() {}, New String() {"Trading Range"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' High and low only.
        Return oLib.indTradingRange(0, N, H, Lo, L(0))
    End Function

End Class

''' <summary>Trading Range to Close (ProgID OTIndi2008.CTradingRangeToClose).</summary>
Public Class CTradingRangeToClose
    Inherits CIndicatorCore

    Public Sub New()
        ' No parameters; level type.
        MyBase.New("Trading Range to Close", "TRC", enuIndicatorType.enuIndicatorTypeLevel, New String() {}, New Single() {}, New String() {"Range to Close"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' High, low and close.
        Return oLib.indTradingRangeToClose(0, N, H, Lo, C, L(0))
    End Function

End Class

''' <summary>Trend Intensity Index (ProgID OTIndi2008.CTrendIntensityIndex).</summary>
Public Class CTrendIntensityIndex
    Inherits CIndicatorCore

    Public Sub New()
        ' Major then minor period; the defaults give a warmup of 60.
        MyBase.New("Trend Intensity Index", "TII", enuIndicatorType.enuIndicatorTypeOscillator, New String() {"Major Periods", "Minor Periods"}, New Single() {60, 30}, New String() {"TII"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Close with both periods.
        Return oLib.indTrendIntensityIndex(0, N, C, P(0), P(1), L(0))
    End Function

End Class

''' <summary>Triangular Moving Average (ProgID OTIndi2008.CTriangularMovingAverage).</summary>
Public Class CTriangularMovingAverage
    Inherits CIndicatorCore

    Public Sub New()
        ' Price-based, with default period 20.
        MyBase.New("Triangular Moving Average", "TMA", enuIndicatorType.enuIndicatorTypePriceBased, New String() {"Periods"}, New Single() {20}, New String() {"TMA"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Close with one period.
        Return oLib.indTriangularMovingAverage(0, N, C, P(0), L(0))
    End Function

End Class

''' <summary>TRIX (ProgID OTIndi2008.CTrix).</summary>
Public Class CTrix
    Inherits CIndicatorCore

    Public Sub New()
        ' Zero-based, with one period.
        MyBase.New("TRIX", "TRIX", enuIndicatorType.enuIndicatorTypeZeroBased, New String() {"Periods"}, New Single() {14}, New String() {"TRIX"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Close with one period.
        Return oLib.indTrix(0, N, C, P(0), L(0))
    End Function

End Class

''' <summary>TRIX Momentum (ProgID OTIndi2008.CTrixMomentum).</summary>
Public Class CTrixMomentum
    Inherits CIndicatorCore

    Public Sub New()
        ' Abbreviation "TRIX_MOM", with one period.
        MyBase.New("TRIX Momentum", "TRIX_MOM", enuIndicatorType.enuIndicatorTypeZeroBased, New String() {"Periods"}, New Single() {14}, New String() {"TRIX Momentum"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Same inputs as TRIX, but a different library routine.
        Return oLib.indTrixMomentum(0, N, C, P(0), L(0))
    End Function

End Class

''' <summary>Typical Price (ProgID OTIndi2008.CTypicalPrice).</summary>
Public Class CTypicalPrice
    Inherits CIndicatorCore

    Public Sub New()
        ' No parameters; price-based.
        MyBase.New("Typical Price", "TYP", enuIndicatorType.enuIndicatorTypePriceBased, New String() {}, New Single() {}, New String() {"Typical Price"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' High, low and close.
        Return oLib.indTypicalPrice(0, N, H, Lo, C, L(0))
    End Function

End Class

''' <summary>Ultimate Oscillator (ProgID OTIndi2008.CUltimateOscillator).</summary>
Public Class CUltimateOscillator
    Inherits CIndicatorCore

    Public Sub New()
        ' Three periods; the defaults give a warmup of 28.
        MyBase.New("Ultimate Oscillator", "UO", enuIndicatorType.enuIndicatorTypeOscillator, New String() {"Periods 1", "Periods 2", "Periods 3"}, New Single() {7, 14, 28}, New String() {"Ultimate Oscillator"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' High, low and close with the three periods in parameter order.
        Return oLib.indUltimateOscillator(0, N, H, Lo, C, P(0), P(1), P(2), L(0))
    End Function

End Class

''' <summary>Vertical Horizontal Filter (ProgID OTIndi2008.CVerticalHorizontalFilter).</summary>
Public Class CVerticalHorizontalFilter
    Inherits CIndicatorCore

    Public Sub New()
        ' Default period 28.
        MyBase.New("Vertical Horizontal Filter", "VHF", enuIndicatorType.enuIndicatorTypeLevel, New String() {"Periods"}, New Single() {28}, New String() {"VHF"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Close only, with the period.
        Return oLib.indVerticalHorizontalFilter(0, N, C, P(0), L(0))
    End Function

End Class

''' <summary>Volume Accumulation (ProgID OTIndi2008.CVolAccumulation).</summary>
Public Class CVolAccumulation
    Inherits CIndicatorCore

    Public Sub New()
        ' Accumulation type with one period.
        MyBase.New("Volume Accumulation", "VACC", enuIndicatorType.enuIndicatorTypeAccumulation, New String() {"Periods"}, New Single() {14}, New String() {"Volume Accumulation"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' The only call here that uses the open series. The literal 0 after the period is fixed
        ' and no parameter controls it.
        Return oLib.indVolAccumulation(0, N, O, H, Lo, C, V, P(0), 0, L(0))
    End Function

End Class

''' <summary>Volume Oscillator (ProgID OTIndi2008.CVolOsc).</summary>
Public Class CVolOsc
    Inherits CIndicatorCore

    Public Sub New()
        ' Volume-based type, which is not a price type and so goes on the full-scale path.
        MyBase.New("Volume Oscillator", "VO", enuIndicatorType.enuIndicatorTypeVolumeBased, New String() {"Fast Periods", "Slow Periods"}, New Single() {5, 10}, New String() {"Volume Oscillator"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Volume with fast then slow period.
        Return oLib.indVolOsc(0, N, V, P(0), P(1), L(0))
    End Function

End Class

''' <summary>Volume Price Trend (ProgID OTIndi2008.CVolPriceTrend).</summary>
Public Class CVolPriceTrend
    Inherits CIndicatorCore

    Public Sub New()
        ' Default period 1, which is also the minimum a period may have.
        MyBase.New("Volume Price Trend", "VPT", enuIndicatorType.enuIndicatorTypeAccumulation, New String() {"Periods"}, New Single() {1}, New String() {"VPT"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Close and volume, with the period last.
        Return oLib.indVolumePriceTrend(0, N, C, V, P(0), L(0))
    End Function

End Class

''' <summary>Volatility Breakout (ProgID OTIndi2008.CVolatilityBreakout).</summary>
Public Class CVolatilityBreakout
    Inherits CIndicatorCore

    Public Sub New()
        ' Two periods; the defaults give a warmup of 14.
        MyBase.New("Volatility Breakout", "VB", enuIndicatorType.enuIndicatorTypeLevel, New String() {"Volatility Periods", "Range Periods"}, New Single() {14, 5}, New String() {"Volatility Breakout"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Uses the open series along with high, low and close.
        Return oLib.indVolatilityBreakout(0, N, O, H, Lo, C, P(0), P(1), L(0))
    End Function

End Class

''' <summary>Volatility Breakout Bands (ProgID OTIndi2008.CVolatilityBreakoutBands).</summary>
Public Class CVolatilityBreakoutBands
    Inherits CIndicatorCore

    Public Sub New()
        ' "Range!" is fractional, so only Periods counts toward warmup. As an envelope, Upper and
        ' Lower are drawn on the price path.
        MyBase.New("Volatility Breakout Bands", "VBB", enuIndicatorType.enuIndicatorTypePriceEnvelope, New String() {"Periods", "Range!"}, New Single() {14, 1}, New String() {"Upper", "Lower"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' The final argument is Nothing; only L(0) and L(1) are plotted.
        Return oLib.indVolatilityBreakoutRange(0, N, H, Lo, C, P(0), F(1), L(0), L(1), Nothing)
    End Function

End Class

''' <summary>Volatility Price Ratio (ProgID OTIndi2008.CVolatilityPriceRatio).</summary>
Public Class CVolatilityPriceRatio
    Inherits CIndicatorCore

    Public Sub New()
        ' Two periods; the defaults give a warmup of 14.
        MyBase.New("Volatility Price Ratio", "VPR", enuIndicatorType.enuIndicatorTypeLevel, New String() {"Volatility Periods", "Average Periods"}, New Single() {14, 5}, New String() {"Volatility/Price"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' High, low and close with both periods.
        Return oLib.indVolatilityPriceRatio(0, N, H, Lo, C, P(0), P(1), L(0))
    End Function

End Class

''' <summary>Volatility Ratio (ProgID OTIndi2008.CVolatilityRatio).</summary>
Public Class CVolatilityRatio
    Inherits CIndicatorCore

    Public Sub New()
        ' Level type with one period.
        MyBase.New("Volatility Ratio", "VR", enuIndicatorType.enuIndicatorTypeLevel, New String() {"Periods"}, New Single() {14}, New String() {"Volatility Ratio"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' High, low and close with the period.
        Return oLib.indVolatilityRatio(0, N, H, Lo, C, P(0), L(0))
    End Function

End Class

''' <summary>Williams %R (ProgID OTIndi2008.CWILLR).</summary>
Public Class CWILLR
    Inherits CIndicatorCore

    Public Sub New()
        ' A one-line oscillator; ShortNameParam reads "WILLR(14)".
        MyBase.New("Williams %R", "WILLR", enuIndicatorType.enuIndicatorTypeOscillator, New String() {"Periods"}, New Single() {14}, New String() {"%R"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' High, low and close with the period.
        Return oLib.indWillR(0, N, H, Lo, C, P(0), L(0))
    End Function

End Class

''' <summary>Weighted Close (ProgID OTIndi2008.CWeightedClose).</summary>
Public Class CWeightedClose
    Inherits CIndicatorCore

    Public Sub New()
        ' No parameters; price-based.
        MyBase.New("Weighted Close", "WCL", enuIndicatorType.enuIndicatorTypePriceBased, New String() {}, New Single() {}, New String() {"Weighted Close"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' High, low and close.
        Return oLib.indWeightedClose(0, N, H, Lo, C, L(0))
    End Function

End Class

''' <summary>Weighted Moving Average (ProgID OTIndi2008.CWeightedMovAvg).</summary>
Public Class CWeightedMovAvg
    Inherits CIndicatorCore

    Public Sub New()
        ' Price-based, with default period 20.
        MyBase.New("Weighted Moving Average", "WMA", enuIndicatorType.enuIndicatorTypePriceBased, New String() {"Periods"}, New Single() {20}, New String() {"WMA"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Close with one period.
        Return oLib.indWeightedMovAvg(0, N, C, P(0), L(0))
    End Function

End Class

''' <summary>Wilders Volatility (ProgID OTIndi2008.CWildersVolatility).</summary>
Public Class CWildersVolatility
    Inherits CIndicatorCore

    Public Sub New()
        ' The line is named "ATR" though the class name and abbreviation differ; LineName returns
        ' "ATR".
        MyBase.New("Wilders Volatility", "WVI", enuIndicatorType.enuIndicatorTypeLevel, New String() {"Periods"}, New Single() {14}, New String() {"ATR"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' High, low and close with the period.
        Return oLib.indWildersVolatility(0, N, H, Lo, C, P(0), L(0))
    End Function

End Class

''' <summary>Zero Lag Exponential Moving Average (ProgID OTIndi2008.CZeroLagExpMovAvg).</summary>
Public Class CZeroLagExpMovAvg
    Inherits CIndicatorCore

    Public Sub New()
        ' Price-based, with default period 20.
        MyBase.New("Zero Lag Exponential Moving Average", "ZEMA", enuIndicatorType.enuIndicatorTypePriceBased, New String() {"Periods"}, New Single() {20}, New String() {"ZEMA"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        Dim N As Integer = oDP.NumRec, O() As Single = oDP.ArrOpen, H() As Single = oDP.ArrHigh, Lo() As Single = oDP.ArrLow, C() As Single = oDP.ArrClose, V() As Single = oDP.ArrVolume
        ' Close with one period.
        Return oLib.indZeroLagExponentialMovingAverage(0, N, C, P(0), L(0))
    End Function

End Class

''' <summary>Floor Pivot (ProgID OTIndi2008.CFloorPivot).</summary>
Public Class CFloorPivot
    Inherits CIndicatorCore

    Public Sub New()
        ' No parameters and five lines, in the order that FloorPivots writes them: Pivot, R1, S1,
        ' R2, S2.
        MyBase.New("Floor Pivot", "PIVOT", enuIndicatorType.enuIndicatorTypePriceBased, New String() {}, New Single() {}, New String() {"Pivot", "R1", "S1", "R2", "S2"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        ' Bar-by-bar pivots: each bar uses the previous bar's high, low and close, and oLib is not
        ' used.
        Return FloorPivots(oDP, False, L)
    End Function

End Class

''' <summary>Floor Pivot Daily (ProgID OTIndi2008.CFloorPivotDaily).</summary>
Public Class CFloorPivotDaily
    Inherits CIndicatorCore

    Public Sub New()
        ' Same five lines as Floor Pivot, so FloorPivots finds five slots.
        MyBase.New("Floor Pivot Daily", "PIVOT_D", enuIndicatorType.enuIndicatorTypePriceBased, New String() {}, New Single() {}, New String() {"Pivot", "R1", "S1", "R2", "S2"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        ' Daily pivots: every bar of a day uses the previous day's range and last close; the first
        ' day's bars stay 0.
        Return FloorPivots(oDP, True, L)
    End Function

End Class

''' <summary>
''' Seasonality (ProgID OTIndi2008.CSeasonalityIndicator): the seasonal value of each bar's date, from
''' the data packet's seasonality calculation (CCalc_SeasonalityModule); False for a symbol without
''' seasonal values.
''' </summary>
Public Class CSeasonalityIndicator
    Inherits CIndicatorCore

    Public Sub New()
        ' No parameters; oscillator type, on the full-scale path.
        MyBase.New("Seasonality", "SEA", enuIndicatorType.enuIndicatorTypeOscillator, New String() {}, New Single() {}, New String() {"Seasonality"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        ' Only packets of type COTDPBase carry the seasonality calculation; any other INSDP makes
        ' the cast give Nothing and the result False.
        Dim oOTDP As COTDPBase = TryCast(oDP, COTDPBase)
        ' Checks that seasonal records exist before asking for the calculation; the long term and
        ' the empty parameter array are fixed.
        If oOTDP Is Nothing OrElse oOTDP.SeasonalityData() Is Nothing OrElse oOTDP.SeasonalityData().NumRecs = 0 Then Return False
        ' Clones the first result array, so later changes to the plotted line cannot reach the
        ' packet's calculation data.
        L(0) = CType(oOTDP.GetDPCalculation(enuDPCalculationType.DPCALC_SEASONALITY, enuTerm.enuTermLong, New Single() {}).ArraySingleData(0).Clone(), Single())
        ' Always True once the checks pass; the array's length comes from the calculation, not
        ' from N.
        Return True
    End Function

End Class

''' <summary>
''' COT Net Longs (ProgID OTIndi2008.CCOTNetLongs): the commercial traders' net long contracts of the
''' last weekly report on or before each bar; Periods above 0 gives their simple moving average over
''' that many bars. False for a symbol without COT reports.
''' </summary>
Public Class CCOTNetLongs
    Inherits CIndicatorCore

    Public Sub New()
        ' Default Periods 0, which selects the raw net-long values without smoothing.
        MyBase.New("COT Net Longs", "COT_NET", enuIndicatorType.enuIndicatorTypeZeroBased, New String() {"Periods"}, New Single() {0}, New String() {"Net Longs"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        ' Nothing means there are no COT reports or the packet is not a COTDPBase, and the
        ' indicator then reports failure.
        Dim afNet() As Single = CCOTNetLongs.CommercialNetLongs(oDP)
        If afNet Is Nothing Then Return False
        ' Any period below 1 after rounding (0, or 0.4 through CInt) returns the raw values.
        If P(0) < 1 Then
            ' A clone, because CommercialNetLongs returns the packet's own array.
            L(0) = CType(afNet.Clone(), Single())
            Return True
        End If
        ' Periods 4 averages the last four net-long values; afNet must cover all NumRec bars.
        Return oLib.indSimpleMovAvg(0, oDP.NumRec, afNet, P(0), L(0))
    End Function

    ''' <summary>The commercials' net longs of each bar (CCalc_DPCOTData); Nothing without COT reports.</summary>
    Friend Shared Function CommercialNetLongs(ByVal oDP As INSDP) As Single()
        ' Shared by both COT indicator classes; any packet that is not a COTDPBase yields Nothing.
        Dim oOTDP As COTDPBase = TryCast(oDP, COTDPBase)
        ' Nothing when the COT data is missing or has zero reports, so callers need only one null
        ' check.
        If oOTDP Is Nothing OrElse oOTDP.COTCmdtyData() Is Nothing OrElse oOTDP.COTCmdtyData().NumReports = 0 Then Return Nothing
        ' Returns the calculation's array itself, without a copy; callers must clone it before
        ' changing values, as CCOTNetLongs does.
        Return oOTDP.GetDPCalculation(enuDPCalculationType.DPCALC_COTDATA, enuTerm.enuTermLong, New Single() {}).ArraySingleData(0)
    End Function

End Class

''' <summary>
''' COT Index (ProgID OTIndi2008.CCOTIndex): where the commercials' net longs stand in their range over
''' the last Periods bars, 0 (lowest) to 100 (highest); 0 for a flat range and before Periods bars.
''' False for a symbol without COT reports.
''' </summary>
Public Class CCOTIndex
    Inherits CIndicatorCore

    Public Sub New()
        ' Oscillator type with default period 26, which is also its warmup.
        MyBase.New("COT Index", "COT_INDEX", enuIndicatorType.enuIndicatorTypeOscillator, New String() {"Periods"}, New Single() {26}, New String() {"COT Index"})
    End Sub

    Protected Overrides Function Compute(ByVal oDP As INSDP, ByVal oLib As INSIndicatorLib, ByVal L As Single()()) As Boolean
        ' This reads the packet's own net-long array without copying it; the loop below only reads
        ' it.
        Dim afNet() As Single = CCOTNetLongs.CommercialNetLongs(oDP), N As Integer = oDP.NumRec
        ' Without COT data, or with a period below 1, the result is False; a period of 0 would
        ' give an empty window.
        If afNet Is Nothing OrElse P(0) < 1 Then Return False
        ' A fresh array, so bars before index P(0) - 1 and flat windows stay 0.
        L(0) = New Single(N - 1) {}
        ' The first full window ends at index P(0) - 1. With N below P(0) the loop never runs and
        ' the line is all zeros.
        For i As Integer = P(0) - 1 To N - 1
            Dim fMin As Single = afNet(i), fMax As Single = afNet(i)
            ' The window covers the P(0) bars ending at i, the current bar included.
            For k As Integer = i - P(0) + 1 To i
                fMin = Math.Min(fMin, afNet(k)) : fMax = Math.Max(fMax, afNet(k))
            Next
            ' Example with Periods 3 and net longs 10, 30, 20: at i = 2, min 10 and max 30 give
            ' 100 * (20 - 10) / 20 = 50. Equal min and max leave 0 and avoid division by zero.
            If fMax > fMin Then L(0)(i) = 100 * (afNet(i) - fMin) / (fMax - fMin)
        Next
        ' True whenever COT data exists and the period is at least 1, even if no window was full.
        Return True
    End Function

End Class

''' <summary>
''' The library object of this plug-in DLL (OTIndicators2008.dll), which OTVotingEngine2008 modSDK looks up before
''' it registers the DLL's indicators.
''' </summary>
Public Class CIndicatorsLibrary
    Inherits CLibraryBase

    Public Overrides ReadOnly Property Name() As String
        Get
            ' A fixed name, independent of the class name, unlike CIndicatorCore.Name.
            Return "OTIndicators2008"
        End Get
    End Property
End Class
