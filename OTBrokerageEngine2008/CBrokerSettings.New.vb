Option Strict On
Option Explicit On

Imports OTUtility2008

' The piece of CBrokerSettings that opens the brokerage database (created at the latest schema when absent).
Partial Public Class CBrokerSettings

    Private Const MOD_NAME As String = "OTBrokerageEngine2008."

    ''' <summary>Opens the brokers' settings in the brokerage database at sPath; its Brokers table is created when missing.</summary>
    Public Sub New(ByVal sPath As String)
        If Not IO.File.Exists(sPath) Then CreateBrokerageDB(sPath)
        moBrokerageDB = New CADOConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sPath)
        moBrokerageDB.Open()
        CreateTables()
    End Sub

End Class
