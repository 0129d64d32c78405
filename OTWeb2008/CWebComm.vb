Imports Microsoft.VisualBasic.ComClassAttribute
Imports Microsoft.VisualBasic.MyServices.Internal
Imports Microsoft.VisualBasic.CompilerServices
Imports Microsoft.VisualBasic

Imports System
Imports System.Threading
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Security.Permissions
Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports System.Runtime.InteropServices
Imports System.Collections
Imports System.Windows.Forms

Imports AlbeTix
Imports AlbeTix.modMain
Imports AlbeTix.modOTError
Imports OTUtility2008
Imports OTUtility2008.modAppUtils
Imports OTWeb2008.OTWebService

''' <summary>
''' COM-visible client for OTWebService that turns each asynchronous Begin/End pair into a blocking
''' call capped at TIME_OUT seconds, and checks for new messages at most once per instance. A call
''' that times out or throws is logged, and the method then falls back to a default: True for the
''' subscription and agreement checks, and False or 0 for the others.
''' </summary>
<ComClass("DCA961A4-497C-4040-A216-87B71742F171", "03B96076-3E35-46D0-94EB-2E790EB0DEA7")> Public Class CWebComm
    Implements IDisposable

    ''' <summary>
    ''' Section and item names read in CheckForNewMessages, letting the user switch off each kind of
    ''' icon alert; LoadData is given True as each fallback value.
    ''' </summary>
    Private Const INI_SECTION_NOTIFICATIONS As String = "MessageCenterNotifications"
    Private Const INI_ITEM_NOTIFY_SUBSCRIPTIONS As String = "NotifyOfSubscriptions"
    Private Const INI_ITEM_NOTIFY_EDUCATION As String = "NotifyOfEducation"
    Private Const INI_ITEM_NOTIFY_OFFERS As String = "NotifyOfOffers"

    ''' <summary>
    ''' Message type codes sent to NewMessageCount. Administrative messages (3) have no INI switch
    ''' and are always counted.
    ''' </summary>
    Private Const MESSAGE_TYPE_OFFERS As Integer = 1
    Private Const MESSAGE_TYPE_SUBSCRIPTIONS As Integer = 2
    Private Const MESSAGE_TYPE_ADMINISTRATIVE As Integer = 3
    Private Const MESSAGE_TYPE_EDUCATION As Integer = 4

    ''' <summary>
    ''' Each service call waits at most this long; with the 10 ms sleep in WaitForResult that is
    ''' roughly 500 polls.
    ''' </summary>
    Private Const TIME_OUT As Integer = 5 'seconds
    
    Private moOTWebService As OTWebService.OTWebService
    ''' <summary>
    ''' Set only after a full pass of CheckForNewMessages, so later calls on the same instance
    ''' return at once. If that pass throws, the flag stays False and the next call tries again.
    ''' </summary>
    Private mbCheckedMessages As Boolean

    ''' <summary>
    ''' Passed as the last service argument of every web call in this class.
    ''' </summary>
    Const OT_SITE_KEY As String = "YOUR_SITE_KEY"

    Public Sub New()
        moOTWebService = New OTWebService.OTWebService
    End Sub

    ''' <summary>
    ''' Disposes the service proxy and suppresses finalization; errors go through the same
    ''' native-exception filter used in COTWebLib.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose

        Const PROC As String = "Dispose"

        Dim sNativeError As String = String.Empty

        Try
            If moOTWebService IsNot Nothing Then moOTWebService.Dispose()
            GC.SuppressFinalize(Me)

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)

        End Try

    End Sub

    Public Function DoSubscriptionCheck(ByVal sDalrizaID As String,
        ByVal sDalrizaPW As String,
        ByVal sCDKey As String
        ) As Boolean
        Const PROC As String = "DoSubscriptionCheck"
        Dim oResult As IAsyncResult

        ' The call starts asynchronously, and WaitForResult pumps messages until it completes or
        ' five seconds pass. Its return value is ignored, and IsCompleted is checked again
        ' instead. A timeout or exception returns True, so an unreachable service never reports a
        ' failed check.
        Try
            oResult = moOTWebService.BeginDoSubscriptionCheck(sDalrizaID, sDalrizaPW, sCDKey, OT_SITE_KEY, Nothing, Nothing)
            WaitForResult(oResult, TimeSpan.FromSeconds(TIME_OUT))
            If oResult.IsCompleted Then
                Return moOTWebService.EndDoSubscriptionCheck(oResult)
            Else
                Return True
            End If

        Catch oEx As Exception
            LogException(oEx, False)
            Return True
        End Try

    End Function

    Public Function HasBrokerageAgreement(ByVal sDalrizaID As String, ByVal sDalrizaPW As String) As Boolean
        Const PROC As String = "HasBrokerageAgreement"
        Dim oResult As IAsyncResult

        Try
            ' Same pattern as DoSubscriptionCheck, including returning True when the service fails
            ' or does not answer in time.
            oResult = moOTWebService.BeginHasBrokerageAgreement(sDalrizaID, sDalrizaPW, OT_SITE_KEY, Nothing, Nothing)
            WaitForResult(oResult, TimeSpan.FromSeconds(TIME_OUT))
            If oResult.IsCompleted Then
                Return moOTWebService.EndHasBrokerageAgreement(oResult)
            Else
                Return True
            End If

        Catch oEx As Exception
            LogException(oEx, False)
            Return True
        End Try

    End Function

    Public Function HasOmniPilotAgreement(ByVal sDalrizaID As String, ByVal sDalrizaPW As String) As Boolean
        Const PROC As String = "HasOmniPilotAgreement"
        Dim oResult As IAsyncResult

        Try
            ' As above, True is the fallback on timeout or error.
            oResult = moOTWebService.BeginHasOmniPilotAgreement(sDalrizaID, sDalrizaPW, OT_SITE_KEY, Nothing, Nothing)
            WaitForResult(oResult, TimeSpan.FromSeconds(TIME_OUT))
            If oResult.IsCompleted Then
                Return moOTWebService.EndHasOmniPilotAgreement(oResult)
            Else
                Return True
            End If

        Catch oEx As Exception
            LogException(oEx, False)
            Return True
        End Try

    End Function

    Public Function SetDataFeed(ByVal nCustNum As Integer, _
            ByVal sData1 As String, ByVal sData2 As String) As Boolean

        Const PROC As String = "SetDataFeed"
        Dim oResult As IAsyncResult

        Try
            ' Only a completed call sets the result. On timeout or exception the function ends
            ' without Return and yields False, the default Boolean.
            oResult = moOTWebService.BeginSetDataFeed(nCustNum, sData1, sData2, OT_SITE_KEY, Nothing, Nothing)
            WaitForResult(oResult, TimeSpan.FromSeconds(TIME_OUT))
            If oResult.IsCompleted Then
                Return moOTWebService.EndSetDataFeed(oResult)
            End If
        Catch oEx As Exception
            LogException(oEx, False)
        End Try

    End Function

    Public Function SetTradeType(ByVal nCustNum As Integer, ByVal bAutomatic As Boolean) As Boolean

        Const PROC As String = "SetTradeType"
        Dim oResult As IAsyncResult

        Try
            oResult = moOTWebService.BeginSetTradeType(nCustNum, bAutomatic, OT_SITE_KEY, Nothing, Nothing)
            WaitForResult(oResult, TimeSpan.FromSeconds(TIME_OUT))
            If oResult.IsCompleted Then
                Return moOTWebService.EndSetTradeType(oResult)
            End If
        Catch oEx As Exception
            LogException(oEx, False)
        End Try

    End Function

    Public Function SetOrderExecution(ByVal dOrderDate As Date, _
            ByVal nCustNum As Integer, ByVal sBroker As String, ByVal sAccount As String) As Boolean

        Const PROC As String = "SetOrderExecution"
        Dim oResult As IAsyncResult

        Try
            ' Sends the value from GetProductName along with the order date, customer number,
            ' broker and account.
            oResult = moOTWebService.BeginSetOrderExecutionByProductEx(dOrderDate, nCustNum, sBroker, GetProductName(), _
                        sAccount, OT_SITE_KEY, Nothing, Nothing)
            WaitForResult(oResult, TimeSpan.FromSeconds(TIME_OUT))
            If oResult.IsCompleted Then
                Return moOTWebService.EndSetOrderExecutionByProductEx(oResult)
            End If
        Catch oEx As Exception
            LogException(oEx, False)
        End Try

    End Function

    Public Function SendEMail(ByVal nCustNum As Integer, ByVal sFrom As String, ByVal sFromName As String, _
            ByVal sTo As String, ByVal sToName As String, _
            ByVal sSubject As String, ByVal sBody As String, ByVal bHighPriority As Boolean) As Boolean

        Const PROC As String = "SendEMail"
        Dim oResult As IAsyncResult

        Try
            ' All arguments go to the service unchanged. As with the other setters, False covers
            ' timeout, error and a negative answer alike.
            oResult = moOTWebService.BeginSendEmail(nCustNum, sFrom, sFromName, sTo, sToName, sSubject, sBody, _
                    bHighPriority, OT_SITE_KEY, Nothing, Nothing)
            WaitForResult(oResult, TimeSpan.FromSeconds(TIME_OUT))
            If oResult.IsCompleted Then
                Return moOTWebService.EndSendEmail(oResult)
            End If
        Catch oEx As Exception
            LogException(oEx, False)
        End Try

    End Function

    Public Function GetCustInfo(ByVal sDalrizaID As String, _
            ByVal sDalrizaPW As String, _
            ByRef nCustNum As Integer, ByRef sName As String, _
            ByRef asCDKeys() As String, ByRef nNumKeys As Integer) As Boolean
        '10/07/05 - login/pwd
        Const PROC As String = "GetCustInfo"

        Dim oResult As IAsyncResult
        Dim bReturn As Boolean

        Try
            ' The outputs are cleared first, so a timeout or error leaves the caller with zero
            ' keys and an empty array, while nCustNum and sName keep whatever the caller passed
            ' in. ReDim with upper bound -1 yields a zero-length array.
            nNumKeys = 0
            ReDim asCDKeys(-1)

            oResult = moOTWebService.BeginGetCustInfo(sDalrizaID, sDalrizaPW, nCustNum, sName, asCDKeys, _
                    OT_SITE_KEY, Nothing, Nothing)
            WaitForResult(oResult, TimeSpan.FromSeconds(TIME_OUT))
            If oResult.IsCompleted Then
                ' EndGetCustInfo fills the ByRef outputs, and nNumKeys then mirrors the returned
                ' array; for example, three CD keys give nNumKeys = 3.
                bReturn = moOTWebService.EndGetCustInfo(oResult, nCustNum, sName, asCDKeys)
                nNumKeys = asCDKeys.Length
                Return bReturn
            End If
        Catch oEx As Exception
            LogException(oEx, False)
        End Try

    End Function

    Public Function GetRegList(ByVal sDalrizaID As String, _
            ByVal sDalrizaPW As String, _
            ByRef anItemCodes() As Integer) As Integer
        '10/07/05 - login/password
        Const PROC As String = "GetRegList"
        Dim oResult As IAsyncResult

        Try
            ' anItemCodes is passed in and refilled by EndGetRegList; the Integer result is 0 on
            ' timeout or error.
            oResult = moOTWebService.BeginGetRegList(sDalrizaID, sDalrizaPW, anItemCodes, OT_SITE_KEY, Nothing, Nothing)
            WaitForResult(oResult, TimeSpan.FromSeconds(TIME_OUT))
            If oResult.IsCompleted Then
                Return moOTWebService.EndGetRegList(oResult, anItemCodes)
            End If
        Catch oEx As Exception
            LogException(oEx, False)
        End Try

    End Function

    Public Sub CheckForNewMessages(ByVal oSignalWatch As IOTSignalWatch, _
            ByVal sOTINIPath As String, _
            ByVal sBaseURL As String, _
            ByVal nCustNum As Integer)

        Const PROC As String = "CheckForNewMessages"

        Dim bShowSubscriptionIconAlert As Boolean
        Dim bShowOfferIconAlert As Boolean
        Dim bShowEducationIconAlert As Boolean
        Dim nNumAdministrativeMessages As Integer
        Dim nNumEducationMessages As Integer
        Dim nNumOffers As Integer
        Dim nNumSubscriptionMessages As Integer
        Dim nTotalNewMessages As Integer
        Dim oIni As CIni
        Dim sURL As String
        Dim oNotification As frmMessageNotify
        Dim oWinInfo As IWindowInfo = Nothing

        Try
            If mbCheckedMessages Then Exit Sub
            ' Reads the three notification switches, then releases the INI object before the
            ' network calls.
            oIni = New CIni(sOTINIPath, "INI")

            'load settings from ot ini
            bShowSubscriptionIconAlert = oIni.LoadData(INI_SECTION_NOTIFICATIONS, INI_ITEM_NOTIFY_SUBSCRIPTIONS, True)
            bShowOfferIconAlert = oIni.LoadData(INI_SECTION_NOTIFICATIONS, INI_ITEM_NOTIFY_OFFERS, True)
            bShowEducationIconAlert = oIni.LoadData(INI_SECTION_NOTIFICATIONS, INI_ITEM_NOTIFY_EDUCATION, True)
            oIni.Dispose()

            'set url
            sURL = sBaseURL & nCustNum

            'fetch the number of messages by type
            If bShowSubscriptionIconAlert Then
                nNumSubscriptionMessages = NewMessageCount(nCustNum, MESSAGE_TYPE_SUBSCRIPTIONS)
            End If
            If bShowOfferIconAlert Then
                nNumOffers = NewMessageCount(nCustNum, MESSAGE_TYPE_OFFERS)
            End If
            If bShowEducationIconAlert Then
                nNumEducationMessages = NewMessageCount(nCustNum, MESSAGE_TYPE_EDUCATION)
            End If
            ' Administrative messages are counted regardless of the INI settings. Disabled types
            ' keep 0, and NewMessageCount also gives 0 when the service does not answer.
            nNumAdministrativeMessages = NewMessageCount(nCustNum, MESSAGE_TYPE_ADMINISTRATIVE)

            'determine if a message should be displayed
            nTotalNewMessages = nNumSubscriptionMessages + nNumOffers + nNumEducationMessages + nNumAdministrativeMessages
            ' Worked example: 2 subscription messages, offers switched off, 0 education and 1
            ' administrative give a total of 3, so the notification is shown.
            If nTotalNewMessages > 0 Then
                'Determine and display the alert.
                oSignalWatch.MainWindowDetails(oWinInfo)
                oNotification = New frmMessageNotify
                oNotification.ShowNotification(oWinInfo.Top + oWinInfo.Height, oWinInfo.Left + oWinInfo.Width, _
                        nNumSubscriptionMessages, nNumAdministrativeMessages, nNumEducationMessages, nNumOffers, sURL)
            End If
            mbCheckedMessages = True

        Catch oEx As Exception
            LogException(oEx, False)

        End Try

    End Sub

    ''' <summary>
    ''' Asks the service for the number of new messages of one type for a customer, and returns 0 on
    ''' timeout or error.
    ''' </summary>
    Private Function NewMessageCount(ByVal nCustNum As Integer, ByVal nMessageType As Integer) As Integer

        Const PROC As String = "NewMessageCount"

        Dim oResult As IAsyncResult

        Try

            oResult = moOTWebService.BeginNewMessageCount(nCustNum, nMessageType, OT_SITE_KEY, Nothing, Nothing)
            WaitForResult(oResult, TimeSpan.FromSeconds(TIME_OUT))
            If oResult.IsCompleted Then
                Return moOTWebService.EndNewMessageCount(oResult)
            End If

        Catch oEx As Exception
            LogException(oEx, False)

        End Try

    End Function

    ''' <summary>
    ''' Polls oResult every 10 ms until it completes or nTimeout elapses, pumping window messages
    ''' between polls, so other events can run and re-enter this object while the caller blocks.
    ''' Returns True on completion and False on timeout, but callers ignore this and re-check
    ''' IsCompleted.
    ''' </summary>
    Private Function WaitForResult(ByVal oResult As System.IAsyncResult, ByVal nTimeout As TimeSpan) _
            As Boolean

        Dim dtTimeBeginWait As Date

        Try
            dtTimeBeginWait = Date.Now
            Do
                If oResult.IsCompleted Then Return True
                ' Compare is negative once the elapsed time exceeds the timeout; for example, 5 s
                ' against 5.01 s elapsed ends the wait.
                If TimeSpan.Compare(nTimeout, Date.Now.Subtract(dtTimeBeginWait)) < 0 Then Return False
                Thread.Sleep(10)
                ' When goProcess is set, its own DoEvents is used; otherwise the Windows Forms
                ' message pump runs.
                If goProcess IsNot Nothing Then
                    goProcess.DoEvents(True)
                Else
                    Application.DoEvents()
                End If
            Loop
        Catch oEx As Exception
            Throw oEx
        End Try

    End Function

End Class
