''' <summary>
''' Hosts a plottable settings control in a dialog and relays its changes to the owner. Initialize
''' hands the plottable and both edit flags to ctlPlottableSettings1, stacks the Close button under
''' it, sizes the form to fit and picks a translated caption from PlotType. Symbol, parameter and
''' display changes from the control all reach listeners as the one argument-free SettingsChanged
''' event.
''' </summary>
Public Class frmPlottable

#Region "Class Events"

    Public Event SettingsChanged()

#End Region

#Region "Class Methods"

    Public Sub Initialize(ByVal oPlottable As AlbeTix.CPlottableBase, ByVal bEditParameters As Boolean, ByVal bEditLineStyles As Boolean)

        Const sPROCEDURE_NAME As String = "Initialize"
        Dim sNativeStackTrace As String = String.Empty
        
        Try
            ' Both calls on the control run before the button is placed, because the placement
            ' below reads the control's Top and Height.
            Call ctlPlottableSettings1.SetControlSize(lblctlPlottableSettings1)

            Call ctlPlottableSettings1.Initialize(oPlottable, bEditParameters, bEditLineStyles)

            ' Stacks the button 4 pixels under the control and makes the form end 4 pixels under
            ' the button; for example, a control at Top 8 with Height 200 puts the button at 212,
            ' and a 23-pixel button then gives a form Height of 239 plus the caption height
            ' GetCaptionHeight returns for this border style.
            cmdClose.Top = ctlPlottableSettings1.Top + ctlPlottableSettings1.Height + 4
            Me.Height = cmdClose.Top + cmdClose.Height + modAppUtils.GetCaptionHeight(Me.FormBorderStyle) + 4

            ' Plot types not listed here fall to the generic caption, and each caption text passes
            ' through TL before it is shown.
            Select Case oPlottable.PlotType
                Case AlbeTix.enuPlotType.IndicatorOpenPosType
                    Me.Text = AlbeTix.modLocalize.TL("Edit Indicator Properties")
                Case AlbeTix.enuPlotType.StopPlotType
                    Me.Text = AlbeTix.modLocalize.TL("Edit Stop Properties")
                Case AlbeTix.enuPlotType.SystemPlotType
                    Me.Text = AlbeTix.modLocalize.TL("Edit System Properties")
                Case AlbeTix.enuPlotType.PatternPlotType
                    Me.Text = AlbeTix.modLocalize.TL("Edit Pattern Properties")
                Case AlbeTix.enuPlotType.MeasurePlotType
                    Me.Text = AlbeTix.modLocalize.TL("Edit Measurement Properties")
                Case Else
                    Me.Text = AlbeTix.modLocalize.TL("Edit Plot Properties")
            End Select

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStackTrace)
            
            ' Runs only when FilterNativeException returns True for the exception; otherwise the
            ' exception is not caught here and goes on to the caller. The logged stack is the
            ' managed trace followed by whatever sNativeStackTrace holds once the filter has run.
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
        
        End Try

    End Sub

    Protected Overrides Sub TranslateForm()

        ' Override of the base form's translation hook; the ampersand makes C the Alt-key mnemonic
        ' for the button.
        Me.cmdClose.Text = AlbeTix.modLocalize.TL("&Close")
        Me.ToolTip1.SetToolTip(Me.cmdClose, "Close the form")

    End Sub

#End Region

#Region "Class Events"

    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click

        Const sPROCEDURE_NAME As String = "cmdClose_Click"
        Dim sNativeStackTrace As String = String.Empty
        
        Try
            Me.Close()

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStackTrace)
            
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, True)
        
        End Try

    End Sub

    Private Sub ctlPlottableSettings1_SymbolChanged() Handles ctlPlottableSettings1.SymbolChanged
        
        Const sPROCEDURE_NAME As String = "ctlPlottableSettings1_SymbolChanged"
        Dim sNativeStackTrace As String = String.Empty
        
        Try
            RaiseEvent SettingsChanged()
        
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStackTrace)
            
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, True)
        
        End Try

    End Sub

    ''' <summary>
    ''' nParam is dropped, so SettingsChanged cannot tell which parameter changed.
    ''' </summary>
    Private Sub ctlPlottableSettings1_ParamChanged(ByVal nParam As Integer) Handles ctlPlottableSettings1.ParamChanged
        
        Const sPROCEDURE_NAME As String = "ctlPlottableSettings1_ParamChanged"
        Dim sNativeStackTrace As String = String.Empty
        
        Try
            RaiseEvent SettingsChanged()
        
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStackTrace)
            
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, True)
        
        End Try

    End Sub

    Private Sub ctlPlottableSettings1_DisplaySettingsChanged() Handles ctlPlottableSettings1.DisplaySettingsChanged
        
        Const sPROCEDURE_NAME As String = "ctlPlottableSettings1_DisplaySettingsChanged"
        Dim sNativeStackTrace As String = String.Empty
        
        Try
            RaiseEvent SettingsChanged()
        
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStackTrace)
            
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, True)
        
        End Try

    End Sub

#End Region

End Class
