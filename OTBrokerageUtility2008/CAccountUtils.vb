Imports AlbeTix

''' <summary>
''' Shared helpers for accounts, in the manner of COrderUtils.
''' </summary>
Public Class CAccountUtils

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns the text that TL gives for a deposit, withdrawal or fee label. Any other value gives
    ''' an empty string. If an exception is caught and logged, the function ends without assigning a
    ''' result and returns Nothing.
    ''' </summary>
    Public Shared Function TransactionTypeToString(ByVal nTransType As IAccount.enuTransactionType) As String
        Dim sExceptionInfo As String = String.Empty

        Try
            Select Case nTransType
                Case IAccount.enuTransactionType.enuDeposit
                    TransactionTypeToString = TL("Deposit")
                Case IAccount.enuTransactionType.enuWithdrawal
                    TransactionTypeToString = TL("Withdrawal")
                Case IAccount.enuTransactionType.enuFee
                    TransactionTypeToString = TL("Fee")
                Case Else
                    TransactionTypeToString = ""
            End Select
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
        End Try

    End Function

End Class
