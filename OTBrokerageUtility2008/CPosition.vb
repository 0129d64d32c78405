' Holds one trading position for an account and instrument (account, symbol, country, exchange and
' symbol type), with its prices, quantities, dates, profit and loss figures and a growable array
' of transactions. Apart from InitializeLifetimeService and CompareTo, every member is a private
' implementation of the AlbeTix IPosition interface, so callers reach it only through that
' interface. Clone writes through the property setters and rebuilds transactions with
' AddTransaction, so string and date normalisation runs again on each copy. Because the class
' derives from MarshalByRefObject, instances can be used across remoting boundaries with a lease
' that never expires.
Imports AlbeTix
Public Class CPosition
    Inherits System.MarshalByRefObject
    Implements AlbeTix.IPosition

    ''' <summary>
    ''' This field and the next four are the identity fields that CPositionCollection joins into its
    ''' dictionary key. CompareTo also checks them, among its other fields.
    ''' </summary>
    Private msAccountName As String
    Private msSymbol As String
    Private msCountry As String
    Private msExchange As String
    Private mnSymbolType As AlbeTix.enuSymbolType
    Private mdPriceFactor As Double
    Private mdMargin As Double
    Private msMemo As String
    Private mnAdvisor As Integer
    Private mnPeriodicity As AlbeTix.enuPeriodicity
    Private mnCompression As Short
    Private mdEntryDate As Date
    Private mdExitDate As Date
    Private mdBarEntryDate As Date
    Private mdBarExitDate As Date
    ''' <summary>
    ''' Quantities are held as Single, while prices, profit and loss and commission are held as
    ''' Double. All of them start at zero for a new position.
    ''' </summary>
    Private mfAggregateQuantity As Single
    ''' <summary>
    ''' CPositionCollection classifies a position by this value. It counts a position as long when
    ''' the value is above zero, and as active when the value is nonzero. It counts a position as
    ''' pending when the value is zero and either pending quantity is nonzero.
    ''' </summary>
    Private mfCloseableQuantity As Single
    Private mdEntryPrice As Double
    Private mdExitPrice As Double
    Private mdLastPrice As Double
    Private mfPendingBuyQuantity As Single
    Private mfPendingSellQuantity As Single
    Private mdCurrentPL As Double
    Private mdRealizedPL As Double
    Private mdCurrentCommission As Double
    Private mdOrderPrice As Double
    Private mnBarsInTrade As Integer
    ''' <summary>
    ''' Starts with zero elements. AddTransaction, DeleteTransaction and NumTransactions read its
    ''' Length, so it must always exist.
    ''' </summary>
    Private matTransactions(-1) As AlbeTix.IPosition.TypePositionTransaction

    ''' <summary>
    ''' Returning Nothing instead of a lease gives this instance an unlimited remoting lifetime. A
    ''' remote proxy keeps working without lease renewal until the hosting application domain
    ''' unloads.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Const THIS_PROC As String = "InitializeLifetimeService"
        Dim sNativeInfo As String = String.Empty
        'Catch any native Win32 structured exceptions (ie. Access Violations) that will not be caught by the VB.NET
        'Try..Catch constructs.
        Try
            'Remote call support
            Return Nothing
        Catch exThis As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Orders positions by checking all 27 scalar fields in a fixed sequence and returning the
    ''' first nonzero result; the transactions are never compared. Each step calls the argument's
    ''' value's CompareTo with this instance's value, so the sign is taken from the argument's side.
    ''' For example, if the other AccountName is "B" and this one is "A", the result is positive.
    ''' </summary>
    Public Function CompareTo(ByVal oObject As Object) As Integer Implements IComparable.CompareTo
        Const THIS_PROC As String = "CompareTo"
        Dim sNativeInfo As String = String.Empty
        'Catch any native Win32 structured exceptions (ie. Access Violations) that will not be caught by the VB.NET
        'Try..Catch constructs.
        Try
Start:
            ' A missing argument, or one that is not an IPosition, sorts as -1 instead of raising
            ' an error.
            If oObject Is Nothing Then
                CompareTo = -1
                GoTo Done
            End If

            If Not TypeOf (oObject) Is IPosition Then
                CompareTo = -1
                GoTo Done
            End If

            Dim oPosition As IPosition = DirectCast(oObject, IPosition)
            Dim nResult As Integer

            ' String fields use String.CompareTo, which is culture-sensitive and treats case
            ' differences as unequal. CPositionCollection.IndexOfPosition compares the same fields
            ' with a text comparison that ignores case.
            nResult = oPosition.AccountName.CompareTo(Me.msAccountName)
            If nResult <> 0 Then
                CompareTo = nResult
                GoTo Done
            End If
            ' Equal values give 0 and fall through to the next field. For example, two aggregate
            ' quantities of 100 leave BarEntryDate to decide.
            nResult = oPosition.AggregateQuantity.CompareTo(Me.mfAggregateQuantity)
            If nResult <> 0 Then
                CompareTo = nResult
                GoTo Done
            End If
            nResult = oPosition.BarEntryDate.CompareTo(Me.mdBarEntryDate)
            If nResult <> 0 Then
                CompareTo = nResult
                GoTo Done
            End If
            nResult = oPosition.BarExitDate.CompareTo(Me.mdBarExitDate)
            If nResult <> 0 Then
                CompareTo = nResult
                GoTo Done
            End If
            nResult = oPosition.BarsInTrade.CompareTo(Me.mnBarsInTrade)
            If nResult <> 0 Then
                CompareTo = nResult
                GoTo Done
            End If
            nResult = oPosition.CloseableQuantity.CompareTo(Me.mfCloseableQuantity)
            If nResult <> 0 Then
                CompareTo = nResult
                GoTo Done
            End If
            nResult = oPosition.Compression.CompareTo(Me.mnCompression)
            If nResult <> 0 Then
                CompareTo = nResult
                GoTo Done
            End If
            nResult = oPosition.Country.CompareTo(Me.msCountry)
            If nResult <> 0 Then
                CompareTo = nResult
                GoTo Done
            End If
            nResult = oPosition.CurrentCommission.CompareTo(Me.mdCurrentCommission)
            If nResult <> 0 Then
                CompareTo = nResult
                GoTo Done
            End If
            nResult = oPosition.CurrentPL.CompareTo(Me.mdCurrentPL)
            If nResult <> 0 Then
                CompareTo = nResult
                GoTo Done
            End If
            nResult = oPosition.EntryDate.CompareTo(Me.mdEntryDate)
            If nResult <> 0 Then
                CompareTo = nResult
                GoTo Done
            End If
            nResult = oPosition.EntryPrice.CompareTo(Me.mdEntryPrice)
            If nResult <> 0 Then
                CompareTo = nResult
                GoTo Done
            End If
            nResult = oPosition.Exchange.CompareTo(Me.msExchange)
            If nResult <> 0 Then
                CompareTo = nResult
                GoTo Done
            End If
            nResult = oPosition.ExitDate.CompareTo(Me.mdExitDate)
            If nResult <> 0 Then
                CompareTo = nResult
                GoTo Done
            End If
            nResult = oPosition.ExitPrice.CompareTo(Me.mdExitPrice)
            If nResult <> 0 Then
                CompareTo = nResult
                GoTo Done
            End If
            nResult = oPosition.LastPrice.CompareTo(Me.mdLastPrice)
            If nResult <> 0 Then
                CompareTo = nResult
                GoTo Done
            End If
            nResult = oPosition.Margin.CompareTo(Me.mdMargin)
            If nResult <> 0 Then
                CompareTo = nResult
                GoTo Done
            End If
            nResult = oPosition.Memo.CompareTo(Me.msMemo)
            If nResult <> 0 Then
                CompareTo = nResult
                GoTo Done
            End If
            nResult = oPosition.Advisor.CompareTo(Me.mnAdvisor)
            If nResult <> 0 Then
                CompareTo = nResult
                GoTo Done
            End If
            nResult = oPosition.OrderPrice.CompareTo(Me.mdOrderPrice)
            If nResult <> 0 Then
                CompareTo = nResult
                GoTo Done
            End If
            nResult = oPosition.PendingBuyQuantity.CompareTo(Me.mfPendingBuyQuantity)
            If nResult <> 0 Then
                CompareTo = nResult
                GoTo Done
            End If
            nResult = oPosition.PendingSellQuantity.CompareTo(Me.mfPendingSellQuantity)
            If nResult <> 0 Then
                CompareTo = nResult
                GoTo Done
            End If
            nResult = oPosition.Periodicity.CompareTo(Me.mnPeriodicity)
            If nResult <> 0 Then
                CompareTo = nResult
                GoTo Done
            End If
            nResult = oPosition.PriceFactor.CompareTo(Me.mdPriceFactor)
            If nResult <> 0 Then
                CompareTo = nResult
                GoTo Done
            End If
            nResult = oPosition.RealizedPL.CompareTo(Me.mdRealizedPL)
            If nResult <> 0 Then
                CompareTo = nResult
                GoTo Done
            End If
            nResult = oPosition.Symbol.CompareTo(Me.msSymbol)
            If nResult <> 0 Then
                CompareTo = nResult
                GoTo Done
            End If
            ' This is the last field checked, so its result is returned directly. A 0 here means
            ' every one of the 27 fields matched.
            nResult = oPosition.SymbolType.CompareTo(Me.mnSymbolType)
            CompareTo = nResult

' Every early exit jumps here, with the function value already set.
Done:
            Exit Function
        Catch exThis As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Builds the copy through the new object's property setters rather than its fields. A string
    ''' field never assigned here (still Nothing) becomes an empty string in the copy, except
    ''' AccountName, and each date passes through CDBUtils.CleanDate again.
    ''' </summary>
    Private Function Clone() As AlbeTix.IPosition Implements AlbeTix.IPosition.Clone
        Dim oPosition As CPosition = New CPosition
        oPosition.AccountName = Me.msAccountName
        oPosition.Symbol = Me.msSymbol
        oPosition.Country = Me.msCountry
        oPosition.Exchange = Me.msExchange
        oPosition.SymbolType = Me.mnSymbolType
        oPosition.PriceFactor = Me.mdPriceFactor
        oPosition.Margin = Me.mdMargin
        oPosition.Memo = Me.msMemo
        oPosition.Advisor = Me.mnAdvisor
        oPosition.Periodicity = Me.mnPeriodicity
        oPosition.Compression = Me.mnCompression
        oPosition.BarsInTrade = Me.mnBarsInTrade
        oPosition.AggregateQuantity = Me.mfAggregateQuantity
        oPosition.CloseableQuantity = Me.mfCloseableQuantity
        oPosition.CurrentPL = Me.mdCurrentPL
        oPosition.BarEntryDate = Me.mdBarEntryDate
        oPosition.BarExitDate = Me.mdBarExitDate
        oPosition.EntryDate = Me.mdEntryDate
        oPosition.EntryPrice = Me.mdEntryPrice
        oPosition.ExitDate = Me.mdExitDate
        oPosition.ExitPrice = Me.mdExitPrice
        oPosition.LastPrice = Me.mdLastPrice
        oPosition.OrderPrice = Me.mdOrderPrice
        oPosition.PendingBuyQuantity = Me.mfPendingBuyQuantity
        oPosition.PendingSellQuantity = Me.mfPendingSellQuantity
        oPosition.RealizedPL = Me.mdRealizedPL
        oPosition.CurrentCommission = Me.mdCurrentCommission

        ' Transactions are re-added one by one in their existing order, so the copy owns a
        ' separate array. An empty array skips the loop.
        If Not Me.matTransactions Is Nothing Then
            If Me.matTransactions.Length > 0 Then
                Dim oTrans As AlbeTix.IPosition.TypePositionTransaction
                For Each oTrans In Me.matTransactions
                    oPosition.AddTransaction(oTrans.dTransDate, oTrans.nOrderAction, oTrans.nOrderType, oTrans.fQuantity, oTrans.dPrice, oTrans.dCommission, oTrans.dAmount)
                Next
            End If
        End If

        Clone = oPosition
    End Function

    ''' <summary>
    ''' Writes the source's values straight into the fields, bypassing the setters, so strings and
    ''' dates are stored exactly as the source reports them. The source can be any IPosition
    ''' implementation, not only a CPosition.
    ''' </summary>
    Private Sub CopyProperties(ByVal oPositionSource As IPosition) Implements IPosition.CopyProperties
        Me.msAccountName = oPositionSource.AccountName
        Me.msSymbol = oPositionSource.Symbol
        Me.msCountry = oPositionSource.Country
        Me.msExchange = oPositionSource.Exchange
        Me.mnSymbolType = oPositionSource.SymbolType
        Me.mdPriceFactor = oPositionSource.PriceFactor
        Me.mdMargin = oPositionSource.Margin
        Me.msMemo = oPositionSource.Memo
        Me.mnAdvisor = oPositionSource.Advisor
        Me.mnPeriodicity = oPositionSource.Periodicity
        Me.mnCompression = oPositionSource.Compression
        Me.mfAggregateQuantity = oPositionSource.AggregateQuantity
        Me.mfCloseableQuantity = oPositionSource.CloseableQuantity
        Me.mfPendingBuyQuantity = oPositionSource.PendingBuyQuantity
        Me.mfPendingSellQuantity = oPositionSource.PendingSellQuantity
        Me.mdBarEntryDate = oPositionSource.BarEntryDate
        Me.mdBarExitDate = oPositionSource.BarExitDate
        Me.mdEntryDate = oPositionSource.EntryDate
        Me.mdEntryPrice = oPositionSource.EntryPrice
        Me.mdExitDate = oPositionSource.ExitDate
        Me.mdExitPrice = oPositionSource.ExitPrice
        Me.mdLastPrice = oPositionSource.LastPrice
        Me.mnBarsInTrade = oPositionSource.BarsInTrade
        Me.mdRealizedPL = oPositionSource.RealizedPL
        Me.mdCurrentPL = oPositionSource.CurrentPL
        Me.mdOrderPrice = oPositionSource.OrderPrice
        Me.mdCurrentCommission = oPositionSource.CurrentCommission

        ' Emptying the array first makes the source's transactions replace the existing list
        ' instead of being appended to it.
        ReDim Me.matTransactions(-1)

        ' Each transaction is re-added through AddTransaction, so its date is cleaned and this
        ' position's array stays separate from the source's.
        If oPositionSource.NumTransactions > 0 Then
            Dim oTrans As IPosition.TypePositionTransaction
            For Each oTrans In oPositionSource.Transactions
                Me.AddTransaction(oTrans.dTransDate, oTrans.nOrderAction, oTrans.nOrderType, oTrans.fQuantity, oTrans.dPrice, oTrans.dCommission, oTrans.dAmount)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Appends one transaction at the end and cleans its date with CDBUtils.CleanDate. The array
    ''' grows by exactly one element per call, so adding n transactions reallocates it n times.
    ''' </summary>
    Private Sub AddTransaction(ByVal dTransDate As Date, ByVal nOrderAction As IOrder.enuOrderAction, ByVal nOrderType As IOrder.enuOrderType, ByVal fQuantity As Single, ByVal dPrice As Double, ByVal dCommission As Double, ByVal dAmount As Double) Implements IPosition.AddTransaction
        Dim oTran As IPosition.TypePositionTransaction
        oTran = New IPosition.TypePositionTransaction
        oTran.dTransDate = CDBUtils.CleanDate(dTransDate)
        oTran.nOrderAction = nOrderAction
        oTran.nOrderType = nOrderType
        oTran.fQuantity = fQuantity
        oTran.dPrice = dPrice
        oTran.dCommission = dCommission
        oTran.dAmount = dAmount

        ' Using the current Length as the new upper bound adds one slot. For example, an empty
        ' array (Length 0) becomes one element at index 0, which the next line fills.
        ReDim Preserve Me.matTransactions(Me.matTransactions.Length)

        Me.matTransactions(Me.matTransactions.Length - 1) = oTran
    End Sub

    ''' <summary>
    ''' Replaces the whole transaction at the zero-based nTransNumber with a freshly built one,
    ''' whose date is cleaned the same way AddTransaction cleans dates. The array length does not
    ''' change. An index outside 0 to NumTransactions - 1 raises IndexOutOfRangeException.
    ''' </summary>
    Private Sub EditTransaction(ByVal nTransNumber As Integer, ByVal dTransDate As Date, ByVal nOrderAction As IOrder.enuOrderAction, ByVal nOrderType As IOrder.enuOrderType, ByVal fQuantity As Single, ByVal dPrice As Double, ByVal dCommission As Double, ByVal dAmount As Double) Implements IPosition.EditTransaction
        Dim oTran As IPosition.TypePositionTransaction
        oTran = New IPosition.TypePositionTransaction
        oTran.dTransDate = CDBUtils.CleanDate(dTransDate)
        oTran.nOrderAction = nOrderAction
        oTran.nOrderType = nOrderType
        oTran.fQuantity = fQuantity
        oTran.dPrice = dPrice
        oTran.dCommission = dCommission
        oTran.dAmount = dAmount

        Me.matTransactions(nTransNumber) = oTran
    End Sub

    ''' <summary>
    ''' Removes the transaction at nTransNumber by shifting every later element down one slot, then
    ''' dropping the final slot. For example, with 3 transactions and nTransNumber 0, elements 1 and
    ''' 2 move to 0 and 1 and two elements remain. The index must lie within the current array.
    ''' </summary>
    Private Sub DeleteTransaction(ByVal nTransNumber As Integer) Implements IPosition.DeleteTransaction
        Dim nIndex As Integer

        For nIndex = nTransNumber To Me.matTransactions.Length - 2
            Me.matTransactions(nIndex) = Me.matTransactions(nIndex + 1)
        Next
        ' Upper bound Length - 2 makes the array one element shorter. Deleting the last element
        ' runs the loop zero times, so only this shrink takes effect.
        ReDim Preserve Me.matTransactions(Me.matTransactions.Length - 2)
    End Sub

    ''' <summary>
    ''' Symbol, Country, Exchange and Memo store an empty string when assigned Nothing, so a value
    ''' set through them is never Nothing.
    ''' </summary>
    Private Property Symbol() As String Implements AlbeTix.IPosition.Symbol
        Get
            Symbol = Me.msSymbol
        End Get
        Set(ByVal lValue As String)
            If lValue IsNot Nothing Then
                Me.msSymbol = lValue
            Else
                Me.msSymbol = ""
            End If
        End Set
    End Property

    Private Property Country() As String Implements AlbeTix.IPosition.Country
        Get
            Country = Me.msCountry
        End Get
        Set(ByVal lValue As String)
            If lValue IsNot Nothing Then
                Me.msCountry = lValue
            Else
                Me.msCountry = ""
            End If
        End Set
    End Property

    Private Property Exchange() As String Implements AlbeTix.IPosition.Exchange
        Get
            Exchange = Me.msExchange
        End Get
        Set(ByVal lValue As String)
            If lValue IsNot Nothing Then
                Me.msExchange = lValue
            Else
                Me.msExchange = ""
            End If
        End Set
    End Property

    Private Property SymbolType() As AlbeTix.enuSymbolType Implements AlbeTix.IPosition.SymbolType
        Get
            SymbolType = Me.mnSymbolType
        End Get
        Set(ByVal lValue As AlbeTix.enuSymbolType)
            Me.mnSymbolType = lValue
        End Set
    End Property

    Private Property PriceFactor() As Double Implements AlbeTix.IPosition.PriceFactor
        Get
            PriceFactor = Me.mdPriceFactor
        End Get
        Set(ByVal lValue As Double)
            Me.mdPriceFactor = lValue
        End Set
    End Property

    Private Property Margin() As Double Implements AlbeTix.IPosition.Margin
        Get
            Margin = Me.mdMargin
        End Get
        Set(ByVal lValue As Double)
            Me.mdMargin = lValue
        End Set
    End Property

    Private Property Memo() As String Implements AlbeTix.IPosition.Memo
        Get
            Memo = Me.msMemo

        End Get
        Set(ByVal lValue As String)
            If lValue IsNot Nothing Then
                Me.msMemo = lValue
            Else
                Me.msMemo = ""
            End If
        End Set
    End Property

    Private Property Advisor() As Integer Implements AlbeTix.IPosition.Advisor
        Get
            Advisor = Me.mnAdvisor
        End Get
        Set(ByVal lValue As Integer)
            Me.mnAdvisor = lValue
        End Set
    End Property

    Private Property Periodicity() As AlbeTix.enuPeriodicity Implements AlbeTix.IPosition.Periodicity
        Get
            Periodicity = Me.mnPeriodicity
        End Get
        Set(ByVal lValue As AlbeTix.enuPeriodicity)
            Me.mnPeriodicity = lValue
        End Set
    End Property

    Private Property Compression() As Short Implements AlbeTix.IPosition.Compression
        Get
            Compression = Me.mnCompression
        End Get
        Set(ByVal lValue As Short)
            Me.mnCompression = lValue
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other string properties, this setter stores Nothing unchanged.
    ''' </summary>
    Private Property AccountName() As String Implements AlbeTix.IPosition.AccountName
        Get
            AccountName = Me.msAccountName
        End Get
        Set(ByVal lValue As String)
            Me.msAccountName = lValue
        End Set
    End Property

    ''' <summary>
    ''' This setter and the other three date setters store the result of CDBUtils.CleanDate rather
    ''' than the raw value. The same cleaning is applied to transaction dates.
    ''' </summary>
    Private Property EntryDate() As Date Implements AlbeTix.IPosition.EntryDate
        Get
            EntryDate = Me.mdEntryDate
        End Get
        Set(ByVal lValue As Date)
            Me.mdEntryDate = CDBUtils.CleanDate(lValue)
        End Set
    End Property

    Private Property ExitDate() As Date Implements AlbeTix.IPosition.ExitDate
        Get
            ExitDate = Me.mdExitDate
        End Get
        Set(ByVal lValue As Date)
            Me.mdExitDate = CDBUtils.CleanDate(lValue)
        End Set
    End Property

    Private Property BarEntryDate() As Date Implements AlbeTix.IPosition.BarEntryDate
        Get
            BarEntryDate = Me.mdBarEntryDate
        End Get
        Set(ByVal lValue As Date)
            Me.mdBarEntryDate = CDBUtils.CleanDate(lValue)
        End Set
    End Property

    Private Property BarExitDate() As Date Implements AlbeTix.IPosition.BarExitDate
        Get
            BarExitDate = Me.mdBarExitDate
        End Get
        Set(ByVal lValue As Date)
            Me.mdBarExitDate = CDBUtils.CleanDate(lValue)
        End Set
    End Property

    Private Property AggregateQuantity() As Single Implements AlbeTix.IPosition.AggregateQuantity
        Get
            AggregateQuantity = Me.mfAggregateQuantity
        End Get
        Set(ByVal lValue As Single)
            Me.mfAggregateQuantity = lValue
        End Set
    End Property

    Private Property CloseableQuantity() As Single Implements AlbeTix.IPosition.CloseableQuantity
        Get
            CloseableQuantity = Me.mfCloseableQuantity
        End Get
        Set(ByVal lValue As Single)
            Me.mfCloseableQuantity = lValue
        End Set
    End Property

    Private Property EntryPrice() As Double Implements AlbeTix.IPosition.EntryPrice
        Get
            EntryPrice = Me.mdEntryPrice
        End Get
        Set(ByVal lValue As Double)
            Me.mdEntryPrice = lValue
        End Set
    End Property

    Private Property ExitPrice() As Double Implements AlbeTix.IPosition.ExitPrice
        Get
            ExitPrice = Me.mdExitPrice
        End Get
        Set(ByVal lValue As Double)
            Me.mdExitPrice = lValue
        End Set
    End Property

    Private Property LastPrice() As Double Implements AlbeTix.IPosition.LastPrice
        Get
            LastPrice = Me.mdLastPrice
        End Get
        Set(ByVal lValue As Double)
            Me.mdLastPrice = lValue
        End Set
    End Property

    Private Property PendingBuyQuantity() As Single Implements AlbeTix.IPosition.PendingBuyQuantity
        Get
            PendingBuyQuantity = Me.mfPendingBuyQuantity
        End Get
        Set(ByVal lValue As Single)
            Me.mfPendingBuyQuantity = lValue
        End Set
    End Property

    Private Property PendingSellQuantity() As Single Implements AlbeTix.IPosition.PendingSellQuantity
        Get
            PendingSellQuantity = Me.mfPendingSellQuantity
        End Get
        Set(ByVal lValue As Single)
            Me.mfPendingSellQuantity = lValue
        End Set
    End Property

    Private Property BarsInTrade() As Integer Implements AlbeTix.IPosition.BarsInTrade
        Get
            BarsInTrade = Me.mnBarsInTrade
        End Get
        Set(ByVal lValue As Integer)
            Me.mnBarsInTrade = lValue
        End Set
    End Property

    Private Property OrderPrice() As Double Implements AlbeTix.IPosition.OrderPrice
        Get
            OrderPrice = Me.mdOrderPrice
        End Get
        Set(ByVal lValue As Double)
            Me.mdOrderPrice = lValue
        End Set
    End Property

    Private Property CurrentPL() As Double Implements AlbeTix.IPosition.CurrentPL
        Get
            CurrentPL = Me.mdCurrentPL
        End Get
        Set(ByVal lValue As Double)
            Me.mdCurrentPL = lValue
        End Set
    End Property

    Private Property RealizedPL() As Double Implements AlbeTix.IPosition.RealizedPL
        Get
            RealizedPL = Me.mdRealizedPL
        End Get
        Set(ByVal lValue As Double)
            Me.mdRealizedPL = lValue
        End Set
    End Property

    Private Property CurrentCommission() As Double Implements AlbeTix.IPosition.CurrentCommission
        Get
            CurrentCommission = Me.mdCurrentCommission
        End Get
        Set(ByVal lValue As Double)
            Me.mdCurrentCommission = lValue
        End Set
    End Property

    ''' <summary>
    ''' Reads the internal array's length, which is 0 for a new position because the array starts
    ''' empty.
    ''' </summary>
    Private ReadOnly Property NumTransactions() As Integer Implements AlbeTix.IPosition.NumTransactions
        Get
            NumTransactions = Me.matTransactions.Length
        End Get
    End Property

    ''' <summary>
    ''' Takes a zero-based index; an index outside the array raises IndexOutOfRangeException.
    ''' </summary>
    Private ReadOnly Property Transaction(ByVal nIndex As Integer) As AlbeTix.IPosition.TypePositionTransaction Implements AlbeTix.IPosition.Transaction
        Get
            Return Me.matTransactions(nIndex)
        End Get
    End Property

    ''' <summary>
    ''' Returns the internal array reference itself, so element changes made through it affect this
    ''' position. After the next AddTransaction or DeleteTransaction, the array a caller already
    ''' holds is no longer the one in use, because ReDim Preserve allocates a new array.
    ''' </summary>
    Private ReadOnly Property Transactions() As AlbeTix.IPosition.TypePositionTransaction() Implements AlbeTix.IPosition.Transactions
        Get
            Return Me.matTransactions
        End Get
    End Property

End Class
