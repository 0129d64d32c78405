Option Strict On
Option Explicit On


''' <summary>
''' Provides common functionality to trade plan and trade plan conditions suporting orders
''' </summary>
''' <remarks>
''' This common functionality was incorporated to simplify the trade plan order overload methods to
''' work.  Supporting orders permits trade plans to place orders directly to the broker while the
''' tradeplans status is inactive.  In this case there is no tradeplan signal, but merely a condition
''' placed in a specific order.  In this case, a CPlanCondition object contains an orderr and only this
''' interfaace is needed to both CPlanCondition and TradePlan to work with the ordering portion of
''' each object.
''' </remarks>
<System.Runtime.InteropServices.Guid("5310D677-4FE4-481F-AE58-E3603DBF3173")> _
Public Interface ITradePlanOrder


    ''' <summary>
    ''' Provides the description of the order, in plain text, for trade plan activation
    ''' </summary>
    ''' <param name="sDefaultRoute">Default routing for the account</param>
    ''' <returns>String description of the order</returns>
    ''' <remarks>
    ''' This description is used to provide information about the order, Default routing, order type must be provided 
    ''' when the order is to be processed for order submission to OTWorld.
    ''' </remarks>
    Function OrderDescription(ByVal sDefaultRoute As String) As String

    ''' <summary>
    ''' Copy order information from another ITradePlanOrder object
    ''' </summary>
    ''' <param name="oTradePlanOrder">Reference object</param>
    ''' <remarks>Usually used to pass order information from the trade plan to a condition in order to
    ''' reflect the proper order information for multiple orders for a trade plan - used in
    ''' TradePlan calculations and order submission logic</remarks>
    Sub CopyOrderDetails(ByVal oTradePlanOrder As ITradePlanOrder)

    ''' <summary>
    ''' Validate order information
    ''' </summary>
    ''' <param name="nCurrentStep">Current trade plan step index</param>
    ''' <param name="nCurrentCondition">Current trade plan condition index</param>
    ''' <param name="nTotalSteps">Total number of steps in the trade plan</param>
    ''' <param name="sError">Returned error</param>
    ''' <returns>Boolean indicator of valid order</returns>
    ''' <remarks></remarks>
    Function ValidateOrder(ByVal nCurrentStep As Integer, ByVal nCurrentCondition As Integer, ByVal nTotalSteps As Integer, ByRef sError As String) As Boolean

    ''' <summary>
    ''' Indicator that an order has been submitted
    ''' </summary>
    ''' <value>Boolean indicator</value>
    ''' <returns></returns>
    ''' <remarks>
    ''' This property is set when an order is submitted to OTWorld, regardless of any outcome.  If this
    ''' property is set, no reset is expected for other order properties.  If this property is reset, it
    ''' is likely that othe order property values were cleared.
    ''' </remarks>
    Property OrderSubmitted() As Boolean

    ''' <summary>
    ''' Indicator that an order has been filled
    ''' </summary>
    ''' <value>Boolean indicator</value>
    ''' <returns></returns>
    ''' <remarks>Once set to true, this value is not expected to be set to False unless all orders are canceled
    ''' or the trade plan is reset.</remarks>
    Property OrderFilled() As Boolean

    ''' <summary>
    ''' Indicator that an error was encountered with the trade plan order
    ''' </summary>
    ''' <value>Boolean indicator</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property OrderError() As Boolean

    ''' <summary>
    ''' Unique order number issued when the order is sent to OTWorld
    ''' </summary>
    ''' <value>String</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property OrderNumber() As String

    ''' <summary>
    ''' Unique order token issued when order is submitted to OTWorld
    ''' </summary>
    ''' <value>String</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property OrderToken() As String

    ''' <summary>
    ''' Order event
    ''' </summary>
    ''' <value>enuOrderEvent</value>
    ''' <returns></returns>
    ''' <remarks>
    ''' Represents how to treat the generated trade plan order - normally it is treated as a
    ''' standard order, but can be converted to an OCO or an opposing order.  OCO links the 
    ''' entry order and the first stop order.  The second stop, if one exists, is a standard order.
    ''' </remarks>
    Property OrderEvent() As IOrder.enuOrderEvent

    ''' <summary>
    ''' Order action for trade order
    ''' </summary>
    ''' <value>enuOrderAction (buy, sell, short, cover, unknown, option buy/sell/call/put)</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property OrderAction() As IOrder.enuOrderAction

    ''' <summary>
    ''' Order type for trade order
    ''' </summary>
    ''' <value>enuOrderType (market, limit, stop, stop-limit, close, session limit, unknown)</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property OrderType() As IOrder.enuOrderType

    ''' <summary>
    ''' Routing to be used for trade plan order
    ''' </summary>
    ''' <value>Route name for routes to which the given symbol and account are preset</value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Property OrderRoute() As String

    ''' <summary>
    ''' Time in force to be used for the trade plan order
    ''' </summary>
    ''' <value>enuTimeInForce (DAY, DAYPLUS, DAYNB, GTC, GTD, OPG, IOC, IOCBD, FOK, extended, unknown)</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property OrderTIF() As IOrder.enuTimeInForce

    ''' <summary>
    ''' Quantity for trade plan order
    ''' </summary>
    ''' <value>Float value (non-zero positive value)</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property Quantity() As Single

    ''' <summary>
    ''' Percent of account buying power to expend on this trade
    ''' </summary>
    ''' <value>Float value</value>
    ''' <returns></returns>
    ''' <remarks>Not as yet supported</remarks>
    Property QuantityPercent() As Single

    ''' <summary>
    ''' Shown portion of order (non-zero if iceberg/disocunt/disc reserve order)
    ''' </summary>
    ''' <value>Number of shares to display in escrow for an iceberg-type order.
    ''' This quantify must be smaller than the total order volume</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property ShowQuantity() As Integer

    ''' <summary>
    ''' Provides control whether stop offset is calculated as on-the-wrong-side (loss)
    ''' or on-the-right-side (gain) of the stop level
    ''' </summary>
    ''' <value>enuOffsetDirection</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property StopOffsetDirection() As IOrder.enuOffsetDirection

    ''' <summary>
    ''' Provides control whether stop offset is calculated in dollars, points or percent
    ''' </summary>
    ''' <value>enuOffsetUnit</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property StopOffsetUnit() As IOrder.enuOffsetUnit

    ''' <summary>
    ''' Provides control whether limit offset is calculated as on-the-wrong-side (loss)
    ''' or on-the-right-side (gain) of the stop level
    ''' </summary>
    ''' <value>enuOffsetDirection</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property LimitOffsetDirection() As IOrder.enuOffsetDirection

    ''' <summary>
    ''' Provides control whether limit offset is calculated in dollars, points or percent
    ''' </summary>
    ''' <value>enuOffsetUnit</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property LimitOffsetUnit() As IOrder.enuOffsetUnit

    ''' <summary>
    ''' Provides control whether trailing stop offset is calculated as on-the-wrong-side (loss)
    ''' or on-the-right-side (gain) of the stop level
    ''' </summary>
    ''' <value>enuOffsetDirection</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property TrailOffsetDirection() As IOrder.enuOffsetDirection

    ''' <summary>
    ''' Provides control whether trailing stop offset is calculated in dollars, points or percent
    ''' </summary>
    ''' <value>enuOffsetUnit</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property TrailOffsetUnit() As IOrder.enuOffsetUnit

    ''' <summary>
    ''' Provides control whether iceberg discretionary amount is calculated as above
    ''' or on-the-wrong-side (loss) of the stop level
    ''' </summary>
    ''' <value>enuOffsetDirection</value>
    ''' <returns></returns>
    ''' <remarks>The term discretionary amount comes from member sites where the original concept was
    ''' provided by the EOO institutional tradewave site.  It is equivalent to discretion price and discretion
    ''' amount IB settings.</remarks>
    Property DiscOffsetDirection() As IOrder.enuOffsetDirection

    ''' <summary>
    ''' Provides control whether iceberg discretion amount is calculated in dollars, points or percent
    ''' </summary>
    ''' <value>enuOffsetunit</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property DiscOffsetUnit() As IOrder.enuOffsetUnit

    ''' <summary>
    ''' Stop orrder offset amount for trade plan order
    ''' </summary>
    ''' <value>non-negative float</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property StopOffset() As Double

    ''' <summary>
    ''' Trailing stop order offset amount for trade plan order
    ''' </summary>
    ''' <value>non-negative float</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property TrailOffset() As Double

    ''' <summary>
    ''' Iceberg order discretion amount for trade plan order
    ''' </summary>
    ''' <value>non-negative float</value>
    ''' <returns></returns>
    ''' <remarks>This value can be fixed or tied to market action</remarks>
    Property DiscOffset() As Double
    ''' <summary>
    ''' Limit order offset amount for the trade plan order. It is read together with LimitOffsetUnit
    ''' (dollars, points or percent) and LimitOffsetDirection (wrong or right side of the level), so
    ''' changing one of the three without the others changes the computed limit price. For example,
    ''' an offset of 2 in percent against a level of 50 places the limit 1 away from 50, on
    ''' whichever side the direction selects.
    ''' </summary>
    Property LimitOffset() As Double

    ''' <summary>
    ''' Specifies if the trailing stop value is based on the number of periods of an Average True Range indicator
    ''' </summary>
    ''' <value>Integer of Average True Range periods</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property ATRPeriods() As Integer

    ''' <summary>
    ''' Date and time when trade plan order was submitted
    ''' </summary>
    ''' <value>DateTime</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property DateSubmitted() As Date

    ''' <summary>
    ''' Date and time when trade plan order was originally executed, even if order was subsequently canceled
    ''' or rejected
    ''' </summary>
    ''' <value>DateTime</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property DateExecuted() As Date

    ''' <summary>
    ''' Last price when trade plan order was submitted
    ''' </summary>
    ''' <value>Any value</value>
    ''' <returns></returns>
    ''' <remarks>This represents the most recent value, so if the order is replaced or if the trade plan
    ''' is updated with new order information, the most recent value before the resubmitted order is
    ''' judged to be the submitted price</remarks>
    Property SubmittedPrice() As Double

    ''' <summary>
    ''' Training stop order price at time of order execution
    ''' </summary>
    ''' <value>float</value>
    ''' <returns></returns>
    ''' <remarks>This is the price associated with the open order that was filled or partial filled
    ''' when the trade plan was active</remarks>
    Property ExecutedPrice() As Double

    ''' <summary>
    ''' Time limit (specified in seconds), in conjunction with TimeInForce ladder of Opg, Day, DayPlus,
    ''' DayNB, IOC, IOCBD, FOK and GTC
    ''' </summary>
    ''' <value>Integer of seconds</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property TimeLimit() As Integer

    ''' <summary>
    ''' Value indicates that the order price is being adjusted by user in the tradeplan editing
    ''' dialog
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns></returns>
    ''' <remarks>
    ''' Order price in trade plan can be changed in one of two ways: the given price can be adjusted
    ''' as part of ticks or percent below or above the entry price.  For short entries this means price
    ''' below or above the price, for long entries it means price above or below the entry price.
    ''' Adjustment of ATR stops requires a different adjustment.
    ''' </remarks>
    Property Adjusting() As Boolean

    ''' <summary>
    ''' Amount by which real-time or currently selected stop price or limit price is adjusted
    ''' </summary>
    ''' <value>Non-zero float if Adjusting property is True</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property AdjustedOffset() As Double

    ''' <summary>
    ''' Value indicates that a replacement order has been placed after the user modified an "in-place" order
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns></returns>
    ''' <remarks>If a user adjusted an "in place" order, the order is replace by a new order. 
    ''' ReplaceOrder set to True to indicate that the replacement order is being placed.
    ''' This states prevents the trade plan from adjusting another "adjustment" until the first has taken
    ''' place as processed by OTWorld.</remarks>
    Property ReplacePlaced() As Boolean

    ''' <summary>
    ''' Value indicates that an entry order is triggered at time of day
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property TriggerAtTime() As Boolean

    ''' <summary>
    ''' If the order type is Iceberg-LMT-RES, this provides control of the formation of the extra
    ''' blocks required to hide the full submitted quantity from the market.
    ''' </summary>
    ''' <value>Boolean value</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property AllorNone() As Boolean

    ''' <summary>
    ''' If the trade plan condition is to be placed at the specified time, this provides
    ''' access to the  time of order submission
    ''' </summary>
    ''' <value>Date and Time of when the condition is to be triggered and associated order submitted</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property TriggerTime() As Date

End Interface
