Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>Profit of trades and of signal series, and the conversion of records between two data series.</summary>
Public Module modProfit

    ''' <summary>The record of oDPTo that corresponds to record nRec of oDPFrom (another periodicity of the same symbol).</summary>
    Public Function ConvertRecord(ByVal oDPFrom As COTDPBase, ByVal oDPTo As COTDPBase, ByVal nRec As Integer, ByVal bExact As Boolean, ByVal bEndOfBar As Boolean) As Integer
        Throw New NotImplementedException()
    End Function

End Module

''' <summary>The profit of one trade.</summary>
<Guid("FD235356-6A2E-466C-9B04-152A05AD83E9")> _
Public Structure TypeProfit
    Dim fNet As Single
    Dim fPctNet As Single
    Dim fAPR As Single
    Dim nBarsInTrade As Integer

    ''' <summary>Profit of oOrder on the data with the TBOs anTBO.</summary>
    Public Sub Calculate(ByVal anTBO() As Integer, ByVal nNumBarsPerYear As Integer, ByVal oProfitData As IProfitData, ByVal tCommissions As TypeTradeCommissions, ByVal oOrder As COrderStrategy)
        Throw New NotImplementedException()
    End Sub

    ''' <summary>Profit of a trade of nBarsInTrade bars in direction nSigSign from fEntry to fExit.</summary>
    Public Sub Calculate(ByVal nBarsInTrade As Integer, ByVal nNumBarsPerYear As Integer, ByVal oProfitData As IProfitData, ByVal fCommissions As Single, ByVal nSigSign As enuSigSign, _
                         ByVal nEntryRec As Integer, ByVal fEntry As Single, ByVal nExitRec As Integer, ByVal fExit As Single)
        Throw New NotImplementedException()
    End Sub
End Structure

''' <summary>The statistics of the trades of a signal series.</summary>
<Guid("FDEBEFB7-397C-4C6C-97AE-E908D5F5B8C8")> _
Public Structure TypeProfitStats
    Dim nNumLongs As Integer
    Dim nNumShorts As Integer
    Dim nNumProfLongs As Integer
    Dim nNumProfShorts As Integer
    Dim nHitRate As Integer
    Dim nDaysInTrade As Integer
    Dim fTotalNet As Single
    Dim fAvgPerTrade As Single
    Dim fAPR As Single
    Dim fLongAPRNet As Single
    Dim fShortAPRNet As Single
    Dim fSignificanceRating As Single

    Public Sub Calculate(ByVal anSig() As Integer, ByVal anRec() As Integer, ByVal nNumSignals As Integer, ByVal afClose() As Single, ByVal anTBO() As Integer, ByVal nNumBarsPerYear As Integer, _
                         ByVal oProfitData As IProfitData, ByVal nStartRec As Integer, ByVal nNumRec As Integer)
        Throw New NotImplementedException()
    End Sub

    ''' <summary>How far nNumProfitable winners out of nNumTrades trades stand from chance.</summary>
    Public Shared Function SignificanceRating(ByVal nNumTrades As Integer, ByVal nNumProfitable As Integer) As Single
        Throw New NotImplementedException()
    End Function
End Structure

