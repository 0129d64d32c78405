' Shows a modal settings dialog: it loads stored preferences into its controls, checks and writes
' them back when OK is clicked, and records which tab was open when it closes. The Load handler
' opens the main settings store `moIni` on `OT.otd`, calls LoadOptions, and then hides tabs and
' frames and resizes the form according to the `goSecurity` flags. cmdOK_Click runs ValidateData
' before SaveOptions, so the numeric text boxes are converted only after they pass the checks.
' `moIni` is shared by every handler from Load until Closed disposes it. The brokerage setting is
' kept in a second store that LoadOptions and SaveOptions each open and dispose themselves.
#Region " Imports "

Imports System.Windows.Forms
Imports OTUtility2008
Imports AlbeTix
Imports OTToolbars2008
Imports System.Runtime.InteropServices

#End Region ' Imports

''' <summary>
''' The Guid and ClassInterface attributes fix the COM identity of this form. VB6 callers bind to these
''' GUIDs, so they must stay the same.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual), _
    Guid("F8526253-85EC-44b5-BE65-8E6CBE779974")>
Public Class frmOptions
    Inherits AlbeTix.frmBase

#Region " Class Constants, Members, Enums "

    ''' <summary>
    ''' Section name used for most keys in the main store. It is Friend so other code in the
    ''' assembly can use it, and TranslateForm also passes it to TL as the form caption.
    ''' </summary>
    Friend Const INI_SECT_OPTIONS As String = "Options"
    Private Const INI_ITEM_ShowTipOfTheDay As String = "Show Tips at Startup"
    Private Const INI_ITEM_AutoStartLoop As String = "Loop Starts Automatically"
    Private Const INI_ITEM_SHOW_PATTERNS_MENU As String = "Show Patterns Menu"
    Private Const INI_ITEM_FOLIOFN_ON_STARTUP As String = "Launch FOLIOfn on Startup"
    Private Const INI_ITEM_DEFAULTEXCHANGE As String = "Default Exchange"
    Friend Const INI_ITEM_DEFAULTEXCHANGENAME As String = "Default Exchange Name"
    Friend Const INI_ITEM_DEFAULTCOUNTRY As String = "Default Country"
    Friend Const INI_ITEM_AUTOCHARTTEMPLATE As String = "AutoChartTemplate"

    ''' <summary>
    ''' Section and key names in the main store; SaveOptions and LoadOptions must use the same pair
    ''' for a value to round-trip.
    ''' </summary>
    Private Const INI_SECT_SIG_SETTINGS As String = "Signal Settings"
    Private Const INI_ITEM_SIG_TOLERANCE As String = "New Signal Tolerance"
    Private Const INI_SECT_FOCUS_LIST As String = "Focus List"
    Private Const INI_ITEM_SEPERATE As String = "Foli Seperate"
    ''' <summary>
    ''' Serves as both a section name (the quickstart key) and, through TL, the caption of
    ''' tabGeneral.
    ''' </summary>
    Private Const INI_SECT_GENERAL As String = "General"

    '   Quickstart
    '   
    Private Const QUICKSTARTEXE As String = "\Tutorials\Intro.exe"
    ''' <summary>
    ''' Key under INI_SECT_GENERAL that holds the chkQuickStart state.
    ''' </summary>
    Private Const QUICKSTARTINIITEM As String = "DisplayQuickStart"

    ' Remote
    Private Const INI_SECT_REMOTE As String = "Remote"

    ' Brokerage
    Private Const INI_SECT_BROKERAGE As String = "Brokerage Options"
    ''' <summary>
    ''' Field initializer, so the brokerage store path is fixed when the form is constructed;
    ''' LoadOptions and SaveOptions both open a separate CIni on it.
    ''' </summary>
    Private msBrokerageDBPath As String = OTBrokerageUtility2008.CDBUtils.BrokerageDBPath()

    ''' <summary>
    ''' Main settings store. It is created in frmOptions_Load and disposed in frmOptions_Closed, so
    ''' it may only be used between those two events.
    ''' </summary>
    Private moIni As CIni
    ''' <summary>
    ''' Set only through the StartWithPlayback property.
    ''' </summary>
    Private mbStartWithPlayback As Boolean

#End Region

#Region " Class Methods "

    ''' <summary>
    ''' Runs once when the form is shown. The store must be created first, because LoadOptions and
    ''' the tab restore both read from it.
    ''' </summary>
    Private Sub frmOptions_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Passed to FilterNativeException and then added to the logged text; it stays empty unless
        ' the filter fills it.
        Dim sNativeInfo As String = String.Empty

        Try
            moIni = New CIni(modAppUtils.AppPath & "\OT.otd", "INI")

            ' The realtime startup combo and its label are shown only when goSecurity.AuthorizedRT
            ' is true; LoadOptions still loads and SaveOptions still saves the combo's index
            ' either way.
            cmbRealtimeStartup.Visible = goSecurity.AuthorizedRT()
            lblRealtimeStartUp.Visible = goSecurity.AuthorizedRT()

            ' Fills every control before any tab is removed, so controls on tabs that get hidden
            ' still carry loaded values, and SaveOptions writes them back unchanged.
            LoadOptions()

            ' The two branches build different layouts: a compact General tab with the signal
            ' frame, or the full tab set with the last viewed tab restored.
            If goSecurity.OTXpress Then
                ' tabRemote and tabPlayback are removed from the tab strip; their controls are
                ' still read and saved by SaveOptions.
                TabControlMain.TabPages.Remove(tabRemote)
                TabControlMain.TabPages.Remove(tabPlayback)
                fraStartup.Visible = False
                fraMisc.Visible = False
                fraSignalOptions.Visible = True
                ' Stacks the visible frames from where fraStartup began, each 8 pixels below the
                ' bottom of the previous one. For example, if fraProductOptions ends at 120,
                ' fraTemplateOptions starts at 128.
                fraProductOptions.Top = fraStartup.Top
                fraTemplateOptions.Top = fraProductOptions.Top + fraProductOptions.Height + 8
                ' The form height is then taken from the bottom of fraSignalOptions, plus the OK
                ' button, the caption height and a 25 pixel margin.
                fraSignalOptions.Top = fraTemplateOptions.Top + fraTemplateOptions.Height + 8
                '
                '   Set form height
                Me.Height = tabGeneral.Top + fraSignalOptions.Top + fraSignalOptions.Height + cmdOK.Height + modAppUtils.GetCaptionHeight(FormBorderStyle.FixedDialog) + 25
            Else
                ' Restores the tab saved by frmOptions_Closed; 0 is passed as LoadData's third
                ' argument. This index is applied before tabRemote and tabPlayback are removed
                ' below.
                TabControlMain.SelectedIndex = moIni.LoadData(INI_SECT_OPTIONS, "LastTabDisplayed", 0)
                ' tabRemote stays only for callers with goSecurity.AuthorizedPRO.
                If Not goSecurity.AuthorizedPRO Then
                    TabControlMain.TabPages.Remove(tabRemote)
                End If
                ' In this layout the signal frame and the realtime connect checkbox are hidden,
                ' and the playback tab is removed as in the other branch.
                fraSignalOptions.Visible = False
                chkAskRTConnect.Visible = False
                TabControlMain.TabPages.Remove(tabPlayback)
                '
                '   Set form height
                Me.Height = tabChartOptions.Top + fraChartSpeed.Top + fraChartSpeed.Height + cmdOK.Height + modAppUtils.GetCaptionHeight(FormBorderStyle.FixedDialog) + 25
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Runs on every close, whether by OK or Cancel, so the last tab is stored even when the
    ''' options are not.
    ''' </summary>
    Private Sub frmOptions_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        Dim sNativeInfo As String = String.Empty
        Try

            ' Read back by frmOptions_Load in the non-compact layout only, although it is written
            ' in both layouts.
            moIni.SaveData(INI_SECT_OPTIONS, "LastTabDisplayed", TabControlMain.SelectedIndex)

            ' Ends the life of moIni. Nothing on this form may use it after this point.
            Call moIni.Dispose()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Saves only when validation passes. On failure the method returns without setting
    ''' DialogResult, so the dialog stays open with the user's entries.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim sNativeInfo As String = String.Empty
        Try

            If Not ValidateData() Then Exit Sub

            ' SaveOptions runs before DialogResult is set, so the settings are written while moIni
            ' is still open, before Closed disposes it.
            SaveOptions()


            ' Setting DialogResult on a modal form closes it and returns OK to the ShowDialog
            ' caller.
            DialogResult = DialogResult.OK

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Blocks typed characters that are neither digits nor control keys. Control characters are let
    ''' through so Backspace still works.
    ''' </summary>
    Private Sub txtSigTolerance_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtSigTolerance.KeyPress
        Dim sNativeInfo As String = String.Empty
        Try

            ' Only allow numbers
            If (Not Char.IsDigit(e.KeyChar)) AndAlso (Not Char.IsControl(e.KeyChar)) Then
                ' Handled = True drops the keystroke before it reaches the text box. Text that
                ' arrives in other ways is still checked by ValidateData.
                e.Handled = True
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Same digit-only filter as txtSigTolerance; ValidateData rechecks the text before SaveOptions
    ''' converts it with CSng.
    ''' </summary>
    Private Sub txtConnectTime_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtConnectTime.KeyPress
        Dim sNativeInfo As String = String.Empty
        Try

            ' Only allow numbers
            If (Not Char.IsDigit(e.KeyChar)) AndAlso (Not Char.IsControl(e.KeyChar)) Then
                e.Handled = True
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Same digit-only filter; ValidateData also requires the zoom value to be greater than zero.
    ''' </summary>
    Private Sub txtZoom_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtZoom.KeyPress
        Dim sNativeInfo As String = String.Empty
        Try

            ' Only allow numbers
            If (Not Char.IsDigit(e.KeyChar)) AndAlso (Not Char.IsControl(e.KeyChar)) Then
                e.Handled = True
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' COM entry point that shows the form modally. Unlike the event handlers, it passes False as
    ''' LogError's last argument.
    ''' </summary>
    <Obsolete("To be used only from VB6!")> _
    Public Sub ShowVB6()
        Dim sNativeInfo As String = String.Empty
        Try

            ' Blocks until the dialog closes; Load, OK handling and Closed all run inside this
            ' call.
            Me.ShowDialog()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            ' Only exceptions that FilterNativeException accepts are caught here; any others
            ' propagate to the caller.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Checks the three numeric text boxes in order and stops at the first failure, shows one
    ''' message, and returns False so cmdOK_Click skips saving.
    ''' </summary>
    Private Function ValidateData() As Boolean

        ' Each IsNumeric check runs before any conversion, so the CSng and CInt calls in
        ' SaveOptions and below do not receive non-numeric text.
        If Not IsNumeric(txtConnectTime.Text) Then
            ' Invalid value
            MsgBox(TL("Please enter a valid timeout value"), MsgBoxStyle.Exclamation, TL("Invalid value"))
            Return False
        End If

        If Not IsNumeric(txtSigTolerance.Text) Then
            ' Invalid Bars
            MsgBox(TL("Please enter a valid lookback period"), MsgBoxStyle.Exclamation, TL("Invalid value"))
            Return False
        End If

        If Not IsNumeric(txtZoom.Text) Then
            ' Invalid Zoom
            MsgBox(TL("Please enter a valid Device Zoom value"), MsgBoxStyle.Exclamation, TL("Invalid value"))
            Return False
        End If

        ' Runs only after IsNumeric has passed. "0" is numeric but fails here, and so does "0.4",
        ' because CInt rounds it to 0.
        If CInt(txtZoom.Text) <= 0 Then
            ' Invalid Zoom
            MsgBox(TL("Please enter a valid Device Zoom value (>0)"), MsgBoxStyle.Exclamation, TL("Invalid value"))
            Return False
        End If

        ' Reached only when all four checks pass.
        Return True
    End Function

    ''' <summary>
    ''' Write-only: callers can set the value, and it is kept in mbStartWithPlayback.
    ''' </summary>
    Public WriteOnly Property StartWithPlayback() As Boolean
        Set(ByVal Value As Boolean)
            Dim sNativeInfo As String = String.Empty
            Try
                mbStartWithPlayback = Value
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Set
    End Property

