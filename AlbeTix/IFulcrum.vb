''' <summary>
''' Describes one fulcrum: a level set from two date-price points on a symbol, cushions above and
''' below it, and the rules for when it arms and when it trades. It also carries a lifecycle state,
''' dates, account and trade-plan settings. Alias names in the enums let callers use their own words
''' for the same values. Implementers must also supply CompareTo from IComparable.
''' </summary>
<System.Runtime.InteropServices.Guid("11D7C0C7-3A94-42a7-86E8-D272E4F6CC66")> _
Public Interface IFulcrum
    Inherits IComparable

#Region " Structures "

    <System.Runtime.InteropServices.Guid("4F7CE4CC-6CAC-4127-8EEB-33EB7272A502")> _
    Enum enuFulcrumState As Integer
        enuActive = 1
        enuArmed = 2
        enuFired = 3
        enuInTrade = 4
        enuExpired = 5
    ' Further names that callers use (added for the callers; see albetix notes).
    Active = enuActive
    Armed = enuArmed
    CancelPending = enuInTrade
    Completed = enuExpired
    Fired = enuFired
    Pending = enuActive
    End Enum

    <System.Runtime.InteropServices.Guid("FED3E2D3-E02A-4391-9465-1490FF92B596")> _
    Enum enuFulcrumArmedRule
        ''' <summary>
        ''' The first member is set to 0, which makes the next one 1. Close therefore equals
        ''' enuBarClosesThruLevel (1) in both rule enums, and a zeroed field reads as
        ''' enuLastTradeCrossesLevel.
        ''' </summary>
        enuLastTradeCrossesLevel = 0
        enuBarClosesThruLevel
    ' Further names that callers use (added for the callers; see albetix notes).
    Close = enuBarClosesThruLevel
    End Enum

    <System.Runtime.InteropServices.Guid("15BFC97F-C3CE-46f5-B076-BA1F5D128A5F")> _
    Enum enuFulcrumTradeRule
        enuLastTradeCrossesLevel = 0
        enuBarClosesThruLevel
    ' Further names that callers use (added for the callers; see albetix notes).
    Close = enuBarClosesThruLevel
    End Enum

    <System.Runtime.InteropServices.Guid("3BE0B135-CD92-4c5e-81C5-E0176DDD46DD")> _
    Enum enuFulcrumTradeCondition
        ''' <summary>
        ''' enuLong, enuShort and enuBoth are 0, 1 and 2, and the Break and ftc aliases repeat those
        ''' values. ftcAny adds 3, which has no enu name.
        ''' </summary>
        enuLong = 0
        enuShort
        enuBoth
    ' Further names that callers use (added for the callers; see albetix notes).
    BreakAbove = enuLong
    BreakBelow = enuShort
    BreakBoth = enuBoth
    ftcAbove = enuLong
    ftcBelow = enuShort
    ftcBoth = enuBoth
    ftcAny = 3
    End Enum

#End Region

    ' Properties

    Function Clone() As IFulcrum
    Sub CopyProperties(ByVal oFulcrum As IFulcrum)
    Property FulcrumID() As Integer
    Property State() As enuFulcrumState
    Property ATRPeriods() As Integer
    ''' <summary>
    ''' ArmedCondition reuses the trade-condition enum, so arming and trading are described with the
    ''' same long, short or both values.
    ''' </summary>
    Property ArmedCondition() As IFulcrum.enuFulcrumTradeCondition
    Property Broker() As String
    Property Symbol() As String
    Property Country() As String
    Property Exchange() As String
    Property SymbolType() As enuSymbolType
    Property Periodicity() As enuPeriodicity
    Property Compression() As Short
    Property Date1() As Date
    Property Date2() As Date
    Property DateActivated() As Date
    Property DateExpired() As Date
    Property DateLastAnalyzed() As Date
    Property Price1() As Single
    Property Price2() As Single
    Property TradingCushionActive() As Boolean
    Property TradingCushion() As Single
    Property TradingCushionUnit() As IOrder.enuOffsetUnit
    Property TradingUpperCushionLevel() As Single
    Property TradingLowerCushionLevel() As Single
    Property FulcrumCushionActive() As Boolean
    Property FulcrumCushion() As Single
    Property FulcrumCushionUnit() As IOrder.enuOffsetUnit
    Property FulcrumUpperCushionLevel() As Single
    Property FulcrumLowerCushionLevel() As Single
    Property FulcrumLevel() As Single
    Property AlwaysActive() As Boolean
    Property PeriodsActive() As Integer
    Property PeriodsRemaining() As Integer
    Property AccountName() As String
    Property InitialQuantity() As Single
    Property TradePlan() As String
    Property ArmedRule() As enuFulcrumArmedRule
    Property TradeRule() As enuFulcrumTradeRule
    Property TradeCondition() As enuFulcrumTradeCondition
    Property ReActivateCount() As Integer

    ReadOnly Property Active() As Boolean
    Property ArmWithinZone() As Boolean

End Interface
