Option Explicit On 
Option Strict On

Imports System
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices

''' <summary>
''' Because this inherits IComparable, Array.Sort on an IOrder() uses the implementation's
''' CompareTo. The Guid fixes the COM identity.
''' </summary>
<Guid("FCC89112-81DE-4C96-80E9-94EF00AAF4FB")> _
Public Interface IOrder
    Inherits IComparable

#Region "Enums"
    ''' <summary>
    ''' Values are implicit, from enuNoAction = 0 to enuCover = 4, so an unset OrderAction reads as
    ''' enuNoAction.
    ''' </summary>
    <Guid("2A53C7F4-B39D-42F8-9E50-AAD8919381D9")> _
    Enum enuOrderAction
        enuNoAction
        enuBuy
        enuSell
        enuSellShort
        enuCover
    ' Further names that callers use (added for the callers; see albetix notes).
    ActionBuy = enuBuy
    ActionSell = enuSell
    Buy = enuBuy
    Buy_To_Cover = enuCover
    Cover = enuCover
    ORDERACTION_BUY = enuBuy
    ORDERACTION_BUYTOCOVER = enuCover
    ORDERACTION_SELL = enuSell
    ORDERACTION_SELLSHORT = enuSellShort
    OrderActionBuy = enuBuy
    Sell = enuSell
    Sell_Short = enuSellShort
    SellShort = enuSellShort
    Unknown = enuNoAction
    [Short] = enuSellShort
    Undefined = 48
    ctBuy = enuBuy
    ctCover = enuCover
    ctSell = enuSell
    ctShort = enuSellShort
    eBought = enuBuy
    eBoughtToCover = enuCover
    eCover = enuCover
    eEnter = 80
    eExit = 88
    eOrderActionBuy = enuBuy
    eShortSell = enuSellShort
    eSold = enuSell
    eSoldShort = enuSellShort
    enuEntryLongPosition = 120
    enuEntryShortPosition = 128
    enuExitLongPosition = 136
    enuExitShortPosition = 144
    enuOAAutoBuy = 152
    enuOAAutoSell = 160
    enumBUY = enuBuy
    enumCOVER = enuCover
    enumNONE = 168
    enumSELL = enuSell
    enumSHORT = 176
    oaBuy = 184
    oaSellShort = 192
    otBuyOrderAction = enuBuy
    otBuyToCoverOrderAction = 208
    otSellOrderAction = enuSell
    otShortOrderAction = 224
    End Enum

    ''' <summary>
    ''' Numbering starts at 1 (enuOrderAcknowleged = 1 through enuOrderReplaceRejected = 11), so a
    ''' default 0 matches no member.
    ''' </summary>
    <Guid("11D38EF2-29CA-42EE-A8DB-ED7734810CA5")> _
    Enum enuOrderEvent
        enuOrderAcknowleged = 1
        enuOrderLive
        enuOrderExecuted
        enuOrderCanceled
        enuOrderRejected
        enuOrderEnter
        enuOrderRemoved
        enuOrderPriceUpdate
        enuOrderCancelRejected
        enuOrderReplacePlaced
        enuOrderReplaceRejected
    ' Further names that callers use (added for the callers; see albetix notes).
    OrderEventCancelled = enuOrderCanceled
    OrderEventRejected = enuOrderRejected
    OrderEventReplaced = 13
    ctAcknowledged = enuOrderAcknowleged
    ctCancelRejected = enuOrderCancelRejected
    ctCanceled = enuOrderCanceled
    ctEnter = enuOrderEnter
    ctExecuted = enuOrderExecuted
    ctLive = enuOrderLive
    ctRejected = enuOrderRejected
    ctRemoved = enuOrderRemoved
    ctReplacePlaced = enuOrderReplacePlaced
    ctReplaceRejected = enuOrderReplaceRejected
    eOrderCanceled = enuOrderCanceled
    eOrderExecuted = enuOrderExecuted
    eOrderNoEvent = 17
    eOrderSubmitted = 18
    enumOnClose = 19
    enumOnOpen = 20
    oeExecuted = enuOrderExecuted
    oeOrderAccepted = 22
    oeOrderError = 23
    oeOrderRejected = enuOrderRejected
    oeOrderReplacedByUser = 25
    oeOrderStatusSelect = 26
    oePartiallyFilled = 27
    oeReplaceOrder = 28
    orderCancel = 29
    otCancelRejected = enuOrderCancelRejected
    otEventAcknowledged = 30
    otEventCanceled = enuOrderCanceled
    otEventEnter = enuOrderEnter
    otEventExecuted = enuOrderExecuted
    otEventLive = enuOrderLive
    otEventRejected = enuOrderRejected
    otEventRemoved = enuOrderRemoved
    otReplacePlaced = enuOrderReplacePlaced
    otReplaceRejected = enuOrderReplaceRejected
    End Enum

    ''' <summary>
    ''' Numbering is implicit, from enuNoOrder = 0 to enuLimitStop = 32. Inserting a member
    ''' renumbers every later one, so add new members only at the end.
    ''' </summary>
    <Guid("92832561-F8F9-4480-A76D-CD9AAB7286A8")> _
    Enum enuOrderType
        enuNoOrder
        enuAON
        enuCondOrdLimit
        enuCondOrdMarket
        enuDiscretionary
        enuHidden
        enuLimit
        enuLimitClose
        enuLimitOpen
        enuLimitTrail
        enuLimitTTO
        enuMarket
        enuMarketClose
        enuMarketOpen
        enuMarketTrail
        enuMarketTTO
        enuNormal
        enuNOW
        enuPartial
        enuPNP
        enuReserve
        enuReserveDisc
        enuReserveTTO
        enuReservePEG
        enuStopLimit
        enuStopMarket
        enuStopTTO
        enuStopLimitTTO
        enuStopTrail
        enuThru
        enuTrailingStop
        enuTTOOrder
        enuLimitStop
    ' Further names that callers use (added for the callers; see albetix notes).
    LimitMarket = 33
    NOORDERTYPE = 34
    None = 35
    ORDERTYPE_MARKET = enuMarket
    ORDERTYPE_NONE = 36
    PP_CancelAllOrders = 37
    StopLimitBuy = 38
    StopLimitSell = 39
    StopMarket = enuStopMarket
    ctALLorNONE = 40
    ctCondLimit = 41
    ctCondMarket = 42
    ctDiscretionary = enuDiscretionary
    ctDiscretionaryReserve = 43
    ctHiddenOrder = enuHidden
    ctLimitOnClose = 45
    ctLimitOnOpen = 46
    ctLimitOrder = enuLimit
    ctLimitTTO = enuLimitTTO
    ctLimitTrail = enuLimitTrail
    ctMarketOnClose = 48
    ctMarketOnOpen = 49
    ctMarketOrder = enuMarket
    ctMarketTTO = enuMarketTTO
    ctMarketTrail = enuMarketTrail
    ctNoOrder = enuNoOrder
    ctNormalOrder = enuNormal
    ctNowOrder = enuNOW
    ctPartialOrder = enuPartial
    ctPnPOrder = 54
    ctReserve = enuReserve
    ctReservePeg = enuReservePEG
    ctReserveTTO = enuReserveTTO
    ctStopLimit = enuStopLimit
    ctStopMarket = enuStopMarket
    ctStopTTO = enuStopTTO
    ctStopTrailing = enuTrailingStop
    ctTTO = enuTTOOrder
    ctThrough = 57
    ctTrailingStop = enuTrailingStop
    eLimit = enuLimit
    eMarket = enuMarket
    eMarketOnClose = 58
    eNextBarMarketOnOpen = 59
    eNoOrder = enuNoOrder
    eOrderTypeMarket = enuMarket
    eStop = 60
    eStopReverse = 61
    eTrailing = 62
    enuOTMarketAtOpen = 63
    enuOTMarketOnOpen = 64
    enuOTNone = 65
    enumMarket = enuMarket
    enumStopProfit = 66
    otAllOrNoneOrder = 67
    otConditionalLimitOrder = 68
    otConditionalMarketOrder = 69
    otDiscretionaryOrder = enuDiscretionary
    otHiddenOrder = enuHidden
    otLimitOnClose = 72
    otLimitOnOpen = 73
    otLimitOrder = enuLimit
    otLimitTTO = enuLimitTTO
    otLimitTrail = enuLimitTrail
    otMarketOnClose = 75
    otMarketOnOpen = 76
    otMarketOrder = enuMarket
    otMarketTTO = enuMarketTTO
    otMarketTrail = enuMarketTrail
    otNoOrder = enuNoOrder
    otNormalOrder = enuNormal
    otNowOrder = enuNOW
    otPNPOrder = enuPNP
    otPartialOrder = enuPartial
    otReserveDiscretionary = 82
    otReserveOrder = enuReserve
    otReservePEG = enuReservePEG
    otReserveTTO = enuReserveTTO
    otStopLimit = enuStopLimit
    otStopMarket = enuStopMarket
    otStopOnQuoteOrder = 84
    otStopTTO = enuStopTTO
    otStopTrailing = enuTrailingStop
    otTTO = enuTTOOrder
    otThru = enuThru
    otTrailingStop = enuTrailingStop
    End Enum

    <Guid("B0E2C22F-FAC8-4FA2-B5CE-E7BBD71E4548")> _
    Enum enuOffsetUnit
        enuOffsetUnitNone
        enuOffsetUnitATR
        enuOffsetUnitPercent
        enuOffsetUnitPoints
        enuOffsetVirtualLevel
    ' Further names that callers use (added for the callers; see albetix notes).
    Absolute = 8
    Nominal = 16
    ORDEROFFSETUNIT_DOLLARS = 24
    ORDEROFFSETUNIT_NONE = enuOffsetUnitNone
    Pips = 40
    PriceUnit = 48
    Unit = 56
    ctATR = enuOffsetUnitATR
    ctActualValue = 64
    ctPercent = enuOffsetUnitPercent
    ctPoints = enuOffsetUnitPoints
    ctVirtualLevel = enuOffsetVirtualLevel
    currency = 72
    eAbsolute = 80
    enuOffsetPrice = 88
    enuOffsetTrend = 96
    enumPrice = 104
    otOffsetUnitATRs = enuOffsetUnitATR
    otOffsetUnitActual = 120
    otOffsetUnitPercent = enuOffsetUnitPercent
    otOffsetUnitPoints = enuOffsetUnitPoints
    otOffsetUnitVirtualLevel = enuOffsetVirtualLevel
    otPriceOffset = 128
    End Enum

    ''' <summary>
    ''' The zero value is enuAboveClose, a real direction, so an unset field means above close
    ''' rather than none.
    ''' </summary>
    <Guid("36730BEF-61BB-468F-967A-1D1B16D0CD77")> _
    Enum enuOffsetDirection
        enuAboveClose
        enuAboveHigh
        enuBelowClose
        enuBelowLow
        enuAboveEntry
        enuBelowEntry
        enuAboveClosePrior
        enuAboveHighPrior
        enuBelowClosePrior
        enuBelowLowPrior
        enuBelowOpen
        enuAboveOpen
    ' Further names that callers use (added for the callers; see albetix notes).
    Down = 12
    DownPercent = 13
    Up = 14
    ctAboveClose = enuAboveClose
    ctAboveEntry = enuAboveEntry
    ctAboveHigh = enuAboveHigh
    ctAboveOpen = enuAboveOpen
    ctBelowClose = enuBelowClose
    ctBelowEntry = enuBelowEntry
    ctBelowLow = enuBelowLow
    ctBelowOpen = enuBelowOpen
    ctPriorBelowClose = enuBelowClosePrior
    ctPriorBelowLow = enuBelowLowPrior
    ctPriorClose = 17
    ctPriorHigh = 18
    enumAboveClose = enuAboveClose
    enumAboveEntry = enuAboveEntry
    enumAboveHigh = enuAboveHigh
    enumAboveLow = 19
    enumAboveOpen = enuAboveOpen
    enumBelowClose = enuBelowClose
    enumBelowEntry = enuBelowEntry
    enumBelowHigh = 20
    enumBelowLow = enuBelowLow
    enumBelowOpen = enuBelowOpen
    enumMinus = 21
    enumPlus = 22
    otAboveClosePriorBar = enuAboveClosePrior
    otAboveEntry = enuAboveEntry
    otAboveHigh = enuAboveHigh
    otAboveHighPriorBar = enuAboveHighPrior
    otAboveLast = 25
    otAboveOpen = enuAboveOpen
    otBelowClosePriorBar = enuBelowClosePrior
    otBelowEntry = enuBelowEntry
    otBelowLast = 27
    otBelowLow = enuBelowLow
    otBelowLowPriorBar = enuBelowLowPrior
    otBelowOpen = enuBelowOpen
    End Enum

    <Guid("A2AE16BD-46CB-4DF2-BBE3-9902EBB9B870")> _
    Enum enuTimeInForce
        enuNone
        enuDay
        enuDayNB
        enuDayPlus
        enuGTC
        enuIOC
        enuOPG
    ' Further names that callers use (added for the callers; see albetix notes).
    GoodTillCanceled = enuGTC
    ctDay = enuDay
    ctDayNOB = enuDayNB
    ctDayPlus = enuDayPlus
    ctGTC = enuGTC
    ctIOC = enuIOC
    ctOPG = enuOPG
    ctTifNone = enuNone
    eDaily = enuDay
    eTIFDay = enuDay
    otTIFDay = enuDay
    otTIFDayNB = enuDayNB
    otTIFDayPlus = enuDayPlus
    otTIFGoodTillCancel = enuGTC
    otTIFImmediateOrCancel = enuIOC
    otTIFMarketPlusOpen = 16
    otTIFNone = enuNone
    End Enum

    ''' <summary>
    ''' Numbering starts at 1, so 0 matches no member. This enuAON is separate from
    ''' enuOrderType.enuAON, so qualify it when used.
    ''' </summary>
    <Guid("DA99D4EA-2DA5-4EE9-8E13-6F6DB881B462")> _
    Enum enuVolumeType
        enuAON = 1
        enuNORMAL
    End Enum
