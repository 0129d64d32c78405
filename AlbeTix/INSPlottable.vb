' An object that can be plotted and configured. It carries identity and display text, indexed
' parameters with type, value, range and display data, indexed lines with colour, style and width,
' and the symbol it applies to. Parameter and line members are read by an Integer index, with
' NumParameters and NumLines giving the counts. Line colour, style and width each pair a settable
' value with a read-only default.
Option Strict On
Option Explicit On
<System.Runtime.InteropServices.Guid("43C466A0-9DE6-420B-9A15-44539ECDAA64")> _
Public Interface INSPlottable
    ReadOnly Property LibraryID() As Integer
    ReadOnly Property Name() As String
    ReadOnly Property ParameterName(ByVal nIndex As Integer) As String
    ''' <summary>
    ''' Line colours and their defaults are Integers rather than a Color type.
    ''' </summary>
    Property LineColor(ByVal nIndex As Integer) As Integer
    ReadOnly Property LineColorDefault(ByVal nIndex As Integer) As Integer
    ReadOnly Property Proprietary() As Boolean
    Property Enabled() As Boolean
    ' Information on the object for general display purposes
    ReadOnly Property ShortName() As String
    ReadOnly Property Abbreviation() As String
    ReadOnly Property Description() As String
    ReadOnly Property Summary() As String
    ReadOnly Property SignalsBased() As Boolean
    ' Access to individual parameters (if any)
    Property NumParameters() As Integer
    ReadOnly Property ParameterType(ByVal nIndex As Integer) As enuParamType
    ''' <summary>
    ''' Each parameter can be read or set both as a Single through ParameterValue and as text
    ''' through ParameterValueString.
    ''' </summary>
    Property ParameterValue(ByVal nIndex As Integer) As Single
    Property ParameterValueString(ByVal nIndex As Integer) As String
    ReadOnly Property ParameterFixedValueString(ByVal nIndex As Integer) As String
    ReadOnly Property ParameterOptimized(ByVal nIndex As Integer) As Boolean
    ReadOnly Property ParameterMinValue(ByVal nIndex As Integer) As Single
    ReadOnly Property ParameterMaxValue(ByVal nIndex As Integer) As Single
    ReadOnly Property ParameterIncrementValue(ByVal nIndex As Integer) As Single
    ReadOnly Property ParameterFixedValue(ByVal nIndex As Integer) As Single
    ReadOnly Property ParameterDisplayMin(ByVal nIndex As Integer) As Single
    ReadOnly Property ParameterDisplayMax(ByVal nIndex As Integer) As Single
    ''' <summary>
    ''' Returns an Integer and fills two ByRef arrays, values and names, for parameter nIndex.
    ''' </summary>
    Function ParameterDisplayEnum(ByVal nIndex As Integer, ByRef anValues() As Integer, ByRef asNames() As String) As Integer
    ReadOnly Property ParameterUsesUnit(ByVal nIndex As Integer) As Boolean

    ''' <summary>
    ''' Takes afMaxParm ByRef and returns an Integer.
    ''' </summary>
    Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer

    ''' <summary>
    ''' sErrorDescription is ByRef, so the implementation can pass text back alongside the Boolean
    ''' result.
    ''' </summary>
    Function ValidParameters(ByRef sErrorDescription As String) As Boolean

    ' Access to individual lines
    ReadOnly Property NumLines() As Integer
    ReadOnly Property LineName(ByVal nIndex As Integer) As String
    ReadOnly Property LineStyleDefault(ByVal nIndex As Integer) As enuLineStyle
    ReadOnly Property LineWidthDefault(ByVal nIndex As Integer) As Short
    Property LineStyle(ByVal nIndex As Integer) As enuLineStyle
    Property LineWidth(ByVal nIndex As Integer) As Short
    ReadOnly Property PlotType() As enuPlotType
    ' Methods to change the Symbol
    Sub SetSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
    ReadOnly Property Symbol() As String
    ReadOnly Property Country() As String
    ReadOnly Property Exchange() As String
    ReadOnly Property SymbolType() As enuSymbolType

    ''' <summary>
    ''' Takes another INSPlottable and returns an Integer; the interface does not inherit
    ''' IComparable, so this method is not used by framework sorting.
    ''' </summary>
    Function CompareTo(ByVal oPlottable As INSPlottable) As Integer


    ReadOnly Property ShortNameParam() As String
    ' to prevent recursive references when dealing with the plottables
    ' collection object
    Sub Dispose()
End Interface
