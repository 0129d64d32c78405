' Exposes broker, account, position, order and trade operations to the scripting language as
' shared members, each tagged with Editor attributes under the "Broker" category. None of these
' members talks to a brokerage itself. The host hands in a set of delegates once through
' _InitializeBrokerage, and they are kept in shared fields. Most public members then check
' OTStarted(), goUserControl and a delegate field before running the delegate through
' goUserControl.Invoke and converting the boxed result. _TerminateBrokerage sets the fields the
' members use back to Nothing, after which those members log a critical message and return an
' empty, zero or False result. Host arrays are wrapped into PositionObject, OrderObject and
' TradeplanObject collections, while ConnectionNames reads stored broker names straight from the
' brokerage settings file.
Imports AlbeTix
Imports OTUtility2008
Imports Utility
Imports OTBrokerageEngine2008

''' <summary>
''' Holds only shared members and shared delegate fields, so every caller in the process works
''' against one set of host delegates; calling _InitializeBrokerage again replaces that set for
''' everyone at once.
''' </summary>
Public Class Broker
    ''' <summary>
    ''' Category string passed to every Editor.CProperty attribute in this class, so the language
    ''' editor lists all these members together; changing it moves every member to a new category.
    ''' </summary>
    <CLSCompliant(False)>
    Public Const _CATEGORY As String = "Broker"

    '       PURPOSE: Namespace
    Friend Const _NAMESPACE As String = "Broker"
    ''' <summary>
    ''' Appended directly to AppPath in ConnectionNames, which is why it begins with a backslash;
    ''' the combined string is the path handed to the CBrokerSettings constructor.
    ''' </summary>
    Private Const BROKERDBPATH As String = "\Brokerage\Brokerage.otd"

#Region " Delegates "
    ''' <summary>
    ''' Delegate types the host implements and passes to _InitializeBrokerage; each public member
    ''' below runs one of them through goUserControl.Invoke and converts the boxed Object result
    ''' back with CType, CBool or CDbl.
    ''' </summary>
    <CLSCompliant(False)>
    Public Delegate Function _DelegateBrokerName() As String
    <CLSCompliant(False)>
    Public Delegate Function _DelegateAccountName() As String
    ''' <summary>
    ''' The one-argument SetBroker passes Nothing for sAccount, so an implementation of this
    ''' delegate has to accept a missing account name as well as a real one.
    ''' </summary>
    <CLSCompliant(False)>
    Public Delegate Function _DelegateSetBroker(ByVal sBroker As String, ByVal sAccount As String) As Boolean
    <CLSCompliant(False)>
    Public Delegate Function _DelegateResetAccount(ByVal sAccount As String) As Boolean
    ''' <summary>
    ''' dMargin reaches the host as a fraction, not a percent: AddAccount divides its percent by 100
    ''' (50 becomes 0.5). AddAccount always passes True for bDefaultAccount.
    ''' </summary>
    <CLSCompliant(False)>
    Public Delegate Function _DelegateAddAccount(ByVal sAccount As String, ByVal dCash As Double, ByVal tCommissions As AlbeTix.IAccount.TypeAccountCommission, ByVal dMargin As Double, ByVal bDefaultAccount As Boolean) As Boolean
    <CLSCompliant(False)>
    Public Delegate Function _DelegateDeleteAccount(ByVal sAccount As String) As Boolean
    <CLSCompliant(False)>
    Public Delegate Sub _DelegateDisplayBroker()

    ''' <summary>
    ''' Buy and Sell call this either with bTradeplanSpecifiesQuantity False and the share count as
    ''' fQuantity, or with True and a quantity of 0; symbol and country always arrive upper-cased.
    ''' </summary>
    <CLSCompliant(False)>
    Public Delegate Function _DelegateExecuteTradePlan(ByVal sTradePlan As String, ByVal nOrderAction As AlbeTix.IOrder.enuOrderAction, ByVal sSymbol As String, ByVal sCountry As String, ByVal bTradeplanSpecifiesQuantity As Boolean, ByVal fQuantity As Single) As Boolean
    ''' <summary>
    ''' Only _TradeplanState uses this delegate, and it calls it directly rather than through
    ''' goUserControl.Invoke.
    ''' </summary>
    <CLSCompliant(False)>
    Public Delegate Function _DelegateTradeplanState(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType,
                            ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short) As AlbeTix.ITradePlan.TypeTradePlanState
    ''' <summary>Returns all active tradeplans</summary>
    ''' <remarks></remarks>
    <CLSCompliant(False)>
    Public Delegate Function _DelegateActiveTradeplans() As AlbeTix.ITradePlan()

    ''' <summary>Returns all open positions</summary>
    ''' <remarks></remarks>
    <CLSCompliant(False)>
    Public Delegate Function _DelegateOpenPositions() As AlbeTix.IPosition()
    ''' <summary>Returns all open orders</summary>
    ''' <remarks></remarks>
    <CLSCompliant(False)>
    Public Delegate Function _DelegateOrders() As AlbeTix.IOrder()

    <CLSCompliant(False)>
    Public Delegate Function _DelegateCancelOrders(ByVal sSymbol As String) As Boolean
    <CLSCompliant(False)>
    Public Delegate Function _DelegateLogin(ByVal sUserName As String, ByVal sPassword As String, ByVal sAccount As String) As Boolean
    <CLSCompliant(False)>
    Public Delegate Function _DelegateLogOff() As Boolean

    ''' <summary>
    ''' The account value properties return whatever these delegates produce, converted to Double;
    ''' when the matching field is Nothing those properties return 0 instead of calling anything.
    ''' </summary>
    <CLSCompliant(False)>
    Public Delegate Function _DelegateTheoreticalBuyingPower() As Double
    <CLSCompliant(False)>
    Public Delegate Function _DelegateBuyingPower() As Double
    <CLSCompliant(False)>
    Public Delegate Function _DelegateMargin() As Double
    <CLSCompliant(False)>
    Public Delegate Function _DelegateEquity() As Double
    <CLSCompliant(False)>
    Public Delegate Function _DelegateCash() As Double
    ''' <summary>
    ''' Receives an upper-cased symbol from the CloseTradeplan overloads and Nothing as the symbol
    ''' from CloseAllTradeplans; the field holding it is filled from the delClosePosition parameter.
    ''' </summary>
    <CLSCompliant(False)>
    Public Delegate Function _DelegateCloseTradeplan(ByVal sSymbol As String) As Boolean
    <CLSCompliant(False)>
    Public Delegate Function _DelegateAccounts() As String()
#End Region 'Delegates

