' Keeps the brokerage settings: named broker accounts as rows of the Brokers table reached through
' moBrokerageDB, and global option flags in the Brokerage Options section of a CIni store opened
' on BrokerageDBPath. EditSettings loads both into frmBrokerageSettings. Only when the dialog
' returns OK does it write the edited broker table back through SaveBrokers and then save the
' flags. The lookup methods query the same table with text SQL and close each reader before
' returning. Dispose closes the shared connection, so every query method needs it to be called
' before Dispose.
Option Strict On
Option Explicit On

Imports OTUtility2008
Imports OTBrokerageUtility2008.CDBUtils
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

<ComClass("E4776474-CA08-4334-B386-2DEBDFEC2B5E", "1C4771A6-0449-4449-991C-A6995714A0AA")> _
Public Class CBrokerSettings
	Implements IDisposable

	' Private constants
	Private Const BROKERS_TABLE As String = "Brokers"
	Private Const ORDER_TRANSLATION_TABLE As String = "OrderTranslation"

	' INI Constants
	Private Const INI_SECTION_OPTIONS As String = "Brokerage Options"
    Private Const INI_ITEM_STOP_MARKET_CONVERT As String = "Convert to Stop Market"
	Private Const INI_ITEM_AUTO_ENTER As String = "Auto Enter Trade"
    Private Const INI_ITEM_DEFAULT_BROKER As String = "Default Broker"
    Private Const INI_ITEM_AUTO_CONNECT As String = "Auto Connect On Startup"
	Private Const INI_ITEM_VALIDATE_BROKER_STOP As String = "Validate Broker Stop"
	Private Const INI_ITEM_IGNORE_PAPER_WARNINGS As String = "Ignore Paper Broker Warnings"

	' Private members	
	Private moBrokerageDB As CADOConnection

	' **** CLASS METHODS ****
	' DisposeClass
	Public Sub Dispose() Implements IDisposable.Dispose
		Const PROC_NAME As String = MOD_NAME & "CBrokerSettings::Dispose"
        Dim sNativeExceptionStackTrace As String = String.Empty

        ' Exceptions are caught here only when FilterNativeException returns True; any other
        ' exception propagates to the caller.
        Try

			' Clearing the field after Close makes a repeated Dispose skip the close.
			If (Not moBrokerageDB Is Nothing) Then
				moBrokerageDB.Close()
				moBrokerageDB = Nothing
			End If

			GC.SuppressFinalize(Me)

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionStackTrace) = True

            ' Logs the managed trace followed by whatever text the filter left in
            ' sNativeExceptionStackTrace.
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionStackTrace, False)
        End Try
	End Sub

	' EditSettings
	Friend Sub EditSettings(ByVal colBrokers As AlbeTix.IBrokerClientCollection, ByVal colForexSpotCodes As SortedList, ByVal colForexContributors As SortedList)
		' The store and dialog are created outside the Try, and the Finally disposes both whether
		' the dialog is cancelled or saving throws.
		Dim ini As New CIni(BrokerageDBPath, INITableName)
		Dim oForm As New frmBrokerageSettings
		Dim dt As DataTable = LoadBrokers()
		' Each flag defaults to False when it has not been stored yet; these values seed the
		' dialog.
		Dim bStopMarketConvert As Boolean = ini.LoadData(INI_SECTION_OPTIONS, INI_ITEM_STOP_MARKET_CONVERT, False)
		Dim bAutoEnter As Boolean = ini.LoadData(INI_SECTION_OPTIONS, INI_ITEM_AUTO_ENTER, False)
		Dim bAutoConnect As Boolean = ini.LoadData(INI_SECTION_OPTIONS, INI_ITEM_AUTO_CONNECT, False)
		Dim bIgnorePaperWarnings As Boolean = ini.LoadData(INI_SECTION_OPTIONS, INI_ITEM_IGNORE_PAPER_WARNINGS, False)
		Dim iResult As DialogResult

		Try
		oForm.Initialize(colBrokers, colForexSpotCodes, colForexContributors, dt, bStopMarketConvert, bAutoEnter, bAutoConnect, bIgnorePaperWarnings)
		iResult = oForm.ShowDialog()
		' Cancel or any other result leaves both the broker table and the stored flags untouched.
		If iResult = DialogResult.OK Then

			' GetValues overwrites dt and the four flags in place with what the user entered.
			oForm.GetValues(dt, bStopMarketConvert, bAutoEnter, bAutoConnect, bIgnorePaperWarnings)
			' Brokers are saved first; if SaveBrokers throws, the flag saves below are skipped and
			' the exception reaches the caller after the Finally runs.
			SaveBrokers(dt)

			ini.SaveData(INI_SECTION_OPTIONS, INI_ITEM_STOP_MARKET_CONVERT, bStopMarketConvert)
			ini.SaveData(INI_SECTION_OPTIONS, INI_ITEM_AUTO_ENTER, bAutoEnter)
			ini.SaveData(INI_SECTION_OPTIONS, INI_ITEM_AUTO_CONNECT, bAutoConnect)
			ini.SaveData(INI_SECTION_OPTIONS, INI_ITEM_IGNORE_PAPER_WARNINGS, bIgnorePaperWarnings)

		End If
		Finally
		oForm.Dispose()
		ini.Dispose()
		End Try
	End Sub

	' SetDefaultBroker
	Friend Sub SetDefaultBroker(ByVal sName As String)
		' Clearing every row first leaves at most one row flagged. Example: with A flagged and
		' sName = B, the first update clears A and the second flags B; if no row is named B, none
		' stays flagged and GetDefaultBroker then returns Paper.
		Dim osSql As String = "Update [Brokers] Set [Default] = False"

		moBrokerageDB.ExecuteNonQuery(osSql)
		osSql = "Update [Brokers] Set [Default] = True Where [Name] = '" & SQLFixup(sName) & "'"
		moBrokerageDB.ExecuteNonQuery(osSql)
	End Sub

	' GetGlobalOptions
	Friend Sub GetGlobalOptions(ByRef bStopMarket As Boolean, ByRef bAutoTrade As Boolean, ByRef bAutoConnect As Boolean)
		' Reads three of the option flags; each one missing from the store comes back False.
		Dim ini As New CIni(BrokerageDBPath, INITableName)
		bStopMarket = ini.LoadData(INI_SECTION_OPTIONS, INI_ITEM_STOP_MARKET_CONVERT, False)
		bAutoTrade = ini.LoadData(INI_SECTION_OPTIONS, INI_ITEM_AUTO_ENTER, False)
		bAutoConnect = ini.LoadData(INI_SECTION_OPTIONS, INI_ITEM_AUTO_CONNECT, False)
		ini.Dispose()
	End Sub

	' GetDefaultBroker
	Friend Function GetDefaultBroker() As String
		Dim orReader As OleDb.OleDbDataReader
		Dim osBrokerName As String = Nothing
		Dim osSql As String = "Select [Name] From [Brokers] Where [Default] = True"

		orReader = moBrokerageDB.GetDataReaderEx(osSql)
		' Only the first matching row is read.
		If orReader.HasRows Then
			orReader.Read()
			osBrokerName = CType(orReader.Item("Name"), String)
		End If
		orReader.Close()

		' No flagged row, or an empty name, falls back to the Paper broker.
		If (osBrokerName Is Nothing OrElse osBrokerName.Length = 0) Then
			osBrokerName = "Paper"
		End If

		Return osBrokerName
	End Function

	' GetNames
	Public Function GetNames(ByRef asBrokerNames() As String) As Integer
		Const PROC_NAME As String = MOD_NAME & "CBrokerSettings::GetNames"
        Dim sNativeExceptionStackTrace As String = String.Empty

        Try

			Dim orReader As OleDb.OleDbDataReader
			Dim osSql As String = "Select [Name] From [Brokers]"
			Dim nCurrentIndex As Integer = 0

			orReader = moBrokerageDB.GetDataReaderEx(osSql)
			While orReader.Read()
				' The array grows by one slot per row, so after three rows it holds indexes 0 to 2
				' and 3 is returned; with no rows it is left as passed in and 0 is returned.
				ReDim Preserve asBrokerNames(nCurrentIndex)
				asBrokerNames(nCurrentIndex) = CType(orReader.Item("Name"), String)
				nCurrentIndex += 1
			End While
			orReader.Close()


			Return nCurrentIndex
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionStackTrace) = True

            ' After logging, the function ends without a Return and so yields 0.
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionStackTrace, False)
        End Try
	End Function

	' GetBroker
    Friend Function GetBroker(ByVal sName As String) As String
		Dim orReader As OleDb.OleDbDataReader
		Dim osBroker As String = Nothing
		Dim osSql As String

		' The three paper names are matched case-insensitively and returned as given, with no
		' table lookup; Or evaluates all three comparisons.
		If StrComp(sName, "Paper", CompareMethod.Text) = 0 Or StrComp(sName, "Paper-LabMode", CompareMethod.Text) = 0 Or StrComp(sName, "Paper-GameMode", CompareMethod.Text) = 0 Then
			Return sName
		End If

		osSql = "Select [Broker] From [Brokers] Where [Name] = '" & SQLFixup(sName) & "'"
		orReader = moBrokerageDB.GetDataReaderEx(osSql)
		If orReader.HasRows Then
			orReader.Read()
			osBroker = CType(orReader.Item("Broker"), String)
		End If
		orReader.Close()

		' Nothing when no row has that name.
		Return osBroker
	End Function

	' GetBrokerInfo
    Friend Sub GetBrokerInfo(ByVal sName As String, ByRef sUserID As String, ByRef sPassword As String, ByRef sHost As String, ByRef nPort As Integer, ByRef nClientID As Integer, ByRef nTimeout As Integer, ByRef fMaxLeverage As Single, ByRef sForexSpotCode As String, ByRef sForexContributor As String)
        Dim orReader As OleDb.OleDbDataReader
        Dim osSql As String

        osSql = "Select * From [Brokers] Where [Name] = '" & SQLFixup(sName) & "'"
        orReader = moBrokerageDB.GetDataReaderEx(osSql)
        ' With no matching row every ByRef argument keeps the value the caller passed in.
        If orReader.HasRows Then
            orReader.Read()
            sUserID = CType(orReader.Item("UserID"), String)
            sPassword = CType(orReader.Item("Password"), String)
            nTimeout = CType(orReader.Item("Timeout"), Integer)
            sHost = CType(orReader.Item("Host"), String)
            nPort = CType(orReader.Item("Port"), Integer)
            nClientID = CType(orReader.Item("ClientID"), Integer)
            fMaxLeverage = CType(orReader.Item("MaxLeverage"), Single)
            sForexSpotCode = CType(orReader.Item("ForexSpotCode"), String)
            sForexContributor = CType(orReader.Item("ForexContributor"), String)
        End If
        orReader.Close()

        ' A stored Timeout of 0, or a caller-supplied 0 when no row matched, becomes 60, the same
        ' as the column default in CreateTables.
        If nTimeout <= 0 Then nTimeout = 60

    End Sub

	' CreateTables
	Private Sub CreateTables()
		Dim osSql As String

		' Creates the table only when it is missing, so running this against an existing database
		' changes nothing.
		If Not moBrokerageDB.TableExists(BROKERS_TABLE) Then
			' Name is the primary key, so two brokers cannot share a name; Timeout defaults to 60.
			osSql = "CREATE TABLE [Brokers] " & _
					"([Name]      TEXT(255) NOT NULL, " & _
					" [Broker]    TEXT(255) NOT NULL, " & _
					" [UserID]    TEXT(255) NOT NULL, " & _
					" [Password]  TEXT(255) NOT NULL, " & _
					" [Default]   BIT NOT NULL, " & _
					" [Host] TEXT(255), [Port] Long, [ClientID] Long, [Timeout] Long DEFAULT 60, [MaxLeverage] SINGLE, " & _
					" [ForexSpotCode] TEXT(255), [ForexContributor] TEXT(255), " & _
					"Primary Key ([Name]))"
			moBrokerageDB.ExecuteNonQuery(osSql)
		End If

	End Sub

	' LoadBrokers
	Private Function LoadBrokers() As DataTable
        Dim osSql As String

        osSql = "Select * From [Brokers]"
        ' The returned table carries every column, and SaveBrokers later writes it back whole.
        Return moBrokerageDB.GetDataTable(osSql, BROKERS_TABLE)

	End Function

	' SaveBrokers
	Private Sub SaveBrokers(ByVal dtBrokers As DataTable)
		Dim osSql As String
		' The transaction is begun before the delete so that a failure in either step leads to the
		' rollback below.
		Dim oTrans As OleDb.OleDbTransaction = moBrokerageDB.Connection.BeginTransaction

		Try
        osSql = "Delete From [Brokers]"
        moBrokerageDB.ExecuteNonQuery(osSql)

        osSql = "Select * From [Brokers]"
        ' Every stored row is deleted before the edited table is written back, so the table from
        ' the dialog becomes the whole broker list, including any removals made there. Both run in
        ' one transaction, so a failed write-back leaves the stored list as it was.
        moBrokerageDB.Update(CADOConnection.CopyAdd(dtBrokers), osSql)
		oTrans.Commit()
		Catch
		' Rolls back and rethrows so EditSettings sees the failure and skips saving the flags.
		oTrans.Rollback()
		Throw
		End Try

    End Sub

End Class