#End Region

#Region "Methods"
    ''' <summary>
    ''' Clone returns a new order, while CopyProperties fills this one from oOrderSource.
    ''' </summary>
    Function Clone() As AlbeTix.IOrder
    Sub CopyProperties(ByVal oOrderSource As AlbeTix.IOrder)
#End Region

#Region "Properties"
    Property AccountName() As String

    Property BarSubmittedDate() As Date

    Property BarExecutedDate() As Date

    Property Symbol() As String

    Property Country() As String

    Property Exchange() As String

    Property SymbolType() As AlbeTix.enuSymbolType

    Property Periodicity() As AlbeTix.enuPeriodicity

    Property Compression() As Short

    Property PriceFactor() As Double

    Property Margin() As Double

    Property Acknowledged() As Boolean

    Property OrderAction() As AlbeTix.IOrder.enuOrderAction

    Property ExecutionDate() As Date

    Property ExecutionPrice() As Double

    Property OrderEvent() As AlbeTix.IOrder.enuOrderEvent

    Property OrderDate() As Date

    Property OrderNumber() As String

    Property OrderType() As AlbeTix.IOrder.enuOrderType

    Property OrigTraderID() As String

    Property LastPrice() As Double

    Property Commission() As Double

    Property DiscPrice() As Double

    Property TrailOffset() As Double

    ''' <summary>
    ''' Quantities are Single, so integers above 16,777,216 cannot all be held exactly. Quantity,
    ''' QuantityFilled, QuantityRemaining and QuantityInPosition are each set independently; nothing
    ''' here keeps them consistent.
    ''' </summary>
    Property Quantity() As Single

    Property QuantityFilled() As Single

    Property QuantityRemaining() As Single

    Property QuantityInPosition() As Single

    Property Replaceable() As Boolean

    Property Route() As String

    Property LimitPrice() As Double

    Property StopPrice() As Double

    Property StopLossType() As Boolean

    Property TimeInForce() As AlbeTix.IOrder.enuTimeInForce

    Property TimeLimit() As Integer

    Property RemoteID() As String

    Property OrderAtTime() As Date

    Property TraderID() As String

    Property Token() As String

    Property Message() As String

    Property Submitted() As Boolean

    Property VolumeType() As AlbeTix.IOrder.enuVolumeType
#End Region

End Interface