#Region " Local variables "
    ''' <summary>
    ''' Shared delegate slots filled by _InitializeBrokerage and cleared by _TerminateBrokerage; the
    ''' public members test these slots for Nothing before invoking, so an unset slot produces a
    ''' logged refusal rather than a call.
    ''' </summary>
    Private Shared mdelAccounts As _DelegateAccounts

    Private Shared mdelBrokerName As _DelegateBrokerName
    Private Shared mdelAccountName As _DelegateAccountName
    Private Shared mdelSetBroker As _DelegateSetBroker
    Private Shared mdelDisplayBroker As _DelegateDisplayBroker
    Private Shared mdelResetAccount As _DelegateResetAccount
    Private Shared mdelAddAccount As _DelegateAddAccount
    Private Shared mdelDeleteAccount As _DelegateDeleteAccount
    Private Shared mdelExecuteTradePlan As _DelegateExecuteTradePlan
    Private Shared mdelTradeplanState As _DelegateTradeplanState
    Private Shared mdelActiveTradeplans As _DelegateActiveTradeplans
    Private Shared mdelOpenPositions As _DelegateOpenPositions
    Private Shared mdelOrders As _DelegateOrders
    Private Shared mdelCloseTradeplan As _DelegateCloseTradeplan
    Private Shared mdelTheoreticalBuyingPower As _DelegateTheoreticalBuyingPower
    Private Shared mdelBuyingPower As _DelegateBuyingPower
    Private Shared mdelMargin As _DelegateMargin
    Private Shared mdelEquity As _DelegateEquity
    Private Shared mdelCash As _DelegateCash
#End Region 'Local variables

#Region " Initialize/Terminate "
    ''' <summary></summary>
    ''' <remarks>PURPOSE: Set the delegates
    ''' </remarks>
    <CLSCompliant(False)>
    Public Shared Sub _InitializeBrokerage(ByVal delBrokerName As _DelegateBrokerName,
                                           ByVal delAccountName As _DelegateAccountName,
                                           ByVal delSetBroker As _DelegateSetBroker,
                                           ByVal delResetAccount As _DelegateResetAccount,
                                           ByVal delDisplayBroker As _DelegateDisplayBroker,
                                           ByVal delAccounts As _DelegateAccounts,
                                           ByVal delAddAccount As _DelegateAddAccount,
                                           ByVal delDeleteAccount As _DelegateDeleteAccount,
                                           ByVal delExecuteTradePlan As _DelegateExecuteTradePlan,
                                           ByVal delTradeplanState As _DelegateTradeplanState,
                                           ByVal delOpenPositions As _DelegateOpenPositions,
                                           ByVal delOrders As _DelegateOrders,
                                           ByVal delActiveTradeplans As _DelegateActiveTradeplans,
                                           ByVal delMargin As _DelegateMargin,
                                           ByVal delTheoreticalBuyingPower As _DelegateTheoreticalBuyingPower,
                                           ByVal delBuyingPower As _DelegateBuyingPower,
                                           ByVal delEquity As _DelegateEquity,
                                           ByVal delCash As _DelegateCash,
                                           ByVal delClosePosition As _DelegateCloseTradeplan)

        ' Parameters are positional and their order differs from the field order (delResetAccount
        ' comes before delDisplayBroker, delAccounts sits sixth, delClosePosition is last), so a
        ' caller has to follow this parameter list exactly, not the field list.
        Dim sErrorDescription As String = String.Empty

        ' Plain assignments with no validation: Nothing is accepted for any delegate, and the
        ' members that check that field will then log and return a default instead of invoking it.
        Try
            '**********************************************************************

            mdelBrokerName = delBrokerName
            mdelAccountName = delAccountName
            mdelAccounts = delAccounts

            mdelSetBroker = delSetBroker
            mdelDisplayBroker = delDisplayBroker
            mdelResetAccount = delResetAccount
            mdelAddAccount = delAddAccount
            mdelDeleteAccount = delDeleteAccount
            mdelExecuteTradePlan = delExecuteTradePlan
            mdelTradeplanState = delTradeplanState

            mdelActiveTradeplans = delActiveTradeplans
            mdelOpenPositions = delOpenPositions
            mdelOrders = delOrders

            mdelTheoreticalBuyingPower = delTheoreticalBuyingPower
            mdelBuyingPower = delBuyingPower

            mdelMargin = delMargin
            mdelEquity = delEquity
            mdelCash = delCash
            ' Although the parameter is named delClosePosition, this field is the one every
            ' CloseTradeplan overload and CloseAllTradeplans invoke.
            mdelCloseTradeplan = delClosePosition

            '**********************************************************************
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrorDescription)
            ' The When filter runs before the stack unwinds; only exceptions it accepts are caught
            ' and logged here, with the text it leaves in sErrorDescription appended under the
            ' native-exception heading, and any others propagate to the caller.
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription)
        End Try 'Error
    End Sub
    ''' <summary></summary>
    ''' <remarks>PURPOSE: Terminates the object
    ''' </remarks>
    <CLSCompliant(False)>
    Public Shared Sub _TerminateBrokerage()
        ' Once these fields are Nothing, each guarded member logs its critical "start OT first"
        ' message and returns its default; a later _InitializeBrokerage call restores normal
        ' operation.
        Dim sErrorDescription As String = String.Empty

        Try
            '**********************************************************************

            mdelBrokerName = Nothing
            mdelAccountName = Nothing
            mdelSetBroker = Nothing
            mdelDisplayBroker = Nothing
            mdelResetAccount = Nothing
            mdelAddAccount = Nothing
            mdelDeleteAccount = Nothing
            mdelExecuteTradePlan = Nothing
            mdelTradeplanState = Nothing
            mdelActiveTradeplans = Nothing
            mdelOpenPositions = Nothing
            mdelOrders = Nothing
            mdelTheoreticalBuyingPower = Nothing
            mdelBuyingPower = Nothing
            mdelMargin = Nothing
            mdelEquity = Nothing
            mdelCash = Nothing
            mdelCloseTradeplan = Nothing

            '**********************************************************************
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrorDescription)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription)
        End Try 'Error
    End Sub
#End Region 'Initialize/Terminate

#Region " Profile/Watchlist "

#End Region 'Profile

#Region " Broker Connection "
    ''' <summary>
    ''' Reads broker names from the settings file rather than through a host delegate, so it runs
    ''' without OTStarted(), goUserControl or any delegate being set.
    ''' </summary>
    <Editor.CProperty("ConnectionNames", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts.None, _NAMESPACE)>
    <Editor.COTLanguageFunctions()>
    Public Shared Function ConnectionNames() As String()
        Dim sErrorDescription As String = String.Empty

        Try
            '**********************************************************************

            Dim nNumItems As Integer
            Dim sNames() As String
            Dim sErr As String
            ' sErr is used to hold the settings file path here, not an error message.
            Dim oBrokerSettings As OTBrokerageEngine2008.CBrokerSettings

            'Load the profiles not the currently running names
            sErr = AppPath & BROKERDBPATH

            'Connect to the database
            oBrokerSettings = New OTBrokerageEngine2008.CBrokerSettings(sErr)
            ' The Finally disposes the settings object whether GetNames returns normally or
            ' throws, so the object is released before the outer catch logs anything.
            Try
                nNumItems = oBrokerSettings.GetNames(sNames)
            Finally
                Call oBrokerSettings.Dispose()
            End Try

            ' A count of zero or less and a Nothing array both become an empty array, so callers
            ' can loop without a null test; only after an exception caught below does the function
            ' fall through and return Nothing.
            If (nNumItems <= 0) Or (sNames Is Nothing) Then
                Return New String() {}
            Else
                Return sNames
            End If
            '**********************************************************************
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrorDescription)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription)
        End Try 'Error
    End Function

    ''' <summary></summary>
    ''' <remarks>PURPOSE: Switches to the given broker and account
    '''
    ''' Returns: True or False indicating success or not
    ''' </remarks>
    <Editor.CProperty("SetBroker", "", _CATEGORY, "BrokerName, Account", "", "", Editor.CProperty.enuLongsShorts.None, _NAMESPACE)>
    <Editor.COTLanguageFunctions()>
    Public Shared Function SetBroker(ByVal sBroker As String, ByVal sAccount As String) As Boolean
        ' Returns the host's result after logging it; Name and Account are read again after the
        ' switch, so a success line shows the broker and account now in use and a failure line
        ' shows the ones still in use.
        Dim bReturn As Boolean
        Dim sErrorDescription As String = String.Empty

        ' The guard joins its tests with Or, so all three are evaluated; if any one fails, a
        ' critical message is logged and False is returned without touching the host.
        Try
            '**********************************************************************

            If Not OTStarted() Or (goUserControl Is Nothing) Or (mdelSetBroker Is Nothing) Then
                _LogActionOP(TL("Cannot switch broker, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If

            ' A Nothing broker name is turned into an empty string before the call; sAccount is
            ' passed on exactly as received, Nothing included.
            If sBroker Is Nothing Then
                sBroker = ""
            End If

            ' What an unknown broker or account means is up to the host delegate; this wrapper
            ' only reports its Boolean. If an exception is caught below, the function falls
            ' through and returns False.
            bReturn = CType(goUserControl.Invoke(mdelSetBroker, sBroker, sAccount), Boolean)
            If bReturn Then
                _LogActionOP(TL("Using Broker: %1    Account: %2", Name, Account), _CMisc.enuLogImportance.enuInformation)
            Else
                _LogActionOP(TL("SetBroker(%1, %2) failed!!  Continuing to use Broker: %3    Account: %4", sBroker, sAccount, Name, Account), _CMisc.enuLogImportance.enuCritical)
            End If

            Return bReturn
            '**********************************************************************
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrorDescription)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription)
        End Try 'Error
    End Function

    ''' <summary></summary>
    ''' <remarks>PURPOSE: Switches to the given broker
    '''
    ''' Returns: True or False indicating success or not
    ''' </remarks>
    <Editor.CProperty("SetBroker", "", _CATEGORY, "BrokerName", "", "", Editor.CProperty.enuLongsShorts.None, _NAMESPACE)>
    <Editor.COTLanguageFunctions()>
    Public Shared Function SetBroker(ByVal sBroker As String) As Boolean
        ' Same flow as the two-argument form, but the account is left for the host delegate to
        ' choose.
        Dim bReturn As Boolean
        Dim sErrorDescription As String = String.Empty

        Try
            '**********************************************************************

            If Not OTStarted() Or (goUserControl Is Nothing) Or (mdelSetBroker Is Nothing) Then
                _LogActionOP(TL("Cannot switch broker, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If

            If sBroker Is Nothing Then
                sBroker = ""
            End If

            ' Nothing here is the second element of Invoke's argument list, not the whole list, so
            ' the delegate still receives two arguments: the broker name and a Nothing account.
            bReturn = CType(goUserControl.Invoke(mdelSetBroker, sBroker, Nothing), Boolean)
            If bReturn Then
                _LogActionOP(TL("Using Broker: %1    Account: %2", Name, Account), _CMisc.enuLogImportance.enuInformation)
            Else
                _LogActionOP(TL("SetBroker(%1) failed!!  Continuing to use Broker: %2    Account: %3", sBroker, Name, Account), _CMisc.enuLogImportance.enuCritical)
            End If

            Return bReturn
            '**********************************************************************
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrorDescription)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription)
        End Try 'Error
    End Function

    ''' <summary></summary>
    ''' <remarks>Returns the name of the broker in use
    ''' </remarks>
    <Editor.CProperty("Name", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts.None, _NAMESPACE)>
    <Editor.COTLanguageFunctions()>
    Public Shared ReadOnly Property Name() As String
        Get
            ' Returns an empty string, with a critical log entry, when OT is not started or the
            ' delegate is missing; after an exception caught below the getter returns Nothing
            ' instead.
            Dim sErrorDescription As String = String.Empty

            Try
                '**********************************************************************

                If Not OTStarted() Or (goUserControl Is Nothing) Or (mdelBrokerName Is Nothing) Then
                    _LogActionOP(TL("Cannot get default broker name, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                    Return ""
                End If

                ' AddAccount, DeleteAccount and ResetAccount compare this value against "paper"
                ' and "paper-LabMode", and the log lines in SetBroker and the account functions
                ' read it too, so each read is a fresh host call.
                Return CType(goUserControl.Invoke(mdelBrokerName), String)
                '**********************************************************************
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrorDescription)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription)
            End Try 'Error
        End Get
    End Property

    ''' <summary></summary>
    ''' <remarks>Returns the name of the account in use
    ''' </remarks>
    <Editor.CProperty("Account", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts.None, _NAMESPACE)>
    <Editor.COTLanguageFunctions()>
    Public Shared ReadOnly Property Account() As String
        Get
            ' Mirrors Name: an empty string with a critical log entry when the guard fails,
            ' Nothing after a caught exception.
            Dim sErrorDescription As String = String.Empty

            Try
                '**********************************************************************

                If Not OTStarted() Or (goUserControl Is Nothing) Or (mdelBrokerName Is Nothing) Then
                    _LogActionOP(TL("Cannot get default account name, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                    Return ""
                End If

                ' Fetched through the host on every read; the log lines after SetBroker,
                ' AddAccount and DeleteAccount use it to show the account that is active after the
                ' call.
                Return CType(goUserControl.Invoke(mdelAccountName), String)
                '**********************************************************************
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrorDescription)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription)
            End Try 'Error
        End Get
    End Property

    <Editor.COTLanguageFunctionsAttribute()>
    <Editor.CProperty("AddAccount", "", _CATEGORY, "Account, Cash", "", "", Editor.CProperty.enuLongsShorts.None, _NAMESPACE)>
    Public Shared Function AddAccount(ByVal sAccount As String, ByVal dCash As Double) As Boolean
        ' Short form that fixes the remaining settings: commission 0.01, net calculation method
        ' and 50 percent margin, which the full overload turns into a margin fraction of 0.5 for
        ' the host.
        Dim sErrorDescription As String = String.Empty
        Dim bRet As Boolean

        Try
            '**********************************************************************

            Return AddAccount(sAccount, dCash, 0.01, True, 50.0)

            '**********************************************************************
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrorDescription)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription)
        End Try 'Error

        ' Reached only after an exception is caught; bRet is never assigned, so this path returns
        ' False.
        Return bRet
    End Function

    <Editor.CProperty("AddAccount", "", _CATEGORY, "Account, Cash, EntryCommission, ExitCommission, Slippage, CommissionCalculatMethodIsNet, MarginPercent", "", "", Editor.CProperty.enuLongsShorts.None, _NAMESPACE)>
    <Editor.COTLanguageFunctions()>
    Public Shared Function AddAccount(ByVal sAccount As String, ByVal dCash As Double,
                                      ByVal dCommission As Double,
                                      ByVal bCommissionMethodNet As Boolean,
                                      ByVal dMarginPercent As Double) As Boolean
        ' Builds one commission record from a single rate and a single method, applies it to
        ' stocks, funds, futures and options alike, then asks the host to create the account with
        ' the given cash.
        Dim bReturn As Boolean
        Dim sErrorDescription As String = String.Empty

        ' Rejection order is: OT and host not ready, broker not a paper broker, non-positive
        ' margin; each rejection logs a critical line and returns False before anything is sent to
        ' the host.
        Try
            '**********************************************************************

            If Not OTStarted() Or (goUserControl Is Nothing) Or (mdelResetAccount Is Nothing) Then
                _LogActionOP(TL("Cannot call AddAccount, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If

            ' StrComp with CompareMethod.Text ignores case, so "Paper" or "PAPER-LABMODE" pass
            ' while every other broker name is refused; the two comparisons use AndAlso, so a
            ' match on "paper" skips the second StrComp.
            If StrComp(Name, "paper", CompareMethod.Text) <> 0 AndAlso StrComp(Name, "paper-LabMode", CompareMethod.Text) <> 0 Then
                _LogActionOP(TL("AddAccount is only valid for the paper broker."), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If

            ' Zero and negative percents are refused; any positive value is accepted and divided
            ' by 100 below, for example 25 becomes 0.25 and 150 becomes 1.5.
            If dMarginPercent <= 0 Then
                _LogActionOP(TL("AddAccount: Margin Percent needs to be a positive number."), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If

            ' A Nothing account name is sent to the host as an empty string.
            If sAccount Is Nothing Then
                sAccount = ""
            End If

            Dim dCommissions As New IAccount.TypeAccountCommission

            ' One calculation method, picked by bCommissionMethodNet (net or per share), is copied
            ' below to funds, futures, options and to the incremental and maximum commission
            ' types, so they can never differ.
            If bCommissionMethodNet Then
                dCommissions.nCommissionTypeStocks = enuCalculationMethod.enuNet
            Else
                dCommissions.nCommissionTypeStocks = enuCalculationMethod.enuPerShare
            End If

            dCommissions.nCommissionTypeFunds = dCommissions.nCommissionTypeStocks
            dCommissions.nCommissionTypeFutures = dCommissions.nCommissionTypeStocks
            dCommissions.nCommissionTypeOptions = dCommissions.nCommissionTypeStocks
            dCommissions.nIncrementalCommissionType = dCommissions.nCommissionTypeStocks
            dCommissions.nMaxCommissionType = dCommissions.nCommissionTypeStocks

            ' The same rate goes to all four instrument types; with the short overload each one
            ' gets 0.01 under the net method.
            dCommissions.dCommissionStocks = dCommission
            dCommissions.dCommissionFunds = dCommission
            dCommissions.dCommissionFutures = dCommission
            dCommissions.dCommissionOptions = dCommission

            ' Only stocks and futures are given a commission reference here; the record sets none
            ' for funds or options.
            dCommissions.nCommissionReferenceStocks = IAccount.enuCommissionReference.enuCommissionReferences_First_Exchange_Second_Exchange_ECN
            dCommissions.nCommissionReferenceFutures = IAccount.enuCommissionReference.enuCommissionReferences_First_Exchange_Second_Exchange_ECN

            ' Incremental, maximum and minimum commissions are all switched off, and their amounts
            ' and the incremental limit are set to zero.
            dCommissions.bIncrementalCommissionEnabled = False
            dCommissions.bMaxCommissionEnabled = False
            dCommissions.bMinCommissionEnabled = False

            dCommissions.dIncrementalCommission = 0.0
            dCommissions.nIncrementalCommissionLimit = 0
            dCommissions.dMaxCommission = 0.0
            dCommissions.dMinCommission = 0.0

            ' The percent is divided by 100 here (50.0 becomes 0.5) and True is passed as the
            ' default-account flag; CBool converts the boxed result of Invoke.
            bReturn = CBool(goUserControl.Invoke(mdelAddAccount, sAccount, dCash, dCommissions, dMarginPercent / 100.0, True))
            If bReturn Then
                ' Name and Account are read after the host call, so the success line reports
                ' whatever broker and account the host has selected by then.
                _LogActionOP(TL("AddAccount(%1, %2) succeeded. Now using Broker: %3    Account: %4", sAccount, dCash.ToString, Name, Account), _CMisc.enuLogImportance.enuInformation)
            Else
                _LogActionOP(TL("AddAccount(%1, %2) failed!!  Continuing to use Broker: %3    Account: %4", sAccount, dCash.ToString, Name, Account), _CMisc.enuLogImportance.enuCritical)
            End If

            Return bReturn
            '**********************************************************************
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrorDescription)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription)
        End Try 'Error
    End Function

    <Editor.COTLanguageFunctionsAttribute()>
    <Editor.CProperty("DeleteAccount", "", _CATEGORY, "Account", "", "", Editor.CProperty.enuLongsShorts.None, _NAMESPACE)>
    Public Shared Function DeleteAccount(ByVal sAccount As String) As Boolean
        ' Follows the same paper-only rule as AddAccount; on success the log shows which broker
        ' and account are active once the account is gone.
        Dim bReturn As Boolean
        Dim sErrorDescription As String = String.Empty

        Try
            '**********************************************************************

            If Not OTStarted() Or (goUserControl Is Nothing) Or (mdelResetAccount Is Nothing) Then
                _LogActionOP(TL("Cannot call DeleteAccount, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If

            If StrComp(Name, "paper", CompareMethod.Text) <> 0 AndAlso StrComp(Name, "paper-LabMode", CompareMethod.Text) <> 0 Then
                _LogActionOP(TL("DeleteAccount is only valid for the paper broker."), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If

            ' A Nothing account name reaches the host as an empty string.
            If sAccount Is Nothing Then
                sAccount = ""
            End If

            ' The host delegate does the deletion; this wrapper only logs and returns its Boolean,
            ' or False after a caught exception.
            bReturn = CBool(goUserControl.Invoke(mdelDeleteAccount, sAccount))
            If bReturn Then
                _LogActionOP(TL("DeleteAccount(%1) succeeded. Now using Broker: %2    Account: %3", sAccount, Name, Account), _CMisc.enuLogImportance.enuInformation)
            Else
                _LogActionOP(TL("DeleteAccount(%1) failed!!  Continuing to use Broker: %2    Account: %3", sAccount, Name, Account), _CMisc.enuLogImportance.enuCritical)
            End If

            Return bReturn
            '**********************************************************************
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrorDescription)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription)
        End Try 'Error
    End Function

    <Editor.COTLanguageFunctionsAttribute()>
    <Editor.CProperty("ResetAccount", "", _CATEGORY, "Account", "", "", Editor.CProperty.enuLongsShorts.None, _NAMESPACE)>
    Public Shared Function ResetAccount(ByVal sAccount As String) As Boolean
        ' Paper-only like AddAccount and DeleteAccount, but it returns the host's Boolean directly
        ' without writing a success or failure log line.
        Dim bReturn As Boolean
        Dim sErrorDescription As String = String.Empty

        Try
            '**********************************************************************

            If Not OTStarted() Or (goUserControl Is Nothing) Or (mdelResetAccount Is Nothing) Then
                _LogActionOP(TL("Cannot reset account, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If

            If StrComp(Name, "paper", CompareMethod.Text) <> 0 AndAlso StrComp(Name, "paper-LabMode", CompareMethod.Text) <> 0 Then
                _LogActionOP(TL("ResetAccount is only valid for the paper broker."), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If

            If sAccount Is Nothing Then
                sAccount = ""
            End If

            ' After an exception caught below, the function falls through and returns False.
            Return CBool(goUserControl.Invoke(mdelResetAccount, sAccount))

            '**********************************************************************
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrorDescription)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription)
        End Try 'Error
    End Function


#End Region 'Broker Connection

#Region " Account "
    ''' <summary></summary>
    ''' <remarks>Returns the margin information
    '''
    ''' Returns: margin
    ''' </remarks>
    <Editor.CProperty("Margin", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts.None, _NAMESPACE)>
    <Editor.COTLanguageFunctions()>
    Public Shared ReadOnly Property Margin() As Double
        Get
            ' Returns 0 with a critical log entry when OT is not started or the delegate is
            ' missing, so a zero here can mean either no margin or no host.
            Dim sErrorDescription As String = String.Empty

            Try
                '**********************************************************************

                If Not OTStarted() Or (goUserControl Is Nothing) Or (mdelMargin Is Nothing) Then
                    _LogActionOP(TL("Cannot use broker properties, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                    Return 0
                End If

                ' CDbl converts the boxed value from Invoke; after a caught exception the getter
                ' returns 0.
                Return CDbl(goUserControl.Invoke(mdelMargin))
                '**********************************************************************
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrorDescription)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription)
            End Try 'Error
        End Get
    End Property

    ''' <summary></summary>
    ''' <remarks>Returns the maximum theoretical buying power information based on the starting cash held in the account
    '''
    ''' Returns: theoretical buying power for the account
    ''' </remarks>
    <Editor.COTLanguageFunctionsAttribute()>
    <Editor.CProperty("TheoreticalBuyingPower", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts.None, _NAMESPACE)>
    Public Shared ReadOnly Property TheoreticalBuyingPower() As Double
        Get
            ' Same shape as Margin: the guard returns 0 and logs, and otherwise the host's value
            ' is converted with CDbl.
            Dim sErrorDescription As String = String.Empty

            Try
                '**********************************************************************

                If Not OTStarted() Or (goUserControl Is Nothing) Or (mdelTheoreticalBuyingPower Is Nothing) Then
                    _LogActionOP(TL("Cannot use broker properties, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                    Return 0
                End If

                Return CDbl(goUserControl.Invoke(mdelTheoreticalBuyingPower))
                '**********************************************************************
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrorDescription)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription)
            End Try 'Error
        End Get
    End Property

    ''' <summary></summary>
    ''' <remarks>Returns the buying power information
    ''' </remarks>
    <Editor.COTLanguageFunctionsAttribute()>
    <Editor.CProperty("BuyingPower", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts.None, _NAMESPACE)>
    Public Shared ReadOnly Property BuyingPower() As Double
        Get
            ' Same shape as Margin: 0 with a critical log when the guard fails or after a caught
            ' exception, otherwise the host's value as a Double.
            Dim sErrorDescription As String = String.Empty

            Try
                '**********************************************************************

                If Not OTStarted() Or (goUserControl Is Nothing) Or (mdelBuyingPower Is Nothing) Then
                    _LogActionOP(TL("Cannot use broker properties, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                    Return 0
                End If

                Return CDbl(goUserControl.Invoke(mdelBuyingPower))
                '**********************************************************************
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrorDescription)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription)
            End Try 'Error
        End Get
    End Property

    ''' <summary></summary>
    ''' <remarks>Returns the equity information
    ''' 
    ''' Returns: Equity
    ''' </remarks>
    <Editor.CProperty("Equity", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts.None, _NAMESPACE)>
    <Editor.COTLanguageFunctions()>
    Public Shared ReadOnly Property Equity() As Double
        Get
            ' Same shape as Margin, using CType to Double for the boxed result; 0 is returned when
            ' the guard fails or an exception is caught.
            Dim sErrorDescription As String = String.Empty

            Try
                '**********************************************************************

                If Not OTStarted() Or (goUserControl Is Nothing) Or (mdelEquity Is Nothing) Then
                    _LogActionOP(TL("Cannot use broker properties, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                    Return 0
                End If

                Return CType(goUserControl.Invoke(mdelEquity), Double)
                '**********************************************************************
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrorDescription)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription)
            End Try 'Error
        End Get
    End Property

    ''' <summary></summary>
    ''' <remarks>Returns the cash held by the account (as it will be converted should the currently held positions be closed) 
    ''' </remarks>
    <Editor.CProperty("Cash", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts.None, _NAMESPACE)>
    <Editor.COTLanguageFunctions()>
    Public Shared ReadOnly Property Cash() As Double
        Get
            ' Same shape as Equity: 0 when the guard fails or an exception is caught, otherwise
            ' the host's cash figure converted to Double.
            Dim sErrorDescription As String = String.Empty

            Try
                '**********************************************************************

                If Not OTStarted() Or (goUserControl Is Nothing) Or (mdelCash Is Nothing) Then
                    _LogActionOP(TL("Cannot use broker properties, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                    Return 0
                End If

                Return CType(goUserControl.Invoke(mdelCash), Double)
                '**********************************************************************
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrorDescription)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription)
            End Try 'Error
        End Get
    End Property

    ''' <summary></summary>
    ''' <remarks>Returns the total amount of dollars invested in long positions (not cash): Sum of (Shares * Last Price)
    ''' </remarks>
    <Editor.COTLanguageFunctionsAttribute()>
    <Editor.CProperty("LongsInvested", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts.None, _NAMESPACE)>
    Public Shared ReadOnly Property LongsInvested() As Double
        Get
            ' Sums Shares times LastPrice over LongPositions(); for example 100 shares at 12.5
            ' plus 40 shares at 50 gives 1250 + 2000 = 3250, and no long positions gives 0.
            Dim sErrorDescription As String = String.Empty
            Dim dReturn As Double = 0
            Dim dTotal As Double = 0
            Dim oPosition As PositionObject

            Try
                '**********************************************************************

                For Each oPosition In LongPositions()
                    ' LongPositions() runs its own OT and delegate guard and returns an empty
                    ' collection when it fails, so in that case the loop does not run and the
                    ' total stays 0.
                    dTotal += oPosition.Shares * oPosition.LastPrice
                Next 'position

                dReturn = dTotal

                '**********************************************************************
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrorDescription)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription)
            End Try 'Error

            ' dReturn is set only after the loop completes, so an exception caught partway through
            ' returns 0 rather than a partial sum.
            Return dReturn
        End Get
    End Property

    ''' <summary></summary>
    ''' <remarks>Returns the total amount of dollars invested in short positions (not cash): Sum of (Shares * Last Price)
    ''' </remarks>
    <Editor.CProperty("ShortsInvested", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts.None, _NAMESPACE)>
    <Editor.COTLanguageFunctions()>
    Public Shared ReadOnly Property ShortsInvested() As Double
        Get
            ' Same sum over ShortPositions(); the sign of the result follows whatever sign
            ' PositionObject.Shares carries for short positions.
            Dim sErrorDescription As String = String.Empty
            Dim dReturn As Double = 0
            Dim dTotal As Double = 0

            Try
                '**********************************************************************
                Dim oPosition As PositionObject

                For Each oPosition In ShortPositions()
                    dTotal += oPosition.Shares * oPosition.LastPrice
                Next 'position

                dReturn = dTotal

                '**********************************************************************
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrorDescription)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription)
            End Try 'Error

            ' As in LongsInvested, a caught exception leaves dReturn at 0 instead of a partial
            ' total.
            Return dReturn
        End Get
    End Property

