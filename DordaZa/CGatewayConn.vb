Option Explicit On

Imports OTUtility2008
Imports System.ApplicationException
Imports ICSharpCode.SharpZipLib
Imports System.Threading.WaitHandle
Imports System.Threading.Timeout
Imports System.Threading.Thread
Imports System.Net.IPAddress
Imports System.Math
Imports System.Collections.Generic
Imports AlbeTix

''' <summary>
''' Holds one client session with a gateway server chosen at random from the configured list.
''' Connect runs the login on the caller's thread. BeginConnect runs it on a pooled worker thread,
''' and EndConnect collects the result. Login, CheckConnection and Logout each keep mbConnected in
''' step with the socket.
''' </summary>
Friend Class CGatewayConn

#Region "Private members"
    ''' <summary>
    ''' Copied by BeginConnect, together with msUser, msPassword and mnTimeout, so that
    ''' ConnectThread can read them on the worker thread.
    ''' </summary>
    Private mnEODMode As modCommDataFeed.enuEODDataMode
    ''' <summary>
    ''' Set by ReadServerInfoFromINI to the host part of the entry last picked. It changes even when
    ''' that server then fails, and GetException puts it in front of error messages.
    ''' </summary>
    Private msHost As String = ""
    Private msUser As String
    Private msPassword As String
    Private mnTimeout As TimeSpan
    ''' <summary>
    ''' Made True only after a successful login reply. AbortConnect, Logout and any failed ping or
    ''' lost socket in CheckConnection set it back to False.
    ''' </summary>
    Public mbConnected As Boolean
    Private mnSymbolType As enuSymbolType
    Private mdLastCompleteDate As Date
    Private moConnection As CConnection
    ''' <summary>
    ''' Session value from field 8 of the login reply; Logout sends it back in field 1.
    ''' </summary>
    Private mnCookie As Integer
    ''' <summary>
    ''' The pending result of BeginConnect, filled by ConnectInternal on the worker thread and
    ''' cleared by EndConnect or AbortConnect.
    ''' </summary>
    Private moConnectResult As CLoginResult
    Private moConnectThread As CThread
    Private moFileThread As CThread
    ''' <summary>
    ''' Time of the last successful login or ping reply.
    ''' </summary>
    Private mdLastUpdate As Date
#End Region

#Region "Constructor"

#End Region

