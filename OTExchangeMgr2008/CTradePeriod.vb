Imports AlbeTix

''' <summary>
''' The trade periods of one exchange at one periodicity and compression. Bars are numbered by
''' TBO (trade bar offset): BASETBOOFFSET is the bar holding the first trading day of 1900, and
''' each further bar adds one. Trading days are Monday to Friday except the exchange's holidays;
''' intraday bars split the session (open to close, exchange time) into Compression minutes and
''' carry their close time. A bar's date is its last trading day (daily and longer) or its close
''' time (intraday); a date that falls outside trading belongs to the bar before it.
''' </summary>
Public Class CTradePeriod
    Implements INSTradePeriodPC

    ''' <summary>
    ''' Every day, week and month number counts from this date; WeekdaysIn needs the first day of
    ''' each seven-day block to be a Monday, so moving it would shift every weekday count and every
    ''' bar number.
    ''' </summary>
    Private Shared ReadOnly mdBaseDate As New Date(1900, 1, 1)   ' a Monday
    Private Shared ReadOnly mdMaxDate As New Date(2099, 12, 31)

    ''' <summary>
    ''' Shared with CTradePeriodMgr, which edits exchanges in place in SetExchanges, so new hours,
    ''' tick size and holidays reach this period without it being rebuilt.
    ''' </summary>
    Private moExchange As CExchangeInfo
    Private msSymbol As String
    Private mnPeriodicity As enuPeriodicity
    Private mnCompression As Short
    Private mnTimeZone As enuNSTimeZone
    Private moDP As CNSDPBase

    Friend Sub New(ByVal oExchange As CExchangeInfo, ByVal sSymbol As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nTimeZone As enuNSTimeZone)
        moExchange = oExchange
        msSymbol = If(sSymbol, "")
        mnPeriodicity = nPeriodicity
        ' Zero or negative compression becomes 1, so the divisions by mnCompression below never
        ' divide by zero.
        mnCompression = CShort(Math.Max(1, CInt(nCompression)))
        mnTimeZone = nTimeZone
    End Sub

    Public Sub SetDP(ByVal oDP As CNSDPBase) Implements INSTradePeriodPC.SetDP
        moDP = oDP
    End Sub

#Region "Properties"

    Public ReadOnly Property Country() As String Implements INSTradePeriodPC.Country
        Get
            Return moExchange.Country
        End Get
    End Property

    Public ReadOnly Property Symbol() As String Implements INSTradePeriodPC.Symbol
        Get
            Return msSymbol
        End Get
    End Property

    Public ReadOnly Property Exchange() As String Implements INSTradePeriodPC.Exchange
        Get
            Return moExchange.Exchange
        End Get
    End Property

    Public ReadOnly Property Periodicity() As enuPeriodicity Implements INSTradePeriodPC.Periodicity
        Get
            Return mnPeriodicity
        End Get
    End Property

    Public ReadOnly Property Compression() As Short Implements INSTradePeriodPC.Compression
        Get
            Return mnCompression
        End Get
    End Property

    Public ReadOnly Property TickSize() As Double Implements INSTradePeriodPC.TickSize
        Get
            Return moExchange.TickSize
        End Get
    End Property

    Public ReadOnly Property PriceModifier() As Double Implements INSTradePeriodPC.PriceModifier
        Get
            Return 1
        End Get
    End Property

    Public ReadOnly Property NumSessions() As Short Implements INSTradePeriodPC.NumSessions
        Get
            Return 1
        End Get
    End Property

    Public ReadOnly Property NumDailySessions() As Short Implements INSTradePeriodPC.NumDailySessions
        Get
            Return 1
        End Get
    End Property

    ''' <summary>
    ''' nSession is not used: there is one session a day, opened on the date part of dWeekDate,
    ''' whether or not that day trades.
    ''' </summary>
    Default Public ReadOnly Property SessionOpen(ByVal dWeekDate As Date, ByVal nSession As Short) As Date Implements INSTradePeriodPC.SessionOpen
        Get
            Return MakeOpenDate(dWeekDate)
        End Get
    End Property

    Public ReadOnly Property SessionClose(ByVal dWeekDate As Date, ByVal nSession As Short) As Date Implements INSTradePeriodPC.SessionClose
        Get
            Return MakeCloseDate(dWeekDate)
        End Get
    End Property

    ''' <summary>0 inside the session, -1 outside it.</summary>
    Public ReadOnly Property SessionNumber(ByVal dDate As Date) As Short Implements INSTradePeriodPC.SessionNumber
        Get
            Return CShort(If(InSession(dDate), 0, -1))
        End Get
    End Property

    Public ReadOnly Property AllSessions() As Boolean Implements INSTradePeriodPC.AllSessions
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property NumBarsPerYear() As Integer Implements INSTradePeriodPC.NumBarsPerYear
        Get
            ' A year is taken as 252 trading days, 52 weeks, 12 months or 4 quarters, floored at
            ' one bar; e.g. a 390-minute session at compression 5 gives 78 bars a day and 252 * 78
            ' = 19656.
            Select Case mnPeriodicity
                Case enuPeriodicity.enuPeriodTicks, enuPeriodicity.enuPeriodMinutes : Return 252 * BarsPerDay()
                Case enuPeriodicity.enuPeriodWeekly : Return Math.Max(1, 52 \ mnCompression)
                Case enuPeriodicity.enuPeriodMonthly : Return Math.Max(1, 12 \ mnCompression)
                Case enuPeriodicity.enuPeriodQuarterly : Return Math.Max(1, 4 \ mnCompression)
                Case enuPeriodicity.enuPeriodYearly : Return 1
                Case Else : Return Math.Max(1, 252 \ mnCompression)
            End Select
        End Get
    End Property

    Public ReadOnly Property TimeZone() As enuNSTimeZone Implements INSTradePeriodPC.TimeZone
        Get
            Return mnTimeZone
        End Get
    End Property

