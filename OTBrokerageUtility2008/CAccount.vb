' Holds the data of one trading account: identity and bank details, trading permissions,
' commission settings, current and morning balance figures, daily counters and a list of dated
' transactions. Almost every value lives in a private field behind a property that reads and
' writes it directly, and the string setters turn Nothing into an empty string. Clone and
' CopyProperties move every property value and rebuild the transaction list through
' AddTransaction. CompareTo orders two accounts field by field. Because the class inherits
' MarshalByRefObject, callers in another application domain reach an instance through a proxy
' rather than a copy.
Imports System.Runtime.InteropServices
Imports AlbeTix
Imports AlbeTix.modOTError

''' <summary>
''' CompareTo is bound to IComparable.CompareTo although only IAccount is listed here, so IAccount
''' itself must inherit IComparable for this class to build.
''' </summary>
Public Class CAccount
    Inherits MarshalByRefObject
    Implements AlbeTix.IAccount

#Region " Local Objects "
    ''' <summary>
    ''' msAccountName, msAccountNumber, msCustomerInfo, msBank and msBranch start as Nothing. Their
    ''' setters replace Nothing with an empty string, while CopyProperties assigns the source's
    ''' values straight into these fields without that check.
    ''' </summary>
    Private msAccountName As String
    Private msAccountNumber As String
    Private msCustomerInfo As String
    Private mnAccountType As IAccount.enuAccountType
    Private mbDefaultAccount As Boolean
    ''' <summary>
    ''' Only stored, copied and compared in this class; nothing here reads it to decide anything.
    ''' </summary>
    Private mbLoaded As Boolean
    Private mbPermedForEquities As Boolean
    Private mbPermedForFutures As Boolean
    Private mbPermedForForex As Boolean
    Private mbPermedForOptions As Boolean
    Private msBank As String
    Private msBranch As String
    ''' <summary>
    ''' Replaced only as a whole, by SetCommissions or CopyProperties. The Commissions property only
    ''' reads it, so this class offers no way to change a single commission setting.
    ''' </summary>
    Private mtCommissions As IAccount.TypeAccountCommission
    Private mdOpeningBalance As Double
    Private mdCredit As Double
    ''' <summary>
    ''' The Current and Morning figures, like the other Double fields, are plain stored values.
    ''' Nothing in this class computes one from another, so any relation between them is kept by the
    ''' callers that set them.
    ''' </summary>
    Private mdCurrentBP As Double
    Private mdCurrentCash As Double
    Private mdCurrentEquity As Double
    Private mdLongPositionsValue As Double
    Private mdShortPositionsValue As Double
    Private mdCurrentExcess As Double
    Private mdDailyRealizedPL As Double
    Private mdMargin As Double
    Private mdMorningBP As Double
    Private mdMorningCash As Double
    Private mdMorningEquity As Double
    Private mdMorningExcess As Double
    Private mdMorningOvernightBP As Double
    ''' <summary>
    ''' Held as a Single, unlike the Double money fields, so QuantityToday carries only about seven
    ''' significant digits.
    ''' </summary>
    Private mfQuantityToday As Single
    Private mbRequireNotificationConfirmation As Boolean
    Private mnTradesToday As Integer
    Private mnTaxType As IAccount.enuTaxType

    ''' <summary>
    ''' Transactions in insertion order, indexed from zero. AddTransaction grows the array by
    ''' one, DeleteTransaction shifts later entries down, and ClearTransactions leaves a
    ''' zero-length array, as a new account starts with.
    ''' </summary>
    Private matTransactions(-1) As IAccount.TypeAccountTransaction
#End Region

