Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

''' <summary>Read-only view of one order (AlbeTix.IOrder) for scripts (Broker.Orders, OmniPilot.OnOrder...).</summary>
Public Class OrderObject
    ''' <summary>
    ''' Every CProperty attribute in this class passes _CATEGORY as its category argument, so all of
    ''' the order properties carry the same category text.
    ''' </summary>
    <CLSCompliant(False)>
    Public Const _CATEGORY As String = "Order Object"
    Private Const _NAMESPACE As String = "oOrder"

    ''' <summary>
    ''' New sets this once and nothing reassigns it. Every getter reads through it with no Nothing
    ''' check, so the IOrder passed to New must not be Nothing.
    ''' </summary>
    Private moOrder As IOrder

    ''' <summary>
    ''' Only the reference is kept. Each getter reads moOrder again on every call, so it returns
    ''' whatever the IOrder reports at that moment, not values captured here.
    ''' </summary>
    Public Sub New(ByVal oOrder As IOrder)
        moOrder = oOrder
    End Sub

    ''' <summary>
    ''' Returns the same IOrder instance that was given to New, for host code that needs more than
    ''' the read-only properties below.
    ''' </summary>
    <CLSCompliant(False)>
    Public ReadOnly Property _Order As IOrder
        Get
            Return moOrder
        End Get
    End Property

    <Editor.COTLanguageFunctions(), Editor.CProperty("Symbol", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property Symbol As String
        Get
            Return moOrder.Symbol
        End Get
    End Property

    <Editor.COTLanguageFunctions(), Editor.CProperty("Country", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property Country As String
        Get
            Return moOrder.Country
        End Get
    End Property

    <Editor.COTLanguageFunctions(), Editor.CProperty("OrderNumber", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property OrderNumber As String
        Get
            Return moOrder.OrderNumber
        End Get
    End Property

    ''' <summary>
    ''' IsBuy is True only when OrderAction equals ActionBuy. IsSell tests a separate member
    ''' (enuSell), so an action that matches neither leaves both False.
    ''' </summary>
    <Editor.COTLanguageFunctions(), Editor.CProperty("IsBuy", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property IsBuy As Boolean
        Get
            Return moOrder.OrderAction = IOrder.enuOrderAction.ActionBuy
        End Get
    End Property

    <Editor.COTLanguageFunctions(), Editor.CProperty("IsSell", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property IsSell As Boolean
        Get
            Return moOrder.OrderAction = IOrder.enuOrderAction.enuSell
        End Get
    End Property

    ''' <summary>
    ''' Under Option Strict Off, IOrder's value converts implicitly to the Single that this property
    ''' declares.
    ''' </summary>
    <Editor.COTLanguageFunctions(), Editor.CProperty("Quantity", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property Quantity As Single
        Get
            Return moOrder.Quantity
        End Get
    End Property

    ''' <summary>
    ''' This is reported separately from Quantity. The unfilled amount is the difference: for
    ''' example, Quantity 100 and QuantityFilled 40 leave 60.
    ''' </summary>
    <Editor.COTLanguageFunctions(), Editor.CProperty("QuantityFilled", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property QuantityFilled As Single
        Get
            Return moOrder.QuantityFilled
        End Get
    End Property

    ''' <summary>
    ''' The limit, stop and execution prices each pass IOrder's value straight through as Double,
    ''' with no rounding or fallback applied here.
    ''' </summary>
    <Editor.COTLanguageFunctions(), Editor.CProperty("LimitPrice", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property LimitPrice As Double
        Get
            Return moOrder.LimitPrice
        End Get
    End Property

    <Editor.COTLanguageFunctions(), Editor.CProperty("StopPrice", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property StopPrice As Double
        Get
            Return moOrder.StopPrice
        End Get
    End Property

    <Editor.COTLanguageFunctions(), Editor.CProperty("ExecutionPrice", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property ExecutionPrice As Double
        Get
            Return moOrder.ExecutionPrice
        End Get
    End Property

    ''' <summary>
    ''' IOrder.OrderDate is returned unchanged. Unlike PositionObject.EntryDate, this class has no
    ''' Nothing branch, so there is no default date.
    ''' </summary>
    <Editor.COTLanguageFunctions(), Editor.CProperty("OrderDate", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property OrderDate As Date
        Get
            Return moOrder.OrderDate
        End Get
    End Property

End Class
