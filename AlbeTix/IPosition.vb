' Declares a position for one account and security: entry and exit data, pending and closeable
' quantities, profit and loss, and an ordered list of transactions. Transactions are appended with
' AddTransaction and then addressed by an integer number in EditTransaction and DeleteTransaction.
' They are read back through Transaction, Transactions and NumTransactions. Inheriting IComparable
' lets positions be sorted with the framework's standard sort routines.
Option Strict On
Option Explicit On


<System.Runtime.InteropServices.Guid("72A00A70-EE9B-499B-A265-681FB178253F")> _
Public Interface IPosition
    Inherits IComparable

#Region "Methods"
    ''' <summary>
    ''' Clone yields a new IPosition, whereas CopyProperties returns nothing and takes a source, so
    ''' it writes into an existing object that other holders already reference.
    ''' </summary>
    Function Clone() As IPosition
    Sub CopyProperties(ByVal oPositionSource As IPosition)
    Sub AddTransaction(ByVal dTransDate As Date, _
                  ByVal nOrderAction As IOrder.enuOrderAction, _
                  ByVal nOrderType As IOrder.enuOrderType, _
                  ByVal fQuantity As Single, _
                  ByVal dPrice As Double, _
                  ByVal dCommission As Double, _
                  ByVal dAmount As Double)

    ''' <summary>
    ''' Takes the same fields as AddTransaction, plus the number of the transaction to overwrite.
    ''' </summary>
    Sub EditTransaction(ByVal nTransNumber As Integer, _
                      ByVal dTransDate As Date, _
                      ByVal nOrderAction As IOrder.enuOrderAction, _
                      ByVal nOrderType As IOrder.enuOrderType, _
                      ByVal fQuantity As Single, _
                      ByVal dPrice As Double, _
                      ByVal dCommission As Double, _
                      ByVal dAmount As Double)

    Sub DeleteTransaction(ByVal nTransNumber As Integer)

#End Region

#Region "Properties"
    Property AccountName() As String
    Property Symbol() As String
    Property Country() As String
    Property Exchange() As String
    Property SymbolType() As enuSymbolType

    Property PriceFactor() As Double
    Property Margin() As Double
    Property Advisor() As Integer
    Property Memo() As String

    Property Periodicity() As enuPeriodicity
    Property Compression() As Short

    Property EntryDate() As Date
    Property ExitDate() As Date
    Property EntryPrice() As Double
    Property ExitPrice() As Double
    Property BarEntryDate() As Date
    Property BarExitDate() As Date
    Property LastPrice() As Double
    ''' <summary>
    ''' Quantities are Single while prices and money values are Double, so arithmetic that mixes
    ''' them widens to Double.
    ''' </summary>
    Property AggregateQuantity() As Single
    Property CloseableQuantity() As Single
    Property PendingBuyQuantity() As Single
    Property PendingSellQuantity() As Single
    Property BarsInTrade() As Integer

    Property OrderPrice() As Double
    Property CurrentPL() As Double
    Property RealizedPL() As Double
    Property CurrentCommission() As Double

    ReadOnly Property NumTransactions() As Integer
    ''' <summary>
    ''' Marked Default, so a position can be indexed directly as oPosition(n) in VB.
    ''' </summary>
    Default ReadOnly Property Transaction(ByVal nIndex As Integer) As TypePositionTransaction
    ReadOnly Property Transactions() As TypePositionTransaction()

#End Region

#Region "Structure"
    ''' <summary>
    ''' Each field matches one parameter of AddTransaction and EditTransaction, so a new field needs
    ''' those signatures kept aligned.
    ''' </summary>
    <System.Runtime.InteropServices.Guid("A7899C55-AB97-46A1-BA03-14462A4D38B7")> _
    Structure TypePositionTransaction
        Public dTransDate As Date
        Public nOrderAction As IOrder.enuOrderAction
        Public nOrderType As IOrder.enuOrderType
        Public fQuantity As Single
        Public dPrice As Double
        Public dCommission As Double
        Public dAmount As Double
    End Structure
#End Region

End Interface
