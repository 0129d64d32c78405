Option Strict Off
Option Explicit On

Imports dao
Imports System.IO
Imports AlbeTix

''' <summary>
''' Stores the accounts of one broker (msBroker) in the Accounts table of the brokerage database:
''' one row per account keyed by [Brokerage] and [AccountNumber], the account itself in the
''' [AccountData] blob written by CBinaryUtils.AccountToBinary.
''' </summary>
Public Class CAccountData
    Implements IDisposable

    Private Const ACCOUNTS_TABLE As String = "Accounts"

    Private msBroker As String
    Private moBrokerageDB As Database

    ''' <summary>
    ''' The account of the game mode and of the lab (simulation) mode; each is used as both the
    ''' account name and the account number. The lab name is the one the 2008 PR2E database
    ''' upgrade gives the lab account.
    ''' </summary>
    Public Shared ReadOnly Property GameModeAccountName() As String
        Get
            Return "GameMode"
        End Get
    End Property

    Public Shared ReadOnly Property LabModeAccountName() As String
        Get
            Return "SimulationMode"
        End Get
    End Property

    Public Sub New(ByVal sBroker As String, ByVal oBrokerageDB As Database)
        msBroker = sBroker
        moBrokerageDB = oBrokerageDB
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        moBrokerageDB = Nothing
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Replaces the collection's contents with this broker's accounts, keyed by AccountName.
    ''' </summary>
    Public Sub Load(ByVal colAccounts As IAccountCollection)
        Dim sProc As String = String.Empty

        Try
            Dim oRS As Recordset
            Dim oQD As QueryDef
            Dim oReader As BinaryReader
            Dim oAccount As IAccount

            If moBrokerageDB Is Nothing OrElse colAccounts Is Nothing Then Exit Sub

            colAccounts.ClearAccounts()

            oQD = moBrokerageDB.CreateQueryDef("", "PARAMETERS [parBrokerage] Text; " & _
                                               "Select [AccountData] From [" & ACCOUNTS_TABLE & "] Where [Brokerage] = [parBrokerage]")
            oQD.Parameters("parBrokerage").Value = msBroker
            oRS = oQD.OpenRecordset(RecordsetTypeEnum.dbOpenForwardOnly)
            Do While Not oRS.EOF
                oReader = CDBUtils.ReadBinaryData(oRS.Fields("AccountData"))
                If Not oReader Is Nothing Then
                    oAccount = CBinaryUtils.AccountFromBinary(oReader)
                    oReader.Close()
                    If Not oAccount Is Nothing Then
                        oAccount.Loaded = True
                        colAccounts.AddAccount(oAccount.AccountName, oAccount)
                    End If
                End If
                oRS.MoveNext()
            Loop
            oRS.Close()

        Catch ex As Exception When AlbeTix.FilterNativeException(IntPtr.Zero, sProc)
            AlbeTix.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, False)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the account into its row, adding the row when this broker has none for the account
    ''' number.
    ''' </summary>
    Public Sub Update(ByVal oAccount As IAccount)
        Dim sProc As String = String.Empty

        Try
            Dim oRS As Recordset
            Dim oQD As QueryDef
            Dim oStream As MemoryStream
            Dim oWriter As BinaryWriter

            If moBrokerageDB Is Nothing OrElse oAccount Is Nothing Then Exit Sub

            oStream = New MemoryStream
            oWriter = New BinaryWriter(oStream)
            CBinaryUtils.AccountToBinary(oAccount, oWriter)

            oQD = moBrokerageDB.CreateQueryDef("", "PARAMETERS [parBrokerage] Text, [parAccountNumber] Text; " & _
                                               "Select * From [" & ACCOUNTS_TABLE & "] Where [Brokerage] = [parBrokerage] AND [AccountNumber] = [parAccountNumber]")
            oQD.Parameters("parBrokerage").Value = msBroker
            oQD.Parameters("parAccountNumber").Value = oAccount.AccountNumber
            oRS = oQD.OpenRecordset(RecordsetTypeEnum.dbOpenDynaset)
            If oRS.EOF Then
                oRS.AddNew()
                oRS.Fields("Brokerage").Value = msBroker
            Else
                oRS.Edit()
            End If
            oRS.Fields("AccountNumber").Value = oAccount.AccountNumber
            CDBUtils.AppendBinaryData(oStream, oRS.Fields("AccountData"))
            oRS.Update()
            oRS.Close()
            oWriter.Close()

        Catch ex As Exception When AlbeTix.FilterNativeException(IntPtr.Zero, sProc)
            AlbeTix.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, False)
        End Try
    End Sub

End Class
