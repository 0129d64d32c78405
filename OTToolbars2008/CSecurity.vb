Option Strict Off
Option Explicit On

Imports OTUtility2008

''' <summary>
''' The toolbars' licence flags (goSecurity): brokerage and PRO show the broker list, the OTXpress
''' edition hides strategy editing. Each flag is asked of the host by a challenge event with a
''' CSecurityDescriptor; it stays False until the host authorizes it.
''' </summary>
Friend Class CSecurity

    Public Event AuthorizeBrokerage(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizePRO(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeXPress(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)

    Private mbAuthorizedBrokerage As Boolean
    Private mbAuthorizedPRO As Boolean
    Private mbOTXpress As Boolean

    Private Shared Function NewKey() As Byte()
        Dim abKey(127) As Byte
        Dim oRandom As New System.Security.Cryptography.RNGCryptoServiceProvider
        oRandom.GetBytes(abKey)
        Return abKey
    End Function

    Friend Sub Initialize()
        Dim abKey() As Byte
        Dim oDesc As CSecurityDescriptor

        abKey = NewKey() : oDesc = New CSecurityDescriptor(abKey) : RaiseEvent AuthorizeBrokerage(abKey, oDesc) : mbAuthorizedBrokerage = oDesc.Authorized
        abKey = NewKey() : oDesc = New CSecurityDescriptor(abKey) : RaiseEvent AuthorizePRO(abKey, oDesc) : mbAuthorizedPRO = oDesc.Authorized
        abKey = NewKey() : oDesc = New CSecurityDescriptor(abKey) : RaiseEvent AuthorizeXPress(abKey, oDesc) : mbOTXpress = oDesc.Authorized
    End Sub

    Friend Function AuthorizedBrokerage() As Boolean
        Return mbAuthorizedBrokerage
    End Function

    Friend Function AuthorizedPRO() As Boolean
        Return mbAuthorizedPRO
    End Function

    Friend Function OTXpress() As Boolean
        Return mbOTXpress
    End Function

End Class
