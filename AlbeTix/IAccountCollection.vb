''' <summary>
''' Holds accounts keyed by name, with add, remove, lookup and default selection. The Default
''' Account property lets callers index the collection by name directly, and Accounts returns every
''' account as an array.
''' </summary>
<System.Runtime.InteropServices.Guid("C2749645-4F9C-4C6E-B4DF-979BC0BD66CE")> _
Public Interface IAccountCollection
    Sub ClearAccounts()
    Sub RemoveAccount(ByVal sAccountName As String)
    Function ContainsAccount(ByVal sAccountName As String) As Boolean
    Sub AddAccount(ByVal sAccountName As String, ByVal oAccount As IAccount)
    Function GetAccountNames(ByRef asAccountNames() As String) As Integer
    Function SetDefaultAccount(ByVal sAccountName As String) As Boolean
    Default Property Account(ByVal sAccountName As String) As IAccount
    ReadOnly Property Accounts() As IAccount()
    ReadOnly Property NumAccounts() As Integer
    ReadOnly Property DefaultAccount() As IAccount

End Interface
