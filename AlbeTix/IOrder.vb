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
    ''' <summary>
    ''' ActionSell maps to enuSellShort (3), not enuSell (2), as does enuOAAutoSell below, so code
    ''' testing for enuSell will not match values set through these names.
    ''' </summary>
    ActionSell = enuSellShort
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
    ''' <summary>
    ''' Unknown, Undefined and enumNONE share 0 with enuNoAction; since many names share each value,
    ''' ToString or Enum.GetName returns just one of them and which one is not guaranteed, so
    ''' compare values rather than strings.
    ''' </summary>
    Unknown = enuNoAction
    ''' <summary>
    ''' Short is a Visual Basic keyword, so this name must be bracketed; [Short] is 3, like
    ''' enuSellShort.
    ''' </summary>
    [Short] = enuSellShort
    Undefined = enuNoAction
    ctBuy = enuBuy
    ctCover = enuCover
    ctSell = enuSell
    ctShort = enuSellShort
    eBought = enuBuy
    eBoughtToCover = enuCover
    eCover = enuCover
    ''' <summary>
    ''' eEnter and eExit map to enuBuy (1) and enuSell (2) only, so short entries and exits have no
    ''' counterpart under these names.
    ''' </summary>
    eEnter = enuBuy
    eExit = enuSell
    eOrderActionBuy = enuBuy
    eShortSell = enuSellShort
    eSold = enuSell
    eSoldShort = enuSellShort
    ''' <summary>
    ''' The four entry/exit names cover each action once: entering long is 1, exiting long 2,
    ''' entering short 3 and exiting short 4.
    ''' </summary>
    enuEntryLongPosition = enuBuy
    enuEntryShortPosition = enuSellShort
    enuExitLongPosition = enuSell
    enuExitShortPosition = enuCover
    enuOAAutoBuy = enuBuy
    enuOAAutoSell = enuSellShort
    enumBUY = enuBuy
    enumCOVER = enuCover
    enumNONE = enuNoAction
    enumSELL = enuSell
    enumSHORT = enuSellShort
    oaBuy = enuBuy
    oaSellShort = enuSellShort
    otBuyOrderAction = enuBuy
    otBuyToCoverOrderAction = enuCover
    otSellOrderAction = enuSell
    otShortOrderAction = enuSellShort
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
    ''' <summary>
    ''' OrderEventReplaced is 13, outside the 1 to 11 run of base members, so no base name equals it
    ''' and a Select Case over the base names alone falls through for it.
    ''' </summary>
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
    ''' <summary>
    ''' eOrderNoEvent is 17, not 0, so an unset OrderEvent does not equal it.
    ''' </summary>
    eOrderNoEvent = 17
    eOrderSubmitted = enuOrderEnter
    ''' <summary>
    ''' enumOnClose and enumOnOpen take 19 and 20, leaving 12, 14 to 16, 18, 21, 22 and 24 with no
    ''' name at all.
    ''' </summary>
    enumOnClose = 19
    enumOnOpen = 20
    oeExecuted = enuOrderExecuted
    oeOrderAccepted = enuOrderAcknowleged
    ''' <summary>
    ''' oeOrderError (23) and oeOrderReplacedByUser through oeReplaceOrder (25 to 28) are new
    ''' values, not aliases, so code mapping events from these names must handle them apart from the
    ''' base eleven.
    ''' </summary>
    oeOrderError = 23
    oeOrderRejected = enuOrderRejected
    oeOrderReplacedByUser = 25
    oeOrderStatusSelect = 26
    oePartiallyFilled = 27
    oeReplaceOrder = 28
    orderCancel = enuOrderCanceled
    otCancelRejected = enuOrderCancelRejected
    otEventAcknowledged = enuOrderAcknowleged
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
        ''' <summary>
        ''' enuNoOrder is 0, so an unset OrderType reads as no order; counting down the list gives
        ''' enuMarket 11, enuStopLimit 24, enuStopMarket 25, enuStopTrail 28 and enuTrailingStop 30.
        ''' </summary>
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
        ''' <summary>
        ''' A member inserted right after enuLimitStop would implicitly take 33, the value
        ''' LimitMarket already holds, so any such member needs an explicit value.
        ''' </summary>
        enuLimitStop
    ' Further names that callers use (added for the callers; see albetix notes).
    LimitMarket = 33
    NOORDERTYPE = enuNoOrder
    None = enuNoOrder
    ORDERTYPE_MARKET = enuMarket
    ORDERTYPE_NONE = enuNoOrder
    ''' <summary>
    ''' PP_CancelAllOrders is 37 and matches no base member.
    ''' </summary>
    PP_CancelAllOrders = 37
    ''' <summary>
    ''' StopLimitBuy and StopLimitSell both equal enuStopLimit (24), so the value alone cannot tell
    ''' which side was meant; the side must come from elsewhere, such as OrderAction.
    ''' </summary>
    StopLimitBuy = enuStopLimit
    StopLimitSell = enuStopLimit
    StopMarket = enuStopMarket
    ctALLorNONE = enuAON
    ctCondLimit = enuCondOrdLimit
    ctCondMarket = enuCondOrdMarket
    ctDiscretionary = enuDiscretionary
    ctDiscretionaryReserve = enuReserveDisc
    ctHiddenOrder = enuHidden
    ctLimitOnClose = enuLimitClose
    ctLimitOnOpen = enuLimitOpen
    ctLimitOrder = enuLimit
    ctLimitTTO = enuLimitTTO
    ctLimitTrail = enuLimitTrail
    ctMarketOnClose = enuMarketClose
    ctMarketOnOpen = enuMarketOpen
    ctMarketOrder = enuMarket
    ctMarketTTO = enuMarketTTO
    ctMarketTrail = enuMarketTrail
    ctNoOrder = enuNoOrder
    ctNormalOrder = enuNormal
    ctNowOrder = enuNOW
    ctPartialOrder = enuPartial
    ctPnPOrder = enuPNP
    ctReserve = enuReserve
    ctReservePeg = enuReservePEG
    ctReserveTTO = enuReserveTTO
    ctStopLimit = enuStopLimit
    ctStopMarket = enuStopMarket
    ctStopTTO = enuStopTTO
    ''' <summary>
    ''' ctStopTrailing, ctTrailingStop, otStopTrailing and otTrailingStop all map to enuTrailingStop
    ''' (30); no alias here maps to enuStopTrail (28).
    ''' </summary>
    ctStopTrailing = enuTrailingStop
    ctTTO = enuTTOOrder
    ctThrough = enuThru
    ctTrailingStop = enuTrailingStop
    eLimit = enuLimit
    eMarket = enuMarket
    eMarketOnClose = enuMarketClose
    eNextBarMarketOnOpen = enuMarketOpen
    eNoOrder = enuNoOrder
    eOrderTypeMarket = enuMarket
    ''' <summary>
    ''' eStop maps to enuStopMarket (25), while eStopReverse is a new value, 61.
    ''' </summary>
    eStop = enuStopMarket
    eStopReverse = 61
    eTrailing = enuTrailingStop
    ''' <summary>
    ''' enuOTMarketAtOpen is 63, distinct from enuOTMarketOnOpen on the next line, which equals
    ''' enuMarketOpen (13), so the two similar names do not compare equal.
    ''' </summary>
    enuOTMarketAtOpen = 63
    enuOTMarketOnOpen = enuMarketOpen
    enuOTNone = enuNoOrder
    enumMarket = enuMarket
    ''' <summary>
    ''' enumStopProfit is 66 and, like otStopOnQuoteOrder at 84, lies outside 0 to 32.
    ''' </summary>
    enumStopProfit = 66
    otAllOrNoneOrder = enuAON
    otConditionalLimitOrder = enuCondOrdLimit
    otConditionalMarketOrder = enuCondOrdMarket
    otDiscretionaryOrder = enuDiscretionary
    otHiddenOrder = enuHidden
    otLimitOnClose = enuLimitClose
    otLimitOnOpen = enuLimitOpen
    otLimitOrder = enuLimit
    otLimitTTO = enuLimitTTO
    otLimitTrail = enuLimitTrail
    otMarketOnClose = enuMarketClose
    otMarketOnOpen = enuMarketOpen
    otMarketOrder = enuMarket
    otMarketTTO = enuMarketTTO
    otMarketTrail = enuMarketTrail
    otNoOrder = enuNoOrder
    otNormalOrder = enuNormal
    otNowOrder = enuNOW
    otPNPOrder = enuPNP
    otPartialOrder = enuPartial
    otReserveDiscretionary = enuReserveDisc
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
        ''' <summary>
        ''' Implicit values run from enuOffsetUnitNone 0 to enuOffsetVirtualLevel 4, so an unset
        ''' unit reads as none.
        ''' </summary>
        enuOffsetUnitNone
        enuOffsetUnitATR
        enuOffsetUnitPercent
        enuOffsetUnitPoints
        enuOffsetVirtualLevel
    ' Further names that callers use (added for the callers; see albetix notes).
    Absolute = enuOffsetUnitNone
    Nominal = enuOffsetUnitPoints
    ORDEROFFSETUNIT_DOLLARS = enuOffsetUnitPoints
    ORDEROFFSETUNIT_NONE = enuOffsetUnitNone
    ''' <summary>
    ''' Pips equals enuOffsetVirtualLevel (4), and Nominal and ORDEROFFSETUNIT_DOLLARS both equal
    ''' enuOffsetUnitPoints (3).
    ''' </summary>
    Pips = enuOffsetVirtualLevel
    ''' <summary>
    ''' PriceUnit refers to ctActualValue, declared a few lines down, and so is 64; enuOffsetPrice,
    ''' enumPrice, eAbsolute, otOffsetUnitActual and otPriceOffset share that value.
    ''' </summary>
    PriceUnit = ctActualValue
    ''' <summary>
    ''' Unit (56), currency (72) and enuOffsetTrend (96) are values of their own, matching no base
    ''' member.
    ''' </summary>
    Unit = 56
    ctATR = enuOffsetUnitATR
    ctActualValue = 64
    ctPercent = enuOffsetUnitPercent
    ctPoints = enuOffsetUnitPoints
    ctVirtualLevel = enuOffsetVirtualLevel
    currency = 72
    eAbsolute = ctActualValue
    enuOffsetPrice = ctActualValue
    enuOffsetTrend = 96
    enumPrice = ctActualValue
    otOffsetUnitATRs = enuOffsetUnitATR
    otOffsetUnitActual = ctActualValue
    otOffsetUnitPercent = enuOffsetUnitPercent
    otOffsetUnitPoints = enuOffsetUnitPoints
    otOffsetUnitVirtualLevel = enuOffsetVirtualLevel
    otPriceOffset = ctActualValue
    End Enum

    ''' <summary>
    ''' The zero value is enuAboveClose, a real direction, so an unset field means above close
    ''' rather than none.
    ''' </summary>
    <Guid("36730BEF-61BB-468F-967A-1D1B16D0CD77")> _
    Enum enuOffsetDirection
        ''' <summary>
        ''' Counting down from 0 gives enuAboveEntry 4, enuBelowEntry 5, the four Prior members 6 to
        ''' 9, enuBelowOpen 10 and enuAboveOpen 11.
        ''' </summary>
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
    Down = enuBelowEntry
    ''' <summary>
    ''' DownPercent is 13, leaving 12 unnamed, and enumAboveLow, enumBelowHigh, enumMinus and
    ''' enumPlus take 19 to 22 with no base counterpart.
    ''' </summary>
    DownPercent = 13
    Up = enuAboveClose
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
    ''' <summary>
    ''' ctPriorClose and ctPriorHigh lack Above in their names but equal enuAboveClosePrior (6) and
    ''' enuAboveHighPrior (7).
    ''' </summary>
    ctPriorClose = enuAboveClosePrior
    ctPriorHigh = enuAboveHighPrior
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
    otAboveLast = enuAboveClose
    otAboveOpen = enuAboveOpen
    otBelowClosePriorBar = enuBelowClosePrior
    otBelowEntry = enuBelowEntry
    otBelowLast = enuBelowClose
    otBelowLow = enuBelowLow
    otBelowLowPriorBar = enuBelowLowPrior
    otBelowOpen = enuBelowOpen
    End Enum

    <Guid("A2AE16BD-46CB-4DF2-BBE3-9902EBB9B870")> _
    Enum enuTimeInForce
        ''' <summary>
        ''' enuNone is 0, so an unset TimeInForce reads as none rather than as a day order; the rest
        ''' run from enuDay 1 to enuOPG 6.
        ''' </summary>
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
    ''' <summary>
    ''' otTIFMarketPlusOpen is 16, not enuOPG (6), so it matches no base member.
    ''' </summary>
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

    ''' <summary>
    ''' BarSubmittedDate and BarExecutedDate are separate from OrderDate and ExecutionDate below;
    ''' since Date is a value type, each one left unset holds Date's default value rather than
    ''' Nothing.
    ''' </summary>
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

    ''' <summary>
    ''' An enum property accepts any value of its underlying Integer, so OrderEvent may hold
    ''' alias-only values such as 13 or 17 as well as the base 1 to 11.
    ''' </summary>
    Property OrderEvent() As AlbeTix.IOrder.enuOrderEvent

    Property OrderDate() As Date

    Property OrderNumber() As String

    ''' <summary>
    ''' OrderType can likewise hold alias-only values such as 33 or 61 beside the base 0 to 32.
    ''' </summary>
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
