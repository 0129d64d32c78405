Imports dao

Partial Public Class CPositionData

    ''' <summary>
    ''' Binds the position data to one broker's rows in the brokerage database and (re)creates the
    ''' stored delete queries of the open and historical position tables.
    ''' </summary>
    Public Sub New(ByVal sBroker As String, ByVal oBrokerageDB As DAO.Database)
        msBroker = sBroker
        moBrokerageDB = oBrokerageDB
        SetupQueryDefs()
    End Sub

End Class
