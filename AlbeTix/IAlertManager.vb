''' <summary>
''' Creates, edits and removes alerts. Each alert is known by an integer ID that later calls such as
''' EditAlert, UpdateAlert and RemoveAlert take. Regular alerts take a symbol object and a price.
''' Trendline alerts are defined by two date-price points, given either with a symbol object or, in
''' the non-visual form, as plain symbol fields. As an IDisposable, a manager should be disposed
''' when it is no longer needed.
''' </summary>
<System.Runtime.InteropServices.Guid("FDB6562A-C7F1-4022-B956-80AAA25D9B42")> _
Public Interface IAlertManager
    Inherits IDisposable
    <System.Runtime.InteropServices.Guid("22D4D9BE-5EC5-4340-9C21-ED80BA442EE7")> _
    Enum enuAlertStatus
        Alert_Active = 0
        Alert_Triggered = 1
        Alert_Expired = 2
    End Enum
    <System.Runtime.InteropServices.Guid("9117DD4D-1EAB-4197-9A88-6F7C14A8095E")> _
    Enum enuAlertType
        ''' <summary>
        ''' Negative values mark signal alerts and positive values name real-time quote fields, so a
        ''' sign test separates the two kinds. enuNewBuySellSignal is another name for -1, and
        ''' enuSupportResistance adds 20.
        ''' </summary>
        [ALERT_NewSignalAnySymbol] = -2
        [ALERT_NewSignal] = -1
        ALERT_rt52WeekHigh = 16
        ALERT_rt52WeekLow = 17
        ALERT_rtAsk = 7
        ALERT_rtAskSize = 12
        ALERT_rtBid = 6
        ALERT_rtBidSize = 11
        ALERT_rtHigh = 2
        ALERT_rtLast = 4
        ALERT_rtLow = 3
        ALERT_rtNet = 18
        ALERT_rtNetPct = 19
        ALERT_rtOpen = 1
        ALERT_rtOpenInt = 9
        ALERT_rtPrevClose = 5
        ALERT_rtTradeSize = 10
        ALERT_rtVolume = 8
        ' Names callers use (their enumRealTimeField).
        enuNewBuySellSignal = ALERT_NewSignal
        enuSupportResistance = 20
    End Enum

#Region " Regular Alerts "
    ''' <summary>
    ''' The new alert's ID comes back through nAlertID, while the Boolean result is returned
    ''' separately.
    ''' </summary>
    Function AddRegularAlert(ByVal oSymbol As INSSymbol, ByVal fPrice As Single, ByRef nAlertID As Integer) As Boolean
#End Region
#Region " Trendline Alerts "
    Sub AddTrendlineAlert(ByVal oSymbol As INSSymbol, ByVal nPeriodicity As enuPeriodicity, _
                       ByVal nCompression As Short, ByVal dCreateDate As Date, _
                       ByVal dX1 As Date, ByVal fY1 As Single, ByVal dX2 As Date, _
                       ByVal fY2 As Single, ByRef nAlertID As Integer, _
                       ByRef nRTField As enuAlertType)
#End Region
#Region " Trendline Alerts (Non-Visual) "
    ''' <summary>
    ''' Unlike AddTrendlineAlert, this returns the alert ID as its result. It also hands back
    ''' nAlertBand and bPriceAbove by reference.
    ''' </summary>
    Function AddTrendlineAlertEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, _
    ByVal nPeriodicity As enuPeriodicity, _
    ByVal nCompression As Short, ByVal dCreationDate As Date, _
    ByVal dX1 As Date, ByVal fY1 As Single, ByVal dX2 As Date, _
    ByVal fY2 As Single, ByVal nNumBands As Short, ByRef nAlertBand As Short, _
    ByRef bPriceAbove As Boolean) As Integer
#End Region
    Sub EditAlert(ByVal nAlertID As Integer, ByRef nRTField As enuAlertType, ByVal oSymbol As INSSymbol)
    Sub EditTrendlineAlert(ByVal nAlertID As Integer, ByVal dX1 As Date, ByVal fY1 As Single, _
                       ByVal dX2 As Date, ByVal fY2 As Single, ByVal nNumBands As Short, ByRef nAlertBand As Short, _
                       ByVal bAutoPriceCalc As Boolean, ByRef bPriceAbove As Boolean)

    Sub UpdateAlert(ByVal nAlertID As Integer, ByVal dX1 As Date, ByVal fY1 As Single, _
                    ByVal dX2 As Date, ByVal fY2 As Single)
    Sub RemoveAlert(ByVal nAlertID As Integer, ByVal bRemoveChart As Boolean)
    Sub ViewAlerts()
    Sub ImportAlerts(ByVal sPortfolioDBPath As String, ByVal sOTDBPath As String)

End Interface
