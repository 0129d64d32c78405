Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

' The piece of CAnalyzeServer that holds its analysis collection and creates it.
Partial Public Class CAnalyzeServer

    ''' <summary>Analysis objects by CProcessUtils.Key.</summary>
    Private mcolAnalysis As SortedList(Of String, CAnalyze)

    Public Sub New()
        mcolAnalysis = New SortedList(Of String, CAnalyze)
        mcolNotify = New SortedList(Of String, INSAnalyzeNotify)
        moSymbolObject = New CSymbol
    End Sub

    ''' <summary>An analysis reports that its vote for the timeframe is done (passed on to the subscribers).</summary>
    Public Sub NotifyVote(ByVal oAnalysis As IAnalyze, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        IOTAnalyzeNotify_NotifyVote(oAnalysis, nPeriodicity, nCompression)
    End Sub

End Class