#End Region

#Region "Trading days"

    Private ReadOnly Property IsIntraday() As Boolean
        Get
            Return mnPeriodicity = enuPeriodicity.enuPeriodMinutes OrElse mnPeriodicity = enuPeriodicity.enuPeriodTicks
        End Get
    End Property

    ''' <summary>Intraday bars per trading day; a tick periodicity counts minutes.</summary>
    Private Function BarsPerDay() As Integer
        ' Rounded up, so a session that does not divide evenly gets a shorter last bar: 390
        ' minutes at compression 60 is 6.5, so 7 bars, the last one capped at the close by
        ' ConvertTBOToDate.
        Return CInt(Math.Ceiling((moExchange.CloseMinute - moExchange.OpenMinute) / CDbl(mnCompression)))
    End Function

    Private Shared Function DayNumber(ByVal dDate As Date) As Integer
        ' Dates before the base all count as day 0, so they share the first day's numbers.
        If dDate < mdBaseDate Then Return 0
        Return (dDate.Date - mdBaseDate).Days
    End Function

    ''' <summary>Weekdays in the first nDays days from the base date.</summary>
    Private Shared Function WeekdaysIn(ByVal nDays As Integer) As Integer
        ' Whole weeks give 5 weekdays each, and at most the first 5 days of the leftover block are
        ' weekdays; e.g. 10 days is 5 + 3 = 8 and 13 days is 5 + 5 = 10.
        Return (nDays \ 7) * 5 + Math.Min(nDays Mod 7, 5)
    End Function

    Private Function IsTradingDay(ByVal dDate As Date) As Boolean
        Return dDate.DayOfWeek <> DayOfWeek.Saturday AndAlso dDate.DayOfWeek <> DayOfWeek.Sunday AndAlso Not moExchange.Holidays.Contains(dDate.Date)
    End Function

    ''' <summary>Number of the trading day dDate falls on, or of the last one before it.</summary>
    Private Function TradingDayIndex(ByVal dDate As Date) As Integer
        ' Only holidays from the base date to dDate that fall on weekdays are subtracted, since
        ' weekend days are never counted by WeekdaysIn; the loop runs over the whole holiday set
        ' on each call.
        Dim nHolidays As Integer = 0
        For Each dHoliday As Date In moExchange.Holidays
            If dHoliday >= mdBaseDate AndAlso dHoliday <= dDate.Date AndAlso dHoliday.DayOfWeek <> DayOfWeek.Saturday AndAlso dHoliday.DayOfWeek <> DayOfWeek.Sunday Then nHolidays += 1
        Next
        ' WeekdaysIn(DayNumber + 1) counts weekdays through dDate inclusive and the -1 makes the
        ' index zero-based: Monday 1900-01-01 is 0, and Saturday 1900-01-06 gives 5 - 1 = 4, the
        ' Friday's index.
        Return WeekdaysIn(DayNumber(dDate) + 1) - nHolidays - 1
    End Function

    Private Function TradingDayFromIndex(ByVal nIndex As Integer) As Date
        Dim dDate As Date
        If nIndex < 0 Then nIndex = 0
        ' Starting guess is the date of index nIndex with no holidays, e.g. 7 gives 7 + 2 = 9
        ' days, Wednesday 1900-01-10; holidays only move the answer later, so the guess is never
        ' past it.
        dDate = mdBaseDate.AddDays((nIndex \ 5) * 7 + nIndex Mod 5)
        ' Steps a day at a time until the first trading day whose index reaches nIndex; the index
        ' rises by one per trading day, so that day has exactly nIndex.
        Do While TradingDayIndex(dDate) < nIndex OrElse Not IsTradingDay(dDate)
            dDate = dDate.AddDays(1)
        Loop
        Return dDate
    End Function

    Private Shared Function MonthNumber(ByVal dDate As Date) As Integer
        If dDate < mdBaseDate Then Return 0
        ' Zero-based months since January 1900, e.g. March 1901 is 12 + 2 = 14.
        Return (dDate.Year - 1900) * 12 + dDate.Month - 1
    End Function

    ''' <summary>The last trading day on or before dDate.</summary>
    Private Function LastTradingDay(ByVal dDate As Date) As Date
        ' A weekend or holiday goes back to the trading day before it, e.g. a Saturday to its
        ' Friday.
        Return TradingDayFromIndex(TradingDayIndex(dDate))
    End Function

