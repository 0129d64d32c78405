Option Strict Off
Option Explicit On

''' <summary>
''' What the stops of this library keep alike: enabled and active, free (not proprietary), compiled, drawn as stops,
''' with no threshold and not a stop-loss; one plot line with its colour, style and width, the symbol the
''' stop is set on, and the stop settings that the trade plans set (close price, unit, entry calculation, term).
''' </summary>
<Serializable()> Public MustInherit Class CStopSettingsBase
    Inherits CStopBase

    ''' <summary>
    ''' The line colour starts equal to LineColorDefault, so a new stop draws with the default
    ''' colour.
    ''' </summary>
    Protected mnLineColor As Integer = &HFF
    Protected mnLineStyle As enuLineStyle
    ''' <summary>
    ''' The line width starts equal to LineWidthDefault.
    ''' </summary>
    Protected mnLineWidth As Short = 1
    Protected mbUseClosePrice As Boolean
    Protected mnUnit As enuPriceUnit
    Protected mnEntryCalcOption As INSStops.enuEntryCalcOptions
    ''' <summary>
    ''' Short term is the default. CStops_NBar reports TermUsed as False but still stores the value.
    ''' </summary>
    Protected mnTerm As enuTerm = enuTerm.enuTermShort
    ''' <summary>
    ''' These are empty strings rather than Nothing, so the symbol properties return "" before
    ''' SetSymbol is called.
    ''' </summary>
    Protected msSymbol As String = ""
    Protected msCountry As String = ""
    Protected msExchange As String = ""
    Protected mnSymbolType As enuSymbolType
    ''' <summary>
    ''' New stops start enabled and active. CStops_NBar copies mbActive into the exit info it
    ''' returns.
    ''' </summary>
    Protected mbEnabled As Boolean = True
    Protected mbActive As Boolean = True

    Public Overrides ReadOnly Property Proprietary() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Property Enabled() As Boolean
        Get
            Return mbEnabled
        End Get
        Set(ByVal Value As Boolean)
            mbEnabled = Value
        End Set
    End Property

    Public Overrides ReadOnly Property SignalsBased() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property PlotType() As enuPlotType
        Get
            Return enuPlotType.enuPlotTypeStops
        End Get
    End Property

    Public Overrides ReadOnly Property StopLossType() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property CalcOptionUsed() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property ActiveOptionUsed() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Property Active() As Boolean
        Get
            Return mbActive
        End Get
        Set(ByVal Value As Boolean)
            mbActive = Value
        End Set
    End Property

    Public Overrides ReadOnly Property Compiled() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property HasThreshold() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>The stop has no threshold.</summary>
    Public Overrides Sub CalculateThreshold(ByVal fEntryValue As Single, ByRef fThreshold As Single, ByVal oDP As INSDP, ByVal oIndicators As INSIndicatorLib, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean)
        ' fThreshold is zeroed so callers always read 0, which agrees with HasThreshold being
        ' False.
        fThreshold = 0
    End Sub

    ''' <summary>
    ''' There is a single line, so every line property ignores nIndex: any index reads and writes
    ''' the same colour, style and width.
    ''' </summary>
    Public Overrides ReadOnly Property NumLines() As Integer
        Get
            Return 1
        End Get
    End Property

    ''' <summary>
    ''' nIndex is ignored; every index shares this one colour.
    ''' </summary>
    Public Overrides Property LineColor(ByVal nIndex As Integer) As Integer
        Get
            Return mnLineColor
        End Get
        Set(ByVal Value As Integer)
            mnLineColor = Value
        End Set
    End Property

    Public Overrides ReadOnly Property LineColorDefault(ByVal nIndex As Integer) As Integer
        Get
            Return &HFF
        End Get
    End Property

    Public Overrides ReadOnly Property LineStyleDefault(ByVal nIndex As Integer) As enuLineStyle
        Get
            Return enuLineStyle.enuLineStyleSolid
        End Get
    End Property

    Public Overrides ReadOnly Property LineWidthDefault(ByVal nIndex As Integer) As Short
        Get
            Return 1
        End Get
    End Property

    Public Overrides Property LineStyle(ByVal nIndex As Integer) As enuLineStyle
        Get
            Return mnLineStyle
        End Get
        Set(ByVal Value As enuLineStyle)
            mnLineStyle = Value
        End Set
    End Property

    Public Overrides Property LineWidth(ByVal nIndex As Integer) As Short
        Get
            Return mnLineWidth
        End Get
        Set(ByVal Value As Short)
            mnLineWidth = Value
        End Set
    End Property

    ''' <summary>
    ''' The four values are only stored; nothing is recalculated when the symbol changes.
    ''' </summary>
    Public Overrides Sub SetSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
        msSymbol = sSymbol
        msCountry = sCountry
        msExchange = sExchange
        mnSymbolType = nSymbolType
    End Sub

    Public Overrides ReadOnly Property Symbol() As String
        Get
            Return msSymbol
        End Get
    End Property

    Public Overrides ReadOnly Property Country() As String
        Get
            Return msCountry
        End Get
    End Property

    Public Overrides ReadOnly Property Exchange() As String
        Get
            Return msExchange
        End Get
    End Property

    Public Overrides ReadOnly Property SymbolType() As enuSymbolType
        Get
            Return mnSymbolType
        End Get
    End Property

    ''' <summary>
    ''' Stops sort case-insensitively by ShortNameParam as text. For example, NBar(5) sorts after
    ''' NBar(10) because "5" follows "1". The other object must be a CPlottableBase.
    ''' </summary>
    Public Overrides Function CompareTo(ByVal oPlottable As INSPlottable) As Integer
        Return String.Compare(Me.ShortNameParam, CType(oPlottable, CPlottableBase).ShortNameParam, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' There is nothing to release, because every field is a value or a string.
    ''' </summary>
    Public Overrides Sub Dispose()
    End Sub

    ''' <summary>
    ''' The close-price, unit, entry-calculation and term settings are stored for the trade plans.
    ''' No code in this class reads them.
    ''' </summary>
    Public Overrides Property UseClosePrice() As Boolean
        Get
            Return mbUseClosePrice
        End Get
        Set(ByVal Value As Boolean)
            mbUseClosePrice = Value
        End Set
    End Property

    Public Overrides Property Unit() As enuPriceUnit
        Get
            Return mnUnit
        End Get
        Set(ByVal Value As enuPriceUnit)
            mnUnit = Value
        End Set
    End Property

    Public Overrides Property EntryCalcOption() As INSStops.enuEntryCalcOptions
        Get
            Return mnEntryCalcOption
        End Get
        Set(ByVal Value As INSStops.enuEntryCalcOptions)
            mnEntryCalcOption = Value
        End Set
    End Property

    Public Overrides Property Term() As enuTerm
        Get
            Return mnTerm
        End Get
        Set(ByVal Value As enuTerm)
            mnTerm = Value
        End Set
    End Property

End Class
