' Defines the contract for a trading account as seen over COM. It covers identity and balance
' properties, commission settings carried as one structure, and a numbered list of cash
' transactions. The enums supply the codes these members use. Several enums add alias names that
' share a value with an original member, so one number can be reached by more than one name.
' Commission settings are read as a whole through Commissions and written back as a whole through
' SetCommissions. Transactions are added, edited and deleted by number, and read either one at a
' time by index or all at once as an array.
Imports System.Runtime.InteropServices

''' <summary>
''' Fixed GUIDs on the interface and on each nested type give COM clients a stable identity, and
''' changing one breaks clients built against the old value.
''' </summary>
<Guid("FB693775-8E89-4D39-81DD-9928A663E0BF")> _
Public Interface IAccount
    Inherits IComparable
    <Guid("ADADDB19-AFD9-4401-8DBB-25D893DF0D68")> _
    Enum enuAccountType
        ''' <summary>
        ''' Values start at 1, so a zero-initialized field of this type holds no named member.
        ''' </summary>
        enuCash = 1
        enuMargin = 2
        enuGame = 3
    ' Further names that callers use (added for the callers; see albetix notes).
    Simulated = 4
    eBusinessAccount = 5
    End Enum

    <Guid("4BF966D9-7A24-4659-B3A8-D2D734D1ABF3")> _
    Enum enuTaxType
        enuTaxable = 1
        enuTaxDeferred = 2
        enuPaper = 3
    ' Further names that callers use (added for the callers; see albetix notes).
    MARGIN = 4
    ''' <summary>
    ''' Paper, TaxDeferred and Taxable reuse the values of enuPaper (3), enuTaxDeferred (2) and
    ''' enuTaxable (1), so each pair compares equal. MARGIN, TAX_NONE and eTaxTypeNQ take the new
    ''' values 4, 5 and 6.
    ''' </summary>
    Paper = enuPaper
    TAX_NONE = 5
    TaxDeferred = enuTaxDeferred
    Taxable = enuTaxable
    eTaxTypeNQ = 6
    End Enum

    <Guid("3FEA3108-CA39-4DE8-A4C1-AF19A9F26545")> _
    Enum enuCommissionReference
        enuShareContract = 1
        enuTrade = 2
    ' Further names that callers use (added for the callers; see albetix notes).
    CommPerTrade = enuTrade
    ''' <summary>
    ''' Contract, Quantity, Share, kPerShare and eReferenceByShare all equal enuShareContract (1).
    ''' CommPerTrade, Trade and eReferenceByTrade all equal enuTrade (2). With duplicates like
    ''' these, which name Enum.ToString returns for 1 or 2 is not defined, so compare values, not
    ''' names.
    ''' </summary>
    Contract = enuShareContract
    MarketValue = 5
    Quantity = enuShareContract
    Share = enuShareContract
    Trade = enuTrade
    ''' <summary>
    ''' Only 1, 2, 5 and 8 are named in this enum, so 3, 4, 6 and 7 have no member.
    ''' </summary>
    enuCommissionReferences_First_Exchange_Second_Exchange_ECN = 8
    kPerShare = enuShareContract
    ' Names OTCore2008 uses.
    eReferenceByShare = enuShareContract
    eReferenceByTrade = enuTrade
    End Enum

    <Guid("955B00C7-DCC7-44D6-ABDF-1866AD339DF7")> _
    Structure TypeAccountCommission
        Dim dCommissionStocks As Double
        Dim nCommissionTypeStocks As enuCalculationMethod
        Dim nCommissionReferenceStocks As enuCommissionReference
        ''' <summary>
        ''' VariantBool marshals this flag as a two-byte COM VARIANT_BOOL, where true is -1, rather
        ''' than the default four-byte BOOL, so the layout matches what COM clients expect.
        ''' </summary>
        <MarshalAs(UnmanagedType.VariantBool)> Dim bMaxCommissionEnabled As Boolean
        Dim dMaxCommission As Double
        Dim nMaxCommissionType As enuCalculationMethod
        <MarshalAs(UnmanagedType.VariantBool)> Dim bMinCommissionEnabled As Boolean
        Dim dMinCommission As Double
        <MarshalAs(UnmanagedType.VariantBool)> Dim bIncrementalCommissionEnabled As Boolean
        Dim dIncrementalCommission As Double
        Dim nIncrementalCommissionType As enuCalculationMethod
        Dim nIncrementalCommissionLimit As Integer
        Dim dCommissionFunds As Double
        Dim nCommissionTypeFunds As enuCalculationMethod
        Dim dCommissionOptions As Double
        Dim nCommissionTypeOptions As enuCalculationMethod
        Dim dCommissionFutures As Double
        Dim nCommissionTypeFutures As enuCalculationMethod
        Dim nCommissionReferenceFutures As enuCommissionReference
    End Structure

    <Guid("BD828327-8FEA-469F-8177-28F0A9205556")> _
    Enum enuTransactionType
        enuDeposit = 1
        enuWithdrawal = 2
        enuFee = 3
    ' Further names that callers use (added for the callers; see albetix notes).
    Credit = enuDeposit
    Debit = enuWithdrawal
    Deposit = enuDeposit
    ''' <summary>
    ''' InterestPaid takes the new value 6 and cashInterest aliases it. The other aliases reuse 1
    ''' and 2, so enuFee (3) has only its original name.
    ''' </summary>
    InterestPaid = 6
    cashDeposit = enuDeposit
    cashInterest = InterestPaid
    cashWithdrawal = enuWithdrawal
    eTransTypeDeposit = enuDeposit
    End Enum
    <Guid("5EA28DE6-D141-4691-B4D6-A9EC2C889942")> _
    Structure TypeAccountTransaction
        Dim dTransDate As Date
        Dim nTransType As enuTransactionType
        Dim dAmount As Double
        ''' <summary>
        ''' BStr marshals the memo as a COM BSTR, the string type automation clients use.
        ''' </summary>
        <MarshalAs(UnmanagedType.BStr)> Dim sMemo As String
    End Structure

    Function Clone() As IAccount
    Sub CopyProperties(ByVal oAccountSource As IAccount)
    Property AccountName() As String
    Property AccountNumber() As String
    Property AccountType() As enuAccountType
    Property DefaultAccount() As Boolean
    Property Bank() As String
    Property Branch() As String
    Property Credit() As Double
    Property CurrentBP() As Double
    Property CurrentCash() As Double
    Property CurrentEquity() As Double
    Property LongPositionsValue() As Double
    Property ShortPositionsValue() As Double
    Property CurrentExcess() As Double
    Property CustomerInfo() As String
    Property Loaded() As Boolean
    Property RealizedPL() As Double
    Property RequireNotificationConfirmation() As Boolean
    Property Margin() As Double
    Property MorningBP() As Double
    Property MorningCash() As Double
    Property MorningEquity() As Double
    Property MorningExcess() As Double
    Property MorningOvernightBP() As Double
    Property OpeningBalance() As Double
    Property QuantityToday() As Single
    Property TaxType() As enuTaxType
    Property TradesToday() As Integer
    Property PermedForEquities() As Boolean
    Property PermedForFutures() As Boolean
    Property PermedForForex() As Boolean
    Property PermedForOptions() As Boolean
    ''' <summary>
    ''' The result is a structure, so callers get a copy and changing its fields leaves the account
    ''' untouched; changes must go back through SetCommissions.
    ''' </summary>
    ReadOnly Property Commissions() As TypeAccountCommission
    Sub SetCommissions(ByRef tCommissions As TypeAccountCommission)
    Sub AddTransaction(ByVal dTransDate As Date, ByVal nTransType As enuTransactionType, _
    ByVal dAmount As Double, ByVal sMemo As String)
    Sub EditTransaction(ByVal nTransactionNumber As Integer, ByVal dTransDate As Date, ByVal nTransType As enuTransactionType, _
    ByVal dAmount As Double, ByVal sMemo As String)
    Sub DeleteTransaction(ByVal nTransactionNumber As Integer)
    ''' <summary>
    ''' Gives the count that bounds loops over the default Transaction property.
    ''' </summary>
    ReadOnly Property NumTransactions() As Integer
    ''' <summary>
    ''' As the Default property, it lets callers write oAccount(n) instead of
    ''' oAccount.Transaction(n). Like Commissions, it returns a structure copy.
    ''' </summary>
    Default ReadOnly Property Transaction(ByVal nIndex As Integer) As TypeAccountTransaction
    ReadOnly Property Transactions() As TypeAccountTransaction()
    Sub ClearTransactions()

End Interface
