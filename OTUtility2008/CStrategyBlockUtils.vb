Option Strict Off
Option Explicit On

''' <summary>Helpers shared by the strategy blocks: the back-test/forward-test split and time-frame data.</summary>
Public NotInheritable Class CStrategyBlockUtils

    Private Sub New()
    End Sub

    ''' <summary>The back-test (optimisation) and forward-test record ranges of oDP for the analysis settings.</summary>
    ''' <remarks>
    ''' Floating back test: nLenBT bars ending at the last bar on or before dBTEndDate (the last bar when it
    ''' is not set), then a forward test of nLenFT bars. Fixed: the bars from dBTFixedStartDate to
    ''' dBTFixedEndDate (unset dates: the data's ends), then the forward test to the end of the data (the
    ''' callers' rule: it runs to now).
    ''' Both ranges are cut to the data; an empty range has length 0.
    ''' </remarks>
    Public Shared Sub GetOptimizationIntervals(ByVal oDP As CNSDPBase, ByRef tSettings As TypeAnalyzeSettings, ByRef nBTStart As Integer, ByRef nBTLength As Integer, ByRef nFTStart As Integer, ByRef nFTLength As Integer)
        Dim nNumRec As Integer, nBTEnd As Integer

        nBTStart = 0 : nBTLength = 0 : nFTStart = 0 : nFTLength = 0
        If oDP Is Nothing Then Exit Sub
        nNumRec = oDP.NumRec
        If nNumRec <= 0 Then Exit Sub

        If tSettings.bFloatingBacktest Then
            If tSettings.dBTEndDate = Date.MinValue Then nBTEnd = nNumRec - 1 Else nBTEnd = LastRecordOnOrBefore(oDP, DayEnd(tSettings.dBTEndDate))
            nBTStart = Math.Max(0, nBTEnd - tSettings.nLenBT + 1)
            nFTStart = nBTEnd + 1
            nFTLength = Math.Max(0, Math.Min(tSettings.nLenFT, nNumRec - nFTStart))
        Else
            If tSettings.dBTFixedStartDate > Date.MinValue Then nBTStart = LastRecordOnOrBefore(oDP, tSettings.dBTFixedStartDate.AddTicks(-1)) + 1
            If tSettings.dBTFixedEndDate = Date.MinValue Then nBTEnd = nNumRec - 1 Else nBTEnd = LastRecordOnOrBefore(oDP, DayEnd(tSettings.dBTFixedEndDate))
            nFTStart = nBTEnd + 1
            nFTLength = Math.Max(0, nNumRec - nFTStart)
        End If
        nBTLength = Math.Max(0, nBTEnd - nBTStart + 1)
    End Sub

    ''' <summary>A date without a time stands for its whole day (intraday bars of that day included).</summary>
    Private Shared Function DayEnd(ByVal dDate As Date) As Date
        If dDate.TimeOfDay.Ticks <> 0 Or dDate.Date = Date.MaxValue.Date Then Return dDate
        Return dDate.AddDays(1).AddTicks(-1)
    End Function

    ''' <summary>The last record of oDP dated on or before dDate (-1 when none).</summary>
    Private Shared Function LastRecordOnOrBefore(ByVal oDP As CNSDPBase, ByVal dDate As Date) As Integer
        Dim adDate() As Date = oDP.ArrDate()
        Dim nNumRec As Integer, nRec As Integer

        If adDate Is Nothing Then Return -1
        nNumRec = Math.Min(oDP.NumRec, adDate.Length)
        nRec = Array.BinarySearch(adDate, 0, nNumRec, dDate)
        If nRec < 0 Then Return (Not nRec) - 1
        While nRec + 1 < nNumRec AndAlso adDate(nRec + 1) = dDate
            nRec += 1
        End While
        Return nRec
    End Function

    ''' <summary>Replaces oDPOut by the data of oDP compressed to the block's time frame; False when that cannot be done.</summary>
    ''' <remarks>
    ''' colTimeframes is the block's sorted list of periods (keyed by CPeriod); the time frame wanted is the
    ''' one nTimeframe places from oPeriod in it. False when oPeriod is not listed, the place falls outside
    ''' the list or oDP has no data of that period.
    ''' </remarks>
    Public Shared Function AdjustTimeFrame(ByVal oDP As CNSDPBase, ByVal colTimeframes As Object, ByVal nTimeframe As Integer, ByVal oPeriod As CPeriod, ByRef oDPOut As CNSDPBase) As Boolean
        Dim colList As SortedList = TryCast(colTimeframes, SortedList)
        Dim nIndex As Integer
        Dim oTarget As CPeriod
        Dim oDPNew As CNSDPBase

        If oDP Is Nothing OrElse colList Is Nothing OrElse oPeriod Is Nothing Then Return False
        nIndex = colList.IndexOfKey(oPeriod)
        If nIndex < 0 Then Return False
        nIndex += nTimeframe
        If nIndex < 0 Or nIndex >= colList.Count Then Return False

        oTarget = CType(colList.GetKey(nIndex), CPeriod)
        oDPNew = oDP.GetDP(enuDPConfirmation.enuDPConfirmationTimeFrame, oTarget.Periodicity, oTarget.Compression)
        If oDPNew Is Nothing Then Return False
        oDPOut = oDPNew
        Return True
    End Function

End Class
