Option Strict Off
Option Explicit On

''' <summary>
''' The signals a system creates on a data series: one entry per AddSignal, in call order, with the
''' record, the value to plot at and the chart zone.
''' </summary>
Public Class CSignals
    Inherits CSignalsExBase

    Private mnAcceptable As enumAcceptableSignals = enumAcceptableSignals.enuBoth
    Private ReadOnly mcolSignals As New List(Of enuSignals)
    Private ReadOnly mcolRecords As New List(Of Integer)
    Private ReadOnly mcolValues As New List(Of Single)
    Private ReadOnly mcolZones As New List(Of enuPCDChartZone)

    Public Overrides Property AcceptableSignals() As enumAcceptableSignals
        Get
            Return mnAcceptable
        End Get
        Set(ByVal value As enumAcceptableSignals)
            mnAcceptable = value
        End Set
    End Property

    Private Function Accepts(ByVal nSignal As enuSignals) As Boolean
        Select Case mnAcceptable
            Case enumAcceptableSignals.enuLongs
                Return (nSignal And enuSignals.enuSignalsShort) = 0
            Case enumAcceptableSignals.enuShorts
                Return (nSignal And enuSignals.enuSignalsLong) = 0
        End Select
        Return True
    End Function

    Public Overrides Sub AddSignal(ByVal nSignal As enuSignals, ByVal nRec As Integer)
        AddSignalToPlot(nSignal, nRec, 0, CType(0, enuPCDChartZone))
    End Sub

    Public Overrides Sub AddSignal(ByVal nSignal As enuSignals, ByVal fValue As Single, ByVal nRec As Integer)
        AddSignalToPlot(nSignal, nRec, fValue, CType(0, enuPCDChartZone))
    End Sub

    Public Overrides Sub AddSignalToPlot(ByVal nSignal As enuSignals, ByVal nRec As Integer, ByVal fPlotAtValue As Single, ByVal nZone As enuPCDChartZone)
        If Not Accepts(nSignal) Then Exit Sub
        mcolSignals.Add(nSignal)
        mcolRecords.Add(nRec)
        mcolValues.Add(fPlotAtValue)
        mcolZones.Add(nZone)
    End Sub

    Public Overrides Function GetNextTradeEx(ByVal nStartRec As Integer, ByRef nEntryRec As Integer, ByRef nExitRec As Integer, ByRef nNextEntryRec As Integer, ByRef nLastExitRec As Integer, ByRef fEntryValue As Single, ByRef bLong As Boolean) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overrides Sub Reset()
        mcolSignals.Clear()
        mcolRecords.Clear()
        mcolValues.Clear()
        mcolZones.Clear()
    End Sub

    ''' <summary>The last signal added (None when there is none).</summary>
    Public Overrides ReadOnly Property LastSignal() As enuSignals
        Get
            If mcolSignals.Count = 0 Then Return enuSignals.enuSignalsNone
            Return mcolSignals(mcolSignals.Count - 1)
        End Get
    End Property

    Public Overrides ReadOnly Property NumberOfSignals() As Short
        Get
            Return CShort(mcolSignals.Count)
        End Get
    End Property

    Public Overrides ReadOnly Property ArrPlotAtValues() As Single()
        Get
            Return mcolValues.ToArray()
        End Get
    End Property

    Public Overrides ReadOnly Property ArrRecordNumbers() As Integer()
        Get
            Return mcolRecords.ToArray()
        End Get
    End Property

    Public Overrides ReadOnly Property ArrSignals() As enuSignals()
        Get
            Return mcolSignals.ToArray()
        End Get
    End Property

    Public Overrides ReadOnly Property ArrZone() As enuPCDChartZone()
        Get
            Return mcolZones.ToArray()
        End Get
    End Property

End Class
