' Builds and runs end-user scripts. LoadBuildSettings reads options from the INI store, and
' ParseFiles wraps each script in a module and copies it to the temp folder. CVBCompiler then
' compiles the copies into a temp DLL, and Invoke/MethodExists call into that DLL. A
' ReaderWriterLock guards the compiler: Compile takes the writer lock, while Compiled, Invoke and
' MethodExists take reader locks, so calls from other threads cannot overlap a rebuild. OTStarted
' and OTClosing manage five notification handle fields. Option Compare Text makes string
' comparisons here case-insensitive, so StrComp treats ".VB" as ".vb".
Option Compare Text

#Region "Imports"

Imports System
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Security.Permissions
Imports System.Collections
Imports System.Collections.Generic
Imports System.Text.RegularExpressions

Imports Microsoft.VisualBasic.Devices

Imports AlbeTix
Imports OTWeb2008
Imports OTUtility2008
Imports OTEditor2008
Imports OTVBA2008
Imports OTOmniPilotLanguage2008

#End Region

Partial Friend Class CIDEOuterloop
	Implements IDisposable

#Region "Private Variable Declarations"
	''' <summary>
	''' The temp folder is emptied or created on construction and receives the wrapped script copies
	''' and the temp DLL.
	''' </summary>
	Friend Const VBA_DIRECTORY As String = "\VBA\OmniPilot"
	Friend Const VBA_TEMPDIRECTORY As String = "\VBA\OmniPilot\Temp"
	''' <summary>
	''' Prefix for generated module names; see GetModuleName.
	''' </summary>
	Const MODULEPREFIX As String = "_mod"
	''' <summary>
	''' Lock timeout in milliseconds. The locks are acquired before each Try, so a timeout exception
	''' leaves the method without any release attempt.
	''' </summary>
	Const TIMEOUT As Integer = 10000

	''' <summary>
	''' These defaults hold only until LoadBuildSettings runs in the constructor. msImports and
	''' msReferences are comma-separated lists appended to the built-in lists in Compile.
	''' </summary>
	Dim mbDebug As Boolean = False
	Dim mbOptionStrict As Boolean = False
	Dim mbPrettyFormat As Boolean = True
	Dim msImports As String = ""
	Dim msReferences As String = ""

	Dim mfrmIDE As frmMain
	Dim moNotifyControl As CNotify
	Dim moNotifyOTEvents As CNotify = Nothing
	''' <summary>
	''' Handles filled by the Subscribe*Notification calls in OTStarted and reset to "" whenever the
	''' matching subscription is released.
	''' </summary>
	Dim msHandleAnalyze As String = ""
	Dim msHandleAlerts As String = ""
	Dim msHandleOrders As String = ""
	Dim msHandleBroker As String = ""
	Dim msHandlePositions As String = ""
	Dim moUserControl As UserControl
	Dim moLock As New ReaderWriterLock()
	Dim moVBCompiler As CVBCompiler
	Dim moBroker As CBroker
#End Region

	Friend Sub New(ByVal oFrm As frmMain, ByVal oUserControl As UserControl, ByVal oScriptQueueControl As CScriptQueue, ByVal oScriptQueueOTEvents As CScriptQueue)
		LoadBuildSettings()

		moUserControl = oUserControl
		moNotifyControl = New CNotify(oScriptQueueControl) ' From Remoting Control
		moNotifyOTEvents = New CNotify(oScriptQueueOTEvents) ' From Signal Subscriptions

		mfrmIDE = oFrm

		moVBCompiler = New CVBCompiler(modAppUtils.AppName())
		moBroker = New CBroker()

		' Registered on the current AppDomain, so assembly loads that fail anywhere in the process
		' are routed to CVBCompiler.ResolveReferences.
		AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf CVBCompiler.ResolveReferences

		' Leftover wrapped scripts and DLLs from an earlier session are removed; otherwise the
		' folder is created so the CFile.Save calls in ParseFiles have a target.
		If Directory.Exists(AppPath & VBA_TEMPDIRECTORY) Then
			CIDE.DeleteAllVBAFiles(AppPath & VBA_TEMPDIRECTORY, True)
		Else
			Call Directory.CreateDirectory(AppPath & VBA_TEMPDIRECTORY)
		End If

		InitializeVBA()
	End Sub

	''' <summary>
	''' Dispose only drops the compiler and form references; notification subscriptions are released
	''' by StopScript and OTClosing.
	''' </summary>
	Friend Overloads Sub Dispose() Implements IDisposable.Dispose
		moVBCompiler = Nothing
		mfrmIDE = Nothing
	End Sub

	Friend ReadOnly Property Compiled() As Boolean
		Get
			' The reader lock keeps this read from running while Compile holds the writer lock.
			moLock.AcquireReaderLock(TIMEOUT)
			Try
				Return moVBCompiler.Compiled
			Finally
				moLock.ReleaseReaderLock()
			End Try
		End Get
	End Property

	Friend ReadOnly Property PrettyFormat() As Boolean
		Get
			Return mbPrettyFormat
		End Get
	End Property

#Region "Build Members"
	Friend Sub CompileAll()
		Dim asPaths() As String

		' All end-user scripts form one project named "All", built with the stored debug and
		' strict settings.
		asPaths = CIDE.GetScriptFiles(enumVBAScriptType.enuVBAEndUser)
		Call Compile(mbDebug, mbOptionStrict, asPaths, "All")
	End Sub

	Friend Sub Compile(ByVal bDebug As Boolean, ByVal sFile As String)
		' For "Trend.ops", the project display name is "Trend".
		Dim asPaths(0) As String
		asPaths(0) = sFile
		Compile(bDebug, mbOptionStrict, asPaths, Path.GetFileNameWithoutExtension(sFile))
	End Sub

	Friend Sub Compile(ByVal bDebug As Boolean, ByVal bStrict As Boolean, ByVal asPaths() As String, ByVal sProjectDisplayName As String)

		Dim oHashLineTable As New Collections.Hashtable
		Dim asScriptPaths() As String
		Dim bCompileSucceeded As Boolean

		mfrmIDE.SwitchToTab(frmMain.enuSwitchToTab.enuBuild)
		mfrmIDE.ShowBuildMessage("", False)
		mfrmIDE.ShowRuntimeMessage("", False)

		Dim sExceptions As String
		Dim sDebugInfo As String
		Dim sTempFileInfo As String
		Dim sNamespaceImports As String
		Dim sTempDllName As String
		Dim sAssemblyReferences As String

		' With no paths, a message is shown and the method returns before a temp DLL name is
		' reserved or any file is parsed.
		If asPaths.Length <= 0 Then
			mfrmIDE.ShowBuildMessage((TL("Build (%1): No script files to compile", sProjectDisplayName) & ControlChars.NewLine), True)
			Exit Sub
		End If

		' Set temp script filename.
		sTempDllName = CIDE.VBATempFileName(AppPath & VBA_TEMPDIRECTORY, "tmpVBA", ".dll", sTempFileInfo)

		' Make up VBA from native script.
		asScriptPaths = ParseFiles(asPaths, oHashLineTable)

		' Set default .Net assembly references.
		sAssemblyReferences = "Microsoft.VisualBasic.dll,System.dll,System.Data.dll,System.Drawing.dll,System.Windows.Forms.dll,System.XML.dll,AlbeTix.dll,OTLanguage2008.dll,OTOmniPilotLanguage2008.dll"
		' User references are appended to the fixed defaults, so the defaults cannot be removed
		' through settings.
		If msReferences.Length > 0 Then
			sAssemblyReferences = sAssemblyReferences & "," & msReferences

		End If

		' Set standard namespace imports for each script file (at top of module).
		sNamespaceImports = "Microsoft.VisualBasic,System,System.Collections,System.Data,System.Diagnostics,System.Drawing,System.Windows.Forms,AlbeTix,OTLanguage2008,OTOmniPilotLanguage2008, OTOmniPilotLanguage2008._CMisc"

		If msImports.Length > 0 Then
			sNamespaceImports = sNamespaceImports & "," & msImports
		End If

		' The writer lock waits for running Invoke/MethodExists calls to release their reader
		' locks and blocks new ones until compilation ends. The DLLs and SDK folders under AppPath
		' are passed as search paths.
		moLock.AcquireWriterLock(TIMEOUT)
		Try
			bCompileSucceeded = moVBCompiler.Compile(True, asScriptPaths, bDebug, bStrict, sAssemblyReferences, sNamespaceImports, New String(1) {AppPath & "\DLLs", AppPath & "\SDK"}, sTempDllName, sExceptions, sDebugInfo, oHashLineTable, False)
		Finally
			moLock.ReleaseWriterLock()
		End Try

		' On failure, the compiler's debug text, not a summary, goes to the build pane.
		If bCompileSucceeded Then
			mfrmIDE.ShowBuildMessage((TL("Build (%1): succeeded.", sProjectDisplayName) & ControlChars.NewLine), True)
			CUtil.LogActionOP(TL("Build OK"), _CMisc.enuLogImportance.High)
		Else
			Call mfrmIDE.ShowBuildMessage(sDebugInfo, True)
			CUtil.LogActionOP(TL("Build Failed"), _CMisc.enuLogImportance.High)
		End If
	End Sub

	''' <summary>
	''' Returns False without calling anything when no assembly is compiled. True means the call was
	''' made, not that the script succeeded. The reader lock is held for the whole call, so a
	''' Compile started meanwhile waits up to TIMEOUT.
	''' </summary>
	Friend Overloads Function Invoke(ByVal sModule As String, ByVal sMethod As String, ByVal aoArguments() As Object) As Boolean
		moLock.AcquireReaderLock(TIMEOUT)
		Try
			If moVBCompiler.Compiled Then
				moVBCompiler.InvokeIntoAssembly(sModule, sMethod, False, aoArguments, Nothing)
				Return True
			Else
				Return False
			End If
		Finally
			moLock.ReleaseReaderLock()
		End Try
	End Function

	''' <summary>
	''' Same gate as the module overload, but the delegate is called directly through DynamicInvoke
	''' with the given arguments.
	''' </summary>
	Friend Overloads Function Invoke(ByVal delCallback As [Delegate], ByVal aoArguments() As Object) As Boolean
		' This is used for deligates.
		' Because it is called between threads, this is necessary for invocation protection.
		' Multi-threaded programs should use thread if thread support is needed (Sleep, etc).
		moLock.AcquireReaderLock(TIMEOUT)
		Try
			If moVBCompiler.Compiled Then
				delCallback.DynamicInvoke(aoArguments)
				Return True
			Else
				Return False
			End If
		Finally
			moLock.ReleaseReaderLock()
		End Try
	End Function

	''' <summary>
	''' Lets callers confirm that a method with these parameter types exists in the compiled
	''' assembly before they build a delegate or call Invoke.
	''' </summary>
	Friend Function MethodExists(ByVal sModule As String, ByVal sMethodName As String, ByVal atParamType() As Type) As Boolean
		' This is used for obtaining deligates.
		' Because it is called between threads, this is necessary for invocation protection.
		' Multi-threaded programs should use thread if thread support is needed (Sleep, etc).
		moLock.AcquireReaderLock(TIMEOUT)
		Try
			Return moVBCompiler.MethodExistsInAssembly(sModule, sMethodName, atParamType)
		Finally
			moLock.ReleaseReaderLock()
		End Try
	End Function

	Friend Sub SwitchToTab(ByVal nTab As frmMain.enuSwitchToTab)
		If mfrmIDE Is Nothing Then Exit Sub

	End Sub

	''' <summary>
	''' Rebuilds the AppDomain probing path from the directory part of each configured reference;
	''' see GetReferencePaths.
	''' </summary>
	Friend Sub SetPrivatePath()
		Dim asReferencePaths() As String

		AppDomain.CurrentDomain.ClearPrivatePath()
		asReferencePaths = GetReferencePaths(msReferences)
		For i As Integer = 0 To asReferencePaths.Length - 1
			AppDomain.CurrentDomain.AppendPrivatePath(asReferencePaths(i))
		Next
	End Sub

	''' <summary>
	''' All keys live in the BuildSettings section, and the third argument is the default when a key
	''' is missing. The key names must match those in SaveBuildSettings.
	''' </summary>
	Friend Sub LoadBuildSettings()
		Dim oIni As CIni = New CIni((AppPath & "\" & INI_DB), INI_TABLE)
		mbDebug = oIni.LoadData("BuildSettings", "Debug", False)
		mbOptionStrict = oIni.LoadData("BuildSettings", "OptionStrict", False)
		mbPrettyFormat = oIni.LoadData("BuildSettings", "PrettyFormat:Case", True)
		msImports = oIni.LoadData("BuildSettings", "Imports", "")
		msReferences = oIni.LoadData("BuildSettings", "References", "")
		Call oIni.Dispose()
	End Sub

	Friend Sub SaveBuildSettings()
		Dim oIni As CIni = New CIni((AppPath & "\" & INI_DB), INI_TABLE)
		Call oIni.SaveData("BuildSettings", "Debug", mbDebug)
		Call oIni.SaveData("BuildSettings", "OptionStrict", mbOptionStrict)
		Call oIni.SaveData("BuildSettings", "PrettyFormat:Case", mbPrettyFormat)
		Call oIni.SaveData("BuildSettings", "Imports", msImports)
		Call oIni.SaveData("BuildSettings", "References", msReferences)
		Call oIni.Dispose()
	End Sub

	Friend Sub ShowBuildSettings()
		Dim fBuild As frmBuildSettings

		fBuild = New frmBuildSettings
		' The fixed default reference and import lists duplicate those in Compile, so the dialog
		' shows them correctly only while the two copies stay the same.
		fBuild.Initialize(mbDebug, mbOptionStrict, mbPrettyFormat, "Microsoft.VisualBasic.dll,System.dll,System.Data.dll,System.Drawing.dll,System.Windows.Forms.dll,System.XML.dll,AlbeTix.dll,OTLanguage2008.dll,OTOmniPilotLanguage2008.dll", msReferences, "Microsoft.VisualBasic,System,System.Collections,System.Data,System.Diagnostics,System.Drawing,System.Windows.Forms,AlbeTix,OTLanguage2008,OTOmniPilotLanguage2008, OTOmniPilotLanguage2008._CMisc", msImports)
		' Settings are saved and everything is rebuilt only when the dialog returns OK; Cancel
		' discards the edits.
		If fBuild.ShowDialog() = DialogResult.OK Then
			fBuild.GetValues(mbDebug, mbOptionStrict, mbPrettyFormat, msReferences, msImports)
			SaveBuildSettings()
			goIDE.CompileAll()
		End If
		fBuild.Dispose()
	End Sub

	Friend Sub StartScript()
		' Replaces the compiler with a fresh instance, so Compiled reports the new instance's
		' state until the next Compile.
		moVBCompiler = New CVBCompiler(modAppUtils.AppName())
	End Sub

	''' <summary>
	''' Unsubscribes the events of both notifiers, the remoting-control one and the
	''' signal-subscription one.
	''' </summary>
	Friend Sub StopScript()
		moNotifyControl.UnsubscribeEvents()
		moNotifyOTEvents.UnsubscribeEvents()
	End Sub


	''' <summary>
	''' Calls the language library's four termination routines in a fixed order.
	''' </summary>
	Friend Sub TerminateVBA()
		OTOmniPilotLanguage2008._modOTInteraction._TerminateOmniPilotLanguage()
		OTOmniPilotLanguage2008.Broker._TerminateBrokerage()
		OTOmniPilotLanguage2008.OmniPilot._TerminateOTSubscribe()
		OTOmniPilotLanguage2008._CMisc._TerminateNSData()
	End Sub

#Region "VBA Parsing"
	''' <summary>
	''' Returns temp-folder paths in the same order as asPaths. oHashLineTable receives one line map
	''' per file, keyed by file name, which lets compiler line numbers be mapped back to script
	''' lines.
	''' </summary>
	Private Function ParseFiles(ByVal asPaths() As String, ByRef oHashLineTable As Collections.Hashtable) As String()
		' Takes native script, wraps it up for compiling.
		' Returns line number information to oHashLineTable.
		' Returns modified path for each file.

		Dim i As Integer
		Dim j As Integer
		Dim lTotalLines As Integer
		Dim sName As String
		Dim sOriginal As String
		Dim sWrapper As String
		Dim sCombined As String
		Dim asModifiedPath(asPaths.Length - 1) As String
		Dim oLineTable As SortedList

		' Wrap up native script for parsing.
		' Print each file and file/line number formatted to output script.
		For i = 0 To asPaths.Length - 1
			sOriginal = CFile.Load(asPaths(i))
			sName = Path.GetFileNameWithoutExtension(asPaths(i))

			' Prepare script for compiling.
			sOriginal = Regex.Replace(sOriginal, "^\s*" & CIDE.GetScriptDirective(enumVBAScriptType.enuVBAEndUser), "", RegexOptions.IgnoreCase Or RegexOptions.Multiline)

			' e.g. 
			' ' This is native .Net code, and will not be parsed.
			' Public Module _modOmniScript1
			' <embedded script here>
			' End Module
			If StrComp(Path.GetExtension(asPaths(i)), ".vb") = 0 Then
				sWrapper = ""
				lTotalLines = 0
				sCombined = sOriginal
			Else
				sWrapper = "'#NATIVE                 ' This is native .Net code, and will not be parsed." & ControlChars.NewLine & "Option Compare Text      ' String comparison is case-insensitive." & ControlChars.NewLine & ControlChars.NewLine & "Public Module " & GetModuleName(sName) & ControlChars.NewLine
				lTotalLines = Regex.Matches(sWrapper, ".*\n").Count
				sCombined = sWrapper & sOriginal & ControlChars.NewLine & "End Module" & ControlChars.NewLine
			End If

			' Used for debugging, scripts are saved here in original auto-format.
			asModifiedPath(i) = AppPath & "\VBA\OmniPilot\Temp\" & Path.GetFileName(asPaths(i))
			' The copy keeps its original file name, so two inputs with the same file name in
			' different folders would write the same temp file.
			Call CFile.Save(asModifiedPath(i), sCombined)

			oLineTable = New SortedList
			For j = 1 To Regex.Matches(sCombined, ".*\n").Count
				oLineTable.Add(j, j - lTotalLines)
			Next
			' Hashtable.Add throws on a duplicate key, so two inputs with the same file name stop
			' the parse here.
			oHashLineTable.Add(Path.GetFileName(asPaths(i)), oLineTable)
		Next

		Return asModifiedPath
	End Function

	''' <summary>
	''' Splits on commas, trims each entry and keeps only non-empty directory parts; bare names are
	''' skipped. "C:\Lib\A.dll, B.dll" yields {"C:\Lib"}.
	''' </summary>
	Friend Shared Function GetReferencePaths(ByVal sReferences As String) As String()
		Dim asDependencies() As String
		Dim asReferences() As String
		Dim lLen As Integer
		Dim i As Integer
		Dim sPath As String

		asReferences = sReferences.Split(CChar(","))
		ReDim asDependencies(asReferences.Length - 1)

		For lLen = 0 To asReferences.Length - 1
			If asReferences(lLen).Trim().Length > 0 Then
				sPath = Path.GetDirectoryName(asReferences(lLen).Trim())
				If sPath.Length > 0 Then
					asDependencies(i) = sPath
					i += 1
				End If
			End If
		Next
		' Trims the array to the i directories found. With none, i is 0 and the result is an empty
		' array.
		ReDim Preserve asDependencies(i - 1)
		Return asDependencies
	End Function

	Friend Shared Function GetModuleName(ByVal sFileName As String) As String
		' "Trend.ops" gives MODULEPREFIX followed by CIDE.ScriptNameFix("Trend").
		Return MODULEPREFIX & CIDE.ScriptNameFix(CStr(Path.GetFileNameWithoutExtension(sFileName)))
	End Function

#End Region
#End Region

#Region "VBA Event Handlers"
	''' <summary>
	''' Hands the new objects to both script queues and the broker, then resubscribes all five
	''' notification kinds to moNotifyOTEvents. Each existing handle is released first, so a
	''' repeated start does not leave an earlier subscription active.
	''' </summary>
	Private Sub OTStarted(ByVal oSignalWatch As IOTSignalWatch, ByVal oWalkForward As IOTWalkForward, ByVal oBrokerage As INSBrokerage)
		goScriptQueueControl.SetOTObjects(oSignalWatch, oWalkForward)
		goScriptQueueOTEvents.SetOTObjects(oSignalWatch, oWalkForward)
		moBroker.SetOTObjects(oSignalWatch, oWalkForward, oBrokerage)

		' Clear handle for unsubscribing here, even if unsubscribend manually
		If Not msHandleAnalyze Is Nothing AndAlso msHandleAnalyze.Length > 0 Then
			oSignalWatch.UnSubscribeAnalyzeNotification(msHandleAnalyze)
			msHandleAnalyze = ""
		End If

		Call oSignalWatch.SubscribeAnalyzeNotification(moNotifyOTEvents, msHandleAnalyze)

		If Not msHandleAlerts Is Nothing AndAlso msHandleAlerts.Length > 0 Then
			oSignalWatch.UnSubscribeAlertNotification(msHandleAlerts)
			msHandleAlerts = ""
		End If

		Call oSignalWatch.SubscribeAlertNotification(moNotifyOTEvents, msHandleAlerts)

		If Not msHandleOrders Is Nothing AndAlso msHandleOrders.Length > 0 Then
			oSignalWatch.UnSubscribeOrderNotification(msHandleOrders)
			msHandleOrders = ""
		End If

		Call oSignalWatch.SubscribeOrderNotification(moNotifyOTEvents, msHandleOrders)

		If Not msHandleBroker Is Nothing AndAlso msHandleBroker.Length > 0 Then
			oSignalWatch.UnSubscribeBrokerNotification(msHandleBroker)
			msHandleBroker = ""
		End If

		Call oSignalWatch.SubscribeBrokerNotification(moNotifyOTEvents, msHandleBroker)

		If Not msHandlePositions Is Nothing AndAlso msHandlePositions.Length > 0 Then
			oSignalWatch.UnSubscribePositionNotification(msHandlePositions)
			msHandlePositions = ""
		End If

		Call oSignalWatch.SubscribePositionNotification(moNotifyOTEvents, msHandlePositions)
	End Sub

	Private Sub OTClosing(ByVal oSW As IOTSignalWatch, ByVal oWalkforward As IOTWalkForward, ByVal oBrokerage As INSBrokerage, ByVal bCloseOT As Boolean)
		' Remoting is shut down before the signal subscriptions are released.
		_modOTInteraction._TerminateRemoting()

		' SW
		If Not oSW Is Nothing Then
			Call oSW.UnSubscribeAnalyzeNotification(msHandleAnalyze)
			msHandleAnalyze = ""
			Call oSW.UnSubscribeAlertNotification(msHandleAlerts)
			msHandleAlerts = ""
			Call oSW.UnSubscribeOrderNotification(msHandleOrders)
			msHandleOrders = ""
			Call oSW.UnSubscribeBrokerNotification(msHandleBroker)
			msHandleBroker = ""
			Call oSW.UnSubscribePositionNotification(msHandlePositions)
			msHandlePositions = ""
		End If
		' Runs even when oSW is Nothing, so the notifier's signal events are always cleared.
		moNotifyOTEvents.UnsubscribeSignalEvents()

		moBroker.SetOTObjects(Nothing, Nothing, Nothing)

		' Only a full close detaches the script queues and asks the walk-forward object to close
		' OT; otherwise the queues keep their objects.
		If bCloseOT Then
			' OT
			goScriptQueueControl.SetOTObjects(Nothing, Nothing)
			goScriptQueueOTEvents.SetOTObjects(Nothing, Nothing)
			If Not oWalkforward Is Nothing Then
				' BTS-31
				goShutdownDetection.Enabled = False

				Call oWalkforward.CloseOT(enumShutdownMethod.enuIDEClose)

			End If
		End If
	End Sub

	''' <summary>
	''' Detaches the broker and queues without closing OT, then collects garbage so the released
	''' objects can be freed.
	''' </summary>
	Friend Sub ReleaseOT()

		' Stop this next block, or you're reconnected . . . 
		_modOTInteraction._UnsubscribeNotifications()

		moBroker.SetOTObjects(Nothing, Nothing, Nothing)
		' OT
		goScriptQueueControl.SetOTObjects(Nothing, Nothing)
		goScriptQueueOTEvents.SetOTObjects(Nothing, Nothing)

		Call _CMisc._CollectGarbage()
	End Sub

#End Region

End Class
