''' <summary>Imports a profile (.otp) of an older version with its strategy models.</summary>
<ComClass(CProfileImportClassID, CProfileImportInterfaceID)> Public Class CProfileImport

    ''' <summary>
    ''' The profile at sProfilePath becomes the profile sProfileName of the Profiles folder; its strategy models (the
    ''' strategy files *.ots of sModelsPath) go to the Strategies folder (one of the same name there stays) and are
    ''' enabled in the profile.
    ''' </summary>
    Public Sub ImportProfile(ByVal sProfilePath As String, ByVal sProfileName As String, ByVal sModelsPath As String)
        Dim sError As String = String.Empty
        Dim sAppPath As String = OTUtility2008.modAppUtils.AppPath()
        Dim sTarget As String = sAppPath & "\Profiles\" & sProfileName & ".otp"
        Dim sStrategy As String
        Dim oIni As OTUtility2008.CIni
        Try
            System.IO.Directory.CreateDirectory(sAppPath & "\Profiles")
            System.IO.File.Copy(sProfilePath, sTarget, True)
            oIni = New OTUtility2008.CIni(sTarget, "Ini")
            If Len(sModelsPath) > 0 AndAlso System.IO.Directory.Exists(sModelsPath) Then
                System.IO.Directory.CreateDirectory(sAppPath & "\Strategies")
                For Each sModel As String In System.IO.Directory.GetFiles(sModelsPath, "*.ots")
                    sStrategy = System.IO.Path.GetFileNameWithoutExtension(sModel)
                    If Not System.IO.File.Exists(sAppPath & "\Strategies\" & sStrategy & ".ots") Then System.IO.File.Copy(sModel, sAppPath & "\Strategies\" & sStrategy & ".ots")
                    oIni.SaveData("Strategies", sStrategy, True)
                Next
            End If
            oIni.Dispose()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

End Class
