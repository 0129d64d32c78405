' Connects one real-time data provider (moRTProvider) to a set of per-symbol CRTData objects and
' hands out counted references to them. Callers get references through the GetReference family.
' New objects are stored in mcolRTData under CProcessUtils.Key and given every timeframe
' registered in moPCS. Once OnConnect sets mbRequestsAllowed, OpenHandle asks the provider for a
' symbol handle and records it in mcolHandles. The provider's event handlers use that handle to
' find the owning CRTData and forward fields, bars and errors to it. Login is synchronous:
' InitializeRealtime creates the provider object, then InitializeRealTime_Login pumps
' goProcess.DoEvents until OnLogon or OnConnect settles the status, the user cancels, or the
' timeout passes. Pausing combines several flags into moRTProvider.Paused, and CheckTimeouts
' periodically re-checks symbols queued in mcolTimeout.
Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008
Imports DordaZa
Imports OTVotingEngine2008
Imports System
Imports System.Collections
Imports System.Runtime.InteropServices

''' <summary>
''' Registered for COM through ComClass, whose two GUIDs identify the class and its interface. The
''' private handlers in the region below are the IRTManagerEvents callbacks through which the
''' provider reports status, login, connection and data.
''' </summary>
<ComClass("A37B7F08-351B-47e9-AB16-D310D7AE27DF", "93235E62-1CA4-41c1-BB73-AA96A89001D8")> _
Public Class CDataServer

	Implements AlbeTix.IRTManagerEvents

	Private Const INI_SECT_DATA As String = "Data Settings"

	Private moRTLoadSave As AlbeTix.INSLoadSave
	Private moRTProvider As OTRTManager2008.RTManager
	''' <summary>
	''' Last login result. OnLogon writes it, the login wait loop polls it, and CloseConnection
	''' resets it to RTS_NOT_INITIALIZED. RTInitialized is True only while it equals RTS_NOERROR.
	''' </summary>
	Private mnLoginStatus As AlbeTix.enuErrorCode
	''' <summary>
	''' Becomes True only in OnConnect and is cleared by OnDisconnect, CloseConnection, Terminate
	''' and the start of each login attempt. The login loop keeps waiting until it is True.
	''' </summary>
	Private mbConnected As Boolean
	Private mbDisconnectReceived As Boolean
	Private moUI As AlbeTix.IOTUIDataServer
	''' <summary>
	''' Registered timeframes, keyed by the periodicity's numeric value, "_" and the compression
	''' padded to four digits. For example, a periodicity valued 3 with compression 15 gives
	''' "3_0015". The padding makes "3_0015" sort before "3_0060", so PeriodicityByIndex walks
	''' compressions of one periodicity in numeric order. Every new CRTData receives each entry
	''' here.
	''' </summary>
	Private moPCS As SortedList(Of String, CPeriod)
	''' <summary>
	''' Saved earlier values of mbPaused. Pause pushes and PauseDone pops, so the two calls must be
	''' paired and nested. An unmatched PauseDone pops an empty stack, which throws
	''' InvalidOperationException.
	''' </summary>
	Private moPaused As Stack(Of Boolean)
	''' <summary>
	''' Gate for OpenHandle, and part of RTConnected for the default service. OnConnect is the only
	''' place that sets it, while OnDisconnect and CloseConnection clear it. As a result, no symbol
	''' handle is opened before the feed has connected.
	''' </summary>
	Private mbRequestsAllowed As Boolean
	''' <summary>
	''' Counts every provider event received, including those for handles not in mcolHandles.
	''' mnEventsProcessed counts only the events that were dispatched (plus status, logon and
	''' connect events), so the gap between them is events for unknown handles.
	''' </summary>
	Private mnEvents As Integer
	Private mnEventsProcessed As Integer
	Private mnMaxBarsSaved As Integer
	Private mbRequestPrePostMarketData As Boolean
	''' <summary>
	''' While True, OpenHandle opens nothing, SaveData returns at once, and FreeReferenceEx releases
	''' objects without saving them.
	''' </summary>
	Private mbEOD As Boolean
	''' <summary>
	''' True while a symbol or data event is being dispatched. CheckTimeouts does nothing while it
	''' is set, and CloseHandle logs when it is called during an event.
	''' </summary>
	Private mbInEvent As Boolean
	''' <summary>
	''' Timer value (seconds since midnight) of the latest data arrival, data request, reload or
	''' processing start. It stays zero until the first of these, and while it is zero CheckTimeouts
	''' does nothing.
	''' </summary>
	Private mdLastDataChange As Double
	''' <summary>
	''' The three pause flags are ORed into moRTProvider.Paused by the members that change them.
	''' Only mbPaused is saved and restored through moPaused.
	''' </summary>
	Private mbPaused As Boolean
	Private mbPausedVoting As Boolean
	Private mbPauseUIDetector As Boolean

