Option Strict Off
Option Explicit On

''' <summary>Helpers shared by the strategy blocks: the back-test/forward-test split and time-frame data.</summary>
Public NotInheritable Class CStrategyBlockUtils

    Private Sub New()
    End Sub

    ''' <summary>The back-test (optimisation) and forward-test record ranges of oDP for the analysis settings.</summary>
    Public Shared Sub GetOptimizationIntervals(ByVal oDP As CNSDPBase, ByRef tSettings As TypeAnalyzeSettings, ByRef nBTStart As Integer, ByRef nBTLength As Integer, ByRef nFTStart As Integer, ByRef nFTLength As Integer)
        Throw New NotImplementedException()
    End Sub

    ''' <summary>Replaces oDPOut by the data of oDP compressed to the block's time frame; False when that cannot be done.</summary>
    Public Shared Function AdjustTimeFrame(ByVal oDP As CNSDPBase, ByVal colTimeframes As Object, ByVal nTimeframe As Integer, ByVal oPeriod As CPeriod, ByRef oDPOut As CNSDPBase) As Boolean
        Throw New NotImplementedException()
    End Function

End Class
