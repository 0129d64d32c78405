Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

''' <summary>
''' Helpers of the process library: collection keys, the "long" dates the data packets keep (whole
''' seconds since 1/1/1970) and the market date of a trade period.
''' </summary>
Public Class CProcessUtils

    Private Shared ReadOnly mdEpoch As Date = #1/1/1970#

    ''' <summary>The key of a symbol in the data and analysis collections.</summary>
    Public Shared Function Key(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As String
        Return UCase(sSymbol) & "|" & UCase(sCountry) & "|" & UCase(sExchange) & "|" & CInt(nSymbolType).ToString()
    End Function

    Public Shared Function ConvertLongToVBDate(ByVal lDate As Integer) As Date
        Return mdEpoch.AddSeconds(lDate)
    End Function

    Public Shared Function ConvertVBDateToInteger(ByVal dDate As Date) As Integer
        If dDate <= mdEpoch Then Return 0
        Return CInt(Math.Min(Int32.MaxValue, Math.Floor((dDate - mdEpoch).TotalSeconds)))
    End Function

    ''' <summary>The trade date the trade period gives for the program's current time.</summary>
    Public Shared Function GetMarketDateTP(ByVal oTP As INSTradePeriodPC) As Date
        Return oTP.MakeTradeDate(goGlobals.OT_Now())
    End Function

End Class
