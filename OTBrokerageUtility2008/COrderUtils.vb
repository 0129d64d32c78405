Imports System.Runtime.InteropServices


Imports AlbeTix
Imports TypePlaceOrderDetails = AlbeTix.IBrokerClient.TypePlaceOrderDetails
Imports enuOrderAction = AlbeTix.IOrder.enuOrderAction
Imports AlbeTix.IOrder.enuOrderType

Imports OTUtility2008.modMathUtils

''' <summary>
''' Holds no state: apart from the private constructor every member is Shared, so callers use it
''' only through the class name.
''' </summary>
Public Class COrderUtils

  Private Sub New()
  End Sub

  ''' <summary>
  ''' Fixed default order size; it is a constant 100 and does not depend on any setting.
  ''' </summary>
  Public Shared ReadOnly Property DefaultQuantity() As Single
    Get
      Dim sExceptionInfo As String = String.Empty

      Try
        DefaultQuantity = 100
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)
        ' The logged text joins the managed stack trace with whatever sExceptionInfo holds after
        ' the filter ran, under a fixed heading.
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Bar count used for ATR lookups wherever an order carries zero or a negative ATRPeriods;
  ''' SetOrderLevel and GetOrderLevels write this 14 back onto the order, while GetPriceFromOffset
  ''' only substitutes it locally.
  ''' </summary>
  Public Shared ReadOnly Property DefaultATRPeriods() As Integer
    Get
      Dim sExceptionInfo As String = String.Empty

      Try
        DefaultATRPeriods = 14
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Fixed default quantity percentage of 100, a constant like the other defaults here.
  ''' </summary>
  Public Shared ReadOnly Property DefaultQuantityPercent() As Single
    Get
      Dim sExceptionInfo As String = String.Empty

      Try
        DefaultQuantityPercent = 100
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Route name that GetBaseOrderSupport uses both as the sole strategy route and as the default
  ''' route, so the two always match.
  ''' </summary>
  Public Shared ReadOnly Property DefaultRoute() As String
    Get
      Dim sExceptionInfo As String = String.Empty

      Try
        DefaultRoute = "Default"
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
      End Try
    End Get
  End Property

  ''' <summary>
  ''' True for the five market variants: plain, on close, on open, trail and TTO. GetOrderLevels
  ''' uses it to decide whether a positive StopOffset is copied into the stop price, while
  ''' GetFillPrice prices only the plain, on-open and on-close market types among these.
  ''' </summary>
  Public Shared Function IsMarketOrder(ByVal nOrderType As enuOrderType) As Boolean
    Dim sExceptionInfo As String = String.Empty

    Try
      IsMarketOrder = nOrderType = enuOrderType.otMarketOrder Or _
                      nOrderType = enuOrderType.otMarketOnClose Or _
                      nOrderType = enuOrderType.otMarketOnOpen Or _
                      nOrderType = enuOrderType.otMarketTrail Or _
                      nOrderType = enuOrderType.otMarketTTO
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
    End Try

  End Function

  ''' <summary>
  ''' The limit family is wider than the otLimit values: it also covers otStopLimit and, through the
  ''' two calls at the end, every discretionary and reserve type. Because otStopLimit and the
  ''' discretionary types pass this test, SetOrderLevel must test for them before its plain limit
  ''' case. GetOrderLevels computes a limit price for them in addition to their stop or
  ''' discretionary price.
  ''' </summary>
  Public Shared Function IsLimitOrder(ByVal nOrderType As enuOrderType) As Boolean
    Dim sExceptionInfo As String = String.Empty

    Try
      IsLimitOrder = nOrderType = enuOrderType.otLimitOrder Or _
                     nOrderType = enuOrderType.otLimitOnClose Or _
                     nOrderType = enuOrderType.otLimitOnOpen Or _
                     nOrderType = enuOrderType.otLimitTrail Or _
                     nOrderType = enuOrderType.otLimitTTO Or _
                     nOrderType = enuOrderType.otStopLimit Or _
                     IsDiscretionaryOrder(nOrderType) Or _
                     IsReserveOrder(nOrderType)
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
    End Try

  End Function

  ''' <summary>
  ''' True for the five TTO variants, including the bare otTTO value.
  ''' </summary>
  Public Shared Function IsTTOOrder(ByVal nOrderType As enuOrderType) As Boolean
    Dim sExceptionInfo As String = String.Empty

    Try
      IsTTOOrder = nOrderType = enuOrderType.otLimitTTO Or _
                   nOrderType = enuOrderType.otMarketTTO Or _
                   nOrderType = enuOrderType.otStopTTO Or _
                   nOrderType = enuOrderType.otReserveTTO Or _
                   nOrderType = enuOrderType.otTTO
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
    End Try

  End Function

  ''' <summary>
  ''' The stop family is only otStopLimit, otStopMarket and otStopTTO. otTrailingStop is handled
  ''' only through IsTrailingOrder, and otStopTrailing matches neither test, so neither ever gets a
  ''' stop price from GetOrderLevels.
  ''' </summary>
  Public Shared Function IsStopOrder(ByVal nOrderType As enuOrderType) As Boolean
    Dim sExceptionInfo As String = String.Empty

    Try
      IsStopOrder = nOrderType = enuOrderType.otStopLimit Or _
                nOrderType = enuOrderType.otStopMarket Or _
                nOrderType = enuOrderType.otStopTTO
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
    End Try

  End Function

  ''' <summary>
  ''' The plain discretionary type and the reserve-discretionary type; the latter also counts as a
  ''' reserve order in IsReserveOrder.
  ''' </summary>
  Public Shared Function IsDiscretionaryOrder(ByVal nOrderType As enuOrderType) As Boolean
    Dim sExceptionInfo As String = String.Empty

    Try
      IsDiscretionaryOrder = nOrderType = enuOrderType.otDiscretionaryOrder Or _
                             nOrderType = enuOrderType.otReserveDiscretionary
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
    End Try

  End Function

  ''' <summary>
  ''' Plain, discretionary and TTO reserve types; otReservePEG is not included here, so it does not
  ''' count as a limit order either.
  ''' </summary>
  Public Shared Function IsReserveOrder(ByVal nOrderType As enuOrderType) As Boolean
    Dim sExceptionInfo As String = String.Empty

    Try
      IsReserveOrder = nOrderType = enuOrderType.otReserveOrder Or _
                       nOrderType = enuOrderType.otReserveDiscretionary Or _
                       nOrderType = enuOrderType.otReserveTTO
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
    End Try

  End Function

  ''' <summary>
  ''' Only otTrailingStop counts; the limit and market trail types belong to the limit and market
  ''' families instead. This test routes an order to TrailOffset in SetOrderLevel and GetOrderLevels
  ''' and makes ReplaceOrder refuse it.
  ''' </summary>
  Public Shared Function IsTrailingOrder(ByVal nOrderType As enuOrderType) As Boolean
    Dim sExceptionInfo As String = String.Empty

    Try
      IsTrailingOrder = nOrderType = enuOrderType.otTrailingStop
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
    End Try

  End Function

  ''' <summary>
  ''' Only plain limit and plain market orders report time-trigger support.
  ''' </summary>
  Public Shared Function SupportsTimeTrigger(ByVal nOrderType As enuOrderType) As Boolean
    Dim sExceptionInfo As String = String.Empty

    Try
      SupportsTimeTrigger = nOrderType = enuOrderType.otLimitOrder Or _
                            nOrderType = enuOrderType.otMarketOrder
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
    End Try

  End Function

  ''' <summary>
  ''' Types whose working price ReplaceOrder may change. Since ReplaceOrder also rejects trailing
  ''' orders, the types that reach its offset check are exactly otLimitOrder, otLimitOnOpen,
  ''' otStopMarket and otStopLimit, the four cases its Select handles. A type added here also needs
  ''' a case there, or its offset stays 0 and it is never replaced.
  ''' </summary>
  Public Shared Function IsAdjustable(ByVal nOrderType As enuOrderType) As Boolean
    Dim sExceptionInfo As String = String.Empty

    Try
      IsAdjustable = nOrderType = enuOrderType.otLimitOrder Or _
                     nOrderType = enuOrderType.otLimitOnOpen Or _
                     nOrderType = enuOrderType.otStopMarket Or _
                     nOrderType = enuOrderType.otTrailingStop Or _
                     nOrderType = enuOrderType.otStopLimit
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
    End Try

  End Function

  ''' <summary>
  ''' Only plain limit and stop-market orders may depend on a virtual level.
  ''' </summary>
  Public Shared Function IsVirtualDependentAllowed(ByVal nOrderType As enuOrderType) As Boolean
    Dim sExceptionInfo As String = String.Empty

    Try
      IsVirtualDependentAllowed = nOrderType = enuOrderType.otLimitOrder Or _
                                  nOrderType = enuOrderType.otStopMarket
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
    End Try

  End Function

  ''' <summary>
  ''' True only for a trade plan order condition whose relevant offset unit is
  ''' otOffsetUnitVirtualLevel. The stop test comes first, so a stop-limit order is judged by its
  ''' StopOffsetUnit and its LimitOffsetUnit is ignored. Market orders, trailing orders and other
  ''' condition types fall through every branch and return False.
  ''' </summary>
  Public Shared Function IsVirtualDependent(ByVal oCondition As ITradeCondition) As Boolean
    Dim sExceptionInfo As String = String.Empty

    Try
      If oCondition.ConditionType = ITradeCondition.enuConditionType.otTradePlanOrder Then
        ' The cast is made only after the condition type check, so conditions of other types never
        ' reach it.
        If IsStopOrder(CType(oCondition, ITradePlanOrder).OrderType) Then
          IsVirtualDependent = CType(oCondition, ITradePlanOrder).StopOffsetUnit = enuOffsetUnit.otOffsetUnitVirtualLevel
          Exit Function
        ElseIf IsLimitOrder(CType(oCondition, ITradePlanOrder).OrderType) Then
          IsVirtualDependent = CType(oCondition, ITradePlanOrder).LimitOffsetUnit = enuOffsetUnit.otOffsetUnitVirtualLevel
          Exit Function
        End If
      End If
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
    End Try

  End Function

  ''' <summary>
  ''' Display text for the four order actions, each passed through TL; an unknown value returns an
  ''' empty string without going through TL.
  ''' </summary>
  Public Shared Function OrderActionToString(ByVal nOrderAction As enuOrderAction) As String
    Dim sExceptionInfo As String = String.Empty

    Try
      Select Case nOrderAction
        Case enuOrderAction.otBuyOrderAction
          OrderActionToString = TL("Buy")
        Case enuOrderAction.otBuyToCoverOrderAction
          OrderActionToString = TL("Cover")
        Case enuOrderAction.otSellOrderAction
          OrderActionToString = TL("Sell")
        Case enuOrderAction.otShortOrderAction
          OrderActionToString = TL("Short")
        Case Else
          OrderActionToString = ""
      End Select
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
    End Try

  End Function

  ''' <summary>
  ''' Display name for each order type, passed through TL; values not listed return an empty string.
  ''' The labels are display text only; nothing in this class parses them back into order types.
  ''' </summary>
  Public Shared Function OrderTypeToString(ByVal nOrderType As enuOrderType) As String
    Dim sExceptionInfo As String = String.Empty

    Try
      Select Case nOrderType
        Case enuOrderType.otAllOrNoneOrder
          OrderTypeToString = TL("All or Nothing")
        Case enuOrderType.otConditionalLimitOrder
          OrderTypeToString = TL("Conditional Limit")
        Case enuOrderType.otConditionalMarketOrder
          OrderTypeToString = TL("Conditional Market")
        Case enuOrderType.otDiscretionaryOrder
          OrderTypeToString = TL("Descretionary")
        Case enuOrderType.otHiddenOrder
          OrderTypeToString = TL("Hidden")
        Case enuOrderType.otLimitOrder
          OrderTypeToString = TL("Limit")
        Case enuOrderType.otLimitOnClose
          OrderTypeToString = TL("Limit on Close")
        Case enuOrderType.otLimitOnOpen
          OrderTypeToString = TL("Limit on Open")
        Case enuOrderType.otLimitTrail
          OrderTypeToString = TL("Limit Trail")
        Case enuOrderType.otLimitTTO
          OrderTypeToString = TL("Limit TTO")
        Case enuOrderType.otMarketOrder
          OrderTypeToString = TL("Market")
        Case enuOrderType.otMarketOnClose
          OrderTypeToString = TL("Market on Close")
        Case enuOrderType.otMarketOnOpen
          OrderTypeToString = TL("Market on Open")
        Case enuOrderType.otMarketTrail
          OrderTypeToString = TL("Market Trail")
        Case enuOrderType.otMarketTTO
          OrderTypeToString = TL("Market TTO")
        Case enuOrderType.otNoOrder
          OrderTypeToString = TL("No Order")
        Case enuOrderType.otNormalOrder
          OrderTypeToString = TL("Normal")
        Case enuOrderType.otNowOrder
          OrderTypeToString = TL("NOW")
        Case enuOrderType.otPartialOrder
          OrderTypeToString = TL("Partial")
        Case enuOrderType.otPNPOrder
          OrderTypeToString = TL("PNP")
        Case enuOrderType.otReserveOrder
          OrderTypeToString = TL("Reserve")
        Case enuOrderType.otReserveDiscretionary
          OrderTypeToString = TL("Disc. Reserve")
        Case enuOrderType.otReservePEG
          OrderTypeToString = TL("Reserve PEG")
        Case enuOrderType.otReserveTTO
          OrderTypeToString = TL("Reserve TTO")
        Case enuOrderType.otStopLimit
          OrderTypeToString = TL("Stop Limit")
        Case enuOrderType.otStopMarket
          OrderTypeToString = TL("Stop Market")
        Case enuOrderType.otStopTrailing
          OrderTypeToString = TL("Stop Trailing")
        Case enuOrderType.otStopTTO
          OrderTypeToString = TL("Stop TTO")
        Case enuOrderType.otThru
          OrderTypeToString = TL("Thru")
        Case enuOrderType.otTrailingStop
          OrderTypeToString = TL("Trailing Stop")
        Case enuOrderType.otTTO
          OrderTypeToString = TL("TTO")
        Case Else
          OrderTypeToString = ""
      End Select
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
    End Try

  End Function

  ''' <summary>
  ''' Short labels for time-in-force values such as GTC, IOC and OPG, passed through TL; unlisted
  ''' values give an empty string.
  ''' </summary>
  Public Shared Function OrderTIFToString(ByVal nOrderTIF As enuTimeInForce) As String
    Dim sExceptionInfo As String = String.Empty

    Try
      Select Case nOrderTIF
        Case enuTimeInForce.otTIFDay
          OrderTIFToString = TL("Day")
        Case enuTimeInForce.otTIFDayNB
          OrderTIFToString = TL("Day NB")
        Case enuTimeInForce.otTIFDayPlus
          OrderTIFToString = TL("Day+")
        Case enuTimeInForce.otTIFGoodTillCancel
          OrderTIFToString = TL("GTC")
        Case enuTimeInForce.otTIFImmediateOrCancel
          OrderTIFToString = TL("IOC")
        Case enuTimeInForce.otTIFMarketPlusOpen
          OrderTIFToString = TL("OPG")
        Case enuTimeInForce.otTIFNone
          OrderTIFToString = TL("None")
        Case Else
          OrderTIFToString = ""
      End Select
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
    End Try

  End Function

  ''' <summary>
  ''' Two-letter code for each order type, passed through TL like the full names in
  ''' OrderTypeToString. otNoOrder sends an empty string through TL, whereas an unlisted type
  ''' returns an empty string directly without calling TL.
  ''' </summary>
  Public Shared Function OrderAbbreviation(ByVal nOrderType As enuOrderType) As String
    Dim sExceptionInfo As String = String.Empty

    Try
      Select Case nOrderType
        Case enuOrderType.otAllOrNoneOrder
          OrderAbbreviation = TL("AN")
        Case enuOrderType.otConditionalLimitOrder
          OrderAbbreviation = TL("CL")
        Case enuOrderType.otConditionalMarketOrder
          OrderAbbreviation = TL("CM")
        Case enuOrderType.otDiscretionaryOrder
          OrderAbbreviation = TL("DS")
        Case enuOrderType.otHiddenOrder
          OrderAbbreviation = TL("HD")
        Case enuOrderType.otLimitOrder
          OrderAbbreviation = TL("LI")
        Case enuOrderType.otLimitOnClose
          OrderAbbreviation = TL("LC")
        Case enuOrderType.otLimitOnOpen
          OrderAbbreviation = TL("LO")
        Case enuOrderType.otLimitTrail
          OrderAbbreviation = TL("LR")
        Case enuOrderType.otLimitTTO
          OrderAbbreviation = TL("LT")
        Case enuOrderType.otMarketOrder
          OrderAbbreviation = TL("MA")
        Case enuOrderType.otMarketOnClose
          OrderAbbreviation = TL("MC")
        Case enuOrderType.otMarketOnOpen
          OrderAbbreviation = TL("MO")
        Case enuOrderType.otMarketTrail
          OrderAbbreviation = TL("MR")
        Case enuOrderType.otMarketTTO
          OrderAbbreviation = TL("MT")
        Case enuOrderType.otNormalOrder
          OrderAbbreviation = TL("NM")
        Case enuOrderType.otNowOrder
          OrderAbbreviation = TL("NW")
        Case enuOrderType.otPartialOrder
          OrderAbbreviation = TL("PT")
        Case enuOrderType.otPNPOrder
          OrderAbbreviation = TL("PN")
        Case enuOrderType.otReserveOrder
          OrderAbbreviation = TL("RV")
        Case enuOrderType.otReserveDiscretionary
          OrderAbbreviation = TL("RD")
        Case enuOrderType.otReservePEG
          OrderAbbreviation = TL("RP")
        Case enuOrderType.otReserveTTO
          OrderAbbreviation = TL("RT")
        Case enuOrderType.otStopLimit
          OrderAbbreviation = TL("SL")
        Case enuOrderType.otStopMarket
          OrderAbbreviation = TL("SM")
        Case enuOrderType.otStopTrailing
          OrderAbbreviation = TL("SR")
        Case enuOrderType.otStopTTO
          OrderAbbreviation = TL("ST")
        Case enuOrderType.otThru
          OrderAbbreviation = TL("TH")
        Case enuOrderType.otTrailingStop
          OrderAbbreviation = TL("TS")
        Case enuOrderType.otTTO
          OrderAbbreviation = TL("TT")
        Case enuOrderType.otNoOrder
          OrderAbbreviation = TL("")
        Case Else
          OrderAbbreviation = ""
      End Select
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
    End Try

  End Function


  ''' <summary>
  ''' Order event names are returned as fixed English text; unlike the other conversions here they
  ''' do not go through TL. Unlisted events give an empty string.
  ''' </summary>
  Public Shared Function OrderEventToString(ByVal nOrderEvent As IOrder.enuOrderEvent) As String
    Dim sExceptionInfo As String = String.Empty

    Try
      Select Case nOrderEvent
        Case IOrder.enuOrderEvent.otEventAcknowledged
          OrderEventToString = "Acknowledged"
        Case IOrder.enuOrderEvent.otEventCanceled
          OrderEventToString = "Canceled"
        Case IOrder.enuOrderEvent.otEventExecuted
          OrderEventToString = "Executed"
        Case IOrder.enuOrderEvent.otEventLive
          OrderEventToString = "Live"
        Case IOrder.enuOrderEvent.otEventRejected
          OrderEventToString = "Rejected"
        Case IOrder.enuOrderEvent.otEventEnter
          OrderEventToString = "Enter"
        Case IOrder.enuOrderEvent.otCancelRejected
          OrderEventToString = "Cancel Rejected"
        Case IOrder.enuOrderEvent.otReplacePlaced
          OrderEventToString = "Replace Placed"
        Case IOrder.enuOrderEvent.otReplaceRejected
          OrderEventToString = "Replace Rejected"
        Case IOrder.enuOrderEvent.otEventRemoved
          OrderEventToString = "Removed"
        Case Else
          OrderEventToString = ""
      End Select
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
    End Try

  End Function

  ''' <summary>
  ''' Display text for the twelve offset directions, the same twelve that CalculateOffset, the
  ''' offset helpers and GetPriceFromOffset handle.
  ''' </summary>
  Public Shared Function OffsetDirectionToString(ByVal nDirection As enuOffsetDirection) As String
    Dim sExceptionInfo As String = String.Empty

    Try
      Select Case nDirection
        Case enuOffsetDirection.otAboveLast
          OffsetDirectionToString = TL("Above Last")
        Case enuOffsetDirection.otAboveHigh
          OffsetDirectionToString = TL("Above High")
        Case enuOffsetDirection.otBelowLast
          OffsetDirectionToString = TL("Below Last")
        Case enuOffsetDirection.otBelowLow
          OffsetDirectionToString = TL("Below Low")
        Case enuOffsetDirection.otAboveEntry
          OffsetDirectionToString = TL("Above Entry")
        Case enuOffsetDirection.otBelowEntry
          OffsetDirectionToString = TL("Below Entry")
        Case enuOffsetDirection.otAboveClosePriorBar
          OffsetDirectionToString = TL("Above Close Prior Bar")
        Case enuOffsetDirection.otAboveHighPriorBar
          OffsetDirectionToString = TL("Above High Prior Bar")
        Case enuOffsetDirection.otBelowClosePriorBar
          OffsetDirectionToString = TL("Below Close Prior Bar")
        Case enuOffsetDirection.otBelowLowPriorBar
          OffsetDirectionToString = TL("Below Low Prior Bar")
        Case enuOffsetDirection.otBelowOpen
          OffsetDirectionToString = TL("Below Open")
        Case enuOffsetDirection.otAboveOpen
          OffsetDirectionToString = TL("Above Open")
        Case Else
          OffsetDirectionToString = ""
      End Select
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
    End Try

  End Function

  ''' <summary>
  ''' Display text for the five offset units; Actual Value and Virtual Level are the two units whose
  ''' stored value is an absolute price rather than a distance.
  ''' </summary>
  Public Shared Function OffsetUnitToString(ByVal nUnit As enuOffsetUnit) As String
    Dim sExceptionInfo As String = String.Empty

    Try
      Select Case nUnit
        Case enuOffsetUnit.otOffsetUnitActual
          OffsetUnitToString = TL("Actual Value")
        Case enuOffsetUnit.otOffsetUnitATRs
          OffsetUnitToString = TL("ATRs")
        Case enuOffsetUnit.otOffsetUnitPercent
          OffsetUnitToString = TL("Percent")
        Case enuOffsetUnit.otOffsetUnitPoints
          OffsetUnitToString = TL("Points")
        Case enuOffsetUnit.otOffsetUnitVirtualLevel
          OffsetUnitToString = TL("Virtual Level")
        Case Else
          OffsetUnitToString = ""
      End Select
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
    End Try

  End Function

  ''' <summary>
  ''' Returns True when a submitted, unfilled, adjustable, non-trailing order already carries a
  ''' broker order number and token, has no replace marked as placed, and its newly computed price
  ''' differs from SubmittedPrice by at least one tick. Each guard exits with False before any price
  ''' is compared. Example with tick 0.01 and SubmittedPrice 10.00: a new limit of 10.004 rounds to
  ''' an offset of 0, so no replace. A new limit of 10.02 gives an offset of 0.02, so it replaces.
  ''' </summary>
  Public Shared Function ReplaceOrder(ByVal oTradePlanOrder As ITradePlanOrder, _
                                      ByVal tOrderDetails As TypePlaceOrderDetails, _
                                      ByVal dTickSize As Double, _
                                      ByVal dCurrentClose As Double) As Boolean
    Dim dOffset As Double
    Dim sExceptionInfo As String = String.Empty

    Try
      ' A replacement marked either by the order's flag or by its last event blocks a second
      ' replacement while either marker is set.
      If oTradePlanOrder.ReplacePlaced Then
        ReplaceOrder = False
        Exit Function
      End If

      If oTradePlanOrder.OrderEvent = enuOrderEvent.otReplacePlaced Then
        ReplaceOrder = False
        Exit Function
      End If

      ' Not applies only to OrderSubmitted, so this exits when the order was never submitted or is
      ' already filled.
      If Not oTradePlanOrder.OrderSubmitted Or oTradePlanOrder.OrderFilled Then
        ReplaceOrder = False
        Exit Function
      End If

      ' Both the broker order number and the token must be non-empty; OrElse keeps each Length
      ' read away from Nothing, while the outer Or still evaluates both halves.
      If (oTradePlanOrder.OrderNumber Is Nothing OrElse _
         oTradePlanOrder.OrderNumber.Length = 0) Or _
         (oTradePlanOrder.OrderToken Is Nothing OrElse _
         oTradePlanOrder.OrderToken.Length = 0) Then
        ReplaceOrder = False
        Exit Function
      End If

      If Not COrderUtils.IsAdjustable(oTradePlanOrder.OrderType) Then
        ReplaceOrder = False
        Exit Function
      End If

      ' otTrailingStop passes IsAdjustable but is still refused here.
      If COrderUtils.IsTrailingOrder(oTradePlanOrder.OrderType) Then
        ReplaceOrder = False
        Exit Function
      End If

      ' A tick size of zero or less falls back to 0.01, so the one-tick threshold below stays
      ' positive.
      If dTickSize <= 0 Then dTickSize = 0.01


      ' Stop-market orders compare the stop price and the limit types compare the limit price. The
      ' absolute difference is rounded to the tick, so a move of about half a tick or less rounds
      ' to 0 and does not trigger a replace.
      Select Case oTradePlanOrder.OrderType
        Case enuOrderType.otStopMarket
          dOffset = COrderUtils.RoundPrice(Math.Abs(oTradePlanOrder.SubmittedPrice - tOrderDetails.dStopPrice), dTickSize)
        Case enuOrderType.otLimitOrder
          dOffset = COrderUtils.RoundPrice(Math.Abs(oTradePlanOrder.SubmittedPrice - tOrderDetails.dLimitPrice), dTickSize)
        Case enuOrderType.otLimitOnOpen
          dOffset = COrderUtils.RoundPrice(Math.Abs(oTradePlanOrder.SubmittedPrice - tOrderDetails.dLimitPrice), dTickSize)
        Case enuOrderType.otStopLimit
          ' For a stop-limit order the stop price is checked first. The limit price is used only
          ' when the stop moved less than one tick, so a change in either price can trigger a
          ' replace.
          dOffset = COrderUtils.RoundPrice(Math.Abs(oTradePlanOrder.SubmittedPrice - tOrderDetails.dStopPrice), dTickSize)
          If dOffset < dTickSize Then
            dOffset = COrderUtils.RoundPrice(Math.Abs(oTradePlanOrder.SubmittedPrice - tOrderDetails.dLimitPrice), dTickSize)
          End If
      End Select

      ' CompareDoubles is used as a three-way comparison with a 0.00001 tolerance, so an offset of
      ' exactly one tick is enough to replace.
      ReplaceOrder = CompareDoubles(dOffset, dTickSize, 0.00001) >= 0
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
    End Try
  End Function

  ''' <summary>
  ''' Reverse of GetOrderLevels: takes an absolute price dLevel and stores it on the order as an
  ''' offset in the order's own unit and direction, choosing which offset field to write from the
  ''' order type. oCondition must also implement ITradePlanOrder, since it is cast to that interface
  ''' throughout. Nothing is written for market orders or for any type outside the families tested
  ''' below.
  ''' </summary>
  Public Shared Sub SetOrderLevel(ByVal oCondition As ITradeCondition, _
                                  ByVal oDP As CNSDPBase, _
                                  ByVal dInitialOrderLevel As Double, _
                                  ByVal dRecentOrderLevel As Double, _
                                  ByVal nRec As Integer, _
                                  ByVal dLevel As Double, _
                                  ByVal bRoundToTick As Boolean, _
                                  ByVal bStopPrice As Boolean)
    Dim sExceptionInfo As String = String.Empty

    Try
      Dim dOrderLevel As Double

      ' Exits without touching the order when there is no condition, no data provider or no bars.
      If oCondition Is Nothing Then Exit Sub
      If oDP Is Nothing Then Exit Sub
      If oDP.NumRec <= 0 Then Exit Sub

      ' A negative record index selects the latest bar. Prior-bar directions and ATR units later
      ' read nRec - 1, so they need nRec of at least 1.
      If nRec < 0 Then nRec = oDP.NumRec - 1

      ' Writes the default back onto the order, so the order changes as a side effect even when no
      ' offset is set afterwards.
      If CType(oCondition, ITradePlanOrder).ATRPeriods <= 0 Then CType(oCondition, ITradePlanOrder).ATRPeriods = COrderUtils.DefaultATRPeriods


      ' The basis for the AboveEntry and BelowEntry directions is either the initial or the most
      ' recent order level, as the condition chooses.
      If oCondition.UseInitialOrderLevel Then
        dOrderLevel = dInitialOrderLevel
      Else
        dOrderLevel = dRecentOrderLevel
      End If

      ' Select Case True takes the first matching branch, so the order of cases matters.
      ' otStopLimit is both a stop and a limit order, so it is caught first and bStopPrice chooses
      ' whether StopOffset or LimitOffset is set. Discretionary types are also limit orders, so
      ' testing them next keeps them on DiscOffset and leaves their LimitOffset untouched.
      Select Case True

        Case CType(oCondition, ITradePlanOrder).OrderType = enuOrderType.otStopLimit

          If bStopPrice Then
            CType(oCondition, ITradePlanOrder).StopOffset = COrderUtils.CalculateOffset(oDP, nRec, CType(oCondition, ITradePlanOrder).StopOffsetDirection, CType(oCondition, ITradePlanOrder).StopOffsetUnit, CType(oCondition, ITradePlanOrder).ATRPeriods, dOrderLevel, dLevel, oDP.TickSize, bRoundToTick)
          Else
            CType(oCondition, ITradePlanOrder).LimitOffset = COrderUtils.CalculateOffset(oDP, nRec, CType(oCondition, ITradePlanOrder).LimitOffsetDirection, CType(oCondition, ITradePlanOrder).LimitOffsetUnit, CType(oCondition, ITradePlanOrder).ATRPeriods, dOrderLevel, dLevel, oDP.TickSize, bRoundToTick)
          End If

        Case True = _
          IsDiscretionaryOrder(CType(oCondition, ITradePlanOrder).OrderType)

          CType(oCondition, ITradePlanOrder).DiscOffset = COrderUtils.CalculateOffset(oDP, nRec, CType(oCondition, ITradePlanOrder).DiscOffsetDirection, CType(oCondition, ITradePlanOrder).DiscOffsetUnit, CType(oCondition, ITradePlanOrder).ATRPeriods, dOrderLevel, dLevel, oDP.TickSize, bRoundToTick)

        Case True = IsLimitOrder(CType(oCondition, ITradePlanOrder).OrderType)

          CType(oCondition, ITradePlanOrder).LimitOffset = COrderUtils.CalculateOffset(oDP, nRec, CType(oCondition, ITradePlanOrder).LimitOffsetDirection, CType(oCondition, ITradePlanOrder).LimitOffsetUnit, CType(oCondition, ITradePlanOrder).ATRPeriods, dOrderLevel, dLevel, oDP.TickSize, bRoundToTick)

        ' Only otStopMarket and otStopTTO reach this case, since otStopLimit was taken by the
        ' first branch.
        Case True = IsStopOrder(CType(oCondition, ITradePlanOrder).OrderType)

          CType(oCondition, ITradePlanOrder).StopOffset = COrderUtils.CalculateOffset(oDP, nRec, CType(oCondition, ITradePlanOrder).StopOffsetDirection, CType(oCondition, ITradePlanOrder).StopOffsetUnit, CType(oCondition, ITradePlanOrder).ATRPeriods, dOrderLevel, dLevel, oDP.TickSize, bRoundToTick)

        ' Only otTrailingStop reaches this case; its offset goes to TrailOffset.
        Case True = IsTrailingOrder(CType(oCondition, ITradePlanOrder).OrderType)

          CType(oCondition, ITradePlanOrder).TrailOffset = COrderUtils.CalculateOffset(oDP, nRec, CType(oCondition, ITradePlanOrder).TrailOffsetDirection, CType(oCondition, ITradePlanOrder).TrailOffsetUnit, CType(oCondition, ITradePlanOrder).ATRPeriods, dOrderLevel, dLevel, oDP.TickSize, bRoundToTick)

      End Select
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
    End Try

  End Sub

  ''' <summary>
  ''' Converts an absolute price dLevel into an offset from a reference price, the basis, chosen by
  ''' nDirection. Above directions give level minus basis and Below directions give basis minus
  ''' level, measured in points, in percent of the basis or in ATRs. Example with AboveLast, close
  ''' 50.00 and level 51.00: Points gives 1.00, Percent gives 2, and ATRs with an ATR of 0.5 gives
  ''' 2.
  ''' </summary>
  Public Shared Function CalculateOffset(ByVal oDP As CNSDPBase, _
                                   ByVal nRec As Integer, _
                                   ByVal nDirection As enuOffsetDirection, _
                                   ByVal nUnit As enuOffsetUnit, _
                                   ByVal nATRPeriods As Integer, _
                                   ByVal dEntry As Double, _
                                   ByVal dLevel As Double, _
                                   ByVal dTickSize As Double, _
                                   ByVal bRoundToTick As Boolean) As Double

    Dim sExceptionInfo As String = String.Empty
    Dim dBasis As Double
    Dim dOffset As Double

    Try
      ' Prior-bar directions read record nRec - 1; an unlisted direction leaves the basis at 0.
      Select Case nDirection
        Case enuOffsetDirection.otAboveLast
          dBasis = oDP.Close(nRec)
        Case enuOffsetDirection.otAboveHigh
          dBasis = oDP.High(nRec)
        Case enuOffsetDirection.otBelowLast
          dBasis = oDP.Close(nRec)
        Case enuOffsetDirection.otBelowLow
          dBasis = oDP.Low(nRec)
        Case enuOffsetDirection.otAboveEntry
          dBasis = dEntry
        Case enuOffsetDirection.otBelowEntry
          dBasis = dEntry
        Case enuOffsetDirection.otAboveClosePriorBar
          dBasis = oDP.Close(nRec - 1)
        Case enuOffsetDirection.otBelowClosePriorBar
          dBasis = oDP.Close(nRec - 1)
        Case enuOffsetDirection.otAboveHighPriorBar
          dBasis = oDP.High(nRec - 1)
        Case enuOffsetDirection.otBelowLowPriorBar
          dBasis = oDP.Low(nRec - 1)
        Case enuOffsetDirection.otBelowOpen
          dBasis = oDP.Open(nRec)
        Case enuOffsetDirection.otAboveOpen
          dBasis = oDP.Open(nRec)
      End Select

      ' Basis and level are rounded separately, so a points offset is the difference of two
      ' tick-aligned prices.
      If bRoundToTick Then
        dBasis = RoundPrice(dBasis, dTickSize)
        dLevel = RoundPrice(dLevel, dTickSize)
      End If

      Select Case nUnit
        Case enuOffsetUnit.otOffsetUnitATRs
          ' The ATR comes from the bar before nRec. GetPriceFromOffset also reads ATREx at its
          ' record minus one, so converting a level to an offset and back uses the same ATR when
          ' both calls use the same record.
          dOffset = COrderUtils.CalculateATROffset(nDirection, oDP.ATREx(nRec - 1, nATRPeriods), dLevel, dBasis)
        Case enuOffsetUnit.otOffsetUnitPercent
          dOffset = COrderUtils.CalculatePercentOffset(nDirection, dLevel, dBasis)
        Case enuOffsetUnit.otOffsetUnitPoints
          dOffset = COrderUtils.CalculatePointsOffset(nDirection, dLevel, dBasis)

        'VirtualLevel or ActualLevel
        Case Else
          ' Any other unit stores the level unchanged; GetPriceFromOffset reads Actual and Virtual
          ' Level values back as the price itself.
          dOffset = dLevel
      End Select

      CalculateOffset = dOffset
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)
      ' The record index and direction are appended to the logged description.
      LogError(ex, Err.Number, Err.Description & vbCrLf & CStr(nRec) & vbCrLf & CStr(nDirection), ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
    End Try

  End Function

  ''' <summary>
  ''' Distance between level and basis in ATRs, signed so that a level on the side the direction
  ''' names gives a positive result. Above directions use level minus basis and Below directions use
  ''' basis minus level. Example: BelowLow with basis 40, level 39 and ATR 0.5 gives 2. The division
  ''' is done in Double, so an ATR of 0 yields an infinite or NaN result rather than an exception;
  ''' unlisted directions return 0.
  ''' </summary>
  Public Shared Function CalculateATROffset(ByVal nDirection As enuOffsetDirection, _
                                            ByVal dATR As Single, _
                                            ByVal dLevel As Double, _
                                            ByVal dBasis As Double) As Double

    Dim sExceptionInfo As String = String.Empty

    Try
      Select Case nDirection
        Case enuOffsetDirection.otAboveLast
          CalculateATROffset = (dLevel - dBasis) / dATR
        Case enuOffsetDirection.otAboveClosePriorBar
          CalculateATROffset = (dLevel - dBasis) / dATR
        Case enuOffsetDirection.otAboveHigh
          CalculateATROffset = (dLevel - dBasis) / dATR
        Case enuOffsetDirection.otAboveHighPriorBar
          CalculateATROffset = (dLevel - dBasis) / dATR
        Case enuOffsetDirection.otBelowLast
          CalculateATROffset = (dBasis - dLevel) / dATR
        Case enuOffsetDirection.otBelowClosePriorBar
          CalculateATROffset = (dBasis - dLevel) / dATR
        Case enuOffsetDirection.otBelowLow
          CalculateATROffset = (dBasis - dLevel) / dATR
        Case enuOffsetDirection.otBelowLowPriorBar
          CalculateATROffset = (dBasis - dLevel) / dATR
        Case enuOffsetDirection.otAboveEntry
          CalculateATROffset = (dLevel - dBasis) / dATR
        Case enuOffsetDirection.otBelowEntry
          CalculateATROffset = (dBasis - dLevel) / dATR
        Case enuOffsetDirection.otBelowOpen
          CalculateATROffset = (dBasis - dLevel) / dATR
        Case enuOffsetDirection.otAboveOpen
          CalculateATROffset = (dLevel - dBasis) / dATR
      End Select
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
    End Try
  End Function

  ''' <summary>
  ''' Same sign rule as CalculateATROffset, expressed as a percent of the basis. Example: BelowLow
  ''' with basis 40 and level 38 gives (40 - 38) / 40 * 100 = 5. A basis of 0 gives an infinite or
  ''' NaN result rather than an exception, and unlisted directions return 0.
  ''' </summary>
  Public Shared Function CalculatePercentOffset(ByVal nDirection As enuOffsetDirection, _
                                 ByVal dLevel As Double, _
                                 ByVal dBasis As Double) As Double
    Dim sExceptionInfo As String = String.Empty

    Try
      Select Case nDirection
        Case enuOffsetDirection.otAboveLast
          CalculatePercentOffset = (dLevel - dBasis) / dBasis * 100
        Case enuOffsetDirection.otAboveClosePriorBar
          CalculatePercentOffset = (dLevel - dBasis) / dBasis * 100
        Case enuOffsetDirection.otAboveHigh
          CalculatePercentOffset = (dLevel - dBasis) / dBasis * 100
        Case enuOffsetDirection.otAboveHighPriorBar
          CalculatePercentOffset = (dLevel - dBasis) / dBasis * 100
        Case enuOffsetDirection.otBelowLast
          CalculatePercentOffset = (dBasis - dLevel) / dBasis * 100
        Case enuOffsetDirection.otBelowClosePriorBar
          CalculatePercentOffset = (dBasis - dLevel) / dBasis * 100
        Case enuOffsetDirection.otBelowLow
          CalculatePercentOffset = (dBasis - dLevel) / dBasis * 100
        Case enuOffsetDirection.otBelowLowPriorBar
          CalculatePercentOffset = (dBasis - dLevel) / dBasis * 100
        Case enuOffsetDirection.otAboveEntry
          CalculatePercentOffset = (dLevel - dBasis) / dBasis * 100
        Case enuOffsetDirection.otBelowEntry
          CalculatePercentOffset = (dBasis - dLevel) / dBasis * 100
        Case enuOffsetDirection.otBelowOpen
          CalculatePercentOffset = (dBasis - dLevel) / dBasis * 100
        Case enuOffsetDirection.otAboveOpen
          CalculatePercentOffset = (dLevel - dBasis) / dBasis * 100
      End Select
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
    End Try

  End Function
  ''' <summary>
  ''' Same sign rule as the ATR and percent versions, as a plain price difference: AboveLast with
  ''' basis 50 and level 50.75 gives 0.75. Unlisted directions return 0.
  ''' </summary>
  Public Shared Function CalculatePointsOffset(ByVal nDirection As enuOffsetDirection, _
                                 ByVal dLevel As Double, _
                                 ByVal dBasis As Double) As Double
    Dim sExceptionInfo As String = String.Empty

    Try
      Select Case nDirection
        Case enuOffsetDirection.otAboveLast
          CalculatePointsOffset = dLevel - dBasis
        Case enuOffsetDirection.otAboveClosePriorBar
          CalculatePointsOffset = dLevel - dBasis
        Case enuOffsetDirection.otAboveHigh
          CalculatePointsOffset = dLevel - dBasis
        Case enuOffsetDirection.otAboveHighPriorBar
          CalculatePointsOffset = dLevel - dBasis
        Case enuOffsetDirection.otBelowLast
          CalculatePointsOffset = dBasis - dLevel
        Case enuOffsetDirection.otBelowClosePriorBar
          CalculatePointsOffset = dBasis - dLevel
        Case enuOffsetDirection.otBelowLow
          CalculatePointsOffset = dBasis - dLevel
        Case enuOffsetDirection.otBelowLowPriorBar
          CalculatePointsOffset = dBasis - dLevel
        Case enuOffsetDirection.otAboveEntry
          CalculatePointsOffset = dLevel - dBasis
        Case enuOffsetDirection.otBelowEntry
          CalculatePointsOffset = dBasis - dLevel
        Case enuOffsetDirection.otBelowOpen
          CalculatePointsOffset = dBasis - dLevel
        Case enuOffsetDirection.otAboveOpen
          CalculatePointsOffset = dLevel - dBasis
      End Select
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
    End Try

  End Function

  ''' <summary>
  ''' Reads the offsets stored on the order and writes absolute prices into tOrderDetails, which is
  ''' ByRef so the caller sees the updates. The family tests are independent Ifs rather than a
  ''' Select, so one order can receive several prices. A stop-limit order gets both a limit and a
  ''' stop price, and a discretionary order gets both a discretionary and a limit price. Fields for
  ''' families the order does not belong to keep whatever the caller put in them.
  ''' </summary>
  Public Shared Sub GetOrderLevels(ByVal oCondition As ITradeCondition, _
                                   ByVal oDP As CNSDPBase, _
                                   ByVal nCalcRec As Integer, _
                                   ByVal dInitialOrderLevel As Double, _
                                   ByVal dRecentOrderLevel As Double, _
                                   ByVal dCurrentClose As Double, _
                                   ByRef tOrderDetails As TypePlaceOrderDetails)
    Dim sExceptionInfo As String = String.Empty

    Try
      Dim dOrderLevel As Double
      Dim dPrice As Double


      ' Exits unless there are bars and nCalcRec is at least 2; GetPriceFromOffset also reads
      ' record nCalcRec - 1 for prior-bar directions, percent and ATR units.
      If oDP Is Nothing Then Exit Sub
      If oDP.NumRec <= 0 Then Exit Sub
      If nCalcRec <= 1 Then Exit Sub

      If CType(oCondition, ITradePlanOrder).ATRPeriods <= 0 Then CType(oCondition, ITradePlanOrder).ATRPeriods = COrderUtils.DefaultATRPeriods

      ' Same choice of entry basis as SetOrderLevel, so an offset stored from one basis is read
      ' back from the basis the same flag selects.
      If oCondition.UseInitialOrderLevel Then
        dOrderLevel = dInitialOrderLevel
      Else
        dOrderLevel = dRecentOrderLevel
      End If

      With CType(oCondition, ITradePlanOrder)
        'Discretionary Order
        If COrderUtils.IsDiscretionaryOrder(.OrderType) Then
          tOrderDetails.dDiscPrice = COrderUtils.GetPriceFromOffset(oDP, nCalcRec, .ATRPeriods, .DiscOffset, .DiscOffsetDirection, .DiscOffsetUnit, dOrderLevel, True)
        End If
        'Limit Order 
        If COrderUtils.IsLimitOrder(.OrderType) Then
          tOrderDetails.dLimitPrice = COrderUtils.GetPriceFromOffset(oDP, nCalcRec, .ATRPeriods, .LimitOffset, .LimitOffsetDirection, .LimitOffsetUnit, dOrderLevel, True)
        End If
        'Stop Order Condition
        If COrderUtils.IsStopOrder(.OrderType) Then

          tOrderDetails.dStopPrice = COrderUtils.GetPriceFromOffset(oDP, nCalcRec, .ATRPeriods, .StopOffset, .StopOffsetDirection, .StopOffsetUnit, dOrderLevel, True)
        End If
        'Market Order
        If COrderUtils.IsMarketOrder(.OrderType) And .StopOffset > 0 Then
          tOrderDetails.dStopPrice = COrderUtils.RoundPrice(.StopOffset, oDP.TickSize)
        End If
        'Trailing Order
        If COrderUtils.IsTrailingOrder(.OrderType) Then
          ' The trailing amount is the distance between the current close and the price the offset
          ' points to, rounded to the tick. A close of 20.00 and a computed price of 19.50 give a
          ' trail offset of 0.50; Math.Abs drops the sign of the distance.
          dPrice = COrderUtils.GetPriceFromOffset(oDP, nCalcRec, .ATRPeriods, .TrailOffset, .TrailOffsetDirection, .TrailOffsetUnit, dOrderLevel, True)
          tOrderDetails.dTrailOffset = COrderUtils.RoundPrice(Math.Abs(oDP.Close(nCalcRec) - dPrice), oDP.TickSize)
        End If
      End With
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
    End Try

  End Sub

  ''' <summary>
  ''' Inverse of CalculateOffset: turns an offset into an absolute price from the basis that
  ''' nDirection names. ATR offsets are multiplied by the ATR of the prior bar, percent offsets are
  ''' a percent of the prior bar's close whatever the direction, and points are used as they are.
  ''' Example: 2 ATRs with an ATR of 0.5 and AboveLast with close 50.00 give 51.00. 2 percent of a
  ''' prior close of 50, with BelowLow and a low of 49.00, gives 48.00.
  ''' </summary>
  Public Shared Function GetPriceFromOffset(ByVal oDP As CNSDPBase, _
                                            ByVal nCalcRec As Integer, _
                                            ByVal nATRPeriods As Integer, _
                                            ByVal dOffset As Double, _
                                            ByVal nDirection As enuOffsetDirection, _
                                            ByVal nUnit As enuOffsetUnit, _
                                            ByVal dEntry As Double, _
                                            ByVal bRound As Boolean) As Double

    Dim dPrice As Double
    ' The computed move is held as a Single, so ATR, percent and points amounts are narrowed to
    ' single precision before they are added to the Double bar price.
    Dim sOffset As Single
    Dim sExceptionInfo As String = String.Empty

    Try
      ' Local substitute only; unlike GetOrderLevels, this does not write the default back to the
      ' order.
      If nATRPeriods <= 0 Then nATRPeriods = COrderUtils.DefaultATRPeriods

      Select Case nUnit
        Case enuOffsetUnit.otOffsetUnitATRs
          sOffset = dOffset * oDP.ATREx(nCalcRec - 1, nATRPeriods)
        Case enuOffsetUnit.otOffsetUnitPercent
          sOffset = dOffset / 100 * oDP.Close(nCalcRec - 1)
        Case enuOffsetUnit.otOffsetUnitPoints
          sOffset = dOffset
        Case Else
          ' For Actual and Virtual Level units the offset is the price itself, and the direction
          ' step below is skipped.
          dPrice = dOffset
      End Select

      ' Only the distance units reach the direction step; an unlisted direction leaves dPrice at
      ' 0.
      If nUnit <> enuOffsetUnit.otOffsetUnitVirtualLevel And nUnit <> enuOffsetUnit.otOffsetUnitActual Then
        Select Case nDirection

          Case enuOffsetDirection.otAboveLast
            dPrice = oDP.Close(nCalcRec) + sOffset
          Case enuOffsetDirection.otAboveHigh
            dPrice = oDP.High(nCalcRec) + sOffset
          Case enuOffsetDirection.otBelowLast
            dPrice = oDP.Close(nCalcRec) - sOffset
          Case enuOffsetDirection.otBelowLow
            dPrice = oDP.Low(nCalcRec) - sOffset
          Case enuOffsetDirection.otAboveEntry
            dPrice = dEntry + sOffset
          Case enuOffsetDirection.otBelowEntry
            dPrice = dEntry - sOffset
          Case enuOffsetDirection.otAboveClosePriorBar
            dPrice = oDP.Close(nCalcRec - 1) + sOffset
          Case enuOffsetDirection.otAboveHighPriorBar
            dPrice = oDP.High(nCalcRec - 1) + sOffset
          Case enuOffsetDirection.otBelowClosePriorBar
            dPrice = oDP.Close(nCalcRec - 1) - sOffset
          Case enuOffsetDirection.otBelowLowPriorBar
            dPrice = oDP.Low(nCalcRec - 1) - sOffset
          Case enuOffsetDirection.otBelowOpen
            dPrice = oDP.Open(nCalcRec) - sOffset
          Case enuOffsetDirection.otAboveOpen
            dPrice = oDP.Open(nCalcRec) + sOffset
        End Select
      End If

      ' GetOrderLevels always passes True, so the prices it writes are tick-aligned.
      If bRound Then
        GetPriceFromOffset = RoundPrice(dPrice, oDP.TickSize)
      Else
        GetPriceFromOffset = dPrice
      End If
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
    End Try

  End Function

  ''' <summary>
  ''' Snaps a price to the nearest multiple of the tick. CInt rounds exact halves to the even
  ''' integer: 10.037 with tick 0.05 gives 200.74, then 201, then 10.05, while 0.125 with tick 0.25
  ''' gives 0.5, which rounds to 0. A tick of 0 or less returns the level unchanged. A ratio outside
  ''' the Integer range makes CInt throw an OverflowException.
  ''' </summary>
  Public Shared Function RoundPrice(ByVal dLevel As Double, ByVal dTickSize As Double) As Double
    Dim sExceptionInfo As String = String.Empty

    Try
      If dTickSize <= 0 Then
        RoundPrice = dLevel
      Else
        RoundPrice = CInt(dLevel / dTickSize) * dTickSize
      End If
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
    End Try

  End Function

  ''' <summary>
  ''' Wraps the data provider's date lookup. When the lookup returns a negative index and the
  ''' requested date is after the fixed cutoff tested below and on or before the first bar's date,
  ''' the result becomes record 0, so such early dates resolve to the first bar. Any other failed
  ''' lookup keeps the negative value.
  ''' </summary>
  Public Shared Function FindRecordByDate(ByVal oDP As CNSDPBase, _
                                          ByVal dDate As Date) As Integer
    Dim sExceptionInfo As String = String.Empty

    Try
      Dim nRec As Integer

      nRec = oDP.FindRecordByDate(dDate)

      If nRec < 0 And dDate > #1/1/1970# And oDP.Date(0) >= dDate Then
        nRec = 0
      End If

      FindRecordByDate = nRec
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)
      ' The requested date is appended to the logged description.
      LogError(ex, Err.Number, Err.Description & vbCrLf & CStr(dDate), ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
    End Try

  End Function

  ''' <summary>
  ''' Builds a paper-based order support description with one route, DefaultRoute, and two times in
  ''' force, GTC and Day. Six order types are registered, and each receives the same arrays of all
  ''' four actions, the single route and both TIFs.
  ''' </summary>
  Public Shared Function GetBaseOrderSupport() As IOrderSupport
    Dim sExceptionInfo As String = String.Empty

    Try
      ' VB array declarations give the upper index, so asActions(3) holds four entries,
      ' anOrderTypes(5) six, asStrategyRoutes(0) one and anTIFs(1) two.
      Dim asActions(3) As enuOrderAction
      Dim anOrderTypes(5) As enuOrderType
      Dim asStrategyRoutes(0) As String
      Dim anTIFs(1) As enuTimeInForce
      Dim i As enuOrderType

      asActions(0) = enuOrderAction.otBuyOrderAction
      asActions(1) = enuOrderAction.otSellOrderAction
      asActions(2) = enuOrderAction.otShortOrderAction
      asActions(3) = enuOrderAction.otBuyToCoverOrderAction

      anOrderTypes(0) = enuOrderType.otLimitOrder
      anOrderTypes(1) = enuOrderType.otMarketOrder
      anOrderTypes(2) = enuOrderType.otMarketOnOpen
      anOrderTypes(3) = enuOrderType.otMarketOnClose
      anOrderTypes(4) = enuOrderType.otStopLimit
      anOrderTypes(5) = enuOrderType.otStopMarket

      asStrategyRoutes(0) = COrderUtils.DefaultRoute

      anTIFs(0) = enuTimeInForce.otTIFGoodTillCancel
      anTIFs(1) = enuTimeInForce.otTIFDay

      Dim oOrderSupport As IOrderSupport
      oOrderSupport = New COrderSupport
      oOrderSupport.PaperBased = True
      oOrderSupport.DefaultRoute = COrderUtils.DefaultRoute
      ' The same action, route and TIF arrays and the same final False go to AddOrderTypeSupport
      ' for every order type.
      For Each i In anOrderTypes
        oOrderSupport.AddOrderTypeSupport(i, asActions, asStrategyRoutes, anTIFs, False)
      Next

      GetBaseOrderSupport = oOrderSupport
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
    End Try

  End Function

  ''' <summary>
  ''' Simulated fill price for one bar from its open, high, low and close. Only plain market, market
  ''' on open, market on close, stop market, limit and limit on open orders are priced; any other
  ''' type returns 0. In several cases the open replaces the stop or limit price when the open is
  ''' already beyond it.
  ''' </summary>
  Public Shared Function GetFillPrice(ByVal nOrderType As enuOrderType, _
                                      ByVal nOrderAction As enuOrderAction, _
                                      ByVal bProfitStop As Boolean, _
                                      ByVal dStopPrice As Double, _
                                      ByVal dLimitPrice As Double, _
                                      ByVal fCloseableQuantity As Single, _
                                      ByVal dOpenPrice As Double, _
                                      ByVal dHighPrice As Double, _
                                      ByVal dLowPrice As Double, _
                                      ByVal dClosePrice As Double, _
                                      ByVal bStrategy As Boolean) As Double
    Dim sExceptionInfo As String = String.Empty
    Dim bOpeningPosition As Boolean
    Dim dPrice As Double

    Try
      Select Case nOrderType
        Case enuOrderType.otMarketOrder
          ' A stop price of 0 marks an untriggered market order; strategy fills take the bar's
          ' open and others take the close.
          If dStopPrice = 0 Then
            'instantaneous fill at Close
            If bStrategy Then
              dPrice = dOpenPrice
            Else
              dPrice = dClosePrice
            End If
          Else
            If fCloseableQuantity = 0 Then
              'Position is flat - check date/time triggers etc have been satisfied
              ' and fill on open - or next available price
              dPrice = dStopPrice
              ' The fill starts at the stop and moves to the open when the open has already passed
              ' it. A sell or short with stop 25.00 and open 24.80 fills at 24.80, and a buy with
              ' stop 25.00 and open 25.30 fills at 25.30.
              If nOrderAction = enuOrderAction.otSellOrderAction Or nOrderAction = enuOrderAction.otShortOrderAction Then
                If CompareDoubles(dOpenPrice, dPrice, 0.00001) <= 0 Then
                  dPrice = dOpenPrice
                End If
              Else
                If CompareDoubles(dOpenPrice, dPrice, 0.00001) >= 0 Then
                  dPrice = dOpenPrice
                End If
              End If
            Else
              ' A positive closeable quantity sets bOpeningPosition and a negative one clears it.
              bOpeningPosition = fCloseableQuantity > 0
              'fill on Open
              If Not bProfitStop Then
                ' Without a profit stop, the stop price is used when the bar opens at or below the
                ' stop and trades up to it with bOpeningPosition False, or opens at or above the
                ' stop and trades down to it with bOpeningPosition True; otherwise the open is
                ' used. Example: quantity 100, stop 19.00, open 20.00 and low 18.50 fill at 19.00,
                ' while an open of 18.70 fills at 18.70.
                If (CompareDoubles(dOpenPrice, dStopPrice, 0.00001) <= 0) And (CompareDoubles(dHighPrice, dStopPrice, 0.00001) >= 0) And (Not bOpeningPosition) Then
                  dPrice = dStopPrice
                ElseIf ((CompareDoubles(dOpenPrice, dStopPrice, 0.00001) >= 0) And (CompareDoubles(dLowPrice, dStopPrice, 0.00001) <= 0) And (bOpeningPosition)) Then
                  dPrice = dStopPrice
                Else
                  dPrice = dOpenPrice
                End If
              Else
                ' A profit stop swaps which sign of quantity goes with the upward and downward
                ' tests.
                If ((CompareDoubles(dOpenPrice, dStopPrice, 0.00001) <= 0) And (CompareDoubles(dHighPrice, dStopPrice, 0.00001) >= 0) And (bOpeningPosition)) Then
                  dPrice = dStopPrice
                ElseIf ((CompareDoubles(dOpenPrice, dStopPrice, 0.00001) >= 0) And (CompareDoubles(dLowPrice, dStopPrice, 0.00001) <= 0) And (Not bOpeningPosition)) Then
                  dPrice = dStopPrice
                Else
                  dPrice = dOpenPrice
                End If
              End If

            End If

          End If
        Case enuOrderType.otMarketOnOpen
          dPrice = dOpenPrice
        Case enuOrderType.otMarketOnClose
          dPrice = dClosePrice
        ' Same gap rule as the flat market case: sells and shorts fill at the open when it is at
        ' or below the stop, and buys fill at the open when it is at or above the stop.
        Case enuOrderType.otStopMarket
          dPrice = dStopPrice
          If nOrderAction = enuOrderAction.otSellOrderAction Or nOrderAction = enuOrderAction.otShortOrderAction Then
            '1. in the case of a long position:
            If CompareDoubles(dOpenPrice, dPrice, 0.00001) <= 0 Then
              dPrice = dOpenPrice
            End If
          Else
            If CompareDoubles(dOpenPrice, dPrice, 0.00001) >= 0 Then
              dPrice = dOpenPrice
            End If
          End If
        Case enuOrderType.otLimitOrder
          ' Without a stop price, a buy fills at the open when the open is at or below the limit,
          ' and a sell or short fills at the open when the open is at or above it; otherwise the
          ' limit price is used. Example: a buy limit of 30.00 fills at 29.50 when the open is
          ' 29.50 and at 30.00 when the open is 30.50.
          If dStopPrice <= 0 Then
            If (nOrderAction = enuOrderAction.otBuyOrderAction Or nOrderAction = enuOrderAction.otBuyToCoverOrderAction) And (CompareDoubles(dOpenPrice, dLimitPrice, 0.00001) <= 0) Then
              dPrice = dOpenPrice
            ElseIf (nOrderAction = enuOrderAction.otShortOrderAction Or nOrderAction = enuOrderAction.otSellOrderAction) And (CompareDoubles(dOpenPrice, dLimitPrice, 0.00001) >= 0) Then
              dPrice = dOpenPrice
            Else
              dPrice = dLimitPrice
            End If
          Else
            ' With a stop price, a buy fills at the stop only when the limit is at or above it,
            ' and a sell or short only when the limit is at or below it; otherwise dPrice stays 0.
            If (nOrderAction = enuOrderAction.otBuyOrderAction Or nOrderAction = enuOrderAction.otBuyToCoverOrderAction) Then
              If CompareDoubles(dLimitPrice, dStopPrice, 0.00001) >= 0 Then
                dPrice = dStopPrice
              End If
            Else
              If CompareDoubles(dLimitPrice, dStopPrice, 0.00001) <= 0 Then
                dPrice = dStopPrice
              End If
            End If
          End If
        Case enuOrderType.otLimitOnOpen
          ' Same rules as the plain limit order, except that the no-stop test uses CompareDoubles,
          ' so a stop within 0.00001 of zero counts as no stop.
          If CompareDoubles(dStopPrice, 0, 0.00001) <= 0 Then
            If (nOrderAction = enuOrderAction.otBuyOrderAction Or nOrderAction = enuOrderAction.otBuyToCoverOrderAction) And (CompareDoubles(dOpenPrice, dLimitPrice, 0.00001) <= 0) Then
              dPrice = dOpenPrice
            ElseIf (nOrderAction = enuOrderAction.otShortOrderAction Or nOrderAction = enuOrderAction.otSellOrderAction) And (CompareDoubles(dOpenPrice, dLimitPrice, 0.00001) >= 0) Then
              dPrice = dOpenPrice
            Else
              dPrice = dLimitPrice
            End If
          Else
            If (nOrderAction = enuOrderAction.otBuyOrderAction Or nOrderAction = enuOrderAction.otBuyToCoverOrderAction) Then
              If CompareDoubles(dLimitPrice, dStopPrice, 0.00001) >= 0 Then
                dPrice = dStopPrice
              End If
            Else
              If CompareDoubles(dLimitPrice, dStopPrice, 0.00001) <= 0 Then
                dPrice = dStopPrice
              End If
            End If
          End If
      End Select

      ' Any path above that assigned no price returns 0.
      GetFillPrice = dPrice
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
    End Try

  End Function

  ''' <summary>
  ''' Evaluates the straight line through two dated prices at dCalcDate, with dates converted to bar
  ''' offsets of the data's own periodicity and compression. Example: offsets 100 and 110 with
  ''' prices 10 and 12 give a slope of 0.2, and at offset 115 the level is 0.2 * 15 + 10 = 13. A
  ''' calc date outside the two points extrapolates. On success it returns True with the result in
  ''' fFulcrumLevel; each failed precondition returns False before fFulcrumLevel is assigned.
  ''' </summary>
  Public Shared Function CalculateFulcrumLevel(ByVal oDP As CNSDPBase, _
                                    ByVal dDate1 As Date, _
                                    ByVal dDate2 As Date, _
                                    ByVal fPrice1 As Single, _
                                    ByVal fPrice2 As Single, _
                                    ByVal dCalcDate As Date, _
                                    ByRef fFulcrumLevel As Single) As Boolean

    Dim sExceptionInfo As String = String.Empty

    Try
      Dim oTradePeriodPC As INSTradePeriodPC
      Dim lTBO1 As Long
      Dim lTBO2 As Long
      Dim lCalcTBO As Long
      Dim fM As Single

      If oDP Is Nothing OrElse oDP.NumRec <= 0 Then
        CalculateFulcrumLevel = False
        Exit Function
      End If

      If oDP.Periodicity = enuPeriodicity.None Then
        CalculateFulcrumLevel = False
        Exit Function
      End If

      ' The trade period object for the provider's own periodicity and compression converts each
      ' of the three dates to a bar offset.
      oTradePeriodPC = oDP.TradePeriod(oDP.Periodicity, oDP.Compression)

      If oTradePeriodPC Is Nothing Then
        CalculateFulcrumLevel = False
        Exit Function
      End If

      lTBO1 = oTradePeriodPC.ConvertDateToTBO(dDate1)
      lTBO2 = oTradePeriodPC.ConvertDateToTBO(dDate2)
      lCalcTBO = oTradePeriodPC.ConvertDateToTBO(dCalcDate)

      ' Equal offsets would mean dividing by zero, and any converted offset of 0 or less makes the
      ' function return False.
      If lTBO2 - lTBO1 = 0 Or lTBO1 <= 0 Or lTBO2 <= 0 Or lCalcTBO <= 0 Then
        CalculateFulcrumLevel = False
        Exit Function
      End If

      ' Slope in price per bar offset, computed in Single precision; the guard above ensures the
      ' divisor is not zero.
      fM = (fPrice2 - fPrice1) / (lTBO2 - lTBO1)
      fFulcrumLevel = fM * (lCalcTBO - lTBO1) + fPrice1

      CalculateFulcrumLevel = True
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
    End Try

  End Function

End Class
