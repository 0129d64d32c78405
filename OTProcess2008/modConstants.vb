Option Strict Off
Option Explicit On

Imports AlbeTix

''' <summary>Constants the process library's files use.</summary>
Public Module modConstants

    Public Const Int_Neg_One As Integer = -1
    Public Const Int_Zero As Integer = 0
    Public Const Int_One As Integer = 1
    Public Const Float_Zero As Single = 0.0!
    Public ReadOnly Date0 As Date = Date.MinValue

    Public Const SYMBOLTYPE_STOCK As enuSymbolType = enuSymbolType.enuSymbolTypeStock
    Public Const SYMBOLTYPE_INDEX As enuSymbolType = enuSymbolType.enuSymbolTypeIndex
    Public Const SYMBOLTYPE_FUTURE_CONTRACT As enuSymbolType = enuSymbolType.enuSymbolTypeFuture
    Public Const SYMBOLTYPE_FUTURE_COMMODITY As enuSymbolType = enuSymbolType.enuSymbolTypeCommodity
    Public Const SYMBOLTYPE_FOREX As enuSymbolType = enuSymbolType.enuSymbolTypeForex
    ''' <summary>An indicator composite (eIC): built from other symbols' data, never loaded itself.</summary>
    Public Const SYMBOLTYPE_INDICATOR As enuSymbolType = enuSymbolType.eIC

    ''' <summary>How urgently a data change is passed on to the subscribers.</summary>
    Public Enum enuNotifyPriority
        Normal = 0
    End Enum

End Module