#Region "Properties"

    ''' <summary>
    ''' The gateway host of the last server tried, without its port.
    ''' </summary>
    Public ReadOnly Property Host() As String
        Get
            Return msHost
        End Get
    End Property

    ''' <summary>
    ''' Synchronous login: the result carries no state or callback. Errors are thrown straight to
    ''' the caller instead of being stored in the result.
    ''' </summary>
    Public Sub Connect(ByVal nEODMode As modCommDataFeed.enuEODDataMode, ByVal sUser As String, ByVal sPassword As String, ByVal nTimeout As TimeSpan, ByRef oResult As CLoginResult)
        oResult = New CLoginResult(Nothing, Nothing)
        ConnectInternal(nEODMode, sUser, sPassword, nTimeout, oResult)
    End Sub

    ''' <summary>
    ''' The timeout is fixed at 30 seconds here. The fields must be set before the thread starts,
    ''' because ConnectThread reads them, not the arguments.
    ''' </summary>
    Public Function BeginConnect(ByVal nEODMode As modCommDataFeed.enuEODDataMode, ByVal sUser As String, ByVal sPassword As String, ByVal oCallback As AsyncCallback, ByVal oState As Object) As IAsyncResult
        mnEODMode = nEODMode
        msUser = sUser
        msPassword = sPassword
        mnTimeout = TimeSpan.FromSeconds(30.0)
        ' Stops any earlier connect thread first. It must run before the new result is created,
        ' since AbortConnect clears moConnectResult.
        AbortConnect()
        moConnectResult = New CLoginResult(oState, oCallback)
        ' Created unstarted (last argument False); CThreadPool.AddThread starts it.
        moConnectThread = New CThread("", "Login Gateway", AddressOf ConnectThread, False)
        CThreadPool.AddThread(moConnectThread)
        Return moConnectResult
    End Function

    Public Sub EndConnect(ByVal oResult As IAsyncResult, ByRef oLoginRes As CLoginResult)
        ' ConnectThread invokes the callback on the connect thread itself. When EndConnect is
        ' called from that callback, waiting for completion or stopping the thread would wait on
        ' itself, so both steps are skipped.
        If moConnectThread IsNot Nothing AndAlso moConnectThread.Thread IsNot System.Threading.Thread.CurrentThread() Then
            If Not oResult.IsCompleted Then
                oResult.AsyncWaitHandle.WaitOne()
            End If
            ' Joins the worker for up to 5000 ms before interrupting it.
            moConnectThread.StopThread()
        End If
        If moConnectThread IsNot Nothing Then
            CThreadPool.RemoveThread(moConnectThread)
            moConnectThread = Nothing
        End If
        moConnectResult = Nothing
        ' The result's own CheckForError runs only after the thread and result fields are cleared,
        ' so the connection object is ready for a new BeginConnect whatever it does.
        DirectCast(oResult, CNSAsyncResult).CheckForError()
        oLoginRes = CType(oResult, CLoginResult)
    End Sub

    ''' <summary>
    ''' Stops the connect thread and marks the session as not connected, but leaves any open socket
    ''' alone; Disconnect adds Logout to close it.
    ''' </summary>
    Public Sub AbortConnect()
        If moConnectThread IsNot Nothing Then
            moConnectThread.StopThread()
            moConnectThread = Nothing
        End If
        moConnectResult = Nothing
        mbConnected = False
    End Sub

    Public Sub Disconnect()
        AbortConnect()
        Logout()
    End Sub

    ''' <summary>
    ''' nTimeout is in seconds. The ping carries the current time in field 1, and a reply of any
    ''' type other than pong is an error.
    ''' </summary>
    Public Sub CheckConnection(ByVal nTimeout As Integer)
        Dim oCmdData As CBinaryData
        Dim oOutput As CBinaryData
        Dim nTime As TimeSpan = TimeSpan.FromSeconds(nTimeout)

        If mbConnected = False Then
            Throw GetException(New CNSException(enuNSError.enuNotConnected, "Gateway server not connected."))
        End If
        ' Catches a socket that dropped since the last call before anything is sent on it.
        If moConnection.Connected = False Then
            mbConnected = False
            Throw GetException(New CNSException(enuNSError.enuInternetError, "Connection to Gateway server lost."))
        End If

        oCmdData = New CBinaryData()
        oCmdData.Type = enuNSCommand.enuPing
        oCmdData.SetDate(1, Now)
        Try
            moConnection.QueueOutput(oCmdData)
            moConnection.ReadInput(nTime, oOutput)
            If oOutput.Type <> enuNSCommand.enuPong Then
                Throw New ApplicationException(String.Format("Unexpected notification ({0}).", oOutput.Type))
            End If
            mdLastUpdate = Now
        Catch ex As Exception
            mbConnected = False
            Throw New CNSException("Failed to Communicate with the Gateway Server", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Thread body for BeginConnect. An abort ends quietly without storing an error, while other
    ''' exceptions are stored in the result. Completion is signalled before the callback runs, so a
    ''' callback that calls EndConnect finds the result already complete.
    ''' </summary>
    Protected Sub ConnectThread()
        Try
            ConnectInternal(mnEODMode, msUser, msPassword, mnTimeout, moConnectResult)
        Catch ex As System.Threading.ThreadAbortException
        Catch ex As Exception
            moConnectResult.Exception = ex
        End Try
        moConnectResult.SignalCompletion()
        moConnectResult.InvokeCallback()
    End Sub

    Public Sub ConnectInternal(ByVal nEODMode As modCommDataFeed.enuEODDataMode, _
                                ByVal sUser As String, _
                                ByVal sPassword As String, _
                                ByVal nTimeout As TimeSpan, _
                                ByRef oResult As CLoginResult)

        Dim asDistrServers() As String
        Dim oException As System.Exception
        Dim nDistrPort As Integer

        ' A connection left from an earlier login is logged out and closed first; one that was
        ' already lost is only closed.
        Try
            Logout()
        Catch ex As Exception
        End Try
        ' Each pass tries one untried server. asDistrServers starts as Nothing and doubles as the
        ' list of servers already tried. Once every configured server is in it, the last stored
        ' error is thrown. For example, with three servers, three failed passes make the list
        ' length 3, ReadServerInfoFromINI returns False, and the third failure is rethrown.
        Do
            If ReadServerInfoFromINI(nEODMode, asDistrServers, msHost, nDistrPort) = False Then
                If oException Is Nothing Then
                    Throw GetException(New CNSException(enuNSError.enuConfigError, "Gateway server not available in the configuration file."))
                Else
                    Throw GetException(oException)
                End If
            End If

            Try
                Dim oEndPoint As System.Net.IPEndPoint
                Dim oAddr As System.Net.IPAddress

                ' A host starting with a digit is first tried as a literal IP address. If it does
                ' not parse, it is resolved by DNS like a name, and the first address returned is
                ' used.
                If Char.IsDigit(msHost.Chars(0)) Then
                    Try
                        oAddr = System.Net.IPAddress.Parse(msHost)
                    Catch ex As System.Exception
                        oAddr = System.Net.Dns.Resolve(msHost).AddressList(0)
                    End Try
                Else
                    oAddr = System.Net.Dns.Resolve(msHost).AddressList(0)
                End If
                oEndPoint = New System.Net.IPEndPoint(oAddr, nDistrPort)
                moConnection = New CConnection("", oEndPoint)
                moConnection.KeepAlive = True
                ' CConnection takes whole seconds, so a timeout of 2.7 s becomes 3.
                moConnection.ConnectTimeout = CInt(nTimeout.TotalSeconds)
                moConnection.Connect()

                ' A failed login reply has already closed the connection by the time its exception
                ' reaches the handlers below.
                Login(nEODMode, sUser, sPassword, nTimeout, oResult)

                Exit Do
            Catch ex As CNSException
                LogException(ex, True)

                ' Configuration errors stop the retries at once, because every other server would
                ' fail the same way. These include a missing credential key raised by
                ' EncryptTripleDES inside Login. Other errors are kept and the next server is
                ' tried.
                If ex.ErrorCode = DordaZa.enuNSError.enuConfigError Then
                    Throw
                Else
                    oException = ex
                End If
            Catch ex As Exception
                LogException(ex, True)

                oException = ex
            End Try
        Loop


    End Sub

    Private Sub Login(ByVal nEODMode As modCommDataFeed.enuEODDataMode, _
                      ByVal sUser As String, _
                      ByVal sPassword As String, _
                      ByVal nTimeout As TimeSpan, _
                      ByRef oResult As CLoginResult)

        Dim nError As enuNSError
        Dim oLoginData As New CBinaryData()
        Dim oOutput As CBinaryData
        Dim sEntitlements As String
        Dim ex As Exception

        With oLoginData
            .Type = enuNSCommand.enuNSLogin
            ' Only the user name and password are encrypted; the other fields go as plain strings
            ' or numbers keyed by field number.
            .SetByteArray(1, EncryptTripleDES(sUser))
            .SetByteArray(2, EncryptTripleDES(sPassword))
            .SetShort(7, 1)
            .SetString(3, modAppUtils.GetProductName())
            .SetString(4, modAppUtils.GetEXEVersion())
            .SetString(6, modAppUtils.GetAssemblyVersion())
            .SetByte(21, nEODMode)
            .SetString(5, OMNIDATA_PROTOCOL_VERSION.ToString())
            .SetString(22, Environment.OSVersion.ToString())
            .SetString(23, gsComputerId)

        End With
        moConnection.QueueOutput(oLoginData)
        moConnection.FlushOutput()

        Try
            ' Reads the first non-pong message. With the synchronous Connect, moConnectThread may
            ' be Nothing, so GetInput does not sleep between polls.
            GetInput(moConnection, nTimeout, moConnectThread, oOutput)
            ' Field 20 of the reply holds the server's error code; enuNoError means the remaining
            ' fields are valid.
            nError = CType(oOutput.GetByte(20), enuNSError)
            If nError <> enuNSError.enuNoError Then
                modOTError.Log("{0}: Logon into Gateway server ({1}) failed: {2}", _
                    nEODMode, moConnection.RemoteHost, CNSException.ErrorCodeToString(nError))
                Throw GetException(New CNSException(nError, CNSException.ErrorCodeToString(nError)))
            Else
                mnCookie = oOutput.GetInt(8)
                With oResult
                    .asDistrServers = oOutput.GetStringArray(9)
                    .anDistrPorts = oOutput.GetIntArray(11)
                    .anDistrCookies = oOutput.GetIntArray(10)
                    .nMessageId = oOutput.GetInt(16)
                    .sAdminMsgTitle = oOutput.GetString(15)
                    .sAdminMsgText = oOutput.GetString(17)
                    .bDisplayAdminMsg = oOutput.GetByte(18) <> 0
                    .nMessageFrequency = CType(oOutput.GetByte(19), modCommGlobal.enuMessageFrequency)
                    sEntitlements = oOutput.GetString(24)
                    ' The entitlements arrive as one comma-separated string.
                    ' IsEntitledForSymbolType later parses each piece separately.
                    .asEntitlements = Split(sEntitlements, ",")
                End With
                modOTError.Log("{0}: Successfully connected to the Gateway server ({1}).", nEODMode, moConnection.RemoteHost)
                mdLastUpdate = Now
                mbConnected = True
            End If
        Catch ex
            modOTError.Log("{0}: Logon into Gateway server ({1}) failed: {2}", nEODMode, moConnection.RemoteHost, ex.ToString)
            ' Closes the socket before rethrowing, so ConnectInternal can open a new connection to
            ' the next server.
            Logout()
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Does nothing without a connection. The Finally blocks close the socket and clear the session
    ''' even if sending the logout fails, but that send error still reaches the caller.
    ''' </summary>
    Private Sub Logout()
        Dim oLogoutData As New CBinaryData()

        If moConnection Is Nothing Then
            Exit Sub
        End If

        Try
            With oLogoutData
                .Reset()
                .Type = enuNSCommand.enuNSLogout
                .SetInt(1, mnCookie)
            End With
            moConnection.QueueOutput(oLogoutData)
            moConnection.FlushOutput()
            ' Gives the logout message a quarter second on the wire before the socket is closed.
            Sleep(250)
        Finally
            Try
                moConnection.Disconnect()
            Finally
                moConnection = Nothing
                mbConnected = False
            End Try
        End Try

    End Sub

    Private Function ReadServerInfoFromINI(ByVal nEODMode As modCommDataFeed.enuEODDataMode, _
                                           ByRef asExceptList() As String, _
                                           ByRef sHost As String, _
                                           ByRef nPort As Integer) As Boolean
        Dim asServers() As String
        Dim nIdx As Integer
        Dim sServer As String = Nothing

        ' A non-zero Internal/Testing value in NIRVANA.INI takes the server list from that file.
        ' Otherwise OTWeb.INI under the application's Database folder is used. The key is
        ' EODSymbol for symbol mode and EODBatch for every other mode.
        If nEODMode = enuEODDataMode.enuSymbol Then
            If LoadIntFromIni(gsNirvanaINI, "Internal", "Testing", 0) Then
                asServers = GetStringList(gsNirvanaINI, "OmniData", "EODSymbol")
            Else
                asServers = GetStringList(AppPath() & "\Database\OTWeb.INI", "OmniData", "EODSymbol")
            End If
        Else
            If LoadIntFromIni(gsNirvanaINI, "Internal", "Testing", 0) Then
                asServers = GetStringList(gsNirvanaINI, "OmniData", "EODBatch")
            Else
                asServers = GetStringList(AppPath() & "\Database\OTWeb.INI", "OmniData", "EODBatch")
            End If
        End If

        If asServers.Length = 0 Then
            Throw New CNSException(enuNSError.enuConfigError, "Configuration error: No server's list found or corrupted configuration file.")
        End If

        ' asExceptList is the list of servers already tried; a Nothing list is made empty so the
        ' Length checks below work.
        If asExceptList Is Nothing Then
            ReDim asExceptList(-1)
        ElseIf asServers.Length <= asExceptList.Length Then
            Return False
        End If

        Do
            ' Rnd is in [0, 1), so the index ranges over 0 to Length-1. For example, with 4
            ' servers and Rnd = 0.6, Int(2.4) gives index 2. Picks that are already tried are
            ' drawn again.
            nIdx = CInt(Int(asServers.Length * Rnd()))
            If Array.IndexOf(Of String)(asExceptList, asServers(nIdx)) < 0 Then
                sServer = asServers(nIdx)
                Exit Do
            End If
        Loop

        ' Grows the tried list by one and records the chosen entry, so the next call skips it.
        ReDim Preserve asExceptList(asExceptList.Length)
        asExceptList(asExceptList.Length - 1) = sServer
        sHost = sServer.Substring(0, sServer.IndexOf(":"))
        nPort = Integer.Parse(sServer.Substring(sServer.IndexOf(":") + 1))
        Return True
    End Function

    ''' <summary>
    ''' Reads keys numbered from 1 (for example EODSymbol1, EODSymbol2) and stops at the first key
    ''' that is missing or empty. Entries after a gap are never read, and a list with no entries
    ''' returns an empty array.
    ''' </summary>
    Private Function GetStringList(ByVal sFile As String, ByVal sSection As String, ByVal sItemMask As String) As String()
        Dim asList(-1) As String
        Dim sLine As String
        Dim nIdx As Integer

        Do
            sLine = LoadStringFromIni(sFile, sSection, sItemMask & (nIdx + 1).ToString(), "")
            If sLine.Length > 0 Then
                ReDim Preserve asList(nIdx)
                asList(nIdx) = sLine
                nIdx += 1
            End If
        Loop While sLine.Length > 0

        Return asList
    End Function

    ''' <summary>
    ''' Polls until a message other than pong arrives. Pongs left over from earlier pings are
    ''' dropped so they are not taken as the reply. The timeout counts from entry, and a lost socket
    ''' is reported before the timeout is checked.
    ''' </summary>
    Private Sub GetInput(ByVal oConn As CConnection, ByVal nTimeout As TimeSpan, ByVal oThread As CThread, ByRef oInput As CBinaryData)
        Dim nStartTime As Date = Now()

        oInput = Nothing
        Do While oInput Is Nothing
            If oConn.HasPendingCommData Then
                oConn.GetInput(oInput, True)
                If oInput.Type = enuNSCommand.enuPong Then
                    oInput = Nothing
                End If
            Else
                If oConn.Connected = False Then
                    Throw GetException(New CNSException(enuNSError.enuServerDisconnect, "Disconnected from Gateway server."))
                End If
                If nTimeout < System.DateTime.Now.Subtract(nStartTime) Then
                    Throw GetException(New CNSException(enuNSError.enuTimeout, "Timeout:  No data received from the Gateway server."))
                End If
                ' Waits up to one second for socket data. DoEvents then keeps window messages
                ' flowing when this runs on the UI thread.
                oConn.AcceptInput(1000)
                Application.DoEvents()
                If oThread IsNot Nothing Then
                    oThread.Sleep(1)
                End If
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Puts the host name in front of the message unless it is already there. A CNSException is
    ''' rebuilt with the same class, category, source and error code, so callers such as
    ''' ConnectInternal can still test ErrorCode; the original becomes the inner exception.
    ''' </summary>
    Private Function GetException(ByVal e As Exception) As Exception
        Dim sMsg As String
        Dim oEx As CNSException

        If e.Message.Contains(msHost) Then
            sMsg = e.Message
        Else
            sMsg = msHost & ": " & e.Message
        End If
        If TypeOf e Is CNSException Then
            oEx = DirectCast(e, CNSException)
            Return New CNSException(oEx.ExceptionClass, oEx.Category, oEx.Source, oEx.ErrorCode, sMsg, e)
        Else
            Return New System.Exception(sMsg, e)
        End If
    End Function

#End Region

#Region "Private Classes"

    ''' <summary>
    ''' Async result of a login, filled by Login from the server reply. It also decides when the
    ''' server's admin message is shown and answers entitlement queries.
    ''' </summary>
    Friend Class CLoginResult
        Inherits CNSAsyncResult

#Region "Private members"

#End Region

#Region "Public members"
        Public asDistrServers() As String
        Public anDistrPorts() As Integer
        Public anDistrCookies() As Integer
        Public nMessageId As Integer
        Public sAdminMsgTitle As String
        Public sAdminMsgText As String
        Public nMessageFrequency As modCommGlobal.enuMessageFrequency
        Public asEntitlements() As String
        Public bDisplayAdminMsg As Boolean

#End Region

#Region "Methods"

        Public Sub New(ByVal oState As Object, ByVal oCallback As AsyncCallback)
            MyBase.New(oState, oCallback)
        End Sub

        ''' <summary>
        ''' A value of 0 for the Internal/OmniFeedAdminMsg switch turns messages off. Otherwise the
        ''' server's flag and a non-empty text are required, and the frequency then decides. Unknown
        ''' frequencies follow the enuAlways rule.
        ''' </summary>
        Public Function MustDisplayMsg() As Boolean
            Dim nLastId As Integer
            Dim dLast As Date

            If LoadIntFromIni(gsNirvanaINI, "Internal", "OmniFeedAdminMsg", 1) = 0 Then
                Return False
            End If
            If bDisplayAdminMsg = False OrElse sAdminMsgText.Length = 0 Then
                Return False
            End If
            Select Case nMessageFrequency
                Case modCommGlobal.enuMessageFrequency.enuAlways
                    Return gnAdminMessageId <> nMessageId
                Case modCommGlobal.enuMessageFrequency.enuOnce
                    nLastId = LoadIntFromIni(gsNirvanaINI, "OmniData", "LastAdminMsgId", 0)
                    Return nLastId <> nMessageId
                Case modCommGlobal.enuMessageFrequency.enuDaily
                    ' The 1970 default means a message never marked as shown passes both the daily
                    ' and the weekly test.
                    dLast = DateStringToUS(LoadStringFromIni(gsNirvanaINI, "OmniData", "LastAdminMsgDate", DateFormatToUS(#1/1/1970#)))
                    Return DateDiff(DateInterval.Day, dLast, Now.Date) >= 1
                Case modCommGlobal.enuMessageFrequency.enuWeekly
                    dLast = DateStringToUS(LoadStringFromIni(gsNirvanaINI, "OmniData", "LastAdminMsgDate", DateFormatToUS(#1/1/1970#)))
                    ' Counts calendar days, so a message last shown on a Monday is due again on
                    ' the next Monday (7 days).
                    Return DateDiff(DateInterval.Day, dLast, Now.Date) >= 7
                Case Else
                    Return gnAdminMessageId <> nMessageId
            End Select
        End Function

        ''' <summary>
        ''' Records both the id and today's date, which are read by the enuOnce, enuDaily and
        ''' enuWeekly checks in MustDisplayMsg.
        ''' </summary>
        Public Sub SetMessageDisplayed()
            SaveStringToIni(gsNirvanaINI, "OmniData", "LastAdminMsgId", nMessageId.ToString)
            SaveStringToIni(gsNirvanaINI, "OmniData", "LastAdminMsgDate", DateFormatToUS(Now.Date))
        End Sub

        Public Function IsEntitledForOmniScans( _
                                            ByVal sCountry As String, _
                                            ByVal nSymbolType As AlbeTix.enuSymbolType) As Boolean

            ' Checks for the "OmniScan" subscription, always as non-real-time.
            Return modEntitlementsUtils.IsEntitledForSubscription(asEntitlements, "OmniScan", sCountry, nSymbolType, False)
        End Function

        Public Function IsEntitledForSymbolType(ByVal sCountry As String, _
                                                ByVal nSymbolType As AlbeTix.enuSymbolType, _
                                                ByVal bRealTime As Boolean) As Boolean

            Dim oEntitlements() As modEntitlementsUtils.TypeEntitlementItem
            Dim nEntitlementsCount As Integer
            Dim oItem As modEntitlementsUtils.TypeEntitlementItem
            Dim nIdx As Integer

            ' The caller's bRealTime is replaced, so the lookup always asks for the non-real-time
            ' item.
            bRealTime = False
            If nSymbolType = AlbeTix.enuSymbolType.enFund OrElse _
                               nSymbolType = AlbeTix.enuSymbolType.enBond OrElse _
                               nSymbolType = AlbeTix.enuSymbolType.enMoneyMarket Then


                ' Funds, bonds and money-market symbols are checked under the equity entitlement.
                nSymbolType = AlbeTix.enuSymbolType.enEquity
            End If

            oItem = New modEntitlementsUtils.TypeEntitlementItem(sCountry, nSymbolType, bRealTime)

            ' Each comma-separated entitlement string is parsed on its own; the first one
            ' containing the requested item returns True, and none matching returns False.
            For nIdx = 0 To asEntitlements.Length - 1
                Dim sItem As String
                Dim sSubscription As String = Nothing
                Dim sOtherAttributes As String = Nothing
                Dim bIncludeDynamicElements As Boolean = False

                sItem = asEntitlements(nIdx)
                modEntitlementsUtils.ParseEntitlements(sItem, sSubscription, sOtherAttributes, bIncludeDynamicElements, oEntitlements, nEntitlementsCount)
                If modEntitlementsUtils.EntitlementExists(oEntitlements, nEntitlementsCount, oItem) Then
                    Return True
                End If
            Next
            Return False

        End Function

#End Region
    End Class
#End Region


End Class
