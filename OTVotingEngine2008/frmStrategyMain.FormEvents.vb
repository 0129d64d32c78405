' Event handlers for the strategy flowchart editor form. InitializeNSComponents and TranslateForm
' set captions, colours and fonts; Load reads the drag cursor and sets the starting zoom state;
' clicks clear the selected block; and the buttons drive closing, saving, zooming and reports. The
' handlers share form state: msBlockID holds the selected block, mbEditMode gates saving and the
' context menu, and mnZoomInCount and mnZoomOutCount bound the zoom steps. cmdOK and cmdSaveAs
' only set DialogResult and call Close, so the actual save happens later in
' frmStrategyMain_Closing. Each handler passes failures through FilterNativeException and then to
' LogError.
Imports System.Windows.Forms
Imports AlbeTix
Imports VB = Microsoft.VisualBasic

Partial Friend Class frmStrategyMain
    Inherits AlbeTix.frmBase

    ''' <summary>
    ''' Pairs each flowchart block with its label through SetControlSize, then gives every block a
    ''' translated caption, a white background and a bold font.
    ''' </summary>
    Protected Overloads Overrides Sub InitializeNSComponents()
        ctlBlockSystemTesting.SetControlSize(lblctlBlockSystemTesting)
        ctlBlockARM2R2.SetControlSize(lblctlBlockARM2R2)
        ctlBlockARM2R3.SetControlSize(lblctlBlockARM2R3)
        ctlBlockConfirmation.SetControlSize(lblctlBlockConfirmation)
        ctlBlockVoting.SetControlSize(lblctlBlockVoting)

        ctlBlockFilters.SetControlSize(lblctlBlockFilters)
        ctlBlockGASignals.SetControlSize(lblctlBlockGASignals)
        ctlBlockPerformance.SetControlSize(lblctlBlockPerformance)
        ctlBlockOrders.SetControlSize(lblctlBlockOrders)
        ctlBlockScoring.SetControlSize(lblctlBlockScoring)
        ctlBlockTradePlans.SetControlSize(lblctlBlockTradePlans)
        ctlBlockNSP31.SetControlSize(lblctlBlockNSP31)
        ctlBlockNSP33.SetControlSize(lblctlBlockNSP33)


        ctlBlockSystemTesting.Text = AlbeTix.modLocalize.TL("Systems")
        ctlBlockARM2R2.Text = AlbeTix.modLocalize.TL("ARM2 R2")
        ctlBlockARM2R3.Text = AlbeTix.modLocalize.TL("ARM2 R3")
        ctlBlockConfirmation.Text = AlbeTix.modLocalize.TL("Confirm")
        ctlBlockVoting.Text = AlbeTix.modLocalize.TL("Vote")

        ctlBlockFilters.Text = AlbeTix.modLocalize.TL("Filter")
        ctlBlockGASignals.Text = AlbeTix.modLocalize.TL("GA Signals")
        ctlBlockPerformance.Text = AlbeTix.modLocalize.TL("Performance")
        ctlBlockOrders.Text = AlbeTix.modLocalize.TL("Orders")
        ctlBlockScoring.Text = AlbeTix.modLocalize.TL("NN Score")
        ctlBlockTradePlans.Text = AlbeTix.modLocalize.TL("Trade Plans")
        ctlBlockNSP31.Text = AlbeTix.modLocalize.TL("NSP-31")
        ctlBlockNSP33.Text = AlbeTix.modLocalize.TL("NSP-33")

        ctlBlockSystemTesting.BackColor = System.Drawing.Color.White
        ctlBlockARM2R2.BackColor = System.Drawing.Color.White
        ctlBlockARM2R3.BackColor = System.Drawing.Color.White
        ctlBlockConfirmation.BackColor = System.Drawing.Color.White
        ctlBlockVoting.BackColor = System.Drawing.Color.White
        ctlBlockFilters.BackColor = System.Drawing.Color.White
        ctlBlockGASignals.BackColor = System.Drawing.Color.White
        ctlBlockPerformance.BackColor = System.Drawing.Color.White
        ctlBlockOrders.BackColor = System.Drawing.Color.White
        ctlBlockScoring.BackColor = System.Drawing.Color.White
        ctlBlockTradePlans.BackColor = System.Drawing.Color.White
        ctlBlockNSP31.BackColor = System.Drawing.Color.White
        ctlBlockNSP33.BackColor = System.Drawing.Color.White

        ' One bold Font is built from the System Testing block's current font and shared by all
        ' thirteen blocks. Adding a block means adding it here too, or it keeps its designer font.
        Dim loNewFont As Font = New Font(ctlBlockSystemTesting.Font, ctlBlockSystemTesting.Font.Style Or FontStyle.Bold)
        ctlBlockSystemTesting.Font = loNewFont
        ctlBlockARM2R2.Font = loNewFont
        ctlBlockARM2R3.Font = loNewFont
        ctlBlockConfirmation.Font = loNewFont
        ctlBlockVoting.Font = loNewFont
        ctlBlockFilters.Font = loNewFont
        ctlBlockGASignals.Font = loNewFont
        ctlBlockPerformance.Font = loNewFont
        ctlBlockOrders.Font = loNewFont
        ctlBlockScoring.Font = loNewFont
        ctlBlockTradePlans.Font = loNewFont
        ctlBlockNSP31.Font = loNewFont
        ctlBlockNSP33.Font = loNewFont

    End Sub

    ''' <summary>
    ''' When mdelAddParam is set the OK button reads "Close" instead of "OK". In both cases the
    ''' click leads to the same Close path.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        If mdelAddParam Is Nothing Then
            cmdOK.Text = AlbeTix.modLocalize.TL("&OK")
        Else
            cmdOK.Text = AlbeTix.modLocalize.TL("&Close")
        End If
        cmdSaveAs.Text = AlbeTix.modLocalize.TL("&Save As")
        cmdCancel.Text = AlbeTix.modLocalize.TL("&Cancel")
        cmdReports.Text = AlbeTix.modLocalize.TL("&Reports")
        cmdZoomIn.Text = AlbeTix.modLocalize.TL("Zoom I&n")
        cmdZoomOut.Text = AlbeTix.modLocalize.TL("Zoom Ou&t")

        ToolTip1.SetToolTip(cmdOK, AlbeTix.modLocalize.TL("Accept the changes."))
        ToolTip1.SetToolTip(cmdSaveAs, AlbeTix.modLocalize.TL("Save the strategy under a new name."))
        ToolTip1.SetToolTip(cmdCancel, AlbeTix.modLocalize.TL("Cancel any changes made."))
        ToolTip1.SetToolTip(cmdZoomIn, AlbeTix.modLocalize.TL("Zoom-in on the blocks."))
        ToolTip1.SetToolTip(cmdZoomOut, AlbeTix.modLocalize.TL("Zoom-out on the blocks."))
        ToolTip1.SetToolTip(cmdReports, AlbeTix.modLocalize.TL("Performance report for current strategy."))
        ToolTip1.SetToolTip(optTimeframeAll, AlbeTix.modLocalize.TL("Enable this strategy for all timeframes."))
        ToolTip1.SetToolTip(optTimeFrameCustom, AlbeTix.modLocalize.TL("Enable this strategy for specified timeframes only."))


    End Sub

    ''' <summary>
    ''' sNativeStack is filled by the exception filter, which runs before the stack unwinds, and is
    ''' then added to the logged trace. Only exceptions the filter accepts are caught here; any
    ''' others propagate.
    ''' </summary>
    Private Sub frmStrategyMain_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim sNativeStack As String = String.Empty

        Try

            Dim loAsm As System.Reflection.Assembly
            Dim loStream As System.IO.Stream

            ' The resource object is created only to reach its assembly, which holds the embedded
            ' drag cursor under DRAG_CURSOR_PATH.
            Dim loResource As New OTVotingEngineResource2008.VotingEngineResource

            loAsm = loResource.GetType.Assembly
            loStream = loAsm.GetManifestResourceStream(DRAG_CURSOR_PATH)
            ' The cursor is built from the stream before the stream is closed. Closing it first
            ' would leave the constructor nothing to read.
            moDragCursor = New Cursor(loStream)
            loStream.Close()

            ' The view starts at the largest zoom step. The in-count is 5 and Zoom In is disabled,
            ' so only Zoom Out is possible until the user has zoomed out at least once.
            cmdZoomIn.Enabled = False
            mnZoomInCount = 5


        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)

        End Try

    End Sub

    ''' <summary>
    ''' A click on empty form space deselects the current block.
    ''' </summary>
    Private Sub frmStrategyMain_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Click
        Dim sNativeStack As String = String.Empty

        Try
            ' The panel is repainted only when a block was actually selected, which avoids
            ' needless redraws on repeated clicks.
            If Len(msBlockID) > 0 Then
                msBlockID = ""
                pnlFlowChart.Invalidate()
            End If


        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)

        End Try

    End Sub

    ''' <summary>
    ''' Same deselect logic as the form click, for clicks on the flowchart panel background.
    ''' </summary>
    Private Sub pnlFlowChart_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles pnlFlowChart.Click
        Dim sNativeStack As String = String.Empty

        Try

            If Len(msBlockID) > 0 Then
                msBlockID = ""
                pnlFlowChart.Invalidate()
            End If


        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)

        End Try

    End Sub

    ''' <summary>
    ''' Same deselect logic again, for clicks on the frame around the blocks.
    ''' </summary>
    Private Sub fraBlocks_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles fraBlocks.Click
        Dim sNativeStack As String = String.Empty

        Try
            If Len(msBlockID) > 0 Then
                msBlockID = ""
                pnlFlowChart.Invalidate()
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)

        End Try

    End Sub

    ''' <summary>
    ''' Decides whether closing saves, discards or is cancelled, based on DialogResult. That value
    ''' is set by cmdOK, cmdCancel and cmdSaveAs before they call Close.
    ''' </summary>
    Private Sub frmStrategyMain_Closing(ByVal eventSender As System.Object, ByVal eventArgs As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Dim sNativeStack As String = String.Empty

        Try

            Dim bCheck As Boolean = True
            Dim bChange As Boolean
            Dim bSave As Boolean

            ' Outside edit mode nothing can have changed, so the form closes without any prompt or
            ' save.
            If Not mbEditMode Then
                Exit Sub
            End If

            ' A Cancel result, for example from cmdCancel, still checks for unsaved edits before
            ' discarding them.
            If Me.DialogResult = Windows.Forms.DialogResult.Cancel Then

                ' Any strategy flagged Dirty counts as a change. bCheck is always True, so the Or
                ' simply latches bChange to True.
                For Each loStrategy As CStrategyBlockBase In moTree.GetStrategies().Values

                    If loStrategy.Dirty Then
                        bChange = bChange Or bCheck
                    End If

                Next loStrategy

                ' A True result from comparing the current tree with the original copy also counts
                ' as a change, covering structural edits that set no Dirty flag.
                If moTree.CompareTo(moTreeOriginal) Then
                    bChange = bChange Or bCheck
                End If

                If bChange Then
                    ' Cancel aborts the close and keeps the form open. Yes requests a save. No
                    ' falls through, so the form closes with Cancel and discards the edits.
                    Select Case (MsgBox(TL("Would you like to save the changes?"), MsgBoxStyle.YesNoCancel + MsgBoxStyle.Question, TL("Save Strategy Changes")))
                        Case MsgBoxResult.Cancel
                            eventArgs.Cancel = True
                            Exit Sub
                        Case MsgBoxResult.Yes
                            bSave = True
                    End Select
                End If
            ElseIf Me.DialogResult = Windows.Forms.DialogResult.OK Then
                bSave = True
            End If

            If bSave Then
                ' The result of SaveChanges decides the final outcome. Cancel keeps the form open,
                ' Yes reports OK to the caller, and anything else reports Cancel.
                Select Case (SaveChanges())
                    Case MsgBoxResult.Cancel
                        eventArgs.Cancel = True
                    Case MsgBoxResult.Yes
                        Me.DialogResult = Windows.Forms.DialogResult.OK
                    Case Else
                        Me.DialogResult = Windows.Forms.DialogResult.Cancel
                End Select
            End If


        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)

        End Try

    End Sub

    ''' <summary>
    ''' Cleanup runs through Terminate only after the close has gone ahead, that is, when Closing
    ''' did not cancel it.
    ''' </summary>
    Private Sub frmStrategyMain_Closed(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Closed
        Dim sNativeStack As String = String.Empty

        Try

            Terminate()


        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)

        End Try

    End Sub

    ''' <summary>
    ''' Sets OK and closes. Saving happens in frmStrategyMain_Closing, which can still cancel the
    ''' close if SaveChanges returns Cancel.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        Dim sNativeStack As String = String.Empty

        Try
            Me.DialogResult = Windows.Forms.DialogResult.OK

            Me.Close()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)

        End Try

    End Sub

    ''' <summary>
    ''' Sets Cancel and closes. frmStrategyMain_Closing will still offer to save if anything changed
    ''' in edit mode.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Dim sNativeStack As String = String.Empty

        Try
            Me.DialogResult = Windows.Forms.DialogResult.Cancel

            Me.Close()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)

        End Try

    End Sub

    ''' <summary>
    ''' Save As validates the strategy, asks for a new name and location, and then closes with OK.
    ''' The write itself happens in Closing, under the new path and name.
    ''' </summary>
    Private Sub cmdSaveAs_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSaveAs.Click
        Dim sNativeStack As String = String.Empty

        Try

            Dim sValidate As String
            Dim eResponse As MsgBoxResult
            Dim sNewPath As String
            Dim sNewName As String

            ' A non-empty validation message means the strategy has problems. The user may save
            ' anyway with Yes; No or Cancel aborts with nothing changed.
            sValidate = ValidateStrategy()
            If Len(sValidate) > 0 Then
                eResponse = MsgBox(sValidate & vbNewLine & vbNewLine & TL("Would you like to save anyway?"), MsgBoxStyle.YesNoCancel + MsgBoxStyle.Question, TL("Invalid Strategy"))
                If eResponse <> MsgBoxResult.Yes Then
                    Exit Sub
                End If
            End If

            ' GetNewPath returns the chosen path and name through its last two arguments. A False
            ' result, such as a cancelled prompt, leaves the current path and name as they were.
            If CStrategyManager.GetNewPath(msStrategyName, ALLSTRATEGIES, sNewPath, sNewName) Then
                msStrategyPath = sNewPath
                msStrategyName = sNewName
                ' The timeframes are stored before closing, so the OK path in Closing saves them
                ' together with the new name.
                SaveTimeframes()
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
            End If


        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)

        End Try

    End Sub

    ''' <summary>
    ''' Only the All option's event is handled, but in a radio pair it fires whenever the selection
    ''' switches either way. The Custom state is therefore read here to decide what to show.
    ''' </summary>
    Private Sub optTimeframeAll_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optTimeframeAll.CheckedChanged
        Dim sNativeStack As String = String.Empty

        Try

            tdbTimeframes.Enabled = optTimeFrameCustom.Checked
            ' In Custom mode the grid is bound to mdtTimeFrames and its header colour is reset. In
            ' All mode it is unbound and its headers are greyed, so no per-timeframe choices
            ' appear.
            If optTimeFrameCustom.Checked Then
                tdbTimeframes.SetDataBinding(mdtTimeFrames, "", True)
                tdbTimeframes.Splits(0).HeadingStyle.ResetForeColor()
            Else
                tdbTimeframes.SetDataBinding(Nothing, "", True)
                tdbTimeframes.Splits(0).HeadingStyle.ForeColor = SystemColors.GrayText
            End If


        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)

        End Try

    End Sub

    '******************************************************************************
    '* Description:
    '*     - Increase the strategy zoom
    '*     - This routine is still very experimental
    '*     - min. and max have been applied
    '******************************************************************************
    Private Sub cmdZoomIn_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdZoomIn.Click
        ' mnZoomInCount and mnZoomOutCount move in opposite directions, and each is capped at 5.
        ' Starting from Load's state (in 5, out 0), their sum stays 5, and each font table mirrors
        ' the other.
        Dim sNativeStack As String = String.Empty

        Try

            mnZoomInCount = mnZoomInCount + 1
            If mnZoomOutCount > 0 Then mnZoomOutCount = mnZoomOutCount - 1
            ' Each allowed step scales every drawing size by 1.1. For example, a block 100 wide
            ' becomes 110 after one step.
            If mnZoomInCount <= 5 Then

                mnCurrentBlockHeight = mnCurrentBlockHeight * 1.1F
                mnCurrentBlockWidth = mnCurrentBlockWidth * 1.1F
                mnSpacingX = mnSpacingX * 1.1F
                mnSpacingY = mnSpacingY * 1.1F
                mnVerticalLineOffSet = mnVerticalLineOffSet * 1.1F
                mnLineSpacingX = mnLineSpacingX * 1.1F
                mnLineSpacingY = mnLineSpacingY * 1.1F
                mnArrowSize = mnArrowSize * 1.1F
                ' The font size follows the step number. One zoom-out followed by one zoom-in goes
                ' from in 4 (font 7) back to in 5 (font 7.5).
                Select Case mnZoomInCount
                    Case 1
                        mfFontSize = 5.5
                    Case 2
                        mfFontSize = 6
                    Case 3
                        mfFontSize = 6.5
                    Case 4
                        mfFontSize = 7
                    Case 5
                        mfFontSize = 7.5
                End Select

                ' The selection is cleared before the layout is rebuilt at the new scale, so no
                ' stale block ID survives the redraw.
                msBlockID = ""
                ReInitialize("")
                cmdZoomOut.Enabled = True

            End If

            ' At the top step the count is pinned to 5 and Zoom In is disabled. This is the state
            ' Load starts in.
            If mnZoomInCount >= 5 Then
                mnZoomInCount = 5
                cmdZoomIn.Enabled = False
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)

        End Try

    End Sub

    '******************************************************************************
    '* Description:
    '*     - Decrease the strategy Zoom
    '*     - This routine is still very experimental
    '*     - min. and max have been applied
    '******************************************************************************
    Private Sub cmdZoomOut_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdZoomOut.Click
        Dim sNativeStack As String = String.Empty

        Try

            ' This mirrors cmdZoomIn. The factor 0.9090909 is roughly 1/1.1, so one zoom-out and
            ' one zoom-in restore the sizes: 100 * 0.9090909 * 1.1 ≈ 100.
            mnZoomOutCount = mnZoomOutCount + 1
            If mnZoomInCount > 0 Then mnZoomInCount = mnZoomInCount - 1

            If mnZoomOutCount <= 5 Then

                mnCurrentBlockHeight = mnCurrentBlockHeight * 0.9090909F
                mnCurrentBlockWidth = mnCurrentBlockWidth * 0.9090909F
                mnSpacingX = mnSpacingX * 0.9090909F
                mnSpacingY = mnSpacingY * 0.9090909F
                mnVerticalLineOffSet = mnVerticalLineOffSet * 0.9090909F
                mnLineSpacingX = mnLineSpacingX * 0.9090909F
                mnLineSpacingY = mnLineSpacingY * 0.9090909F
                mnArrowSize = mnArrowSize * 0.9090909F
                ' Out step k uses the same font as in step 5 - k. Out 1 gives 7, matching in 4,
                ' and five steps out reach the smallest size, 5.
                Select Case mnZoomOutCount
                    Case 1
                        mfFontSize = 7
                    Case 2
                        mfFontSize = 6.5
                    Case 3
                        mfFontSize = 6
                    Case 4
                        mfFontSize = 5.5
                    Case 5
                        mfFontSize = 5
                End Select

                msBlockID = ""
                ReInitialize("")
                cmdZoomIn.Enabled = True

            End If
            ' After five steps out, Zoom Out is disabled. Zoom In was re-enabled above, so the
            ' user can always reverse.
            If mnZoomOutCount >= 5 Then
                mnZoomOutCount = 5
                cmdZoomOut.Enabled = False
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)

        End Try

    End Sub

    ''' <summary>
    ''' Opens the report setup dialog for this strategy alone, with every timeframe in
    ''' mcolAllTimeFrames.
    ''' </summary>
    Private Sub cmdReports_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdReports.Click
        Dim sNativeStack As String = String.Empty

        Try

            Dim lofrmReportSetup As OTReportingEngine2008.frmReportSetup
            Dim alsUniqueAssets() As String
            Dim astrType() As AlbeTix.enuPeriodicity
            Dim asngTimeFrames() As Short
            Dim i As Integer
            Dim oPeriod As OTUtility2008.CPeriod
            Dim oSettings As AlbeTix.TypeAnalyzeSettings

            lofrmReportSetup = New OTReportingEngine2008.frmReportSetup

            ' The two timeframe arrays are sized to the collection count and filled in parallel.
            ' Entry i of each comes from the same period, so the order must match. With an empty
            ' collection, ReDim to -1 yields zero-length arrays.
            ReDim astrType(mcolAllTimeFrames.Count - 1)
            ReDim asngTimeFrames(mcolAllTimeFrames.Count - 1)
            ' The single "asset" passed to the report is the strategy name.
            ReDim alsUniqueAssets(0)
            alsUniqueAssets(0) = msStrategyName
            For Each oPeriod In mcolAllTimeFrames.Values
                astrType(i) = oPeriod.Periodicity
                asngTimeFrames(i) = oPeriod.Compression
                i = i + 1
            Next oPeriod

            lofrmReportSetup.Initialize(msProfilePath, msProfileName, alsUniqueAssets, astrType, asngTimeFrames, oSettings)

            lofrmReportSetup.ShowDialog()
            ' A form shown with ShowDialog is not disposed when it closes, so it is disposed
            ' explicitly here.
            lofrmReportSetup.Dispose()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)

        End Try

    End Sub

    ''' <summary>
    ''' The flowchart context menu appears only on a right-click, only in edit mode, and only when
    ''' the current user is authorised to edit the flowchart.
    ''' </summary>
    Private Sub pnlFlowChart_MouseUp(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles pnlFlowChart.MouseUp
        Dim sNativeStack As String = String.Empty

        Try

            If eventArgs.Button = Windows.Forms.MouseButtons.Right AndAlso mbEditMode AndAlso _
                goSecurity.AuthorizedEditFlowchart Then
                ' eventArgs.Location is relative to pnlFlowChart, so the menu is shown at the
                ' click point within the panel.
                ContextMenuSDK.Show(Me.pnlFlowChart, eventArgs.Location)
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)

        End Try

    End Sub

End Class
