Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008
Imports OTUtility2008.modMain
Imports OTUtility2008.modDBUtils
Imports OTToolbars2008.modMain
Imports OTProcess2008.modMain

''' <summary>Patterns: their settings (from a chart's pattern plot) and the profile's tables the analysis keeps them in.</summary>
Partial Public Class COTProcessCallback

    ''' <summary>The pattern fields the analysis copies into the focus lists for each timeframe (CAnalyze.UpdateSymbolPatternStatsFL).</summary>
    Private Shared ReadOnly masPatternFields() As String = {"PNAME TEXT(50)", "PAT TEXT(10)", "STR INTEGER", "PD INTEGER"}

    Public Sub EditPatterns() Implements IOTProcessCallback.EditPatterns
        goToolbarExecute.PatternsEdit()
    End Sub

    ''' <summary>
    ''' The open profile's PatternStats tables (one per power, a row per symbol and timeframe: the final pattern of that
    ''' power) and the pattern fields of the focus lists, made when missing.
    ''' </summary>
    Private Sub EnsurePatternTables()
        Dim oDB As dao.Database = goGlobals.gdbProfile
        If oDB Is Nothing OrElse goVote Is Nothing Then Exit Sub
        For nPower As Integer = enuPatternPower.enuPatternPowerOff To enuPatternPower.PowerPotentialC
            If Not DAOTableExists(oDB, PAT_STATS_TABLE & nPower) Then
                oDB.Execute("CREATE TABLE [" & PAT_STATS_TABLE & nPower & "] ([Symbol] TEXT(20), [Country] TEXT(10), [Exchange] TEXT(50), [SymbolType] INTEGER, " &
                            "[Periodicity] INTEGER, [Compression] INTEGER, [Date] DATETIME, [PName] TEXT(50), [PAT] TEXT(10), [STR] INTEGER, [PD] INTEGER)")
            End If
        Next nPower
        oDB.TableDefs.Refresh()
        Call AddFocusListFields(oDB, masPatternFields)
    End Sub

End Class
