Option Strict Off
Imports AlbeTix

''' <summary>Test data: a plug-in system (as a user's SDK system): long when the close crosses above its moving average of Periods bars, short when it crosses below.</summary>
Public Class CMACross
    Inherits CSystemBase
    ''' <summary>
    ''' Periods is held as a Single, as the parameter members exchange it. Wherever a bar count is
    ''' needed, CInt rounds it half to even, so 10.5 gives 10 and 11.5 gives 12.
    ''' </summary>
    Private mfPeriods As Single = 10
    Private mbEnabled As Boolean = True
    ''' <summary>
    ''' Only SetSymbol writes this field, and only Symbol reads it.
    ''' </summary>
    Private msSymbol As String = ""
    Public Overrides ReadOnly Property [Class] As enuSystemClass = enuSystemClass.enuSystemClassMovingAverage
    Public Overrides ReadOnly Property AdvisorText As String = ""
    Public Overrides ReadOnly Property NumMeasurements As Integer = 0
    Public Overrides ReadOnly Property MenuCategory As String = "Moving Average"
    Public Overrides ReadOnly Property LibraryID As Integer = 0
    Public Overrides ReadOnly Property Name As String = "MA Cross"
    Public Overrides ReadOnly Property ShortName As String = "MACross"
    Public Overrides ReadOnly Property Abbreviation As String = "MAX"
    Public Overrides ReadOnly Property Description As String = "MA Cross"
    Public Overrides ReadOnly Property Summary As String = ""
    Public Overrides ReadOnly Property Proprietary As Boolean = False
    Public Overrides ReadOnly Property SignalsBased As Boolean = True
    Public Overrides ReadOnly Property NumLines As Integer = 1
    Public Overrides ReadOnly Property PlotType As enuPlotType = enuPlotType.enuPlotTypeSystem
    Public Overrides ReadOnly Property Country As String = ""
    Public Overrides ReadOnly Property Exchange As String = ""
    Public Overrides ReadOnly Property SymbolType As enuSymbolType = enuSymbolType.Stock
    Public Overrides Property Enabled As Boolean
        Get
            Return mbEnabled
        End Get
        Set(ByVal v As Boolean)
            mbEnabled = v
        End Set
    End Property
    ''' <summary>
    ''' Always 1, and the setter discards its value. Every parameter member below therefore ignores
    ''' its index n and answers for Periods alone.
    ''' </summary>
    Public Overrides Property NumParameters As Integer
        Get
            Return 1
        End Get
        Set(ByVal v As Integer)
        End Set
    End Property
    Public Overrides ReadOnly Property ParameterName(ByVal n As Integer) As String
        Get
            Return "Periods"
        End Get
    End Property
    Public Overrides ReadOnly Property ParameterType(ByVal n As Integer) As enuParamType
        Get
            Return enuParamType.eInteger
        End Get
    End Property
    ''' <summary>
    ''' The same mfPeriods backs ParameterValueString, WarmupPeriod, ShortNameParam and
    ''' CreateSignals, so setting it here changes both the averaging window and the display name.
    ''' </summary>
    Public Overrides Property ParameterValue(ByVal n As Integer) As Single
        Get
            Return mfPeriods
        End Get
        Set(ByVal v As Single)
            mfPeriods = v
        End Set
    End Property
    Public Overrides Property ParameterValueString(ByVal n As Integer) As String
        Get
            Return CStr(mfPeriods)
        End Get
        Set(ByVal v As String)
            ' CSng parses in the current culture and throws on text that is not a number, leaving
            ' mfPeriods unchanged.
            mfPeriods = CSng(v)
        End Set
    End Property
    ''' <summary>
    ''' The fixed value 10, in text and number form, matches mfPeriods' starting value; the range 2
    ''' to 200 by 1 bounds the values a search may try.
    ''' </summary>
    Public Overrides ReadOnly Property ParameterFixedValueString(ByVal n As Integer) As String
        Get
            Return "10"
        End Get
    End Property
    Public Overrides ReadOnly Property ParameterOptimized(ByVal n As Integer) As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property ParameterMinValue(ByVal n As Integer) As Single
        Get
            Return 2
        End Get
    End Property
    Public Overrides ReadOnly Property ParameterMaxValue(ByVal n As Integer) As Single
        Get
            Return 200
        End Get
    End Property
    Public Overrides ReadOnly Property ParameterIncrementValue(ByVal n As Integer) As Single
        Get
            Return 1
        End Get
    End Property
    Public Overrides ReadOnly Property ParameterFixedValue(ByVal n As Integer) As Single
        Get
            Return 10
        End Get
    End Property
    Public Overrides ReadOnly Property ParameterDisplayMin(ByVal n As Integer) As Single
        Get
            Return 2
        End Get
    End Property
    Public Overrides ReadOnly Property ParameterDisplayMax(ByVal n As Integer) As Single
        Get
            Return 200
        End Get
    End Property
    Public Overrides Function ParameterDisplayEnum(ByVal n As Integer, ByRef anValues() As Integer, ByRef asNames() As String) As Integer
        Return 0
    End Function
    Public Overrides ReadOnly Property ParameterUsesUnit(ByVal n As Integer) As Boolean
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' The warmup is the window length, and afMaxParm is not read. CreateSignals itself starts at
    ''' bar n - 1, the first bar with n closes up to and including it.
    ''' </summary>
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Return CInt(mfPeriods)
    End Function
    Public Overrides Function ValidParameters(ByRef sError As String) As Boolean
        ' True from 2 periods up; sError is left as passed.
        Return mfPeriods >= 2
    End Function
    Public Overrides ReadOnly Property LineName(ByVal n As Integer) As String
        Get
            Return "MA"
        End Get
    End Property
    ''' <summary>
    ''' The getter always answers 255, like LineColorDefault. The setters of LineColor, LineStyle
    ''' and LineWidth all discard their value.
    ''' </summary>
    Public Overrides Property LineColor(ByVal n As Integer) As Integer
        Get
            Return 255
        End Get
        Set(ByVal v As Integer)
        End Set
    End Property
    Public Overrides ReadOnly Property LineColorDefault(ByVal n As Integer) As Integer
        Get
            Return 255
        End Get
    End Property
    Public Overrides ReadOnly Property LineStyleDefault(ByVal n As Integer) As enuLineStyle
        Get
            Return CType(0, enuLineStyle)
        End Get
    End Property
    Public Overrides ReadOnly Property LineWidthDefault(ByVal n As Integer) As Short
        Get
            Return 1
        End Get
    End Property
    Public Overrides Property LineStyle(ByVal n As Integer) As enuLineStyle
        Get
            Return CType(0, enuLineStyle)
        End Get
        Set(ByVal v As enuLineStyle)
        End Set
    End Property
    Public Overrides Property LineWidth(ByVal n As Integer) As Short
        Get
            Return 1
        End Get
        Set(ByVal v As Short)
        End Set
    End Property
    ''' <summary>
    ''' Keeps only the symbol; country, exchange and symbol type are dropped.
    ''' </summary>
    Public Overrides Sub SetSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
        msSymbol = sSymbol
    End Sub
    Public Overrides ReadOnly Property Symbol As String
        Get
            Return msSymbol
        End Get
    End Property
    Public Overrides Function CompareTo(ByVal o As INSPlottable) As Integer
        ' Compares the parameterised names with String.Compare's culture-sensitive order, so
        ' "MACross(10)" sorts before "MACross(5)", as '1' comes before '5'.
        Return String.Compare(ShortNameParam, o.ShortNameParam)
    End Function
    Public Overrides ReadOnly Property ShortNameParam As String
        Get
            ' The & operator renders the Single as text, so 10 gives "MACross(10)" and 12.5 gives
            ' "MACross(12.5)" in the current culture.
            Return "MACross(" & mfPeriods & ")"
        End Get
    End Property
    Public Overrides Sub Dispose()
    End Sub
    ''' <summary>A signal where the close crosses its average: long above, short below.</summary>
    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As INSDP, ByVal oSignals As IOTSignals, ByVal oIndicators As INSIndicatorLib)
        ' Window length: the average at bar i covers closes i - n + 1 through i.
        Dim n As Integer = CInt(mfPeriods)
        Dim nSide As Integer, nPrev As Integer
        ' Starting at n - 1 or later keeps j from going below 0. The end is clipped to the last
        ' record, so an lEndRec past the data stops at the final bar.
        For i As Integer = Math.Max(lStartRec, n - 1) To Math.Min(lEndRec, oDP.NumRec - 1)
            ' The sum is rebuilt from all n closes on every bar rather than rolled forward.
            Dim fSum As Single = 0
            For j As Integer = i - n + 1 To i
                fSum += oDP.Close(j)
            Next
            ' +1 when the close is above its average, -1 below it, 0 exactly on it. With n = 3 and
            ' closes 10, 11, 12, the average at bar 2 is 11 and the close 12 gives +1.
            nSide = Math.Sign(oDP.Close(i) - fSum / n)
            ' A signal needs two nonzero sides that differ. Because nPrev starts at 0 on each
            ' call, the first side found only primes it. Continuing the example, a close of 9 at
            ' bar 3 averages 32/3 ≈ 10.67 with bars 1 and 2, gives -1 and adds a short signal at
            ' bar 3.
            If nSide <> 0 AndAlso nPrev <> 0 AndAlso nSide <> nPrev Then oSignals.AddSignal(If(nSide > 0, enuSignals.enuSignalsLong, enuSignals.enuSignalsShort), i)
            ' A zero side keeps the last nonzero one, so a close landing on the average and then
            ' passing through it gives one signal, not two.
            If nSide <> 0 Then nPrev = nSide
        Next
    End Sub
    ''' <summary>
    ''' CreatePlot adds nothing to oPlot. CalculateSystemMeasurements leaves afMeasurement as
    ''' passed, in line with NumMeasurements 0.
    ''' </summary>
    Public Overrides Sub CreatePlot(ByVal oDP As INSDP, ByVal oSignals As IOTSignals, ByVal oIndicators As INSIndicatorLib, ByVal oPlot As IOTSystemPlot)
    End Sub
    Public Overrides Sub CalculateSystemMeasurements(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As INSDP, ByVal oSignals As IOTSignals, ByVal oIndicators As INSIndicatorLib, ByVal nIndex As Integer, ByRef afMeasurement() As Single)
    End Sub
End Class
