' Shows a modal dialog that edits a chart plottable's parameters, line styles and symbols live on
' the chart, and puts them back if the edit is abandoned. ShowForm takes a snapshot clone of the
' plottable before showing the dialog. The settings control then edits the real plottable
' directly, and each change event redraws the chart through RecalcPlot. When the dialog closes,
' the Closing handler either keeps the edits or calls ReverseChanges, which copies the snapshot's
' values back. The snapshot is disposed only after the dialog returns, so the Closing logic can
' still read it.
<Microsoft.VisualBasic.ComClass("8F653D23-B160-447A-9C4A-776A6945779A", "F51FAA85-F8D6-45ED-AF9F-F963B080033F")> _
Partial Public Class frmPlottableSettings
    Inherits AlbeTix.frmBase
    Private WithEvents ctlPlottableSettings As OTUtility2008.ctlPlottableSettings

    ''' <summary>
    ''' Chart plot that owns the plottable; it is passed to RecalcChart and asked again for its
    ''' child after a full recalculation.
    ''' </summary>
    Private moPlot As AlbeTix.IOTSystemPlotEx 'IOTSystemPlotEx
    Private moPicture As AlbeTix.IOTPicture
    ''' <summary>
    ''' The live plottable being edited. A full series recalculation can replace it, so it is
    ''' reassigned in RecalcPlot.
    ''' </summary>
    Private moPlottable As AlbeTix.CPlottableBase
    ''' <summary>
    ''' Snapshot taken before editing, used only by ReverseChanges and disposed when ShowForm
    ''' finishes.
    ''' </summary>
    Private moCopy As AlbeTix.CPlottableBase
    ''' <summary>
    ''' Set only by the Cancel button, so closing through it reverts without asking to save.
    ''' </summary>
    Private mbCancel As Boolean
    ''' <summary>
    ''' Set by any change event from the settings control; it decides whether closing without OK
    ''' asks to save.
    ''' </summary>
    Private mbChanges As Boolean
    ''' <summary>
    ''' Sticky flag: once a label or string parameter changes, every later redraw is a full series
    ''' recalculation, because nothing clears it.
    ''' </summary>
    Private mbRecalcAll As Boolean

#Region " Form Localization and Colors "

    Protected Overrides Sub TranslateForm()

        Me.cmdOK.Text = AlbeTix.modLocalize.TL("&OK")
        Me.cmdCancel.Text = AlbeTix.modLocalize.TL("&Cancel")
        Me.cmdDefaultValues.Text = AlbeTix.modLocalize.TL("Restore &Defaults")
        Me.Text = AlbeTix.modLocalize.TL("Settings for ")
        Me.lblctlPlottableSettings.Text = AlbeTix.modLocalize.TL("lblctlPlottableSettings")

    End Sub

#End Region

#Region " Form Input Events "

    Public Function ShowForm(ByVal oPlot As AlbeTix.IOTSystemPlotEx, ByVal oPicture As AlbeTix.IOTPicture) As Boolean

        Const ksFormName As String = "ShowForm"
        Dim sEX As String = String.Empty

        Try

            ' Only CPlottableBase children can be edited here; for anything else the function
            ' returns False and shows nothing.
            If Not TypeOf oPlot.GetChild() Is AlbeTix.CPlottableBase Then Return False

            ctlPlottableSettings.SetControlSize(lblctlPlottableSettings)

            moPlot = oPlot
            moPicture = oPicture
            moPlottable = CType(oPlot.GetChild, AlbeTix.CPlottableBase)
            ' The clone must be taken before the control can change anything, because
            ' ReverseChanges restores from it.
            moCopy = CChartTemplate.ClonePlottable(moPlottable, oPlot.ProgID)
            Me.Text = AlbeTix.modLocalize.TL("Settings for ") & CType(oPlot.GetChild, AlbeTix.CPlottableBase).Name

            Me.ctlPlottableSettings.Initialize(moPlottable)

            ' The buttons are stacked 4 pixels below the control, whose height depends on the
            ' plottable's parameters, and the form is then sized to fit them.
            Me.cmdOK.Top = Me.ctlPlottableSettings.Top + Me.ctlPlottableSettings.Height + 4
            Me.cmdCancel.Top = Me.cmdOK.Top
            Me.cmdDefaultValues.Top = Me.cmdOK.Top
            Me.Height = Me.cmdOK.Top + Me.cmdOK.Height + OTUtility2008.modAppUtils.GetCaptionHeight(Me.FormBorderStyle) + 4
            Me.Left = 5
            ' Centers the form vertically in the working area; for example, a working area at top
            ' 0 with height 1000 and a form 400 high gives Top = 300.
            Me.Top = System.Windows.Forms.SystemInformation.WorkingArea.Top + (System.Windows.Forms.SystemInformation.WorkingArea.Height - Me.Height) \ 2

            ' By the time ShowDialog returns, the Closing handler has already kept or reversed the
            ' edits.
            Dim eResult As System.Windows.Forms.DialogResult = Me.ShowDialog()
            moCopy.Dispose()
            ' Only an OK close returns True. If an exception is filtered and logged, the function
            ' falls through and returns False.
            ShowForm = (eResult = System.Windows.Forms.DialogResult.OK)

        Catch ex As System.Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sEX)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sEX, False)

        End Try

    End Function

    ''' <summary>
    ''' Copies every parameter and line setting from the snapshot back onto the live plottable. Both
    ''' loops use the live object's counts, so the snapshot is expected to have the same number of
    ''' parameters and lines.
    ''' </summary>
    Private Sub ReverseChanges()

        For l As Integer = 0 To moPlottable.NumParameters - 1
            ' Restoring a label parameter needs a full recalculation, so this forces mbRecalcAll
            ' before the redraw below.
            If moPlottable.ParameterType(l) = AlbeTix.enuParamType.OTParamType_Label Then mbRecalcAll = True
            If moPlottable.ParameterType(l) = AlbeTix.enuParamType.OTParamType_String Then
                moPlottable.ParameterValueString(l) = moCopy.ParameterValueString(l)
            Else
                moPlottable.ParameterValue(l) = moCopy.ParameterValue(l)
            End If
        Next

        For l As Integer = 0 To moPlottable.NumLines - 1
            moPlottable.LineColor(l) = moCopy.LineColor(l)
            moPlottable.LineStyle(l) = moCopy.LineStyle(l)
            moPlottable.LineWidth(l) = moCopy.LineWidth(l)
        Next

        RecalcPlot(mbRecalcAll)

    End Sub

    ''' <summary>
    ''' A full recalculation rebuilds the series and can give the plot a new child object. The form
    ''' and the control are therefore pointed at it again; otherwise they would keep editing an
    ''' object the chart no longer uses. The lighter path only refreshes display settings.
    ''' </summary>
    Private Sub RecalcPlot(ByVal bRecalcAll As Boolean)

        'Recalculate
        If bRecalcAll Then
            moPicture.RecalcChart(AlbeTix.enuRecalcChart.OTRecalcSeries, moPlot)
            moPlottable = CType(moPlot.GetChild, AlbeTix.CPlottableBase)
            ctlPlottableSettings.Plottable = moPlottable
        Else
            moPicture.RecalcChart(AlbeTix.enuRecalcChart.OTRecalcDisplaySettings, moPlot)
        End If

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click

        Const ksFormName As String = "cmdCancel_Click"
        Dim sEX As String = String.Empty

        Try

            mbCancel = True
            ' Closing goes through the Closing handler, where mbCancel skips the save prompt and
            ' leads straight to ReverseChanges.
            Me.Close()

        Catch ex As System.Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sEX)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sEX, True)

        End Try

    End Sub

    Private Sub cmdDefaultValues_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDefaultValues.Click

        Const ksFormName As String = "cmdDefaultValues_Click"
        Dim sEX As String = String.Empty

        Try

            ctlPlottableSettings.RestoreDefaultValues(Nothing)
            ' Redraws with the current sticky flag; this handler does not itself set mbChanges.
            RecalcPlot(mbRecalcAll)

        Catch ex As System.Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sEX)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sEX, True)

        End Try

    End Sub

    Private Sub frmPlottableSettings_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        Const ksFormName As String = "frmPlottableSettings_Closing"
        Dim sEX As String = String.Empty

        Try

            ' An OK close keeps the live edits as they are, unless the control reports errors; in
            ' that case the close is cancelled and the form stays open.
            If Me.DialogResult = System.Windows.Forms.DialogResult.OK Then
                If ctlPlottableSettings.HasErrors Then
                    MsgBox(AlbeTix.modLocalize.TL("Current settings cannot be saved. Please fix the errors first."), MsgBoxStyle.Exclamation, "Invalid Settings for " & moPlottable.Name)
                    e.Cancel = True
                    Exit Sub
                End If
            Else
                ' Any other close (Cancel button or the window's close box) asks to save only if
                ' something changed and the Cancel button was not used.
                If (mbChanges And Not mbCancel) Then
                    mbCancel = False
                    Select Case MsgBox("Do you want to save the changes?", MsgBoxStyle.YesNoCancel, "Save Changes?")
                        Case MsgBoxResult.Yes
                            ' Answering Yes keeps the live edits without reverting, but ShowForm
                            ' still returns False because the dialog result is not OK.
                            If ctlPlottableSettings.HasErrors Then
                                MsgBox(AlbeTix.modLocalize.TL("Current settings cannot be saved. Please fix the errors first."), MsgBoxStyle.Exclamation, "Invalid Settings for " & moPlottable.Name)
                                e.Cancel = True
                            End If
                            Exit Sub
                        Case MsgBoxResult.Cancel
                            ' Answering Cancel keeps the dialog open with the edits still applied.
                            e.Cancel = True
                            Exit Sub
                    End Select
                End If
                ' Reached after a No answer, after the Cancel button, or when nothing changed; in
                ' every case the snapshot's values are restored.
                Call ReverseChanges()
            End If

        Catch ex As System.Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sEX)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sEX, True)

        End Try

    End Sub
#End Region

#Region "ctlPlottableSettings Events"

    Private Sub ctlPlottableSettings_ParamChanged(ByVal nParam As Integer) Handles ctlPlottableSettings.ParamChanged

        Const ksFormName As String = "ctlPlottableSettings_ParamChanged"
        Dim sEX As String = String.Empty

        Try

            ' A negative index skips the type check, but the chart is still redrawn and the change
            ' is still recorded.
            If nParam >= 0 Then
                ' Label and string parameter changes switch all later redraws to a full series
                ' recalculation.
                mbRecalcAll = mbRecalcAll Or moPlottable.ParameterType(nParam) = AlbeTix.enuParamType.OTParamType_Label Or moPlottable.ParameterType(nParam) = AlbeTix.enuParamType.OTParamType_String
            End If
            RecalcPlot(mbRecalcAll)
            mbChanges = True

        Catch ex As System.Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sEX)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sEX, True)

        End Try

    End Sub

    Private Sub ctlPlottableSettings_SymbolChanged() Handles ctlPlottableSettings.SymbolChanged

        Const ksFormName As String = "ctlPlottableSettings_SymbolChanged"
        Dim sEX As String = String.Empty

        Try

            ' Uses whichever recalculation level the flag already holds; symbol changes never
            ' raise it.
            RecalcPlot(mbRecalcAll)
            mbChanges = True

        Catch ex As System.Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sEX)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sEX, True)

        End Try

    End Sub

    Private Sub ctlPlottableSettings_DisplaySettingsChanged() Handles ctlPlottableSettings.DisplaySettingsChanged

        Const ksFormName As String = "ctlPlottableSettings_DisplaySettingsChanged"
        Dim sEX As String = String.Empty

        Try

            RecalcPlot(mbRecalcAll)
            mbChanges = True

        Catch ex As System.Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sEX)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sEX, True)

        End Try

    End Sub

#End Region

End Class
