Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

''' <summary>
''' The process library's own globals. The globals it shares with the other parts (goGlobals, goProfile,
''' goWorld, goProfileIni, goVote, goTradePeriodMgr, goOTProcessCallback, gbTraceData) are OTUtility2008.modMain's;
''' goProcess and goMouse are AlbeTix.modMain's.
''' </summary>
Public Module modMain

    Public goDataServer As CDataServer
    Public goAnalyzeServer As CAnalyzeServer
    Public goCOTData As CCOTData
    Public goSeasonality As CSeasonality
    Friend goSecurity As New CSecurity
    Public goOmniScans As New DordaZa.COmniScans
    Public goDataSymbolObject As New CSymbol
    Public goSymbolMgr As New CSymbolMgr
    Public goGraphicalObjects As New CGraphicalObjects
    ''' <summary>The program's pattern manager (set by the host, like the other shared objects).</summary>
    Public goPatternMgr As OTPatternEngine2008.CPatternManager

    ''' <summary>Periods of the average true range that the data packets keep (the program's default ATR length).</summary>
    Public gnPeriodsATR As Integer = 14

End Module
