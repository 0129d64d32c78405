<System.Runtime.InteropServices.Guid("3B163C66-3F5C-4B38-ABC4-112120E7143B")>
Public Enum enuPeriodicity
    ''' <summary>
    ''' Ticks is 0 and Yearly is 6. enuPeriodAll sits apart at 255.
    ''' </summary>
    enuPeriodInvalid = -1 ' indicates invalid period
    enuPeriodTicks = 0
    enuPeriodMinutes
    enuPeriodDaily
    enuPeriodWeekly
    enuPeriodMonthly
    enuPeriodQuarterly
    enuPeriodYearly
    enuPeriodAll = 255
End Enum
