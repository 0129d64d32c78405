' Implements a modal dialog where the user picks a daily, weekly or minute periodicity, a minute
' compression, a number of bars to load and a vote flag. A caller invokes GetPeriod, which
' restores the saved window position and shows the form modally. The OK button runs ValidData and
' closes the dialog with an OK result only when every check passes. GetPeriod then copies the
' selections into the caller's CPeriod and ByRef arguments. The option-button handlers call
' UpdateUI to enable the compression box for minutes only and to reset the default bar count,
' while TranslateForm localizes every caption through TL.
Option Strict Off
Option Explicit On

Imports AlbeTix.modLocalize
Imports OTUtility2008.CUtility
Imports OTUtility2008.modMain

''' <summary>
''' The two GUIDs give the COM class and interface identities, so COM clients registered against
''' them stop binding if they change.
''' </summary>
<ComClass("027AF13C-D731-4981-B580-A61952074252", "F3F5602F-8A11-43f1-A453-E028CE51D2A5")> Public Class frmDataPeriodsAdd
    Inherits AlbeTix.frmBase

    ''' <summary>
    ''' Fills oPeriod, nNumBars and bVote only after the user confirms with a valid OK. It returns
    ''' False on Cancel, and also when an exception is filtered and logged, because the function
    ''' result then keeps its Boolean default.
    ''' </summary>
    Public Function GetPeriod(ByVal oPeriod As OTUtility2008.CPeriod, ByRef nNumBars As Integer, ByRef bVote As Boolean) As Boolean
        Dim sCaption As String

        sCaption = String.Empty

        Try
            Dim bOK As Boolean

            ' Restore the window
            goGlobals.goIni.RestoreFormPosition(Me, New System.Drawing.Point(100, 100), Me.Size)

            ' ShowDialog blocks until cmdOK_Click hides the form with an OK result; any other way
            ' of closing yields a non-OK result. The window position is saved whatever the
            ' outcome.
            bOK = (Me.ShowDialog() = System.Windows.Forms.DialogResult.OK)
            goGlobals.goIni.SaveFormPosition(Me)

            If bOK = False Then
                GetPeriod = False
                Exit Function
            End If

            ' Select Case True takes the first checked option. If none is checked, oPeriod is left
            ' unchanged. The minute compression text has already passed ValidData's numeric and
            ' range checks.
            Select Case True
                Case optDaily.Checked
                    oPeriod.Periodicity = AlbeTix.enuPeriodicity.Day
                    oPeriod.Compression = 1

                Case optWeekly.Checked
                    oPeriod.Periodicity = AlbeTix.enuPeriodicity.Week
                    oPeriod.Compression = 1

                Case optMinute.Checked
                    oPeriod.Periodicity = AlbeTix.enuPeriodicity.Minute
                    oPeriod.Compression = CShort(txtCompression.Text)
            End Select

            ' Option Strict Off allows this implicit conversion from the text box string to
            ' Integer; ValidData has already confirmed that the text is numeric.
            nNumBars = txtNumBars.Text
            bVote = chkVote.Checked

            GetPeriod = True
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sCaption)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCaption, False)
        End Try
    End Function

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim sCaption As String

        sCaption = String.Empty

        Try
            ' ValidData shows its own message. Leaving without setting DialogResult keeps the
            ' dialog open so the user can correct the entry.
            If Not ValidData() Then Exit Sub

            DialogResult = System.Windows.Forms.DialogResult.OK
            ' Hiding ends the modal ShowDialog call while leaving the form's controls available
            ' for GetPeriod to read.
            Me.Hide()
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sCaption)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCaption, True)
        End Try
    End Sub
    Private Sub optDaily_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optDaily.CheckedChanged
        Dim sCaption As String

        sCaption = String.Empty

        Try
            ' CheckedChanged fires both for the option losing the check and for the one gaining
            ' it. This guard makes UpdateUI run once, for the newly selected periodicity.
            If optDaily.Checked = False Then Exit Sub

            UpdateUI(AlbeTix.enuPeriodicity.Day)
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sCaption)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCaption, True)
        End Try
    End Sub
    Private Sub optWeekly_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optWeekly.CheckedChanged
        Dim sCaption As String

        sCaption = String.Empty

        Try
            If optWeekly.Checked = False Then Exit Sub

            UpdateUI(AlbeTix.enuPeriodicity.Week)
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sCaption)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCaption, True)
        End Try
    End Sub
    Private Sub optMinute_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optMinute.CheckedChanged
        Dim sCaption As String

        sCaption = String.Empty

        Try
            If optMinute.Checked = False Then Exit Sub

            UpdateUI(AlbeTix.enuPeriodicity.Minute)
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sCaption)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCaption, True)
        End Try
    End Sub
    ''' <summary>
    ''' Enables the compression box and its label only for Minute, giving a white background when
    ''' editable and the form colour otherwise. It always resets the bar count to a per-periodicity
    ''' default. For example, switching to Weekly writes 50 and overwrites any typed value.
    ''' </summary>
    Private Sub UpdateUI(ByVal nPeriodicity As AlbeTix.enuPeriodicity)
        lblMinutes.Enabled = (nPeriodicity = AlbeTix.enuPeriodicity.Minute)
        txtCompression.Enabled = (nPeriodicity = AlbeTix.enuPeriodicity.Minute)
        If nPeriodicity = AlbeTix.enuPeriodicity.Minute Then
            txtCompression.BackColor = System.Drawing.Color.White
        Else
            txtCompression.BackColor = Me.BackColor
        End If
        lblNumBars.Enabled = True
        chkVote.Enabled = True
        txtNumBars.Enabled = True
        txtNumBars.BackColor = System.Drawing.Color.White

        Select Case nPeriodicity
            Case AlbeTix.enuPeriodicity.Day
                txtNumBars.Text = "250"
            Case AlbeTix.enuPeriodicity.Week
                txtNumBars.Text = "50"
            Case AlbeTix.enuPeriodicity.Minute
                txtNumBars.Text = "500"
        End Select
    End Sub

    ''' <summary>
    ''' Checks run in order: compression (minute only), a numeric bar count, then
    ''' CUtility.ValidateNumBars at the current OT_Now time, which also returns the allowed maximum
    ''' in nMaxNumBars. The first failure shows a localized message, with %1 and %2 filled from
    ''' aryMsgParams, and returns False. A temporary CPeriod is used so that nothing the caller owns
    ''' is touched.
    ''' </summary>
    Private Function ValidData() As Boolean
        Dim nComp As Short
        Dim nNumBars As Integer
        Dim nMaxNumBars As Integer
        Dim oTmpPeriod As OTUtility2008.CPeriod
        Dim sMsg As String
        Dim aryMsgParams() As Object

        oTmpPeriod = New OTUtility2008.CPeriod

        If optMinute.Checked Then
            If Not IsNumeric(txtCompression.Text) Then
                sMsg = "'%1' is not a valid compression. Please enter a numeric value for the compression."
                ReDim aryMsgParams(0)
                aryMsgParams(0) = txtCompression.Text
                MsgBox(TL(sMsg, aryMsgParams), MsgBoxStyle.Exclamation, TL("Invalid data"))
                ValidData = False
                Exit Function
            End If

            ' The text is known to be numeric, so it converts to Short here; for example, "5"
            ' becomes 5 and passes the range test.
            nComp = txtCompression.Text
            If nComp < 1 Or nComp > 1000 Then
                sMsg = "'%1' is not a valid compression. Please enter a number between 1 and 999."
                ReDim aryMsgParams(0)
                aryMsgParams(0) = txtCompression.Text
                MsgBox(TL(sMsg, aryMsgParams), MsgBoxStyle.Exclamation, TL("Invalid data"))
                ValidData = False
                Exit Function
            End If

            oTmpPeriod.Compression = nComp
        End If

        If Not IsNumeric(txtNumBars.Text) Then
            sMsg = "'%1' is not a valid. Please enter a numeric value for the number of bars to load."
            ReDim aryMsgParams(0)
            aryMsgParams(0) = txtNumBars.Text
            MsgBox(TL(sMsg, aryMsgParams), MsgBoxStyle.Exclamation, TL("Invalid data"))
            ValidData = False
            Exit Function
        End If

        nNumBars = CInt(txtNumBars.Text)
        ' Mirrors GetPeriod's selection so ValidateNumBars sees the same periodicity and
        ' compression that will later be written to the caller's period.
        Select Case True
            Case optDaily.Checked
                oTmpPeriod.Periodicity = AlbeTix.enuPeriodicity.Day
                oTmpPeriod.Compression = 1

            Case optWeekly.Checked
                oTmpPeriod.Periodicity = AlbeTix.enuPeriodicity.Week
                oTmpPeriod.Compression = 1

            Case optMinute.Checked
                oTmpPeriod.Periodicity = AlbeTix.enuPeriodicity.Minute
                oTmpPeriod.Compression = txtCompression.Text
        End Select

        ' For example, if 600 bars are rejected and nMaxNumBars comes back as 500, the message
        ' names '600' and the range 1 to 500.
        If Not OTUtility2008.CUtility.ValidateNumBars(nNumBars, oTmpPeriod.Periodicity, oTmpPeriod.Compression, goGlobals.OT_Now(), nMaxNumBars) Then
            sMsg = "'%1' is not a valid value. Please enter a number between 1 and %2 for the number of bars to load."
            ReDim aryMsgParams(1)
            aryMsgParams(0) = txtNumBars.Text
            aryMsgParams(1) = Format(nMaxNumBars)
            MsgBox(TL(sMsg, aryMsgParams), MsgBoxStyle.Exclamation, TL("Invalid data"))
            ValidData = False
            Exit Function
        End If

        ValidData = True

    End Function


    ''' <summary>
    ''' Called through the base form to apply TL to each visible caption; a new control with text
    ''' needs its own line here to appear translated.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Add Periods")
        Me.lblSpecify.Text = TL("Specift the periodicity and compression to create:")
        Me.optDaily.Text = TL("Daily")
        Me.optWeekly.Text = TL("Weekly")
        Me.optMinute.Text = TL("Minute")
        Me.lblMinutes.Text = TL("Minutes")
        Me.lblNumBars.Text = TL("Number of bars to load")
        Me.chkVote.Text = TL("To be voted")
        Me.cmdCancel.Text = TL("&Cancel")
        Me.cmdOK.Text = TL("&OK")
    End Sub

End Class
