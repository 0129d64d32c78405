Option Explicit On

Imports AlbeTix
Imports AlbeTix.modMain
Imports AlbeTix.modCollections
Imports AlbeTix.modMouse
Imports AlbeTix.modStatusBar
Imports AlbeTix.modOTError
Imports AlbeTix.modProcess
Imports AlbeTix.modStringFunctions
Imports AlbeTix.modTypes           'Used
Imports OTLoadSave2008
Imports OTLoadSave2008.modLoadSave
Imports OTProcess2008.modMain
Imports OTToolbars2008.modMain
Imports OTUtility2008.modMain
Imports OTVBA2008.modGlobals

Partial Public Class mdiMain

    ''' <summary>
    ''' Reads price data through CLSCSV and stores it under the symbol taken from the loaded data.
    ''' It then reloads all data and the chart book.
    ''' </summary>
    Private Sub mnuFileImportDataFile_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles mnuFileImportDataFile.Click
        Dim sNativeExceptionInfoStack As String = String.Empty
        Dim dt() As Date
        Dim vBTValues() As Single
        Dim vBPValues() As Single
        Dim vBRValues() As Single
        Dim vSRValues() As Single
        Dim vRRValues() As Single
        Dim vCAValues() As Single
        Dim lDefaultAddIfMissing As Integer
        Dim oGDBMgr As IOTDPMgr
        Dim oLSMgr As CLSCSV

        Dim s_sSymbolKey As String
        Dim s_sSymbol As String
        Dim s_sDesc As String
        Dim eSymbolType As enuSymbolType
        Dim eDataPeriodicity As enuPeriodicity
        Dim lDataPeriodMult As Short
        Dim bBusy As Boolean = False

        Try

            oLSMgr = New CLSCSV
            ' Import is offered only under a test profile. Leaving here, before goMouse.Busy,
            ' means there is no busy cursor to undo. oLSMgr is created first but is not
            ' initialized on this path.
            If (goProfile.IsTestProfile = False) Then Exit Sub
            oGDBMgr = New OTProcess2008.CDPMgr
            oLSMgr.Initialize(goTradePeriodMgr, oGDBMgr, True)
            goMouse.Busy()
            bBusy = True

            '******** Start of ImportData code **************

            ProcessMajor = "Importing Data From File"

            ' No symbol, description or period is supplied, and periodicity is INFERRED, so the
            ' symbol's identity comes from GetSymbolInfo afterwards. The arrays are declared
            ' without bounds here, and SaveData receives whatever this call leaves in them.
            lDefaultAddIfMissing = oLSMgr.LoadData("", "", "", enuSymbolType.tySYMBOLTYPE_GENERIC, "", goProfile.ProfileMode, 0, goGlobals.OT_Now(), enuPeriodicity.INFERRED, 0, dt, vCAValues, vBTValues, vBPValues, vSRValues, vRRValues, vBRValues, Date.MinValue)

            ' Only a positive result leads to a save. Zero or a negative value skips the save and
            ' the focus-list entry, but still falls through to the reload steps below. The same
            ' count is passed to SaveData in two positions.
            If (lDefaultAddIfMissing > 0) Then

                ' This must follow LoadData. The symbol locals are assigned only through this
                ' call, and both SaveData and the focus list use them.
                oLSMgr.GetSymbolInfo(s_sSymbolKey, s_sSymbol, s_sDesc, eSymbolType, eDataPeriodicity, lDataPeriodMult)
                ' The symbol key is passed both as the key and again in the fifth position, and
                ' the sixth argument is an empty string.
                goDataServer.goRTLoadSave.SaveData(CStr(s_sSymbolKey), CStr(s_sSymbol), CStr(s_sDesc), eSymbolType, CStr(s_sSymbolKey), CStr(""), goProfile.ProfileMode, eDataPeriodicity, lDataPeriodMult, True, lDefaultAddIfMissing, dt, vCAValues, vBTValues, vBPValues, vSRValues, vRRValues, vBRValues, lDefaultAddIfMissing)
                ' This runs after SaveData, so the focus list is told about a symbol whose data
                ' has already been stored.
                goOTProcessCallback.frmFocusListSymbolExists(CStr(s_sSymbolKey), True, "")

            End If

            ' This runs whether or not anything was saved, so an import that stored nothing still
            ' triggers a full data reload.
            goDataServer.ReloadAllData(False, False)

            ' This follows ReloadAllData, so the chart book is rebuilt against the reloaded data.
            goOTProcessCallback.ChartBookReload(True, String.Empty)
            goMouse.Done()
            bBusy = False

            ProcessMajor = ""

            '******** End   of ImportData code **************

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfoStack)
            ' Reached only when FilterNativeException returns True. It runs inside the When
            ' filter, before the stack unwinds, so GetExceptionPointers still describes the
            ' faulting frame, and sNativeExceptionInfoStack is read here as the filter left it.
            ' When the filter returns False, the exception is not caught here and passes to the
            ' caller. Every handler below uses the same pattern.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfoStack, True)
            If bBusy Then
                goMouse.Done()
                ProcessMajor = ""
            End If
        End Try
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    End Sub
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    ''' <summary>
    ''' Switches to the profile held in MRU slot nIndex. The INI item name is INI_ITEM_MRU_ followed
    ''' by the index, so nIndex 3 reads INI_ITEM_MRU_ &amp; "3". A missing entry yields "", and that
    ''' empty key is passed on unchanged. Unlike the other handlers, this one has no Try block, so
    ''' exceptions reach the caller.
    ''' </summary>
    Private Sub mnuFileSelection_Click(ByVal nIndex As Integer)
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
        Dim sProfileKey As String

        ' CancelProcess is called before the setup change is requested, the same order the mode
        ' handlers keep.
        CancelProcess()

        sProfileKey = goGlobals.goIni.LoadData(INI_SECT_PROFILES, INI_ITEM_MRU_ & CStr(nIndex), "")
        ' The trailing argument 67 is the same one the mode handlers pass with cmdMeasureMode.
        goOTProcessCallback.CmdRequest(enuCommandId.cmdUpdateCurrentSetup, sProfileKey, 67)

