' Declares a calculation object that holds named data arrays. Parameters are set by index, and
' Calculate takes an IOTDP and a starting record. Results are read or replaced per record, as
' whole arrays, as trend lines, or as point-and-figure columns and boxes. Name, UniqueID and
' UpdateOrder describe the calculation, and Clone yields another INSCalculations.
Option Strict On
Imports System.Runtime.InteropServices

<Guid("21EA3B01-49AD-44FE-A432-8E92F1874FB7")> _
Public Interface INSCalculations
    ReadOnly Property Name() As String
    ReadOnly Property UniqueID() As String

    Property Term() As enuTerm

    ReadOnly Property NumParameters() As Short
    ''' <summary>
    ''' The parameter index is an Integer while NumParameters returns a Short, and the array indexes
    ''' elsewhere in this interface are Short.
    ''' </summary>
    Property ParameterValue(ByVal nIndex As Integer) As Single

    ReadOnly Property NumArrays() As Short
    ReadOnly Property ArrayName(ByVal nArrayIndex As Short) As String
    ReadOnly Property ArrayNumRec(ByVal nArrayIndex As Short) As Integer

    ''' <summary>
    ''' Per-record accessors address one value by array index and record; the Array...Data functions
    ''' and SetArray...Data subs below move a whole array at once.
    ''' </summary>
    Property SingleData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Single
    Property IntegerData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Integer
    Property DateData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Date

    ReadOnly Property TrendLineDataByRecord(ByVal bUpper As Boolean, ByVal lRec As Integer) As tTrendLine

    ReadOnly Property UpdateOrder() As Integer

    Function ArraySingleData(ByVal nArrayIndex As Short) As Single()
    Function ArrayIntegerData(ByVal nArrayIndex As Short) As Integer()
    Function ArrayDateData(ByVal nArrayIndex As Short) As Date()

    Function TrendLineData(ByVal bUpper As Boolean, _
                           ByVal lTrendLineRec As Integer) As tTrendLine

    ''' <summary>
    ''' Everything comes back through ByRef arguments: a column array and a box array, each paired
    ''' with its own count, plus a jagged Single array.
    ''' </summary>
    Sub PointAndFigureData(ByRef atColumns() As CPNFColumn, ByRef nNumColumns As Integer, _
                                ByRef atBoxes() As CPNFBox, ByRef nNumBoxes As Integer, _
                                ByRef afData As Single()())

    ''' <summary>
    ''' lStartRec names the record to start from, so a caller can request work from a later record
    ''' rather than only from the first.
    ''' </summary>
    Sub Calculate(ByVal oDP As IOTDP, ByVal lStartRec As Integer)

    Function Clone() As INSCalculations

    ''' <summary>
    ''' Arrays are passed ByRef, so an implementation is able to reassign the caller's variable;
    ''' SetTrendLineData likewise takes its tTrendLine ByRef.
    ''' </summary>
    Sub SetArraySingleData(ByVal nArrayIndex As Short, ByRef afData() As Single)
    Sub SetArrayIntegerData(ByVal nArrayIndex As Short, ByRef anData() As Integer)
    Sub SetArrayDateData(ByVal nArrayIndex As Short, ByRef adData() As Date)
    Sub SetTrendLineData(ByVal bUpper As Boolean, _
                         ByVal lTrendLineRec As Integer, ByRef nData As tTrendLine)

End Interface
