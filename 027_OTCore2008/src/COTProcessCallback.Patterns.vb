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
        Dim asTables As New List(Of String)
        Dim sField As String
        If oDB Is Nothing OrElse goVote Is Nothing Then Exit Sub
        For nPower As Integer = enuPatternPower.enuPatternPowerOff To enuPatternPower.PowerPotentialC
            If Not DAOTableExists(oDB, PAT_STATS_TABLE & nPower) Then
                oDB.Execute("CREATE TABLE [" & PAT_STATS_TABLE & nPower & "] ([Symbol] TEXT(20), [Country] TEXT(10), [Exchange] TEXT(50), [SymbolType] INTEGER, " &
                            "[Periodicity] INTEGER, [Compression] INTEGER, [Date] DATETIME, [PName] TEXT(50), [PAT] TEXT(10), [STR] INTEGER, [PD] INTEGER)")
            End If
        Next nPower
        oDB.TableDefs.Refresh()
        For nIndex As Integer = 0 To oDB.TableDefs.Count - 1
            If StrComp(oDB.TableDefs(nIndex).Name, "FocusList", CompareMethod.Text) = 0 OrElse oDB.TableDefs(nIndex).Name.StartsWith("FocusList_", StringComparison.OrdinalIgnoreCase) Then asTables.Add(oDB.TableDefs(nIndex).Name)
        Next nIndex
        For Each sTable As String In asTables
            For nPeriod As Integer = 0 To goVote.NumPeriods - 1
                For Each sPatternField As String In masPatternFields
                    sField = goVote.Period(nPeriod).FieldPrefix() & sPatternField
                    If Not DAOFieldExists(oDB.TableDefs(sTable), sField.Substring(0, sField.IndexOf(" "c))) Then
                        oDB.Execute("ALTER TABLE [" & sTable & "] ADD COLUMN [" & sField.Replace(" ", "] "))
                        oDB.TableDefs.Refresh()
                    End If
                Next sPatternField
            Next nPeriod
        Next sTable
    End Sub

End Class
