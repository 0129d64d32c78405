Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008
Imports OTUtility2008.modMain

''' <summary>File > Print Reports: the reporting engine's reports of the open profile.</summary>
Partial Public Class COTProcessCallback

    ''' <summary>
    ''' The report chooser (OTReportingEngine2008 frmReportSetup) over the open profile: the back-test performance of its strategies in
    ''' each analyzed timeframe (the orders the analysis stored), its votes, and the default broker's accounts.
    ''' </summary>
    Private Sub PrintReports()
        Dim asStrategies() As String = Nothing
        Dim anPeriodicity() As enuPeriodicity
        Dim anCompression() As Short
        Dim tSettings As New TypeAnalyzeSettings
        Dim oPeriod As CPeriod

        If goProfile Is Nothing OrElse goVote Is Nothing Then Exit Sub
        goVote.GetStrategyNames(asStrategies)
        ReDim anPeriodicity(goVote.NumPeriods - 1)
        ReDim anCompression(goVote.NumPeriods - 1)
        For nPeriod As Integer = 0 To goVote.NumPeriods - 1
            oPeriod = goVote.Period(nPeriod)
            anPeriodicity(nPeriod) = oPeriod.Periodicity
            anCompression(nPeriod) = oPeriod.Compression
        Next nPeriod
        If anPeriodicity.Length > 0 Then goProfile.GetAnalyzeSettings(anPeriodicity(0), anCompression(0), tSettings)
        Using frmReports As New OTReportingEngine2008.frmReportSetup
            frmReports.Initialize(ProfilePath(goProfile.Name), goProfile.Name, asStrategies, anPeriodicity, anCompression, tSettings)
            frmReports.ShowDialog(gmdiMain)
        End Using
    End Sub

End Class
