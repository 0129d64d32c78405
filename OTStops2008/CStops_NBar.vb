Option Strict Off
Option Explicit On

''' <summary>
''' The N-bar stop: exits a trade on the close of the bar that lies its one parameter, Bars, after the
''' entry bar (the NN Score block's "N-Bar" target).
''' </summary>
<Serializable()> Public Class CStops_NBar
    Inherits CStopSettingsBase

    ''' <summary>
    ''' Bars defaults to 10, the same as ParameterFixedValue. It is held as a Single, and
    ''' CalculateExit rounds it with CInt, which rounds halves to even: 2.5 gives 2 and 3.5 gives 4.
    ''' </summary>
    Private mfBars As Single = 10

    Public Overrides ReadOnly Property LibraryID() As Integer
        Get
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "NBar"
        End Get
    End Property

    Public Overrides ReadOnly Property ShortName() As String
        Get
            Return "NBar"
        End Get
    End Property

    Public Overrides ReadOnly Property ShortNameParam() As String
        Get
            ' For example, this gives "NBar(10)". CompareTo sorts stops by this text.
            Return "NBar(" & mfBars & ")"
        End Get
    End Property

    Public Overrides ReadOnly Property Abbreviation() As String
        Get
            Return "NBar"
        End Get
    End Property

    Public Overrides ReadOnly Property Description() As String
        Get
            Return "N-Bar"
        End Get
    End Property

    Public Overrides ReadOnly Property Summary() As String
        Get
            Return "Exits a given number of bars after the entry."
        End Get
    End Property

