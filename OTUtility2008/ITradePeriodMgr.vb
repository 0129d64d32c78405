Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
''' The program's trade-period manager (OTExchangeMgr2008.CTradePeriodMgr) as the parts reach it
''' through modMain.goTradePeriodMgr: trade periods per periodicity/compression and per symbol,
''' trade dates, and the exchange and holiday settings.
''' </summary>
<Guid("A4B89485-F69D-4724-89EA-1387388DC902")> _
Public Interface ITradePeriodMgr

    ''' <summary>The default trade period of a periodicity and compression (goTradePeriodMgr(p, c)).</summary>
    Default ReadOnly Property Item(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As INSTradePeriodPC
    Function DefaultTP(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As INSTradePeriodPC
    Function GetReference(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nTimeZone As enuNSTimeZone, ByVal oNotify As Object) As INSTradePeriodPC
    Function MakeTradeDate(ByVal sCountry As String, ByVal sExchange As String, ByVal dDate As Date, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Date
    Function MaxTBOSize(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
    ReadOnly Property BASETBOOFFSET() As Integer
    ReadOnly Property DefaultCountry() As String
    ReadOnly Property DefaultExchange() As String
    ReadOnly Property SymbolsDBCountry() As String
    Sub DoExchangeSettings(ByVal bFirstTime As Boolean)
    Sub DoHolidaySettings()

End Interface