#Region " Property results "
    Public Property AccountType() As IAccount.enuAccountType Implements IAccount.AccountType
        Get
            Return mnAccountType
        End Get
        Set(ByVal Value As IAccount.enuAccountType)
            mnAccountType = Value
        End Set
    End Property

    Public Property DefaultAccount() As Boolean Implements IAccount.DefaultAccount
        Get
            Return mbDefaultAccount
        End Get
        Set(ByVal Value As Boolean)
            mbDefaultAccount = Value
        End Set
    End Property

    Public Property Bank() As String Implements IAccount.Bank
        Get
            Return msBank
        End Get
        Set(ByVal Value As String)
            ' Nothing is stored as an empty string, so once this has been set, readers such as
            ' CompareTo can call string methods on the value.
            If Value IsNot Nothing Then
                msBank = Value
            Else
                msBank = ""
            End If
        End Set
    End Property

    Public Property Branch() As String Implements IAccount.Branch
        Get
            Return msBranch
        End Get
        Set(ByVal Value As String)
            If Value IsNot Nothing Then
                msBranch = Value
            Else
                msBranch = ""
            End If
        End Set
    End Property

    Public Property Credit() As Double Implements IAccount.Credit
        Get
            Return mdCredit
        End Get
        Set(ByVal Value As Double)
            mdCredit = Value
        End Set
    End Property

    Public Property OpeningBalance() As Double Implements IAccount.OpeningBalance
        Get
            Dim sStack As String = String.Empty
            ' Only exceptions for which FilterNativeException returns True are caught, and the
            ' sStack text handed to it is appended after the managed stack trace in the log. When
            ' that happens, the getter falls out of the Try and returns 0, the Double default.
            Try
                Return mdOpeningBalance
            Catch excep As Exception When FilterNativeException(IntPtr.Zero, sStack)
                LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & _
                         "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
            End Try
        End Get
        Set(ByVal dOpeningBalance As Double)
            mdOpeningBalance = dOpeningBalance
        End Set
    End Property

    Public Property CurrentBP() As Double Implements IAccount.CurrentBP
        Get
            Return mdCurrentBP
        End Get
        Set(ByVal Value As Double)
            mdCurrentBP = Value
        End Set
    End Property

    Public Property CurrentCash() As Double Implements IAccount.CurrentCash
        Get
            Return mdCurrentCash
        End Get
        Set(ByVal Value As Double)
            mdCurrentCash = Value
        End Set
    End Property

    Public Property CurrentEquity() As Double Implements IAccount.CurrentEquity
        Get
            Return mdCurrentEquity
        End Get
        Set(ByVal Value As Double)
            mdCurrentEquity = Value
        End Set
    End Property

    Public Property LongPositionsValue() As Double Implements IAccount.LongPositionsValue
        Get
            Return mdLongPositionsValue
        End Get
        Set(ByVal Value As Double)
            mdLongPositionsValue = Value
        End Set
    End Property

    Public Property ShortPositionsValue() As Double Implements IAccount.ShortPositionsValue
        Get
            Return mdShortPositionsValue
        End Get
        Set(ByVal Value As Double)
            mdShortPositionsValue = Value
        End Set
    End Property


    Public Property CurrentExcess() As Double Implements IAccount.CurrentExcess
        Get
            Return mdCurrentExcess
        End Get
        Set(ByVal Value As Double)
            mdCurrentExcess = Value
        End Set
    End Property

    Public Property CustomerInfo() As String Implements IAccount.CustomerInfo
        Get
            Return msCustomerInfo
        End Get
        Set(ByVal Value As String)
            If Value IsNot Nothing Then
                msCustomerInfo = Value
            Else
                msCustomerInfo = ""
            End If
        End Set
    End Property

    Public Property Loaded() As Boolean Implements IAccount.Loaded
        Get
            Return mbLoaded
        End Get
        Set(ByVal Value As Boolean)
            mbLoaded = Value
        End Set
    End Property

    Public Property RealizedPL() As Double Implements IAccount.RealizedPL
        Get
            Return mdDailyRealizedPL
        End Get
        Set(ByVal Value As Double)
            mdDailyRealizedPL = Value
        End Set
    End Property

    Public Property RequireNotificationConfirmation() As Boolean _
                Implements IAccount.RequireNotificationConfirmation
        Get
            Return mbRequireNotificationConfirmation
        End Get
        Set(ByVal Value As Boolean)
            mbRequireNotificationConfirmation = Value
        End Set
    End Property

    Public Property TaxType() As IAccount.enuTaxType _
                Implements IAccount.TaxType
        Get
            Dim sStack As String = String.Empty
            ' Uses the same filtered catch and log as OpeningBalance. If an exception is logged,
            ' the getter returns the enumeration's zero value.
            Try
                Return mnTaxType
            Catch excep As Exception When FilterNativeException(IntPtr.Zero, sStack)
                LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & _
                         "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
            End Try
        End Get
        Set(ByVal nTaxType As IAccount.enuTaxType)
            mnTaxType = nTaxType
        End Set
    End Property

    Public Property Margin() As Double Implements IAccount.Margin
        Get
            Return mdMargin
        End Get
        Set(ByVal Value As Double)
            mdMargin = Value
        End Set
    End Property

    Public Property MorningBP() As Double Implements IAccount.MorningBP
        Get
            Return mdMorningBP
        End Get
        Set(ByVal Value As Double)
            mdMorningBP = Value
        End Set
    End Property

    Public Property MorningCash() As Double Implements IAccount.MorningCash
        Get
            Return mdMorningCash
        End Get
        Set(ByVal Value As Double)
            mdMorningCash = Value
        End Set
    End Property

    Public Property MorningEquity() As Double Implements IAccount.MorningEquity
        Get
            Return mdMorningEquity
        End Get
        Set(ByVal Value As Double)
            mdMorningEquity = Value
        End Set
    End Property

    Public Property MorningExcess() As Double Implements IAccount.MorningExcess
        Get
            Return mdMorningExcess
        End Get
        Set(ByVal Value As Double)
            mdMorningExcess = Value
        End Set
    End Property

    Public Property MorningOvernightBP() As Double Implements IAccount.MorningOvernightBP
        Get
            Return mdMorningOvernightBP
        End Get
        Set(ByVal Value As Double)
            mdMorningOvernightBP = Value
        End Set
    End Property

    Public Property AccountName() As String Implements IAccount.AccountName
        Get
            Return msAccountName
        End Get
        Set(ByVal Value As String)
            If Value IsNot Nothing Then
                msAccountName = Value
            Else
                msAccountName = ""
            End If
        End Set
    End Property

    Public Property AccountNumber() As String Implements IAccount.AccountNumber
        Get
            Return msAccountNumber
        End Get
        Set(ByVal Value As String)
            If Value IsNot Nothing Then
                msAccountNumber = Value
            Else
                msAccountNumber = ""
            End If
        End Set
    End Property

    Public Property QuantityToday() As Single Implements IAccount.QuantityToday
        Get
            Return mfQuantityToday
        End Get
        Set(ByVal Value As Single)
            mfQuantityToday = Value
        End Set
    End Property

    Public Property TradesToday() As Integer Implements IAccount.TradesToday
        Get
            Return mnTradesToday
        End Get
        Set(ByVal Value As Integer)
            mnTradesToday = Value
        End Set
    End Property

    Public Property PermedForEquities() As Boolean Implements IAccount.PermedForEquities
        Get
            Return mbPermedForEquities
        End Get
        Set(ByVal Value As Boolean)
            mbPermedForEquities = Value
        End Set
    End Property

    Public Property PermedForFutures() As Boolean Implements IAccount.PermedForFutures
        Get
            Return mbPermedForFutures
        End Get
        Set(ByVal Value As Boolean)
            mbPermedForFutures = Value
        End Set
    End Property

    Public Property PermedForForex() As Boolean Implements IAccount.PermedForForex
        Get
            Return mbPermedForForex
        End Get
        Set(ByVal Value As Boolean)
            mbPermedForForex = Value
        End Set
    End Property

    Public Property PermedForOptions() As Boolean Implements IAccount.PermedForOptions
        Get
            Dim sStack As String = String.Empty
            ' Uses the same filtered catch and log as OpeningBalance. If an exception is logged,
            ' the getter returns False.
            Try
                Return mbPermedForOptions
            Catch excep As Exception When FilterNativeException(IntPtr.Zero, sStack)
                LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & _
                         "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
            End Try
        End Get
        Set(ByVal bPermedForOptions As Boolean)
            mbPermedForOptions = bPermedForOptions
        End Set
    End Property

    ReadOnly Property Commissions() As IAccount.TypeAccountCommission _
                Implements IAccount.Commissions
        Get
            Return mtCommissions
        End Get
    End Property

    ReadOnly Property NumTransactions() As Integer Implements IAccount.NumTransactions
        Get
            ' A new account, or one after ClearTransactions, holds a zero-length array, so this
            ' returns 0 rather than failing on Nothing.
            Return matTransactions.Length
        End Get
    End Property

    ReadOnly Property Transactions(ByVal nIndex As Integer) As IAccount.TypeAccountTransaction Implements IAccount.Transaction
        Get
            ' nIndex is zero-based, from 0 to NumTransactions - 1. A value outside that range
            ' raises IndexOutOfRangeException, since there is no check or handler here.
            Return matTransactions(nIndex)
        End Get
    End Property

    ReadOnly Property Transactions() As IAccount.TypeAccountTransaction() Implements IAccount.Transactions
        Get
            ' Returns the internal array itself, not a copy, so a caller that assigns to an
            ' element changes this account's stored transaction. AddTransaction and
            ' DeleteTransaction replace the array through ReDim Preserve, after which the caller's
            ' reference no longer follows the account.
            Return matTransactions
        End Get
    End Property
