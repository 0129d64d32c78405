' Declares conversion of dates between enuNSTimeZone zones, either directly or through UTC, each
' conversion taking a flag for daylight saving time, plus the system zone setting and a display
' name per zone.
Option Strict On
Option Explicit On

<Runtime.InteropServices.Guid("2EDE5C25-23B2-4E42-9F96-24DE1B1F4610")> _
Public Interface INSTimeZoneMgr
	Property SystemTimeZone() As enuNSTimeZone
	Function ConvertDate(ByVal dDate As Date, ByVal nTZFrom As enuNSTimeZone, ByVal nTZTo As enuNSTimeZone, ByVal bUseDST As Boolean) As Date
	Function ConvertDateToUTC(ByVal dTZDate As Date, ByVal nTZFrom As enuNSTimeZone, ByVal bUseDST As Boolean) As Date
	Function ConvertDateFromUTC(ByVal dUTCDate As Date, ByVal nTZTo As enuNSTimeZone, ByVal bUseDST As Boolean) As Date
	Function GetTimeZoneDisplayName(ByVal nTimeZoneId As enuNSTimeZone) As String
End Interface