''' <summary>
''' The data a profit calculation needs about a symbol: its type, currency, price factor, margin and
''' exchange rate.
''' </summary>
Public Class CProfitData
    Implements IProfitData

    Private mnCurrencyIndicator As enuGlobalCurrencyIndicator
    Private mdDefaultMargin As Double
    Private mdDefaultExchangeRate As Double = 1
    Private mdPriceFactor As Double = 1
    Private mfPriceAdjustment As Single
    Private mdLeverage As Double = 1
    Private mdPip As Double
    Private mdSpread As Double
    Private mnSymbolType As enuSymbolType
    Private mdMargin As Double
    Private mdExchangeRate As Double = 1
    Private mbMarginValid As Boolean

    ''' <summary>A CProfitData filled from oSymbol for the data oDP.</summary>
    Public Shared Function GetProfitData(ByVal oSymbol As INSSymbol, ByVal oDP As Object) As CProfitData
        Dim oProfitData As New CProfitData
        oProfitData.SetProfitData(oSymbol, oDP)
        Return oProfitData
    End Function

    ''' <summary>Fills the fields from oSymbol (type, currency, price factor, margin) for the data oDP.</summary>
    Public Sub SetProfitData(ByVal oSymbol As INSSymbol, ByVal oDP As Object)
        Throw New NotImplementedException()
    End Sub

    ''' <summary>The price adjustment of a close fClose for a symbol whose typical price is fTypicalPrice.</summary>
    Public Function CalculatePriceAdjustment(ByVal fTypicalPrice As Single, ByVal fClose As Single) As Single
        Throw New NotImplementedException()
    End Function

    Public Property CurrencyIndicator() As enuGlobalCurrencyIndicator Implements IProfitData.CurrencyIndicator
        Get
            Return mnCurrencyIndicator
        End Get
        Set(ByVal value As enuGlobalCurrencyIndicator)
            mnCurrencyIndicator = value
        End Set
    End Property

    Public Property DefaultMargin() As Double Implements IProfitData.DefaultMargin
        Get
            Return mdDefaultMargin
        End Get
        Set(ByVal value As Double)
            mdDefaultMargin = value
        End Set
    End Property

    Public Property DefaultExchangeRate() As Double Implements IProfitData.DefaultExchangeRate
        Get
            Return mdDefaultExchangeRate
        End Get
        Set(ByVal value As Double)
            mdDefaultExchangeRate = value
        End Set
    End Property

    Public Property PriceFactor() As Double Implements IProfitData.PriceFactor
        Get
            Return mdPriceFactor
        End Get
        Set(ByVal value As Double)
            mdPriceFactor = value
        End Set
    End Property

    Public ReadOnly Property PriceAdjustment() As Single Implements IProfitData.PriceAdjustment
        Get
            Return mfPriceAdjustment
        End Get
    End Property

    Public Property Leverage() As Double Implements IProfitData.Leverage
        Get
            Return mdLeverage
        End Get
        Set(ByVal value As Double)
            mdLeverage = value
        End Set
    End Property

    Public Property Pip() As Double Implements IProfitData.Pip
        Get
            Return mdPip
        End Get
        Set(ByVal value As Double)
            mdPip = value
        End Set
    End Property

    Public Property Spread() As Double Implements IProfitData.Spread
        Get
            Return mdSpread
        End Get
        Set(ByVal value As Double)
            mdSpread = value
        End Set
    End Property

    Public Property SymbolType() As enuSymbolType Implements IProfitData.SymbolType
        Get
            Return mnSymbolType
        End Get
        Set(ByVal value As enuSymbolType)
            mnSymbolType = value
        End Set
    End Property

    Public ReadOnly Property Margin() As Double Implements IProfitData.Margin
        Get
            Return mdMargin
        End Get
    End Property

    Public ReadOnly Property ExchangeRate() As Double Implements IProfitData.ExchangeRate
        Get
            Return mdExchangeRate
        End Get
    End Property

    Public Function IsValid() As Boolean Implements IProfitData.IsValid
        Throw New NotImplementedException()
    End Function

    Public ReadOnly Property IsMarginValid() As Boolean Implements IProfitData.IsMarginValid
        Get
            Return mbMarginValid
        End Get
    End Property

    ''' <summary>Sets the margin and exchange rate worked out elsewhere (a saved order).</summary>
    Public Sub SetCalculatedFields(ByVal dMargin As Double, ByVal dExchangeRate As Double) Implements IProfitData.SetCalculatedFields
        mdMargin = dMargin
        mdExchangeRate = dExchangeRate
        mbMarginValid = True
    End Sub

    Public Sub Calculate(ByVal nMarginRecord As Integer, ByVal dMarginPrice As Double, ByVal nExchangeRateRecord As Integer, ByVal dExchangeRatePrice As Double) Implements IProfitData.Calculate
        Throw New NotImplementedException()
    End Sub

    Public Function SetMargin(ByVal nRecord As Integer, ByVal dExchangeRate As Double) As Boolean Implements IProfitData.SetMargin
        Throw New NotImplementedException()
    End Function

    Public Function SetMargin(ByVal dDate As Date, ByVal dExchangeRate As Double) As Boolean Implements IProfitData.SetMargin
        Throw New NotImplementedException()
    End Function

    Public Function SetExchangeRate(ByVal nRecord As Integer, ByVal dExchangeRate As Double) As Boolean Implements IProfitData.SetExchangeRate
        Throw New NotImplementedException()
    End Function

    Public Function SetExchangeRate(ByVal dDate As Date, ByVal dExchangeRate As Double) As Boolean Implements IProfitData.SetExchangeRate
        Throw New NotImplementedException()
    End Function

    Public Sub CalculateAdjustments(ByVal fClose As Single) Implements IProfitData.CalculateAdjustments
        Throw New NotImplementedException()
    End Sub

End Class
