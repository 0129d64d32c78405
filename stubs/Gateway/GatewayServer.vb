' STAND-IN: the end-of-day download server ("Gateway") is outside code that cannot be had. This
' small server speaks the client's protocol (DordaZa CGatewayConn and CBinaryData) on 127.0.0.1:
' login (any credentials are accepted; the entitlements granted are only those set in
' Gateway.ini, none by default), ping/pong and logout. It names itself as the distribution server.

Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class GatewayServer

    Private Const LOGIN_COOKIE_BASE As Integer = 1000

    Private Shared mnPort As Integer
    Private Shared msEntitlements As String = ""
    Private Shared msAdminTitle As String = ""
    Private Shared msAdminText As String = ""
    Private Shared mnNextCookie As Integer = LOGIN_COOKIE_BASE

    Public Shared Sub Main(ByVal asArgs() As String)
        Dim sIni As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Gateway.ini")
        If asArgs.Length > 0 Then sIni = asArgs(0)
        LoadSettings(sIni)

        Dim oListener As New TcpListener(IPAddress.Loopback, mnPort)
        oListener.Start()
        Console.WriteLine("Gateway stand-in listening on 127.0.0.1:{0}", mnPort)
        Do
            Dim oClient As TcpClient = oListener.AcceptTcpClient()
            Dim oThread As New Thread(Sub() Serve(oClient))
            oThread.IsBackground = True
            oThread.Start()
        Loop
    End Sub

    ''' <summary>
    ''' Reads [Gateway] Port, Entitlements, AdminMessageTitle, AdminMessageText.
    ''' </summary>
    Private Shared Sub LoadSettings(ByVal sIni As String)
        Dim oValues As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim bSection As Boolean
        For Each sLine As String In File.ReadAllLines(sIni)
            sLine = sLine.Trim()
            If sLine.StartsWith("[") Then
                bSection = String.Equals(sLine, "[Gateway]", StringComparison.OrdinalIgnoreCase)
            ElseIf bSection AndAlso sLine.Contains("=") AndAlso Not sLine.StartsWith(";") Then
                oValues(sLine.Substring(0, sLine.IndexOf("="c)).Trim()) = sLine.Substring(sLine.IndexOf("="c) + 1).Trim()
            End If
        Next
        mnPort = Integer.Parse(oValues("Port"))
        If oValues.ContainsKey("Entitlements") Then msEntitlements = oValues("Entitlements")
        If oValues.ContainsKey("AdminMessageTitle") Then msAdminTitle = oValues("AdminMessageTitle")
        If oValues.ContainsKey("AdminMessageText") Then msAdminText = oValues("AdminMessageText")
    End Sub

    Private Shared Sub Serve(ByVal oClient As TcpClient)
        Try
            Using oStream As NetworkStream = oClient.GetStream()
                Do
                    Dim oRequest As CBinaryData = ReadMessage(oStream)
                    If oRequest Is Nothing Then Exit Do
                    Select Case oRequest.Type
                        Case enuNSCommand.enuNSLogin
                            Send(oStream, LoginReply(oRequest, CType(oClient.Client.LocalEndPoint, IPEndPoint)))
                        Case enuNSCommand.enuPing
                            Dim oPong As New CBinaryData
                            oPong.Type = enuNSCommand.enuPong
                            oPong.SetDate(1, Now)
                            Send(oStream, oPong)
                        Case enuNSCommand.enuNSLogout
                            Exit Do
                    End Select
                Loop
            End Using
        Catch ex As IOException
        Finally
            oClient.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Field numbers as the client's Login reads them: 20 error (0 = none), 8 cookie, 9/11/10
    ''' distribution servers, ports and cookies, 15/17 admin title and text, 16 message id,
    ''' 18 display flag, 19 frequency, 24 entitlements.
    ''' </summary>
    Private Shared Function LoginReply(ByVal oRequest As CBinaryData, ByVal oLocal As IPEndPoint) As CBinaryData
        Dim oReply As New CBinaryData
        Dim nCookie As Integer = Interlocked.Increment(mnNextCookie)
        oReply.Type = enuNSCommand.enuNSLogin
        oReply.SetByte(20, 0)
        oReply.SetInt(8, nCookie)
        oReply.SetStringArray(9, New String() {oLocal.Address.ToString()})
        oReply.SetIntArray(11, New Integer() {oLocal.Port})
        oReply.SetIntArray(10, New Integer() {nCookie})
        oReply.SetInt(16, 0)
        oReply.SetString(15, msAdminTitle)
        oReply.SetString(17, msAdminText)
        oReply.SetByte(18, CByte(If(msAdminText.Length > 0, 1, 0)))
        oReply.SetByte(19, 0)
        oReply.SetString(24, msEntitlements)
        Return oReply
    End Function

    Private Shared Function ReadExactly(ByVal oStream As Stream, ByVal nCount As Integer) As Byte()
        Dim abData(nCount - 1) As Byte
        Dim nRead As Integer = 0
        Do While nRead < nCount
            Dim n As Integer = oStream.Read(abData, nRead, nCount - nRead)
            If n <= 0 Then Return Nothing
            nRead += n
        Loop
        Return abData
    End Function

    Private Shared Function ReadMessage(ByVal oStream As Stream) As CBinaryData
        Dim abLength() As Byte = ReadExactly(oStream, 4)
        If abLength Is Nothing Then Return Nothing
        Dim abBody() As Byte = ReadExactly(oStream, BitConverter.ToInt32(abLength, 0))
        If abBody Is Nothing Then Return Nothing
        Return CBinaryData.FromBody(abBody)
    End Function

    Private Shared Sub Send(ByVal oStream As Stream, ByVal oData As CBinaryData)
        Dim abMessage() As Byte = oData.ToBytes()
        oStream.Write(abMessage, 0, abMessage.Length)
        oStream.Flush()
    End Sub

End Class
