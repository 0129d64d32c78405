Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports AlbeTix

''' <summary>
''' COM clients find this class by these class and interface GUIDs, so changing them breaks existing
''' registrations.
''' </summary>
<ComClass("D0738916-1558-48A0-B441-2CBBA1542864", "24F4E914-2259-47A0-AF73-5225171ED083")> _
Public Class CVoteline
    '-----------------------------------------------------------------------------------------------------------------------------
    ' Module name: CVoteLine.cls
    '
    ' Description: Report object for the Voteline reports
    '-----------------------------------------------------------------------------------------------------------------------------

	Private Const TITLE_VOTELINE_REPORT As String = "Voteline Report"
	Private Const TITLE_VOTELINE_SUMMARY As String = "Voteline Summary Report"
    Const REPORT_SYMBOL_VOTELINE_DB As String = "voterept.mdb"

    Private msDBPath As String


    ''' <summary>
    ''' Returns False for any report type other than the two voteline types. If the filter passes an
    ''' exception, it is logged here.
    ''' </summary>
    Public Function GenerateReport(ByVal nReportType As enuReportTypes, ByVal bPrint As Boolean) As Boolean
        Dim strNativeInfo As String = String.Empty

        Try
            Select Case nReportType

                Case enuReportTypes.REPORT_VOTELINE_REPORT

                    GenerateReport = GenerateVotelineReport(bPrint)

                Case enuReportTypes.REPORT_VOTELINE_SUMMARY

                    GenerateReport = GenerateVotelineSummary(bPrint)

                Case Else

                    GenerateReport = False
            End Select

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, False)
        End Try
    End Function

    Private Function GenerateVotelineReport(ByVal bPrint As Boolean) As Boolean

        ' Both reports build the same CReportVoteline object. Only the report type and title
        ' passed to ShowReport tell them apart, and bPrint chooses printing over display.
        Dim oCrpt As CReportVoteline

        '-- Report  (remove the .rpt)
        oCrpt = New CReportVoteline

        '-- Connection info
        CCrystalUtils.ApplyConnectionInfo(oCrpt, "Admin", "", msDBPath)

        '-- Show report
        CCrystalUtils.ShowReport(oCrpt, enuReportTypes.REPORT_VOTELINE_REPORT, TITLE_VOTELINE_REPORT, Nothing, bPrint, True)

    End Function

    Private Function GenerateVotelineSummary(ByVal bPrint As Boolean) As Boolean
        Dim oCrpt As CReportVoteline

        '-- Report  (remove the .rpt)
        oCrpt = New CReportVoteline

        '-- Connection info
        CCrystalUtils.ApplyConnectionInfo(oCrpt, "Admin", "", msDBPath)

        '-- Show report
        CCrystalUtils.ShowReport(oCrpt, enuReportTypes.REPORT_VOTELINE_SUMMARY, TITLE_VOTELINE_SUMMARY, Nothing, bPrint, True)

    End Function


End Class
