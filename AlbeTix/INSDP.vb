' Declares a price data source for one symbol, country, exchange, symbol type, periodicity and
' compression. Bar fields are offered as whole arrays or per record, together with ATR values and
' a record search by date. It can also return other sources for a different timeframe or a
' different security.
Option Strict On
Imports System.Runtime.InteropServices

<Guid("66CBB3DA-7972-4CB8-B42E-22119AC27F3B")> _
Public Interface INSDP

    ''' <summary>
    ''' The whole-array properties expose a field at once, while the per-record properties below
    ''' take a record index lRec; NumRec gives the record count.
    ''' </summary>
    ReadOnly Property ArrOpen() As Single()
    ReadOnly Property ArrHigh() As Single()
    ReadOnly Property ArrLow() As Single()
    ReadOnly Property ArrClose() As Single()
    ReadOnly Property ArrVolume() As Single()
    ReadOnly Property ArrDate() As Date()

    ReadOnly Property High(ByVal lRec As Integer) As Single
    ReadOnly Property Low(ByVal lRec As Integer) As Single
    ReadOnly Property Close(ByVal lRec As Integer) As Single
    ReadOnly Property Volume(ByVal lRec As Integer) As Single
    ReadOnly Property [Date](ByVal lRec As Integer) As Date
    ReadOnly Property ATR(ByVal lRec As Integer) As Single
    ''' <summary>
    ''' ATREx adds a period count, whereas ATR takes only the record.
    ''' </summary>
    ReadOnly Property ATREx(ByVal lRec As Integer, ByVal lPeriods As Integer) As Single

    ''' <summary>
    ''' GetDP takes no symbol, only a confirmation type, periodicity and compression, while GetDPEx
    ''' names the security explicitly; both return another INSDP.
    ''' </summary>
    Function GetDP(ByVal nType As enuDPConfirmation, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As INSDP
    Function GetDPEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                     ByVal nSymbolType As enuSymbolType, _
                     ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As INSDP

    ''' <summary>
    ''' Returns an Integer record index for a date, the same index type that lRec uses.
    ''' </summary>
    Function FindRecordByDate(ByVal dDate As Date) As Integer

    ReadOnly Property ArrOpenInt() As Single()
    ReadOnly Property OpenInt(ByVal lRec As Integer) As Single

    ReadOnly Property Symbol() As String
    ReadOnly Property Country() As String
    ReadOnly Property Exchange() As String
    ReadOnly Property SymbolType() As enuSymbolType
    ReadOnly Property Periodicity() As enuPeriodicity
    ReadOnly Property Compression() As Short
    ReadOnly Property NumRec() As Integer
    ReadOnly Property Open(ByVal lRec As Integer) As Single
    ''' <summary>
    ''' TickSize is a Double while the bar prices are Single.
    ''' </summary>
    ReadOnly Property TickSize() As Double

End Interface
