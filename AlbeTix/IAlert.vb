''' <summary>
''' Describes one price alert: the symbol it watches, the real-time field and limit it compares, its
''' status, and the dates and prices of a trendline form. Clone and CopyProperties let a caller
''' duplicate an alert or copy values between two alerts.
''' </summary>
<System.Runtime.InteropServices.Guid("B5D66F3A-B267-46AA-9F90-8A553CFE1C44")> _
Public Interface IAlert
    Function Clone() As IAlert
    Sub CopyProperties(ByVal oAlertSource As IAlert)
    Property AlertID() As Integer
    Property Symbol() As String
    Property Country() As String
    Property Exchange() As String
    Property SymbolType() As enuSymbolType
    Property Periodicity() As enuPeriodicity
    Property Compression() As Short
    Property Limit() As Single
    Property DirectionBelow() As Boolean
    ''' <summary>
    ''' RTField and Status use enums nested in IAlertManager, so alert codes have one definition
    ''' shared with the manager.
    ''' </summary>
    Property RTField() As IAlertManager.enuAlertType
    Property Status() As IAlertManager.enuAlertStatus
    Property GTC() As Boolean
    Property DateCreated() As Date
    Property AlertType() As Integer
    Property WAVPath() As String
    Property DateHit() As Date
    Property RTValueHit() As Single
    Property Trendline() As Boolean
    Property TrendlineDate1() As Date
    Property TrendlineDate2() As Date
    Property TrendlinePrice1() As Single
    Property TrendlinePrice2() As Single

End Interface
