' Sends a URL-encoded form POST and returns the response body as a string, blocking the caller
' while the request runs on asynchronous callbacks. PostData starts each stage and waits on one
' ManualResetEvent, which SubmitRequestCallback, GetResponseCallback and each ReadResponseCallback
' set in their Finally blocks; it then waits for the body by pumping messages until msResponse is
' set. One CRequestState travels through the callbacks as AsyncState, and moActiveState marks the
' current call so that late callbacks from an earlier call cannot overwrite its result. Cookies
' persist across calls in one CookieContainer until ClearCookies or Dispose.
Option Explicit On

Imports System
Imports System.Web
Imports System.Threading
Imports System.Net

Friend Class CInet
    Implements IDisposable
    '-------------------------------------------------------------------------------
    'Class:CInet
    'Purpose:Manages Invoking a connection to the specific inter site that will be
    'sending the request in a seperate thread.
    'Written:1-11-2004
    '-------------------------------------------------------------------------------
    Private Class CRequestState
        Private Const BUFFER_SIZE As Integer = 1024

        ''' <summary>
        ''' Accumulates the decoded response text across reads; ReadResponseCallback copies it to
        ''' msResponse at the end of the stream.
        ''' </summary>
        Private moRequestData As System.Text.StringBuilder
        Private mabReadBuffer(BUFFER_SIZE) As Byte
        Private moWebRequest As WebRequest
        Private moWebResponse As WebResponse
        Private moResponseStream As System.IO.Stream
        ''' <summary>
        ''' The site's pages are UTF-8. One decoder serves every read, so a character whose bytes
        ''' are split between two reads is still decoded whole.
        ''' </summary>
        Public ReadOnly Decoder As System.Text.Decoder = System.Text.Encoding.UTF8.GetDecoder()

        Public Sub New()
            moRequestData = New System.Text.StringBuilder("")
            moWebRequest = Nothing
            moResponseStream = Nothing
        End Sub

        Public Property WebRequest() As WebRequest
            Get
                Return moWebRequest
            End Get
            Set(ByVal Value As WebRequest)
                moWebRequest = Value
            End Set
        End Property

        Public Property WebResponse() As WebResponse
            Get
                Return moWebResponse
            End Get
            Set(ByVal Value As WebResponse)
                moWebResponse = Value
            End Set
        End Property

        Public Property ResponseStream() As System.IO.Stream
            Get
                Return moResponseStream
            End Get
            Set(ByVal Value As System.IO.Stream)
                moResponseStream = Value
            End Set
        End Property

        Public Property ReadBuffer() As Byte()
            Get
                Return mabReadBuffer
            End Get
            Set(ByVal Value As Byte())
                mabReadBuffer = Value
            End Set
        End Property

        Public Property RequestData() As System.Text.StringBuilder
            Get
                Return moRequestData
            End Get
            Set(ByVal Value As System.Text.StringBuilder)
                moRequestData = Value
            End Set
        End Property

        Public ReadOnly Property BufferSize() As Integer
            Get
                Return BUFFER_SIZE
            End Get
        End Property
        Public ReadOnly Property Offset() As Integer
            Get
                Return 0
            End Get
        End Property

    End Class
    Public Event StatusUpdate(ByVal sMsg As String) 'Report Status Here
    ''' <summary>
    ''' Shared by every request from this instance, so cookies the server sets are sent on later
    ''' posts.
    ''' </summary>
    Private moCookies As CookieContainer
    ''' <summary>
    ''' Nothing while a PostData call waits; it is set to the body, or to an empty string on failure
    ''' or timeout, and either value ends the wait loop.
    ''' </summary>
    Private msResponse As String
    Private mcolParamValues As System.Collections.Specialized.NameValueCollection
    ''' <summary>
    ''' Set by the Finally block of each callback; PostData resets it before each stage it waits on.
    ''' </summary>
    Private moResetEvent As ManualResetEvent = New ManualResetEvent(False)
    ''' <summary>
    ''' Sticky: any failure sets it, including failures PostData swallows, and only the
    ''' ConnectionError setter clears it.
    ''' </summary>
    Private mbErrorsOccurred As Boolean
    ''' <summary>
    ''' In seconds; PostData multiplies it by 1000 for the thread-pool wait.
    ''' </summary>
    Private mnTimeout As Integer
    Private moActiveState As CRequestState
    ''' <summary>
    ''' Holds a non-WebException raised in a callback of the active request, so it can be rethrown
    ''' on the calling thread after the wait.
    ''' </summary>
    Private moCallbackError As Exception

    Public Sub New(ByVal nTimeOut As Integer)
        MyBase.New()
        mnTimeout = nTimeOut
        moCookies = New CookieContainer
    End Sub
    ''' <summary>
    ''' After Dispose the event is Nothing, so PostData must not be called again on this instance.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        moCookies = Nothing
        If Not moResetEvent Is Nothing Then moResetEvent.Close()
        moResetEvent = Nothing
        mcolParamValues = Nothing
        GC.SuppressFinalize(Me)
    End Sub
    Public Function PostData(ByVal sURL As String, ByVal colParamValues As System.Collections.Specialized.NameValueCollection) As String
        Try

            Dim oState As CRequestState
            Dim oRequest As HttpWebRequest
            Dim oResult As IAsyncResult
            Dim oSubmitResult As IAsyncResult
            Dim oUri As Uri

            ' An invalid URL throws here, and since that is not a WebException the Catch below
            ' rethrows it.
            oUri = New Uri(sURL)
            oState = New CRequestState
            ' Marked as current before any callback can run, because each callback compares its
            ' AsyncState with this field.
            moActiveState = oState
            moCallbackError = Nothing
            msResponse = Nothing 'Reset msResponse
            moResetEvent.Reset()  'Reset the event so that the post waits until we get a response

            RaiseEvent StatusUpdate("Setting up Request.") 'Update
            mcolParamValues = colParamValues
            oRequest = CType(HttpWebRequest.Create(oUri), HttpWebRequest) 'Create a web request to grab the page
            oRequest.CookieContainer = moCookies
            oRequest.Method = "POST"
            oRequest.UserAgent = "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.1)"
            oRequest.ContentType = "application/x-www-form-urlencoded"

            RaiseEvent StatusUpdate("Sending Request.") 'Update
            oState.WebRequest = oRequest
            oSubmitResult = oRequest.BeginGetRequestStream(New AsyncCallback(AddressOf SubmitRequestCallback), oState)
            ' The body must be written and closed before the response is asked for (Mono sends a request
            ' still open as empty and then refuses the body).
            moResetEvent.WaitOne()
            ' The same event is reused for the response stage, so it is cleared again before
            ' BeginGetResponse.
            moResetEvent.Reset()

            RaiseEvent StatusUpdate("Updating Cookies.") 'Update
            UpdateCookies(oUri, oRequest.CookieContainer.GetCookies(oUri))

            RaiseEvent StatusUpdate("Receiving Response.")
            oResult = oRequest.BeginGetResponse(New AsyncCallback(AddressOf GetResponseCallback), oState)

            ' Times only the wait for the response itself: the handle signals when the
            ' BeginGetResponse operation completes, and with executeOnlyOnce True the callback
            ' runs once. Example: ConnectionTimeout 30 gives 30000 ms, after which
            ' ResponseTimeoutCallback aborts the request.
            ThreadPool.RegisterWaitForSingleObject(oResult.AsyncWaitHandle, New WaitOrTimerCallback(AddressOf ResponseTimeoutCallback), oRequest, mnTimeout * 1000, True)

            ' Returns after GetResponseCallback has started the first read or failed; later reads
            ' set the event too, so the loop below, not the event, decides when the body is
            ' complete.
            moResetEvent.WaitOne()
            'wait here until we get a response
            While msResponse Is Nothing
                ' Keeps the host's message loop running so its forms stay responsive while the
                ' body is read on pool threads.
                System.Windows.Forms.Application.DoEvents()
                Thread.Sleep(1)
            End While
            ' Rethrown here so the Catch below treats it like an error raised on this thread.
            If Not moCallbackError Is Nothing Then Throw moCallbackError

            RaiseEvent StatusUpdate("Response Received.") 'Update
            'while waiting send keyboard and windows messages


            PostData = msResponse

        Catch ex As Exception
            ' WebExceptions, including those from a timed-out request that was aborted, end here
            ' as an empty result with ConnectionError set; any other exception sets the flag and
            ' is rethrown.
            msResponse = ""

            'Don't create an ErrorEvent, just return empty string

            mbErrorsOccurred = True
            'We just let it fail.
            If TypeOf ex Is WebException Then
            Else
                Throw ex
            End If
            PostData = msResponse
        End Try

    End Function

    Private Sub SubmitRequestCallback(ByVal oResult As IAsyncResult)
        Try
            Dim oState As CRequestState
            Dim oRequest As HttpWebRequest
            Dim oRequestStream As System.IO.Stream
            Dim abRequestData As Byte()
            Dim nBytesToWrite As Integer
            Dim sData As String

            Try
                oState = CType(oResult.AsyncState, CRequestState)
                oRequest = CType(oState.WebRequest, HttpWebRequest)
                oRequestStream = oRequest.EndGetRequestStream(oResult)

                sData = ""
                If Not mcolParamValues Is Nothing Then
                    ' The index counts parameters, not bytes, and every pair but the last gets a
                    ' trailing ampersand. Example: a = "x y" and b = "1" build "a=x+y&b=1".
                    For nBytesToWrite = 0 To mcolParamValues.Count - 1
                        If nBytesToWrite < mcolParamValues.Count - 1 Then
                            sData = sData & BuildParam(mcolParamValues.GetKey(nBytesToWrite), mcolParamValues(nBytesToWrite), False)
                        Else
                            sData = sData & BuildParam(mcolParamValues.GetKey(nBytesToWrite), mcolParamValues(nBytesToWrite), True)
                        End If
                    Next
                End If
                ' UrlEncode output is all ASCII, so the byte count equals sData.Length and the
                ' Write below sends the whole body.
                abRequestData = System.Text.Encoding.ASCII.GetBytes(sData)

                oRequestStream.Write(abRequestData, 0, sData.Length)
                ' Closing the stream completes the body; PostData waits for this before it asks
                ' for the response.
                oRequestStream.Close()
            Catch ex As Exception
                mbErrorsOccurred = True
                If TypeOf ex Is WebException Then
                Else
                    ' Only the active request records errors, so a stale callback from an earlier
                    ' call cannot fail the current one.
                    If oResult.AsyncState Is moActiveState Then moCallbackError = ex
                End If
                ' An empty msResponse keeps PostData's later wait loop from blocking.
                If oResult.AsyncState Is moActiveState Then msResponse = ""
            End Try
        Finally
            ' Set even on failure so PostData never waits forever at the request-stream stage.
            moResetEvent.Set()
        End Try
    End Sub

    Private Sub GetResponseCallback(ByVal oResult As IAsyncResult)
        Try
            Dim oState As CRequestState = CType(oResult.AsyncState, CRequestState)
            Dim oRequest As HttpWebRequest = CType(oState.WebRequest, HttpWebRequest)
            Dim oResponseStream As System.IO.Stream

            ' EndGetResponse raises WebException for HTTP error statuses and for an aborted
            ' request; the Catch below records it without rethrowing.
            oState.WebResponse = DirectCast(oRequest.EndGetResponse(oResult), HttpWebResponse)
            oResponseStream = oState.WebResponse.GetResponseStream()
            oState.ResponseStream = oResponseStream

            'Begin the Asynchronous read.
            Dim oReadResult As IAsyncResult = oResponseStream.BeginRead(oState.ReadBuffer, 0, 1024, AddressOf ReadResponseCallback, oState)
        Catch ex As Exception
            mbErrorsOccurred = True
            If TypeOf ex Is WebException Then
            Else
                If oResult.AsyncState Is moActiveState Then moCallbackError = ex
            End If
            If oResult.AsyncState Is moActiveState Then msResponse = ""
        Finally
            moResetEvent.Set()
        End Try
    End Sub

    Private Sub ReadResponseCallback(ByVal oResult As IAsyncResult)
        'When the read is complete, extract find out how many bytes where read.
        'If more were read than 0, then start another async read.
        'If no more where read (0 bytes) then we are done.
        'Sleep on the main thread until the read has completed.
        Try
            Dim oState As CRequestState = DirectCast(oResult.AsyncState, CRequestState)
            Dim oResponseStream As System.IO.Stream = oState.ResponseStream
            Dim nBytesRead As Integer

            'Get the total bytes Read
            nBytesRead = oResponseStream.EndRead(oResult)
            If nBytesRead > 0 Then
                'We got some data, save it, and schedule a read
                Dim acChars(oState.Decoder.GetCharCount(oState.ReadBuffer, 0, nBytesRead) - 1) As Char
                oState.RequestData.Append(acChars, 0, oState.Decoder.GetChars(oState.ReadBuffer, 0, nBytesRead, acChars, 0))
                ' Each read starts at index 0 and asks for up to 1024 bytes, overwriting bytes
                ' that are already decoded.
                Dim oReadResult As IAsyncResult = oResponseStream.BeginRead(oState.ReadBuffer, oState.Offset, oState.BufferSize, AddressOf ReadResponseCallback, oState)
            Else
                'We got nothing, so we are done.
                If oState.RequestData.Length > 0 Then
                    'We got something, assign it to our response string
                    'NOTE- A little funcky here on this if condition
                    'It is possible some data is being lost, because when
                    'the pag is Huge( around 150KB) this will sometimes return
                    'blank.
                    If oState Is moActiveState Then msResponse = oState.RequestData.ToString()
                ElseIf oState Is moActiveState Then
                    ' An empty body still sets msResponse so the wait loop ends.
                    msResponse = ""
                End If
                oResponseStream.Close()

            End If
        Catch ex As Exception
            Dim oFailedState As CRequestState = DirectCast(oResult.AsyncState, CRequestState)
            mbErrorsOccurred = True
            If TypeOf ex Is WebException Then
            Else
                If oFailedState Is moActiveState Then moCallbackError = ex
            End If
            If oFailedState Is moActiveState Then msResponse = ""
            ' Closing the response releases it after a failed read.
            If Not oFailedState.WebResponse Is Nothing Then oFailedState.WebResponse.Close()

        Finally
            moResetEvent.Set()

        End Try

    End Sub

    ''' <summary>
    ''' Runs on a pool thread; bTimedOut is False when the response arrived in time, and then
    ''' nothing happens.
    ''' </summary>
    Private Sub ResponseTimeoutCallback(ByVal oState As Object, ByVal bTimedOut As Boolean)
        If bTimedOut Then
            Dim oRequest As HttpWebRequest

            oRequest = DirectCast(oState, HttpWebRequest)

            If Not (oRequest Is Nothing) Then
                ' Setting the empty result before Abort ends PostData's wait for the active
                ' request even if no callback reports the cancellation.
                If oRequest Is moActiveState.WebRequest Then msResponse = ""
                oRequest.Abort()
            End If
        End If
    End Sub

    Private Function BuildParam(ByVal sParamName As String, ByVal sParamValue As String, ByVal bLast As Boolean) As String
        'properly encodes the params
        BuildParam = HttpUtility.UrlEncode(sParamName) & "=" & HttpUtility.UrlEncode(sParamValue) & IIf(bLast = False, "&", "")
    End Function

    Public Sub ClearCookies()
        moCookies = New CookieContainer
    End Sub

    Private Sub UpdateCookies(ByVal oURI As Uri, ByVal colCookies As CookieCollection)
        Dim oCurrentCookies As CookieCollection
        Dim oCookie As Cookie

        oCurrentCookies = moCookies.GetCookies(oURI)

        For Each oCookie In colCookies

            oCurrentCookies.Add(oCookie)
        Next

    End Sub

    Public Property ConnectionError() As Boolean
        Get
            ConnectionError = mbErrorsOccurred
        End Get
        Set(ByVal Value As Boolean)
            mbErrorsOccurred = Value
        End Set
    End Property


    Public Property ConnectionTimeout() As Integer
        Get
            ConnectionTimeout = mnTimeout
        End Get
        Set(ByVal Value As Integer)
            mnTimeout = Value
        End Set
    End Property

End Class
