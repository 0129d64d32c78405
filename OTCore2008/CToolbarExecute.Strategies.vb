Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008.modMain
Imports OTToolbars2008

''' <summary>The strategy toolbar: edit the chosen strategy, or make it the one the charts and the focus list show.</summary>
Partial Friend Class CToolbarExecute

    ''' <summary>"All Strategies" edits the strategy manager; a strategy opens its flowchart.</summary>
    Public Sub StrategiesEditStrategy(ByVal sStrategy As String) Implements INSToolbarExecute.StrategiesEditStrategy
        If Len(sStrategy) = 0 OrElse StrComp(sStrategy, ALLSTRATEGIES, CompareMethod.Text) = 0 Then
            goOTProcessCallback.CmdRequest(enuCommandId.cmdEditStrategy, True, enuProcessRequire.AllowOnlyOnce)
        Else
            DirectCast(goOTProcessCallback, COTProcessCallback).EditStrategyFlowchart(sStrategy)
        End If
    End Sub

    ''' <summary>The chosen strategy becomes the best strategy ("All Strategies": none); charts and focus list show its signals.</summary>
    Public Sub StrategiesSwitchStrategy(ByVal sStrategy As String) Implements INSToolbarExecute.StrategiesSwitchStrategy
        If goVote Is Nothing Then Exit Sub
        If StrComp(sStrategy, ALLSTRATEGIES, CompareMethod.Text) = 0 Then sStrategy = ""
        If StrComp(goVote.BestStrategy, sStrategy, CompareMethod.Text) = 0 Then Exit Sub
        goVote.BestStrategy = sStrategy
        goOTProcessCallback.ChartBookReload(True, String.Empty)
        goOTProcessCallback.FLRefresh()
    End Sub

End Class