#Enable Warning BC42105 ' Function doesn't return a value on all code paths
    End Sub

    ''' <summary>
    ''' Prints the active chart only when a chart has focus. Otherwise the click does nothing beyond
    ''' toggling the item's enabled state.
    ''' </summary>
    Private Sub mnuFilePrintCharts_Click(eventSender As Object, eventArgs As EventArgs) Handles mnuFilePrintCharts.Click
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
        Dim sNativeExceptionInfoStack As String = String.Empty
        Try
            Try
                ' The item stays disabled until PrintChart returns, so it cannot be chosen again
                ' while printing.
                mnuFilePrintCharts.Enabled = False
                If mbChartHasFocus Then
                    gfrmActiveChart.PrintChart()
                End If
                ' Exit Sub inside Try still runs the Finally block. The item is therefore
                ' re-enabled on every path, including when PrintChart throws.
                Exit Sub
            Finally
                mnuFilePrintCharts.Enabled = True
            End Try
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfoStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfoStack, True)
        End Try
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    End Sub
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    Private Sub mnuFilePrintReports_Click(eventSender As Object, eventArgs As EventArgs) Handles mnuFilePrintReports.Click
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
        Dim sNativeExceptionInfoStack As String = String.Empty
        Try
            goOTProcessCallback.CmdRequest(enuCommandId.cmdReportPrint, Nothing, 14)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfoStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfoStack, True)
        End Try
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    End Sub
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    Private Sub mnuFileExit_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles mnuFileExit.Click
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
        Dim sNativeExceptionInfoStack As String = String.Empty
        Try
            ' Logged before FileExit, so the request is recorded even when FileExit throws.
            Log("mdiMain.mnuFileExit_Click")
            FileExit()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfoStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfoStack, True)
        End Try
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    End Sub
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    ''' <summary>
    ''' Runs when the Edit menu opens, so item states are refreshed before the user sees them. The
    ''' View and Mode menus do the same.
    ''' </summary>
    Private Sub mnuEdit_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles mnuEdit.Click
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
        Dim sNativeExceptionInfoStack As String = String.Empty
        Try
            SetEnabledMenus()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfoStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfoStack, True)
        End Try
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    End Sub
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    Private Sub mnuEditDataSettings_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles mnuEditDataSettings.Click
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
        Dim sNativeExceptionInfoStack As String = String.Empty
        Try
            goOTProcessCallback.CmdRequest(enuCommandId.cmdEdDataSettings, Nothing, 1)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfoStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfoStack, True)
        End Try
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    End Sub
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    Private Sub mnuEditPatterns_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles mnuEditPatterns.Click
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
        Dim sNativeExceptionInfoStack As String = String.Empty
        Try
            goToolbarExecute.PatternsEdit()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfoStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfoStack, True)
        End Try
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    End Sub
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    Private Sub mnuEditStrategy_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles mnuEditStrategy.Click
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
        Dim sNativeExceptionInfoStack As String = String.Empty
        Try
            ' The main window, toolbars and focus list are repainted before the strategy command
            ' is sent.
            Me.Refresh()
            goToolBars.Redraw()
            goOTProcessCallback.FLRefresh()
            ' The True argument is what sets this apart from View > To-Do List, which sends the
            ' same command with False.
            goOTProcessCallback.CmdRequest(enuCommandId.cmdEditStrategy, True, 15)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfoStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfoStack, True)
        End Try
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    End Sub
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    Private Sub mnuEditOmniLanguage_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles mnuEditOmniLanguage.Click
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
        Dim sNativeExceptionInfoStack As String = String.Empty
        Try
            goIDE.ShowIDE()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfoStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfoStack, True)
        End Try
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    End Sub
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    Private Sub mnuEditDataPeriods_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles mnuEditDataPeriods.Click
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
        Dim sNativeExceptionInfoStack As String = String.Empty
        Try
            ' This parses as (goProfile Is Nothing) = False, because Is and = share one precedence
            ' level and bind left to right. The body runs only when a profile is loaded.
            If goProfile Is Nothing = False Then
                goOTProcessCallback.ViewDataPeriod()
                Redraw()
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfoStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfoStack, True)
        End Try
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    End Sub
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    Private Sub mnuEditExchangeInfo_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles mnuEditExchangeInfo.Click
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
        Dim sNativeExceptionInfoStack As String = String.Empty
        Try
            ' The three values are read back from goTradePeriodMgr after DoExchangeSettings
            ' returns. They are written to the options section every time, whether or not they
            ' changed.
            goTradePeriodMgr.DoExchangeSettings(True)

            goGlobals.goIni.SaveData(INI_SECT_OPTIONS, INI_ITEM_DEFAULTCOUNTRY, goTradePeriodMgr.DefaultCountry)
            goGlobals.goIni.SaveData(INI_SECT_OPTIONS, INI_ITEM_DEFAULTEXCHANGENAME, goTradePeriodMgr.DefaultExchange)

            ' Stored under a literal key rather than an INI_ITEM_ constant, so code that reads it
            ' must use the same spelling.
            goGlobals.goIni.SaveData(INI_SECT_OPTIONS, "CountrySymbolsDB", goTradePeriodMgr.SymbolsDBCountry)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfoStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfoStack, True)
        End Try
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    End Sub
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    Private Sub mnuEditHolidayInfo_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles mnuEditHolidayInfo.Click
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
        Dim sNativeExceptionInfoStack As String = String.Empty
        Try
            goTradePeriodMgr.DoHolidaySettings()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfoStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfoStack, True)
        End Try
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    End Sub
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    Private Sub mnuEditTemplates_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles mnuEditTemplates.Click
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
        Dim sNativeExceptionInfoStack As String = String.Empty
        Try
            goOTProcessCallback.ManageTemplates()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfoStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfoStack, True)
        End Try
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    End Sub
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    Private Sub mnuEditBrokerage_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles mnuEditBrokerage.Click
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
        Dim sNativeExceptionInfoStack As String = String.Empty
        Try
            goOTProcessCallback.CmdRequest(enuCommandId.cmdEdBrokerage, Nothing, 1)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfoStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfoStack, True)
        End Try
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    End Sub
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    Private Sub mnuEditTradeplans_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles mnuEditTradeplans.Click
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
        Dim sNativeExceptionInfoStack As String = String.Empty
        Try
            goOTProcessCallback.EditTradeplans()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfoStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfoStack, True)
        End Try
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    End Sub
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    Private Sub mnuView_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles mnuView.Click
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
        Dim sNativeExceptionInfoStack As String = String.Empty
        Try
            SetEnabledMenus()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfoStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfoStack, True)
        End Try
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    End Sub
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    Private Sub mnuViewFL_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles mnuViewFL.Click
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
        Dim sNativeExceptionInfoStack As String = String.Empty
        Try
            goToolbarExecute.ViewFocuslist()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfoStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfoStack, True)
        End Try
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    End Sub
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    Private Sub mnuViewToDoList_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles mnuViewToDoList.Click
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
        Dim sNativeExceptionInfoStack As String = String.Empty
        Try
            ' Same command as Edit > Strategy, but with False and without the repaint steps first.
            goOTProcessCallback.CmdRequest(enuCommandId.cmdEditStrategy, False, 15)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfoStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfoStack, True)
        End Try
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    End Sub
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    Private Sub mnuViewChartOptions_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles mnuViewChartOptions.Click
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
        Dim sNativeExceptionInfoStack As String = String.Empty
        Try
            goToolbarExecute.ViewChartOptions()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfoStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfoStack, True)
        End Try
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    End Sub
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    Private Sub mnuViewModeBar_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles mnuViewModeBar.Click
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
        Dim sNativeExceptionInfoStack As String = String.Empty
        Try
            ' After the toggle, both the check mark and the saved value are read back from
            ' ModeBarVis, so they follow whatever the property actually holds.
            goToolBars.ModeBarVis = Not goToolBars.ModeBarVis
            mnuViewModeBar.Checked = goToolBars.ModeBarVis
            ' Saved under the literal key "ModeBar" in the options section.
            goGlobals.goIni.SaveData(INI_SECT_OPTIONS, "ModeBar", goToolBars.ModeBarVis)
            ' Retile runs last, so the layout is computed with the new mode bar visibility.
            Retile(False, True)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfoStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfoStack, True)
        End Try
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    End Sub
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    Private Sub mnuViewPortfolio_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles mnuViewPortfolio.Click
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
        Dim sNativeExceptionInfoStack As String = String.Empty
        Try
            goToolbarExecute.BrokerageViewPortfolio()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfoStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfoStack, True)
        End Try
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    End Sub
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    Private Sub mnuViewAlerts_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles mnuViewAlerts.Click
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
        Dim sNativeExceptionInfoStack As String = String.Empty
        Try
            goToolbarExecute.BrokerageViewAlerts()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfoStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfoStack, True)
        End Try
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    End Sub
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    Private Sub mnuViewToolbars_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles mnuViewToolbars.Click
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
        Dim sNativeExceptionInfoStack As String = String.Empty
        Try
            goToolBars.TB.ShowToolbarsForm()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfoStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfoStack, True)
        End Try
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    End Sub
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    Private Sub mnuMode_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles mnuMode.Click
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
        Dim sNativeExceptionInfoStack As String = String.Empty
        Try
            SetEnabledMenus()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfoStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfoStack, True)
        End Try
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    End Sub
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    ''' <summary>
    ''' The four mode handlers differ only in the enuMode value. Each calls CancelProcess first and
    ''' then sends cmdMeasureMode with the trailing argument 67.
    ''' </summary>
    Private Sub mnuModeReal_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles mnuModeReal.Click
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
        Dim sNativeExceptionInfoStack As String = String.Empty
        Try
            CancelProcess()
            goOTProcessCallback.CmdRequest(enuCommandId.cmdMeasureMode, enuMode.modeREAL, 67)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfoStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfoStack, True)
        End Try
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    End Sub
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    Private Sub mnuModeRemote_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles mnuModeRemote.Click
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
        Dim sNativeExceptionInfoStack As String = String.Empty
        Try
            CancelProcess()
            goOTProcessCallback.CmdRequest(enuCommandId.cmdMeasureMode, enuMode.modeREMOTE, 67)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfoStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfoStack, True)
        End Try
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    End Sub
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    Private Sub mnuModeGame_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles mnuModeGame.Click
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
        Dim sNativeExceptionInfoStack As String = String.Empty
        Try
            CancelProcess()
            goOTProcessCallback.CmdRequest(enuCommandId.cmdMeasureMode, enuMode.modeGAME, 67)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfoStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfoStack, True)
        End Try
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    End Sub
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    Private Sub mnuModeLab_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles mnuModeLab.Click
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
        Dim sNativeExceptionInfoStack As String = String.Empty
        Try
            CancelProcess()
            goOTProcessCallback.CmdRequest(enuCommandId.cmdMeasureMode, enuMode.modeLAB, 67)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfoStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfoStack, True)
        End Try
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    End Sub
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

End Class
