Option Strict Off
Option Explicit On

''' <summary>Small helpers shared by the parts: a typed IIf, the DAO engine check and the results database.</summary>
Public Module modUtility

    Private moDBResults As dao.Database

    ''' <summary>IIf with a typed result; both values are evaluated, as with IIf.</summary>
    Public Function TIIf(Of T)(ByVal bCondition As Boolean, ByVal oTruePart As T, ByVal oFalsePart As T) As T
        If bCondition Then Return oTruePart
        Return oFalsePart
    End Function

    ''' <summary>Makes sure the shared DAO engine exists (it is created again after a release).</summary>
    Public Sub VerifyDBEngine()
        If goDBEngine Is Nothing Then
            goDBEngine = New dao.DBEngine
        End If
    End Sub

    ''' <summary>The results database attached by CUtility.SetDBResults/InitializeResults, or Nothing.</summary>
    <CLSCompliant(False)> _
    Public Function goDBResults() As dao.Database
        Return moDBResults
    End Function

    Friend Sub SetDBResults(ByVal oDB As dao.Database)
        moDBResults = oDB
    End Sub

End Module
