Option Strict Off
Option Explicit On

''' <summary>
''' One licence challenge: the key handed to the host with an Authorize* event. Authorized stays
''' False unless the host answers the challenge; nothing in this assembly answers it.
''' </summary>
Public Class CSecurityDescriptor
    Private mabKey() As Byte
    Private mbAuthorized As Boolean

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal abKey() As Byte)
        MyBase.New()
        mabKey = abKey
    End Sub

    Public ReadOnly Property Authorized() As Boolean
        Get
            Return mbAuthorized
        End Get
    End Property
End Class
