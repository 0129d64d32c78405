Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports AlbeTix
Imports OTUtility2008

Public Module modCommDataFeed
    Public Const OMNIDATA_PROTOCOL_VERSION As Integer = 2

    ''' <summary>
    ''' Which server list of OTWeb.INI [OmniData] a login uses: EODSymbol1..N or EODBatch1..N.
    ''' </summary>
    Public Enum enuEODDataMode As Byte
        enuSymbol = 0
        enuBatch = 1
    End Enum

    ''' <summary>
    ''' Encrypts a login credential with TripleDES under the key set on this machine
    ''' ([OmniData] CredentialKey and CredentialIV, base 64, in the NIRVANA.INI). No key is built in:
    ''' without one the login is refused here.
    ''' </summary>
    Public Function EncryptTripleDES(ByVal sText As String) As Byte()
        Dim sKey As String = LoadStringFromIni(gsNirvanaINI, "OmniData", "CredentialKey", "")
        Dim sIV As String = LoadStringFromIni(gsNirvanaINI, "OmniData", "CredentialIV", "")
        If sKey.Length = 0 OrElse sIV.Length = 0 Then
            Throw New CNSException(enuNSError.enuConfigError, "Configuration error: no credential key is set.")
        End If
        Using oDES As System.Security.Cryptography.TripleDES = System.Security.Cryptography.TripleDES.Create()
            oDES.Key = Convert.FromBase64String(sKey)
            oDES.IV = Convert.FromBase64String(sIV)
            Dim abText() As Byte = System.Text.Encoding.UTF8.GetBytes(If(sText, ""))
            Return oDES.CreateEncryptor().TransformFinalBlock(abText, 0, abText.Length)
        End Using
    End Function
End Module

Public Module modCommGlobal
    ''' <summary>
    ''' How often the server's admin message is shown.
    ''' </summary>
    Public Enum enuMessageFrequency As Byte
        enuAlways = 0
        enuOnce = 1
        enuDaily = 2
        enuWeekly = 3
    End Enum
End Module

''' <summary>
''' A TCP connection that sends and receives CBinaryData messages. Output is queued and sent on
''' FlushOutput (QueueOutput of a single message sends it at once when nothing else waits); input
''' is gathered by AcceptInput/ReadInput into a queue of whole messages.
''' </summary>
Public Class CConnection

    Private msName As String
    Private moEndPoint As IPEndPoint
    Private moClient As TcpClient
    Private moStream As NetworkStream
    Private moOutput As New Queue(Of CBinaryData)
    Private moInput As New Queue(Of CBinaryData)
    Private moBuffer As New MemoryStream
    Private mbKeepAlive As Boolean
    Private mnConnectTimeout As Integer = 30

    Public Sub New(ByVal sName As String, ByVal oEndPoint As IPEndPoint)
        msName = sName
        moEndPoint = oEndPoint
    End Sub

    ''' <summary>
    ''' Wraps a connection the server side accepted.
    ''' </summary>
    Public Sub New(ByVal sName As String, ByVal oClient As TcpClient)
        msName = sName
        moClient = oClient
        moStream = oClient.GetStream()
        moEndPoint = CType(oClient.Client.RemoteEndPoint, IPEndPoint)
    End Sub

    Public Property KeepAlive() As Boolean
        Get
            Return mbKeepAlive
        End Get
        Set(ByVal Value As Boolean)
            mbKeepAlive = Value
        End Set
    End Property

    ''' <summary>
    ''' Seconds.
    ''' </summary>
    Public Property ConnectTimeout() As Integer
        Get
            Return mnConnectTimeout
        End Get
        Set(ByVal Value As Integer)
            mnConnectTimeout = Value
        End Set
    End Property

    Public ReadOnly Property RemoteHost() As String
        Get
            Return moEndPoint.ToString()
        End Get
    End Property

    Public ReadOnly Property Connected() As Boolean
        Get
            Return moClient IsNot Nothing AndAlso moClient.Connected
        End Get
    End Property

    Public Sub Connect()
        moClient = New TcpClient(moEndPoint.AddressFamily)
        Dim oResult As IAsyncResult = moClient.BeginConnect(moEndPoint.Address, moEndPoint.Port, Nothing, Nothing)
        If Not oResult.AsyncWaitHandle.WaitOne(TimeSpan.FromSeconds(mnConnectTimeout)) Then
            moClient.Close()
            Throw New CNSException(enuNSError.enuTimeout, "Timeout connecting to " & RemoteHost & ".")
        End If
        moClient.EndConnect(oResult)
        If mbKeepAlive Then moClient.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, True)
        moStream = moClient.GetStream()
    End Sub

    Public Sub Disconnect()
        If moClient IsNot Nothing Then moClient.Close()
        moClient = Nothing
        moStream = Nothing
    End Sub

    Public Sub QueueOutput(ByVal oData As CBinaryData)
        SyncLock moOutput
            moOutput.Enqueue(oData)
        End SyncLock
        FlushOutput()
    End Sub

    Public Sub FlushOutput()
        SyncLock moOutput
            Do While moOutput.Count > 0
                Dim abMessage() As Byte = moOutput.Dequeue().ToBytes()
                moStream.Write(abMessage, 0, abMessage.Length)
            Loop
            moStream.Flush()
        End SyncLock
    End Sub

    Public ReadOnly Property HasPendingCommData() As Boolean
        Get
            SyncLock moInput
                Return moInput.Count > 0
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Waits up to nTimeout milliseconds for data and moves every whole message received into the
    ''' input queue. A closed connection disconnects.
    ''' </summary>
    Public Sub AcceptInput(ByVal nTimeout As Integer)
        If moClient Is Nothing Then Exit Sub
        If Not moClient.Client.Poll(nTimeout * 1000, SelectMode.SelectRead) Then Exit Sub
        Dim abRead(8191) As Byte
        Dim nRead As Integer = 0
        nRead = moStream.Read(abRead, 0, abRead.Length)
        If nRead <= 0 Then
            Disconnect()
            Exit Sub
        End If
        moBuffer.Seek(0, SeekOrigin.End)
        moBuffer.Write(abRead, 0, nRead)
        SplitMessages()
    End Sub

    Private Sub SplitMessages()
        Dim abAll() As Byte = moBuffer.ToArray()
        Dim nPos As Integer = 0
        Do While abAll.Length - nPos >= 4
            Dim nLength As Integer = BitConverter.ToInt32(abAll, nPos)
            If abAll.Length - nPos - 4 < nLength Then Exit Do
            Dim abBody(nLength - 1) As Byte
            Array.Copy(abAll, nPos + 4, abBody, 0, nLength)
            SyncLock moInput
                moInput.Enqueue(CBinaryData.FromBody(abBody))
            End SyncLock
            nPos += 4 + nLength
        Loop
        moBuffer = New MemoryStream
        moBuffer.Write(abAll, nPos, abAll.Length - nPos)
    End Sub

    ''' <summary>
    ''' Takes the next received message; with bRemove False it stays queued.
    ''' </summary>
    Public Sub GetInput(ByRef oInput As CBinaryData, ByVal bRemove As Boolean)
        SyncLock moInput
            If moInput.Count = 0 Then
                oInput = Nothing
            ElseIf bRemove Then
                oInput = moInput.Dequeue()
            Else
                oInput = moInput.Peek()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Waits for the next message up to nTimeout.
    ''' </summary>
    Public Sub ReadInput(ByVal nTimeout As TimeSpan, ByRef oInput As CBinaryData)
        Dim dEnd As Date = Now.Add(nTimeout)
        Do While Not HasPendingCommData
            If Not Connected Then Throw New CNSException(enuNSError.enuServerDisconnect, "Disconnected from " & RemoteHost & ".")
            If Now > dEnd Then Throw New CNSException(enuNSError.enuTimeout, "Timeout: no data received from " & RemoteHost & ".")
            AcceptInput(100)
        Loop
        GetInput(oInput, True)
    End Sub

