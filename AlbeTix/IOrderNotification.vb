' Declares a read-write record of one order notification: account, four-part symbol key,
' periodicity, compression, date, profit and loss stop levels as Double, and an acknowledged flag.
' It inherits IComparable, so implementers must provide CompareTo(Object), which Array.Sort uses
' when sorting these without a comparer.
Imports System
Imports System.Runtime.InteropServices

<Guid("28EEE53B-15EF-47D7-8DF8-AE0137F64125")> _
Public Interface IOrderNotification
    Inherits IComparable

    Property AccountName() As String

    Property Symbol() As String

    Property Country() As String

    Property Exchange() As String

    Property SymbolType() As AlbeTix.enuSymbolType

    Property Periodicity() As AlbeTix.enuPeriodicity

    Property Compression() As Short

    ''' <summary>
    ''' Date is a VB keyword and type name, hence the brackets.
    ''' </summary>
    Property [Date]() As Date

    Property ProfitStopLevel() As Double

    Property LossStopLevel() As Double

    Property Acknowledged() As Boolean

End Interface