#Region " Parameters "

    ''' <summary>
    ''' The setter ignores its value, so the count is always 1.
    ''' </summary>
    Public Overrides Property NumParameters() As Integer
        Get
            Return 1
        End Get
        Set(ByVal Value As Integer)
        End Set
    End Property

    ''' <summary>
    ''' Any index other than 0 throws. ParameterValueString, ParameterFixedValueString and the
    ''' display bounds reach this check through the members they call.
    ''' </summary>
    Private Shared Sub CheckIndex(ByVal nIndex As Integer)
        If nIndex <> 0 Then Throw New ArgumentOutOfRangeException("nIndex", nIndex, "NBar has one parameter.")
    End Sub

    Public Overrides ReadOnly Property ParameterName(ByVal nIndex As Integer) As String
        Get
            CheckIndex(nIndex)
            Return "Bars"
        End Get
    End Property

    Public Overrides ReadOnly Property ParameterType(ByVal nIndex As Integer) As enuParamType
        Get
            CheckIndex(nIndex)
            Return enuParamType.eInteger
        End Get
    End Property

    Public Overrides Property ParameterValue(ByVal nIndex As Integer) As Single
        Get
            CheckIndex(nIndex)
            Return mfBars
        End Get
        Set(ByVal Value As Single)
            CheckIndex(nIndex)
            mfBars = Value
        End Set
    End Property

    Public Overrides Property ParameterValueString(ByVal nIndex As Integer) As String
        Get
            ' CStr of a Single drops a whole number's decimals, so 10 becomes "10".
            Return CStr(ParameterValue(nIndex))
        End Get
        Set(ByVal Value As String)
            ' CSng parses with the current culture and throws on non-numeric text. No range is
            ' checked here, so "0" is stored and only ValidParameters reports it.
            ParameterValue(nIndex) = CSng(Value)
        End Set
    End Property

    Public Overrides ReadOnly Property ParameterFixedValueString(ByVal nIndex As Integer) As String
        Get
            Return CStr(ParameterFixedValue(nIndex))
        End Get
    End Property

    Public Overrides ReadOnly Property ParameterOptimized(ByVal nIndex As Integer) As Boolean
        Get
            CheckIndex(nIndex)
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property ParameterMinValue(ByVal nIndex As Integer) As Single
        Get
            CheckIndex(nIndex)
            ' Together with the maximum and increment, this gives the range 1 to 1000 in steps of
            ' 1.
            Return 1
        End Get
    End Property

    Public Overrides ReadOnly Property ParameterMaxValue(ByVal nIndex As Integer) As Single
        Get
            CheckIndex(nIndex)
            Return 1000
        End Get
    End Property

    Public Overrides ReadOnly Property ParameterIncrementValue(ByVal nIndex As Integer) As Single
        Get
            CheckIndex(nIndex)
            Return 1
        End Get
    End Property

    Public Overrides ReadOnly Property ParameterFixedValue(ByVal nIndex As Integer) As Single
        Get
            CheckIndex(nIndex)
            Return 10
        End Get
    End Property

    Public Overrides ReadOnly Property ParameterDisplayMin(ByVal nIndex As Integer) As Single
        Get
            Return ParameterMinValue(nIndex)
        End Get
    End Property

    Public Overrides ReadOnly Property ParameterDisplayMax(ByVal nIndex As Integer) As Single
        Get
            Return ParameterMaxValue(nIndex)
        End Get
    End Property

    ''' <summary>
    ''' There are no enumerated display values: the arrays are left untouched and the count returned
    ''' is 0.
    ''' </summary>
    Public Overrides Function ParameterDisplayEnum(ByVal nIndex As Integer, ByRef anValues() As Integer, ByRef asNames() As String) As Integer
        CheckIndex(nIndex)
        Return 0
    End Function

    Public Overrides ReadOnly Property ParameterUsesUnit(ByVal nIndex As Integer) As Boolean
        Get
            CheckIndex(nIndex)
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property ParamAdjustable(ByVal nIndex As Integer) As Boolean
        Get
            CheckIndex(nIndex)
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property ArrParameterValue() As Single()
        Get
            ' A new array is returned on each call, so changing it does not change mfBars.
            Return New Single() {mfBars}
        End Get
    End Property

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        ' No warm-up bars are needed, because the exit depends only on the entry bar.
        Return 0
    End Function

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        ' Only the lower bound is checked here. For example, 0.5 fails with this message, and a
        ' valid value gets an empty description.
        sErrorDescription = If(mfBars >= 1, "", "Bars must be at least 1.")
        Return mfBars >= 1
    End Function

#End Region

#Region " Lines "

    Public Overrides ReadOnly Property LineName(ByVal nIndex As Integer) As String
        Get
            Return "N-Bar"
        End Get
    End Property

#End Region

#Region " Stop "

    Public Overrides ReadOnly Property TermUsed() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property PriceBased() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>The trade exits on the close of bar lEntryRec + Bars, when that comes before the exit it has (tExitInfo.nExitBar; none: the last bar).</summary>
    Public Overrides Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As INSDP, ByVal oIndicators As INSIndicatorLib, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByRef anLongAdvisor() As Short, ByRef anShortAdvisor() As Short, ByRef tExitInfo As INSStops.TypeExitInfo)
        ' For example, an entry at bar 100 with Bars 10 exits on bar 110.
        Dim nExitRec As Integer = lEntryRec + CInt(mfBars)
        ' If an earlier exit lies after the entry, the limit is that exit capped at the last
        ' record; otherwise it is the last record. With 500 records, an existing exit at 105 keeps
        ' 105, an existing exit at 120 yields 110, and 0 allows up to 499.
        Dim nLastRec As Integer = If(tExitInfo.nExitBar > lEntryRec, Math.Min(tExitInfo.nExitBar, oDP.NumRec - 1), oDP.NumRec - 1)
        ' Active status, active bar and threshold are set even when this stop does not exit.
        tExitInfo.bActive = mbActive
        tExitInfo.nActiveBar = lEntryRec
        tExitInfo.fThreshold = 0
        ' When the N-bar exit falls beyond the limit, nExitBar and nSigExit keep their previous
        ' values.
        If nExitRec > nLastRec Then Exit Sub
        tExitInfo.nExitBar = nExitRec
        ' nSigExit records that this stop caused the exit.
        tExitInfo.nSigExit = enuStops.enuStopNBar
    End Sub

    ''' <summary>The stop has no price level: the entry value.</summary>
    Public Overrides Sub CalculateParam(ByVal fEntryValue As Single, ByRef fStopLevel As Single, ByVal oDP As INSDP, ByVal oIndicators As INSIndicatorLib, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean)
        ' The stop has no price of its own, so it reports the entry value as its level.
        fStopLevel = fEntryValue
    End Sub

    ''' <summary>The stop draws nothing: its exit is a bar, not a price.</summary>
    Public Overrides Sub Plot(ByVal oDP As INSDP, ByVal oSignals As IOTSignals, ByVal oIndicators As INSIndicatorLib, ByVal oPlot As IOTSystemPlot, ByRef anLongAdvisor() As Short, ByRef anShortAdvisor() As Short)
    End Sub

#End Region

End Class