#Region " IRTManagerEvents "

	''' <summary>
	''' Counts the event before the simulation check, so status messages are tallied even when they
	''' are not shown. In any other profile mode, non-empty trimmed text becomes the process
	''' caption, prefixed with the vendor name.
	''' </summary>
	Private Sub IRTManagerEvents_OnStatusMessage(ByVal sMessage As String) Implements AlbeTix.IRTManagerEvents.OnStatusMessage
		mnEvents += 1
		mnEventsProcessed += 1
		If goProfile IsNot Nothing Then
			If goProfile.ProfileMode = enuProfileMode.Simulation Then Exit Sub
		End If

		sMessage = Trim(sMessage)
		If Len(sMessage) > 0 Then goProcess.ProcessMajor = moRTProvider.VendorName & ": " & sMessage

	End Sub

	''' <summary>
	''' Last reported number of seconds without an update. goProcess is told only when the value
	''' changes, so repeated reports of the same count cause no work.
	''' </summary>
	Private mnRTTimeout As Integer
	Private Sub IRTManagerEvents_OnTimeSinceLastUpdate(ByVal nNumSeconds As Integer) Implements AlbeTix.IRTManagerEvents.OnTimeSinceLastUpdate
		If mnRTTimeout <> nNumSeconds Then
			mnRTTimeout = nNumSeconds
			goProcess.RTTimeSinceLastUpdate(nNumSeconds)
		End If
	End Sub

	''' <summary>
	''' The message box is shown only when a UI object is attached and the trimmed text is not
	''' empty. The caption names the provider's vendor.
	''' </summary>
	Private Sub IRTManagerEvents_OnUserMessage(ByVal sMessage As String) Implements AlbeTix.IRTManagerEvents.OnUserMessage
		mnEvents += 1
		mnEventsProcessed += 1

		sMessage = Trim(sMessage)
		If Not moUI Is Nothing And Len(sMessage) > 0 Then
			moUI.ShowMsgBox(sMessage, MsgBoxStyle.Information, "Message from " & moRTProvider.VendorName & ":")
		End If

	End Sub

	''' <summary>
	''' Only records the result. InitializeRealTime_Login watches mnLoginStatus and leaves its wait
	''' loop as soon as this holds anything other than RTS_NOT_INITIALIZED or RTS_NOERROR.
	''' </summary>
	Private Sub IRTManagerEvents_OnLogon(ByVal nErrCode As AlbeTix.enuErrorCode) Implements AlbeTix.IRTManagerEvents.OnLogon
		Log("RealTime OnLogon: " & RTStatusString(nErrCode))
		mnLoginStatus = nErrCode
		mnEvents += 1
		mnEventsProcessed += 1
	End Sub

	Private Sub IRTManagerEvents_OnConnect() Implements AlbeTix.IRTManagerEvents.OnConnect
		Log("RealTime OnConnect: " & RTStatusString(mnLoginStatus))
		mnEvents += 1
		mnEventsProcessed += 1

		' mbRequestsAllowed must be True before StartRTProcessing, because OpenHandle refuses to
		' open handles without it. mbConnected ends the wait loop in InitializeRealTime_Login.
		mbRequestsAllowed = True
		mbConnected = True

		StartRTProcessing(True)
	End Sub

	Private Sub IRTManagerEvents_OnDisconnect(ByVal nErrCode As AlbeTix.enuErrorCode) Implements AlbeTix.IRTManagerEvents.OnDisconnect
		Log("RealTime OnDisconnect: " & RTStatusString(nErrCode))
		' For the server-shutdown code only, goProcess.PauseDataServer(False) is called before the
		' disconnect bookkeeping.
		If nErrCode = enuErrorCode.RTS_DLL_SERVER_SHUTDOWN Then goProcess.PauseDataServer(False)

		mnEvents += 1
		mnEventsProcessed += 1

		' Requests are blocked first, so RTConnected reports False and OpenHandle opens nothing.
		' StopRTProcessing then saves, closes and resets every object that holds a handle.
		mbRequestsAllowed = False
		mbConnected = False
		mbDisconnectReceived = True

		StopRTProcessing()

	End Sub

	Private Sub IRTManagerEvents_OnError(ByVal nErrCode As AlbeTix.enuErrorCode, ByVal sErrDesc As String, ByVal sSource As String) Implements AlbeTix.IRTManagerEvents.OnError
		' Only logs the provider error. mbInEvent is raised around the logging so CheckTimeouts
		' does not run in the middle of it.
		mbInEvent = True
		mnEvents += 1
		mnEventsProcessed += 1
		Log("RT OnError: " & RTStatusString(nErrCode) & "; " & sErrDesc & " (" & sSource & ")")
		mbInEvent = False

	End Sub

	Private Sub IRTManagerEvents_OnSymbolError(ByVal nHandle As Integer, ByVal nErrCode As AlbeTix.enuErrorCode) Implements AlbeTix.IRTManagerEvents.OnSymbolError
		mbInEvent = True
		mnEvents += 1
		' Errors for handles not in mcolHandles are counted in mnEvents but otherwise dropped.
		' Known handles forward the code to their CRTData and log it with the symbol.
		If mcolHandles.ContainsKey(nHandle) Then
			mnEventsProcessed += 1

			Dim oRT As CRTData = mcolHandles.Item(nHandle)
			oRT.OnSymbolError(nErrCode)
			Log("CDataServer:OnSymbolError " & moRTProvider.VendorName & "'" & oRT.Symbol & "': " & RTStatusString(nErrCode))
		End If
		mbInEvent = False
	End Sub

	Private Sub IRTManagerEvents_OnFieldChange(ByVal nHandle As Integer, ByVal nNumFields As Short, ByVal anFields() As AlbeTix.enuField, ByVal avValues() As Object, ByVal bCorrection As Boolean) Implements AlbeTix.IRTManagerEvents.OnFieldChange
		mbInEvent = True
		mnEvents += 1
		' Pending work is pumped before the handle lookup. A handle that is closed and removed
		' from mcolHandles during the pump is therefore no longer dispatched.
		goProcess.DoEvents(True)
		If mcolHandles.ContainsKey(nHandle) Then
			mnEventsProcessed += 1
			Dim oRT As CRTData = mcolHandles.Item(nHandle)

			oRT.OnFieldChange(nNumFields, anFields, avValues, bCorrection)

		End If
		mbInEvent = False

	End Sub

	Private Sub IRTManagerEvents_OnMultiFieldChange(ByVal nHandle As Integer, ByVal nNumFieldChanges As Integer, ByVal pArrFieldChanges() As t_RTFieldChange) Implements AlbeTix.IRTManagerEvents.OnMultiFieldChange
		mbInEvent = True
		' Both counters grow by the batch size rather than by one. A batch of 12 changes for a
		' known handle adds 12 to mnEvents and 12 to mnEventsProcessed; for an unknown handle,
		' only mnEvents grows by 12.
		mnEvents += nNumFieldChanges
		goProcess.DoEvents(True)
		If mcolHandles.ContainsKey(nHandle) Then
			mnEventsProcessed += nNumFieldChanges
			Dim oRT As CRTData = mcolHandles.Item(nHandle)

			oRT.OnMultiFieldChange(nNumFieldChanges, pArrFieldChanges)
		End If
		mbInEvent = False
	End Sub

	Private Sub IRTManagerEvents_OnDataChange(ByVal nHandle As Integer, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal nNumRecs As Integer, ByVal adDateTime() As Date, ByVal afOpen() As Single, ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal afVolume() As Single, ByVal afOpenInt() As Single, ByVal bEndOfData As Boolean, ByVal bCorrection As Boolean) Implements AlbeTix.IRTManagerEvents.OnDataChange
		mbInEvent = True
		mnEvents += 1
		goProcess.DoEvents(True)
		If mcolHandles.ContainsKey(nHandle) Then
			mnEventsProcessed += 1
			Dim oRT As CRTData = mcolHandles.Item(nHandle)

			' Hands the whole bar series (dates with open, high, low, close, volume and open
			' interest arrays) to the owning CRTData, together with the end-of-data and correction
			' flags.
			oRT.OnDataChange(nPeriodicity, nCompression, nNumRecs, adDateTime, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, bEndOfData, bCorrection)
		End If

		' The stamp is taken even when the handle is unknown. Any data arrival therefore restarts
		' the 15-second quiet period that CheckTimeouts waits for.
		mdLastDataChange = Timer
		mbInEvent = False
	End Sub

#End Region

	Public Sub Terminate()
		Dim sNExMessage As String = String.Empty

		Try
			' Terminate is sent to the provider only after a successful login, but DestroyObject
			' and EventsUnsubscribe run in every case. After that, the references to the
			' collections, provider and UI are dropped.
			If RTInitialized Then moRTProvider.Terminate()
			moRTProvider.DestroyObject()
			moRTProvider.EventsUnsubscribe()

			mbConnected = False

			mcolHandles = Nothing
			mcolRTData = Nothing
			moRTProvider = Nothing
			mcolTimeout = Nothing
			mcolKeep = Nothing
			moUI = Nothing

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			' Reached only when FilterNativeException returns True for the exception; any other
			' exception propagates to the caller. Most members below use the same guard, so after
			' a logged failure a function or getter returns its type's default value (Nothing,
			' False or 0).
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try
	End Sub

	Public Sub SaveData()
		Dim sNExMessage As String = String.Empty

		Try
			Dim oData() As CRTData
			Dim oRT As CRTData
			Dim nCount As Integer
			' Nothing is saved in end-of-day mode.
			If EOD Then Exit Sub

			goProcess.ProcessMajor = "Saving off the symbol's data..."
			' The values are copied to an array so the loop is unaffected if mcolRTData changes
			' while objects save. With an empty collection the array has no elements and the loop
			' does not run.
			ReDim oData(mcolRTData.Count - 1)
			mcolRTData.Values.CopyTo(oData, 0)
			For Each oRT In oData
				nCount += 1
				' The percentage is the share of objects handled so far. For example, the 3rd of 4
				' objects gives CSng(3 / 4) * 100 = 75.
				goProcess.ProcessPercent = CSng(nCount / oData.Length) * 100
				oRT.SaveData()
			Next oRT

			goProcess.ProcessMajor = ""

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try
	End Sub

	Public Sub GetPlayBackCountryExchange(ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByRef sCountry As String, ByRef sExchange As String)
		Dim sNExMessage As String = String.Empty

		Try
			Dim nBars As Integer
			Dim oRT As CRTData
			Dim oDP As CDP

			' Picks the country and exchange of the data object with the most bars per year for
			' the given timeframe. Because nBars starts at 0, an object needs more than zero bars
			' to be chosen. On a tie the earlier object is kept. If nothing qualifies, sCountry
			' and sExchange are left as the caller passed them.
			For Each oRT In mcolRTData.Values
				oDP = oRT.DPObject(nPeriodicity, nCompression)
				If Not oDP Is Nothing Then
					If oDP.TradePeriodPC.NumBarsPerYear > nBars Then
						sCountry = oDP.Country
						sExchange = oDP.Exchange
						nBars = oDP.TradePeriodPC.NumBarsPerYear
					End If
				End If
			Next oRT

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try
	End Sub

	Public ReadOnly Property RTProvider() As OTRTManager2008.RTManager
		Get
			Dim sNExMessage As String = String.Empty

			Try
				RTProvider = moRTProvider

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
			End Try

		End Get

	End Property

	Public Property goRTLoadSave() As AlbeTix.INSLoadSave
		Get
			Dim sNExMessage As String = String.Empty

			Try
				goRTLoadSave = moRTLoadSave

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
			End Try

		End Get
		Set(ByVal oRTLoadSave As AlbeTix.INSLoadSave)
			moRTLoadSave = oRTLoadSave
		End Set
	End Property

	Public ReadOnly Property PeriodicityByIndex(ByVal nIndex As Integer) As CPeriod
		Get
			Dim sNExMessage As String = String.Empty

			Try
				' The index follows the sorted key order of moPCS. An out-of-range index throws
				' ArgumentOutOfRangeException inside the Try; if the filter accepts it, the error
				' is logged and the property returns Nothing.
				If nIndex >= 0 And nIndex < moPCS.Count Then
					PeriodicityByIndex = moPCS(moPCS.Keys(nIndex))
					Exit Property
				Else
					Throw New ArgumentOutOfRangeException("nIndex", "nIndex needs to be less than moPCs.Count")
				End If

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
			End Try

		End Get

	End Property

	Public ReadOnly Property NumPeriodicities() As Integer
		Get
			Dim sNExMessage As String = String.Empty

			Try
				NumPeriodicities = moPCS.Count

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
			End Try

		End Get

	End Property

	Public ReadOnly Property Periodicities() As SortedList(Of String, CPeriod)
		Get
			Dim sNExMessage As String = String.Empty

			Try
				Periodicities = moPCS

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
			End Try

		End Get
	End Property

	Public ReadOnly Property Paused() As Boolean
		Get
			Dim sNExMessage As String = String.Empty

			Try
				'If data handling is disabled, then the process is paused (it can't run).
				If Not moRTProvider.Enabled Then
					Paused = True
					Exit Property
				End If

				' When the provider is enabled, the result is only the user pause flag, not the
				' combined value sent to the provider.
				Paused = mbPaused

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
			End Try

		End Get
	End Property

	Public ReadOnly Property PausedNative() As Boolean
		Get
			Dim sNExMessage As String = String.Empty

			Try
				'If data handling is disabled, then the process is paused (it can't run).
				If Not moRTProvider.Enabled Then
					PausedNative = True
					Exit Property
				End If

				' Reads the provider's own pause state, which reflects every flag ORed into it,
				' unlike Paused.
				PausedNative = moRTProvider.Paused

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
			End Try

		End Get
	End Property

	Public Sub Pause(ByVal bPaused As Boolean)
		Dim sNExMessage As String = String.Empty

		Try
			' The previous value is saved so the matching PauseDone can restore it. For example,
			' Pause(True), then Pause(False), then PauseDone leaves mbPaused True, and a second
			' PauseDone restores the original value.
			moPaused.Push(mbPaused)
			mbPaused = bPaused
			moRTProvider.Paused = mbPaused Or mbPausedVoting
			' Animation follows the Paused property, so a disabled provider also stops it,
			' whatever bPaused was.
			If Not moUI Is Nothing Then moUI.EnableAnimation(Not Paused)

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try
	End Sub

	Public Property PausedVoting() As Boolean
		Get
			Dim sNExMessage As String = String.Empty

			Try
				PausedVoting = mbPausedVoting

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
			End Try

		End Get
		Set(ByVal bPausedVoting As Boolean)
			mbPausedVoting = bPausedVoting
			' Recombines the provider pause from the user flag and the voting flag.
			moRTProvider.Paused = mbPaused Or mbPausedVoting
		End Set

	End Property

	Public Property PauseUIDetector() As Boolean
		Get
			Dim sNExMessage As String = String.Empty

			Try
				PauseUIDetector = mbPauseUIDetector

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
			End Try

		End Get
		Set(ByVal bPauseUIDetector As Boolean)
			mbPauseUIDetector = bPauseUIDetector
			' This setter also includes the UI-detector flag when it recombines the provider
			' pause.
			moRTProvider.Paused = mbPaused Or mbPausedVoting Or mbPauseUIDetector
		End Set

	End Property

	Public Sub PauseDone()
		Dim sNExMessage As String = String.Empty

		Try
			' Restores the value pushed by the matching Pause call and pushes the combined flags
			' back to the provider.
			mbPaused = moPaused.Pop
			moRTProvider.Paused = mbPaused Or mbPausedVoting
			If Not moUI Is Nothing Then moUI.EnableAnimation(Not Paused)

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try
	End Sub

	Public Property Enabled() As Boolean
		Get
			Dim sNExMessage As String = String.Empty

			Try
				Enabled = moRTProvider.Enabled

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
			End Try

		End Get
		Set(ByVal bEnabled As Boolean)
			moRTProvider.Enabled = bEnabled
		End Set
	End Property

	Public ReadOnly Property InEvent() As Boolean
		Get
			Dim sNExMessage As String = String.Empty

			Try
				InEvent = mbInEvent

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
			End Try

		End Get

	End Property

	Public Property MaxBarsSaved() As Integer
		Get
			Dim sNExMessage As String = String.Empty

			Try
				MaxBarsSaved = mnMaxBarsSaved

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
			End Try

		End Get
		Set(ByVal nBars As Integer)
			mnMaxBarsSaved = nBars
		End Set

	End Property

	Public Property RequestPrePostMarketData() As Boolean
		Get
			Dim sNExMessage As String = String.Empty

			Try
				RequestPrePostMarketData = mbRequestPrePostMarketData

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
			End Try

		End Get
		Set(ByVal Value As Boolean)
			mbRequestPrePostMarketData = Value
		End Set

	End Property

	Public ReadOnly Property RTInitialized() As Boolean
		Get
			Dim sNExMessage As String = String.Empty

			Try
				' True only for RTS_NOERROR. Cancelled, failed and not-yet-initialized logins all
				' read as False.
				RTInitialized = mnLoginStatus = enuErrorCode.RTS_NOERROR

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
			End Try

		End Get

	End Property

	Public ReadOnly Property RTVendorName() As String
		Get
			Dim sNExMessage As String = String.Empty

			Try
				RTVendorName = moRTProvider.VendorName

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
			End Try

		End Get
	End Property

	Public ReadOnly Property RTConnected(ByVal nType As AlbeTix.enuService) As Boolean
		Get
			Dim sNExMessage As String = String.Empty

			Try
				' For the default service, the provider's answer also requires mbRequestsAllowed.
				' This keeps the result False from CloseConnection or OnDisconnect until the next
				' OnConnect.
				Dim bConnected As Boolean = moRTProvider.Connected(nType)
				If nType = enuService.RTS_DEFAULT_SERVICE Then bConnected = bConnected And mbRequestsAllowed
				RTConnected = bConnected

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
			End Try

		End Get

	End Property

	Public Property UIObject() As AlbeTix.IOTUIDataServer
		Get
			Dim sNExMessage As String = String.Empty

			Try
				UIObject = moUI

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
			End Try

		End Get
		Set(ByVal oUI As AlbeTix.IOTUIDataServer)
			moUI = oUI
		End Set
	End Property

	Public Property EOD() As Boolean
		Get
			Dim sNExMessage As String = String.Empty

			Try
				EOD = mbEOD

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
			End Try

		End Get
		Set(ByVal bEOD As Boolean)
			mbEOD = bEOD
		End Set
	End Property

	Public Sub AddPCToLoad(ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal nMinRecs As Integer, ByVal bReloadData As Boolean)
		Dim sNExMessage As String = String.Empty

		Try
			Dim oRT As CRTData
			Dim oRTArray() As CRTData
			Dim oPeriodicity As CPeriod

			' Registering a timeframe that already exists only merges its minimum record count. A
			' value of zero or less keeps the stored count, and a new entry falls back to 350. For
			' example, adding a new key with 0 stores 350, adding it again with 500 stores 500,
			' and adding it once more with 0 keeps 500.
			If moPCS.ContainsKey(CStr(nPeriodicity) & "_" & Format(nCompression, "0000")) Then
				oPeriodicity = moPCS.Item(CStr(nPeriodicity) & "_" & Format(nCompression, "0000"))
				oPeriodicity.MinRecs = IIf(nMinRecs > 0, nMinRecs, oPeriodicity.MinRecs)
			Else
				oPeriodicity = New CPeriod
				oPeriodicity.Periodicity = nPeriodicity
				oPeriodicity.Compression = nCompression
				oPeriodicity.MinRecs = IIf(nMinRecs > 0, nMinRecs, 350)

				moPCS.Add(CStr(nPeriodicity) & "_" & Format(nCompression, "0000"), oPeriodicity)
			End If

			' The merged MinRecs is then pushed to each existing data object through an array copy
			' of mcolRTData. Objects created later receive the timeframe through the moPCS loop in
			' GetReferenceEx and GetReferenceVTEx.
			ReDim oRTArray(mcolRTData.Count - 1)
			mcolRTData.Values.CopyTo(oRTArray, 0)

			For Each oRT In oRTArray
				oRT.AddPCToLoad(nPeriodicity, nCompression, oPeriodicity.MinRecs, bReloadData)
			Next oRT

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try
	End Sub

	Public Sub RemoveTimeframe(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
		Dim sNExMessage As String = String.Empty

		Try
			Dim oData As CRTData

			' The timeframe is dropped from each data object first, then from the registry. A key
			' that was never registered is ignored.
			For Each oData In mcolRTData.Values
				oData.RemoveTimeframe(nPeriodicity, nCompression)
			Next oData

			If moPCS.ContainsKey(CStr(nPeriodicity) & "_" & Format(nCompression, "0000")) Then
				moPCS.Remove(CStr(nPeriodicity) & "_" & Format(nCompression, "0000"))
			End If

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try

	End Sub

	Public Function PCLoaded(ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short) As Boolean
		Dim sNExMessage As String = String.Empty

		Try
			' Tells only whether the timeframe is registered in moPCS, not whether any bars have
			' arrived for it.
			PCLoaded = moPCS.ContainsKey(CStr(nPeriodicity) & "_" & Format(nCompression, "0000"))

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try

	End Function

	Public Sub ResetPCsToLoad()
		Dim sNExMessage As String = String.Empty

		Try
			' Replaces the registry with an empty list. Existing data objects keep the timeframes
			' they already have; objects created afterwards get none until AddPCToLoad runs again.
			moPCS = New SortedList(Of String, CPeriod)

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try

	End Sub

	Public Function ReloadAllData(ByVal bDelete As Boolean, ByVal bDownload As Boolean) As Boolean

		Dim sNExMessage As String = String.Empty

		Try
			Dim oData() As CRTData
			Dim oRT As CRTData

			Dim nPriority As enuSymbolTestPriority = enuSymbolTestPriority.UserCommand

			ReDim oData(mcolRTData.Count - 1)
			mcolRTData.Values.CopyTo(oData, 0)
			' Returns True once at least one object has been reloaded, and False for an empty
			' collection. When goGlobals.gbExit is raised the loop stops at once, so the remaining
			' objects are skipped and mdLastDataChange keeps its old value.
			For Each oRT In oData
				oRT.ReloadData(bDelete, bDownload)

				If goGlobals.gbExit Then Exit Function
				ReloadAllData = True
			Next oRT

			mdLastDataChange = Timer

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try

	End Function

	Public Sub ResetAllData()
		Dim sNExMessage As String = String.Empty

		Try
			Dim oData() As CRTData
			Dim oRT As CRTData

			ReDim oData(mcolRTData.Count - 1)
			mcolRTData.Values.CopyTo(oData, 0)
			' Each object is saved before it is reset and destroyed, so nothing buffered is lost.
			' The timeout list is then emptied, because its entries refer to the destroyed
			' objects.
			For Each oRT In oData
				oRT.SaveData()

				oRT.Reset()
				oRT.Destroy()

			Next oRT

			mcolTimeout = New SortedList(Of String, CRTData)

			mbDisconnectReceived = True

			mdLastDataChange = Timer

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try

	End Sub

	Public Sub CloseConnection()
		Dim sNExMessage As String = String.Empty

		Try
			If Not moUI Is Nothing Then moUI.Log(TL("Closing RT-connection"))
			' Handles can exist only after a successful login, so StopRTProcessing runs only when
			' RTInitialized is True.
			If RTInitialized Then StopRTProcessing()

			' The flags are cleared before Terminate, so RTConnected and OpenHandle already treat
			' the feed as down. New empty handle and timeout lists mean no stale handle can be
			' matched by a later event.
			mbRequestsAllowed = False
			mnLoginStatus = enuErrorCode.RTS_NOT_INITIALIZED
			mbConnected = False
			moRTProvider.Terminate()
			mcolHandles = New SortedList(Of Integer, CRTData)
			mcolTimeout = New SortedList(Of String, CRTData)

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try

	End Sub

	Public Function InitializeRealtime(ByVal sDataSource As String, ByVal sDataName As String, ByVal sProgID As String, ByVal sHostName As String, ByVal sUserName As String, ByVal sPassword As String, ByVal nTimeout As Short) As Boolean

		' returns TRUE to force the calling routine to redo the settings screen

		Dim sNExMessage As String = String.Empty

		Try
			Dim bCreateError As Boolean
			Dim sMessage As String
			Dim oError As System.Exception

			If Not moUI Is Nothing Then moUI.Log(TL("Initializing RealTime datafeed: %1", sDataSource))
			' A data source of exactly "None" returns False at once, without pausing or touching
			' the provider.
			If StrComp(sDataSource, "None") = 0 Then
				InitializeRealtime = False
				Exit Function
			End If

			' The pause pushed here is undone by PauseDone on both the failure exit and the normal
			' path below.
			Pause(False)

			bCreateError = True
			' The provider object is created only when both the name and the ProgID are non-empty.
			' A creation exception is caught locally and turned into a log message, so
			' bCreateError stays True.
			If Len(sDataName) > 0 And Len(sProgID) > 0 Then
				Try
					moRTProvider.CreateObject(sProgID)
					bCreateError = False
					sMessage = ""
				Catch ex As Exception
					oError = ex
					sMessage = "InitializeRealtime '" & sProgID & "'(" & Format(Err.Number) & "): " & Err.Description
				End Try
			Else
				sMessage = TL("Invalid RT-object: 'ProgID or Name is empty for: ""%1""'", sDataSource)
			End If

			If Len(sMessage) > 0 And Not moUI Is Nothing Then moUI.Log(sMessage)

			If bCreateError Then
				mnLoginStatus = enuErrorCode.RTS_LOAD_PROVIDER_FAILED
				' Passing 10 as the retry count sends InitializeRealtime_Failure past its
				' silent-retry branch. RTS_LOAD_PROVIDER_FAILED is neither an invalid login nor
				' critical, and 10 is not below 10, so the user is asked directly whether to
				' retry.
				InitializeRealtime = InitializeRealtime_Failure(10)

				PauseDone()
				Exit Function
			End If

			InitializeRealtime = InitializeRealTime_Login(sHostName, sUserName, sPassword, nTimeout)
			PauseDone()

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try

	End Function

	''' <summary>
	''' Consecutive failed attempts that were retried silently. The process caption shows it, for
	''' example "(3)", when above zero. Success or cancellation resets it, and
	''' InitializeRealtime_Failure increments it by reference.
	''' </summary>
	Private mnConnectCount As Integer
	Private Function InitializeRealTime_Login(ByVal sHostName As String, ByVal sUserName As String, ByVal sPassword As String, ByVal nTimeout As Short) As Boolean

		Dim nStart As Double = Timer

		mnLoginStatus = enuErrorCode.RTS_NOT_INITIALIZED
		mbConnected = False

		Dim bContinue As Boolean = False

		goProcess.ProcessIsDone = False
		goMouse.Pointer = enuMousePointers.HourGlass

		goProcess.ProcessMajor = "Real time data server (" & moRTProvider.VendorName & CStr(IIf(mnConnectCount > 0, ")(" & Format(mnConnectCount) & ")", ")"))
		' Initialize only starts the login; the result arrives later through OnLogon and
		' OnConnect, which the loop below waits for.
		moRTProvider.Initialize(sHostName, sUserName, sPassword, nTimeout)

		' Polls every millisecond while pumping events. The loop ends on cancel or exit (status
		' set to RTS_LOGIN_CANCELLED), on any login error reported through OnLogon, or on timeout.
		' A status of RTS_NOERROR without OnConnect keeps waiting. For example, with nTimeout 30
		' and a start at Timer 100.0, the loop gives up once Timer passes 130.0 and records
		' RTS_CONNECTION_FAILED.
		Do While Not mbConnected
			System.Threading.Thread.Sleep(1)

			goProcess.DoEvents(True)
			If goProcess.ProcessIsCanceled Or goGlobals.gbExit Then
				goProcess.ProcessIsCanceled = False
				mnLoginStatus = enuErrorCode.RTS_LOGIN_CANCELLED

				Exit Do
			End If

			If mnLoginStatus <> enuErrorCode.RTS_NOT_INITIALIZED And mnLoginStatus <> enuErrorCode.RTS_NOERROR Then
				Exit Do
			End If

			If mbConnected = False And Timer - nStart > nTimeout Then
				If Not moUI Is Nothing Then moUI.Log("RTDatafeed: Connect timeout: LoginStatus=" & CStr(mnLoginStatus))
				mnLoginStatus = enuErrorCode.RTS_CONNECTION_FAILED

				Exit Do
			End If
		Loop

		If Not moUI Is Nothing Then moUI.Log("RTDatafeed: " & RTStatusString(mnLoginStatus))

		goProcess.ProcessIsDone = True
		goMouse.Done()
		' A success or a user cancel resets the retry count. Any other status asks
		' InitializeRealtime_Failure whether to continue, and its answer becomes the return value.
		If mnLoginStatus = enuErrorCode.RTS_NOERROR Or mnLoginStatus = enuErrorCode.RTS_LOGIN_CANCELLED Then
			mnConnectCount = 0
		Else
			bContinue = InitializeRealtime_Failure(mnConnectCount)
		End If

		' Every unsuccessful login, cancellation included, closes the connection unless the
		' program is exiting, leaving the provider and handle lists in the disconnected state.
		If Not goGlobals.gbExit And mnLoginStatus <> enuErrorCode.RTS_NOERROR Then CloseConnection()

		Return bContinue

	End Function

	Private Function InitializeRealtime_Failure(ByRef nCount As Integer) As Boolean

		Dim sRTError As String
		Dim bIsInvalidLogin As Boolean
		Dim bIsCriticalError As Boolean
		Dim bContinue As Boolean
		Dim bRetVal As Boolean

		'Handle login failures
		Select Case mnLoginStatus
			Case enuErrorCode.RTS_INVALID_USERNAME
				sRTError = "Invalid username for your RT data feed."

			Case enuErrorCode.RTS_INVALID_PASSWORD
				sRTError = "Invalid password for your RT data feed."

			Case enuErrorCode.RTS_INVALID_USERNAME_AND_PASSWORD
				sRTError = "Invalid username and/or password for your RT data feed."

			Case enuErrorCode.RTS_LOAD_PROVIDER_FAILED
				sRTError = "An invalid data provider has been specified."

			Case Else
				sRTError = "Login failed: '" & RTStatusString(mnLoginStatus) & "'."
		End Select

		' A bad username or password returns the user's answer from the retry dialog, and the True
		' flag passed to RetryRTLogin is only used for these three codes. A missing DLL returns
		' False with no prompt.
		bIsInvalidLogin = mnLoginStatus = enuErrorCode.RTS_INVALID_USERNAME Or _
		                  mnLoginStatus = enuErrorCode.RTS_INVALID_PASSWORD Or _
		                  mnLoginStatus = enuErrorCode.RTS_INVALID_USERNAME_AND_PASSWORD


		If bIsInvalidLogin Then
			'ask the user if they want to retry, so they can change their name/password

			sRTError = sRTError & vbCrLf & _
			    "Please modify your settings, and try again." & vbCrLf & _
			    vbCrLf & _
			    "Press 'Retry' to modify your settings now."

			bContinue = moUI.RetryRTLogin(sRTError, RTStatusString(mnLoginStatus), True)

		ElseIf (mnLoginStatus = enuErrorCode.RTS_DLL_NOT_FOUND) Then

			'DLL not installed ... too difficult to recover from erorrs in this case
			bIsCriticalError = True

		Else

			'Critical if provider is not installed/unistalled wrongly/invalid version
			bIsCriticalError = (mnLoginStatus = enuErrorCode.RTS_ANOTHER_USER_LOGIN Or _
			                    mnLoginStatus = enuErrorCode.RTS_PROVIDER_NOT_INSTALLED Or _
			                    mnLoginStatus = enuErrorCode.RTS_PROVIDER_INSTALL_CORRUPT Or _
			                    mnLoginStatus = enuErrorCode.RTS_PROVIDER_INCORRECT_VERSION Or _
			                    mnLoginStatus = enuErrorCode.RTS_DLL_SERVER_CLOSED)

			' Non-critical errors are retried silently until the count reaches 10. For example, a
			' count of 0 after an unavailable server becomes 1 and returns True unless the user
			' cancelled. The tenth silent failure leaves the count at 10, so the eleventh failure
			' prompts the user and resets the count to 0.
			If Not bIsCriticalError And nCount < 10 Then

				'increment the login-retry counter. (count == 10 --> don't let the user retry)
				nCount += 1
				bContinue = (Not goProcess.ProcessIsCanceled)
				goProcess.ProcessIsCanceled = False            'Reset flag

			Else
				nCount = 0
				'retry login
				sRTError = "Failed to login with error message: " & vbCrLf & "'" & RTStatusString(mnLoginStatus) & "'." & vbCrLf & vbCrLf & "Do you want to retry?"
				bContinue = moUI.RetryRTLogin(sRTError, "RT-Datafeed failed", False)

			End If

		End If

		bRetVal = bContinue
		' The cancel flag and caption are cleared on every path, so a cancel during this attempt
		' cannot leak into the next one.
		goProcess.ProcessIsCanceled = False
		goProcess.ProcessMajor = ""

		Return bRetVal

	End Function

	''' <summary>
	''' Returns a readable description of a real-time data feed status code.
	''' </summary>
	Private Function RTStatusString(ByVal nStatus As AlbeTix.enuErrorCode) As String

		Dim result As String

		Select Case nStatus
			Case enuErrorCode.RTS_NOERROR
				result = "Success"

			Case enuErrorCode.RTS_FAILED_SERVER_OVERLOADED
				result = "Request refused. The data server is overloaded"

			Case enuErrorCode.RTS_FAILED_ACCOUNT_CONNECTION_LIMIT
				result = "Request refused. Quote server has too many open connections for this account"

			Case enuErrorCode.RTS_ALREADY_CONNECTED
				result = "Client is already connected"

			Case enuErrorCode.RTS_INVALID_USERNAME
				result = "Invalid username"

			Case enuErrorCode.RTS_INVALID_PASSWORD
				result = "Invalid password"

			Case enuErrorCode.RTS_INVALID_USERNAME_AND_PASSWORD
				result = "Invalid username or password"

			Case enuErrorCode.RTS_PROGRAM_CLOSED_BY_ADMIN
				result = "Connection was closed by administrator"

			Case enuErrorCode.RTS_SERVER_UNAVAILABLE
				result = "Server is not available"

			Case enuErrorCode.RTS_NOT_ENTITLED
				result = "Not entitled for a service or symbol type"

			Case enuErrorCode.RTS_ADDRESS_CHANGE_DISCONNECT
				result = "Address change disconnect"

			Case enuErrorCode.RTS_NOT_AUTHORIZED_OUTSIDE_RTH
				result = "Not authorized for usage during market hours. Try again after market hours"

			Case enuErrorCode.RTS_NOT_CONNECTED
				result = "Client is not connected"

			Case enuErrorCode.RTS_FAILED_OUT_OF_MEMORY
				result = "Memory allocation error"

			Case enuErrorCode.RTS_FUNCTION_NOT_SUPPORTED
				result = "Function not supported"

			Case enuErrorCode.RTS_NOT_INITIALIZED
				result = "Not initialized"

			Case enuErrorCode.RTS_INVALID_PARAMETER
				result = "Invalid parameter passed in"

			Case enuErrorCode.RTS_INVALID_HOSTNAME_OR_IP_ADDRESS
				result = "Invalid host name or IP Address"

			Case enuErrorCode.RTS_CONNECTION_REFUSED
				result = "Connection refused or server not listening"

			Case enuErrorCode.RTS_WINSOCK_ERROR
				result = "Winsock communication error"

			Case enuErrorCode.RTS_PROXY_SERVER_ERROR
				result = "Proxy server error"

			Case enuErrorCode.RTS_DLL_SERVER_CLOSED
				result = "Server closed"

			Case enuErrorCode.RTS_FAILED_SYMBOL_LIMIT_FOR_SERVICE
				result = "Symbol limit has been exceeded for the service"

			Case enuErrorCode.RTS_INVALID_SYMBOL
				result = "Invalid symbol (not recognized by the data feed)"

			Case enuErrorCode.RTS_LOGIN_CANCELLED
				result = "Login cancelled by user"

			Case enuErrorCode.RTS_LOAD_PROVIDER_FAILED
				result = "Could not create the RealTime-datafeed object"

			Case enuErrorCode.RTS_CONNECTION_FAILED
				result = "Connection or login timed out"

			Case enuErrorCode.RTS_UNKNOWN_ERROR
				result = "Unknown error"

			Case enuErrorCode.RTS_ANOTHER_USER_LOGIN
				result = "Another user connected with the same account"

			Case enuErrorCode.RTS_BAD_RESPONSE_FROM_SERVER
				result = "Bad/wrong response received from the server"

			Case enuErrorCode.RTS_BAD_DATA_FROM_SERVER
				result = "Bad data received from the server"

			Case enuErrorCode.RTS_UNKNOWN_ERROR_FATAL
				result = "Unknown fatal error occurred"

			Case enuErrorCode.RTS_PASSWORD_LOCKED
				result = "Password locked, too many login failures"

			Case enuErrorCode.RTS_PASSWORD_EXPIRED
				result = "Password expired"

			Case enuErrorCode.RTS_ACCESS_DENIED
				result = "Access denied"

			Case enuErrorCode.RTS_PROVIDER_NOT_INSTALLED
				result = "Required data provider API is not installed."

			Case enuErrorCode.RTS_PROVIDER_INSTALL_CORRUPT
				result = "Data provider API installation is corrupted."

			Case enuErrorCode.RTS_PROVIDER_INCORRECT_VERSION
				result = "Installed Data provider API has an incorrect version."

			Case enuErrorCode.RTS_PROVIDER_INSTALL_FAILED
				result = "Failed to install the data provider API."

			' Codes without a text are shown by their numeric value.
			Case Else
				result = "Unknown error-status: " & Format(nStatus)
		End Select

		Return result

	End Function

	Public Function KeepGetReference(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType) As CRTData
		Dim sNExMessage As String = String.Empty

		Try
			Dim oRT As CRTData
			Dim sKey As String = CProcessUtils.Key(sSymbol, sCountry, sExchange, nSymbolType)

			' Keeps at most one reference per key in mcolKeep. Repeated calls for the same symbol
			' return the cached object without adding references, and KeepFreeReferences later
			' releases each cached object once.
			If mcolKeep.ContainsKey(sKey) Then
				oRT = mcolKeep.Item(sKey)
			Else
				oRT = GetReference(sSymbol, sCountry, sExchange, nSymbolType, Nothing)
				mcolKeep.Add(sKey, oRT)
			End If

			KeepGetReference = oRT

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try

	End Function

	Public Sub KeepFreeReferences()
		Dim sNExMessage As String = String.Empty

		Try
			Dim oRT As CRTData

			For Each oRT In mcolKeep.Values
				FreeReference(oRT, Nothing)
			Next oRT

			' Each kept object has been released once through FreeReference, which may destroy it,
			' so the cache is replaced rather than reused.
			mcolKeep = New SortedList(Of String, CRTData)

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try

	End Sub

	Public Function GetReference(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByVal oNotify As AlbeTix.IOTDataNotify) As CRTData
		Dim sNExMessage As String = String.Empty

		Try
			' Same as GetReferenceEx without a tick listener.
			GetReference = GetReferenceEx(sSymbol, sCountry, sExchange, nSymbolType, oNotify, Nothing)

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try

	End Function

	Public Function GetReferenceVT(ByVal sSymbol As String, ByVal sName As String, ByVal sCountry As String, ByVal sExchange As String, ByVal sGroup As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByVal bOpenHandle As Boolean, ByVal bRequestData As Boolean, ByVal oNotify As AlbeTix.IOTDataNotify) As CRTData
		Dim sNExMessage As String = String.Empty

		Try
			' Same as GetReferenceVTEx with no data source or data path, so an existing object's
			' source is left unchanged.
			GetReferenceVT = GetReferenceVTEx(sSymbol, sName, sCountry, sExchange, sGroup, nSymbolType, "", "", bOpenHandle, bRequestData, oNotify, Nothing)

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try

	End Function

	Public Function GetReferenceEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByVal oNotify As AlbeTix.IOTDataNotify, ByVal oNotifyTicks As AlbeTix.IOTDataNotifyTicks) As CRTData
		Dim aoSymbols() As CNSSymbol
		Dim sNExMessage As String = String.Empty

		Try
			Dim nIndex As Integer
			Dim nCount As Integer
			Dim oRT As CRTData
			Dim oGroup As CCustomGroup
			Dim oPeriod As CPeriod
			Dim sKey As String = CProcessUtils.Key(sSymbol, sCountry, sExchange, nSymbolType)

			' An existing object only gains one more reference. Group expansion, timeframes and
			' handle opening happen only when the object is first created.
			If mcolRTData.ContainsKey(sKey) Then
				oRT = mcolRTData.Item(sKey)
				oRT.AddReference(oNotify, oNotifyTicks)
				GetReferenceEx = oRT
				Exit Function
			End If

			oRT = New CRTData
			oRT.Symbol = sSymbol
			oRT.Country = sCountry
			oRT.Exchange = sExchange
			oRT.SymbolType = nSymbolType
			SetDataObjectGroupFields(oRT)
			' The object goes into mcolRTData before AddReference and before its handle opens, so
			' it can be found by key while the rest of the setup runs.
			mcolRTData.Add(sKey, oRT)
			oRT.AddReference(oNotify, oNotifyTicks)

			' For a group symbol that goGroupsManager knows, the first nCount entries that
			' GetSymbols places in aoSymbols become members of the group object.
			If nSymbolType = enuSymbolType.Group AndAlso goGroupsManager.GroupExists(sSymbol) Then
				oGroup = goGroupsManager.Groups(sSymbol)
				nCount = oGroup.GetSymbols(aoSymbols)
				For nIndex = 0 To nCount - 1
					oRT.AddSymbolToGroup(aoSymbols(nIndex).Symbol, aoSymbols(nIndex).Country, aoSymbols(nIndex).Exchange, aoSymbols(nIndex).SymbolType)
				Next nIndex
			End If

			' The new object gets every registered timeframe with its stored minimum record count
			' and no reload.
			For Each oPeriod In moPCS.Values
				oRT.AddPCToLoad(oPeriod.Periodicity, oPeriod.Compression, oPeriod.MinRecs, False)
			Next oPeriod

			' OpenHandle opens nothing for group symbols, in end-of-day mode, or before OnConnect
			' has allowed requests; StartRTProcessing opens those handles once the feed connects.
			OpenHandle(oRT, sSymbol, sCountry, sExchange, nSymbolType)

			GetReferenceEx = oRT

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try

	End Function

	Public Function GetReferenceVTEx(ByVal sSymbol As String, ByVal sName As String, ByVal sCountry As String, ByVal sExchange As String, ByVal sGroup As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByVal sDataSource As String, ByVal sDataPath As String, ByVal bOpenHandle As Boolean, ByVal bRequestData As Boolean, ByVal oNotify As AlbeTix.IOTDataNotify, ByVal oNotifyTicks As AlbeTix.IOTDataNotifyTicks) As CRTData
		Dim sNExMessage As String = String.Empty

		Try
			Dim oRT As CRTData
			Dim oPeriod As CPeriod
			Dim sKey As String

			sKey = CProcessUtils.Key(sSymbol, sCountry, sExchange, nSymbolType)

			If mcolRTData.ContainsKey(sKey) Then
				oRT = mcolRTData.Item(sKey)
				' An empty name or group leaves the stored value unchanged, so a later call with
				' blanks does not erase earlier details.
				If Len(sName) > 0 Then oRT.Name = sName
				If Len(sGroup) > 0 Then oRT.Group = sGroup
				oRT.AddReference(oNotify, oNotifyTicks)

				If Len(sDataSource) > 0 Then
					oRT.SetDataSource(sDataSource, sDataPath)
					' Outside the geometry server, a handle is opened only for the data source
					' "Nirvana". For an existing object this happens only when a data source is
					' passed in.
					If Not goGlobals.GeometryServer And sDataSource = "Nirvana" Then
						OpenHandle(oRT, sSymbol, sCountry, sExchange, nSymbolType)
					End If
				End If
			Else
				oRT = New CRTData
				oRT.Symbol = sSymbol
				oRT.Name = sName
				oRT.Group = sGroup
				oRT.Country = sCountry
				oRT.Exchange = sExchange
				oRT.SymbolType = nSymbolType
				If Len(sDataSource) > 0 Then oRT.SetDataSource(sDataSource, sDataPath)

				mcolRTData.Add(sKey, oRT)
				oRT.AddReference(oNotify, oNotifyTicks)

				For Each oPeriod In moPCS.Values
					oRT.AddPCToLoad(oPeriod.Periodicity, oPeriod.Compression, oPeriod.MinRecs, False)
				Next oPeriod

				If Not goGlobals.GeometryServer And oRT.DataSource = "Nirvana" Then
					OpenHandle(oRT, sSymbol, sCountry, sExchange, nSymbolType)
				End If
			End If

			' On the geometry server, the object is enabled only when the caller asks for a handle
			' or for data, and StartRT then receives the data flag. Otherwise the object's Enabled
			' flag is left as it was.
			If goGlobals.GeometryServer Then
				oRT.Enabled = bOpenHandle Or bRequestData
				If oRT.Enabled Then oRT.StartRT(bRequestData)
			End If

			GetReferenceVTEx = oRT

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try

	End Function

	Public Sub FreeReference(ByVal oData As CRTData, ByVal oNotify As AlbeTix.IOTDataNotify)
		Dim sNExMessage As String = String.Empty

		Try
			FreeReferenceEx(oData, oNotify, Nothing)

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try

	End Sub

	Public Sub FreeReferenceEx(ByVal oData As CRTData, ByVal oNotify As AlbeTix.IOTDataNotify, ByVal oNotifyTicks As AlbeTix.IOTDataNotifyTicks)
		Dim sNExMessage As String = String.Empty

		Try
			' The reference is released before the count is checked. At zero or below, the object
			' is saved (unless end-of-day), its group torn down, removed from mcolRTData, its
			' handle closed and removed from mcolHandles, and then destroyed.
			oData.FreeReference(oNotify, oNotifyTicks)

			If oData.ReferenceCount < 1 Then
				Dim nHandle As Integer = oData.Handle
				Dim sKey As String = CProcessUtils.Key(oData.Symbol, oData.Country, oData.Exchange, oData.SymbolType)

				If Not EOD Then oData.SaveData()
				oData.TerminateGroup()
				mcolRTData.Remove(sKey)
				CloseHandle(oData, True)
				oData.Destroy()
				Exit Sub
			End If

			' On the geometry server, an object still referenced by non-UI holders is saved, loses
			' its handle, is reset and disabled, but stays in mcolRTData. A later GetReferenceVTEx
			' can then enable it again.
			If goGlobals.GeometryServer AndAlso Not oData.HasUIReferences() Then
				If Not EOD Then oData.SaveData()
				CloseHandle(oData, True)
				oData.Reset()
				oData.Enabled = False
			End If

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try

	End Sub

	Public Function DataObjectExist(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType) As Boolean
		Dim sNExMessage As String = String.Empty

		Try
			Dim sKey As String = CProcessUtils.Key(sSymbol, sCountry, sExchange, nSymbolType)
			DataObjectExist = mcolRTData.ContainsKey(sKey)

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try

	End Function

	Public Function ChartReferenceExists(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType) As Boolean
		Dim sNExMessage As String = String.Empty

		Try
			ChartReferenceExists = False

			Dim oRT As CRTData
			Dim sKey As String = CProcessUtils.Key(sSymbol, sCountry, sExchange, nSymbolType)

			' A symbol with no data object reports False.
			If Not mcolRTData.ContainsKey(sKey) Then Exit Function

			oRT = mcolRTData.Item(sKey)
			ChartReferenceExists = oRT.ChartReferenceExists()

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try

	End Function

	Public Sub CheckTimeouts()
		' Static, so it keeps the time of the last check across calls; it starts at 0.
		Static dLastCheck As Double
		Dim sNExMessage As String = String.Empty

		Try
			Dim colTimeout As SortedList(Of String, CRTData)
			Dim oRT As CRTData

			' Runs at most every 15 seconds, never during an event, and only after data has been
			' quiet for over 15 seconds. Math.Abs keeps the gap positive if Timer wraps at
			' midnight. For example, at Timer 1000 with the last check at 984 and the last data at
			' 980, both gaps are over 15 and the check proceeds.
			If Math.Abs(Timer - dLastCheck) > 15 And Not InEvent And (mdLastDataChange <> 0 And Timer - mdLastDataChange > 15) Then
				dLastCheck = Timer

				' Skipped unless the feed is logged in and connected, something is queued, and the
				' provider has fewer than 1000 pending events.
				If RTInitialized AndAlso RTConnected(enuService.RTS_DEFAULT_SERVICE) AndAlso mcolTimeout.Count > 0 AndAlso moRTProvider.NumEvents < 1000 Then
					' The queue is swapped for an empty one before the loop. CheckTimeOut results
					' that are True re-queue through AddTimeOut into the new list, while the loop
					' walks the old one.
					colTimeout = mcolTimeout
					mcolTimeout = New SortedList(Of String, CRTData)

					For Each oRT In colTimeout.Values
						If oRT.CheckTimeOut() Then AddTimeOut(oRT)
					Next oRT

					' In real-time mode, the caption is cleared after a pass that examined any
					' queued objects.
					If colTimeout.Count > 0 And Not goProfile Is Nothing AndAlso goProfile.ProfileMode = enuProfileMode.RealTime Then
						goProcess.ProcessMajor = ""
					End If
				End If
			End If

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try

	End Sub

	Public Sub RequestLoadAllData(ByVal oData As CRTData)
		Dim sNExMessage As String = String.Empty

		Try
			Dim oPeriod As CPeriod

			For Each oPeriod In moPCS.Values
				RequestLoadDataPC(oData, oPeriod.Periodicity, oPeriod.Compression)
			Next oPeriod

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try

	End Sub

	Public Sub RequestLoadDataPC(ByVal oData As CRTData, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short)
		Dim sNExMessage As String = String.Empty

		Try
			' Only timeframes not yet requested are requested. The object is enabled before the
			' request is made.
			If Not oData.DataRequestedPC(nPeriodicity, nCompression) Then
				oData.Enabled = True
				oData.RequestIntradayDataPCSpecific(nPeriodicity, nCompression)
			End If

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try

	End Sub

	Public Sub AddTimeOut(ByVal oData As CRTData)
		Dim sNExMessage As String = String.Empty

		Try
			Dim sKey As String = CProcessUtils.Key(oData.Symbol, oData.Country, oData.Exchange, oData.SymbolType)
			' Adding a symbol that is already queued is ignored, so each key appears in the queue
			' at most once.
			If Not mcolTimeout.ContainsKey(sKey) Then mcolTimeout.Add(sKey, oData)

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try

	End Sub

	Public Sub RemoveTimeout(ByVal oData As CRTData)
		Dim sNExMessage As String = String.Empty

		Try
			Dim sKey As String = CProcessUtils.Key(oData.Symbol, oData.Country, oData.Exchange, oData.SymbolType)
			If mcolTimeout.ContainsKey(sKey) Then mcolTimeout.Remove(sKey)

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try

	End Sub

	Public Sub OpenHandle(ByVal oData As CRTData, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType)
		Dim sNExMessage As String = String.Empty

		Try
			' Nothing is opened in end-of-day mode.
			If mbEOD Then Exit Sub

			' A handle is requested only when OnConnect has allowed requests, the object has no
			' handle yet, and it is not a group. Calling this again for an object that already has
			' a handle does nothing.
			If mbRequestsAllowed And oData.Handle = 0 And Not oData.SymbolType = enuSymbolType.Group Then
				oData.Handle = moRTProvider.OpenSymbol(sSymbol, sCountry, sExchange, nSymbolType)
				' A zero handle and a handle already held by another object are both raised as
				' errors and reported through the Catch below, so mcolHandles keeps a single owner
				' per handle.
				If oData.Handle = 0 Then
					Err.Raise(-1, "CDataServer:OpenHandle", moRTProvider.VendorName & " returned an invalid handle (0) for '" & oData.Symbol & "'!")
				End If

				If mcolHandles.ContainsKey(oData.Handle) Then
					Dim oExisting As CRTData = mcolHandles.Item(oData.Handle)
					Err.Raise(-2, "CDataServer:OpenHandle", moRTProvider.VendorName & " returned a duplicated handle (" & oData.Handle & ") for '" & oData.Symbol & "'! '" & oExisting.Symbol & "' has the same handle.")
				Else
					mcolHandles.Add(oData.Handle, oData)
				End If

				' Field interest is set only after the handle is registered, so field events for
				' it can be routed as soon as they arrive.
				oData.SetFieldInterest()
			End If

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try

	End Sub

	Public Sub CloseHandle(ByVal oData As CRTData, ByVal bRemoveFromCollection As Boolean)
		Dim sNExMessage As String = String.Empty

		Try
			Dim sKey As String = CProcessUtils.Key(oData.Symbol, oData.Country, oData.Exchange, oData.SymbolType)
			' The object leaves the timeout queue whether or not it has a handle.
			If mcolTimeout.ContainsKey(sKey) Then mcolTimeout.Remove(sKey)

			If oData.Handle <> 0 Then
				If mbInEvent Then Log("CDataServer:CloseHandle for '" & oData.Symbol & "' called while in an event.")
				moRTProvider.CloseSymbol(oData.Handle)
				' StopRTProcessing passes False because it is enumerating mcolHandles and replaces
				' the whole list afterwards. The handle is zeroed in both cases, so a later
				' OpenHandle will request a new one.
				If bRemoveFromCollection AndAlso mcolHandles.ContainsKey(oData.Handle) Then mcolHandles.Remove(oData.Handle)
				oData.Handle = 0
			End If

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try

	End Sub

	Public Property FieldInterest(ByVal nSymbolHandle As Integer) As AlbeTix.enuField
		Get
			Dim sNExMessage As String = String.Empty

			Try
				FieldInterest = moRTProvider.RequestFields(nSymbolHandle)

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
			End Try

		End Get
		Set(ByVal nFieldInterest As AlbeTix.enuField)
			' Sets which fields the provider should send for the handle.
			moRTProvider.RequestFields(nSymbolHandle) = nFieldInterest
		End Set
	End Property

	Public Sub RequestData(ByVal oData As CRTData, ByVal dStartDate As Date, ByVal dEndDate As Date, ByVal nNumRecs As Integer, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short)
		Dim sNExMessage As String = String.Empty

		Try
			' Objects without a handle cannot be requested and are skipped silently.
			If oData.Handle = 0 Then Exit Sub

			Dim nDownloadCompression As Short

			goProcess.ProcessMajor = TL("%1: Requesting %2 data...", oData.Symbol, CPeriod.GetDescription(nPeriodicity, nCompression, CPeriod.enuCPeriodDescription.Full))

			' The data is downloaded at a compression that fits the trading session (see
			' DetermineDownloadCompression) and requested with the pre/post-market flag. The
			' request time is recorded as data activity for CheckTimeouts.
			nDownloadCompression = DetermineDownloadCompression(nPeriodicity, nCompression, oData.TP(nPeriodicity, nCompression))
			moRTProvider.RequestDataEx2(oData.Handle, dStartDate, dEndDate, nNumRecs, nPeriodicity, nCompression, nDownloadCompression, mbRequestPrePostMarketData)

			mdLastDataChange = Timer

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try

	End Sub

	Public Sub StartRTProcessing(ByVal bRequestData As Boolean)
		Dim sNExMessage As String = String.Empty

		Try
			Dim oData(mcolRTData.Count - 1) As CRTData
			Dim oRT As CRTData

			' Works on an array copy of mcolRTData. OpenHandle skips groups and objects that
			' already have a handle. When bRequestData is True, each object also fills gaps
			' through RequestMissingData(True).
			mcolRTData.Values.CopyTo(oData, 0)
			For Each oRT In oData
				OpenHandle(oRT, oRT.Symbol, oRT.Country, oRT.Exchange, oRT.SymbolType)
				If bRequestData Then oRT.RequestMissingData(True)
			Next oRT

			mdLastDataChange = Timer

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try

	End Sub

	Public Sub StopRTProcessing()
		Dim sNExMessage As String = String.Empty

		Try
			Dim oRT As CRTData

			' Only objects that hold a handle are handled. Each one is saved, its handle closed
			' without touching mcolHandles (which is being enumerated), and it is reset; the list
			' is replaced afterwards.
			For Each oRT In mcolHandles.Values
				goProcess.ProcessMajor = "Closing RT requests (disconnected): " & oRT.Symbol
				oRT.SaveData()
				CloseHandle(oRT, False)
				oRT.Reset()
			Next oRT

			mcolHandles = New SortedList(Of Integer, CRTData)
			goProcess.ProcessMajor = ""

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try

	End Sub

	Public Sub ResetRTDataFlags()
		Dim sNExMessage As String = String.Empty

		Try
			Dim oRT As CRTData

			' Resets only the objects that currently hold a handle.
			For Each oRT In mcolHandles.Values
				oRT.Reset()
			Next oRT

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try

	End Sub

	Public Sub GetProcessingStatistics(ByRef nSymbolsTotal As Integer, ByRef nEvents As Integer, ByRef nEventsProcessed As Integer, ByRef nQueuedEvents As Integer)
		Dim sNExMessage As String = String.Empty

		Try
			nSymbolsTotal = mcolRTData.Count
			nEvents = mnEvents
			nEventsProcessed = mnEventsProcessed
			' Queued events are read from the provider at call time, while the other three figures
			' are this class's counters.
			nQueuedEvents = moRTProvider.NumEvents

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try

	End Sub

	Public Function NumEvents() As Integer
		Dim sNExMessage As String = String.Empty

		Try
			NumEvents = moRTProvider.NumEvents

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try

	End Function

	Public Function SymbolsTotal() As Integer
		Dim sNExMessage As String = String.Empty

		Try
			SymbolsTotal = mcolRTData.Count

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try

	End Function

	Public Function OldestDataItemDate() As Date
		Dim sNExMessage As String = String.Empty

		Try
			OldestDataItemDate = moRTProvider.OldestQueItem

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try

	End Function

	Public Sub UpdateExistingDataObjects()
		Dim sNExMessage As String = String.Empty

		Try
			Dim oData(mcolRTData.Count - 1) As CRTData
			Dim oRT As CRTData

			mcolRTData.Values.CopyTo(oData, 0)
			For Each oRT In oData
				' Re-runs group classification for each existing object, using an array copy.
				SetDataObjectGroupFields(oRT)
			Next oRT

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try

	End Sub

	Private Sub SetDataObjectGroupFields(ByVal oData As CRTData)
		Dim nSymbolClass As AlbeTix.enuSymbolClass
		' Written through the IOTRTData interface of the object. With group trading on, the
		' callback receives nSymbolClass and sRelativeSymbol and whatever they hold afterwards is
		' stored. Otherwise every symbol is stored as Normal with an empty relative symbol.
		Dim oRTData As AlbeTix.IOTRTData = oData
		Dim sRelativeSymbol As String

		If goGlobals.GroupTrader Then
			goOTProcessCallback.IsGroupSymbol(oData.Symbol, oData.Country, oData.Exchange, oData.SymbolType, nSymbolClass, sRelativeSymbol)
		Else
			sRelativeSymbol = ""
			nSymbolClass = enuSymbolClass.Normal
		End If

		oRTData.SymbolClass = nSymbolClass
		oRTData.RelativeSymbol = sRelativeSymbol
	End Sub

	Public Sub SetGlobalSymbol(ByVal sSymbol As String, ByVal nType As AlbeTix.enuSymbolType)
		Dim sNExMessage As String = String.Empty

		Try
			' Reads EOD from the global goDataServer instance. Only in end-of-day mode is the
			' global symbol object reset and given the new symbol and type; otherwise nothing
			' changes.
			If goDataServer.EOD Then
				goDataSymbolObject.Reset()
				goDataSymbolObject.SymType = nType
				goDataSymbolObject.Symbol = sSymbol
			End If

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try

	End Sub

	Public Function IsSymbolInList(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByRef sGroup As String) As Boolean
		Dim sNExMessage As String = String.Empty

		Try
			Dim sKey As String = CProcessUtils.Key(sSymbol, sCountry, sExchange, nSymbolType)

			' A match returns its group through sGroup; a miss sets sGroup to an empty string.
			If mcolRTData.ContainsKey(sKey) Then
				sGroup = mcolRTData.Item(sKey).Group
				IsSymbolInList = True
				Exit Function
			End If

			sGroup = ""
			IsSymbolInList = False

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNExMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNExMessage, False)
		End Try

	End Function

	Private Function DetermineDownloadCompression(ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal oTP As AlbeTix.INSTradePeriodPC) As Short

		' Only minute bars are adjusted. Session 2 is used when the trade period has more than two
		' sessions, and session 0 otherwise, both taken for today.
		If nPeriodicity <> enuPeriodicity.Minute Then Return nCompression

		Dim dSessionClose As Date
		Dim dSessionOpen As Date

		If oTP.NumSessions > 2 Then
			dSessionOpen = oTP.SessionOpen(Now, 2)
			dSessionClose = oTP.SessionClose(Now, 2)
		Else
			dSessionOpen = oTP.SessionOpen(Now, 0)
			dSessionClose = oTP.SessionClose(Now, 0)
		End If

		Dim nDownloadCompression As Short
		Dim nStartMinutes As Integer = dSessionOpen.Hour * 60 + dSessionOpen.Minute
		Dim nSessionMinutes As Integer = CInt(DateDiff(DateInterval.Minute, dSessionOpen, dSessionClose))

		' A session from midnight to 23:59 spans 1439 minutes and is counted as a full 1440-minute
		' day. An empty or reversed session keeps the requested compression.
		If nSessionMinutes = 1439 Then nSessionMinutes = 1440
		If nSessionMinutes <= 0 Then Return nCompression

		nDownloadCompression = nCompression
		' Steps down from the requested compression until a value divides the session length, the
		' requested compression, and the start minute (unless the session starts at midnight); 1
		' satisfies all three. For example, 60-minute bars on a 09:30–16:00 session (start 570,
		' length 390) end at 30. A midnight-to-23:59 session keeps 60, since 1440 mod 60 = 0.
		Do While nSessionMinutes Mod nDownloadCompression <> 0 OrElse nCompression Mod nDownloadCompression <> 0 OrElse (nStartMinutes <> 0 AndAlso nStartMinutes Mod nDownloadCompression <> 0)
			nDownloadCompression -= 1
		Loop

		Return nDownloadCompression

	End Function

End Class
