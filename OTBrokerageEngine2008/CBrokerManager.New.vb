Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTBrokerageUtility2008

' The piece of CBrokerManager that creates it with its (empty) collection of broker clients (Initialize fills it)
' and the engine's licence object when nothing has made one yet.
Partial Public Class CBrokerManager

    Public Sub New()
        mcolBrokers = New CBrokerClientCollection
        If goSecurity Is Nothing Then goSecurity = New CSecurity
    End Sub

End Class
