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

    ''' <summary>
    ''' The first trade entered at or after nStartRec: its entry (record, plotted value, direction), its
    ''' first exit (an exit signal or an entry the other way), the last exit signal before the next entry
    ''' and that next entry (a reversal enters on the exit bar). Records not found are -1; False when
    ''' no entry follows nStartRec.
    ''' </summary>
    Public Overrides Function GetNextTradeEx(ByVal nStartRec As Integer, ByRef nEntryRec As Integer, ByRef nExitRec As Integer, ByRef nNextEntryRec As Integer, ByRef nLastExitRec As Integer, ByRef fEntryValue As Single, ByRef bLong As Boolean) As Boolean
        Dim nIndex As Integer, nEntryIndex As Integer = -1
        Dim nSignal As enuSignals

        nEntryRec = -1 : nExitRec = -1 : nNextEntryRec = -1 : nLastExitRec = -1
        For nIndex = 0 To mcolSignals.Count - 1
            nSignal = mcolSignals(nIndex)
            If nEntryIndex < 0 Then
                If mcolRecords(nIndex) >= nStartRec And (nSignal And (enuSignals.enuSignalsLong Or enuSignals.enuSignalsShort)) <> 0 Then
                    nEntryIndex = nIndex
                    nEntryRec = mcolRecords(nIndex)
                    fEntryValue = mcolValues(nIndex)
                    bLong = (nSignal And enuSignals.enuSignalsLong) <> 0
                End If
            ElseIf mcolRecords(nIndex) > nEntryRec Then
                If (nSignal And CType(IIf(bLong, enuSignals.enuSignalsShort, enuSignals.enuSignalsLong), enuSignals)) <> 0 Then
                    ' An entry the other way: exit and next entry on this bar
                    If nExitRec < 0 Then nExitRec = mcolRecords(nIndex)
                    nLastExitRec = mcolRecords(nIndex)
                    nNextEntryRec = mcolRecords(nIndex)
                    Exit For
                ElseIf nExitRec >= 0 And (nSignal And enuSignals.enuSignalsLong Or nSignal And enuSignals.enuSignalsShort) <> 0 Then
                    nNextEntryRec = mcolRecords(nIndex)
                    Exit For
                ElseIf (nSignal And enuSignals.enuSignalsExit) <> 0 Then
                    If nExitRec < 0 Then nExitRec = mcolRecords(nIndex)
                    nLastExitRec = mcolRecords(nIndex)
                End If
            End If
        Next
        Return nEntryIndex >= 0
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
