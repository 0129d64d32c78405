' Declares the trading calendar for one symbol and bar size. It covers session open and close
' times, stepping between trade dates, conversion between dates and integer TBO values, and
' shifting between local and exchange time with daylight saving time. SetDP attaches a data
' object, and the remaining members are read-only properties or functions of a date.
Option Strict On
Option Explicit On

<Runtime.InteropServices.Guid("D3B121A4-2B26-4EB5-BA42-B26C26150874")> _
Public Interface INSTradePeriodPC
	Sub SetDP(ByVal oDP As CNSDPBase)
	ReadOnly Property Country() As String
	ReadOnly Property Symbol() As String
	ReadOnly Property Exchange() As String
	ReadOnly Property Periodicity() As enuPeriodicity
	ReadOnly Property Compression() As Short
	ReadOnly Property TickSize() As Double
	ReadOnly Property PriceModifier() As Double
	ReadOnly Property NumSessions() As Short
	ReadOnly Property NumDailySessions() As Short
	''' <summary>
	''' As the Default property, an expression such as oPeriod(dWeekDate, nSession) reads
	''' SessionOpen.
	''' </summary>
	Default ReadOnly Property SessionOpen(ByVal dWeekDate As Date, ByVal nSession As Short) As Date
	ReadOnly Property SessionClose(ByVal dWeekDate As Date, ByVal nSession As Short) As Date
	ReadOnly Property SessionNumber(ByVal dDate As Date) As Short
	ReadOnly Property AllSessions() As Boolean
	'Session Dates
	ReadOnly Property NumBarsPerYear() As Integer
	ReadOnly Property TimeZone() As enuNSTimeZone
	Function MakeTradeDate(ByVal dDate As Date) As Date
	Function ConvertTBOToDate(ByVal lTBO As Integer) As Date
	Function ConvertDateToTBO(ByVal dDate As Date) As Integer
	Function DateBarsAfter(ByVal dDate As Date, ByVal lNumBars As Integer) As Date
	Function PrevTradeDate(ByVal dDate As Date) As Date
	Function NextTradeDate(ByVal dDate As Date) As Date
	Function NumTradeBarsBetween(ByVal dDate1 As Date, ByVal dDate2 As Date) As Integer
	''' <summary>
	''' The Boolean result comes with the corrected date and its TBO through the two ByRef
	''' parameters.
	''' </summary>
	Function ValidateDate(ByVal dDate As Date, ByRef dValidDate As Date, ByRef lTBO As Integer) As Boolean
	Function InSession(ByVal dDate As Date) As Boolean
	Function MakeOpenDate(ByVal dDate As Date) As Date
	Function MakeCloseDate(ByVal dDate As Date) As Date
	Function DateTZLocalToExchange(ByVal dDate As Date, ByVal bUseDST As Boolean) As Date
	Function DateTZExchangeToLocal(ByVal dDate As Date, ByVal bUseDST As Boolean) As Date
	Function IsDuringDST(ByVal dDate As Date) As Boolean
	Function AdjustDailyDate(ByVal dDate As Date, ByVal bLocalTime As Boolean, ByRef dAdjustDate As Date) As Boolean
	Function IsValidDate(ByVal dDate As Date) As Boolean
	Function IsHoliday(ByVal dDate As Date) As Boolean
	''' <summary>
	''' Both bounds come back through ByRef parameters rather than as a return value.
	''' </summary>
	Sub GetDateBounds(ByRef pdMinDate As Date, ByRef pdMaxDate As Date)
	Function AdjustDateDST(ByVal dDate As Date, ByVal bReverse As Boolean) As Date
End Interface
