Partial Public Class COTWeb

    ''' <summary>
    ''' Creates the web-service client that every method forwards to.
    ''' </summary>
    Public Sub New()
        moOTWeb = New OTWeb2008.CWebComm
    End Sub

End Class
