' Keeps accounts in a DictionaryBase keyed by the name passed to AddAccount, which need not match
' the account's own AccountName. Lookup, removal and replacement go through that key and do
' nothing when it is missing. SetDefaultAccount and DefaultAccount rely only on the DefaultAccount
' flag of the stored accounts to mark the default.
Imports AlbeTix

Public Class CAccountCollection
    Inherits Collections.DictionaryBase
    Implements AlbeTix.IAccountCollection

#Region " Add/Remove accounts "

    Public Sub AddAccount(ByVal sAccountName As String, ByVal oAccount As AlbeTix.IAccount) Implements IAccountCollection.AddAccount
        ' The underlying Hashtable raises ArgumentException for a key already present or a Nothing
        ' key.
        Dictionary.Add(sAccountName, oAccount)
    End Sub

    Public Sub ClearAccounts() Implements IAccountCollection.ClearAccounts
        Clear()
    End Sub


    Public Function ContainsAccount(ByVal sAccountName As String) As Boolean _
                Implements IAccountCollection.ContainsAccount

        Return Dictionary.Contains(sAccountName)
    End Function

    Public Sub RemoveAccount(ByVal sAccountName As String) Implements IAccountCollection.RemoveAccount

        If ContainsAccount(sAccountName) Then
            Dictionary.Remove(sAccountName)
        End If

    End Sub

    ''' <summary>
    ''' Fills asAccountNames with the keys in Hashtable order, which is neither sorted nor insertion
    ''' order. When the collection is empty, the array passed in is left untouched and 0 is
    ''' returned.
    ''' </summary>
    Public Function GetAccountNames(ByRef asAccountNames As String()) _
                As Integer Implements IAccountCollection.GetAccountNames

        If Dictionary.Count > 0 Then
            ReDim asAccountNames(Dictionary.Count - 1)
            Dictionary.Keys.CopyTo(asAccountNames, 0)
        End If

        Return Dictionary.Count
    End Function

    ''' <summary>
    ''' Clears the flag on every stored account before setting it on the named one. An unknown name
    ''' leaves all flags as they were and returns False, the Boolean default.
    ''' </summary>
    Public Function SetDefaultAccount(ByVal sAccountName As String) As Boolean _
                Implements IAccountCollection.SetDefaultAccount
        Dim oAccount As AlbeTix.IAccount

        If ContainsAccount(sAccountName) Then
            For Each oAccount In Dictionary.Values
                oAccount.DefaultAccount = False
            Next

            oAccount = CType(Dictionary.Item(sAccountName), AlbeTix.IAccount)
            oAccount.DefaultAccount = True
            Return True
        End If
    End Function

#End Region

#Region " Properties "

    ''' <summary>
    ''' The getter returns Nothing for an unknown name and the setter ignores one, so this property
    ''' never adds an account.
    ''' </summary>
    Public Property Accounts(ByVal sAccountName As String) As AlbeTix.IAccount _
                Implements IAccountCollection.Account
        Get
            If ContainsAccount(sAccountName) Then
                Return CType(Dictionary.Item(sAccountName), AlbeTix.IAccount)
            End If

        End Get
        Set(ByVal Value As AlbeTix.IAccount)
            If ContainsAccount(sAccountName) Then
                Dictionary.Item(sAccountName) = Value
            End If

        End Set
    End Property

    Public ReadOnly Property Accounts() As AlbeTix.IAccount() _
                Implements IAccountCollection.Accounts
        Get
            ' With no accounts the upper bound is -1, so an empty array is returned, not Nothing.
            Dim aUsers(Dictionary.Count - 1) As AlbeTix.IAccount

            Dictionary.Values.CopyTo(aUsers, 0)
            Return aUsers
        End Get
    End Property

    ReadOnly Property DefaultAccount() As AlbeTix.IAccount _
                Implements IAccountCollection.DefaultAccount
        Get
            ' Returns the first flagged account in Hashtable order, or Nothing when none is
            ' flagged.
            For Each oAccount As AlbeTix.IAccount In Accounts
                If oAccount.DefaultAccount = True Then
                    Return oAccount
                End If
            Next
        End Get

    End Property

    ReadOnly Property NumAccounts() As Integer Implements IAccountCollection.NumAccounts
        Get
            Return Count
        End Get

    End Property

#End Region

#Region " Events "
    ''' <summary>
    ''' These overrides are empty and OnGet returns the stored value unchanged, so inserts, sets,
    ''' removals and reads get no validation.
    ''' </summary>
    Protected Overrides Sub OnInsert(ByVal oKey As Object, _
                                     ByVal oValue As Object)

    End Sub

    Protected Overrides Sub OnSet(ByVal oKey As Object, _
                                  ByVal oOldValue As Object, _
                                  ByVal oNewValue As Object)


    End Sub

    Protected Overrides Sub OnRemove(ByVal oKey As Object, _
                                     ByVal oValue As Object)

    End Sub

    Protected Overrides Function OnGet(ByVal oKey As Object, _
                                       ByVal oCurrentValue As Object) As Object
        Return oCurrentValue
    End Function
#End Region

End Class
