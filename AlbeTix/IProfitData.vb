Option Strict On
Option Explicit On

''' <summary>
''' The Guid fixes this interface's COM identity, so changing it breaks COM clients bound to the old
''' value.
''' </summary>
<System.Runtime.InteropServices.Guid("BA0A72D8-8535-43E3-B32E-B52950C8A8AC")> _
Public Interface IProfitData
    Property CurrencyIndicator() As enuGlobalCurrencyIndicator
    Property DefaultMargin() As Double
    Property DefaultExchangeRate() As Double
    Property PriceFactor() As Double
    ''' <summary>
    ''' Read-only and typed Single, like the fClose that CalculateAdjustments takes, while the other
    ''' numeric members are Double.
    ''' </summary>
    ReadOnly Property PriceAdjustment() As Single
    Property Leverage() As Double
    Property Pip() As Double
    Property Spread() As Double
    Property SymbolType() As enuSymbolType

    ''' <summary>
    ''' Read-only here. Only the setter members below take margin and exchange rate values.
    ''' </summary>
    ReadOnly Property Margin() As Double
    ReadOnly Property ExchangeRate() As Double

    Function IsValid() As Boolean
    ReadOnly Property IsMarginValid() As Boolean

    Sub SetCalculatedFields(ByVal dMargin As Double, ByVal dExchangeRate As Double)

    ''' <summary>
    ''' Margin and exchange rate each get their own record and price, so the two can come from
    ''' different bars.
    ''' </summary>
    Sub Calculate(ByVal nMarginRecord As Integer, ByVal dMarginPrice As Double, ByVal nExchangeRateRecord As Integer, ByVal dExchangeRatePrice As Double)

    ''' <summary>
    ''' The overloads take either a bar record index or a date.
    ''' </summary>
    Function SetMargin(ByVal nRecord As Integer, ByVal dExchangeRate As Double) As Boolean
    ''' <summary>
    ''' Both SetMargin overloads name their second parameter dExchangeRate, the same as
    ''' SetExchangeRate.
    ''' </summary>
    Function SetMargin(ByVal dDate As Date, ByVal dExchangeRate As Double) As Boolean

    Function SetExchangeRate(ByVal nRecord As Integer, ByVal dExchangeRate As Double) As Boolean
    ''' <summary>
    ''' Overloads resolve by argument type, so an Integer argument reaches the record overload, not
    ''' the Date one.
    ''' </summary>
    Function SetExchangeRate(ByVal dDate As Date, ByVal dExchangeRate As Double) As Boolean

    Sub CalculateAdjustments(ByVal fClose As Single)

End Interface