#End Region

#Region " CompareTo "
    ''' <summary>
    ''' Orders accounts by a fixed chain of fields and returns at the first one that differs:
    ''' AccountName first, then AccountNumber, AccountType, Bank, Branch, each commission setting,
    ''' the balances, flags and counters, and finally Loaded. Each step calls CompareTo on the other
    ''' account's value with this account's value, so the sign is from the other account's side. For
    ''' example, with this name "A" and the other "B", "B".CompareTo("A") is positive and is
    ''' returned. Transactions are not compared, so accounts that differ only there compare as 0.
    ''' </summary>
    Public Function CompareTo(ByVal oObject As Object) As Integer Implements IComparable.CompareTo
        Dim oAccount As AlbeTix.IAccount
        Dim nDiff As Integer
        Dim sStack As String = String.Empty

        Try
            ' Nothing and objects that do not implement IAccount are both reported as -1 without
            ' further checks.
            If oObject Is Nothing Then Return -1

            If Not TypeOf oObject Is IAccount Then Return -1

            oAccount = CType(oObject, IAccount)

            ' Check them all...if they are different, return the difference.
            ' If they are the same, keep checking
            nDiff = oAccount.AccountName.CompareTo(msAccountName)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.AccountNumber.CompareTo(msAccountNumber)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.AccountType.CompareTo(mnAccountType)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.Bank.CompareTo(msBank)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.Branch.CompareTo(msBranch)
            If nDiff <> 0 Then Return nDiff

            ' Commission settings are compared one at a time in the order below. Commissions is
            ' read from the other account again for every field.
            nDiff = oAccount.Commissions.bIncrementalCommissionEnabled.CompareTo _
                        (mtCommissions.bIncrementalCommissionEnabled)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.Commissions.bMaxCommissionEnabled.CompareTo _
                        (mtCommissions.bMaxCommissionEnabled)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.Commissions.bMinCommissionEnabled.CompareTo _
                        (mtCommissions.bMinCommissionEnabled)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.Commissions.dCommissionFunds.CompareTo _
                        (mtCommissions.dCommissionFunds)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.Commissions.dCommissionFutures.CompareTo _
                        (mtCommissions.dCommissionFutures)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.Commissions.dCommissionOptions.CompareTo _
                        (mtCommissions.dCommissionOptions)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.Commissions.dCommissionStocks.CompareTo _
                        (mtCommissions.dCommissionStocks)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.Commissions.dIncrementalCommission.CompareTo _
                        (mtCommissions.dIncrementalCommission)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.Commissions.dMaxCommission.CompareTo _
                        (mtCommissions.dMaxCommission)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.Commissions.dMinCommission.CompareTo _
                        (mtCommissions.dMinCommission)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.Commissions.nCommissionReferenceFutures.CompareTo _
                        (mtCommissions.nCommissionReferenceFutures)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.Commissions.nCommissionReferenceStocks.CompareTo _
                        (mtCommissions.nCommissionReferenceStocks)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.Commissions.nCommissionTypeFunds.CompareTo _
                        (mtCommissions.nCommissionTypeFunds)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.Commissions.nCommissionTypeFutures.CompareTo _
                        (mtCommissions.nCommissionTypeFutures)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.Commissions.nCommissionTypeOptions.CompareTo _
                        (mtCommissions.nCommissionTypeOptions)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.Commissions.nCommissionTypeStocks.CompareTo _
                        (mtCommissions.nCommissionTypeStocks)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.Commissions.nIncrementalCommissionLimit.CompareTo _
                        (mtCommissions.nIncrementalCommissionLimit)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.Commissions.nIncrementalCommissionType.CompareTo _
                        (mtCommissions.nIncrementalCommissionType)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.Commissions.nMaxCommissionType.CompareTo _
                        (mtCommissions.nMaxCommissionType)
            If nDiff <> 0 Then Return nDiff

            ' From here, Doubles and Singles use their numeric CompareTo, Booleans order False
            ' before True, and enums compare by their underlying values.
            nDiff = oAccount.Credit.CompareTo(mdCredit)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.CurrentBP.CompareTo(mdCurrentBP)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.CurrentCash.CompareTo(mdCurrentCash)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.CurrentEquity.CompareTo(mdCurrentEquity)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.CurrentExcess.CompareTo(mdCurrentExcess)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.CustomerInfo.CompareTo(msCustomerInfo)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.DefaultAccount.CompareTo(mbDefaultAccount)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.PermedForEquities.CompareTo(mbPermedForEquities)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.PermedForFutures.CompareTo(mbPermedForFutures)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.PermedForForex.CompareTo(mbPermedForForex)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.PermedForOptions.CompareTo(mbPermedForOptions)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.Margin.CompareTo(mdMargin)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.MorningBP.CompareTo(mdMorningBP)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.MorningCash.CompareTo(mdMorningCash)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.MorningEquity.CompareTo(mdMorningEquity)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.MorningExcess.CompareTo(mdMorningExcess)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.MorningOvernightBP.CompareTo(mdMorningOvernightBP)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.QuantityToday.CompareTo(mfQuantityToday)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.RealizedPL.CompareTo(mdDailyRealizedPL)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.OpeningBalance.CompareTo(mdOpeningBalance)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.LongPositionsValue.CompareTo(mdLongPositionsValue)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.ShortPositionsValue.CompareTo(mdShortPositionsValue)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.TaxType.CompareTo(mnTaxType)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.RequireNotificationConfirmation.CompareTo(mbRequireNotificationConfirmation)
            If nDiff <> 0 Then Return nDiff

            nDiff = oAccount.TradesToday.CompareTo(mnTradesToday)
            If nDiff <> 0 Then Return nDiff

            ' Loaded is the last tie-breaker, so its result is returned as it is, including 0 when
            ' every compared field matches.
            nDiff = oAccount.Loaded.CompareTo(mbLoaded)

            Return nDiff
        Catch excep As Exception When FilterNativeException(IntPtr.Zero, sStack)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try

    End Function

