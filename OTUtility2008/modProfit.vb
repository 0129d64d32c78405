Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>Profit of trades and of signal series, and the conversion of records between two data series.</summary>
Public Module modProfit

    ''' <summary>The record of oDPTo that corresponds to record nRec of oDPFrom (another periodicity of the same symbol).</summary>
    ''' <remarks>
    ''' The From bar spans its date up to the next From record's date. bExact: only a To record of the very
    ''' same date (else -1). Otherwise bEndOfBar gives the last To record before the next From bar (a finer To
    ''' series: the bar's last sub-bar; a coarser one: the bar holding it), and without it the first To record
    ''' inside the From bar, or, when there is none (a coarser To series), the last To record at or before it.
    ''' -1 when nothing fits.
    ''' </remarks>
    Public Function ConvertRecord(ByVal oDPFrom As COTDPBase, ByVal oDPTo As COTDPBase, ByVal nRec As Integer, ByVal bExact As Boolean, ByVal bEndOfBar As Boolean) As Integer
        Dim adFrom() As Date, adTo() As Date
        Dim nNumTo As Integer, nTo As Integer
        Dim dDate As Date, dNext As Date = Date.MaxValue

        If oDPFrom Is Nothing OrElse oDPTo Is Nothing Then Return -1
        If nRec < 0 OrElse nRec >= oDPFrom.NumRec Then Return -1
        adFrom = oDPFrom.ArrDate()
        adTo = oDPTo.ArrDate()
        If adFrom Is Nothing OrElse adTo Is Nothing OrElse nRec >= adFrom.Length Then Return -1
        nNumTo = Math.Min(oDPTo.NumRec, adTo.Length)
        If nNumTo <= 0 Then Return -1

        dDate = adFrom(nRec)
        If nRec + 1 < Math.Min(oDPFrom.NumRec, adFrom.Length) Then dNext = adFrom(nRec + 1)

        ' First To record at or after dDate
        nTo = Array.BinarySearch(adTo, 0, nNumTo, dDate)
        If nTo < 0 Then
            If bExact Then Return -1
            nTo = Not nTo
        Else
            While nTo > 0 AndAlso adTo(nTo - 1) = dDate
                nTo -= 1
            End While
            If bExact Then Return nTo
        End If

        If bEndOfBar Then
            ' Last To record before the next From bar
            While nTo < nNumTo AndAlso adTo(nTo) < dNext
                nTo += 1
            End While
            Return nTo - 1
        ElseIf nTo < nNumTo AndAlso adTo(nTo) < dNext Then
            Return nTo
        ElseIf nTo > 0 AndAlso adTo(nTo - 1) <= dDate Then
            Return nTo - 1
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Round-trip cost of one unit traded at fEntryValue and closed at fExitValue: the entry and
    ''' exit commissions plus slippage on both fills. With enuCalculationMethodPercent the
    ''' commissions and slippage are percents of the fill values (times the price factor where it
    ''' is above 1); otherwise they are amounts per trade. OTReportingEngine2008.CalculateCommissions
    ''' charges the same.
    ''' </summary>
    Public Function TradeCommissions(ByVal tCommissions As TypeTradeCommissions, ByVal oProfitData As IProfitData, ByVal fEntryValue As Single, ByVal fExitValue As Single) As Double
        Dim dFactor As Double = 1

        If Not oProfitData Is Nothing AndAlso oProfitData.PriceFactor > 1 Then dFactor = oProfitData.PriceFactor
        With tCommissions
            If .nCalculationMethod = enuCalculationMethod.enuCalculationMethodPercent Then
                Return ((CDbl(fEntryValue) * (.fEntryCommission + .fSlippage)) + (CDbl(fExitValue) * (.fExitCommission + .fSlippage))) * dFactor / 100.0#
            Else
                Return CDbl(.fEntryCommission) + CDbl(.fExitCommission) + 2.0# * CDbl(.fSlippage)
            End If
        End With
    End Function

    ''' <summary>True for the forex symbol types (profits converted by the exchange rate).</summary>
    Friend Function IsForexType(ByVal nSymbolType As enuSymbolType) As Boolean
        Return nSymbolType = enuSymbolType.enuSymbolTypeForex OrElse nSymbolType = enuSymbolType.enuSymbolTypeForexBase
    End Function

End Module

''' <summary>The profit of one trade.</summary>
<Guid("FD235356-6A2E-466C-9B04-152A05AD83E9")> _
Public Structure TypeProfit
    Dim fNet As Single
    Dim fPctNet As Single
    Dim fAPR As Single
    Dim nBarsInTrade As Integer
    Dim fGross As Single
    Dim fPctGross As Single

    ''' <summary>Profit of oOrder on the data with the TBOs anTBO.</summary>
    ''' <remarks>
    ''' Bars in trade are the TBO distance from entry to exit (at least 1), commissions those of tCommissions
    ''' for the entry and exit values. The order receives its percent gross/net profit, its APR, its margin
    ''' and the exchange rate at the exit.
    ''' </remarks>
    Public Sub Calculate(ByVal anTBO() As Integer, ByVal nNumBarsPerYear As Integer, ByVal oProfitData As IProfitData, ByVal tCommissions As TypeTradeCommissions, ByVal oOrder As COrderStrategy)
        Dim nBars As Integer

        If oOrder Is Nothing Then Exit Sub
        If Not anTBO Is Nothing AndAlso oOrder.nEntryRec >= 0 AndAlso oOrder.nExitRec < anTBO.Length AndAlso oOrder.nExitRec >= oOrder.nEntryRec Then
            nBars = anTBO(oOrder.nExitRec) - anTBO(oOrder.nEntryRec)
        Else
            nBars = oOrder.nExitRec - oOrder.nEntryRec
        End If
        If nBars <= 0 Then nBars = 1

        Calculate(nBars, nNumBarsPerYear, oProfitData, CSng(TradeCommissions(tCommissions, oProfitData, oOrder.fEntryValue, oOrder.fExitValue)), _
                  CType(IIf(oOrder.bLong, enuSigSign.eLong, enuSigSign.eShort), enuSigSign), oOrder.nEntryRec, oOrder.fEntryValue, oOrder.nExitRec, oOrder.fExitValue)

        oOrder.fProfitPctGross = fPctGross
        oOrder.fProfitPctNet = fPctNet
        oOrder.fAPR = fAPR
        If Not oProfitData Is Nothing Then
            oOrder.fMargin = CSng(oProfitData.Margin)
            oOrder.fExitExchangeRate = CSng(oProfitData.ExchangeRate)
        End If
    End Sub

    ''' <summary>Profit of a trade of nBarsInTrade bars in direction nSigSign from fEntry to fExit.</summary>
    Public Sub Calculate(ByVal nBarsInTrade As Integer, ByVal nNumBarsPerYear As Integer, ByVal oProfitData As IProfitData, ByVal fCommissions As Single, ByVal nSigSign As enuSigSign, _
                         ByVal nEntryRec As Integer, ByVal fEntry As Single, ByVal nExitRec As Integer, ByVal fExit As Single)
        ' fGross/fNet are money per unit: the price move times the price factor (when above 1), forex
        ' converted by the exchange rate at the exit. The percents are of the entry value when the price
        ' factor is 1 (or no margin is known) and of the margin otherwise; the APR scales the net percent
        ' from the bars in trade (at least 1) to nNumBarsPerYear bars.
        Dim dFactor As Double = 1, dBase As Double

        Me.nBarsInTrade = nBarsInTrade
        fGross = 0 : fNet = 0 : fPctGross = 0 : fPctNet = 0 : fAPR = 0
        If nSigSign = enuSigSign.enuNone Or fEntry = 0 Then Exit Sub

        ' With records: margin at the entry, exchange rate at the exit (else the fields already set)
        If Not oProfitData Is Nothing AndAlso nEntryRec >= 0 AndAlso nExitRec >= 0 Then oProfitData.Calculate(nEntryRec, fEntry, nExitRec, fExit)
        If Not oProfitData Is Nothing AndAlso oProfitData.PriceFactor > 1 Then dFactor = oProfitData.PriceFactor

        fGross = CSng((CDbl(fExit) - CDbl(fEntry)) * CInt(nSigSign) * dFactor)
        If Not oProfitData Is Nothing AndAlso IsForexType(oProfitData.SymbolType) AndAlso oProfitData.ExchangeRate > 0 Then fGross = CSng(fGross / oProfitData.ExchangeRate)
        fNet = fGross - fCommissions

        If dFactor = 1 OrElse oProfitData.Margin <= 0 Then dBase = Math.Abs(CDbl(fEntry) * dFactor) Else dBase = oProfitData.Margin
        fPctGross = CSng(fGross / dBase * 100.0#)
        fPctNet = CSng(fNet / dBase * 100.0#)
        If nNumBarsPerYear > 0 Then fAPR = CSng(fPctNet / Math.Max(1, nBarsInTrade) * nNumBarsPerYear)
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
        ' The trades of the signal list (anSig at records anRec) entered within nStartRec..nStartRec+nNumRec-1,
        ' at the closes afClose, without commissions. A long (SIG_LONG) or short (SIG_SHORT) entry opens a
        ' trade; an exit bit (SIG_RESET, SIG_EXIT_MASK, SIG_ORDER_EXIT_MASK) or an entry of the other sign
        ' closes it, and that entry opens the next one on the same bar (reinforcing X signals change nothing). A trade still open at the end of
        ' the range is closed there. Totals and averages are of the trades' net percents; the APRs are the
        ' net percents per bar in trade scaled to nNumBarsPerYear.
        Dim tProfit As TypeProfit
        Dim nEndRec As Integer, nSig As Integer, nRec As Integer, nSigValue As Integer
        Dim nOpenSign As enuSigSign, nOpenRec As Integer, nNewSign As enuSigSign
        Dim fLongNet As Single, fShortNet As Single
        Dim nLongBars As Integer, nShortBars As Integer

        nNumLongs = 0 : nNumShorts = 0 : nNumProfLongs = 0 : nNumProfShorts = 0 : nHitRate = 0 : nDaysInTrade = 0
        fTotalNet = 0 : fAvgPerTrade = 0 : fAPR = 0 : fLongAPRNet = 0 : fShortAPRNet = 0 : fSignificanceRating = 0
        If anSig Is Nothing OrElse anRec Is Nothing OrElse afClose Is Nothing Or nNumRec <= 0 Then Exit Sub
        nEndRec = Math.Min(nStartRec + nNumRec - 1, afClose.Length - 1)

        For nSig = 0 To Math.Min(nNumSignals, anSig.Length) - 1
            nRec = anRec(nSig)
            If nRec > nEndRec Then Exit For
            nSigValue = anSig(nSig)
            If (nSigValue And SIG_LONG) <> 0 Then
                nNewSign = enuSigSign.enuLong
            ElseIf (nSigValue And SIG_SHORT) <> 0 Then
                nNewSign = enuSigSign.enuShort
            Else
                nNewSign = enuSigSign.enuNone
            End If

            If nOpenSign <> enuSigSign.enuNone And nRec > nOpenRec Then
                If (nSigValue And (SIG_RESET Or SIG_EXIT_MASK Or SIG_ORDER_EXIT_MASK)) <> 0 OrElse (nNewSign <> enuSigSign.enuNone And nNewSign <> nOpenSign) Then
                    AddTrade(tProfit, nOpenSign, nOpenRec, nRec, afClose, anTBO, nNumBarsPerYear, oProfitData, fLongNet, fShortNet, nLongBars, nShortBars)
                    nOpenSign = enuSigSign.enuNone
                End If
            End If

            If nOpenSign = enuSigSign.enuNone And nNewSign <> enuSigSign.enuNone And nRec >= nStartRec Then
                nOpenSign = nNewSign
                nOpenRec = nRec
            End If
        Next
        If nOpenSign <> enuSigSign.enuNone And nEndRec > nOpenRec Then
            AddTrade(tProfit, nOpenSign, nOpenRec, nEndRec, afClose, anTBO, nNumBarsPerYear, oProfitData, fLongNet, fShortNet, nLongBars, nShortBars)
        End If

        If nNumLongs + nNumShorts > 0 Then
            nHitRate = CInt(100.0# * (nNumProfLongs + nNumProfShorts) / (nNumLongs + nNumShorts))
            fAvgPerTrade = fTotalNet / (nNumLongs + nNumShorts)
        End If
        If nNumBarsPerYear > 0 Then
            If nDaysInTrade > 0 Then fAPR = CSng(fTotalNet / nDaysInTrade * nNumBarsPerYear)
            If nLongBars > 0 Then fLongAPRNet = CSng(fLongNet / nLongBars * nNumBarsPerYear)
            If nShortBars > 0 Then fShortAPRNet = CSng(fShortNet / nShortBars * nNumBarsPerYear)
        End If
        fSignificanceRating = SignificanceRating(nNumLongs + nNumShorts, nNumProfLongs + nNumProfShorts)
    End Sub

    Private Sub AddTrade(ByRef tProfit As TypeProfit, ByVal nSign As enuSigSign, ByVal nEntryRec As Integer, ByVal nExitRec As Integer, ByVal afClose() As Single, ByVal anTBO() As Integer, _
                         ByVal nNumBarsPerYear As Integer, ByVal oProfitData As IProfitData, ByRef fLongNet As Single, ByRef fShortNet As Single, ByRef nLongBars As Integer, ByRef nShortBars As Integer)
        Dim nBars As Integer

        If anTBO Is Nothing OrElse nExitRec >= anTBO.Length Then nBars = nExitRec - nEntryRec Else nBars = anTBO(nExitRec) - anTBO(nEntryRec)
        If nBars <= 0 Then nBars = 1
        tProfit.Calculate(nBars, nNumBarsPerYear, oProfitData, 0, nSign, nEntryRec, afClose(nEntryRec), nExitRec, afClose(nExitRec))

        If nSign = enuSigSign.enuLong Then
            nNumLongs += 1
            If tProfit.fNet > 0 Then nNumProfLongs += 1
            fLongNet += tProfit.fPctNet
            nLongBars += nBars
        Else
            nNumShorts += 1
            If tProfit.fNet > 0 Then nNumProfShorts += 1
            fShortNet += tProfit.fPctNet
            nShortBars += nBars
        End If
        fTotalNet += tProfit.fPctNet
        nDaysInTrade += nBars
    End Sub

    ''' <summary>How far nNumProfitable winners out of nNumTrades trades stand from chance.</summary>
    ''' <remarks>The binomial z-score against a coin toss: (winners - trades/2) / (Sqrt(trades)/2); 0 without trades.</remarks>
    Public Shared Function SignificanceRating(ByVal nNumTrades As Integer, ByVal nNumProfitable As Integer) As Single
        If nNumTrades <= 0 Then Return 0
        Return CSng((2.0# * nNumProfitable - nNumTrades) / Math.Sqrt(nNumTrades))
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
    Private mfPriceAdjustment As Single = 1
    Private mfTypicalPrice As Single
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
    ''' <remarks>
    ''' The symbol's margin is the default margin (and makes the margin valid), its currency rate the default
    ''' exchange rate; a price factor, leverage or rate of 0 counts as 1. With bars in oDP the price
    ''' adjustment is worked out from its last close.
    ''' </remarks>
    Public Sub SetProfitData(ByVal oSymbol As INSSymbol, ByVal oDP As Object)
        Dim oNSDP As CNSDPBase

        If oSymbol Is Nothing Then Exit Sub
        mnSymbolType = oSymbol.SymbolType
        mnCurrencyIndicator = oSymbol.GlobalCurrencyIndicator
        mdPriceFactor = oSymbol.PriceFactor
        If mdPriceFactor <= 0 Then mdPriceFactor = 1
        mdLeverage = oSymbol.Leverage
        If mdLeverage <= 0 Then mdLeverage = 1
        mdPip = oSymbol.Pip
        mdSpread = oSymbol.Spread
        mdDefaultExchangeRate = oSymbol.CurrencyRate
        If mdDefaultExchangeRate <= 0 Then mdDefaultExchangeRate = 1
        mdExchangeRate = mdDefaultExchangeRate
        mdDefaultMargin = oSymbol.Margin
        mdMargin = mdDefaultMargin
        mbMarginValid = mdDefaultMargin > 0
        mfTypicalPrice = oSymbol.TypicalPrice

        oNSDP = TryCast(oDP, CNSDPBase)
        If Not oNSDP Is Nothing AndAlso oNSDP.NumRec > 0 Then CalculateAdjustments(oNSDP.Close(oNSDP.NumRec - 1))
    End Sub

    ''' <summary>The price adjustment of a close fClose for a symbol whose typical price is fTypicalPrice.</summary>
    ''' <remarks>The power of ten that brings fClose to the size of fTypicalPrice (1 when either is not above 0).</remarks>
    Public Function CalculatePriceAdjustment(ByVal fTypicalPrice As Single, ByVal fClose As Single) As Single
        If fTypicalPrice <= 0 Or fClose <= 0 Then Return 1
        Return CSng(10.0# ^ Math.Round(Math.Log10(CDbl(fTypicalPrice) / CDbl(fClose))))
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

    ''' <summary>True when a symbol type and a price factor are set (for forex also the currency indicator).</summary>
    Public Function IsValid() As Boolean Implements IProfitData.IsValid
        If mnSymbolType <= 0 Or mdPriceFactor <= 0 Or mdDefaultExchangeRate <= 0 Then Return False
        If IsForexType(mnSymbolType) And mnCurrencyIndicator = enuGlobalCurrencyIndicator.enuInvalid Then Return False
        Return True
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

    ''' <summary>The margin at the price dMarginPrice (with the exchange rate of that price) and then the exchange rate at dExchangeRatePrice.</summary>
    Public Sub Calculate(ByVal nMarginRecord As Integer, ByVal dMarginPrice As Double, ByVal nExchangeRateRecord As Integer, ByVal dExchangeRatePrice As Double) Implements IProfitData.Calculate
        SetExchangeRate(nMarginRecord, dMarginPrice)
        SetMargin(nMarginRecord, dMarginPrice)
        SetExchangeRate(nExchangeRateRecord, dExchangeRatePrice)
    End Sub

    ''' <remarks>
    ''' The callers hand the bar's price in the second argument. The symbol's own margin when it has one,
    ''' else the value of one contract at that price (price times price factor, in account currency for
    ''' forex) divided by the leverage.
    ''' </remarks>
    Public Function SetMargin(ByVal nRecord As Integer, ByVal dExchangeRate As Double) As Boolean Implements IProfitData.SetMargin
        Return CalcMargin(dExchangeRate)
    End Function

    Public Function SetMargin(ByVal dDate As Date, ByVal dExchangeRate As Double) As Boolean Implements IProfitData.SetMargin
        Return CalcMargin(dExchangeRate)
    End Function

    Private Function CalcMargin(ByVal dPrice As Double) As Boolean
        If mdDefaultMargin > 0 Then
            mdMargin = mdDefaultMargin
        Else
            mdMargin = Math.Abs(dPrice) * mdPriceFactor / CDbl(IIf(mdLeverage > 0, mdLeverage, 1))
            If IsForexType(mnSymbolType) And mdExchangeRate > 0 Then mdMargin /= mdExchangeRate
        End If
        mbMarginValid = mdMargin > 0
        Return mbMarginValid
    End Function

    ''' <remarks>
    ''' The callers hand the bar's price in the second argument. Forex quoted against the account currency
    ''' as base: the price (times the price adjustment); as counter: 1; else (cross or other types) the
    ''' default exchange rate.
    ''' </remarks>
    Public Function SetExchangeRate(ByVal nRecord As Integer, ByVal dExchangeRate As Double) As Boolean Implements IProfitData.SetExchangeRate
        Return CalcExchangeRate(dExchangeRate)
    End Function

    Public Function SetExchangeRate(ByVal dDate As Date, ByVal dExchangeRate As Double) As Boolean Implements IProfitData.SetExchangeRate
        Return CalcExchangeRate(dExchangeRate)
    End Function

    Private Function CalcExchangeRate(ByVal dPrice As Double) As Boolean
        If IsForexType(mnSymbolType) And mnCurrencyIndicator = enuGlobalCurrencyIndicator.enuGlobalCurrencyBase And dPrice > 0 Then
            mdExchangeRate = dPrice * CDbl(IIf(mfPriceAdjustment > 0, mfPriceAdjustment, 1))
        ElseIf IsForexType(mnSymbolType) And mnCurrencyIndicator = enuGlobalCurrencyIndicator.enuGlobalCurrencyCounter Then
            mdExchangeRate = 1
        Else
            mdExchangeRate = mdDefaultExchangeRate
        End If
        Return mdExchangeRate > 0
    End Function

    ''' <summary>The price adjustment of the symbol's typical price to the close fClose.</summary>
    Public Sub CalculateAdjustments(ByVal fClose As Single) Implements IProfitData.CalculateAdjustments
        mfPriceAdjustment = CalculatePriceAdjustment(mfTypicalPrice, fClose)
    End Sub

End Class
