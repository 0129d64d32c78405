' Classifies order types into overlapping families (market, limit, stop, TTO, discretionary,
' reserve, trailing), turns order enums into display labels, and converts between price levels and
' stored order offsets using bars read from a CNSDPBase series. SetOrderLevel and CalculateOffset
' turn a target price into an offset in points, percent, ATRs or an absolute value. GetOrderLevels
' and GetPriceFromOffset turn those offsets back into stop, limit, discretionary and trail prices
' on a TypePlaceOrderDetails, and RoundPrice snaps results to the tick size. ReplaceOrder decides
' whether a live order has moved by at least one tick, GetFillPrice picks a simulated fill from a
' bar's open, high, low and close, and CalculateFulcrumLevel projects a straight line through two
' dated prices. Every Shared member wraps its body in the same filtered catch, which logs and then
' returns the type's default value.
Imports System.Runtime.InteropServices
Imports AlbeTix
Imports OTUtility2008
Public Class COrderUtils
    ''' <summary>
    ''' The private constructor keeps the class from being instantiated, so it is used only through
    ''' its Shared members.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Market family: plain market, on-close, on-open, market trail and market TTO. GetOrderLevels
    ''' uses this test to read a positive StopOffset on these types as an absolute stop price.
    ''' </summary>
    Public Shared Function IsMarketOrder(ByVal nOrderType As IOrder.enuOrderType) As Boolean
        ' Starts empty and is handed to FilterNativeException in the catch filter; whatever it
        ' holds after the filter is appended to the logged stack under the native-exception
        ' heading.
        Dim vException As String = String.Empty
        Try
            ' Or, not OrElse, so every comparison is evaluated; with plain enum comparisons the
            ' result is the same as short-circuiting.
            Return nOrderType = IOrder.enuOrderType.ctMarketOrder Or _
                   nOrderType = IOrder.enuOrderType.ctMarketOnClose Or _
                   nOrderType = IOrder.enuOrderType.ctMarketOnOpen Or _
                   nOrderType = IOrder.enuOrderType.ctMarketTrail Or _
                   nOrderType = IOrder.enuOrderType.ctMarketTTO
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, vException)
            ' When FilterNativeException returns True the exception is logged and control leaves
            ' the Try without a Return, so the function yields its type's default (False here).
            ' When the filter returns False the exception is not caught and propagates to the
            ' caller.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vException, False)
        End Try
    End Function


    ''' <summary>
    ''' Limit family, widened by the two helper calls to every discretionary and reserve type, so
    ''' ctDiscretionaryReserve and ctReserveTTO count as limit orders. ctStopLimit is in both this
    ''' family and IsStopOrder, which is why callers that care about it test it before the generic
    ''' limit or stop case.
    ''' </summary>
    Public Shared Function IsLimitOrder(ByVal nOrderType As IOrder.enuOrderType) As Boolean
        Dim vException As String = String.Empty
        Try
            Return nOrderType = IOrder.enuOrderType.ctLimitOrder Or _
                   nOrderType = IOrder.enuOrderType.ctLimitOnClose Or _
                   nOrderType = IOrder.enuOrderType.ctLimitOnOpen Or _
                   nOrderType = IOrder.enuOrderType.ctLimitTrail Or _
                   nOrderType = IOrder.enuOrderType.ctLimitTTO Or _
                   nOrderType = IOrder.enuOrderType.ctStopLimit Or _
                   IsDiscretionaryOrder(nOrderType) Or _
                   IsReserveOrder(nOrderType)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, vException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vException, False)
        End Try
    End Function

    ''' <summary>
    ''' TTO family. ctStopTTO and ctReserveTTO also belong to the stop and reserve families, so this
    ''' test overlaps those families rather than splitting the types apart.
    ''' </summary>
    Public Shared Function IsTTOOrder(ByVal nOrderType As IOrder.enuOrderType) As Boolean
        Dim vException As String = String.Empty
        Try
            Return nOrderType = IOrder.enuOrderType.ctLimitTTO Or _
                   nOrderType = IOrder.enuOrderType.ctMarketTTO Or _
                   nOrderType = IOrder.enuOrderType.ctStopTTO Or _
                   nOrderType = IOrder.enuOrderType.ctReserveTTO Or _
                   nOrderType = IOrder.enuOrderType.ctTTO
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, vException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vException, False)
        End Try
    End Function

    ''' <summary>
    ''' Stop family. ctTrailingStop is not in it; only IsTrailingOrder covers that type, so trailing
    ''' orders go through their own branch in SetOrderLevel and GetOrderLevels.
    ''' </summary>
    Public Shared Function IsStopOrder(ByVal nOrderType As IOrder.enuOrderType) As Boolean
        Dim vException As String = String.Empty
        Try
            Return nOrderType = IOrder.enuOrderType.ctStopLimit Or _
                   nOrderType = IOrder.enuOrderType.ctStopMarket Or _
                   nOrderType = IOrder.enuOrderType.ctStopTTO
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, vException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vException, False)
        End Try
    End Function


    ''' <summary>
    ''' Discretionary family. ctDiscretionaryReserve is also a reserve type, so it passes both this
    ''' test and IsReserveOrder.
    ''' </summary>
    Public Shared Function IsDiscretionaryOrder(ByVal nOrderType As IOrder.enuOrderType) As Boolean
        Dim vException As String = String.Empty
        Try
            Return nOrderType = IOrder.enuOrderType.ctDiscretionary Or _
                   nOrderType = IOrder.enuOrderType.ctDiscretionaryReserve
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, vException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vException, False)
        End Try
    End Function


    ''' <summary>
    ''' Reserve family. ctReservePeg is not in this list, so IsLimitOrder does not count it as a
    ''' limit order.
    ''' </summary>
    Public Shared Function IsReserveOrder(ByVal nOrderType As IOrder.enuOrderType) As Boolean
        Dim vException As String = String.Empty
        Try
            Return nOrderType = IOrder.enuOrderType.ctReserve Or _
                   nOrderType = IOrder.enuOrderType.ctDiscretionaryReserve Or _
                   nOrderType = IOrder.enuOrderType.ctReserveTTO
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, vException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vException, False)
        End Try
    End Function

    ''' <summary>
    ''' Only ctTrailingStop counts. ReplaceOrder rejects it, and GetOrderLevels works out a trail
    ''' distance for it instead of a price.
    ''' </summary>
    Public Shared Function IsTrailingOrder(ByVal nOrderType As IOrder.enuOrderType) As Boolean
        Dim vException As String = String.Empty
        Try
            Return nOrderType = IOrder.enuOrderType.ctTrailingStop
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, vException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vException, False)
        End Try
    End Function


    ''' <summary>
    ''' True only for the plain limit and plain market types, not their on-open, on-close, trail or
    ''' TTO forms.
    ''' </summary>
    Public Shared Function SupportsTimeTrigger(ByVal nOrderType As IOrder.enuOrderType) As Boolean
        Dim vException As String = String.Empty
        Try
            Return nOrderType = IOrder.enuOrderType.ctLimitOrder Or _
                   nOrderType = IOrder.enuOrderType.ctMarketOrder
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, vException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vException, False)
        End Try
    End Function

    ''' <summary>
    ''' Types ReplaceOrder may modify. ctTrailingStop passes here but ReplaceOrder rejects it right
    ''' after through IsTrailingOrder, so only the other four reach its price comparison.
    ''' </summary>
    Public Shared Function IsAdjustable(ByVal nOrderType As IOrder.enuOrderType) As Boolean
        Dim vException As String = String.Empty
        Try
            Return nOrderType = IOrder.enuOrderType.ctLimitOrder Or _
                   nOrderType = IOrder.enuOrderType.ctLimitOnOpen Or _
                   nOrderType = IOrder.enuOrderType.ctStopMarket Or _
                   nOrderType = IOrder.enuOrderType.ctTrailingStop Or _
                   nOrderType = IOrder.enuOrderType.ctStopLimit
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, vException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vException, False)
        End Try
    End Function

    ''' <summary>
    ''' Only a plain limit or a stop-market order may be a virtual dependent.
    ''' </summary>
    Public Shared Function IsVirtualDependentAllowed(ByVal nOrderType As IOrder.enuOrderType) As Boolean
        Dim vException As String = String.Empty
        Try
            Return nOrderType = IOrder.enuOrderType.ctLimitOrder Or _
                   nOrderType = IOrder.enuOrderType.ctStopMarket
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, vException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vException, False)
        End Try
    End Function

    ''' <summary>
    ''' Only conditions of type ctConditionOrder are examined, and they are cast to ITradePlanOrder,
    ''' so any such condition must implement that interface. Stop types are tested first, so
    ''' ctStopLimit, which is also a limit type, is judged by its StopOffsetUnit. A non-order
    ''' condition, or an order type in neither family, reaches the end of the function and returns
    ''' False.
    ''' </summary>
    Public Shared Function IsVirtualDependent(ByVal oCondition As ITradeCondition) As Boolean
        Dim vException As String = String.Empty
        Try
            If oCondition.ConditionType = ITradeCondition.enuConditionType.ctConditionOrder Then
                If IsStopOrder(DirectCast(oCondition, ITradePlanOrder).OrderType) Then Return DirectCast(oCondition, ITradePlanOrder).StopOffsetUnit = IOrder.enuOffsetUnit.ctVirtualLevel
                If IsLimitOrder(DirectCast(oCondition, ITradePlanOrder).OrderType) Then Return DirectCast(oCondition, ITradePlanOrder).LimitOffsetUnit = IOrder.enuOffsetUnit.ctVirtualLevel
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, vException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vException, False)
        End Try
    End Function

    ''' <summary>
    ''' Values outside the four actions give an empty string without going through TL.
    ''' </summary>
    Public Shared Function OrderActionToString(ByVal nOrderAction As IOrder.enuOrderAction) As String
        Dim vException As String = String.Empty
        Try
            Select Case nOrderAction
                Case IOrder.enuOrderAction.ctBuy
                    Return TL("Buy")
                Case IOrder.enuOrderAction.ctCover
                    Return TL("Cover")
                Case IOrder.enuOrderAction.ctSell
                    Return TL("Sell")
                Case IOrder.enuOrderAction.ctShort
                    Return TL("Short")
                Case Else
                    Return ""
            End Select
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, vException)
            ' A caught exception returns Nothing rather than the empty string that Case Else
            ' gives, so callers may see either for an unusable value.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vException, False)
        End Try
    End Function
    ''' <summary>
    ''' Long label for each type, each passed through TL, so editing a literal changes the string TL
    ''' receives for every caller. Unlisted values return an empty string.
    ''' </summary>
    Public Shared Function OrderTypeToString(ByVal nOrderType As IOrder.enuOrderType) As String
        Dim vException As String = String.Empty
        Try
            Select Case nOrderType
                Case IOrder.enuOrderType.ctALLorNONE
                    Return TL("All or Nothing")
                Case IOrder.enuOrderType.ctCondLimit
                    Return TL("Conditional Limit")
                Case IOrder.enuOrderType.ctCondMarket
                    Return TL("Conditional Market")
                Case IOrder.enuOrderType.ctDiscretionary
                    Return TL("Descretionary")
                Case IOrder.enuOrderType.ctHiddenOrder
                    Return TL("Hidden")
                Case IOrder.enuOrderType.ctLimitOrder
                    Return TL("Limit")
                Case IOrder.enuOrderType.ctLimitOnClose
                    Return TL("Limit on Close")
                Case IOrder.enuOrderType.ctLimitOnOpen
                    Return TL("Limit on Open")
                Case IOrder.enuOrderType.ctLimitTrail
                    Return TL("Limit Trail")
                Case IOrder.enuOrderType.ctLimitTTO
                    Return TL("Limit TTO")
                Case IOrder.enuOrderType.ctMarketOrder
                    Return TL("Market")
                Case IOrder.enuOrderType.ctMarketOnClose
                    Return TL("Market on Close")
                Case IOrder.enuOrderType.ctMarketOnOpen
                    Return TL("Market on Open")
                Case IOrder.enuOrderType.ctMarketTrail
                    Return TL("Market Trail")
                Case IOrder.enuOrderType.ctMarketTTO
                    Return TL("Market TTO")
                Case IOrder.enuOrderType.ctNoOrder
                    Return TL("No Order")
                Case IOrder.enuOrderType.ctNormalOrder
                    Return TL("Normal")
                Case IOrder.enuOrderType.ctNowOrder
                    Return TL("NOW")
                Case IOrder.enuOrderType.ctPartialOrder
                    Return TL("Partial")
                Case IOrder.enuOrderType.ctPnPOrder
                    Return TL("PNP")
                Case IOrder.enuOrderType.ctReserve
                    Return TL("Reserve")
                Case IOrder.enuOrderType.ctDiscretionaryReserve
                    Return TL("Disc. Reserve")
                Case IOrder.enuOrderType.ctReservePeg
                    Return TL("Reserve PEG")
                Case IOrder.enuOrderType.ctReserveTTO
                    Return TL("Reserve TTO")
                Case IOrder.enuOrderType.ctStopLimit
                    Return TL("Stop Limit")
                Case IOrder.enuOrderType.ctStopMarket
                    Return TL("Stop Market")
                Case IOrder.enuOrderType.ctStopTrailing
                    Return TL("Stop Trailing")
                Case IOrder.enuOrderType.ctStopTTO
                    Return TL("Stop TTO")
                Case IOrder.enuOrderType.ctThrough
                    Return TL("Thru")
                Case IOrder.enuOrderType.ctTrailingStop
                    Return TL("Trailing Stop")
                Case IOrder.enuOrderType.ctTTO
                    Return TL("TTO")
                Case Else
                    Return ""
            End Select
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, vException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vException, False)
        End Try
    End Function

    ''' <summary>
    ''' ctTifNone maps to a labelled "None", while any unlisted value gives an empty string, so
    ''' callers can tell the two apart.
    ''' </summary>
    Public Shared Function OrderTIFToString(ByVal nOrderTIF As IOrder.enuTimeInForce) As String
        Dim vException As String = String.Empty
        Try
            Select Case nOrderTIF
                Case IOrder.enuTimeInForce.ctDay
                    Return TL("Day")
                Case IOrder.enuTimeInForce.ctDayNOB
                    Return TL("Day NB")
                Case IOrder.enuTimeInForce.ctDayPlus
                    Return TL("Day+")
                Case IOrder.enuTimeInForce.ctGTC
                    Return TL("GTC")
                Case IOrder.enuTimeInForce.ctIOC
                    Return TL("IOC")
                Case IOrder.enuTimeInForce.ctOPG
                    Return TL("OPG")
                Case IOrder.enuTimeInForce.ctTifNone
                    Return TL("None")
                Case Else
                    Return ""
            End Select
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, vException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vException, False)
        End Try
    End Function

    ''' <summary>
    ''' Two-letter codes for a compact display, each passed through TL like the long labels in
    ''' OrderTypeToString.
    ''' </summary>
    Public Shared Function OrderAbbreviation(ByVal nOrderType As IOrder.enuOrderType) As String
        Dim vException As String = String.Empty
        Try
            Select Case nOrderType
                Case IOrder.enuOrderType.ctALLorNONE
                    Return TL("AN")
                Case IOrder.enuOrderType.ctCondLimit
                    Return TL("CL")
                Case IOrder.enuOrderType.ctCondMarket
                    Return TL("CM")
                Case IOrder.enuOrderType.ctDiscretionary
                    Return TL("DS")
                Case IOrder.enuOrderType.ctHiddenOrder
                    Return TL("HD")
                Case IOrder.enuOrderType.ctLimitOrder
                    Return TL("LI")
                Case IOrder.enuOrderType.ctLimitOnClose
                    Return TL("LC")
                Case IOrder.enuOrderType.ctLimitOnOpen
                    Return TL("LO")
                Case IOrder.enuOrderType.ctLimitTrail
                    Return TL("LR")
                Case IOrder.enuOrderType.ctLimitTTO
                    Return TL("LT")
                Case IOrder.enuOrderType.ctMarketOrder
                    Return TL("MA")
                Case IOrder.enuOrderType.ctMarketOnClose
                    Return TL("MC")
                Case IOrder.enuOrderType.ctMarketOnOpen
                    Return TL("MO")
                Case IOrder.enuOrderType.ctMarketTrail
                    Return TL("MR")
                Case IOrder.enuOrderType.ctMarketTTO
                    Return TL("MT")
                Case IOrder.enuOrderType.ctNormalOrder
                    Return TL("NM")
                Case IOrder.enuOrderType.ctNowOrder
                    Return TL("NW")
                Case IOrder.enuOrderType.ctPartialOrder
                    Return TL("PT")
                Case IOrder.enuOrderType.ctPnPOrder
                    Return TL("PN")
                Case IOrder.enuOrderType.ctReserve
                    Return TL("RV")
                Case IOrder.enuOrderType.ctDiscretionaryReserve
                    Return TL("RD")
                Case IOrder.enuOrderType.ctReservePeg
                    Return TL("RP")
                Case IOrder.enuOrderType.ctReserveTTO
                    Return TL("RT")
                Case IOrder.enuOrderType.ctStopLimit
                    Return TL("SL")
                Case IOrder.enuOrderType.ctStopMarket
                    Return TL("SM")
                Case IOrder.enuOrderType.ctStopTrailing
                    Return TL("SR")
                Case IOrder.enuOrderType.ctStopTTO
                    Return TL("ST")
                Case IOrder.enuOrderType.ctThrough
                    Return TL("TH")
                Case IOrder.enuOrderType.ctTrailingStop
                    Return TL("TS")
                Case IOrder.enuOrderType.ctTTO
                    Return TL("TT")
                ' ctNoOrder hands an empty string to TL instead of returning "" directly as Case
                ' Else does, so its result is whatever TL gives for an empty key.
                Case IOrder.enuOrderType.ctNoOrder
                    Return TL("")
                Case Else
                    Return ""
            End Select
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, vException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vException, False)
        End Try
    End Function

    ''' <summary>
    ''' Unlike the other label functions, these strings are returned directly and are not passed
    ''' through TL.
    ''' </summary>
    Public Shared Function OrderEventToString(ByVal nOrderEvent As IOrder.enuOrderEvent) As String
        Dim vException As String = String.Empty
        Try
            Select Case nOrderEvent
                Case IOrder.enuOrderEvent.ctAcknowledged
                    Return "Acknowledged"
                Case IOrder.enuOrderEvent.ctCanceled
                    Return "Canceled"
                Case IOrder.enuOrderEvent.ctExecuted
                    Return "Executed"
                Case IOrder.enuOrderEvent.ctLive
                    Return "Live"
                Case IOrder.enuOrderEvent.ctRejected
                    Return "Rejected"
                Case IOrder.enuOrderEvent.ctEnter
                    Return "Enter"
                Case IOrder.enuOrderEvent.ctCancelRejected
                    Return "Cancel Rejected"
                Case IOrder.enuOrderEvent.ctReplacePlaced
                    Return "Replace Placed"
                Case IOrder.enuOrderEvent.ctReplaceRejected
                    Return "Replace Rejected"
                Case IOrder.enuOrderEvent.ctRemoved
                    Return "Removed"
                Case Else
                    Return ""
            End Select
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, vException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vException, False)
        End Try
    End Function

    ''' <summary>
    ''' The Close directions are labelled "Last", and the Prior directions name the bar before the
    ''' one being calculated, matching the nRec - 1 lookups in CalculateOffset and
    ''' GetPriceFromOffset.
    ''' </summary>
    Public Shared Function OffsetDirectionToString(ByVal nDirection As IOrder.enuOffsetDirection) As String
        Dim vException As String = String.Empty
        Try
            Select Case nDirection
                Case IOrder.enuOffsetDirection.ctAboveClose
                    Return TL("Above Last")
                Case IOrder.enuOffsetDirection.ctAboveHigh
                    Return TL("Above High")
                Case IOrder.enuOffsetDirection.ctBelowClose
                    Return TL("Below Last")
                Case IOrder.enuOffsetDirection.ctBelowLow
                    Return TL("Below Low")
                Case IOrder.enuOffsetDirection.ctAboveEntry
                    Return TL("Above Entry")
                Case IOrder.enuOffsetDirection.ctBelowEntry
                    Return TL("Below Entry")
                Case IOrder.enuOffsetDirection.ctPriorClose
                    Return TL("Above Close Prior Bar")
                Case IOrder.enuOffsetDirection.ctPriorHigh
                    Return TL("Above High Prior Bar")
                Case IOrder.enuOffsetDirection.ctPriorBelowClose
                    Return TL("Below Close Prior Bar")
                Case IOrder.enuOffsetDirection.ctPriorBelowLow
                    Return TL("Below Low Prior Bar")
                Case IOrder.enuOffsetDirection.ctBelowOpen
                    Return TL("Below Open")
                Case IOrder.enuOffsetDirection.ctAboveOpen
                    Return TL("Above Open")
                Case Else
                    Return ""
            End Select
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, vException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vException, False)
        End Try
    End Function
    ''' <summary>
    ''' ctVirtualLevel and ctActualValue both mean the offset is stored as an absolute price in
    ''' CalculateOffset and GetPriceFromOffset.
    ''' </summary>
    Public Shared Function OffsetUnitToString(ByVal nUnit As IOrder.enuOffsetUnit) As String
        Dim vException As String = String.Empty
        Try
            Select Case nUnit
                Case IOrder.enuOffsetUnit.ctActualValue
                    Return TL("Actual Value")
                Case IOrder.enuOffsetUnit.ctATR
                    Return TL("ATRs")
                Case IOrder.enuOffsetUnit.ctPercent
                    Return TL("Percent")
                Case IOrder.enuOffsetUnit.ctPoints
                    Return TL("Points")
                Case IOrder.enuOffsetUnit.ctVirtualLevel
                    Return TL("Virtual Level")
                Case Else
                    Return ""
            End Select
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, vException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vException, False)
        End Try
    End Function

    ''' <summary>
    ''' Fixed default quantity of 100 as a Single; DefaultQuantityPercent below returns the same
    ''' number, and DefaultRoute the literal "Default".
    ''' </summary>
    Public Shared ReadOnly Property DefaultQuantity() As Single
        Get
            Dim vException As String = String.Empty
            Try
                Return 100.0!
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, vException)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vException, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Fallback ATR length of 14, used by SetOrderLevel, GetOrderLevels and GetPriceFromOffset
    ''' whenever an order's ATRPeriods or the passed length is zero or negative.
    ''' </summary>
    Public Shared ReadOnly Property DefaultATRPeriods() As Integer
        Get
            Dim vException As String = String.Empty
            Try
                Return 14
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, vException)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vException, False)
            End Try
        End Get
    End Property

    Public Shared ReadOnly Property DefaultQuantityPercent() As Single
        Get
            Dim vException As String = String.Empty
            Try
                Return 100.0!
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, vException)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vException, False)
            End Try
        End Get
    End Property

    Public Shared ReadOnly Property DefaultRoute() As String
        Get
            Dim vException As String = String.Empty
            Try
                Return "Default"
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, vException)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vException, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Decides whether a live order should be sent a replace. It passes only when no replace is
    ''' pending, the order is submitted and unfilled, it has both a number and a token, its type is
    ''' adjustable and not trailing, and the newly worked-out price in tOrderDetails is at least one
    ''' tick away from SubmittedPrice.
    ''' </summary>
    Public Shared Function ReplaceOrder(ByVal oTradePlanOrder As ITradePlanOrder, ByVal tOrderDetails As IBrokerClient.TypePlaceOrderDetails, ByVal dTickSize As Double, ByVal dCurrentClose As Double) As Boolean
        Dim dNewValue As Double
        Dim vException As String = String.Empty
        Try
            ' A replace already in flight blocks another one, whether it is marked by the
            ' ReplacePlaced flag or by the last order event.
            If oTradePlanOrder.ReplacePlaced Then
                Return False
            End If
            If oTradePlanOrder.OrderEvent = IOrder.enuOrderEvent.ctReplacePlaced Then
                Return False
            End If
            ' Not binds tighter than Or, so this reads (not submitted) or filled: only orders that
            ' are live and not yet filled go on.
            If Not oTradePlanOrder.OrderSubmitted Or oTradePlanOrder.OrderFilled Then
                Return False
            End If
            ' Each OrElse group tests for Nothing before reading Length, so a missing string
            ' cannot throw. The outer Or then rejects the order if either the number or the token
            ' is missing or empty.
            If (IsNothing(oTradePlanOrder.OrderNumber) OrElse oTradePlanOrder.OrderNumber.Length = 0) Or (IsNothing(oTradePlanOrder.OrderToken) OrElse oTradePlanOrder.OrderToken.Length = 0) Then
                Return False
            End If
            If Not IsAdjustable(oTradePlanOrder.OrderType) Then
                Return False
            End If
            If IsTrailingOrder(oTradePlanOrder.OrderType) Then
                Return False
            End If
            ' A zero or negative tick falls back to 0.01, so RoundPrice and the one-tick threshold
            ' below still have a usable step.
            If (dTickSize <= 0) Then dTickSize = 0.01
            ' The distance is measured against the field the type uses: the stop price for
            ' stop-market, the limit price for the two limit types.
            Select Case oTradePlanOrder.OrderType
                Case IOrder.enuOrderType.ctStopMarket
                    dNewValue = RoundPrice(Math.Abs(oTradePlanOrder.SubmittedPrice - tOrderDetails.dStopPrice), dTickSize)
                Case IOrder.enuOrderType.ctLimitOrder
                    dNewValue = RoundPrice(Math.Abs(oTradePlanOrder.SubmittedPrice - tOrderDetails.dLimitPrice), dTickSize)
                Case IOrder.enuOrderType.ctLimitOnOpen
                    dNewValue = RoundPrice(Math.Abs(oTradePlanOrder.SubmittedPrice - tOrderDetails.dLimitPrice), dTickSize)
                ' For stop-limit the stop distance is tried first, and the limit distance is used
                ' only if the stop moved by less than a tick, so a one-tick move of either price
                ' is enough. Example: submitted 25.00, new stop 25.004, new limit 25.10, tick
                ' 0.01; the stop distance rounds to 0.00, so the limit distance 0.10 is used and
                ' the result is True.
                Case IOrder.enuOrderType.ctStopLimit
                    dNewValue = RoundPrice(Math.Abs(oTradePlanOrder.SubmittedPrice - tOrderDetails.dStopPrice), dTickSize)
                    If (dNewValue < dTickSize) Then
                        dNewValue = RoundPrice(Math.Abs(oTradePlanOrder.SubmittedPrice - tOrderDetails.dLimitPrice), dTickSize)
                    End If
            End Select
            ' dNewValue is already snapped to the tick grid, so this tests for at least one whole
            ' tick, with 0.00001 absorbing floating-point error. Example: submitted 25.00, new
            ' stop 25.03, tick 0.01 gives 0.03 and True, while a move of 0.004 rounds to 0 and
            ' gives False.
            Return CompareDoubles(dNewValue, dTickSize, 0.00001) >= 0
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, vException)
            ' A caught exception returns False, so no replace is sent.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vException, False)
        End Try
    End Function

    ''' <summary>
    ''' Takes a target price dLevel and stores it on the order as an offset in the order's own unit
    ''' and direction, measured on bar nRec. For the Entry directions the base is the initial or the
    ''' most recent order level, chosen by UseInitialOrderLevel. GetOrderLevels, through
    ''' GetPriceFromOffset, does the reverse and turns the stored offset back into a price.
    ''' </summary>
    Public Shared Sub SetOrderLevel(ByVal oCondition As ITradeCondition, ByVal oDP As CNSDPBase, ByVal dInitialOrderLevel As Double, ByVal dRecentOrderLevel As Double, ByVal nRec As Integer, ByVal dLevel As Double, ByVal bRoundToTick As Boolean, ByVal bStopPrice As Boolean)
        Dim vException As String = String.Empty
        Try
            Dim dOrderLevel As Double

            ' Nothing is done without a condition or without bars. The bar check also keeps the
            ' latest-bar default below from becoming -1.
            If IsNothing(oCondition) Then Exit Sub
            If IsNothing(oDP) OrElse oDP.NumRec <= 0 Then Exit Sub
            ' A negative nRec selects the latest bar; with 250 bars, nRec becomes 249.
            If nRec < 0 Then
                nRec = oDP.NumRec - 1
            End If
            ' A missing ATR length is written back to the order as the default, so this call
            ' changes the condition even when its unit is not ATR.
            If DirectCast(oCondition, ITradePlanOrder).ATRPeriods <= 0 Then
                DirectCast(oCondition, ITradePlanOrder).ATRPeriods = DefaultATRPeriods
            End If
            If oCondition.UseInitialOrderLevel Then
                dOrderLevel = dInitialOrderLevel
            Else
                dOrderLevel = dRecentOrderLevel
            End If
            ' Select Case True runs only the first case whose test is True, so the order of the
            ' cases matters. Stop-limit comes before the generic tests because it is both a limit
            ' and a stop type. Discretionary comes before limit because every discretionary type
            ' is also a limit type, so a discretionary order gets only its DiscOffset updated
            ' here, never its LimitOffset.
            Select Case True
                Case DirectCast(oCondition, ITradePlanOrder).OrderType = IOrder.enuOrderType.ctStopLimit
                    ' A stop-limit has two prices, and bStopPrice tells which one dLevel is for,
                    ' so one call updates only one of the two offsets.
                    If bStopPrice Then
                        DirectCast(oCondition, ITradePlanOrder).StopOffset = CalculateOffset(oDP, nRec, DirectCast(oCondition, ITradePlanOrder).StopOffsetDirection, DirectCast(oCondition, ITradePlanOrder).StopOffsetUnit, DirectCast(oCondition, ITradePlanOrder).ATRPeriods, dOrderLevel, dLevel, oDP.TickSize, bRoundToTick)
                    Else
                        DirectCast(oCondition, ITradePlanOrder).LimitOffset = CalculateOffset(oDP, nRec, DirectCast(oCondition, ITradePlanOrder).LimitOffsetDirection, DirectCast(oCondition, ITradePlanOrder).LimitOffsetUnit, DirectCast(oCondition, ITradePlanOrder).ATRPeriods, dOrderLevel, dLevel, oDP.TickSize, bRoundToTick)
                    End If
                Case IsDiscretionaryOrder(DirectCast(oCondition, ITradePlanOrder).OrderType)
                    DirectCast(oCondition, ITradePlanOrder).DiscOffset = CalculateOffset(oDP, nRec, DirectCast(oCondition, ITradePlanOrder).DiscOffsetDirection, DirectCast(oCondition, ITradePlanOrder).DiscOffsetUnit, DirectCast(oCondition, ITradePlanOrder).ATRPeriods, dOrderLevel, dLevel, oDP.TickSize, bRoundToTick)
                ' Reached by the limit types that are not discretionary, including the reserve
                ' types that IsLimitOrder pulls in.
                Case IsLimitOrder(DirectCast(oCondition, ITradePlanOrder).OrderType)
                    DirectCast(oCondition, ITradePlanOrder).LimitOffset = CalculateOffset(oDP, nRec, DirectCast(oCondition, ITradePlanOrder).LimitOffsetDirection, DirectCast(oCondition, ITradePlanOrder).LimitOffsetUnit, DirectCast(oCondition, ITradePlanOrder).ATRPeriods, dOrderLevel, dLevel, oDP.TickSize, bRoundToTick)
                Case IsStopOrder(DirectCast(oCondition, ITradePlanOrder).OrderType)
                    DirectCast(oCondition, ITradePlanOrder).StopOffset = CalculateOffset(oDP, nRec, DirectCast(oCondition, ITradePlanOrder).StopOffsetDirection, DirectCast(oCondition, ITradePlanOrder).StopOffsetUnit, DirectCast(oCondition, ITradePlanOrder).ATRPeriods, dOrderLevel, dLevel, oDP.TickSize, bRoundToTick)
                ' Reached only by ctTrailingStop, which no earlier case claims.
                Case IsTrailingOrder(DirectCast(oCondition, ITradePlanOrder).OrderType)
                    DirectCast(oCondition, ITradePlanOrder).TrailOffset = CalculateOffset(oDP, nRec, DirectCast(oCondition, ITradePlanOrder).TrailOffsetDirection, DirectCast(oCondition, ITradePlanOrder).TrailOffsetUnit, DirectCast(oCondition, ITradePlanOrder).ATRPeriods, dOrderLevel, dLevel, oDP.TickSize, bRoundToTick)
                ' Types in no family, such as ctStopTrailing or ctReservePeg, leave the order
                ' unchanged.
                Case Else

            End Select
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, vException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vException, False)
        End Try
    End Sub

    ''' <summary>
    ''' Turns an absolute price dLevel into an offset from a basis price picked by nDirection,
    ''' expressed in nUnit. Example with points and ctAboveClose: a close of 50.00 and a level of
    ''' 51.25 give 1.25. With ctBelowClose the same numbers give -1.25, so a level on the far side
    ''' of the basis produces a negative offset.
    ''' </summary>
    Public Shared Function CalculateOffset(ByVal oDP As CNSDPBase, ByVal nRec As Integer, ByVal nDirection As IOrder.enuOffsetDirection, ByVal nUnit As IOrder.enuOffsetUnit, ByVal nATRPeriods As Integer, ByVal dEntry As Double, ByVal dLevel As Double, ByVal dTickSize As Double, ByVal bRoundToTick As Boolean) As Double
        Dim dBasis As Double
        Dim dOffset As Double
        Dim vException As String = String.Empty
        Try
            ' The basis is the current bar's close, high, low or open, the prior bar's value for
            ' the Prior directions, or dEntry for the Entry directions. An unlisted direction
            ' leaves the basis at 0. The Prior directions read nRec - 1, so nRec must be at least
            ' 1 for them.
            Select Case nDirection
                Case IOrder.enuOffsetDirection.ctAboveClose
                    dBasis = oDP.Close(nRec)
                Case IOrder.enuOffsetDirection.ctAboveHigh
                    dBasis = oDP.High(nRec)
                Case IOrder.enuOffsetDirection.ctBelowClose
                    dBasis = oDP.Close(nRec)
                Case IOrder.enuOffsetDirection.ctBelowLow
                    dBasis = oDP.Low(nRec)
                Case IOrder.enuOffsetDirection.ctAboveEntry
                    dBasis = dEntry
                Case IOrder.enuOffsetDirection.ctBelowEntry
                    dBasis = dEntry
                Case IOrder.enuOffsetDirection.ctPriorClose
                    dBasis = oDP.Close(nRec - 1)
                Case IOrder.enuOffsetDirection.ctPriorBelowClose
                    dBasis = oDP.Close(nRec - 1)
                Case IOrder.enuOffsetDirection.ctPriorHigh
                    dBasis = oDP.High(nRec - 1)
                Case IOrder.enuOffsetDirection.ctPriorBelowLow
                    dBasis = oDP.Low(nRec - 1)
                Case IOrder.enuOffsetDirection.ctBelowOpen
                    dBasis = oDP.Open(nRec)
                Case IOrder.enuOffsetDirection.ctAboveOpen
                    dBasis = oDP.Open(nRec)
            End Select

            ' Rounding both ends before subtracting makes point offsets come out in whole ticks.
            ' RoundPrice returns values unchanged when dTickSize is zero or negative.
            If bRoundToTick Then
                dBasis = RoundPrice(dBasis, dTickSize)
                dLevel = RoundPrice(dLevel, dTickSize)
            End If
            Select Case nUnit
                Case IOrder.enuOffsetUnit.ctATR
                    ' The ATR comes from the bar before nRec, the same bar GetPriceFromOffset
                    ' reads when it multiplies the offset back out, so the two conversions agree.
                    dOffset = CalculateATROffset(nDirection, oDP.ATREx(nRec - 1, nATRPeriods), dLevel, dBasis)
                Case IOrder.enuOffsetUnit.ctPercent
                    dOffset = CalculatePercentOffset(nDirection, dLevel, dBasis)
                Case IOrder.enuOffsetUnit.ctPoints
                    dOffset = CalculatePointsOffset(nDirection, dLevel, dBasis)
                ' For absolute units the level itself is stored, and the direction and basis are
                ' ignored.
                Case IOrder.enuOffsetUnit.ctActualValue,
                     IOrder.enuOffsetUnit.ctVirtualLevel
                    dOffset = dLevel
            End Select
            ' An unlisted unit leaves the offset at 0.
            Return dOffset
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, vException)
            ' A caught exception returns 0, which SetOrderLevel then stores as the offset.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vException, False)
        End Try
    End Function
    ''' <summary>
    ''' Distance between level and basis in ATRs, signed so that a level on the side named by the
    ''' direction is positive. Above, AboveEntry, PriorClose and PriorHigh use level minus basis,
    ''' and the Below directions use basis minus level. Example with ctBelowLow: a low of 40, a
    ''' level of 38 and an ATR of 0.8 give (40 - 38) / 0.8 = 2.5. An unlisted direction returns 0.
    ''' </summary>
    Public Shared Function CalculateATROffset(ByVal nDirection As IOrder.enuOffsetDirection, ByVal dATR As Single, ByVal dLevel As Double, ByVal dBasis As Double) As Double
        Dim vException As String = String.Empty
        Try
            Select Case nDirection
                Case IOrder.enuOffsetDirection.ctAboveClose
                    ' The Single ATR is widened and the division is done in Double, so an ATR of 0
                    ' yields Infinity or NaN instead of raising an exception.
                    Return (dLevel - dBasis) / dATR
                Case IOrder.enuOffsetDirection.ctPriorClose
                    Return (dLevel - dBasis) / dATR
                Case IOrder.enuOffsetDirection.ctAboveHigh
                    Return (dLevel - dBasis) / dATR
                Case IOrder.enuOffsetDirection.ctPriorHigh
                    Return (dLevel - dBasis) / dATR
                Case IOrder.enuOffsetDirection.ctBelowClose
                    Return (dBasis - dLevel) / dATR
                Case IOrder.enuOffsetDirection.ctPriorBelowClose
                    Return (dBasis - dLevel) / dATR
                Case IOrder.enuOffsetDirection.ctBelowLow
                    Return (dBasis - dLevel) / dATR
                Case IOrder.enuOffsetDirection.ctPriorBelowLow
                    Return (dBasis - dLevel) / dATR
                Case IOrder.enuOffsetDirection.ctAboveEntry
                    Return (dLevel - dBasis) / dATR
                Case IOrder.enuOffsetDirection.ctBelowEntry
                    Return (dBasis - dLevel) / dATR
                Case IOrder.enuOffsetDirection.ctBelowOpen
                    Return (dBasis - dLevel) / dATR
                Case IOrder.enuOffsetDirection.ctAboveOpen
                    Return (dLevel - dBasis) / dATR
            End Select
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, vException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vException, False)
        End Try
    End Function

    ''' <summary>
    ''' Same sign rules as CalculateATROffset, but the distance is a percentage of the basis.
    ''' Example: basis 50, level 51 with ctAboveClose gives (51 - 50) / 50 * 100 = 2. A basis of 0
    ''' gives Infinity or NaN rather than an exception.
    ''' </summary>
    Public Shared Function CalculatePercentOffset(ByVal nDirection As IOrder.enuOffsetDirection, ByVal dLevel As Double, ByVal dBasis As Double) As Double
        Dim vException As String = String.Empty
        Try
            Select Case nDirection
                Case IOrder.enuOffsetDirection.ctAboveClose
                    Return (dLevel - dBasis) / dBasis * 100
                Case IOrder.enuOffsetDirection.ctPriorClose
                    Return (dLevel - dBasis) / dBasis * 100
                Case IOrder.enuOffsetDirection.ctAboveHigh
                    Return (dLevel - dBasis) / dBasis * 100
                Case IOrder.enuOffsetDirection.ctPriorHigh
                    Return (dLevel - dBasis) / dBasis * 100
                Case IOrder.enuOffsetDirection.ctBelowClose
                    Return (dBasis - dLevel) / dBasis * 100
                Case IOrder.enuOffsetDirection.ctPriorBelowClose
                    Return (dBasis - dLevel) / dBasis * 100
                Case IOrder.enuOffsetDirection.ctBelowLow
                    Return (dBasis - dLevel) / dBasis * 100
                Case IOrder.enuOffsetDirection.ctPriorBelowLow
                    Return (dBasis - dLevel) / dBasis * 100
                Case IOrder.enuOffsetDirection.ctAboveEntry
                    Return (dLevel - dBasis) / dBasis * 100
                Case IOrder.enuOffsetDirection.ctBelowEntry
                    Return (dBasis - dLevel) / dBasis * 100
                Case IOrder.enuOffsetDirection.ctBelowOpen
                    Return (dBasis - dLevel) / dBasis * 100
                Case IOrder.enuOffsetDirection.ctAboveOpen
                    Return (dLevel - dBasis) / dBasis * 100
            End Select
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, vException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vException, False)
        End Try
    End Function

    ''' <summary>
    ''' Raw price difference with the same sign rules. CalculateOffset stores this value for point
    ''' offsets, and GetPriceFromOffset adds it to or subtracts it from the anchor.
    ''' </summary>
    Public Shared Function CalculatePointsOffset(ByVal nDirection As IOrder.enuOffsetDirection, ByVal dLevel As Double, ByVal dBasis As Double) As Double
        Dim vException As String = String.Empty
        Try
            Select Case nDirection
                Case IOrder.enuOffsetDirection.ctAboveClose
                    Return dLevel - dBasis
                Case IOrder.enuOffsetDirection.ctPriorClose
                    Return dLevel - dBasis
                Case IOrder.enuOffsetDirection.ctAboveHigh
                    Return dLevel - dBasis
                Case IOrder.enuOffsetDirection.ctPriorHigh
                    Return dLevel - dBasis
                Case IOrder.enuOffsetDirection.ctBelowClose
                    Return dBasis - dLevel
                Case IOrder.enuOffsetDirection.ctPriorBelowClose
                    Return dBasis - dLevel
                Case IOrder.enuOffsetDirection.ctBelowLow
                    Return dBasis - dLevel
                Case IOrder.enuOffsetDirection.ctPriorBelowLow
                    Return dBasis - dLevel
                Case IOrder.enuOffsetDirection.ctAboveEntry
                    Return dLevel - dBasis
                Case IOrder.enuOffsetDirection.ctBelowEntry
                    Return dBasis - dLevel
                Case IOrder.enuOffsetDirection.ctBelowOpen
                    Return dBasis - dLevel
                Case IOrder.enuOffsetDirection.ctAboveOpen
                    Return dLevel - dBasis
            End Select
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, vException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vException, False)
        End Try
    End Function


    ''' <summary>
    ''' Fills the stop, limit, discretionary and trail fields of tOrderDetails from the offsets
    ''' stored on the order, using bar nCalcRec as the current bar. tOrderDetails is passed ByRef,
    ''' so the caller's structure is updated, and fields for families the type is not in keep their
    ''' values. The checks run as separate If blocks rather than a Select, so a type in several
    ''' families gets every matching price: a stop-limit gets both stop and limit, and a
    ''' discretionary type gets both a discretionary and a limit price.
    ''' </summary>
    Public Shared Sub GetOrderLevels(ByVal oCondition As ITradeCondition, ByVal oDP As CNSDPBase, ByVal nCalcRec As Integer, ByVal dInitialOrderLevel As Double, ByVal dRecentOrderLevel As Double, ByVal dCurrentClose As Double, ByRef tOrderDetails As IBrokerClient.TypePlaceOrderDetails)
        Dim vException As String = String.Empty
        Try

            Dim dOrderLevel As Double
            Dim dOffset As Double

            ' Exits unless there are bars and nCalcRec is at least 2. Every price below can also
            ' read bar nCalcRec - 1, for the ATR, the percent base and the Prior directions.
            If IsNothing(oDP) OrElse oDP.NumRec <= 0 Then Exit Sub
            If (nCalcRec <= 1) Then Exit Sub
            ' As in SetOrderLevel, a missing ATR length is written back to the order as the
            ' default.
            If DirectCast(oCondition, ITradePlanOrder).ATRPeriods <= 0 Then
                DirectCast(oCondition, ITradePlanOrder).ATRPeriods = DefaultATRPeriods
            End If

            ' The Entry base is chosen the same way as in SetOrderLevel, so a stored offset
            ' converts back from the same base it was measured against.
            If oCondition.UseInitialOrderLevel Then
                dOrderLevel = dInitialOrderLevel
            Else
                dOrderLevel = dRecentOrderLevel
            End If

            With oCondition
                If IsDiscretionaryOrder(CType(oCondition, ITradePlanOrder).OrderType) Then
                    tOrderDetails.dDiscPrice = GetPriceFromOffset(oDP, nCalcRec, DirectCast(oCondition, ITradePlanOrder).ATRPeriods, DirectCast(oCondition, ITradePlanOrder).DiscOffset, DirectCast(oCondition, ITradePlanOrder).DiscOffsetDirection, DirectCast(oCondition, ITradePlanOrder).DiscOffsetUnit, dOrderLevel, True)
                End If
                If IsLimitOrder(CType(oCondition, ITradePlanOrder).OrderType) Then
                    tOrderDetails.dLimitPrice = GetPriceFromOffset(oDP, nCalcRec, DirectCast(oCondition, ITradePlanOrder).ATRPeriods, DirectCast(oCondition, ITradePlanOrder).LimitOffset, DirectCast(oCondition, ITradePlanOrder).LimitOffsetDirection, DirectCast(oCondition, ITradePlanOrder).LimitOffsetUnit, dOrderLevel, True)
                End If
                If IsStopOrder(CType(oCondition, ITradePlanOrder).OrderType) Then
                    tOrderDetails.dStopPrice = GetPriceFromOffset(oDP, nCalcRec, DirectCast(oCondition, ITradePlanOrder).ATRPeriods, DirectCast(oCondition, ITradePlanOrder).StopOffset, DirectCast(oCondition, ITradePlanOrder).StopOffsetDirection, DirectCast(oCondition, ITradePlanOrder).StopOffsetUnit, dOrderLevel, True)
                End If
                ' And, not AndAlso, evaluates both sides. For market-family types a positive
                ' StopOffset is taken as an absolute stop price instead of being converted by unit
                ' and direction. No market type is in the stop family, so this does not overwrite
                ' the stop price set just above.
                If (IsMarketOrder(CType(oCondition, ITradePlanOrder).OrderType) And (CType(oCondition, ITradePlanOrder).StopOffset > 0))
                       tOrderDetails.dStopPrice = RoundPrice(CType(oCondition, ITradePlanOrder).StopOffset, oDP.TickSize)
                       'ensure provides values are rounded to min tick and ignores quote request.
                End If
                ' For trailing orders a price is first worked out from the trail offset, then
                ' turned into a distance from the current bar's close. Example: a close of 50.00,
                ' a computed price of 48.50 and a tick of 0.01 give a trail offset of 1.50,
                ' whichever side of the close the price falls on.
                If IsTrailingOrder(CType(oCondition, ITradePlanOrder).OrderType) Then
                    dOffset = GetPriceFromOffset(oDP, nCalcRec, DirectCast(oCondition, ITradePlanOrder).ATRPeriods, DirectCast(oCondition, ITradePlanOrder).TrailOffset, DirectCast(oCondition, ITradePlanOrder).TrailOffsetDirection, DirectCast(oCondition, ITradePlanOrder).TrailOffsetUnit, dOrderLevel, True)
                    tOrderDetails.dTrailOffset = RoundPrice(Math.Abs(oDP.Close(nCalcRec) - dOffset), oDP.TickSize)
                End If
            End With
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, vException)
            ' A caught exception leaves the fields already set in tOrderDetails in place and skips
            ' the rest.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vException, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reverse of CalculateOffset: scales the stored offset into a price distance according to its
    ''' unit, applies it above or below the anchor named by the direction, and snaps the result to
    ''' the series tick size when bRound is set. Example: 2.5 ATRs with ctBelowLow, an ATR of 0.8
    ''' and a low of 40 give 40 - 2.0 = 38.0.
    ''' </summary>
    Public Shared Function GetPriceFromOffset(ByVal oDP As CNSDPBase, ByVal nCalcRec As Integer, ByVal nATRPeriods As Integer, ByVal dOffset As Double, ByVal nDirection As IOrder.enuOffsetDirection, ByVal nUnit As IOrder.enuOffsetUnit, ByVal dEntry As Double, ByVal bRound As Boolean) As Double
        Dim dPrice As Double
        Dim sngOffset As Single
        Dim vException As String = String.Empty
        Try
            ' Keeps the ATR lookup from using a zero or negative length.
            If nATRPeriods <= 0 Then nATRPeriods = DefaultATRPeriods
            Select Case nUnit
                Case IOrder.enuOffsetUnit.ctATR
                    ' The scaled offset is narrowed to Single, so it carries Single precision
                    ' (about seven significant digits) before being added to a Double anchor;
                    ' rounding to the tick afterwards absorbs the small error.
                    sngOffset = CSng(dOffset * oDP.ATREx(nCalcRec - 1, nATRPeriods))
                Case IOrder.enuOffsetUnit.ctPercent
                    ' Percent is taken of the prior bar's close, whatever bar the direction
                    ' anchors on. Example: 2 percent with a prior close of 49 gives 0.98.
                    sngOffset = CSng((dOffset / 100) * oDP.Close(nCalcRec - 1))
                Case IOrder.enuOffsetUnit.ctPoints
                    sngOffset = CSng(dOffset)
                ' Absolute units skip the direction step entirely, and the stored offset is
                ' returned as the price.
                Case IOrder.enuOffsetUnit.ctVirtualLevel,
                     IOrder.enuOffsetUnit.ctActualValue
                    dPrice = dOffset
            End Select

            ' Any unit other than the two absolute ones lands here. An unlisted unit leaves
            ' sngOffset at 0, so the price is just the anchor.
            If Not (nUnit = IOrder.enuOffsetUnit.ctVirtualLevel) And Not (nUnit = IOrder.enuOffsetUnit.ctActualValue) Then
                Select Case nDirection
                    Case IOrder.enuOffsetDirection.ctAboveClose
                        dPrice = oDP.Close(nCalcRec) + sngOffset
                    Case IOrder.enuOffsetDirection.ctAboveHigh
                        dPrice = oDP.High(nCalcRec) + sngOffset
                    Case IOrder.enuOffsetDirection.ctBelowClose
                        dPrice = oDP.Close(nCalcRec) - sngOffset
                    Case IOrder.enuOffsetDirection.ctBelowLow
                        dPrice = oDP.Low(nCalcRec) - sngOffset
                    Case IOrder.enuOffsetDirection.ctAboveEntry
                        dPrice = dEntry + sngOffset
                    Case IOrder.enuOffsetDirection.ctBelowEntry
                        dPrice = dEntry - sngOffset
                    Case IOrder.enuOffsetDirection.ctPriorClose
                        dPrice = oDP.Close(nCalcRec - 1) + sngOffset
                    Case IOrder.enuOffsetDirection.ctPriorHigh
                        dPrice = oDP.High(nCalcRec - 1) + sngOffset
                    Case IOrder.enuOffsetDirection.ctPriorBelowClose
                        dPrice = oDP.Close(nCalcRec - 1) - sngOffset
                    Case IOrder.enuOffsetDirection.ctPriorBelowLow
                        dPrice = oDP.Low(nCalcRec - 1) - sngOffset
                    Case IOrder.enuOffsetDirection.ctBelowOpen
                        dPrice = oDP.Open(nCalcRec) - sngOffset
                    Case IOrder.enuOffsetDirection.ctAboveOpen
                        dPrice = oDP.Open(nCalcRec) + sngOffset
                End Select
            End If
            ' RoundPrice uses the series tick size. Example: 38.004 at a tick of 0.01 becomes
            ' 38.00.
            If bRound Then
                Return RoundPrice(dPrice, oDP.TickSize)
            Else
                Return dPrice
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, vException)
            ' A caught exception returns 0, which GetOrderLevels would then write as the price.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vException, False)
        End Try
    End Function

    ''' <summary>
    ''' Snaps a price to the nearest multiple of dTickSize. CInt rounds to the nearest integer and
    ''' sends exact halves to the even neighbour. Example: 10.037 at a tick of 0.01 gives 1003.7,
    ''' then 1004, then 10.04. A zero or negative tick returns the input unchanged. CInt throws
    ''' OverflowException when the quotient is outside the Int32 range, for example a level of
    ''' 30,000,000 with a tick of 0.01.
    ''' </summary>
    Public Shared Function RoundPrice(ByVal dLevel As Double, ByVal dTickSize As Double) As Double
        Dim vException As String = String.Empty
        Try

            If dTickSize <= 0 Then Return dLevel
            Return CInt(dLevel / dTickSize) * dTickSize
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, vException)
            ' If the filter accepts an exception, such as that overflow, the function returns 0.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vException, False)
        End Try
    End Function


    ''' <summary>
    ''' Looks the date up in the series. When it is not found but lies on or before the first bar's
    ''' date, the result is clamped to bar 0, so a date earlier than the loaded data still maps to
    ''' the first bar.
    ''' </summary>
    Public Shared Function FindRecordByDate(ByVal oDP As CNSDPBase, ByVal dDate As Date) As Integer
        Dim vException As String = String.Empty
        Try
            Dim nRec As Integer

            nRec = oDP.FindRecordByDate(dDate)
            ' Example: the first bar is dated after the requested date and the lookup returns a
            ' negative value, so the result is 0. A requested date at or before the fixed cut-off
            ' in the code keeps the negative result, and And evaluates every operand, so
            ' oDP.Date(0) is read on each call.
            If (nRec < 0) And (dDate > #1/1/1970#) And (oDP.Date(0) >= dDate) Then
                nRec = 0
            End If
            Return nRec
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, vException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vException, False)
        End Try
    End Function
    Public Shared Function GetBaseOrderSupport() As IOrderSupport
        Dim vException As String = String.Empty
        Try

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, vException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vException, False)
        End Try
    End Function

    ''' <summary>
    ''' Simulates the price at which an order would fill on one bar, given the bar's open, high, low
    ''' and close. Types other than market, market-on-open, market-on-close, stop-market, limit and
    ''' limit-on-open return 0, as does any path that assigns no price.
    ''' </summary>
    Public Shared Function GetFillPrice(ByVal nOrderType As IOrder.enuOrderType, ByVal nOrderAction As IOrder.enuOrderAction, ByVal bProfitStop As Boolean, ByVal dStopPrice As Double, ByVal dLimitPrice As Double, ByVal fCloseableQuantity As Single, ByVal dOpenPrice As Double, ByVal dHighPrice As Double, ByVal dLowPrice As Double, ByVal dClosePrice As Double, ByVal bStrategy As Boolean) As Double
        Dim dFillPrice As Double
        Dim vException As String = String.Empty
        Dim bLongPosition As Boolean
        Try
            Select Case nOrderType
                Case IOrder.enuOrderType.ctMarketOrder
                    ' A market order with no stop fills at the open when bStrategy is set and at
                    ' the close otherwise.
                    If dStopPrice = 0 Then
                        If bStrategy Then
                            'Strategies cannot handle unknown data. If the fill condition is not met we will enter at the close.
                            dFillPrice = dOpenPrice
                        Else
                            dFillPrice = dClosePrice
                        End If
                    Else
                        If Not (fCloseableQuantity = 0) Then
                            'it is possible to place a market on close order but is the net effect of
                            'reducing the positionwhen combined with existing orders.
                            'when dealing with closeable quantity we must be aware of whether ther position
                            'is long or short. If we place an order and don't reverse our position it is not closeable.
                            bLongPosition = (fCloseableQuantity > 0)
                            ' A nonzero closeable quantity means the order can reduce a position,
                            ' and its sign gives the side: positive is long. A protective stop
                            ' (bProfitStop False) and a profit stop test opposite sides of the
                            ' bar.
                            If Not bProfitStop Then
                                ' A protective stop fills at the stop only when the bar moved to
                                ' it from the open. For a short position the open must be at or
                                ' below the stop and the high at or above it; for a long position
                                ' the open must be at or above it and the low at or below it.
                                ' Otherwise, including a gap through the stop, the open is used.
                                ' Example: long, open 50, low 48, stop 49 gives 49, and an open of
                                ' 48.5 gives 48.5.
                                If (CompareDoubles(dOpenPrice, dStopPrice, 0.00001) <= 0) And (CompareDoubles(dHighPrice, dStopPrice, 0.00001) >= 0) And Not bLongPosition Then
                                    dFillPrice = dStopPrice
                                ElseIf (CompareDoubles(dOpenPrice, dStopPrice, 0.00001) >= 0) And  _
                                       (CompareDoubles(dLowPrice, dStopPrice, 0.00001) <= 0) And bLongPosition Then
                                    dFillPrice = dStopPrice
                                Else
                                    dFillPrice = dOpenPrice
                                End If
                            Else
                                'if it is a profit stop we execute only if it is a close in our favour.
                                If (CompareDoubles(dOpenPrice, dStopPrice, 0.00001) <= 0) And (CompareDoubles(dHighPrice, dStopPrice, 0.00001) >= 0) And bLongPosition Then
                                    ' For a profit stop the sides swap: a long position fills at
                                    ' the stop when the bar rises from an open at or below it to a
                                    ' high at or above it, and a short position when the bar falls
                                    ' to it; otherwise the open is used. Example: long, open 50,
                                    ' high 52, stop 51 gives 51.
                                    dFillPrice = dStopPrice
                                ElseIf (CompareDoubles(dOpenPrice, dStopPrice, 0.00001) >= 0) And (CompareDoubles(dLowPrice, dStopPrice, 0.00001) <= 0) And Not bLongPosition Then
                                    dFillPrice = dStopPrice
                                Else
                                    dFillPrice = dOpenPrice
                                End If
                            End If
                        Else
                            ' With no closeable quantity the fill is the stop price unless the
                            ' open is already beyond it in the order's direction, in which case
                            ' the open is used. Example: a sell stop at 49 with an open of 48
                            ' fills at 48, and a buy stop at 51 with an open of 52 fills at 52.
                            dFillPrice = dStopPrice
                            If nOrderAction = IOrder.enuOrderAction.ctSell Or nOrderAction = IOrder.enuOrderAction.ctShort Then
                                If CompareDoubles(dOpenPrice, dFillPrice, 0.00001) <= 0 Then dFillPrice = dOpenPrice
                            Else
                                If CompareDoubles(dOpenPrice, dFillPrice, 0.00001) >= 0 Then dFillPrice = dOpenPrice
                            End If
                        End If
                    End If
                ' On-open and on-close orders fill at the bar's open and close with no further
                ' test.
                Case IOrder.enuOrderType.ctMarketOnOpen
                    dFillPrice = dOpenPrice
                Case IOrder.enuOrderType.ctMarketOnClose
                    dFillPrice = dClosePrice
                ' Stop-market uses the same gap rule as a market order with a stop and no
                ' closeable quantity.
                Case IOrder.enuOrderType.ctStopMarket
                    dFillPrice = dStopPrice
                    If nOrderAction = IOrder.enuOrderAction.ctSell Or nOrderAction = IOrder.enuOrderAction.ctShort Then
                        If CompareDoubles(dOpenPrice, dFillPrice, 0.00001) <= 0 Then dFillPrice = dOpenPrice
                    Else
                        If CompareDoubles(dOpenPrice, dFillPrice, 0.00001) >= 0 Then dFillPrice = dOpenPrice
                    End If
                Case IOrder.enuOrderType.ctLimitOrder
                    ' Without a stop, a buy or cover fills at the open when the open is at or
                    ' below the limit, and a sell or short when it is at or above; otherwise it
                    ' fills at the limit. Example: a buy limit of 20.00 with an open of 19.80
                    ' gives 19.80, and with an open of 20.30 gives 20.00.
                    If dStopPrice <= 0 Then
                        If (nOrderAction = IOrder.enuOrderAction.ctBuy Or nOrderAction = IOrder.enuOrderAction.ctCover) And CompareDoubles(dOpenPrice, dLimitPrice, 0.00001) <= 0 Then
                            dFillPrice = dOpenPrice
                        ElseIf (nOrderAction = IOrder.enuOrderAction.ctSell Or nOrderAction = IOrder.enuOrderAction.ctShort) And CompareDoubles(dOpenPrice, dLimitPrice, 0.00001) >= 0 Then
                            dFillPrice = dOpenPrice
                        Else
                            dFillPrice = dLimitPrice
                        End If
                    Else
                        ' With a stop, the fill is the stop price only if the limit is on the
                        ' allowed side of it: at or above for buys and covers, at or below for
                        ' sells and shorts. Otherwise nothing is assigned and 0 is returned.
                        If nOrderAction = IOrder.enuOrderAction.ctBuy Or nOrderAction = IOrder.enuOrderAction.ctCover Then
                            If CompareDoubles(dLimitPrice, dStopPrice, 0.00001) >= 0 Then dFillPrice = dStopPrice
                        Else
                            If CompareDoubles(dLimitPrice, dStopPrice, 0.00001) <= 0 Then dFillPrice = dStopPrice
                        End If
                    End If
                Case IOrder.enuOrderType.ctLimitOnOpen
                    ' Same rules as the plain limit, except that a stop within 0.00001 of zero, or
                    ' below it, counts as no stop, so a tiny positive stop is read as none.
                    If CompareDoubles(dStopPrice, 0, 0.00001) <= 0 Then
                        If (nOrderAction = IOrder.enuOrderAction.ctBuy Or nOrderAction = IOrder.enuOrderAction.ctCover) And CompareDoubles(dOpenPrice, dLimitPrice, 0.00001) <= 0 Then
                            dFillPrice = dOpenPrice
                        ElseIf (nOrderAction = IOrder.enuOrderAction.ctSell Or nOrderAction = IOrder.enuOrderAction.ctShort) And CompareDoubles(dOpenPrice, dLimitPrice, 0.00001) >= 0 Then
                            dFillPrice = dOpenPrice
                        Else
                            dFillPrice = dLimitPrice
                        End If
                    Else
                        If nOrderAction = IOrder.enuOrderAction.ctBuy Or nOrderAction = IOrder.enuOrderAction.ctCover Then
                            If CompareDoubles(dLimitPrice, dStopPrice, 0.00001) >= 0 Then dFillPrice = dStopPrice
                        Else
                            If CompareDoubles(dLimitPrice, dStopPrice, 0.00001) <= 0 Then dFillPrice = dStopPrice
                        End If
                    End If
            End Select
            ' Returns 0 when no branch assigned a price.
            Return dFillPrice
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, vException)
            ' A caught exception also returns 0, the same value as when no fill price was found.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vException, False)
        End Try
    End Function

    ''' <summary>
    ''' Projects the straight line through (dDate1, fPrice1) and (dDate2, fPrice2) to dCalcDate.
    ''' Time is measured in the positions ConvertDateToTBO returns for the series' periodicity and
    ''' compression, not in calendar time. Returns True and sets fFulcrumLevel on success; on any
    ''' failed check fFulcrumLevel is left unchanged and False is returned.
    ''' </summary>
    Public Shared Function CalculateFulcrumLevel(ByVal oDP As CNSDPBase, ByVal dDate1 As Date, ByVal dDate2 As Date, ByVal fPrice1 As Single, ByVal fPrice2 As Single, ByVal dCalcDate As Date, ByRef fFulcrumLevel As Single) As Boolean
        Dim vException As String = String.Empty
        Try

            Dim fChangePerPeriod As Single
            Dim lDateTBO1 As Long
            Dim lDateTBO2 As Long
            Dim lDateTBO3 As Long
            Dim tradePeriod As INSTradePeriodPC

            If IsNothing(oDP) OrElse oDP.NumRec <= 0 Then
                Return False
            End If
            ' Without a periodicity there is no trade period to convert the dates with.
            If oDP.Periodicity = enuPeriodicity.ctNONE Then Return False
            tradePeriod = oDP.TradePeriod(oDP.Periodicity, oDP.Compression)
            If IsNothing(tradePeriod) Then Return False
            lDateTBO1 = tradePeriod.ConvertDateToTBO(dDate1)
            lDateTBO2 = tradePeriod.ConvertDateToTBO(dDate2)
            lDateTBO3 = tradePeriod.ConvertDateToTBO(dCalcDate)
            ' Equal positions for the two dates would divide by zero, and a position of zero or
            ' below for any of the three dates makes the call fail.
            If (lDateTBO2 - lDateTBO1 = 0) Or (lDateTBO1 <= 0) Or (lDateTBO2 <= 0) Or (lDateTBO3 <= 0) Then Return False
            ' Computed in Single. Example: positions 100 and 110 with prices 10 and 15 give 0.5
            ' per period, and at position 120 the level is 0.5 * 20 + 10 = 20. A dCalcDate before
            ' dDate1 extrapolates backwards the same way.
            fChangePerPeriod = (fPrice2 - fPrice1) / (lDateTBO2 - lDateTBO1)
            fFulcrumLevel = fChangePerPeriod * (lDateTBO3 - lDateTBO1) + fPrice1
            Return True
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, vException)
            ' A caught exception returns False and leaves fFulcrumLevel as it was.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vException, False)
        End Try
    End Function
End Class
