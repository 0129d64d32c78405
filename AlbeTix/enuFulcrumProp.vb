''' <summary>
''' Numeric property identifiers for a fulcrum line, each set explicitly from 200 through 228 with
''' no gaps, and the Guid attribute gives the enum a fixed COM identity. The members run as width,
''' color and style triples for the trading cushion, the fulcrum cushion and the fulcrum line, then
''' dates and prices, then cushion amounts, units and activation flags.
''' </summary>
<System.Runtime.InteropServices.Guid("50C59EC1-4B0E-4040-912E-20A26A8FA03D")>
Public Enum enuFulcrumProp
    ''' <summary>
    ''' Callers hold these as plain numbers, so renumbering a member changes the meaning of any
    ''' stored or COM-passed value.
    ''' </summary>
    enuLinePropTradingCushionWidth = 200
    enuLinePropTradingCushionColor = 201
    enuLinePropTradingCushionStyle = 202
    enuLinePropFulcrumCushionWidth = 203
    enuLinePropFulcrumCushionColor = 204
    enuLinePropFulcrumCushionStyle = 205
    enuLinePropFulcrumWidth = 206
    enuLinePropFulcrumColor = 207
    enuLinePropFulcrumStyle = 208
    enuLinePropDate1 = 209
    enuLinePropDate2 = 210
    enuLinePropDateMid = 211
    enuLinePropPrice1 = 212
    enuLinePropPrice2 = 213
    enuLinePropPriceMid = 214
    enuLinePropTag = 215
    enuLinePropTradingCushion = 216
    enuLinePropFulcrumCushion = 217
    enuLinePropTradingCushionUnit = 218
    enuLinePropFulcrumCushionUnit = 219
    enuLinePropTradingCushionActive = 220
    enuLinePropFulcrumCushionActive = 221
    enuLinePropATRPeriods = 222
    enuLinePropTradeCondition = 223
    enuLinePropDateActivated = 224
    enuLinePropDateExpired = 225
    enuLinePropExpired = 226
    enuLinePropEditingTradingParams = 227
    enuLinePropEndTBO = 228
End Enum
