''' <summary>
''' Parse result holder: success flag starting True, line starting -1, error text.
''' </summary>
Public Class CParseStatus

    Public bOK As Boolean = True
    Public nLine As Integer = -1

    Public sErrorMsg As String = Nothing

End Class
