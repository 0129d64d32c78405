Imports dao

Partial Public Class COrderData

    ''' <summary>
    ''' Binds the order data to one broker's rows in the brokerage database and (re)creates the
    ''' stored delete queries of both the order and the confirmation table pairs.
    ''' </summary>
    Public Sub New(ByVal sBroker As String, ByVal oBrokerageDB As Database)
        msBroker = sBroker
        moBrokerageDB = oBrokerageDB
        SetupQueryDefs(False)
        SetupQueryDefs(True)
    End Sub

End Class
