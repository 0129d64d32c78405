Option Strict Off
Option Explicit On

''' <summary>
''' Base of the calculations a bar container caches (volatility, P&F, equity curves, ...): the arrays
''' and parameters are supplied by the subclass; the value slots below carry a calculation's labels.
''' </summary>
Public MustInherit Class CCalculationsBase
	Implements INSCalculations

	Public MustOverride ReadOnly Property Name() As String Implements INSCalculations.Name
	Public MustOverride ReadOnly Property UniqueID() As String Implements INSCalculations.UniqueID
	Public MustOverride Property Term() As enuTerm Implements INSCalculations.Term
	Public MustOverride ReadOnly Property NumParameters() As Short Implements INSCalculations.NumParameters
	Public MustOverride Property ParameterValue(ByVal nIndex As Integer) As Single Implements INSCalculations.ParameterValue
	Public MustOverride ReadOnly Property NumArrays() As Short Implements INSCalculations.NumArrays
	Public MustOverride ReadOnly Property ArrayName(ByVal nArrayIndex As Short) As String Implements INSCalculations.ArrayName
	Public MustOverride ReadOnly Property ArrayNumRec(ByVal nArrayIndex As Short) As Integer Implements INSCalculations.ArrayNumRec
	Public MustOverride Property SingleData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Single Implements INSCalculations.SingleData
	Public MustOverride Property IntegerData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Integer Implements INSCalculations.IntegerData
	Public MustOverride Property DateData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Date Implements INSCalculations.DateData
	Public MustOverride ReadOnly Property TrendLineDataByRecord(ByVal bUpper As Boolean, ByVal lRec As Integer) As tTrendLine Implements INSCalculations.TrendLineDataByRecord
	Public MustOverride ReadOnly Property UpdateOrder() As Integer Implements INSCalculations.UpdateOrder
	Public MustOverride Function ArraySingleData(ByVal nArrayIndex As Short) As Single() Implements INSCalculations.ArraySingleData
	Public MustOverride Function ArrayIntegerData(ByVal nArrayIndex As Short) As Integer() Implements INSCalculations.ArrayIntegerData
	Public MustOverride Function ArrayDateData(ByVal nArrayIndex As Short) As Date() Implements INSCalculations.ArrayDateData
	Public MustOverride Function TrendLineData(ByVal bUpper As Boolean, ByVal lTrendLineRec As Integer) As tTrendLine Implements INSCalculations.TrendLineData
	Public MustOverride Sub PointAndFigureData(ByRef atColumns() As CPNFColumn, ByRef nNumColumns As Integer, ByRef atBoxes() As CPNFBox, ByRef nNumBoxes As Integer, ByRef afData As Single()()) Implements INSCalculations.PointAndFigureData
	Public MustOverride Sub Calculate(ByVal oDP As IOTDP, ByVal lStartRec As Integer) Implements INSCalculations.Calculate
	Public MustOverride Function Clone() As INSCalculations Implements INSCalculations.Clone
	Public MustOverride Sub SetArraySingleData(ByVal nArrayIndex As Short, ByRef afData() As Single) Implements INSCalculations.SetArraySingleData
	Public MustOverride Sub SetArrayIntegerData(ByVal nArrayIndex As Short, ByRef anData() As Integer) Implements INSCalculations.SetArrayIntegerData
	Public MustOverride Sub SetArrayDateData(ByVal nArrayIndex As Short, ByRef adData() As Date) Implements INSCalculations.SetArrayDateData
	Public MustOverride Sub SetTrendLineData(ByVal bUpper As Boolean, ByVal lTrendLineRec As Integer, ByRef nData As tTrendLine) Implements INSCalculations.SetTrendLineData

	Private moStringValues As New Dictionary(Of Integer, String)
	Private moBooleanValues As New Dictionary(Of Integer, Boolean)

	''' <summary>
	''' The value a parameter starts with (each calculation names its own).
	''' </summary>
	Public MustOverride ReadOnly Property ParameterValueDefault(ByVal nIndex As Integer) As Single

	''' <summary>
	''' 0 when both calculations hold the same results: the same name, arrays and values over each
	''' array's records (as a calculation worked out bar by bar must match one worked out at once);
	''' otherwise the first difference found, as -1 or 1.
	''' </summary>
	Public Overridable Function CompareTo(ByVal oCalculation As CCalculationsBase) As Integer
		Dim nResult As Integer = String.Compare(Name, oCalculation.Name, StringComparison.Ordinal)
		If nResult <> 0 Then Return Math.Sign(nResult)
		nResult = NumArrays.CompareTo(oCalculation.NumArrays)
		If nResult <> 0 Then Return nResult
		For nArray As Short = 0 To CShort(NumArrays - 1)
			nResult = ArrayNumRec(nArray).CompareTo(oCalculation.ArrayNumRec(nArray))
			If nResult <> 0 Then Return nResult
			nResult = CompareArrays(ArraySingleData(nArray), oCalculation.ArraySingleData(nArray), ArrayNumRec(nArray))
			If nResult = 0 Then nResult = CompareArrays(ArrayIntegerData(nArray), oCalculation.ArrayIntegerData(nArray), ArrayNumRec(nArray))
			If nResult = 0 Then nResult = CompareArrays(ArrayDateData(nArray), oCalculation.ArrayDateData(nArray), ArrayNumRec(nArray))
			If nResult <> 0 Then Return nResult
		Next
		Return 0
	End Function

	Private Shared Function CompareArrays(Of T As IComparable(Of T))(ByVal aValues1() As T, ByVal aValues2() As T, ByVal nNumRec As Integer) As Integer
		If aValues1 Is Nothing OrElse aValues2 Is Nothing Then Return (aValues1 Is Nothing).CompareTo(aValues2 Is Nothing)
		For i As Integer = 0 To Math.Min(nNumRec, Math.Min(aValues1.Length, aValues2.Length)) - 1
			Dim nResult As Integer = aValues1(i).CompareTo(aValues2(i))
			If nResult <> 0 Then Return Math.Sign(nResult)
		Next
		Return 0
	End Function

	''' <summary>
	''' Free text and flag slots by index (for example an equity curve's method name and its
	''' enabled and passed flags); an unset slot reads empty or False.
	''' </summary>
	Public Overridable Property StringValue(ByVal nIndex As Integer) As String
		Get
			Dim sValue As String = String.Empty
			moStringValues.TryGetValue(nIndex, sValue)
			Return sValue
		End Get
		Set(ByVal Value As String)
			moStringValues(nIndex) = Value
		End Set
	End Property
	Public Overridable Property BooleanValue(ByVal nIndex As Integer) As Boolean
		Get
			Dim bValue As Boolean
			moBooleanValues.TryGetValue(nIndex, bValue)
			Return bValue
		End Get
		Set(ByVal Value As Boolean)
			moBooleanValues(nIndex) = Value
		End Set
	End Property
End Class