#End Region

    ' Save the options
    Private Sub SaveOptions()
        ' Copies each control's state into the main store, pushes chart speed and drawing toolbar
        ' mode straight to goGlobals and goToolBars, and writes the broker stop flag to the
        ' brokerage store.
        Dim eSpeed As enuChartSpeed
        Dim eEditChartBehaviour As CChartTemplateMgr.enuEditChart
        Dim moBrokerageIni As CIni

        ' Checkbox states are saved as Booleans, and LoadOptions reads them back with CBool.
        moIni.SaveData(INI_SECT_GENERAL, QUICKSTARTINIITEM, chkQuickStart.Checked)
        moIni.SaveData(INI_SECT_OPTIONS, INI_ITEM_FOLIOFN_ON_STARTUP, chkFoliofnStartup.Checked)
        ' Saved as Single; ValidateData has already confirmed the text is numeric.
        moIni.SaveData("WEB", "InternetTimeout", CSng(txtConnectTime.Text))
        moIni.SaveData(INI_SECT_SIG_SETTINGS, INI_ITEM_SIG_TOLERANCE, CInt(txtSigTolerance.Text))

        ' Stores the combo's position, not its text; LoadOptions assigns the number straight back
        ' to SelectedIndex.
        moIni.SaveData(INI_SECT_OPTIONS, "RTStartup", cmbRealtimeStartup.SelectedIndex)

        moIni.SaveData(INI_SECT_OPTIONS, "BoostPriority", chkBoostPriority.Checked)
        moIni.SaveData(INI_SECT_FOCUS_LIST, INI_ITEM_SEPERATE, chkFLSeparate.Checked)

        ' Inform Me
        moIni.SaveData("Global", "ParticipateInFeedback", chkParticipateInFeedback.Checked)
        ' Stored as a combo index, like RTStartup.
        moIni.SaveData(INI_SECT_OPTIONS, "InformMeAboutNewReleases", cmbInformMeAbout.SelectedIndex)

        ' Template stuff
        Select Case True
            ' Select Case True takes the first option that is checked. If none is checked, the
            ' enum local keeps its default of zero and that is what gets saved.
            Case optEditChartUpdateTemplate.Checked
                eEditChartBehaviour = CChartTemplateMgr.enuEditChart.EditChartUpdateTemplate
            Case optEditChartCreateCustom.Checked
                eEditChartBehaviour = CChartTemplateMgr.enuEditChart.EditChartCreateCustomTemplate
            Case optEditChartAsk.Checked
                eEditChartBehaviour = CChartTemplateMgr.enuEditChart.EditChartAsk
        End Select

        ' Stored as the enum's integer value; LoadOptions casts it back and compares it with each
        ' option.
        moIni.SaveData(INI_SECT_OPTIONS, "EditChartBehaviour", CInt(eEditChartBehaviour))
        moIni.SaveData(INI_SECT_OPTIONS, INI_ITEM_AUTOCHARTTEMPLATE, chkAutomaticChartTemplate.Checked)

        moIni.SaveData(INI_SECT_OPTIONS, "AutoAdjustMargin", chkAutoAdjustMargin.Checked)

        ' Same first-checked choice as the edit chart options; with nothing checked, eSpeed is
        ' saved as zero.
        Select Case True
            Case optChartSpeedAnalyzeEntireChart.Checked : eSpeed = enuChartSpeed.AnalyzeEntireChart
            Case optChartSpeedVoteLineOnly.Checked : eSpeed = enuChartSpeed.VoteLineOnly
            Case optChartSpeedCacheAllSignals.Checked : eSpeed = enuChartSpeed.CacheAllSignals
            Case optChartSpeedFocusListSignalOnly.Checked : eSpeed = enuChartSpeed.FocusListSignalOnly
        End Select

        ' Besides being stored, the speed is applied to goGlobals at once, so it takes effect
        ' without reloading the store.
        moIni.SaveData(INI_SECT_OPTIONS, "ChartSpeed", CInt(eSpeed))
        ' The charts open at the chosen speed from now on.
        goGlobals.ChartSpeed = eSpeed

        'Drawing Toolbar
        moIni.SaveData("Toolbars", "DrawingTBQuickClick", chkDrawingTBQuickClick.Checked)
        ' Applied to goToolBars at once. LoadOptions reads this value back from goToolBars, not
        ' from the store.
        goToolBars.DrawingTBQuickClick = chkDrawingTBQuickClick.Checked

        ' Remote
        moIni.SaveData(INI_SECT_REMOTE, "DeviceScreenWidth", CInt(cmbWidth.SelectedItem))
        ' The combo items are converted to Integer for storage; LoadOptions turns the stored
        ' numbers back into strings to select them.
        moIni.SaveData(INI_SECT_REMOTE, "DeviceScreenHeight", CInt(cmbHeight.SelectedItem))
        ' ValidateData has already ensured this is numeric and converts to a value above zero.
        moIni.SaveData(INI_SECT_REMOTE, "DeviceZoom", CInt(txtZoom.Text))
        moIni.SaveData(INI_SECT_REMOTE, "FLFontSize", CInt(cmbFLFontSize.SelectedItem))

        ' Saved as 1, 2 or 3 for small, medium or large. If no option is checked, no value is
        ' written and the old one stays.
        If optToolbarButtonSmall.Checked Then
            moIni.SaveData(INI_SECT_REMOTE, "ToolbarButtonSize", 1)
        ElseIf optToolbarButtonMedium.Checked Then
            moIni.SaveData(INI_SECT_REMOTE, "ToolbarButtonSize", 2)
        ElseIf optToolbarButtonLarge.Checked Then
            moIni.SaveData(INI_SECT_REMOTE, "ToolbarButtonSize", 3)
        End If

        ' Brokerage
        moBrokerageIni = New CIni(msBrokerageDBPath, "INI")
        ' This flag goes to the brokerage store, which is opened and disposed here instead of
        ' being kept open like moIni.
        moBrokerageIni.SaveData(INI_SECT_BROKERAGE, "RequireBrokerStopForIntegratedBrokerage", chkRequireBrokerStop.Checked)
        Call moBrokerageIni.Dispose()
    End Sub

    ' Load the options
    Private Sub LoadOptions()
        ' Reads each stored value, passing a default as LoadData's third argument, and sets the
        ' matching control. For radio groups it checks the option whose enum value matches the
        ' stored one.
        Dim eSpeed As enuChartSpeed
        ' Overwritten by the load below; the value that ends up in the combo is the stored index,
        ' or 1 when LoadData uses its third argument.
        Dim eRTStartup As enuRTStartup = 0
        Dim eEditChartBehaviour As CChartTemplateMgr.enuEditChart
        Dim moBrokerageIni As CIni

        ' Check states are stored as Booleans and converted back with CBool.
        chkQuickStart.Checked = CBool(moIni.LoadData(INI_SECT_GENERAL, QUICKSTARTINIITEM, True))
        ' Realtime
        eRTStartup = CType(moIni.LoadData(INI_SECT_OPTIONS, "RTStartup", 1), enuRTStartup)
        ' The enum value is used directly as the combo index, matching what SaveOptions stores.
        cmbRealtimeStartup.SelectedIndex = CInt(eRTStartup)

        ' Passes True as the third argument, so priority boosting starts enabled when nothing else
        ' applies.
        chkBoostPriority.Checked = CBool(moIni.LoadData(INI_SECT_OPTIONS, "BoostPriority", True))

        chkFoliofnStartup.Checked = CBool(moIni.LoadData(INI_SECT_OPTIONS, INI_ITEM_FOLIOFN_ON_STARTUP, False))

        ' Miscellaneous
        txtConnectTime.Text = CStr(moIni.LoadData("WEB", "InternetTimeout", 5.0F))

        ' Numeric values are shown as text, so ValidateData and SaveOptions can parse them back
        ' when OK is clicked.
        txtSigTolerance.Text = CStr(moIni.LoadData(INI_SECT_SIG_SETTINGS, INI_ITEM_SIG_TOLERANCE, 0))

        ' Focus List
        chkFLSeparate.Checked = CBool(moIni.LoadData(INI_SECT_FOCUS_LIST, INI_ITEM_SEPERATE, False))

        ' Inform-Me
        chkParticipateInFeedback.Checked = CBool(moIni.LoadData("Global", "ParticipateInFeedback", True))
        ' Passes 0 as the third argument, selecting the first entry.
        cmbInformMeAbout.SelectedIndex = CInt(moIni.LoadData(INI_SECT_OPTIONS, "InformMeAboutNewReleases", 0))

        ' The checkbox is loaded even when it is disabled, so SaveOptions writes back the stored
        ' value unchanged.
        chkFoliofnStartup.Enabled = goSecurity.AuthorizedFOLIOfn

        ' Template related
        eEditChartBehaviour = CType(moIni.LoadData(INI_SECT_OPTIONS, "EditChartBehaviour", CInt(goChartTemplateMgr.EditChartBehaviour)), CChartTemplateMgr.enuEditChart)
        ' The third argument is goChartTemplateMgr's current behaviour. Each option is set to the
        ' result of its own comparison, so at most one is checked; if the stored value matches
        ' none, all three stay unchecked.
        optEditChartUpdateTemplate.Checked = eEditChartBehaviour = CChartTemplateMgr.enuEditChart.EditChartUpdateTemplate
        optEditChartCreateCustom.Checked = eEditChartBehaviour = CChartTemplateMgr.enuEditChart.EditChartCreateCustomTemplate
        optEditChartAsk.Checked = eEditChartBehaviour = CChartTemplateMgr.enuEditChart.EditChartAsk

        chkAutomaticChartTemplate.Checked = CBool(moIni.LoadData(INI_SECT_OPTIONS, INI_ITEM_AUTOCHARTTEMPLATE, True))

        chkAutoAdjustMargin.Checked = CBool(moIni.LoadData(INI_SECT_OPTIONS, "AutoAdjustMargin", True))

        ' The third argument is VoteLineOnly. As with the template options, each speed option is
        ' checked only when it equals the loaded value.
        eSpeed = CType(moIni.LoadData(INI_SECT_OPTIONS, "ChartSpeed", CInt(enuChartSpeed.VoteLineOnly)), enuChartSpeed)
        optChartSpeedAnalyzeEntireChart.Checked = eSpeed = enuChartSpeed.AnalyzeEntireChart
        optChartSpeedVoteLineOnly.Checked = eSpeed = enuChartSpeed.VoteLineOnly
        optChartSpeedCacheAllSignals.Checked = eSpeed = enuChartSpeed.CacheAllSignals
        optChartSpeedFocusListSignalOnly.Checked = eSpeed = enuChartSpeed.FocusListSignalOnly

        ' Taken from the live toolbar object, not from the store that SaveOptions also writes.
        chkDrawingTBQuickClick.Checked = goToolBars.DrawingTBQuickClick

        ' Remote
        cmbWidth.SelectedItem = CStr(moIni.LoadData(INI_SECT_REMOTE, "DeviceScreenWidth", 320))
        ' Defaults are 320 by 480. The numbers are converted to strings so they can match the
        ' combo's items.
        cmbHeight.SelectedItem = CStr(moIni.LoadData(INI_SECT_REMOTE, "DeviceScreenHeight", 480))
        txtZoom.Text = CStr(moIni.LoadData(INI_SECT_REMOTE, "DeviceZoom", 100))
        cmbFLFontSize.SelectedItem = CStr(moIni.LoadData(INI_SECT_REMOTE, "FLFontSize", 10))


        ' 2 is passed as the third argument. Any stored value other than 1, 2 or 3 falls to Case
        ' Else and selects Medium.
        Select Case moIni.LoadData(INI_SECT_REMOTE, "ToolbarButtonSize", 2)
            Case 1 : optToolbarButtonSmall.Checked = True
            Case 2 : optToolbarButtonMedium.Checked = True
            Case 3 : optToolbarButtonLarge.Checked = True
            Case Else : optToolbarButtonMedium.Checked = True
        End Select

        ' Brokerage
        moBrokerageIni = New CIni(msBrokerageDBPath, "INI")
        ' The broker stop flag comes from the brokerage store, with True passed as the third
        ' argument; that store is opened and closed within this method.
        chkRequireBrokerStop.Checked = CBool(moBrokerageIni.LoadData(INI_SECT_BROKERAGE, "RequireBrokerStopForIntegratedBrokerage", True))
        Call moBrokerageIni.Dispose()
    End Sub

    ''' <summary>
    ''' Overrides the frmBase hook that sets the display text of the form, its tabs, frames,
    ''' controls and tooltips; every caption is passed through TL except the two OK and Cancel
    ''' tooltips.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        'General
        Me.Text = TL(INI_SECT_OPTIONS)
        ' INI_SECT_GENERAL and INI_SECT_REMOTE are reused here as the source text for the tab
        ' captions.
        tabGeneral.Text = TL(INI_SECT_GENERAL)
        fraStartup.Text = TL("Startup Options")
        chkQuickStart.Text = TL("Display &Quickstart tutorial on startup.")
        chkFoliofnStartup.Text = TL("Launch FOLIOfn on startup.")
        fraProductOptions.Text = TL("Product Options")
        chkParticipateInFeedback.Text = TL("&Submit errors to Brightwell Analytics.")
        lblInformNew.Text = TL("Inform me about new:")
        fraMisc.Text = TL("Misc")
        lblInternetConnection.Text = TL("Timout for internet connection attempts:")
        lblSeconds.Text = TL("seconds.")
        chkFLSeparate.Text = TL("&Focus List is separate from OT.")
        lblRealtimeStartUp.Text = TL("Realtime starts:")
        chkBoostPriority.Text = TL("Boost CPU priority while backtesting/voting.")
        chkAskRTConnect.Text = TL("Ask whether to connect to the realtime datafeed on startup.")
        'Template
        fraTemplateOptions.Text = TL("Template Options")
        optEditChartUpdateTemplate.Text = TL("When editing a chart, update the template.")
        optEditChartCreateCustom.Text = TL("When editing a chart, create a custom template.")
        optEditChartAsk.Text = TL("When editing a chart, ask what to do.")
        chkAutomaticChartTemplate.Text = TL("Enable Automatic OmniScan List Chart Template feature.")
        'Signals
        fraSignalOptions.Text = TL("Signal Options")
        lblSigTolerance.Text = TL("Lookback for Signal:")
        lblSigToleranceBars.Text = TL("bars.")
        'Remote
        tabRemote.Text = TL(INI_SECT_REMOTE)
        fraDeviceSettings.Text = TL("Remote Device Settings")
        lblWidth.Text = TL("Device Screen Width:")
        lblHeight.Text = TL("Device Screen Height:")
        lblZoom.Text = TL("Device Zoom %:")
        fraOTRemoteSizing.Text = TL("OT Sizing")
        lblFLFontSize.Text = TL("FL Font Size:")
        lblToolbarButtonSize.Text = TL("Toolbar Button Size:")
        optToolbarButtonSmall.Text = TL("Small")
        optToolbarButtonMedium.Text = TL("Medium")
        optToolbarButtonLarge.Text = TL("Large")
        tabChartOptions.Text = TL("Chart Options")
        fraCharts.Text = TL("Charts")
        chkAutoAdjustMargin.Text = TL("Adjust price scale margin automatically.")
        tabToolbars.Text = TL("Drawing Toolbar")
        chkDrawingTBQuickClick.Text = TL("Remember last used drawing command during this session.")
        chkRequireBrokerStop.Text = TL("Require Broker Stop when using Integrated Brokerage.")
        fraChartSpeed.Text = TL("Chart Speed for End-of-Day")
        optChartSpeedAnalyzeEntireChart.Text = TL("Analyze entire chart each time.")
        optChartSpeedVoteLineOnly.Text = TL("Show vote line only.")
        optChartSpeedCacheAllSignals.Text = TL("Cache data and signals in memory.")
        optChartSpeedFocusListSignalOnly.Text = TL("Focus List signal only.")
        tabPlayback.Text = TL("Playback Mode")

        ' Shared
        cmdOK.Text = TL("&OK")
        cmdCancel.Text = TL("&Cancel")

        fraOptions.Text = TL("Playback Options")
        chkPlaySort.Text = TL("Sort in between bars")
        optPlaybackHistoryBar.Text = TL("Display a &History bar on the charts.")
        optPlaybackRightDate.Text = TL("Adjust the &Right date of charts.")

        'tooltips
        ToolTip1.SetToolTip(chkQuickStart, TL("On startup ask whether you want to view the quickstart tutorial."))
        ToolTip1.SetToolTip(chkFoliofnStartup, TL("On startup, launch the FOLIOfn interface."))
        ToolTip1.SetToolTip(chkParticipateInFeedback, TL("Submit errors to Brightwell Analytics, to help improve the product"))
        ToolTip1.SetToolTip(cmbInformMeAbout, TL("Select whether you want to be informed about new releases/pre-release."))
        ToolTip1.SetToolTip(txtConnectTime, TL("How many seconds will OT wait to determine whether an internet connection is available."))
        ToolTip1.SetToolTip(chkFLSeparate, TL("Does the Focus List minimize and maximize separately from OT?"))
        ToolTip1.SetToolTip(cmbRealtimeStartup, TL("Select when OT connects to the Realtime datafeed."))
        ToolTip1.SetToolTip(chkBoostPriority, TL("Boost CPU priority when voting?"))
        ToolTip1.SetToolTip(chkAskRTConnect, TL("On startup, should VT ask whether to connect to the RT datafeed, or just do it?"))
        ToolTip1.SetToolTip(optEditChartUpdateTemplate, TL("When editing a chart, update the attached template automatically."))
        ToolTip1.SetToolTip(optEditChartCreateCustom, TL("When editing a chart, create a new custom template."))
        ToolTip1.SetToolTip(optEditChartAsk, TL("When editing a chart, ask what to do."))
        ToolTip1.SetToolTip(txtSigTolerance, TL("Set the lockback periods for signals."))
        ToolTip1.SetToolTip(cmbWidth, TL("Select the screen width of your mobile device."))
        ToolTip1.SetToolTip(cmbHeight, TL("Select the screen height of your mobile device."))
        ToolTip1.SetToolTip(txtZoom, TL("Set the zoom percentage you're using."))
        ToolTip1.SetToolTip(cmbFLFontSize, TL("Set the font size you want to use for the FL"))
        ToolTip1.SetToolTip(optToolbarButtonSmall, TL("Select the size of the toolbar buttons."))
        ToolTip1.SetToolTip(optToolbarButtonMedium, TL("Select the size of the toolbar buttons."))
        ToolTip1.SetToolTip(optToolbarButtonLarge, TL("Select the size of the toolbar buttons."))
        ToolTip1.SetToolTip(chkAutoAdjustMargin, TL("When pulling up the voteline, adjust the margin automatically to view the strategy names."))
        ToolTip1.SetToolTip(chkDrawingTBQuickClick, TL("Click on drawing toolbar remembers last used menu. Right click to select another drawing tool."))
        ToolTip1.SetToolTip(chkRequireBrokerStop, TL("When using Integrated Brokerage, require a broker stop in tradeplans."))
        ToolTip1.SetToolTip(optChartSpeedAnalyzeEntireChart, TL("Analyze symbol completely. Caching is disabled."))
        ToolTip1.SetToolTip(optChartSpeedVoteLineOnly, TL("Cache voteline only. When cached information is used, do not display the systems area."))
        ToolTip1.SetToolTip(optChartSpeedCacheAllSignals, TL("Cache data, voteline and systems area in memory."))
        ToolTip1.SetToolTip(optChartSpeedFocusListSignalOnly, TL("Generate FocusList signal only. Voteline is not displayed."))

        ' These two tooltip strings are assigned as written.
        ToolTip1.SetToolTip(cmdOK, "Accept the changes.")
        ToolTip1.SetToolTip(cmdCancel, "Cancel the changes.")

        ' Captions and tooltips for the playback controls are set here even though frmOptions_Load
        ' removes tabPlayback in both layouts.
        ToolTip1.SetToolTip(chkPlaySort, TL("Sort in between bars when using playback mode"))
        ToolTip1.SetToolTip(optPlaybackHistoryBar, TL("A history bar in the chart is used to mark the playback date and time."))
        ToolTip1.SetToolTip(optPlaybackRightDate, TL("The right date of the chart is used to mark the playback date and time."))
    End Sub


End Class
