' Menu handlers of the main MDI window: mode switching, the Tools menu, window arrangement, help
' and online links, the About box and the strategy finder. Each handler does little work itself
' and passes the request to shared global objects (goOTProcessCallback, goDataServer, goSecurity,
' goProfile), to CUtility, or to form helpers such as Tile, HtmlHelp and ShellExecute. Two
' handlers depend on each other: opening the Tools menu decides whether Initialize Realtime is
' enabled, and that item's click handler acts on the same data server flags. The window handlers
' share the form's TileLock and mnTileMode state through Tile. Every handler uses the same
' Try/Catch with an exception filter, so an exception the filter rejects is not handled here.
Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

Partial Public Class mdiMain
	Inherits System.Windows.Forms.Form
	Implements AlbeTix.IOTProcessStatus


	''' <summary>
	''' Switches the process to automatic mode. CancelProcess runs first, so the mode command is
	''' issued only after it returns. The AllButRTDataserver argument is passed through to
	''' CmdRequest unchanged.
	''' </summary>
	Private Sub mnuModeAuto_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuModeAuto.Click

		Const cstrFunction As String = "mnuModeAuto_Click"


		Dim strNativeStackTrace As String = String.Empty

		Try


            ' Cancelling comes before CmdRequest. An exception from CancelProcess jumps to the
            ' Catch, so no mode change is requested in that case.
            Call CancelProcess()

			'Set the mode to AUTO
            goOTProcessCallback.CmdRequest(enuCommandId.SetModeCommandId, enuMode.AutoMode, enuProcessRequire.AllButRTDataserver)



		Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)

			' The When filter runs before the stack unwinds, and only exceptions it accepts reach
			' this line. Because this is a Catch block, Err.Number and Err.Description reflect ex.
			' The native stack text that the filter leaves in strNativeStackTrace is appended
			' below the managed trace.
			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStackTrace, True)

		End Try

	End Sub

	''' <summary>
	''' Same sequence as the automatic-mode handler, with SimulationMode as the requested mode:
	''' cancel first, then one SetModeCommandId request.
	''' </summary>
	Private Sub mnuModeSimulation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuModeSimulation.Click

		Const cstrFunction As String = "mnuModeSimulation_Click"

		Dim strNativeStackTrace As String = String.Empty

		Try


            Call CancelProcess()

            'Set the mode to Simulation
            goOTProcessCallback.CmdRequest(enuCommandId.SetModeCommandId, enuMode.SimulationMode, enuProcessRequire.AllButRTDataserver)


		Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)

			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStackTrace, True)

		End Try

	End Sub


	''' <summary>
	''' Runs when the top-level Tools menu is clicked, before its drop-down is used, and decides
	''' whether Initialize Realtime is enabled. It is enabled only when the profile is in realtime
	''' mode, the user is authorized for realtime, and the data server is either not initialized or
	''' paused. Example: RTInitialized True and Paused False gives False; with Paused True the item
	''' turns back on so it can resume. VB's And does not short-circuit, so goSecurity and
	''' goDataServer are read even when the profile test is False.
	''' </summary>
	Private Sub mnuTools_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTools.Click

		Const cstrFunction As String = "mnuTools_Click"


		Dim strNativeStackTrace As String = String.Empty

		Dim blnRealtimeEnabled As Boolean


		Try


			' With no profile loaded, blnRealtimeEnabled keeps its default of False, which
			' disables the item whatever the other flags are.
			If (Not goProfile Is Nothing) Then


                blnRealtimeEnabled = (goProfile.ProfileMode = enuProfileMode.RealtimeMode)

			End If

            'Set the menu enabled properties for this menu
            mnuToolsInitRealtime.Enabled = blnRealtimeEnabled And goSecurity.AuthorizedRT And Not (OTProcess2008.modMain.goDataServer.RTInitialized And Not OTProcess2008.modMain.goDataServer.Paused)

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)

			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStackTrace, True)

		End Try

	End Sub

	''' <summary>
	''' Handles the two states in which mnuTools_Click enables this item. If realtime is not
	''' initialized, startup is requested through the process callback. If it is initialized and
	''' paused, PauseDone resumes it. If it is initialized and running, nothing happens.
	''' </summary>
	Private Sub mnuToolsInitRealtime_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuToolsInitRealtime.Click

		Const cstrFunction As String = "mnuToolsInitRealtime_Click"


		Dim strNativeStackTrace As String = String.Empty


		Try


			' Reads RTInitialized again at click time instead of trusting the enable state set
			' when the menu opened, because the flag may have changed since then.
			If Not OTProcess2008.modMain.goDataServer.RTInitialized Then

				'Need to first schedule the startup of realtime
				'Change the mode to Realtime
                goOTProcessCallback.StartupRealtime(enuRTStartup.StartupRTFromMenu)

			Else

                'Resume the realtime data server (from a paused state)
                If OTProcess2008.modMain.goDataServer.Paused Then OTProcess2008.modMain.goDataServer.PauseDone()

			End If

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)

			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStackTrace, True)

		End Try

	End Sub

	Private Sub mnuToolsImportPriorSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuToolsImportPriorSettings.Click

		Const cstrFunction As String = "mnuToolsImportPriorSettings_Click"


		Dim strNativeStackTrace As String = String.Empty


		Try


            ' Passes False straight to ImportPriorSettings; all the import work is done by the
            ' process callback.
            goOTProcessCallback.ImportPriorSettings(False)


		Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)

			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStackTrace, True)

		End Try

	End Sub

	Private Sub mnuToolsRepairDB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuToolsRepairDB.Click

		Const cstrFunction As String = "mnuToolsRepairDB_Click"


		Dim strNativeStackTrace As String = String.Empty


		Try


            'Call ShowRepairForm
            goOTProcessCallback.ShowRepairForm()


		Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)

			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStackTrace, True)

		End Try

	End Sub

	''' <summary>
	''' Runs when the Window menu opens. The four arrangement commands are always enabled. Only
	''' Close All depends on the current state, and it is recomputed on every open.
	''' </summary>
	Private Sub mnuWindows_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWindows.Click

		Const cstrFunction As String = "mnuWindows_Click"


		Dim strNativeStackTrace As String = String.Empty


		Try

			'Set the Window menu as appropriate
			mnuWindowCascade.Enabled = True
			mnuWindowTileHorizontal.Enabled = True
			mnuWindowTileVertical.Enabled = True
			mnuWindowArrangeAutomatically.Enabled = True
			' Close All follows the windows open now (charts opened since the menus were last set).
			mnuWindowCloseAll.Enabled = (Me.MdiChildren.Length > 0)

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)

			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStackTrace, True)

		End Try

	End Sub
	''' <summary>
	''' TileLock becomes True when the item's Checked is False at the moment Click runs. If the item
	''' is set to toggle its own check on click, the value read here is already the new state. The
	''' windows are then retiled using the stored mnTileMode, not a layout picked from this menu.
	''' </summary>
	Private Sub mnuWindowArrangeAutomatically_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWindowArrangeAutomatically.Click

		Const cstrFunction As String = "mnuWindowArrangeAutomatically_Click"


		Dim strNativeStackTrace As String = String.Empty


		Try

			'Turn arrange automatically on (tiling locked)?
			TileLock = (mnuWindowArrangeAutomatically.Checked = False)

			'Retile the windows using the assigned mode
			Call Tile(mnTileMode, True, False)


		Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)

			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStackTrace, True)

		End Try

	End Sub

	Private Sub mnuWindowCascade_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWindowCascade.Click

		Const cstrFunction As String = "mnuWindowCascade_Click"


		Dim strNativeStackTrace As String = String.Empty


		Try


			' Passes the layout explicitly instead of using mnTileMode. The remaining True and
			' False arguments are the same ones the other arrangement handlers pass.
			Call Tile(System.Windows.Forms.MdiLayout.Cascade, True, False)


		Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)

			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStackTrace, True)

		End Try

	End Sub

	Private Sub mnuWindowTileHorizontal_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWindowTileHorizontal.Click

		Const cstrFunction As String = "mnuWindowTileHorizontal_Click"


		Dim strNativeStackTrace As String = String.Empty


		Try


			' Same call as Cascade with the horizontal tile layout.
			Call Tile(System.Windows.Forms.MdiLayout.TileHorizontal, True, False)


		Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)

			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStackTrace, True)

		End Try

	End Sub

	Private Sub mnuWindowTileVertical_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWindowTileVertical.Click

		Const cstrFunction As String = "mnuWindowTileVertical_Click"


		Dim strNativeStackTrace As String = String.Empty


		Try


			' Same call as Cascade with the vertical tile layout.
			Call Tile(System.Windows.Forms.MdiLayout.TileVertical, True, False)


		Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)

			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStackTrace, True)

		End Try

	End Sub

	Private Sub mnuHelpContents_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpContents.Click

		Const cstrFunction As String = "mnuHelpContents_Click"


		Dim strNativeStackTrace As String = String.Empty

		Dim strHelpFileName As String


		Try


			' AppPath is joined with a leading backslash, so it is expected to have no trailing
			' separator. The main form's handle is passed to HtmlHelp as the owner of the help
			' window.
			strHelpFileName = AppPath & "\OmniTrader_Help.chm"

			'helpContents
			Call HtmlHelp(Me.Handle.ToInt32, strHelpFileName, &H1s, 0)


		Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)

			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStackTrace, True)

		End Try

	End Sub

	Private Sub mnuHelpIndex_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpIndex.Click

		Const cstrFunction As String = "mnuHelpIndex_Click"


		Dim strNativeStackTrace As String = String.Empty

		Dim strHelpFileName As String


		Try


			' Same help file and owner as Contents. Only the command value passed to HtmlHelp
			' differs.
			strHelpFileName = AppPath & "\OmniTrader_Help.chm"

			'helpIndex
			Call HtmlHelp(Me.Handle.ToInt32, strHelpFileName, &H2s, 0)


		Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)

			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStackTrace, True)

		End Try

	End Sub

	Private Sub mnuHelpSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpSearch.Click

		Const cstrFunction As String = "mnuHelpSearch_Click"


		Dim strNativeStackTrace As String = String.Empty

		Dim strHelpFileName As String


		Try


			' Same help file and owner as Contents, with a third command value.
			strHelpFileName = AppPath & "\OmniTrader_Help.chm"

			'helpSearch
			Call HtmlHelp(Me.Handle.ToInt32, strHelpFileName, &H3s, 0)


		Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)

			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStackTrace, True)

		End Try

	End Sub

	''' <summary>
	''' One handler serves the seven manual menu items. Each item's Tag must hold the path or document
	''' that ShellExecute should open.
	''' </summary>
	Private Sub mnuHelpManualGeneric(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpManual.Click, mnuHelpManualsARM2.Click, mnuHelpManualTradeStation.Click, mnuHelpManualAmazonXML.Click, mnuHelpManualDLLKeyMap.Click, mnuHelpManualMetastockMVS.Click, mnuHelpManualAmibroker.Click

		' sender must be a ToolStripMenuItem, or CType throws InvalidCastException into the
		' filtered Catch. Any of the listed items works without code changes here; a new manual
		' needs only a Handles entry and a Tag.
		Const cstrFunction As String = "mnuHelpManualGeneric"

		'** 16 Aug 2013
		Dim strTag As String
		Dim mnuManual As ToolStripMenuItem

		Dim strNativeStackTrace As String = String.Empty

		'** 16 Aug 2013
		Dim lngReturnValue As Integer
		Dim strOp As String
		Dim strPath As String

		Try


			'** 16 Aug 2013
			mnuManual = CType(sender, ToolStripMenuItem)
            ' The Tag is converted with CStr and is not checked before use. Whatever it holds goes
            ' to ShellExecute as the file to open.
            strTag = CStr(mnuManual.Tag)

			' The "open" verb asks the shell to launch the application registered for the target's
			' file type.
			strOp = "open"
			strPath = strTag
			' Passing 0 as the window handle gives the launched program no owner. ShellExecute
			' reports failure through a return value of 32 or less, not by throwing, so a missing
			' document raises no exception and does not reach LogError.
			lngReturnValue = ShellExecute(0, strOp, strPath, vbNullString, vbNullString, conSwNormal)

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)

			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStackTrace, True)

		End Try

	End Sub

	Private Sub mnuHelpOnlineNirvana_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpOnlineNirvana.Click

		Const cstrFunction As String = "mnuHelpOnlineNirvana_Click"


		Dim strNativeStackTrace As String = String.Empty


		Try


            ' The address is not written in this code. JumpToWeb receives the customer number, the
            ' path of the web INI file under Database, and a section and key. This link uses key
            ' NirvanaHome in section URLs; the trailing empty string is passed unchanged.
            CUtility.JumpToWeb(goSecurity.CustomerNumber.ToString(), AppPath & "\Database\OTWeb.ini", "URLs", "NirvanaHome", "")


		Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)

			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStackTrace, True)

		End Try

	End Sub

	Private Sub mnuHelpOnlineSignalWatch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpOnlineSignalWatch.Click

		Const cstrFunction As String = "mnuHelpOnlineSignalWatch_Click"


		Dim strNativeStackTrace As String = String.Empty


		Try


			' Same JumpToWeb call as the other online links, with key SignalWatch in section URLs.
			CUtility.JumpToWeb(goSecurity.CustomerNumber.ToString(), AppPath & "\Database\OTWeb.ini", "URLs", "SignalWatch", "")


		Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)

			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStackTrace, True)

		End Try

	End Sub

	Private Sub mnuHelpOnlineNirvanaClub_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpOnlineNirvanaClub.Click

		Const cstrFunction As String = "mnuHelpOnlineNirvanaClub_Click"


		Dim strNativeStackTrace As String = String.Empty


		Try


            ' Same JumpToWeb call, with key NirvanaClub in section URLs.
            CUtility.JumpToWeb(goSecurity.CustomerNumber.ToString(), AppPath & "\Database\OTWeb.ini", "URLs", "NirvanaClub", "")


		Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)

			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStackTrace, True)

		End Try

	End Sub

	Private Sub mnuHelpOnlineTechSupport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpOnlineTechSupport.Click

		Const cstrFunction As String = "mnuHelpOnlineTechSupport_Click"


		Dim strNativeStackTrace As String = String.Empty


		Try

            ' Same JumpToWeb call, with key Support in section URLs.
            CUtility.JumpToWeb(goSecurity.CustomerNumber.ToString(), AppPath & "\Database\OTWeb.ini", "URLs", "Support", "")


		Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)

			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStackTrace, True)

		End Try

	End Sub

	Private Sub mnuHelpOnlineForum_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpOnlineForum.Click

		Const cstrFunction As String = "mnuHelpOnlineForum_Click"


		Dim strNativeStackTrace As String = String.Empty


		Try


            ' Unlike the links above, this one reads from a different INI section than URLs.
            ' Moving or renaming the Forum key means updating that section, not URLs.
            CUtility.JumpToWeb(goSecurity.CustomerNumber.ToString(), AppPath & "\Database\OTWeb.ini", "OT2008_URLs", "Forum", "")
			'** Access this web INI key new section since 31 Aug 2013


		Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)

			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStackTrace, True)

		End Try

	End Sub


	Private Sub mnuHelpOnlineMessageCenter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpOnlineMessageCenter.Click

		Const cstrFunction As String = "mnuHelpOnlineMessageCenter_Click"


		Dim strNativeStackTrace As String = String.Empty


		Try


            ' Uses the same separate section as Forum, with key MessageCenter.
            CUtility.JumpToWeb(goSecurity.CustomerNumber.ToString(), AppPath & "\Database\OTWeb.ini", "OT2008_URLs", "MessageCenter", "")


		Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)

			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStackTrace, True)

		End Try

	End Sub

	Private Sub mnuHelpQuickStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpQuickStart.Click

		Const cstrFunction As String = "mnuHelpQuickStart_Click"


		Dim strNativeStackTrace As String = String.Empty


		Try


			' A shared method is called, so no Quick Start object is created or kept by this form.
			CQuickStart.DisplayQuickStart()


		Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)

			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStackTrace, True)

		End Try

	End Sub

	Private Sub mnuHelpSystems_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpSystems.Click

		Const cstrFunction As String = "mnuHelpSystems_Click"


		Dim strNativeStackTrace As String = String.Empty

		Dim strHelpFileName As String


		Try


			' Uses the same HtmlHelp command value as Contents, but opens the Systems help file in
			' the application folder.
			strHelpFileName = AppPath & "\Systems.chm"

			'helpContents
			Call HtmlHelp(Me.Handle.ToInt32, strHelpFileName, &H1s, 0)


		Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)

			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStackTrace, True)

		End Try

	End Sub

	Private Sub mnuHelpOmniScan_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpOmniScan.Click

		Const cstrFunction As String = "mnuHelpOmniScan_Click"


		Dim strNativeStackTrace As String = String.Empty

		Dim strHelpFileName As String


		Try


            ' This help file is in the Manuals subfolder, not directly under AppPath as the other
            ' help files are.
            strHelpFileName = AppPath & "\Manuals\OmniScan_Help.chm"

			'helpContents
			Call HtmlHelp(Me.Handle.ToInt32, strHelpFileName, &H1s, 0)


		Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)

			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStackTrace, True)

		End Try

	End Sub

	Private Sub mnuHelpWhatsNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpWhatsNew.Click

		Const cstrFunction As String = "mnuHelpWhatsNew_Click"


		Dim strNativeStackTrace As String = String.Empty

		Dim strHelpFileName As String
		Dim strWhatsNewPage As String


		Try


			' Opens the main help file at a single page instead of one of its navigation panes.
			strHelpFileName = AppPath & "\OmniTrader_Help.chm"

			' The page name must match a topic stored inside the compiled help file. If it does
			' not match, the topic cannot be shown, and no .NET exception results from that here.
			strWhatsNewPage = "HELP1Whats_New_in_this_release.htm"
			' HtmlHelpTopic takes the topic page as its last argument, where HtmlHelp takes a
			' numeric value.
			Call HtmlHelpTopic(Me.Handle.ToInt32, strHelpFileName, 0s, strWhatsNewPage)


		Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)

			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStackTrace, True)

		End Try

	End Sub

	Private Sub mnuHelpAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpAbout.Click

		Const cstrFunction As String = "mnuHelpAbout_Click"


		Dim strNativeStackTrace As String = String.Empty

		Dim about As frmAbout

		Try

			' A new About form is created on each click and disposed at the end, so no About
			' instance outlives the handler.
			about = New frmAbout

            ' The registration display comes before the About box, so both appear on each About
            ' click.
            goOTProcessCallback.ShowRegistration()

            ' The release type and revision letter come from goGlobals, and the edition text from
            ' the process callback with False.
            about.Display(goGlobals.RELEASE_TYPE, goOTProcessCallback.Edition(False), goGlobals.REVISION_LETTER)

			' Dispose follows Display directly, so the form is usable only while Display is
			' running. Display must not return while the dialog is still meant to be on screen.
			about.Dispose()


		Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)

			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStackTrace, True)

		End Try

	End Sub

	Private Sub mnuHelpRegistration_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpRegistration.Click

		Const cstrFunction As String = "mnuHelpRegistration_Click"


		Dim strNativeStackTrace As String = String.Empty


		Try


            ' Same registration call that the About handler makes before showing its form.
            goOTProcessCallback.ShowRegistration()


		Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)

			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStackTrace, True)

		End Try

	End Sub

	Private Sub mnuStrategyFinder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStrategyFinder.Click

		Const cstrFunction As String = "mnuStrategyFinder_Click"


		Dim strNativeStackTrace As String = String.Empty


		' A new strategy finder object is created on each click and kept only in this local
		' variable. Display is the only call made on it.
		Dim objStrategyFinder As OTStrategyWizard2008.CStrategyFinderLib
		Try


			'Instantiate the Strategy Finder class
            objStrategyFinder = New OTStrategyWizard2008.CStrategyFinderLib

            'Display the Strategy Finder
			objStrategyFinder.Display()

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)

			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStackTrace, True)

		End Try

	End Sub


End Class
