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
    End Enum

    <Guid("B0E2C22F-FAC8-4FA2-B5CE-E7BBD71E4548")> _
    Enum enuOffsetUnit
        enuOffsetUnitNone
        enuOffsetUnitATR
        enuOffsetUnitPercent
        enuOffsetUnitPoints
        enuOffsetVirtualLevel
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
