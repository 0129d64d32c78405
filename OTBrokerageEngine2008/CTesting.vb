' Sets up a brokerage engine and runs self-tests against its broker clients, and it is exposed to
' COM. Initialize must run first: it opens the brokerage database, builds the shared utility,
' data, analysis, alert and trade-plan managers, registers one client per broker name, and
' subscribes this object to each client's events. The test routines then walk the registered
' clients. They read per-broker credentials from the INI table, connect, optionally place an
' order, and disconnect. They add to caller-owned counters passed ByRef, and throw only when
' bErrorOnFailure is set. The event handlers only write status text to goProcess.ProcessMajor.
Imports dao
Imports System.Runtime.InteropServices
Imports OTUtility2008
Imports AlbeTix
Imports OTBrokerageUtility2008
Imports OTBrokerageUI2008
Imports OTReportingEngine2008
Imports System.Data.SqlClient
Imports OTTradePlanEngine2008
Imports MelneRex
Imports OTMBTrading2008

''' <summary>
''' The two GUIDs are the COM class and interface identifiers, so changing either breaks existing
''' COM registrations of this class.
''' </summary>
<ComClass("E0485B38-0EF7-48B7-979E-32EC06F00941", "AFE389B6-4418-4050-B8D5-DC8A294874A1")> _
Public Class CTesting
	Implements IBrokerEventsNotify

	''' <summary>
	''' Per-broker keys are built by appending a suffix to the client's Name, so the paper broker's
	''' user id is stored under "Paper_UserID" in this section.
	''' </summary>
	Private Const INI_SECTION_SETTINGS As String = "Brokerage Settings"
	Private Const INI_ITEM_DEFAULT_BROKER As String = "Default Broker"
	Private Const INI_ITEM_PASSWORD As String = "_Password"
	Private Const INI_ITEM_USERID As String = "_UserID"

	Private Const NIRVANA_USERID As String = "<NIRVANA_USER_ID>"
	Private Const NIRVANA_Password As String = "<NIRVANA_PASSWORD>"
	Private Const MBTRADING_USERID As String = "<MBTRADING_USER_ID>"
	Private Const MBTRADING_PW As String = "<MBTRADING_PASSWORD>"
	''' <summary>
	''' These names are the keys in mcolBrokers, and Initialize looks up the lab and game clients by
	''' the same constants.
	''' </summary>
	Private Const PAPER_BROKER As String = "Paper"
	Private Const LAB_PAPER_BROKER As String = "Paper-LabMode"
	Private Const GAME_PAPER_BROKER As String = "Paper-GameMode"
	Private Const NIRVANA_BROKER As String = "Nirvana"
	Private Const NO_BROKER As String = "None"
	Private Const MB_TRADING As String = "MB Trading"
	Private Const INERACTIVE_BROKERS As String = "Interactive Brokers"

	Private mcolBrokers As IBrokerClientCollection
	Private moDefaultClient As IBrokerClient

	Private moBrokerageDB As dao.Database
	Private moNotifyManager As CNotificationManager
	Private moDataManager As IDataManager
	Private moAnalyzeManager As IAnalyzeManager
	Private moOTUtility As IOTUtility
	Private moAlertManager As IAlertManager
	Private moDefaultTradePlanMgr As ITradePlanManager
	Private moGameControl As IGameControl
	Private moLabControl As ILabControl
	Private moOTWeb As COTWeb

	''' <summary>
	''' Handed to every client's AdviseBrokerEvents when this object subscribes.
	''' </summary>
	Private msBrokerHandle As String

	''' <summary>
	''' Objects are built in dependency order: the utility before the analyze manager, the data and
	''' analyze managers before the alert manager, and the clients before the lab and game controls
	''' that take them. Any exception that passes FilterNativeException is logged and not rethrown,
	''' so fields after the failing step stay Nothing.
	''' </summary>
	Public Sub Initialize(ByVal oSignalWatch As IOTSignalWatch, ByVal oOTAlertNotify As IAlertNotify, ByVal oOTOrderNotify As IOrderEventsNotify, ByVal oOTOrderNotificationNotify As IOrderNotificationEventsNotify, ByVal nCustNum As Integer)
		Dim sStackTrace As String = String.Empty

		Try
			goProcess.ProcessMajor = "Initializing Brokerage Engine"
			modMain.goSecurity.Initialize()

			Call CThreadPool.Initialize()

			' This single database handle is shared by the trade-plan manager, every broker client
			' and both controls.
			moBrokerageDB = goDBEngine().OpenDatabase(CDBUtils.BrokerageDBPath)

			moOTUtility = New COTUtility(oSignalWatch, oOTAlertNotify, Nothing, oOTOrderNotify, Nothing, oOTOrderNotificationNotify, Nothing, nCustNum)

			moNotifyManager = New CNotificationManager

			moDataManager = New CDataManager(oSignalWatch, Nothing)
			moAnalyzeManager = New CAnalyzeManager(moOTUtility)
			moAlertManager = New CAlertManager(moDataManager, moAnalyzeManager, moOTUtility, CDBUtils.BrokerageDBPath)

			moDefaultTradePlanMgr = New CTradePlanManager(Nothing, Nothing, Nothing, moOTUtility, moBrokerageDB)

			moOTWeb = New COTWeb()

			'Add the brokers in this order - the first one will be the default
			mcolBrokers.AddClient(PAPER_BROKER, New CPaperClient(moDataManager, moAnalyzeManager, moOTUtility, moNotifyManager, moBrokerageDB))

			' Lab and game clients are paper clients that differ only by name and mode. They must
			' be added before the controls below fetch them by name.
			mcolBrokers.AddClient(LAB_PAPER_BROKER, New CPaperClient(moDataManager, moAnalyzeManager, moOTUtility, moNotifyManager, moBrokerageDB, LAB_PAPER_BROKER, enuMode.eLabMode))
			mcolBrokers.AddClient(GAME_PAPER_BROKER, New CPaperClient(moDataManager, moAnalyzeManager, moOTUtility, moNotifyManager, moBrokerageDB, GAME_PAPER_BROKER, enuMode.eGameMode))

			mcolBrokers.AddClient(NIRVANA_BROKER, New CNirvanaClient(moDataManager, moAnalyzeManager, moOTUtility, moNotifyManager, moBrokerageDB))

			mcolBrokers.AddClient(MB_TRADING, New CMBClient(moDataManager, moAnalyzeManager, moOTUtility, moNotifyManager, moBrokerageDB, Nothing))

			' Each control is bound to its matching paper client from the collection.
			moLabControl = New CLabControl(moDataManager, moAnalyzeManager, mcolBrokers.Client(LAB_PAPER_BROKER), moOTUtility, moNotifyManager, moAlertManager, moBrokerageDB)
			moGameControl = New CGameControl(moDataManager, moAnalyzeManager, mcolBrokers.Client(GAME_PAPER_BROKER), moOTUtility, moNotifyManager, moBrokerageDB)

			Dim oClient As IBrokerClient

			' Registers this object as the event sink for every client, so connect and logon
			' events reach the handlers at the end of the class.
			For Each oClient In mcolBrokers.Clients
				Call oClient.AdviseBrokerEvents(Me, msBrokerHandle)

			Next oClient

			' Clears the status text once setup has finished.
			goProcess.ProcessMajor = ""

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
			' Err.Number and Err.Description are passed with the managed stack plus any native
			' stack text that the filter collected.
			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace)

		End Try
	End Sub

	''' <summary>
	''' Counts one test per client. A client that cannot connect adds one failure. When
	''' bErrorOnFailure is set, the client is disconnected and the INI reader disposed before
	''' throwing. Otherwise every client is disconnected whether or not it connected.
	''' </summary>
	Private Sub TestConnection(ByVal bErrorOnFailure As Boolean, ByRef lNumTests As Int32, ByRef lNumFailed As Int32)
		Dim oClient As IBrokerClient
		Dim sAccountNum As String
		Dim sPassword As String
		Dim sHandle As String
		Dim oIni As New CIni(CDBUtils.BrokerageDBPath, CDBUtils.INITableName)

		For Each oClient In mcolBrokers.Clients
			lNumTests += 1

			' A missing key yields an empty string, so the client is still asked to connect with
			' blank credentials.
			sAccountNum = oIni.LoadData(INI_SECTION_SETTINGS, oClient.Name & INI_ITEM_USERID, "")
			sPassword = oIni.LoadData(INI_SECTION_SETTINGS, oClient.Name & INI_ITEM_PASSWORD, "")

			If oClient.Connect(sAccountNum, sPassword, "Test", "", 0, 0, 60, 0, "", "", sHandle) = False Then
				lNumFailed += 1

				If bErrorOnFailure = True Then
					oClient.Disconnect()
					Call oIni.Dispose()
					Throw New Exception("Failed to connect to broker: " & oClient.Name)
				End If
			End If

			oClient.Disconnect()

		Next oClient

		Call oIni.Dispose()
	End Sub

	''' <summary>
	''' Counts one test per client and at most one failure per client. An order is attempted only
	''' after a successful connect, so a failed connect never also counts as a failed order.
	''' </summary>
	Private Sub TestBasicOrdering(ByVal bErrorOnFailure As Boolean, ByRef lNumTests As Int32, ByRef lNumFailed As Int32)
		Dim oClient As IBrokerClient
		Dim sAccountNum As String
		Dim sPassword As String
		Dim oIni As New CIni(CDBUtils.BrokerageDBPath, CDBUtils.INITableName)
		Dim oOrderDetails As IBrokerClient.TypePlaceOrderDetails
		Dim sOrderID As String
		Dim sHandle As String

		For Each oClient In mcolBrokers.Clients
			lNumTests += 1

			sAccountNum = oIni.LoadData(INI_SECTION_SETTINGS, oClient.Name & INI_ITEM_USERID, "")
			sPassword = oIni.LoadData(INI_SECTION_SETTINGS, oClient.Name & INI_ITEM_PASSWORD, "")

			If oClient.Connect(sAccountNum, sPassword, "Test", "", 0, 0, 60, 0, "", "", sHandle) = False Then
				lNumFailed += 1

				If bErrorOnFailure = True Then
					oClient.Disconnect()
					Call oIni.Dispose()
					Throw New Exception("Failed to connect to broker: " & oClient.Name)
				End If

			Else

				' Assumes the connected client exposes at least one account and uses the first
				' one.
				oOrderDetails.sAccountName = oClient.AccountCollection.Accounts(0).AccountName
				oOrderDetails.sSymbol = "DELL"
				oOrderDetails.nPeriodicity = enuPeriodicity.ePeriodicityDaily
				oOrderDetails.nCompression = 1
				oOrderDetails.nOrderAction = IOrder.enuOrderAction.eOrderActionBuy
				oOrderDetails.nOrderType = IOrder.enuOrderType.eOrderTypeMarket
				oOrderDetails.nOrderTIF = IOrder.enuTimeInForce.eTIFDay
				oOrderDetails.sOrderRoute = "Default"
				' Order is a one-unit market buy on the daily period, good for the day, on the
				' default route.
				oOrderDetails.fQuantity = 1

				If oClient.PlaceOrder(oOrderDetails, sOrderID) = False Then
					lNumFailed += 1

					If bErrorOnFailure = True Then
						oClient.Disconnect()
						Call oIni.Dispose()
						Throw New Exception("Failed to place Market order for broker: " & oClient.Name)
					End If
				End If

			End If

			oClient.Disconnect()

		Next oClient

		Call oIni.Dispose()
	End Sub

	Private Sub TestBinaryData(ByVal bErrorOnFailure As Boolean, ByRef lNumTests As Int32, ByRef lNumFailed As Int32)
	End Sub

	''' <summary>
	''' Checks that an account survives a round trip through CBinaryUtils. A populated account with
	''' commissions and one deposit is serialized, read back, and compared. No broker connection is
	''' involved, and exactly one test is counted.
	''' </summary>
	Private Sub TestAccountBinary(ByVal bErrorOnFailure As Boolean, ByRef lNumTests As Int32, ByRef lNumFailed As Int32)
		Dim oAcct As IAccount
		Dim oAcctNew As IAccount
		Dim oCommInfo As IAccount.TypeAccountCommission
		Dim bytAccounts() As Byte

		lNumTests += 1

		' These values only need to be distinct and non-default so that a lossy conversion would
		' change the comparison.
		oCommInfo.dCommissionStocks = 0.03
		oCommInfo.nMaxCommissionType = enuCalculationMethod.eCalcTypeFlat
		oCommInfo.nCommissionTypeStocks = enuCalculationMethod.eCalcTypeFlat
		oCommInfo.dMinCommission = 0.01
		oCommInfo.dMaxCommission = 1
		oCommInfo.bMaxCommissionEnabled = True

		oAcct = New CAccount
		oAcct.AccountName = "Test"
		oAcct.AccountNumber = "TestNumber"
		oAcct.AccountType = IAccount.enuAccountType.eBusinessAccount
		oAcct.Bank = "Chase"
		oAcct.Branch = "Parmer Lane"
		oAcct.Credit = 50000
		oAcct.CurrentBP = 100000
		oAcct.CurrentCash = 50000
		oAcct.CurrentEquity = 50000
		oAcct.CustomerInfo = "Test Customer"
		oAcct.DefaultAccount = True
		oAcct.Margin = 0.5

		oAcct.OpeningBalance = 50000
		oAcct.TaxType = IAccount.enuTaxType.eTaxTypeNQ
		' The deposit puts a transaction in the serialized data, so the transaction list is
		' covered by the round trip too.
		Call oAcct.AddTransaction(Now, IAccount.enuTransactionType.eTransTypeDeposit, 50000, "Test Deposit")

		Call oAcct.SetCommissions(oCommInfo)

		Call CBinaryUtils.AccountToBinary(oAcct, bytAccounts)

		oAcctNew = CBinaryUtils.AccountFromBinary(bytAccounts)
		' Equality is judged by the deserialized account's IComparable result, where 0 means a
		' match. The cast throws if the account type does not implement IComparable.
		If CType(oAcctNew, IComparable).CompareTo(oAcct) <> 0 Then
			lNumFailed += 1
			If bErrorOnFailure Then
				Throw New Exception("Binary data conversion failed for an IAccount object.")
			End If
		End If

	End Sub


	''' <summary>
	''' Public entry that hands the test to the paper client's own TestPortfolio with the same
	''' counters. A client that is not a CPaperClient fails the cast, and that exception is logged
	''' here instead of reaching the caller.
	''' </summary>
	Public Sub TestPortfolio(ByVal oPaperClient As IBrokerClient, ByVal bErrorOnFailure As Boolean, ByRef nNumTests As Int32, ByRef nNumFailed As Int32)
		Dim sStackTrace As String = String.Empty

		Try
			CType(oPaperClient, CPaperClient).TestPortfolio(bErrorOnFailure, nNumTests, nNumFailed)

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)

		End Try
	End Sub

	''' <summary>
	''' Each handler passes the broker name to TL as the %1 argument and shows the result as the
	''' current status.
	''' </summary>
	Private Sub IBrokerEventsNotify_OnConnect(ByVal sBroker As String) Implements IBrokerEventsNotify.OnConnect
		goProcess.ProcessMajor = TL("Connection made to the '%1' Order Server.", sBroker)
	End Sub

	Private Sub IBrokerEventsNotify_OnDisconnect(ByVal sBroker As String) Implements IBrokerEventsNotify.OnDisconnect
		goProcess.ProcessMajor = TL("Disconnected from the '%1' Order Server.", sBroker)
	End Sub

	''' <summary>
	''' bSucceeded selects the success or failure message for the order server.
	''' </summary>
	Private Sub IBrokerEventsNotify_OnLogon(ByVal sBroker As String, ByVal bSucceeded As Boolean) Implements IBrokerEventsNotify.OnLogon
		If bSucceeded Then
			goProcess.ProcessMajor = TL("Successful login made to the '%1' Order Server.", sBroker)
		Else
			goProcess.ProcessMajor = TL("Failed login to the '%1' Order Server.", sBroker)
		End If
	End Sub

	''' <summary>
	''' Same pattern as OnLogon, but for the quote server.
	''' </summary>
	Private Sub IBrokerEventsNotify_QuotesOnLogon(ByVal sBroker As String, ByVal bSucceeded As Boolean) Implements IBrokerEventsNotify.QuotesOnLogon
		If bSucceeded Then
			goProcess.ProcessMajor = TL("Successful login made to the '%1' Quote Server.", sBroker)
		Else
			goProcess.ProcessMajor = TL("Failed login to the '%1' Quote Server.", sBroker)
		End If
	End Sub

	Private Sub IBrokerEventsNotify_QuotesOnConnect(ByVal sBroker As String) Implements IBrokerEventsNotify.QuotesOnConnect
		goProcess.ProcessMajor = TL("Connection made to the '%1' Quote Server.", sBroker)
	End Sub

	Private Sub IBrokerEventsNotify_QuotesOnDisconnect(ByVal sBroker As String) Implements IBrokerEventsNotify.QuotesOnDisconnect
		goProcess.ProcessMajor = TL("Disconnected from the '%1' Quote Server.", sBroker)
	End Sub

	''' <summary>
	''' The name this sink reports to the clients it subscribes to.
	''' </summary>
	Private ReadOnly Property IBrokerEventsNotify_Name() As String Implements IBrokerEventsNotify.Name
		Get
			Return "CBrokerManager"
		End Get
	End Property

End Class
