Option Strict Off
Option Explicit On

''' <summary>
''' The pattern rules. Swings come from the indicator library's zigzag (indZigZagOld), once per
''' power: power 1 takes swings of 2 percent, power 5 swings of 10 percent, so a pattern built
''' from larger swings carries more power. Two rules are known:
''' - Double top (short): peak, valley, peak within TOLERANCE_PCT percent of the first, completed
'''   by the first close below the valley (the neckline) after the second peak.
''' - Double bottom (long): the mirror image, completed by the first close above the peak.
''' </summary>
Public Class CPatternEngineLib

    Public Const DOUBLE_TOP As String = "Double Top"
    Public Const DOUBLE_BOTTOM As String = "Double Bottom"
    Public Const TOLERANCE_PCT As Single = 3
    Public Const RECENT_BARS As Integer = 5
    Private Shared ReadOnly mafSwingPct() As Single = {2, 4, 6, 8, 10}

    ''' <summary>Swing size in percent for a power from 1 to 5.</summary>
    Public Shared ReadOnly Property SwingPercent(ByVal nPower As enuPatternPower) As Single
        Get
            Return mafSwingPct(CInt(nPower) - 1)
        End Get
    End Property

    ''' <summary>
    ''' Every pattern of every power completed on the records 0 to nLastRec, ordered by power, then
    ''' by the record of the break.
    ''' </summary>
    Public Function FindPatterns(ByVal oDP As INSDP, ByVal oIndiLib As INSIndicatorLib, ByVal nLastRec As Integer) As List(Of CActivePattern)
        Dim colPatterns As New List(Of CActivePattern)
        If oDP Is Nothing OrElse nLastRec < 4 OrElse nLastRec >= oDP.NumRec Then Return colPatterns
        For nPower As Integer = enuPatternPower.enuPatternPower1 To enuPatternPower.enuPatternPower5
            colPatterns.AddRange(FindPatterns(oDP, oIndiLib, nLastRec, CType(nPower, enuPatternPower)))
        Next
        Return colPatterns
    End Function

    Public Function FindPatterns(ByVal oDP As INSDP, ByVal oIndiLib As INSIndicatorLib, ByVal nLastRec As Integer, ByVal nPower As enuPatternPower) As List(Of CActivePattern)
        Dim colPatterns As New List(Of CActivePattern)
        Dim afHigh() As Single = oDP.ArrHigh, afLow() As Single = oDP.ArrLow, afClose() As Single = oDP.ArrClose
        Dim anPeaks() As Integer = Nothing, anValleys() As Integer = Nothing
        If Not oIndiLib.indZigZagOld(0, nLastRec + 1, afHigh, afLow, SwingPercent(nPower), anPeaks, anValleys) Then Return colPatterns

        ' The pivots in record order: peaks carry their high, valleys their low.
        Dim colRecs As New List(Of Integer), colPeak As New List(Of Boolean)
        For i As Integer = 0 To nLastRec
            If anPeaks(i) <> 0 Then colRecs.Add(i) : colPeak.Add(True)
            If anValleys(i) <> 0 Then colRecs.Add(i) : colPeak.Add(False)
        Next

        For k As Integer = 0 To colRecs.Count - 3
            Dim n1 As Integer = colRecs(k), n2 As Integer = colRecs(k + 1), n3 As Integer = colRecs(k + 2)
            Dim bTop As Boolean = colPeak(k)
            If colPeak(k + 1) = bTop OrElse colPeak(k + 2) <> bTop Then Continue For
            Dim f1 As Single = If(bTop, afHigh(n1), afLow(n1)), f2 As Single = If(bTop, afLow(n2), afHigh(n2)), f3 As Single = If(bTop, afHigh(n3), afLow(n3))
            If Math.Abs(f3 - f1) > TOLERANCE_PCT / 100 * Math.Max(Math.Abs(f1), Math.Abs(f3)) Then Continue For
            ' The first close beyond the neckline completes the pattern; none before the next
            ' pivot of the same kind (or the last record) means it never completed.
            Dim nStop As Integer = If(k + 4 < colRecs.Count, colRecs(k + 4), nLastRec)
            For i As Integer = n3 + 1 To nStop
                If (bTop AndAlso afClose(i) < f2) OrElse (Not bTop AndAlso afClose(i) > f2) Then
                    colPatterns.Add(New CActivePattern(If(bTop, DOUBLE_TOP, DOUBLE_BOTTOM), If(bTop, "DT", "DB"), nPower, Not bTop, _
                                                       New Integer() {n1, n2, n3}, New Single() {f1, f2, f3}, f2, i, oDP.Date(n1), oDP.Date(i)))
                    Exit For
                End If
            Next
        Next
        Return colPatterns
    End Function

End Class
