Option Strict Off
Option Explicit On

''' <summary>An error of the program's own, carrying the VB error number where one is known.</summary>
<Serializable()> _
Public Class CException
    Inherits Exception

    ''' <summary>
    ''' Number reads this field. Only the three-argument constructor sets it, so the other
    ''' constructors, including the deserializing one, leave it at 0.
    ''' </summary>
    Private mnNumber As Integer

    Public Sub New(ByVal sMessage As String)
        MyBase.New(sMessage)
    End Sub

    Public Sub New(ByVal sMessage As String, ByVal oInner As Exception)
        MyBase.New(sMessage, oInner)
    End Sub

    Public Sub New(ByVal nNumber As Integer, ByVal sMessage As String, ByVal oInner As Exception)
        MyBase.New(sMessage, oInner)
        mnNumber = nNumber
    End Sub

    ''' <summary>
    ''' Serialization calls this constructor when it reads the exception back. The base class
    ''' restores the message and the inner exception.
    ''' </summary>
    Protected Sub New(ByVal oInfo As System.Runtime.Serialization.SerializationInfo, ByVal oContext As System.Runtime.Serialization.StreamingContext)
        MyBase.New(oInfo, oContext)
    End Sub

    Public ReadOnly Property Number() As Integer
        Get
            Return mnNumber
        End Get
    End Property

End Class
