Option Strict Off
Option Explicit On

''' <summary>
''' The next-pivot-point stop: exits a trade at the next pivot point of the chosen term. It has no
''' numeric parameters; its term is its setting. Trade plans treat it as a discretionary
''' (non-mechanical) exit.
''' </summary>
<Serializable()> Public Class CStops_NextPivotPoint
    Inherits CStopSettingsBase


    Public Overrides ReadOnly Property LibraryID() As Integer
        Get
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "NextPivotPoint"
        End Get
    End Property

    Public Overrides ReadOnly Property ShortName() As String
        Get
            Return "NPP"
        End Get
    End Property

    Public Overrides ReadOnly Property ShortNameParam() As String
        Get
            ' The term is written as its whole-number value, so a term of 2 gives "NPP(2)".
            Return "NPP(" & CInt(mnTerm) & ")"
        End Get
    End Property

    Public Overrides ReadOnly Property Abbreviation() As String
        Get
            Return "NPP"
        End Get
    End Property

    Public Overrides ReadOnly Property Description() As String
        Get
            Return "Next Pivot Point"
        End Get
    End Property

    Public Overrides ReadOnly Property Summary() As String
        Get
            Return "Exits at the next pivot point of the chosen term."
        End Get
    End Property

#Region " Parameters (none) "

    ''' <summary>
    ''' The setter ignores its value, so the count stays 0 and every indexed parameter member below
    ''' rejects any index.
    ''' </summary>
    Public Overrides Property NumParameters() As Integer
        Get
            Return 0
        End Get
        Set(ByVal Value As Integer)
        End Set
    End Property

    ''' <summary>
    ''' Builds the exception and leaves throwing it to the caller. The rejected index goes into the
    ''' exception's ActualValue.
    ''' </summary>
    Private Shared Function NoParameter(ByVal nIndex As Integer) As ArgumentOutOfRangeException
        Return New ArgumentOutOfRangeException("nIndex", nIndex, "NextPivotPoint has no parameters.")
    End Function

    Public Overrides ReadOnly Property ParameterName(ByVal nIndex As Integer) As String
        Get
            Throw NoParameter(nIndex)
        End Get
    End Property

    Public Overrides ReadOnly Property ParameterType(ByVal nIndex As Integer) As enuParamType
        Get
            Throw NoParameter(nIndex)
        End Get
    End Property

    Public Overrides Property ParameterValue(ByVal nIndex As Integer) As Single
        Get
            Throw NoParameter(nIndex)
        End Get
        Set(ByVal Value As Single)
            Throw NoParameter(nIndex)
        End Set
    End Property

    Public Overrides Property ParameterValueString(ByVal nIndex As Integer) As String
        Get
            Throw NoParameter(nIndex)
        End Get
        Set(ByVal Value As String)
            Throw NoParameter(nIndex)
        End Set
    End Property

    Public Overrides ReadOnly Property ParameterFixedValueString(ByVal nIndex As Integer) As String
        Get
            Throw NoParameter(nIndex)
        End Get
    End Property

    Public Overrides ReadOnly Property ParameterOptimized(ByVal nIndex As Integer) As Boolean
        Get
            Throw NoParameter(nIndex)
        End Get
    End Property

    Public Overrides ReadOnly Property ParameterMinValue(ByVal nIndex As Integer) As Single
        Get
            Throw NoParameter(nIndex)
        End Get
    End Property

    Public Overrides ReadOnly Property ParameterMaxValue(ByVal nIndex As Integer) As Single
        Get
            Throw NoParameter(nIndex)
        End Get
    End Property

    Public Overrides ReadOnly Property ParameterIncrementValue(ByVal nIndex As Integer) As Single
        Get
            Throw NoParameter(nIndex)
        End Get
    End Property

    Public Overrides ReadOnly Property ParameterFixedValue(ByVal nIndex As Integer) As Single
        Get
            Throw NoParameter(nIndex)
        End Get
    End Property

    Public Overrides ReadOnly Property ParameterDisplayMin(ByVal nIndex As Integer) As Single
        Get
            Throw NoParameter(nIndex)
        End Get
    End Property

    Public Overrides ReadOnly Property ParameterDisplayMax(ByVal nIndex As Integer) As Single
        Get
            Throw NoParameter(nIndex)
        End Get
    End Property

    Public Overrides Function ParameterDisplayEnum(ByVal nIndex As Integer, ByRef anValues() As Integer, ByRef asNames() As String) As Integer
        Throw NoParameter(nIndex)
    End Function

    Public Overrides ReadOnly Property ParameterUsesUnit(ByVal nIndex As Integer) As Boolean
        Get
            Throw NoParameter(nIndex)
        End Get
    End Property

    Public Overrides ReadOnly Property ParamAdjustable(ByVal nIndex As Integer) As Boolean
        Get
            Throw NoParameter(nIndex)
        End Get
    End Property

    ''' <summary>
    ''' An empty array rather than Nothing keeps this consistent with NumParameters = 0 for callers
    ''' that read its Length.
    ''' </summary>
    Public Overrides ReadOnly Property ArrParameterValue() As Single()
        Get
            Return New Single() {}
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 whatever afMaxParm holds.
    ''' </summary>
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' With nothing to check, the settings are always valid and any earlier error text is cleared.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        sErrorDescription = ""
        Return True
    End Function

