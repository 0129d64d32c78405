Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008
Imports OTUtility2008.modMain
Imports OTPatternEngine2008
Imports OTToolbars2008.modMain
Imports dao

' The piece of CAnalyze with its pattern statistics helpers: the profile's PatternStats<n> tables keep, per symbol
' and timeframe, the final pattern of power n (one row; in a lab-mode dump one row per trade date).
Partial Public Class CAnalyze

    ''' <summary>The symbol's row of the power's PatternStats table takes the final pattern of that power.</summary>
    Private Sub UpdatePatternStats(ByVal oDP As INSDP, ByVal oPatternInfo As CPatternInfo, ByVal nPower As enuPatternPower)
        goProfile.UpdatePatternStats(oDP, nPower, oPatternInfo.FinalPattern(nPower), oPatternInfo.FinalStrength(nPower), _
                                     oPatternInfo.FinalShortName(nPower), oPatternInfo.FinalDirection(nPower))
    End Sub

    ''' <summary>
    ''' Lab-mode dump: for every trade date from dStartDate to the last bar, the final pattern of each power found on
    ''' the bars up to that date, as a dated row of the power's PatternStats table (earlier dated rows from that date on
    ''' are replaced).
    ''' </summary>
    Private Sub UpdatePSStats(ByVal oDP As COTDPBase, ByVal dStartDate As Date, ByVal oTP As INSTradePeriodPC)
        Dim oINSDP As INSDP = oDP
        Dim oPatternInfo As New CPatternInfo
        Dim oQuery As QueryDef
        Dim dDate As Date
        Dim nRec As Integer
        If oDP.NumRec = 0 Then Exit Sub
        For nPower As Integer = enuPatternPower.enuPatternPower1 To enuPatternPower.enuPatternPower5
            oQuery = goGlobals.gdbProfile.CreateQueryDef("", "PARAMETERS [parSymbol] Text, [parCountry] Text, [parExchange] Text, [parSymbolType] Long, [parPeriodicity] Long, [parCompression] Long, [parDate] DateTime; " & _
                "DELETE FROM [" & PAT_STATS_TABLE & nPower & "] WHERE [Symbol] = [parSymbol] AND [Country] = [parCountry] AND [Exchange] = [parExchange] AND [SymbolType] = [parSymbolType] " & _
                "AND [Periodicity] = [parPeriodicity] AND [Compression] = [parCompression] AND [Date] >= [parDate]")
            SetPatternStatsKeys(oQuery, oINSDP)
            oQuery.Parameters("parDate").Value = dStartDate
            oQuery.Execute(RecordsetOptionEnum.dbFailOnError)
        Next nPower
        dDate = dStartDate
        Do While dDate <= oINSDP.Date(oDP.NumRec - 1)
            nRec = oDP.FindRecordByDate(dDate)
            If nRec >= 0 Then
                goPatternMgr.GetFinalPatterns(oINSDP, oPatternInfo, nRec)
                For nPower As enuPatternPower = enuPatternPower.enuPatternPower1 To enuPatternPower.enuPatternPower5
                    oQuery = goGlobals.gdbProfile.CreateQueryDef("", "PARAMETERS [parSymbol] Text, [parCountry] Text, [parExchange] Text, [parSymbolType] Long, [parPeriodicity] Long, [parCompression] Long, " & _
                        "[parDate] DateTime, [parName] Text, [parShortName] Text, [parStrength] Long, [parDirection] Long; " & _
                        "INSERT INTO [" & PAT_STATS_TABLE & CInt(nPower) & "] ([Symbol], [Country], [Exchange], [SymbolType], [Periodicity], [Compression], [Date], [PName], [PAT], [STR], [PD]) " & _
                        "VALUES ([parSymbol], [parCountry], [parExchange], [parSymbolType], [parPeriodicity], [parCompression], [parDate], [parName], [parShortName], [parStrength], [parDirection])")
                    SetPatternStatsKeys(oQuery, oINSDP)
                    oQuery.Parameters("parDate").Value = dDate
                    oQuery.Parameters("parName").Value = oPatternInfo.FinalPattern(nPower)
                    oQuery.Parameters("parShortName").Value = oPatternInfo.FinalShortName(nPower)
                    oQuery.Parameters("parStrength").Value = CInt(oPatternInfo.FinalStrength(nPower))
                    oQuery.Parameters("parDirection").Value = CInt(oPatternInfo.FinalDirection(nPower))
                    oQuery.Execute(RecordsetOptionEnum.dbFailOnError)
                Next nPower
            End If
            dDate = oTP.NextTradeDate(dDate)
        Loop
    End Sub

    Private Shared Sub SetPatternStatsKeys(ByVal oQuery As QueryDef, ByVal oDP As INSDP)
        oQuery.Parameters("parSymbol").Value = oDP.Symbol
        oQuery.Parameters("parCountry").Value = oDP.Country
        oQuery.Parameters("parExchange").Value = oDP.Exchange
        oQuery.Parameters("parSymbolType").Value = CInt(oDP.SymbolType)
        oQuery.Parameters("parPeriodicity").Value = CInt(oDP.Periodicity)
        oQuery.Parameters("parCompression").Value = CInt(oDP.Compression)
    End Sub

    ''' <summary>
    ''' Lab mode: the final pattern of each power found on the bars up to dDate goes into the PatternStats tables, and
    ''' the toolbar power's into the focus lists.
    ''' </summary>
    Private Sub UpdatePatternsInfoInLabMode(ByVal oDP As COTDPBase, ByVal oTP As INSTradePeriodPC, ByVal dDate As Date)
        Dim oPatternInfo As New CPatternInfo
        Dim nStrength As enuPatternPower = CType(goToolBars.TB.PatternPower, enuPatternPower)
        Dim nRec As Integer = oDP.FindRecordByDate(oTP.MakeTradeDate(dDate))
        If nRec < 0 Then Exit Sub
        goPatternMgr.GetFinalPatterns(oDP, oPatternInfo, nRec)
        CheckPatternStatsSymbol(oDP)
        For nPower As enuPatternPower = enuPatternPower.enuPatternPower1 To enuPatternPower.enuPatternPower5
            UpdatePatternStats(oDP, oPatternInfo, nPower)
        Next nPower
        If nStrength <> enuPatternPower._None Then UpdateSymbolPatternStats(oDP, nStrength)
    End Sub

End Class
