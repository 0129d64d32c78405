Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008
Imports OTPatternEngine2008

' The piece of CAnalyze with its pattern statistics helpers (the PatternStats<n> / PS_x tables of the
' profile). Their filling is a job of its own, not done yet.
Partial Public Class CAnalyze

    Private Sub UpdatePatternStats(ByVal oDP As INSDP, ByVal oPatternInfo As CPatternInfo, ByVal nPower As enuPatternPower)
        Throw New NotImplementedException()
    End Sub

    Private Sub UpdatePSStats(ByVal oDP As COTDPBase, ByVal dStartDate As Date, ByVal oTP As INSTradePeriodPC)
        Throw New NotImplementedException()
    End Sub

    Private Sub UpdatePatternsInfoInLabMode(ByVal oDP As COTDPBase, ByVal oTP As INSTradePeriodPC, ByVal dDate As Date)
        Throw New NotImplementedException()
    End Sub

End Class
