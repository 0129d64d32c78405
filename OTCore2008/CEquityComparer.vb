Option Strict Off
Option Explicit On

Imports AlbeTix

''' <summary>The portfolio-simulation sort fields by the names the settings form lists.</summary>
Public Class CEquityComparer

    ''' <summary>
    ''' Each field's label passes through TL, so the text depends on the current translation, and
    ''' StringToPortSimCompareField compares against these same labels.
    ''' </summary>
    Public Shared Function PortSimCompareFieldToString(ByVal nField As enuPortSimCompareField) As String
        Select Case nField
            Case enuPortSimCompareField.enuNone : Return TL("(None)")
            Case enuPortSimCompareField.enuLongShort : Return TL("Long/Short")
            Case enuPortSimCompareField.enuSymbol : Return TL("Symbol")
            Case enuPortSimCompareField.enuExchange : Return TL("Exchange")
            Case enuPortSimCompareField.enuAdvisor : Return TL("Advisor")
            Case enuPortSimCompareField.enuBTHR : Return TL("Hit Rate")
            Case enuPortSimCompareField.enuBTAPR : Return TL("APR")
            Case enuPortSimCompareField.enuBTNumLongs : Return TL("Number of Longs")
            Case enuPortSimCompareField.enuBTNumShorts : Return TL("Number of Shorts")
            Case enuPortSimCompareField.enuBTNumTrades : Return TL("Number of Trades")
            Case enuPortSimCompareField.enuBTNumProfitableLongs : Return TL("Profitable Longs")
            Case enuPortSimCompareField.enuBTNumProfitableShorts : Return TL("Profitable Shorts")
            Case enuPortSimCompareField.enuBTNumProfitableTrades : Return TL("Profitable Trades")
            Case enuPortSimCompareField.enuBTNetProfit : Return TL("Net Profit")
            Case enuPortSimCompareField.enuBTAvgProfitPerTrade : Return TL("Average Profit per Trade")
            Case enuPortSimCompareField.enuBTNumDaysInTrade : Return TL("Days in Trade")
            Case enuPortSimCompareField.enuStrategy : Return TL("Strategy")
            Case enuPortSimCompareField.eAlgoValue : Return TL("Algorithm Value")
            ' A value without its own case comes back as its number in text: a value of 42 would
            ' give "42".
            Case Else : Return CStr(CInt(nField))
        End Select
    End Function

    ''' <summary>The field whose name is sText (case ignored); eNone for any other text.</summary>
    Public Shared Function StringToPortSimCompareField(ByVal sText As String) As enuPortSimCompareField
        ' Every integer from enuNone up to eAlgoValue is rendered and compared, case ignored, and
        ' the first match wins. Because unlisted values in that range render as digits, numeric
        ' text can also match one of them.
        For nField As enuPortSimCompareField = enuPortSimCompareField.enuNone To enuPortSimCompareField.eAlgoValue
            ' The label is built again on each pass, so matching follows the same translation that
            ' the settings form showed.
            If StrComp(PortSimCompareFieldToString(nField), sText, CompareMethod.Text) = 0 Then Return nField
        Next nField
        ' Reached when no value in the range has a label equal to sText.
        Return enuPortSimCompareField.eNone
    End Function

End Class
