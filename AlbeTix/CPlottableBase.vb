Option Strict Off
Option Explicit On

''' <summary>
''' Base of everything that plots on a chart (indicators, systems, stops): the INSPlottable members
''' are supplied by the subclass; the template members below tell which line property a plottable
''' gives itself, and with which value.
''' </summary>
Public MustInherit Class CPlottableBase
	Implements INSPlottable

	''' <summary>
	''' Each INSPlottable member mapped here is MustOverride, so a concrete plottable must implement
	''' every one of them. The class itself supplies only the line-property template members and
	''' ParametersDescription below, and those are built on these abstract members.
	''' </summary>
	Public MustOverride ReadOnly Property LibraryID() As Integer Implements INSPlottable.LibraryID
	Public MustOverride ReadOnly Property Name() As String Implements INSPlottable.Name
	''' <summary>
	''' Parameter-indexed members take nIndex from 0 to NumParameters - 1, which is the range
	''' ParametersDescription walks when it calls ParameterValueString.
	''' </summary>
	Public MustOverride ReadOnly Property ParameterName(ByVal nIndex As Integer) As String Implements INSPlottable.ParameterName
	''' <summary>
	''' Read by the default LineColorChanged, so a subclass that leaves LineColorChanged alone
	''' reports this value as its given colour.
	''' </summary>
	Public MustOverride Property LineColor(ByVal nIndex As Integer) As Integer Implements INSPlottable.LineColor
	Public MustOverride ReadOnly Property LineColorDefault(ByVal nIndex As Integer) As Integer Implements INSPlottable.LineColorDefault
	Public MustOverride ReadOnly Property Proprietary() As Boolean Implements INSPlottable.Proprietary
	Public MustOverride Property Enabled() As Boolean Implements INSPlottable.Enabled
	Public MustOverride ReadOnly Property ShortName() As String Implements INSPlottable.ShortName
	Public MustOverride ReadOnly Property Abbreviation() As String Implements INSPlottable.Abbreviation
	Public MustOverride ReadOnly Property Description() As String Implements INSPlottable.Description
	Public MustOverride ReadOnly Property Summary() As String Implements INSPlottable.Summary
	Public MustOverride ReadOnly Property SignalsBased() As Boolean Implements INSPlottable.SignalsBased
	''' <summary>
	''' ParametersDescription reads this count on every call. A count of 0 or less makes its loop
	''' run zero times and its result empty.
	''' </summary>
	Public MustOverride Property NumParameters() As Integer Implements INSPlottable.NumParameters
	Public MustOverride ReadOnly Property ParameterType(ByVal nIndex As Integer) As enuParamType Implements INSPlottable.ParameterType
	Public MustOverride Property ParameterValue(ByVal nIndex As Integer) As Single Implements INSPlottable.ParameterValue
	''' <summary>
	''' ParametersDescription joins these strings exactly as returned. An empty string still takes
	''' its own slot, so it shows up as an empty entry between commas.
	''' </summary>
	Public MustOverride Property ParameterValueString(ByVal nIndex As Integer) As String Implements INSPlottable.ParameterValueString
	Public MustOverride ReadOnly Property ParameterFixedValueString(ByVal nIndex As Integer) As String Implements INSPlottable.ParameterFixedValueString
	Public MustOverride ReadOnly Property ParameterOptimized(ByVal nIndex As Integer) As Boolean Implements INSPlottable.ParameterOptimized
	Public MustOverride ReadOnly Property ParameterMinValue(ByVal nIndex As Integer) As Single Implements INSPlottable.ParameterMinValue
	Public MustOverride ReadOnly Property ParameterMaxValue(ByVal nIndex As Integer) As Single Implements INSPlottable.ParameterMaxValue
	Public MustOverride ReadOnly Property ParameterIncrementValue(ByVal nIndex As Integer) As Single Implements INSPlottable.ParameterIncrementValue
	Public MustOverride ReadOnly Property ParameterFixedValue(ByVal nIndex As Integer) As Single Implements INSPlottable.ParameterFixedValue
	Public MustOverride ReadOnly Property ParameterDisplayMin(ByVal nIndex As Integer) As Single Implements INSPlottable.ParameterDisplayMin
	Public MustOverride ReadOnly Property ParameterDisplayMax(ByVal nIndex As Integer) As Single Implements INSPlottable.ParameterDisplayMax
	Public MustOverride Function ParameterDisplayEnum(ByVal nIndex As Integer, ByRef anValues() As Integer, ByRef asNames() As String) As Integer Implements INSPlottable.ParameterDisplayEnum
	Public MustOverride ReadOnly Property ParameterUsesUnit(ByVal nIndex As Integer) As Boolean Implements INSPlottable.ParameterUsesUnit
	Public MustOverride Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer Implements INSPlottable.WarmupPeriod
	Public MustOverride Function ValidParameters(ByRef sErrorDescription As String) As Boolean Implements INSPlottable.ValidParameters
	Public MustOverride ReadOnly Property NumLines() As Integer Implements INSPlottable.NumLines
	Public MustOverride ReadOnly Property LineName(ByVal nIndex As Integer) As String Implements INSPlottable.LineName
	Public MustOverride ReadOnly Property LineStyleDefault(ByVal nIndex As Integer) As enuLineStyle Implements INSPlottable.LineStyleDefault
	Public MustOverride ReadOnly Property LineWidthDefault(ByVal nIndex As Integer) As Short Implements INSPlottable.LineWidthDefault
	''' <summary>
	''' Read by the default LineStyleChanged; LineWidth below plays the same part for
	''' LineWidthChanged.
	''' </summary>
	Public MustOverride Property LineStyle(ByVal nIndex As Integer) As enuLineStyle Implements INSPlottable.LineStyle
	Public MustOverride Property LineWidth(ByVal nIndex As Integer) As Short Implements INSPlottable.LineWidth
	Public MustOverride ReadOnly Property PlotType() As enuPlotType Implements INSPlottable.PlotType
	Public MustOverride Sub SetSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) Implements INSPlottable.SetSymbol
	Public MustOverride ReadOnly Property Symbol() As String Implements INSPlottable.Symbol
	Public MustOverride ReadOnly Property Country() As String Implements INSPlottable.Country
	Public MustOverride ReadOnly Property Exchange() As String Implements INSPlottable.Exchange
	Public MustOverride ReadOnly Property SymbolType() As enuSymbolType Implements INSPlottable.SymbolType
	Public MustOverride Function CompareTo(ByVal oPlottable As INSPlottable) As Integer Implements INSPlottable.CompareTo
	Public MustOverride ReadOnly Property ShortNameParam() As String Implements INSPlottable.ShortNameParam
	Public MustOverride Sub Dispose() Implements INSPlottable.Dispose

	''' <summary>
	''' The line property a plottable sets itself (the chart template then takes it over).
	''' </summary>
	Public Enum GivenProperty
		''' <summary>
		''' None is what LineProperty returns when a subclass does not override it, meaning the line
		''' sets none of its own properties.
		''' </summary>
		enuGivenProperty_None = 0
		enuGivenProperty_Color = 1
		enuGivenProperty_Width = 2
		enuGivenProperty_Style = 3
	End Enum

	''' <summary>
	''' Returns None for every nIndex without checking its range. A subclass that sets a line
	''' property overrides this for that line and also overrides the matching Changed property below
	''' to supply the value.
	''' </summary>
	Public Overridable ReadOnly Property LineProperty(ByVal nIndex As Integer) As GivenProperty
		Get
			Return GivenProperty.enuGivenProperty_None
		End Get
	End Property
	''' <summary>
	''' By default this passes nIndex unchecked to LineColor, so the given colour is the colour
	''' already in use, and an out-of-range index fails or succeeds exactly as LineColor does.
	''' </summary>
	Public Overridable ReadOnly Property LineColorChanged(ByVal nIndex As Integer) As Integer
		Get
			Return LineColor(nIndex)
		End Get
	End Property
	''' <summary>
	''' Same default as LineColorChanged, reading the line's current width.
	''' </summary>
	Public Overridable ReadOnly Property LineWidthChanged(ByVal nIndex As Integer) As Short
		Get
			Return LineWidth(nIndex)
		End Get
	End Property
	''' <summary>
	''' Same default as LineColorChanged, reading the line's current style.
	''' </summary>
	Public Overridable ReadOnly Property LineStyleChanged(ByVal nIndex As Integer) As enuLineStyle
		Get
			Return LineStyle(nIndex)
		End Get
	End Property

	''' <summary>
	''' The parameter values in brackets, as they follow the name in lists: " (14, 3)"; empty with no
	''' parameters.
	''' </summary>
	Public Overridable ReadOnly Property ParametersDescription() As String
		Get
			' Collecting the values first lets the no-parameter case be caught by the list's count
			' before any brackets are written.
			Dim asValues As New List(Of String)
			' With NumParameters 0 the range is 0 To -1, so no value is read.
			For i As Integer = 0 To NumParameters - 1
				asValues.Add(ParameterValueString(i))
			Next
			' No parameters gives an empty string rather than " ()", so the name it follows is
			' left bare.
			If asValues.Count = 0 Then Return String.Empty
			' Two parameters whose strings are "14" and "3" give " (14, 3)". The leading space
			' lets the result be appended straight after the name.
			Return " (" & String.Join(", ", asValues) & ")"
		End Get
	End Property
End Class
