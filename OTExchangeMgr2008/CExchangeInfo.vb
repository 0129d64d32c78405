''' <summary>
''' The trading hours (exchange time, minutes after midnight), time zone, tick size and holidays
''' of one exchange.
''' </summary>
Public Class CExchangeInfo

    Public Country As String
    Public Exchange As String
    Public OpenMinute As Integer = 9 * 60 + 30
    Public CloseMinute As Integer = 16 * 60
    Public TickSize As Double = 0.01
    Public Zone As TimeZoneInfo = FindZone("Eastern Standard Time", "America/New_York")
    Public Holidays As New HashSet(Of Date)

    Public Sub New(ByVal sCountry As String, ByVal sExchange As String)
        Country = sCountry
        Exchange = sExchange
    End Sub

    ''' <summary>The zone by its Windows or its IANA name; the local zone when neither is known.</summary>
    Friend Shared Function FindZone(ByVal sWindowsId As String, ByVal sIanaId As String) As TimeZoneInfo
        For Each sId As String In New String() {sWindowsId, sIanaId}
            Try
                Return TimeZoneInfo.FindSystemTimeZoneById(sId)
            Catch ex As Exception
            End Try
        Next
        Return TimeZoneInfo.Local
    End Function

End Class
