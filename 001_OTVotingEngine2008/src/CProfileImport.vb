''' <summary>Imports a profile (.otp) of an older version with its strategy models.</summary>
<ComClass(CProfileImportClassID, CProfileImportInterfaceID)> Public Class CProfileImport

    Public Sub ImportProfile(ByVal sProfilePath As String, ByVal sProfileName As String, ByVal sModelsPath As String)
        Throw New NotImplementedException()
    End Sub

End Class
