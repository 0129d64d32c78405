' Holds the full state of one trading order in private fields and exposes it through the IOrder
' interface. Values arrive in one of two ways. The property setters take them one at a time,
' turning Nothing strings into empty strings and passing most dates through CDBUtils.CleanDate.
' CopyProperties takes them in bulk, writing the fields directly without that handling. Clone
' builds a new COrder from this one through the setters, and CompareTo orders two orders field by
' field, stopping at the first difference.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports AlbeTix

''' <summary>
''' Inheriting MarshalByRefObject means that, under .NET remoting, callers in another application
''' domain get a proxy, so their property reads and writes reach this one instance rather than a
''' copy of it.
''' </summary>
Public Class COrder
    Inherits MarshalByRefObject
    Implements IOrder

    ''' <summary>
    ''' Unlike the other string fields, this one has no initialiser and its setter stores Nothing as
    ''' given, so it can be Nothing both on a new instance and after Nothing is assigned.
    ''' </summary>
    Private msAccountName As String
    ''' <summary>
    ''' String fields start as empty strings and their setters never store Nothing. The instance
    ''' CompareTo calls in CompareTo rely on that when the argument is a COrder filled through its
    ''' setters.
    ''' </summary>
    Private msSymbol As String = ""
    Private msCountry As String = ""
    Private msExchange As String = ""
    Private mnSymbolType As enuSymbolType
    Private mdPriceFactor As Double
    Private mdMargin As Double
    Private mnPeriodicity As enuPeriodicity
    Private mnCompression As Short
    Private mbAcknowledged As Boolean
    ''' <summary>
    ''' Date fields hold Date.MinValue until a value is assigned.
    ''' </summary>
    Private mdBarExecutedDate As Date
    Private mdBarSubmittedDate As Date
    Private mdOrderDate As Date
    Private mdOrderAtTime As Date
    Private mdExecutionDate As Date
    Private mdExecutionPrice As Double
    Private msOrderNumber As String = ""
    Private msToken As String = ""
    Private msMessage As String = ""
    ''' <summary>
    ''' Enum fields start at the enum's zero value until set, whether or not a declared member has
    ''' that value.
    ''' </summary>
    Private mnOrderEvent As IOrder.enuOrderEvent
    Private mnOrderAction As IOrder.enuOrderAction
    Private mnOrderType As IOrder.enuOrderType
    Private msRoute As String = ""
    Private msOrigTraderID As String = ""
    Private mdLastPrice As Double
    Private mdCommission As Double
    Private mdDiscPrice As Double
    Private mdTrailOffset As Double
    ''' <summary>
    ''' Quantities are Single, which holds about seven significant digits. For example, 16777217 is
    ''' stored as 16777216, and a fraction such as 0.1 is held only approximately.
    ''' </summary>
    Private mfQuantity As Single
    Private mfQuantityFilled As Single
    ''' <summary>
    ''' Nothing in this class keeps QuantityRemaining equal to Quantity minus QuantityFilled; each
    ''' quantity field is set on its own.
    ''' </summary>
    Private mfQuantityRemaining As Single
    Private mfQuantityInPosition As Single
    Private msRemoteID As String = ""
    Private mbReplaceable As Boolean
    Private mdLimitPrice As Double
    Private mdStopPrice As Double
    Private mbStopLossType As Boolean
    Private mnTimeInForce As IOrder.enuTimeInForce
    Private msTraderID As String = ""
    Private mbSubmitted As Boolean
    Private mnVolumeType As IOrder.enuVolumeType
    ''' <summary>
    ''' Read and written only by TimeLimit and starts at 0.
    ''' </summary>
    Private mnTimeLimit As Integer

    ''' <summary>
    ''' Returning Nothing from InitializeLifetimeService gives a remoting object an infinite lease,
    ''' so the runtime does not disconnect it when the default lease time runs out.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Dim sError As String = String.Empty

        Try


            Return Nothing



        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            ' This catch runs only when FilterNativeException returns True, and the text left in
            ' sError is appended to the logged stack trace; any other exception propagates to the
            ' caller. After logging, the function ends without a Return and so also yields
            ' Nothing.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.CrLf + ControlChars.CrLf + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.CrLf + sError, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the first non-zero comparison in a fixed order of fields, from AccountName through
    ''' VolumeType. Each step calls CompareTo on the argument's value and passes this instance's
    ''' field, so a positive result means the argument's value is the greater one. For example, if
    ''' AccountName matches and the argument has Acknowledged True while this order has False,
    ''' True.CompareTo(False) gives 1, and that is returned at once.
    ''' </summary>
    Public Function CompareTo(ByVal oObject As Object) As Integer Implements IComparable.CompareTo
        Dim sError As String = String.Empty

        Try


            ' Nothing, and any object that does not implement IOrder, both return -1 without
            ' reaching the field checks.
            If oObject Is Nothing Then Return -1
            If Not TypeOf oObject Is IOrder Then Return -1

            Dim oBaseOrder As IOrder
            oBaseOrder = CType(oObject, IOrder)
            Dim nResult As Integer


            ' String.CompareTo uses the current culture, so text fields order by culture rules,
            ' not by character codes. String.Compare accepts Nothing for AccountName, and Nothing
            ' orders before any text.
            nResult = String.Compare(oBaseOrder.AccountName, msAccountName)
            If nResult <> 0 Then Return nResult

            ' Boolean comparison treats False as less than True.
            nResult = oBaseOrder.Acknowledged.CompareTo(mbAcknowledged)
            If nResult <> 0 Then Return nResult


            ' Date comparison works on ticks, so two dates one tick apart are not equal and end
            ' the chain here.
            nResult = oBaseOrder.BarExecutedDate.CompareTo(mdBarExecutedDate)
            If nResult <> 0 Then Return nResult

            nResult = oBaseOrder.BarSubmittedDate.CompareTo(mdBarSubmittedDate)
            If nResult <> 0 Then Return nResult

            ' Double.CompareTo treats NaN as equal to NaN and less than every number, so a NaN
            ' value still gives a consistent result instead of throwing.
            nResult = oBaseOrder.Commission.CompareTo(mdCommission)
            If nResult <> 0 Then Return nResult

            nResult = oBaseOrder.Compression.CompareTo(mnCompression)
            If nResult <> 0 Then Return nResult


            ' These instance calls need the argument's string to be non-Nothing. A COrder filled
            ' through its setters meets that, because the setters store an empty string in place
            ' of Nothing.
            nResult = oBaseOrder.Country.CompareTo(msCountry)
            If nResult <> 0 Then Return nResult


            nResult = oBaseOrder.DiscPrice.CompareTo(mdDiscPrice)
            If nResult <> 0 Then Return nResult

            nResult = oBaseOrder.Exchange.CompareTo(msExchange)
            If nResult <> 0 Then Return nResult

            nResult = oBaseOrder.ExecutionDate.CompareTo(mdExecutionDate)
            If nResult <> 0 Then Return nResult

            nResult = oBaseOrder.ExecutionPrice.CompareTo(mdExecutionPrice)
            If nResult <> 0 Then Return nResult

            nResult = oBaseOrder.Margin.CompareTo(mdMargin)
            If nResult <> 0 Then Return nResult

            nResult = oBaseOrder.Message.CompareTo(msMessage)
            If nResult <> 0 Then Return nResult

            ' Enum values compare by their underlying numbers, so the order follows the declared
            ' values of IOrder.enuOrderAction, not their names.
            nResult = oBaseOrder.OrderAction.CompareTo(mnOrderAction)
            If nResult <> 0 Then Return nResult


            nResult = oBaseOrder.OrderAtTime.CompareTo(mdOrderAtTime)
            If nResult <> 0 Then Return nResult


            nResult = oBaseOrder.OrderDate.CompareTo(mdOrderDate)
            If nResult <> 0 Then Return nResult


            nResult = oBaseOrder.OrderEvent.CompareTo(mnOrderEvent)
            If nResult <> 0 Then Return nResult

            nResult = oBaseOrder.OrderNumber.CompareTo(msOrderNumber)
            If nResult <> 0 Then Return nResult

            nResult = oBaseOrder.OrderType.CompareTo(mnOrderType)
            If nResult <> 0 Then Return nResult

            nResult = oBaseOrder.OrigTraderID.CompareTo(msOrigTraderID)
            If nResult <> 0 Then Return nResult


            nResult = oBaseOrder.Periodicity.CompareTo(mnPeriodicity)
            If nResult <> 0 Then Return nResult


            nResult = oBaseOrder.LastPrice.CompareTo(mdLastPrice)
            If nResult <> 0 Then Return nResult

            nResult = oBaseOrder.PriceFactor.CompareTo(mdPriceFactor)
            If nResult <> 0 Then Return nResult

            ' Single comparison is exact, so two quantities that print the same can still differ
            ' in their lowest bits and stop the chain here.
            nResult = oBaseOrder.Quantity.CompareTo(mfQuantity)
            If nResult <> 0 Then Return nResult

            nResult = oBaseOrder.QuantityFilled.CompareTo(mfQuantityFilled)
            If nResult <> 0 Then Return nResult

            nResult = oBaseOrder.QuantityRemaining.CompareTo(mfQuantityRemaining)
            If nResult <> 0 Then Return nResult

            nResult = oBaseOrder.QuantityInPosition.CompareTo(mfQuantityInPosition)
            If nResult <> 0 Then Return nResult

            nResult = oBaseOrder.RemoteID.CompareTo(msRemoteID)
            If nResult <> 0 Then Return nResult

            nResult = oBaseOrder.Replaceable.CompareTo(mbReplaceable)
            If nResult <> 0 Then Return nResult

            nResult = oBaseOrder.Route.CompareTo(msRoute)
            If nResult <> 0 Then Return nResult


            nResult = oBaseOrder.LimitPrice.CompareTo(mdLimitPrice)
            If nResult <> 0 Then Return nResult

            nResult = oBaseOrder.StopPrice.CompareTo(mdStopPrice)
            If nResult <> 0 Then Return nResult

            nResult = oBaseOrder.Symbol.CompareTo(msSymbol)
            If nResult <> 0 Then Return nResult

            nResult = oBaseOrder.SymbolType.CompareTo(mnSymbolType)
            If nResult <> 0 Then Return nResult

            nResult = oBaseOrder.TimeInForce.CompareTo(mnTimeInForce)
            If nResult <> 0 Then Return nResult

            nResult = oBaseOrder.Token.CompareTo(msToken)
            If nResult <> 0 Then Return nResult


            nResult = oBaseOrder.TraderID.CompareTo(msTraderID)
            If nResult <> 0 Then Return nResult


            nResult = oBaseOrder.TrailOffset.CompareTo(mdTrailOffset)
            If nResult <> 0 Then Return nResult

            nResult = oBaseOrder.Submitted.CompareTo(mbSubmitted)
            If nResult <> 0 Then Return nResult

            ' StopLossType is not among the compared fields, so two orders that differ only in
            ' StopLossType compare as 0.
            nResult = oBaseOrder.VolumeType.CompareTo(mnVolumeType)

            ' The VolumeType result is returned as it is, so 0 here means every compared field
            ' matched.
            Return nResult


        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            ' When a filtered exception is logged, the function runs off its end and returns the
            ' Integer default 0, which reports the two orders as equal.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.CrLf + ControlChars.CrLf + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.CrLf + sError, False)
        End Try
    End Function

    ''' <summary>
    ''' Private, so callers reach it only through an IOrder reference. It copies through the
    ''' property setters, not the fields, so the copy gets the setters' handling: Nothing strings
    ''' become empty strings (AccountName excepted), and the four cleaned dates pass through
    ''' CDBUtils.CleanDate again. The result is a separate COrder, and changes to it do not reach
    ''' this order.
    ''' </summary>
    Private Function Clone() As IOrder Implements IOrder.Clone
        Dim oOrder As New COrder

        oOrder.AccountName = msAccountName
        oOrder.Symbol = msSymbol
        oOrder.Country = msCountry
        oOrder.Exchange = msExchange
        oOrder.SymbolType = mnSymbolType
        oOrder.PriceFactor = mdPriceFactor
        oOrder.Margin = mdMargin
        oOrder.Periodicity = mnPeriodicity
        oOrder.Compression = mnCompression
        oOrder.Acknowledged = mbAcknowledged
        oOrder.BarExecutedDate = mdBarExecutedDate
        oOrder.BarSubmittedDate = mdBarSubmittedDate
        oOrder.OrderDate = mdOrderDate
        oOrder.OrderAtTime = mdOrderAtTime
        oOrder.ExecutionDate = mdExecutionDate
        oOrder.ExecutionPrice = mdExecutionPrice
        oOrder.OrderNumber = msOrderNumber
        oOrder.Token = msToken
        oOrder.Message = msMessage
        oOrder.OrderEvent = mnOrderEvent
        oOrder.OrderAction = mnOrderAction
        oOrder.OrderType = mnOrderType
        oOrder.Route = msRoute
        oOrder.OrigTraderID = msOrigTraderID
        oOrder.LastPrice = mdLastPrice
        oOrder.Commission = mdCommission
        oOrder.DiscPrice = mdDiscPrice
        oOrder.TrailOffset = mdTrailOffset
        oOrder.Quantity = mfQuantity
        oOrder.QuantityFilled = mfQuantityFilled
        oOrder.QuantityRemaining = mfQuantityRemaining
        oOrder.QuantityInPosition = mfQuantityInPosition
        oOrder.RemoteID = msRemoteID
        oOrder.Replaceable = mbReplaceable
        oOrder.LimitPrice = mdLimitPrice
        oOrder.StopPrice = mdStopPrice
        oOrder.StopLossType = mbStopLossType
        oOrder.TimeInForce = mnTimeInForce
        oOrder.TraderID = msTraderID
        oOrder.Submitted = mbSubmitted
        oOrder.VolumeType = mnVolumeType

        Return oOrder

    End Function

    ''' <summary>
    ''' Overwrites this order's fields from oOrderSource by assigning them directly, without going
    ''' through this class's setters. A Nothing string from the source is therefore stored as
    ''' Nothing, and dates are stored without CleanDate. oOrderSource must not be Nothing; with no
    ''' Try block, the first property read would throw NullReferenceException to the caller.
    ''' </summary>
    Private Sub CopyProperties(ByVal oOrderSource As IOrder) Implements IOrder.CopyProperties

        msAccountName = oOrderSource.AccountName
        msSymbol = oOrderSource.Symbol
        msCountry = oOrderSource.Country
        msExchange = oOrderSource.Exchange
        mnSymbolType = oOrderSource.SymbolType
        mdPriceFactor = oOrderSource.PriceFactor
        mdMargin = oOrderSource.Margin

        mnPeriodicity = oOrderSource.Periodicity
        mnCompression = oOrderSource.Compression

        mbAcknowledged = oOrderSource.Acknowledged
        mdBarExecutedDate = oOrderSource.BarExecutedDate
        mdBarSubmittedDate = oOrderSource.BarSubmittedDate

        mdLastPrice = oOrderSource.LastPrice
        mdCommission = oOrderSource.Commission
        mdDiscPrice = oOrderSource.DiscPrice
        mdLimitPrice = oOrderSource.LimitPrice
        mdStopPrice = oOrderSource.StopPrice
        mbStopLossType = oOrderSource.StopLossType
        mdTrailOffset = oOrderSource.TrailOffset

        mdExecutionDate = oOrderSource.ExecutionDate
        mdExecutionPrice = oOrderSource.ExecutionPrice

        msMessage = oOrderSource.Message
        mnOrderAction = oOrderSource.OrderAction
        mdOrderAtTime = oOrderSource.OrderAtTime
        mdOrderDate = oOrderSource.OrderDate
        mnOrderEvent = oOrderSource.OrderEvent
        msOrderNumber = oOrderSource.OrderNumber
        mnOrderType = oOrderSource.OrderType
        msOrigTraderID = oOrderSource.OrigTraderID


        mfQuantity = oOrderSource.Quantity
        mfQuantityFilled = oOrderSource.QuantityFilled
        mfQuantityRemaining = oOrderSource.QuantityRemaining
        mfQuantityInPosition = oOrderSource.QuantityInPosition

        msRemoteID = oOrderSource.RemoteID
        mbReplaceable = oOrderSource.Replaceable
        msRoute = oOrderSource.Route
        mnTimeInForce = oOrderSource.TimeInForce
        msToken = oOrderSource.Token
        msTraderID = oOrderSource.TraderID
        mbSubmitted = oOrderSource.Submitted
        mnVolumeType = oOrderSource.VolumeType

    End Sub

    ''' <summary>
    ''' These IOrder members are Private, so code holding a COrder variable must cast it to IOrder
    ''' to use them. The setter stores an empty string in place of Nothing; every other string
    ''' property except AccountName follows the same rule.
    ''' </summary>
    Private Property Symbol() As String Implements IOrder.Symbol
        Get
            Symbol = msSymbol
        End Get
        Set(ByVal Value As String)
            If Not Value Is Nothing Then
                msSymbol = Value
            Else : msSymbol = ""
            End If
        End Set
    End Property

    Private Property Country() As String Implements IOrder.Country
        Get
            Country = msCountry
        End Get
        Set(ByVal Value As String)
            If Not Value Is Nothing Then
                msCountry = Value
            Else : msCountry = ""
            End If
        End Set
    End Property

    Private Property Exchange() As String Implements IOrder.Exchange
        Get
            Exchange = msExchange
        End Get
        Set(ByVal Value As String)
            If Not Value Is Nothing Then
                msExchange = Value
            Else : msExchange = ""
            End If
        End Set
    End Property

    ''' <summary>
    ''' No range check is made, so any value of the underlying type is stored, including one that
    ''' matches no declared member.
    ''' </summary>
    Private Property SymbolType() As enuSymbolType Implements IOrder.SymbolType
        Get
            SymbolType = mnSymbolType
        End Get
        Set(ByVal Value As enuSymbolType)
            mnSymbolType = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given, with zero and negative values accepted.
    ''' </summary>
    Private Property PriceFactor() As Double Implements IOrder.PriceFactor
        Get
            PriceFactor = mdPriceFactor
        End Get
        Set(ByVal Value As Double)
            mdPriceFactor = Value
        End Set
    End Property

    Private Property Margin() As Double Implements IOrder.Margin
        Get
            Margin = mdMargin
        End Get
        Set(ByVal Value As Double)
            mdMargin = Value
        End Set
    End Property

    Private Property Periodicity() As enuPeriodicity Implements IOrder.Periodicity
        Get
            Periodicity = mnPeriodicity
        End Get
        Set(ByVal Value As enuPeriodicity)
            mnPeriodicity = Value
        End Set
    End Property

    ''' <summary>
    ''' Short limits the value to the range -32768 to 32767; a wider value must be narrowed by the
    ''' caller before it is assigned.
    ''' </summary>
    Private Property Compression() As Short Implements IOrder.Compression
        Get
            Compression = mnCompression
        End Get
        Set(ByVal Value As Short)
            mnCompression = Value
        End Set
    End Property

    ''' <summary>
    ''' The only string setter that stores Nothing unchanged.
    ''' </summary>
    Private Property AccountName() As String Implements IOrder.AccountName
        Get
            AccountName = msAccountName
        End Get
        Set(ByVal Value As String)
            msAccountName = Value
        End Set
    End Property

    ''' <summary>
    ''' Each assignment passes through CDBUtils.CleanDate, so the getter may return a different Date
    ''' from the one assigned. BarExecutedDate, ExecutionDate and OrderDate do the same.
    ''' </summary>
    Private Property BarSubmittedDate() As Date Implements IOrder.BarSubmittedDate
        Get
            BarSubmittedDate = mdBarSubmittedDate
        End Get
        Set(ByVal Value As Date)
            mdBarSubmittedDate = CDBUtils.CleanDate(Value)
        End Set
    End Property

    Private Property BarExecutedDate() As Date Implements IOrder.BarExecutedDate
        Get
            BarExecutedDate = mdBarExecutedDate
        End Get
        Set(ByVal Value As Date)
            mdBarExecutedDate = CDBUtils.CleanDate(Value)
        End Set
    End Property

    Private Property Acknowledged() As Boolean Implements IOrder.Acknowledged
        Get
            Acknowledged = mbAcknowledged
        End Get
        Set(ByVal Value As Boolean)
            mbAcknowledged = Value
        End Set
    End Property

    Private Property ExecutionDate() As Date Implements IOrder.ExecutionDate
        Get
            ExecutionDate = mdExecutionDate
        End Get
        Set(ByVal Value As Date)
            mdExecutionDate = CDBUtils.CleanDate(Value)
        End Set
    End Property

    Private Property ExecutionPrice() As Double Implements IOrder.ExecutionPrice
        Get
            ExecutionPrice = mdExecutionPrice
        End Get
        Set(ByVal Value As Double)
            mdExecutionPrice = Value
        End Set
    End Property

    ''' <summary>
    ''' Like the other enum properties, stored without any check against the declared members.
    ''' </summary>
    Private Property OrderEvent() As IOrder.enuOrderEvent Implements IOrder.OrderEvent
        Get
            OrderEvent = mnOrderEvent
        End Get
        Set(ByVal Value As IOrder.enuOrderEvent)
            mnOrderEvent = Value
        End Set
    End Property

    Private Property OrderAction() As IOrder.enuOrderAction Implements IOrder.OrderAction
        Get
            OrderAction = mnOrderAction
        End Get
        Set(ByVal Value As IOrder.enuOrderAction)
            mnOrderAction = Value
        End Set
    End Property

    Private Property OrderDate() As Date Implements IOrder.OrderDate
        Get
            OrderDate = mdOrderDate
        End Get
        Set(ByVal Value As Date)
            mdOrderDate = CDBUtils.CleanDate(Value)
        End Set
    End Property

    ''' <summary>
    ''' OrderNumber is stored as text and compared as text in CompareTo, so, for example, "10" sorts
    ''' before "9".
    ''' </summary>
    Private Property OrderNumber() As String Implements IOrder.OrderNumber
        Get
            OrderNumber = msOrderNumber
        End Get
        Set(ByVal Value As String)
            If Not Value Is Nothing Then
                msOrderNumber = Value
            Else : msOrderNumber = ""
            End If
        End Set
    End Property

    Private Property OrderType() As IOrder.enuOrderType Implements IOrder.OrderType
        Get
            OrderType = mnOrderType
        End Get
        Set(ByVal Value As IOrder.enuOrderType)
            mnOrderType = Value
        End Set
    End Property

    ''' <summary>
    ''' Reached through IOrder.TimeLimit. Clone and CopyProperties do not carry it over, and
    ''' CompareTo does not use it.
    ''' </summary>
    Friend Property TimeLimit() As Integer Implements IOrder.TimeLimit
        Get
            TimeLimit = mnTimeLimit
        End Get
        Set(ByVal nTimeLimit As Integer)
            ' CInt leaves an Integer unchanged, so any value, including 0 and negatives, is stored
            ' as given.
            mnTimeLimit = CInt(nTimeLimit)
        End Set
    End Property

    Private Property OrigTraderID() As String Implements IOrder.OrigTraderID
        Get
            OrigTraderID = msOrigTraderID
        End Get
        Set(ByVal Value As String)
            If Not Value Is Nothing Then
                msOrigTraderID = Value
            Else : msOrigTraderID = ""
            End If
        End Set
    End Property

    Private Property LastPrice() As Double Implements IOrder.LastPrice
        Get
            LastPrice = mdLastPrice
        End Get
        Set(ByVal Value As Double)
            mdLastPrice = Value
        End Set
    End Property

    Private Property Commission() As Double Implements IOrder.Commission
        Get
            Commission = mdCommission
        End Get
        Set(ByVal Value As Double)
            mdCommission = Value
        End Set
    End Property

    Private Property DiscPrice() As Double Implements IOrder.DiscPrice
        Get
            DiscPrice = mdDiscPrice
        End Get
        Set(ByVal Value As Double)
            mdDiscPrice = Value
        End Set
    End Property

    Private Property TrailOffset() As Double Implements IOrder.TrailOffset
        Get
            TrailOffset = mdTrailOffset
        End Get
        Set(ByVal Value As Double)
            mdTrailOffset = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given. Quantity, QuantityFilled, QuantityRemaining and QuantityInPosition are not
    ''' checked against one another anywhere in this class.
    ''' </summary>
    Private Property Quantity() As Single Implements IOrder.Quantity
        Get
            Quantity = mfQuantity
        End Get
        Set(ByVal Value As Single)
            mfQuantity = Value
        End Set
    End Property

    Private Property RemoteID() As String Implements IOrder.RemoteID
        Get
            RemoteID = msRemoteID
        End Get
        Set(ByVal Value As String)
            If Not Value Is Nothing Then
                msRemoteID = Value
            Else : msRemoteID = ""
            End If
        End Set
    End Property

    Private Property Replaceable() As Boolean Implements IOrder.Replaceable
        Get
            Replaceable = mbReplaceable
        End Get
        Set(ByVal Value As Boolean)
            mbReplaceable = Value
        End Set
    End Property

    Private Property Route() As String Implements IOrder.Route
        Get
            Route = msRoute
        End Get
        Set(ByVal Value As String)
            If Not Value Is Nothing Then
                msRoute = Value
            Else : msRoute = ""
            End If
        End Set
    End Property

    ''' <summary>
    ''' Setting QuantityFilled does not update QuantityRemaining; a caller that records a fill must
    ''' set both.
    ''' </summary>
    Private Property QuantityFilled() As Single Implements IOrder.QuantityFilled
        Get
            QuantityFilled = mfQuantityFilled
        End Get
        Set(ByVal Value As Single)
            mfQuantityFilled = Value
        End Set
    End Property

    Private Property QuantityRemaining() As Single Implements IOrder.QuantityRemaining
        Get
            QuantityRemaining = mfQuantityRemaining
        End Get
        Set(ByVal Value As Single)
            mfQuantityRemaining = Value
        End Set
    End Property

    Private Property QuantityInPosition() As Single Implements IOrder.QuantityInPosition
        Get
            QuantityInPosition = mfQuantityInPosition
        End Get
        Set(ByVal Value As Single)
            mfQuantityInPosition = Value
        End Set
    End Property

    Private Property LimitPrice() As Double Implements IOrder.LimitPrice
        Get
            LimitPrice = mdLimitPrice
        End Get
        Set(ByVal Value As Double)
            mdLimitPrice = Value
        End Set
    End Property

    Private Property StopPrice() As Double Implements IOrder.StopPrice
        Get
            StopPrice = mdStopPrice
        End Get
        Set(ByVal Value As Double)
            mdStopPrice = Value
        End Set
    End Property

    ''' <summary>
    ''' Copied by Clone and CopyProperties but not used by CompareTo.
    ''' </summary>
    Private Property StopLossType() As Boolean Implements IOrder.StopLossType
        Get
            StopLossType = mbStopLossType
        End Get
        Set(ByVal Value As Boolean)
            mbStopLossType = Value
        End Set
    End Property

    Private Property OrderAtTime() As Date Implements IOrder.OrderAtTime
        Get
            OrderAtTime = mdOrderAtTime
        End Get
        Set(ByVal Value As Date)
            ' Unlike the other date setters, OrderAtTime stores the value without CleanDate, so it
            ' reads back exactly as assigned.
            mdOrderAtTime = Value
        End Set
    End Property

    Private Property TimeInForce() As IOrder.enuTimeInForce Implements IOrder.TimeInForce
        Get
            TimeInForce = mnTimeInForce
        End Get
        Set(ByVal Value As IOrder.enuTimeInForce)
            mnTimeInForce = Value
        End Set
    End Property

    ''' <summary>
    ''' Token is compared as text in CompareTo, so two orders whose tokens differ only in case may
    ''' still compare as non-zero under culture rules.
    ''' </summary>
    Private Property Token() As String Implements IOrder.Token
        Get
            Token = msToken
        End Get
        Set(ByVal Value As String)
            If Not Value Is Nothing Then
                msToken = Value
            Else : msToken = ""
            End If
        End Set
    End Property

    Private Property Message() As String Implements IOrder.Message
        Get
            Message = msMessage
        End Get
        Set(ByVal Value As String)
            If Not Value Is Nothing Then
                msMessage = Value
            Else : msMessage = ""
            End If
        End Set
    End Property

    Private Property TraderID() As String Implements IOrder.TraderID
        Get
            TraderID = msTraderID
        End Get
        Set(ByVal Value As String)
            If Not Value Is Nothing Then
                msTraderID = Value
            Else : msTraderID = ""
            End If
        End Set
    End Property

    ''' <summary>
    ''' Submitted and Acknowledged are separate flags. Setting one does not change the other, and no
    ''' order between them is enforced here.
    ''' </summary>
    Private Property Submitted() As Boolean Implements IOrder.Submitted
        Get
            Submitted = mbSubmitted
        End Get
        Set(ByVal Value As Boolean)
            mbSubmitted = Value
        End Set
    End Property

    ''' <summary>
    ''' VolumeType is the last field CompareTo checks, so it decides the order only when every
    ''' earlier compared field matches.
    ''' </summary>
    Private Property VolumeType() As IOrder.enuVolumeType Implements IOrder.VolumeType
        Get
            VolumeType = mnVolumeType
        End Get
        Set(ByVal Value As IOrder.enuVolumeType)
            mnVolumeType = Value
        End Set
    End Property


End Class
