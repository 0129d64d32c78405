''' <summary>
''' Base of the program's own exceptions: an error code beside the message. modOTError's
''' GetInnerExceptionInfo reports the code of the innermost one.
''' </summary>
Public Class CExceptionBase
    Inherits System.ApplicationException

    Private mnErrorCode As Integer

    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal sMessage As String)
        MyBase.New(sMessage)
    End Sub
    Public Sub New(ByVal sMessage As String, ByVal oInnerException As System.Exception)
        MyBase.New(sMessage, oInnerException)
    End Sub
    Public Sub New(ByVal nErrorCode As Integer, ByVal sMessage As String)
        MyBase.New(sMessage)
        mnErrorCode = nErrorCode
    End Sub
    Public Sub New(ByVal nErrorCode As Integer, ByVal sMessage As String, ByVal oInnerException As System.Exception)
        MyBase.New(sMessage, oInnerException)
        mnErrorCode = nErrorCode
    End Sub

    Public Overridable ReadOnly Property ErrorCode() As Integer
        Get
            Return mnErrorCode
        End Get
    End Property
End Class
