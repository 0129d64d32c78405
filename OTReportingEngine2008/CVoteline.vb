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

    Private Const VOTELINE_TABLE As String = "Voteline"

    ''' <summary>
    ''' The report reads voterept.mdb beside the program; an empty one is made on first use.
    ''' </summary>
    Public Sub New()
        msDBPath = OTUtility2008.modAppUtils.AppPath & "\" & REPORT_SYMBOL_VOTELINE_DB
        If Not OTUtility2008.modAppUtils.FileExists(msDBPath) Then
            Dim oDB As dao.Database = goDBEngine.CreateDatabase(msDBPath, ";LANGID=0x0409;CP=1252;COUNTRY=0")
            oDB.Execute("CREATE TABLE [" & VOTELINE_TABLE & "] ([Symbol] TEXT(20), [TimeFrame] TEXT(30), [Strategy] TEXT(50), [Date] DATETIME, [VoteLine] LONG, [Advisor] LONG, [Bars] LONG)")
            oDB.Close()
        End If
    End Sub

    ''' <summary>
    ''' The report database's Voteline table made again from the votes the analysis keeps in the open profile's
    ''' FocusList table: for each symbol and analyzed timeframe, the voted signal, the advisor, the bars in the signal
    ''' and the strategy that gave it, with the date of the run.
    ''' </summary>
    Private Sub CopyProfileVotes(ByVal oDB As dao.Database)
        Dim oProfileDB As dao.Database = goGlobals.gdbProfile
        Dim oInsert As dao.QueryDef
        Dim oRS As dao.Recordset
        Dim oPeriod As CPeriod
        Dim sPrefix As String

        oDB.Execute("DELETE FROM [" & VOTELINE_TABLE & "]")
        If oProfileDB Is Nothing OrElse goVote Is Nothing OrElse Not DAOTableExists(oProfileDB, "FocusList") Then Exit Sub
        oInsert = oDB.CreateQueryDef("", "PARAMETERS [parSymbol] Text, [parTimeFrame] Text, [parStrategy] Text, [parDate] DateTime, [parVoteLine] Long, [parAdvisor] Long, [parBars] Long; " &
                                     "INSERT INTO [" & VOTELINE_TABLE & "] ([Symbol], [TimeFrame], [Strategy], [Date], [VoteLine], [Advisor], [Bars]) VALUES ([parSymbol], [parTimeFrame], [parStrategy], [parDate], [parVoteLine], [parAdvisor], [parBars])")
        For nPeriod As Integer = 0 To goVote.NumPeriods - 1
            oPeriod = goVote.Period(nPeriod)
            sPrefix = oPeriod.FieldPrefix()
            If Not DAOFieldExists(oProfileDB.TableDefs("FocusList"), sPrefix & "SIG") Then Continue For
            oRS = oProfileDB.OpenRecordset("SELECT * FROM [FocusList] WHERE [" & sPrefix & "SIG] IS NOT NULL ORDER BY [Symbol]", dao.RecordsetTypeEnum.dbOpenSnapshot)
            While Not oRS.EOF
                oInsert.Parameters("parSymbol").Value = oRS.Fields("Symbol").Value
                oInsert.Parameters("parTimeFrame").Value = oPeriod.ToString()
                oInsert.Parameters("parStrategy").Value = ScreenForNull(oRS.Fields(sPrefix & "STRATEGY").Value, "")
                oInsert.Parameters("parDate").Value = oRS.Fields("SigRunDate").Value
                oInsert.Parameters("parVoteLine").Value = oRS.Fields(sPrefix & "SIG").Value
                oInsert.Parameters("parAdvisor").Value = oRS.Fields(sPrefix & "ADV").Value
                oInsert.Parameters("parBars").Value = oRS.Fields(sPrefix & "BARS").Value
                oInsert.Execute()
                oRS.MoveNext()
            End While
            oRS.Close()
        Next nPeriod
    End Sub

    ''' <summary>The open profile's votes, through the report database, as the report's data.</summary>
    Private Function LoadVotelineData() As DataTable
        Dim oTable As New DataTable(VOTELINE_TABLE)
        Dim oDB As dao.Database = goDBEngine.OpenDatabase(msDBPath)
        CopyProfileVotes(oDB)
        Dim oRS As dao.Recordset = oDB.OpenRecordset(VOTELINE_TABLE, dao.RecordsetTypeEnum.dbOpenSnapshot)
        For Each oField As dao.Field In oRS.Fields
            oTable.Columns.Add(oField.Name)
        Next
        While Not oRS.EOF
            Dim oRow As DataRow = oTable.NewRow
            For Each oField As dao.Field In oRS.Fields
                oRow(oField.Name) = oField.Value
            Next
            oTable.Rows.Add(oRow)
            oRS.MoveNext()
        End While
        oRS.Close()
        oDB.Close()
        Return oTable
    End Function


    ''' <summary>
    ''' Returns False for any report type other than the two voteline types, and when the open profile
    ''' has no votes. If the filter passes an exception, it is logged here.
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
        Dim oData As DataTable

        '-- Report  (remove the .rpt)
        oCrpt = New CReportVoteline

        '-- Connection info
        CCrystalUtils.ApplyConnectionInfo(oCrpt, "Admin", "", msDBPath)
        oData = LoadVotelineData()
        If oData.Rows.Count = 0 Then Return False
        oCrpt.SetDataSource(oData)

        '-- Show report
        CCrystalUtils.ShowReport(oCrpt, enuReportTypes.REPORT_VOTELINE_REPORT, TITLE_VOTELINE_REPORT, Nothing, bPrint, True)
        GenerateVotelineReport = True

    End Function

    Private Function GenerateVotelineSummary(ByVal bPrint As Boolean) As Boolean
        Dim oCrpt As CReportVoteline
        Dim oData As DataTable

        '-- Report  (remove the .rpt)
        oCrpt = New CReportVoteline

        '-- Connection info
        CCrystalUtils.ApplyConnectionInfo(oCrpt, "Admin", "", msDBPath)
        oData = LoadVotelineData()
        If oData.Rows.Count = 0 Then Return False
        oCrpt.SetDataSource(oData)

        '-- Show report
        CCrystalUtils.ShowReport(oCrpt, enuReportTypes.REPORT_VOTELINE_SUMMARY, TITLE_VOTELINE_SUMMARY, Nothing, bPrint, True)
        GenerateVotelineSummary = True

    End Function


End Class
