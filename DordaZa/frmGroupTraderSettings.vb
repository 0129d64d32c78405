' A settings dialog that shows a group trader settings structure in its controls and writes the
' edited values back. Initialize fills the sort-field list from parallel field and caption arrays,
' restores the saved window position from an INI file and copies each setting into a text box,
' check box or option button. GetSettings reads the controls back into a ByRef structure, leaving
' zero for numbers it cannot parse. The three numeric text boxes share one key filter, and
' frmGroupTraderSettings_Closing saves the window position to the same INI file. Every method
' except the key filter logs errors through a filtered catch instead of rethrowing.
Option Strict On
Option Explicit On

Imports OTUtility2008.modAppUtils
Imports OTUtility2008
Imports AlbeTix
Public Class frmGroupTraderSettings

        ''' <summary>
        ''' Only indexes 0 to nNumFields-1 of asField and asCaption are read, so both must hold at
        ''' least nNumFields entries. The field name becomes each list item's stored value and the
        ''' caption its shown text.
        ''' </summary>
        Public Sub Initialize(ByVal asField() As String, ByVal asCaption() As String, ByVal nNumFields As Integer, ByVal tSettings As TypeGroupTraderSettings)
            Dim sCallStack As String = String.Empty

            Try

                Dim i As Integer
                Dim oIni As OTUtility2008.CIni

                oIni = New OTUtility2008.CIni(modAppUtils.AppPath() & "\OT.otd", "INI")
                Me.Location = New System.Drawing.Point(200, 100)
                oIni.RestoreFormPosition(Me, Me.Name, Me.Location, Me.Size)
                oIni.Dispose()

                cmbSortField.Items.Clear()
                For i = 0 To nNumFields - 1
                    cmbSortField.Items.Add(New ListItem(asField(i), asCaption(i)))
                    ' The match ignores case. If several fields match, the last one stays
                    ' selected.
                    If (String.Compare(asField(i), tSettings.sSortField, True) = 0) Then
                        Me.cmbSortField.SelectedIndex = i
                    End If
                Next

            ' If no field matched, the first item is chosen. With nNumFields zero the list is
            ' empty, so setting index 0 throws and control goes to the catch block.
            If (Me.cmbSortField.SelectedIndex < 0) Then Me.cmbSortField.SelectedIndex = 0

            Me.txtTopCharts.Text = tSettings.nTopCharts.ToString
            Me.txtLoopback.Text = tSettings.nLoopBack.ToString
            ' The setting is held as a fraction and shown as a percent, so 0.25 appears as 25.
            Me.txtPercent.Text = (tSettings.fPercentage * 100).ToString
            ' The check box means the opposite of bAnalyzeAll, so it is checked when bAnalyzeAll
            ' is False.
            Me.chkAnalyzeTopMembers.Checked = Not (tSettings.bAnalyzeAll)

            Select Case tSettings.nVotingMethod
                Case enuGroupVotingMethod.MAJORITY
                    Me.optMajority.Checked = True
                Case enuGroupVotingMethod.ALL
                    Me.optAll.Checked = True
                Case enuGroupVotingMethod.PERCENT
                    Me.optPercent.Checked = True
                ' Any voting method outside the three known values is shown as majority.
                Case Else
                    Me.optMajority.Checked = True
            End Select

            Me.chkPlotGroupChart.Checked = tSettings.bPlotGroupChart
            Me.chkFastPlotting.Checked = tSettings.bFastPlotting
            Me.chkRunStrategiesOnGroupSymbols.Checked = tSettings.bRunStrategiesOnGroupSymbols

           Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sCallStack)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
        End Try
    End Sub

    Public Sub GetSettings(ByRef tSettings As AlbeTix.TypeGroupTraderSettings)

        Dim sCallStack As String = String.Empty

        Try

            ' oData holds the field name stored in Initialize, not the caption shown.
            tSettings.sSortField = CStr(CType(Me.cmbSortField.Items.Item(cmbSortField.SelectedIndex), ListItem).oData)
            ' The numbers are reset first, so text that fails IsNumeric leaves zero in the
            ' structure.
            tSettings.nTopCharts = 0
            tSettings.nLoopBack = 0
            tSettings.fPercentage = 0

            If IsNumeric(txtTopCharts.Text) Then tSettings.nTopCharts = Integer.Parse(txtTopCharts.Text)
            If IsNumeric(txtLoopback.Text) Then tSettings.nLoopBack = Integer.Parse(txtLoopback.Text)
            ' Divides by 100 to turn the percent back into a fraction, so 40 becomes 0.4. An entry
            ' of 150 gives 1.5, which the next line clamps to 1.
            If IsNumeric(txtPercent.Text) Then tSettings.fPercentage = Single.Parse(txtPercent.Text) / 100

            If tSettings.fPercentage > 1 Then tSettings.fPercentage = 1
            tSettings.bAnalyzeAll = Not (chkAnalyzeTopMembers.Checked)

            ' The buttons are tested in this order, and if none is checked the method falls back
            ' to majority.
            If optMajority.Checked Then
                tSettings.nVotingMethod = AlbeTix.enuGroupVotingMethod.MAJORITY
            ElseIf optAll.Checked Then
                tSettings.nVotingMethod = AlbeTix.enuGroupVotingMethod.ALL
            ElseIf optPercent.Checked Then
                tSettings.nVotingMethod = AlbeTix.enuGroupVotingMethod.PERCENT
            Else
                tSettings.nVotingMethod = AlbeTix.enuGroupVotingMethod.MAJORITY
            End If

            tSettings.bPlotGroupChart = chkPlotGroupChart.Checked
            tSettings.bFastPlotting = chkFastPlotting.Checked
            tSettings.bRunStrategiesOnGroupSymbols = chkRunStrategiesOnGroupSymbols.Checked

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sCallStack)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
        End Try
    End Sub

    Private Sub txtPercent_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtPercent.KeyPress

        Dim sCallStack As String = String.Empty

        Try

            ' Setting Handled to True drops the character, so only accepted keys reach the box.
            e.Handled = Not (IsKeyPressValid(e.KeyChar))

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sCallStack)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, True)
        End Try
    End Sub

    Private Sub txtTopCharts_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtTopCharts.KeyPress

        Dim sCallStack As String = String.Empty

        Try

            e.Handled = Not (IsKeyPressValid(e.KeyChar))

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sCallStack)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, True)
        End Try
    End Sub

    Private Sub txtLoopback_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtLoopback.KeyPress

        Dim sCallStack As String = String.Empty

        Try

            e.Handled = Not (IsKeyPressValid(e.KeyChar))

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sCallStack)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by the three numeric text boxes. Digits and backspace (character code 8) pass.
    ''' Everything else beeps and is rejected, including a decimal point, so only whole numbers can
    ''' be typed.
    ''' </summary>
    Private Function IsKeyPressValid(ByVal chrKeyPressed As Char) As Boolean

        If Char.IsNumber(chrKeyPressed) OrElse Asc(chrKeyPressed) = 8 Then
            Return True
        Else
            Beep()
            Return False
        End If

    End Function

    
    Private Sub frmGroupTraderSettings_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        Dim sCallStack As String = String.Empty
        Dim oIni As CIni

        Try


            ' Writes to the same OT.otd file and form name that Initialize reads, so the next
            ' Initialize restores this position.
            oIni = New CIni(modAppUtils.AppPath() & "\OT.otd", "INI")
            oIni.SaveFormPosition(Me, Me.Name)
            oIni.Dispose()

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sCallStack)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, True)
        End Try
    End Sub
End Class
