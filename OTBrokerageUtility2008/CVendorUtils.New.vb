Imports OTVendorUtils2008

Partial Public Class CVendorUtils

    ''' <summary>
    ''' Creates the translator and registers the vendors database of the program folder, which
    ''' the translating methods use while mnTranslation is not zero.
    ''' </summary>
    Public Sub New()
        Dim sErrDesc As String = String.Empty

        Try
            moTranslation = New OTVendorUtils
            mnTranslation = moTranslation.RegisterDatabase(OTUtility2008.modAppUtils.AppPath & VENDORSDATABASE)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrDesc)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
        End Try
    End Sub

End Class