End Class

''' <summary>
''' A worker thread with a name, stopped on request.
''' </summary>
Public Class CThread

    Private msPerfCategory As String
    Private msName As String
    Private moThread As Thread
    Private mbStopping As Boolean

    Public Sub New(ByVal sPerfCategory As String, ByVal sName As String, ByVal oStart As ThreadStart, ByVal bStartNow As Boolean)
        msPerfCategory = sPerfCategory
        msName = sName
        moThread = New Thread(oStart)
        moThread.Name = sName
        moThread.IsBackground = True
        If bStartNow Then moThread.Start()
    End Sub

    Public ReadOnly Property Thread() As Thread
        Get
            Return moThread
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return msName
        End Get
    End Property

    Public ReadOnly Property Stopping() As Boolean
        Get
            Return mbStopping
        End Get
    End Property

    Public Sub Start()
        If moThread.ThreadState = ThreadState.Unstarted OrElse moThread.ThreadState = (ThreadState.Unstarted Or ThreadState.Background) Then moThread.Start()
    End Sub

    ''' <summary>
    ''' Asks the thread to stop and waits for it; one that does not end in time is interrupted.
    ''' </summary>
    Public Sub StopThread()
        mbStopping = True
        If moThread Is Nothing OrElse moThread Is Thread.CurrentThread Then Exit Sub
        If moThread.IsAlive AndAlso Not moThread.Join(5000) Then moThread.Interrupt()
    End Sub

    Public Sub Sleep(ByVal nMilliseconds As Integer)
        System.Threading.Thread.Sleep(nMilliseconds)
    End Sub

End Class

''' <summary>
''' The running CThreads: AddThread starts a thread, RemoveThread stops and forgets it.
''' </summary>
Public Class CThreadPool

    Private Shared moThreads As New List(Of CThread)
    Private Shared msPerfCategory As String = ""
    Private Shared mnTimeout As Integer = 30000

    Public Shared Sub Initialize()
        Initialize("", 30000)
    End Sub

    Public Shared Sub Initialize(ByVal sPerfCategory As String, ByVal nTimeout As Integer)
        msPerfCategory = sPerfCategory
        mnTimeout = nTimeout
    End Sub

    Public Shared Sub AddThread(ByVal oThread As CThread)
        SyncLock moThreads
            moThreads.Add(oThread)
        End SyncLock
        oThread.Start()
    End Sub

    Public Shared Sub RemoveThread(ByVal oThread As CThread)
        SyncLock moThreads
            moThreads.Remove(oThread)
        End SyncLock
        oThread.StopThread()
    End Sub

End Class