#End Region

#Region "Bar numbers"

    Public Function ConvertDateToTBO(ByVal dDate As Date) As Integer Implements INSTradePeriodPC.ConvertDateToTBO
        Dim nBar As Integer
        Dim nBase As Integer = CTradePeriodMgr.BASE_TBO_OFFSET

        Select Case mnPeriodicity
            Case enuPeriodicity.enuPeriodTicks, enuPeriodicity.enuPeriodMinutes
                Dim nPerDay As Integer = BarsPerDay()
                Dim nDay As Integer = TradingDayIndex(dDate)
                Dim fMinute As Double = dDate.TimeOfDay.TotalMinutes
                ' Non-trading days and times after the close take the last bar of day nDay, which
                ' for a weekend is the last bar of the trading day before.
                If Not IsTradingDay(dDate) OrElse fMinute > moExchange.CloseMinute Then
                    nBar = (nDay + 1) * nPerDay - 1
                ElseIf fMinute <= moExchange.OpenMinute Then
                    ' Times at or before the open belong to the previous trading day's last bar.
                    nBar = nDay * nPerDay - 1
                Else
                    ' Bar k of a day covers (open + k * Compression, open + (k + 1) *
                    ' Compression]; with open 570 and compression 30, 10:15 (615) gives Ceiling(45
                    ' / 30) - 1 = 1, and exactly the close is the day's last bar.
                    nBar = nDay * nPerDay + CInt(Math.Ceiling((fMinute - moExchange.OpenMinute) / mnCompression)) - 1
                End If
                Return nBase + nBar
            Case enuPeriodicity.enuPeriodWeekly
                ' Calendar weeks counted from the base Monday, so weeks without any trading day
                ' still take a number.
                Return nBase + (DayNumber(dDate) \ 7) \ mnCompression
            Case enuPeriodicity.enuPeriodMonthly
                Return nBase + MonthNumber(dDate) \ mnCompression
            Case enuPeriodicity.enuPeriodQuarterly
                Return nBase + (MonthNumber(dDate) \ 3) \ mnCompression
            Case enuPeriodicity.enuPeriodYearly
                Return nBase + (MonthNumber(dDate) \ 12) \ mnCompression
            Case Else
                ' Daily and every other periodicity group Compression trading days per bar.
                Return nBase + TradingDayIndex(dDate) \ mnCompression
        End Select
    End Function

    Public Function ConvertTBOToDate(ByVal lTBO As Integer) As Date Implements INSTradePeriodPC.ConvertTBOToDate
        ' TBOs below the base offset all map to the first bar.
        Dim nBar As Integer = Math.Max(0, lTBO - CTradePeriodMgr.BASE_TBO_OFFSET)
        ' Last underlying unit of the compressed bar: bar 2 at compression 3 covers units 6 to 8,
        ' so nLast is 8.
        Dim nLast As Integer = nBar * mnCompression + mnCompression - 1

        Select Case mnPeriodicity
            Case enuPeriodicity.enuPeriodTicks, enuPeriodicity.enuPeriodMinutes
                Dim nPerDay As Integer = BarsPerDay()
                ' Intraday bars are single units, so nBar is used directly; the close time is
                ' capped at the session close, e.g. bar 6 of 7 at compression 60 from 570 gives
                ' 990, returned as 960.
                Dim nMinute As Integer = Math.Min(moExchange.OpenMinute + ((nBar Mod nPerDay) + 1) * mnCompression, moExchange.CloseMinute)
                Return TradingDayFromIndex(nBar \ nPerDay).AddMinutes(nMinute)
            Case enuPeriodicity.enuPeriodWeekly
                ' Day 4 of week nLast is its Friday; a Friday holiday falls back to the Thursday.
                Return LastTradingDay(mdBaseDate.AddDays(nLast * 7 + 4))
            Case enuPeriodicity.enuPeriodMonthly
                ' One day before the start of the following month is the month's last calendar
                ' day, e.g. nLast 0 gives 1900-01-31, then moved back to a trading day.
                Return LastTradingDay(mdBaseDate.AddMonths(nLast + 1).AddDays(-1))
            Case enuPeriodicity.enuPeriodQuarterly
                Return LastTradingDay(mdBaseDate.AddMonths((nLast + 1) * 3).AddDays(-1))
            Case enuPeriodicity.enuPeriodYearly
                Return LastTradingDay(mdBaseDate.AddYears(nLast + 1).AddDays(-1))
            Case Else
                ' The last trading day of the group: at compression 5 with no holidays, bar 0 is
                ' index 4, Friday 1900-01-05.
                Return TradingDayFromIndex(nLast)
        End Select
    End Function

    Public Function MakeTradeDate(ByVal dDate As Date) As Date Implements INSTradePeriodPC.MakeTradeDate
        ' The round trip snaps a date to its bar's date, e.g. a Saturday to Friday for daily bars,
        ' or 10:15 to 10:30 for 30-minute bars.
        Return ConvertTBOToDate(ConvertDateToTBO(dDate))
    End Function

    Public Function DateBarsAfter(ByVal dDate As Date, ByVal lNumBars As Integer) As Date Implements INSTradePeriodPC.DateBarsAfter
        Return ConvertTBOToDate(ConvertDateToTBO(dDate) + lNumBars)
    End Function

    Public Function PrevTradeDate(ByVal dDate As Date) As Date Implements INSTradePeriodPC.PrevTradeDate
        Return ConvertTBOToDate(ConvertDateToTBO(dDate) - 1)
    End Function

    Public Function NextTradeDate(ByVal dDate As Date) As Date Implements INSTradePeriodPC.NextTradeDate
        Return ConvertTBOToDate(ConvertDateToTBO(dDate) + 1)
    End Function

    Public Function NumTradeBarsBetween(ByVal dDate1 As Date, ByVal dDate2 As Date) As Integer Implements INSTradePeriodPC.NumTradeBarsBetween
        ' Negative when dDate2 lies in an earlier bar than dDate1.
        Return ConvertDateToTBO(dDate2) - ConvertDateToTBO(dDate1)
    End Function

    ''' <summary>Hands back the bar's date and number; True when dDate itself is a trading time.</summary>
    Public Function ValidateDate(ByVal dDate As Date, ByRef dValidDate As Date, ByRef lTBO As Integer) As Boolean Implements INSTradePeriodPC.ValidateDate
        lTBO = ConvertDateToTBO(dDate)
        ' The bar date is handed back even when dDate itself is not a trading time.
        dValidDate = ConvertTBOToDate(lTBO)
        Return IsValidDate(dDate)
    End Function

    Public Sub GetDateBounds(ByRef pdMinDate As Date, ByRef pdMaxDate As Date) Implements INSTradePeriodPC.GetDateBounds
        pdMinDate = mdBaseDate
        pdMaxDate = mdMaxDate
    End Sub

    Friend Function MaxTBOSize() As Integer
        ' +1 counts the bar holding mdMaxDate as well as the first bar.
        Return ConvertDateToTBO(mdMaxDate) - CTradePeriodMgr.BASE_TBO_OFFSET + 1
    End Function

#End Region

#Region "Sessions and time zones"

    Public Function InSession(ByVal dDate As Date) As Boolean Implements INSTradePeriodPC.InSession
        Dim fMinute As Double = dDate.TimeOfDay.TotalMinutes
        ' Both the open and the close minute count as inside; the time of day is taken as given,
        ' without zone conversion.
        Return IsTradingDay(dDate) AndAlso fMinute >= moExchange.OpenMinute AndAlso fMinute <= moExchange.CloseMinute
    End Function

    Public Function MakeOpenDate(ByVal dDate As Date) As Date Implements INSTradePeriodPC.MakeOpenDate
        Return dDate.Date.AddMinutes(moExchange.OpenMinute)
    End Function

    Public Function MakeCloseDate(ByVal dDate As Date) As Date Implements INSTradePeriodPC.MakeCloseDate
        Return dDate.Date.AddMinutes(moExchange.CloseMinute)
    End Function

    ''' <summary>Trading day, and for intraday periods inside the session.</summary>
    Public Function IsValidDate(ByVal dDate As Date) As Boolean Implements INSTradePeriodPC.IsValidDate
        If IsIntraday Then Return InSession(dDate)
        Return IsTradingDay(dDate)
    End Function

    Public Function IsHoliday(ByVal dDate As Date) As Boolean Implements INSTradePeriodPC.IsHoliday
        Return moExchange.Holidays.Contains(dDate.Date)
    End Function

    Public Function DateTZLocalToExchange(ByVal dDate As Date, ByVal bUseDST As Boolean) As Date Implements INSTradePeriodPC.DateTZLocalToExchange
        ' dDate is read as machine local time whatever its Kind.
        Dim dUtc As Date = DateTime.SpecifyKind(dDate, DateTimeKind.Local).ToUniversalTime()
        If bUseDST Then Return TimeZoneInfo.ConvertTimeFromUtc(dUtc, moExchange.Zone)
        ' Without daylight saving only the zone's standard offset is applied, so in summer the
        ' result is an hour earlier than the DST path.
        Return dUtc.Add(moExchange.Zone.BaseUtcOffset)
    End Function

    Public Function DateTZExchangeToLocal(ByVal dDate As Date, ByVal bUseDST As Boolean) As Date Implements INSTradePeriodPC.DateTZExchangeToLocal
        Dim dUtc As Date
        If bUseDST Then
            ' Unspecified is needed because ConvertTimeToUtc rejects a Local-kind date with a zone
            ' other than the local one.
            dUtc = TimeZoneInfo.ConvertTimeToUtc(DateTime.SpecifyKind(dDate, DateTimeKind.Unspecified), moExchange.Zone)
        Else
            dUtc = DateTime.SpecifyKind(dDate.Subtract(moExchange.Zone.BaseUtcOffset), DateTimeKind.Utc)
        End If
        Return dUtc.ToLocalTime()
    End Function

    Public Function IsDuringDST(ByVal dDate As Date) As Boolean Implements INSTradePeriodPC.IsDuringDST
        Return moExchange.Zone.IsDaylightSavingTime(DateTime.SpecifyKind(dDate, DateTimeKind.Unspecified))
    End Function

    ''' <summary>The trade date of a daily time stamp (local time first made exchange time).</summary>
    Public Function AdjustDailyDate(ByVal dDate As Date, ByVal bLocalTime As Boolean, ByRef dAdjustDate As Date) As Boolean Implements INSTradePeriodPC.AdjustDailyDate
        If bLocalTime Then dDate = DateTZLocalToExchange(dDate, True)
        dAdjustDate = MakeTradeDate(dDate)
        ' The result is tested on the converted date, while dAdjustDate is its bar's date.
        Return IsTradingDay(dDate)
    End Function

    ''' <summary>Takes the daylight saving hour off a date inside it (bReverse puts it back).</summary>
    Public Function AdjustDateDST(ByVal dDate As Date, ByVal bReverse As Boolean) As Date Implements INSTradePeriodPC.AdjustDateDST
        ' Whether the hour applies is decided from dDate as passed in, e.g. 10:00 during daylight
        ' saving becomes 9:00, or 11:00 with bReverse.
        If Not IsDuringDST(dDate) Then Return dDate
        Return dDate.AddHours(If(bReverse, 1, -1))
    End Function

#End Region

End Class