#End Region

#Region " Public Functions "
    ''' <summary>
    ''' Builds a new CAccount through its public setters, so Nothing strings arrive as empty
    ''' strings, and the commission settings go through SetCommissions. Transactions are re-added
    ''' one by one through AddTransaction, which gives the clone its own array and passes each date
    ''' through CDBUtils.CleanDate again.
    ''' </summary>
    Public Function Clone() As IAccount Implements IAccount.Clone
        Dim oClonedAccount As New CAccount
        Dim oTransaction As IAccount.TypeAccountTransaction

        oClonedAccount.AccountName = msAccountName
        oClonedAccount.AccountNumber = msAccountNumber
        oClonedAccount.AccountType = mnAccountType
        oClonedAccount.Bank = msBank
        oClonedAccount.Branch = msBranch
        oClonedAccount.SetCommissions(mtCommissions)
        oClonedAccount.Credit = mdCredit
        oClonedAccount.OpeningBalance = mdOpeningBalance
        oClonedAccount.CurrentBP = mdCurrentBP
        oClonedAccount.CurrentCash = mdCurrentCash
        oClonedAccount.CurrentEquity = mdCurrentEquity
        oClonedAccount.CurrentExcess = mdCurrentExcess
        oClonedAccount.CustomerInfo = msCustomerInfo
        oClonedAccount.DefaultAccount = mbDefaultAccount
        oClonedAccount.Loaded = mbLoaded
        oClonedAccount.PermedForEquities = mbPermedForEquities
        oClonedAccount.PermedForFutures = mbPermedForFutures
        oClonedAccount.PermedForForex = mbPermedForForex
        oClonedAccount.PermedForOptions = mbPermedForOptions
        oClonedAccount.Margin = mdMargin
        oClonedAccount.MorningBP = mdMorningBP
        oClonedAccount.MorningCash = mdMorningCash
        oClonedAccount.MorningEquity = mdMorningEquity
        oClonedAccount.LongPositionsValue = mdLongPositionsValue
        oClonedAccount.ShortPositionsValue = mdShortPositionsValue
        oClonedAccount.MorningExcess = mdMorningExcess
        oClonedAccount.MorningOvernightBP = mdMorningOvernightBP
        oClonedAccount.OpeningBalance = mdOpeningBalance
        oClonedAccount.QuantityToday = mfQuantityToday
        oClonedAccount.RealizedPL = mdDailyRealizedPL
        oClonedAccount.RequireNotificationConfirmation = mbRequireNotificationConfirmation
        oClonedAccount.TaxType = mnTaxType
        oClonedAccount.TradesToday = mnTradesToday

        ' The Nothing test guards the For Each, and the length test skips the loop for the usual
        ' empty array.
        If Not matTransactions Is Nothing AndAlso matTransactions.Length > 0 Then
            For Each oTransaction In matTransactions
                oClonedAccount.AddTransaction(oTransaction.dTransDate, oTransaction.nTransType, oTransaction.dAmount, oTransaction.sMemo)
            Next
        End If

        Return oClonedAccount
    End Function

    ''' <summary>
    ''' Overwrites this account's fields directly from oAccountSource, bypassing the property
    ''' setters, so a Nothing string from the source stays Nothing here. Unlike Clone, it changes
    ''' the existing instance, so callers that already hold this object see the new values.
    ''' </summary>
    Public Sub CopyProperties(ByVal oAccountSource As IAccount) Implements IAccount.CopyProperties
        Dim oTransaction As IAccount.TypeAccountTransaction

        msAccountName = oAccountSource.AccountName
        msAccountNumber = oAccountSource.AccountNumber
        mnAccountType = oAccountSource.AccountType
        msBank = oAccountSource.Bank
        msBranch = oAccountSource.Branch
        mtCommissions = oAccountSource.Commissions
        mdCredit = oAccountSource.Credit
        mdOpeningBalance = oAccountSource.OpeningBalance
        mdCurrentBP = oAccountSource.CurrentBP
        mdCurrentCash = oAccountSource.CurrentCash
        mdCurrentEquity = oAccountSource.CurrentEquity
        mdLongPositionsValue = oAccountSource.LongPositionsValue
        mdShortPositionsValue = oAccountSource.ShortPositionsValue
        mdCurrentExcess = oAccountSource.CurrentExcess
        msCustomerInfo = oAccountSource.CustomerInfo
        mbDefaultAccount = oAccountSource.DefaultAccount
        mbLoaded = oAccountSource.Loaded
        mbPermedForEquities = oAccountSource.PermedForEquities
        mbPermedForFutures = oAccountSource.PermedForFutures
        mbPermedForForex = oAccountSource.PermedForForex
        mbPermedForOptions = oAccountSource.PermedForOptions
        mdMargin = oAccountSource.Margin
        mdMorningBP = oAccountSource.MorningBP
        mdMorningCash = oAccountSource.MorningCash
        mdMorningEquity = oAccountSource.MorningEquity
        mdMorningExcess = oAccountSource.MorningExcess
        mdMorningOvernightBP = oAccountSource.MorningOvernightBP
        mdOpeningBalance = oAccountSource.OpeningBalance
        mfQuantityToday = oAccountSource.QuantityToday
        mdDailyRealizedPL = oAccountSource.RealizedPL
        mbRequireNotificationConfirmation = oAccountSource.RequireNotificationConfirmation
        mnTaxType = oAccountSource.TaxType
        mnTradesToday = oAccountSource.TradesToday


        ' Emptying the list first makes the source's transactions replace the ones held here
        ' rather than being appended to them. Each is copied through AddTransaction, so the two
        ' accounts do not share an array.
        ReDim matTransactions(-1)
        If oAccountSource.NumTransactions > 0 Then
            For Each oTransaction In oAccountSource.Transactions
                Call AddTransaction(oTransaction.dTransDate, _
                                    oTransaction.nTransType, _
                                    oTransaction.dAmount, _
                                    oTransaction.sMemo)
            Next
        End If
    End Sub

    ''' <summary>
    ''' ByRef is only how the value is received. The method assigns it to mtCommissions and never
    ''' writes back to tCommissions.
    ''' </summary>
    Public Sub SetCommissions(ByRef tCommissions As IAccount.TypeAccountCommission) Implements IAccount.SetCommissions
        mtCommissions = tCommissions
    End Sub

    ''' <summary>
    ''' Appends one entry at the end of the list, so right after the call its index is
    ''' NumTransactions - 1.
    ''' </summary>
    Public Sub AddTransaction(ByVal dTransDate As Date, _
                              ByVal nTransType As IAccount.enuTransactionType, _
                              ByVal dAmount As Double, _
                              ByVal sMemo As String) Implements IAccount.AddTransaction

        Dim tTransaction As New IAccount.TypeAccountTransaction
        ' The date is stored as CDBUtils.CleanDate returns it, not as passed in. EditTransaction
        ' does the same.
        tTransaction.dTransDate = CDBUtils.CleanDate(dTransDate)
        tTransaction.nTransType = nTransType
        tTransaction.dAmount = dAmount
        tTransaction.sMemo = sMemo

        ' Using the old length as the new upper bound grows the array by one and keeps the
        ' existing entries. For example, with 2 transactions the upper bound becomes 2 and the
        ' length 3, and the new entry goes to index 2.
        ReDim Preserve matTransactions(matTransactions.Length)
        matTransactions(matTransactions.Length - 1) = tTransaction
    End Sub

    ''' <summary>
    ''' Replaces all four values of the zero-based entry nTransactionNumber; the entry keeps its
    ''' position in the list.
    ''' </summary>
    Public Sub EditTransaction(ByVal nTransactionNumber As Integer, ByVal dTransDate As Date, ByVal nTransType As IAccount.enuTransactionType, ByVal dAmount As Double, ByVal sMemo As String) Implements IAccount.EditTransaction
        Dim sStack As String = String.Empty
        Try
            ' The With block works on the array element itself, so the changes are stored in
            ' matTransactions. An index outside the array raises an exception, which is logged
            ' only if FilterNativeException accepts it.
            With matTransactions(nTransactionNumber)
                .dTransDate = CDBUtils.CleanDate(dTransDate)
                .nTransType = nTransType
                .dAmount = dAmount
                .sMemo = sMemo
            End With
        Catch excep As Exception When FilterNativeException(IntPtr.Zero, sStack)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Removes the entry at the zero-based nTransactionNumber by moving every later entry down one
    ''' place and then shrinking the array by one, so the remaining entries keep their order.
    ''' </summary>
    Public Sub DeleteTransaction(ByVal nTransactionNumber As Integer) Implements IAccount.DeleteTransaction
        Dim sStack As String = String.Empty
        Try
            Dim nCounter As Integer

            ' Example: with 4 entries and index 1, entries 2 and 3 move to 1 and 2, then the ReDim
            ' sets the upper bound to 2, leaving 3 entries. With one entry and index 0, the loop
            ' does not run and the upper bound becomes -1, an empty array.
            For nCounter = nTransactionNumber + 1 To matTransactions.Length - 1
                matTransactions(nCounter - 1) = matTransactions(nCounter)
            Next

            ReDim Preserve matTransactions(matTransactions.Length - 2)
        Catch excep As Exception When FilterNativeException(IntPtr.Zero, sStack)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' An upper bound of -1 gives a zero-length array rather than Nothing, so NumTransactions
    ''' returns 0 and AddTransaction can read Length.
    ''' </summary>
    Public Sub ClearTransactions() Implements IAccount.ClearTransactions
        ReDim matTransactions(-1)
    End Sub
#End Region

End Class