#End Region

#Region " Lines "

    Public Overrides ReadOnly Property LineName(ByVal nIndex As Integer) As String
        Get
            ' The same name comes back for every index.
            Return "Next Pivot Point"
        End Get
    End Property

#End Region

#Region " Stop "

    Public Overrides ReadOnly Property TermUsed() As Boolean
        Get
            ' The term held in mnTerm is this stop's only setting and selects which zigzag pivots
            ' are read.
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property PriceBased() As Boolean
        Get
            ' The levels it produces are bar prices: the High or Low of a pivot bar.
            Return True
        End Get
    End Property

    ''' <summary>The term's zigzag pivots of oDP (PivotLow in array 0, PivotHigh in array 1), or Nothing.</summary>
    Private Function Pivots(ByVal oDP As INSDP) As INSCalculations
        ' A one-element array holding 0 is the parameter list handed to the zigzag calculation.
        Dim afParam() As Single = New Single() {0}
        ' Data without IOTDP gives Nothing, and both callers then fall back: CalculateExit leaves
        ' the exit bar unchanged and CalculateParam returns the entry value.
        If Not TypeOf oDP Is IOTDP Then Return Nothing
        Return DirectCast(oDP, IOTDP).GetDPCalculation(enuDPCalculationType.DPCALC_ZIGZAGS, mnTerm, afParam)
    End Function

    ''' <summary>
    ''' The first pivot after the entry that the bars confirm: a pivot high for a long trade, a pivot low for a short one.
    ''' The trade exits on the bar that confirms it, at the pivot's price, when that comes before the exit it has
    ''' (tExitInfo.nExitBar; none: the last bar).
    ''' </summary>
    Public Overrides Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As INSDP, ByVal oIndicators As INSIndicatorLib, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByRef anLongAdvisor() As Short, ByRef anShortAdvisor() As Short, ByRef tExitInfo As INSStops.TypeExitInfo)
        Dim oPivots As INSCalculations = Pivots(oDP)
        Dim nPivot As Integer
        ' The scan ends at the existing exit when that lies after the entry, clipped to the last
        ' record. Entry 100 with exit bar 150 and NumRec 120 gives 119. With no later exit the
        ' scan ends at NumRec - 1.
        Dim nLastRec As Integer = If(tExitInfo.nExitBar > lEntryRec, Math.Min(tExitInfo.nExitBar, oDP.NumRec - 1), oDP.NumRec - 1)
        ' These three fields are set before the pivot check, so they are filled even when no pivot
        ' data exists.
        tExitInfo.bActive = mbActive
        tExitInfo.nActiveBar = lEntryRec
        tExitInfo.fThreshold = 0
        If oPivots Is Nothing Then Exit Sub
        For lRec As Integer = lEntryRec + 1 To nLastRec
            ' Array 1 (pivot highs) is read for a long trade and array 0 (pivot lows) for a short
            ' one. The value at lRec is a bar index, which is then used to read that bar's price.
            nPivot = oPivots.IntegerData(If(bLong, 1S, 0S), lRec)
            ' Only a pivot bar later than the entry counts. With entry 100, bar 105 still
            ' reporting pivot 97 is skipped; bar 108 reporting 103 exits at bar 108, at High(103)
            ' for a long trade.
            If nPivot > lEntryRec Then
                tExitInfo.nExitBar = lRec
                tExitInfo.nSigExit = enuStops.enuStopNextPivot
                tExitInfo.fCurrentProfitLevel = If(bLong, oDP.High(nPivot), oDP.Low(nPivot))
                ' The next level equals the current one because the exit is final once found.
                tExitInfo.fNextProfitLevel = tExitInfo.fCurrentProfitLevel
                Exit Sub
            End If
        Next lRec
    End Sub

    ''' <summary>The level at lEndRec: the last pivot high (long) or low (short) confirmed by then; the entry value before the first.</summary>
    Public Overrides Sub CalculateParam(ByVal fEntryValue As Single, ByRef fStopLevel As Single, ByVal oDP As INSDP, ByVal oIndicators As INSIndicatorLib, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean)
        Dim oPivots As INSCalculations = Pivots(oDP)
        ' -1 marks "no pivot yet". An lEndRec outside 0 to NumRec - 1 keeps it, so the entry value
        ' is returned.
        Dim nPivot As Integer = -1
        If Not oPivots Is Nothing AndAlso lEndRec >= 0 AndAlso lEndRec < oDP.NumRec Then nPivot = oPivots.IntegerData(If(bLong, 1S, 0S), lEndRec)
        ' Any negative pivot index, including one reported by the series itself, falls back to
        ' fEntryValue rather than reading a price at a negative bar.
        fStopLevel = If(nPivot < 0, fEntryValue, If(bLong, oDP.High(nPivot), oDP.Low(nPivot)))
    End Sub

    ''' <summary>Each trade of oSignals gets a line at its exit pivot's price, from its entry to the bar that exits it.</summary>
    Public Overrides Sub Plot(ByVal oDP As INSDP, ByVal oSignals As IOTSignals, ByVal oIndicators As INSIndicatorLib, ByVal oPlot As IOTSystemPlot, ByRef anLongAdvisor() As Short, ByRef anShortAdvisor() As Short)
        Dim lRec As Integer, lEntryRec As Integer, lExitRec As Integer, nNextEntryRec As Integer, nLastExitRec As Integer
        Dim fEntryValue As Single
        Dim bLong As Boolean
        Dim tExit As INSStops.TypeExitInfo
        Do While oSignals.GetNextTradeEx(lRec, lEntryRec, lExitRec, nNextEntryRec, nLastExitRec, fEntryValue, bLong)
            ' Each trade gets fresh exit info holding only its recorded exit bar. CalculateExit
            ' therefore scans no further than that bar, and nSigExit stays at its default unless a
            ' pivot is found.
            tExit = New INSStops.TypeExitInfo With {.nExitBar = lExitRec}
            ' bCloseThruStop is passed as False; CalculateExit does not read it.
            CalculateExit(bLong, oDP, oIndicators, lEntryRec, fEntryValue, False, anLongAdvisor, anShortAdvisor, tExit)
            ' Trades that exit before a pivot confirms get no line. Otherwise a flat line runs
            ' from the entry bar to the confirming bar at the pivot price.
            If tExit.nSigExit = enuStops.enuStopNextPivot Then oPlot.PlotPriceLine(lEntryRec, tExit.fCurrentProfitLevel, tExit.nExitBar, tExit.fCurrentProfitLevel, mnLineColor, mnLineStyle, mnLineWidth)
            ' The loop stops when the returned entry lies before the search start, so it cannot go
            ' back to an earlier trade.
            If lEntryRec < lRec Then Exit Do
            ' The next search starts one bar past this entry, so the same trade is not returned
            ' twice.
            lRec = lEntryRec + 1
        Loop
    End Sub

#End Region

End Class