#End Region 'Account

#Region " Show UI "
    ''' <summary></summary>
    ''' <remarks>Displays the broker user interface
    ''' </remarks>
    <Editor.CProperty("DisplayUI", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts.None, _NAMESPACE)>
    <Editor.COTLanguageFunctions()>
    Public Shared Sub DisplayUI()
        ' Runs the host's display delegate; nothing is returned, so a missing delegate or
        ' unstarted OT is visible only as the critical log entry.
        Dim sErrorDescription As String = String.Empty

        Try
            '**********************************************************************

            If Not OTStarted() Or (goUserControl Is Nothing) Or (mdelDisplayBroker Is Nothing) Then
                _LogActionOP(TL("Cannot DisplayUI, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                Exit Sub
            End If

            goUserControl.Invoke(mdelDisplayBroker)

            '**********************************************************************
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrorDescription)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription)
        End Try 'Error
    End Sub
#End Region 'Show UI

#Region " Position Information "
    <Editor.CProperty("Tradeplans", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts.None, _NAMESPACE)>
    <Editor.COTLanguageFunctions()>
    Public Shared Function Tradeplans() As TradeplansCollection
        ' Joins the host's active tradeplans with the current open positions by symbol and
        ' country, returning one TradeplanObject for each tradeplan that is not completed.
        Dim sErrorDescription As String = String.Empty

        Try
            '**********************************************************************
            Dim oReturn As New TradeplansCollection
            Dim nCnt As Integer
            Dim oITradeplans() As ITradePlan
            Dim oIPositions As PositionsCollection
            Dim oITradeplan As TradeplanObject
            Dim oIPosition As PositionObject

            ' This guard covers only mdelActiveTradeplans; Positions() below applies its own guard
            ' to mdelOpenPositions and returns an empty collection if that delegate is missing.
            If Not OTStarted() Or (goUserControl Is Nothing) Or (mdelActiveTradeplans Is Nothing) Then
                _LogActionOP(TL("Cannot get position information, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                Return oReturn
            End If

            oITradeplans = CType(goUserControl.Invoke(mdelActiveTradeplans), ITradePlan())

            ' Positions are fetched once before the loop, so every tradeplan is matched against
            ' the same snapshot and the host is not queried once per tradeplan.
            oIPositions = Positions()

            ' A Nothing array from the host leaves the returned collection empty.
            If oITradeplans Is Nothing Then
            Else
                For nCnt = 0 To oITradeplans.Length - 1
                    ' Nothing entries and completed tradeplans are skipped; AndAlso stops
                    ' Completed from being read on a Nothing entry.
                    If (Not oITradeplans(nCnt) Is Nothing) AndAlso (Not oITradeplans(nCnt).Completed) Then
                        ''Get the position info
                        If oIPositions.Contains(oITradeplans(nCnt).Symbol, oITradeplans(nCnt).Country) Then
                            ' A position matches only when both symbol and country match the
                            ' tradeplan's.
                            oIPosition = oIPositions.GetPositionObject(oITradeplans(nCnt).Symbol, oITradeplans(nCnt).Country)
                        Else
                            ' A tradeplan with no matching position gets a PositionObject built
                            ' from Nothing, so every TradeplanObject carries a position object.
                            oIPosition = New PositionObject(Nothing)
                        End If

                        oITradeplan = New TradeplanObject(oITradeplans(nCnt), oIPosition)
                        oReturn.Add(oITradeplan)
                    End If
                Next 'nCnt
            End If
            '**********************************************************************
            Return oReturn
            '**********************************************************************
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrorDescription)
            ' After a caught exception the function returns Nothing, not an empty collection.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription)
        End Try 'Error
    End Function

    <Editor.CProperty("Positions", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts.None, _NAMESPACE)>
    <Editor.COTLanguageFunctions()>
    Public Shared Function Positions() As PositionsCollection
        ' Wraps each non-Nothing IPosition in a PositionObject and keeps it only when IsLong or
        ' IsShort is True, so flat positions from the host are left out.
        Dim sErrorDescription As String = String.Empty

        Try
            '**********************************************************************
            Dim oReturn As New PositionsCollection
            Dim nCnt As Integer
            Dim oIPositions() As IPosition
            Dim oIPosition As PositionObject

            If Not OTStarted() Or (goUserControl Is Nothing) Or (mdelOpenPositions Is Nothing) Then
                _LogActionOP(TL("Cannot get position information, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                Return oReturn
            End If

            oIPositions = CType(goUserControl.Invoke(mdelOpenPositions), IPosition())

            If oIPositions Is Nothing Then
            Else
                For nCnt = 0 To oIPositions.Length - 1
                    If (Not oIPositions(nCnt) Is Nothing) Then
                        oIPosition = New PositionObject(oIPositions(nCnt))

                        If oIPosition.IsLong Or oIPosition.IsShort Then oReturn.Add(oIPosition)
                    End If
                Next 'nCnt
            End If
            '**********************************************************************
            Return oReturn
            '**********************************************************************
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrorDescription)
            ' After a caught exception the function returns Nothing; the guard failure path
            ' returns an empty collection instead.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription)
        End Try 'Error
    End Function

    <Editor.COTLanguageFunctionsAttribute()>
    <Editor.CProperty("LongPositions", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts.None, _NAMESPACE)>
    Public Shared Function LongPositions() As PositionsCollection
        ' Same walk as Positions() but keeps only entries whose IsLong is True; LongsInvested sums
        ' over this result.
        Dim sErrorDescription As String = String.Empty

        Try
            '**********************************************************************
            Dim oReturn As New PositionsCollection
            Dim nCnt As Integer
            Dim oIPositions() As IPosition
            Dim oIPosition As PositionObject

            If Not OTStarted() Or (goUserControl Is Nothing) Or (mdelOpenPositions Is Nothing) Then
                _LogActionOP(TL("Cannot get position information, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                Return oReturn
            End If

            oIPositions = CType(goUserControl.Invoke(mdelOpenPositions), IPosition())

            If oIPositions Is Nothing Then
            Else
                For nCnt = 0 To oIPositions.Length - 1
                    If (Not oIPositions(nCnt) Is Nothing) Then
                        oIPosition = New PositionObject(oIPositions(nCnt))
                        If oIPosition.IsLong Then oReturn.Add(oIPosition)
                    End If
                Next 'nCnt
            End If
            '**********************************************************************
            Return oReturn
            '**********************************************************************
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrorDescription)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription)
        End Try 'Error
    End Function

    <Editor.CProperty("ShortPositions", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts.None, _NAMESPACE)>
    <Editor.COTLanguageFunctions()>
    Public Shared Function ShortPositions() As PositionsCollection
        ' Same walk as Positions() but keeps only entries whose IsShort is True; ShortsInvested
        ' sums over this result.
        Dim sErrorDescription As String = String.Empty

        Try
            '**********************************************************************
            Dim oReturn As New PositionsCollection
            Dim nCnt As Integer
            Dim oIPositions() As IPosition
            Dim oIPosition As PositionObject

            If Not OTStarted() Or (goUserControl Is Nothing) Or (mdelOpenPositions Is Nothing) Then
                _LogActionOP(TL("Cannot get position information, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                Return oReturn
            End If

            oIPositions = CType(goUserControl.Invoke(mdelOpenPositions), IPosition())

            If oIPositions Is Nothing Then
            Else
                For nCnt = 0 To oIPositions.Length - 1
                    If (Not oIPositions(nCnt) Is Nothing) Then
                        oIPosition = New PositionObject(oIPositions(nCnt))
                        If oIPosition.IsShort Then oReturn.Add(oIPosition)
                    End If
                Next 'nCnt
            End If
            '**********************************************************************
            Return oReturn
            '**********************************************************************
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrorDescription)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription)
        End Try 'Error
    End Function

    <Editor.CProperty("Orders", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts.None, _NAMESPACE)>
    <Editor.COTLanguageFunctions()>
    Public Shared Function Orders() As OrdersCollection
        ' Every non-Nothing IOrder from the host is wrapped and kept; no filtering by order state
        ' happens here, unlike the flat-position filter in Positions().
        Dim sErrorDescription As String = String.Empty

        Try
            '**********************************************************************
            Dim oReturn As New OrdersCollection
            Dim nCnt As Integer
            Dim oIOrders() As IOrder
            Dim oIOrder As OrderObject

            If Not OTStarted() Or (goUserControl Is Nothing) Or (mdelOrders Is Nothing) Then
                _LogActionOP(TL("Cannot get order information, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                Return oReturn
            End If

            oIOrders = CType(goUserControl.Invoke(mdelOrders), IOrder())

            If oIOrders Is Nothing Then
            Else
                For nCnt = 0 To oIOrders.Length - 1
                    If (Not oIOrders(nCnt) Is Nothing) Then
                        oIOrder = New OrderObject(oIOrders(nCnt))
                        oReturn.Add(oIOrder)
                    End If
                Next 'nCnt
            End If
            '**********************************************************************
            Return oReturn
            '**********************************************************************
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrorDescription)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription)
        End Try 'Error
    End Function
#End Region 'Position Information

#Region " Trade "
    <Editor.COTLanguageFunctionsAttribute()>
    <Editor.CProperty("Buy", "", _CATEGORY, "Symbol, Country, TradePlan, Shares", "", "", Editor.CProperty.enuLongsShorts.None, _NAMESPACE)>
    Public Shared Function Buy(ByVal sSymbol As String, ByVal sCountry As String, ByVal sTradePlan As String, ByVal nShares As Integer) As Boolean
        ' Explicit-quantity form: bTradeplanSpecifiesQuantity is False and nShares is passed as
        ' the quantity, with symbol and country upper-cased first.
        Dim sErrorDescription As String = String.Empty

        Try
            '**********************************************************************

            If Not OTStarted() Or (goUserControl Is Nothing) Or (mdelExecuteTradePlan Is Nothing) Then
                _LogActionOP(TL("Cannot call Broker.Buy, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If

            ' An open profile is also required, checked only after the OT guard, so the first
            ' failure logged is the more basic one.
            If Not ProfileIsOpen() Then
                _LogActionOP(TL("Cannot call Broker.Buy, without an open profile!"), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If

            ' A False from the host logs a critical line naming the tradeplan, share count and
            ' upper-cased symbol and returns False; True is returned only when the host reports
            ' success, and a caught exception leaves the result False.
            If Not CBool(goUserControl.Invoke(mdelExecuteTradePlan, sTradePlan, IOrder.enuOrderAction.ActionBuy, sSymbol.ToUpper, sCountry.ToUpper, False, CType(nShares, Integer))) Then
                _LogActionOP(TL("Executing tradeplan %1 to buy %2 shares of %3 FAILED!", sTradePlan, nShares, sSymbol.ToUpper), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If
            Return True
            '**********************************************************************
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrorDescription)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription)
        End Try 'Error
    End Function

    <Editor.COTLanguageFunctionsAttribute()>
    <Editor.CProperty("Buy", "", _CATEGORY, "SymbolObject, TradePlan, Shares", "", "", Editor.CProperty.enuLongsShorts.None, _NAMESPACE)>
    Public Shared Function Buy(ByVal oSymbol As OTOmniPilotLanguage2008.SymbolObject, ByVal sTradePlan As String, ByVal nShares As Integer) As Boolean
        ' Takes symbol and country from the SymbolObject; a Nothing object is refused after the OT
        ' and profile checks.
        Dim sErrorDescription As String = String.Empty

        Try
            '**********************************************************************

            If Not OTStarted() Or (goUserControl Is Nothing) Or (mdelExecuteTradePlan Is Nothing) Then
                _LogActionOP(TL("Cannot call Broker.Buy, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If

            If Not ProfileIsOpen() Then
                _LogActionOP(TL("Cannot call Broker.Buy, without an open profile!"), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If

            If (oSymbol Is Nothing) Then
                _LogActionOP(TL("Cannot call Broker.Buy() with Nothing as SymbolObject!"), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If

            If Not CBool(goUserControl.Invoke(mdelExecuteTradePlan, sTradePlan, IOrder.enuOrderAction.ActionBuy, oSymbol.Symbol.ToUpper, oSymbol.Country.ToUpper, False, CType(nShares, Integer))) Then
                _LogActionOP(TL("Executing tradeplan %1 to buy %2 shares of %3 FAILED!", sTradePlan, nShares, oSymbol.Symbol.ToUpper), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If
            Return True
            '**********************************************************************
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrorDescription)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription)
        End Try 'Error
    End Function

    <Editor.CProperty("Buy", "", _CATEGORY, "Symbol, Country, TradePlan", "", "", Editor.CProperty.enuLongsShorts.None, _NAMESPACE)>
    <Editor.COTLanguageFunctions()>
    Public Shared Function Buy(ByVal sSymbol As String, ByVal sCountry As String, ByVal sTradePlan As String) As Boolean
        ' Tradeplan-quantity form: passes True with a quantity of 0, so the amount to buy is left
        ' to the named tradeplan.
        Dim sErrorDescription As String = String.Empty

        Try
            '**********************************************************************

            If Not OTStarted() Or (goUserControl Is Nothing) Or (mdelExecuteTradePlan Is Nothing) Then
                _LogActionOP(TL("Cannot call Broker.Buy, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If

            If Not ProfileIsOpen() Then
                _LogActionOP(TL("Cannot call Broker.Buy, without an open profile!"), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If

            If Not CBool(goUserControl.Invoke(mdelExecuteTradePlan, sTradePlan, IOrder.enuOrderAction.ActionBuy, sSymbol.ToUpper, sCountry.ToUpper, True, 0)) Then
                _LogActionOP(TL("Executing tradeplan %1 to buy %2 FAILED!", sTradePlan, sSymbol.ToUpper), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If
            Return True
            '**********************************************************************
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrorDescription)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription)
        End Try 'Error
    End Function

    <Editor.CProperty("Buy", "", _CATEGORY, "SymbolObject, TradePlan", "", "", Editor.CProperty.enuLongsShorts.None, _NAMESPACE)>
    <Editor.COTLanguageFunctions()>
    Public Shared Function Buy(ByVal oSymbol As OTOmniPilotLanguage2008.SymbolObject, ByVal sTradePlan As String) As Boolean
        ' SymbolObject version of the tradeplan-quantity Buy; it refuses a Nothing object before
        ' calling the host.
        Dim sErrorDescription As String = String.Empty

        Try
            '**********************************************************************

            If Not OTStarted() Or (goUserControl Is Nothing) Or (mdelExecuteTradePlan Is Nothing) Then
                _LogActionOP(TL("Cannot call Broker.Buy, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If

            If Not ProfileIsOpen() Then
                _LogActionOP(TL("Cannot call Broker.Buy, without an open profile!"), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If

            If (oSymbol Is Nothing) Then
                _LogActionOP(TL("Cannot call Broker.Buy with Nothing as SymbolObject!"), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If

            If Not CBool(goUserControl.Invoke(mdelExecuteTradePlan, sTradePlan, IOrder.enuOrderAction.ActionBuy, oSymbol.Symbol.ToUpper, oSymbol.Country.ToUpper, True, 0)) Then
                _LogActionOP(TL("Executing tradeplan %1 to buy %2 FAILED!", sTradePlan, oSymbol.Symbol.ToUpper), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If
            Return True
            '**********************************************************************
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrorDescription)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription)
        End Try 'Error
    End Function

    <Editor.CProperty("Sell", "", _CATEGORY, "Symbol, Country, TradePlan, Shares", "", "", Editor.CProperty.enuLongsShorts.None, _NAMESPACE)>
    <Editor.COTLanguageFunctions()>
    Public Shared Function Sell(ByVal sSymbol As String, ByVal sCountry As String, ByVal sTradePlan As String, ByVal nShares As Integer) As Boolean
        ' Mirror of the explicit-quantity Buy with ActionSell; the four Sell overloads follow the
        ' same four shapes as Buy.
        Dim sErrorDescription As String = String.Empty

        Try
            '**********************************************************************

            If Not OTStarted() Or (goUserControl Is Nothing) Or (mdelExecuteTradePlan Is Nothing) Then
                _LogActionOP(TL("Cannot call Broker.Sell, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If

            If Not ProfileIsOpen() Then
                _LogActionOP(TL("Cannot call Broker.Sell, without an open profile!"), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If

            If Not CBool(goUserControl.Invoke(mdelExecuteTradePlan, sTradePlan, IOrder.enuOrderAction.ActionSell, sSymbol.ToUpper, sCountry.ToUpper, False, CType(nShares, Integer))) Then
                _LogActionOP(TL("Executing tradeplan %1 to sell %2 shares of %3 FAILED!", sTradePlan, nShares, sSymbol.ToUpper), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If
            Return True
            '**********************************************************************
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrorDescription)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription)
        End Try 'Error
    End Function

    ''' <summary>
    ''' SymbolObject version of the explicit-quantity Sell; checks run in the order OT, profile,
    ''' then Nothing object.
    ''' </summary>
    <Editor.CProperty("Sell", "", _CATEGORY, "SymbolObject, TradePlan, Shares", "", "", Editor.CProperty.enuLongsShorts.None, _NAMESPACE)>
    <Editor.COTLanguageFunctions()>
    Public Shared Function Sell(ByVal oSymbol As OTOmniPilotLanguage2008.SymbolObject, ByVal sTradePlan As String, ByVal nShares As Integer) As Boolean
        Dim sErrorDescription As String = String.Empty

        Try
            '**********************************************************************

            If Not OTStarted() Or (goUserControl Is Nothing) Or (mdelExecuteTradePlan Is Nothing) Then
                _LogActionOP(TL("Cannot call Broker.Sell, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If

            If Not ProfileIsOpen() Then
                _LogActionOP(TL("Cannot call Broker.Sell, without an open profile!"), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If

            If (oSymbol Is Nothing) Then
                _LogActionOP(TL("Cannot call Broker.Sell with Nothing as SymbolObject!"), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If

            If Not CBool(goUserControl.Invoke(mdelExecuteTradePlan, sTradePlan, IOrder.enuOrderAction.ActionSell, oSymbol.Symbol.ToUpper, oSymbol.Country.ToUpper, False, CType(nShares, Integer))) Then
                _LogActionOP(TL("Executing tradeplan %1 to sell %2 shares of %3 FAILED!", sTradePlan, nShares, oSymbol.Symbol.ToUpper), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If
            Return True
            '**********************************************************************
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrorDescription)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription)
        End Try 'Error
    End Function

    <Editor.COTLanguageFunctionsAttribute()>
    <Editor.CProperty("Sell", "", _CATEGORY, "Symbol, Country, TradePlan", "", "", Editor.CProperty.enuLongsShorts.None, _NAMESPACE)>
    Public Shared Function Sell(ByVal sSymbol As String, ByVal sCountry As String, ByVal sTradePlan As String) As Boolean
        ' Tradeplan-quantity Sell: True and 0 are passed, leaving the amount to the tradeplan.
        Dim sErrorDescription As String = String.Empty

        Try
            '**********************************************************************

            If Not OTStarted() Or (goUserControl Is Nothing) Or (mdelExecuteTradePlan Is Nothing) Then
                _LogActionOP(TL("Cannot call Broker.Sell, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If

            If Not ProfileIsOpen() Then
                _LogActionOP(TL("Cannot call Broker.Sell, without an open profile!"), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If

            If Not CBool(goUserControl.Invoke(mdelExecuteTradePlan, sTradePlan, IOrder.enuOrderAction.ActionSell, sSymbol.ToUpper, sCountry.ToUpper, True, 0)) Then
                _LogActionOP(TL("Executing tradeplan %1 to sell %2 FAILED!", sTradePlan, sSymbol.ToUpper), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If
            Return True
            '**********************************************************************
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrorDescription)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription)
        End Try 'Error
    End Function

    <Editor.COTLanguageFunctionsAttribute()>
    <Editor.CProperty("Sell", "", _CATEGORY, "SymbolObject, TradePlan", "", "", Editor.CProperty.enuLongsShorts.None, _NAMESPACE)>
    Public Shared Function Sell(ByVal oSymbol As OTOmniPilotLanguage2008.SymbolObject, ByVal sTradePlan As String) As Boolean
        ' SymbolObject version of the tradeplan-quantity Sell.
        Dim sErrorDescription As String = String.Empty

        Try
            '**********************************************************************

            If Not OTStarted() Or (goUserControl Is Nothing) Or (mdelExecuteTradePlan Is Nothing) Then
                _LogActionOP(TL("Cannot call Broker.Sell, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If

            If Not ProfileIsOpen() Then
                _LogActionOP(TL("Cannot call Broker.Sell, without an open profile!"), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If

            If (oSymbol Is Nothing) Then
                _LogActionOP(TL("Cannot call Broker.Sell with Nothing as SymbolObject!"), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If

            If Not CBool(goUserControl.Invoke(mdelExecuteTradePlan, sTradePlan, IOrder.enuOrderAction.ActionSell, oSymbol.Symbol.ToUpper, oSymbol.Country.ToUpper, True, 0)) Then
                _LogActionOP(TL("Executing tradeplan %1 to sell %2 FAILED!", sTradePlan, oSymbol.Symbol.ToUpper), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If
            Return True
            '**********************************************************************
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrorDescription)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription)
        End Try 'Error
    End Function

    <Editor.CProperty("CloseTradeplan", "", _CATEGORY, "Symbol", "", "", Editor.CProperty.enuLongsShorts.None, _NAMESPACE)>
    <Editor.COTLanguageFunctionsAttribute()>
    Public Shared Function CloseTradeplan(ByVal sSymbol As String) As Boolean
        ' Closes by symbol only, upper-cased; no country is passed, so which tradeplans match the
        ' symbol is up to the host delegate.
        Dim sErrorDescription As String = String.Empty

        Try
            '**********************************************************************

            If Not OTStarted() Or (goUserControl Is Nothing) Or (mdelCloseTradeplan Is Nothing) Then
                _LogActionOP(TL("Cannot call ClosePosition(), without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If

            ' Nothing becomes an empty string so the length test can run; an empty symbol returns
            ' False without calling the host, while CloseAllTradeplans passes Nothing through to
            ' the host.
            If sSymbol Is Nothing Then
                sSymbol = ""
            End If

            If sSymbol.Length > 0 Then Return CBool(goUserControl.Invoke(mdelCloseTradeplan, sSymbol.ToUpper))

            Return False
            '**********************************************************************
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrorDescription)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription)
        End Try 'Error
    End Function

    <Editor.COTLanguageFunctionsAttribute()>
    <Editor.CProperty("CloseTradeplan", "", _CATEGORY, "Symbol", "", "", Editor.CProperty.enuLongsShorts.None, _NAMESPACE)>
    Public Shared Function CloseTradeplan(ByVal oSymbol As OTOmniPilotLanguage2008.SymbolObject) As Boolean
        ' Same as the string form but reads the symbol from a SymbolObject, refusing a Nothing
        ' object with a critical log entry.
        Dim sErrorDescription As String = String.Empty

        Try
            '**********************************************************************

            If Not OTStarted() Or (goUserControl Is Nothing) Or (mdelCloseTradeplan Is Nothing) Then
                _LogActionOP(TL("Cannot call ClosePosition(), without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If

            If (oSymbol Is Nothing) Then
                _LogActionOP(TL("Cannot call Broker.ClosePosition with Nothing as SymbolObject!"), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If

            ' An empty symbol returns False without calling the host.
            If oSymbol.Symbol.Length > 0 Then Return CBool(goUserControl.Invoke(mdelCloseTradeplan, oSymbol.Symbol.ToUpper))

            Return False
            '**********************************************************************
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrorDescription)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription)
        End Try 'Error
    End Function

    <Editor.COTLanguageFunctionsAttribute()>
    <Editor.CProperty("CloseTradeplan", "", _CATEGORY, "Symbol", "", "", Editor.CProperty.enuLongsShorts.None, _NAMESPACE)>
    Public Shared Function CloseTradeplan(ByVal oTradeplan As TradeplanObject) As Boolean
        ' Uses only the tradeplan's symbol, upper-cased, so it closes through the same delegate
        ' and with the same argument as CloseTradeplan(sSymbol).
        Dim sErrorDescription As String = String.Empty

        Try
            '**********************************************************************

            If Not OTStarted() Or (goUserControl Is Nothing) Or (mdelCloseTradeplan Is Nothing) Then
                _LogActionOP(TL("Cannot call CloseTradeplan(), without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If

            Return CBool(goUserControl.Invoke(mdelCloseTradeplan, oTradeplan.Symbol.ToUpper))

            '**********************************************************************
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrorDescription)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription)
        End Try 'Error
    End Function

    <Editor.CProperty("CloseAllTradeplans", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts.None, _NAMESPACE)>
    <Editor.COTLanguageFunctionsAttribute()>
    Public Shared Function CloseAllTradeplans() As Boolean
        ' Invokes the close delegate once with Nothing as its symbol and returns the host's
        ' Boolean, or False when the guard fails or an exception is caught.
        Dim sErrorDescription As String = String.Empty

        Try
            '**********************************************************************

            If Not OTStarted() Or (goUserControl Is Nothing) Or (mdelCloseTradeplan Is Nothing) Then
                _LogActionOP(TL("Cannot call CloseAllTradeplans(), without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                Return False
            End If

            ' Wrapping Nothing in a one-element array makes the delegate receive Nothing as its
            ' single sSymbol argument; passing Nothing alone to Invoke's ParamArray would instead
            ' be taken as the whole argument list being Nothing.
            Return CBool(goUserControl.Invoke(mdelCloseTradeplan, New Object() {Nothing}))

            '**********************************************************************
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrorDescription)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription)
        End Try 'Error
    End Function

#End Region 'Trade

#Region " Order Information "
    ''' <summary>
    ''' Not tagged as a language function; returns the host's tradeplan state for a symbol, country,
    ''' exchange, symbol type, periodicity and compression.
    ''' </summary>
    <CLSCompliant(False)>
    Public Shared Function _TradeplanState(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType,
                            ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short) As AlbeTix.ITradePlan.TypeTradePlanState

        Dim sErrorDescription As String = String.Empty

        ' Calls the delegate directly, so it runs synchronously on the caller's thread rather than
        ' through goUserControl, and it skips the OTStarted check the other members make; after a
        ' caught exception the default TypeTradePlanState value is returned.
        Try
            '**********************************************************************
            Return mdelTradeplanState.Invoke(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression)
            '**********************************************************************
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrorDescription)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription)
        End Try 'Error
    End Function

#End Region 'Order Information
End Class
