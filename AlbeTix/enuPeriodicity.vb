''' <summary>
''' Names bar periodicities. The core values run from -1 for invalid, through the consecutive
''' Ticks-to-Yearly codes, to 255 for all, and the remaining members are caller aliases. Most
''' aliases repeat a core value, so several names share one number, and converting such a value to
''' text may give any of them. The extra codes from 256 upward stand apart from the core range.
''' </summary>
<System.Runtime.InteropServices.Guid("3B163C66-3F5C-4B38-ABC4-112120E7143B")>
Public Enum enuPeriodicity
    ''' <summary>
    ''' Ticks is 0 and Yearly is 6. enuPeriodAll sits apart at 255.
    ''' </summary>
    enuPeriodInvalid = -1 ' indicates invalid period
    ''' <summary>
    ''' An unset periodicity field holds 0, so it reads as Ticks, not as Invalid.
    ''' </summary>
    enuPeriodTicks = 0
    ''' <summary>
    ''' Minutes to Yearly take 1 to 6 implicitly, so inserting a member here shifts every later
    ''' value.
    ''' </summary>
    enuPeriodMinutes
    enuPeriodDaily
    enuPeriodWeekly
    enuPeriodMonthly
    enuPeriodQuarterly
    enuPeriodYearly
    enuPeriodAll = 255
    ' Further names that callers use (added for the callers; see albetix notes).
    CurrentDefaultValue = 256
    DAILY = enuPeriodDaily
    DailyIntraday = 257
    Dailys = enuPeriodDaily
    Day = enuPeriodDaily
    INFERRED = 258
    INTRADAY = enuPeriodMinutes
    IntradayCustom = 259
    IntradayStandard = enuPeriodMinutes
    Invalid = enuPeriodInvalid
    MINUTE_Renamed = enuPeriodMinutes
    Minute = enuPeriodMinutes
    ''' <summary>
    ''' NinetySecond and OneMin both equal Minutes, so the enum records no bar length within
    ''' intraday data.
    ''' </summary>
    NinetySecond = enuPeriodMinutes
    NoPeriodicity = enuPeriodInvalid
    None = enuPeriodInvalid
    OT_DT = enuPeriodTicks
    OT_MINUTE = enuPeriodMinutes
    OneMin = enuPeriodMinutes
    PERIODICITY_DAY = enuPeriodDaily
    PERIODICITY_INTRADAY = enuPeriodMinutes
    PERIODICITY_MINUTE = enuPeriodMinutes
    RealTime = 266
    Undefined = enuPeriodInvalid
    Unknown = enuPeriodInvalid
    Week = enuPeriodWeekly
    Weekly = enuPeriodWeekly
    _None = enuPeriodInvalid
    ctNONE = enuPeriodInvalid
    eDaily = enuPeriodDaily
    eDay = enuPeriodDaily
    eIntraDay = enuPeriodMinutes
    ePeriodDaily = enuPeriodDaily
    ePeriodicityDaily = enuPeriodDaily
    enuDaily = enuPeriodDaily
    enuMinute = enuPeriodMinutes
    enuPeriodicityDaily = enuPeriodDaily
    enuPeriodicityMonthly = enuPeriodMonthly
    enuPeriodicityWeekly = enuPeriodWeekly
    enuPeriodicity_DAILY = enuPeriodDaily
    enuPeriodicity_MINUTE = enuPeriodMinutes
    enuPeriodicity_MONTHLY = enuPeriodMonthly
    enuPeriodicity_QUARTERLY = enuPeriodQuarterly
    enuPeriodicity_TICK = enuPeriodTicks
    enuPeriodicity_WEEKLY = enuPeriodWeekly
    enuPeriodicity_YEARLY = enuPeriodYearly
    enuUnknown = enuPeriodInvalid
    enuWeekly = enuPeriodWeekly
    monthlys = enuPeriodMonthly
    nEndOfDay = enuPeriodDaily
    nEndOfWeek = enuPeriodWeekly
    nMinute = enuPeriodMinutes
    onepEoD = enuPeriodDaily
    pePeriodicity_Daily = enuPeriodDaily
    ptyWeekly = enuPeriodWeekly
    quarterlys = enuPeriodQuarterly
    weeklys = enuPeriodWeekly
    yearlys = enuPeriodYearly
End Enum
