Option Strict Off
Option Explicit On

Partial Public Class TransactionData

    Partial Public Class TransactionsRowChangeEvent

        ''' <summary>
        ''' The row and the change that the Transactions table's row events report.
        ''' </summary>
        Public Sub New(ByVal row As TransactionsRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New()
            Me.eventRow = row
            Me.eventAction = action
        End Sub

    End Class

End Class
