Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

''' <summary>
''' The blocks that keep their settings in their own table of the strategy database (the settings
''' date, and what a block adds in LoadIni and SaveIni), take no parameters or time frames, and draw
''' and answer clicks with nothing.
''' </summary>
<Serializable()> Public MustInherit Class CBlockSettingsBase
    Inherits AlbeTix.CStrategyBlockBase

    ''' <summary>
    ''' These blocks give no parameters to a search and ignore any parameters or time frames they
    ''' are handed.
    ''' </summary>
    Public Overrides Sub GetParameterList(ByVal colList As SortedList)
    End Sub

    Public Overrides Sub SetParameters(ByVal colList As SortedList)
    End Sub

    Public Overrides Sub SetTimeFrames(ByVal nNumPCs As Short, ByRef anPeriodicity() As enuPeriodicity, ByRef anCompression() As Short)
    End Sub

    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String)
        ' Forwards to the six-argument overload with no database and no connection.
        Me.LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, Nothing, Nothing)
    End Sub

    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As dao.Database, ByVal oADOConn As JetOleDb.OleDbConnection)
        Dim sError As String = String.Empty
        Try
            ' The CIni is opened on the strategy path under the block's msUniqueID, with the
            ' password and the optional database. LoadIni is overridable, so derived blocks read
            ' their own keys after the settings date.
            Dim oIni As New OTUtility2008.CIni(sStrategyPath, msUniqueID, sStrategyPassWord, oDB)
            LoadIni(oIni)
            oIni.Dispose()
            ' mbDirty is cleared only once LoadIni has finished without throwing.
            mbDirty = False
        Catch ex As Exception When ModOTError.FilterNativeException(IntPtr.Zero, sError)
            ModOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

    Protected Overridable Sub LoadIni(ByVal oIni As OTUtility2008.CIni)
        ' Now is passed as the default for the settings date, so a block without a stored date
        ' gets the current time.
        mdSettingsDate = oIni.LoadData("General", "SettingsDate", Now)
    End Sub

    Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)
        Dim sError As String = String.Empty
        Try
            ' Nothing is written when the block is unchanged, unless bReSave forces the write.
            If Not mbDirty And Not bReSave Then Exit Sub
            Dim oIni As New OTUtility2008.CIni(sPath, msUniqueID)
            SaveIni(oIni)
            oIni.Dispose()
            ' The in-memory date is updated after the write. It is a second call to Now, apart
            ' from the one SaveIni stores.
            mdSettingsDate = Now
            mbDirty = False
        Catch ex As Exception When ModOTError.FilterNativeException(IntPtr.Zero, sError)
            ModOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

    Protected Overridable Sub SaveIni(ByVal oIni As OTUtility2008.CIni)
        oIni.SaveData("General", "SettingsDate", Now)
    End Sub

    Public Overrides Sub DeleteSettings(ByVal sPath As String)
        Dim sError As String = String.Empty
        Try
            Dim oIni As New OTUtility2008.CIni(sPath, msUniqueID)
            ' The block's table is dropped whole, so every key that a derived SaveIni wrote goes
            ' with it.
            oIni.DropTable()
            oIni.Dispose()
        Catch ex As Exception When ModOTError.FilterNativeException(IntPtr.Zero, sError)
            ModOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

    Public Overrides Function EditSettings(ByVal sProfileName As String, ByVal sPath As String) As Boolean
        ' No delegate is passed, so the Strategy Wizard refusal in EditSettingsEx is never shown
        ' from here.
        Return EditSettingsEx(sProfileName, sPath, Nothing)
    End Function

    ''' <summary>
    ''' The block's settings in a dialog (its SettingsControl; a block without one shows its description) with OK and
    ''' Cancel; on OK the control's values are taken over (SettingsFromControl) and saved to sPath.
    ''' </summary>
    Public Overrides Function EditSettingsEx(ByVal sProfileName As String, ByVal sPath As String, ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter) As Boolean
        Dim oCtl As System.Windows.Forms.Control
        Dim oOK As New System.Windows.Forms.Button With {.Text = TL("OK"), .DialogResult = System.Windows.Forms.DialogResult.OK}
        Dim oCancel As New System.Windows.Forms.Button With {.Text = TL("Cancel"), .DialogResult = System.Windows.Forms.DialogResult.Cancel}
        ' A call from the Strategy Wizard, which comes with a delegate, is refused with a message,
        ' since these blocks have no parameters to offer.
        If delAddParam IsNot Nothing Then
            MsgBox(TL("This block does not have any parameters which can be added to a Strategy Wizard experiment."), MsgBoxStyle.Information, TL("Strategy Wizard"))
            Return False
        End If
        oCtl = SettingsControl()
        ' Without a settings control, a 280 by 40 label with the long description is shown
        ' instead.
        If oCtl Is Nothing Then oCtl = New System.Windows.Forms.Label With {.Text = LongDescription(), .Size = New System.Drawing.Size(280, 40)}
        Using oForm As New System.Windows.Forms.Form
            oForm.Text = Description()
            oCtl.Location = New System.Drawing.Point(8, 8)
            ' OK is placed 160 px left of the control's right edge, but never left of x = 8, and
            ' Cancel sits 8 px to its right. For the label (x 8 to 288, bottom 48), OK spans 128
            ' to 203 at y = 56 and Cancel spans 211 to 286. The client area then comes to 296 by
            ' 87.
            oOK.SetBounds(Math.Max(oCtl.Right - 160, 8), oCtl.Bottom + 8, 75, 23)
            oCancel.SetBounds(oOK.Right + 8, oOK.Top, 75, 23)
            oForm.Controls.AddRange(New System.Windows.Forms.Control() {oCtl, oOK, oCancel})
            oForm.AcceptButton = oOK
            oForm.CancelButton = oCancel
            oForm.ClientSize = New System.Drawing.Size(Math.Max(oCtl.Right, oCancel.Right) + 8, oOK.Bottom + 8)
            ' Returning inside Using still disposes the form. On Cancel, nothing is taken from the
            ' control or saved.
            If oForm.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return False
            SettingsFromControl(oCtl)
        End Using
        ' bReSave is True, so the settings are written even when SettingsFromControl did not set
        ' mbDirty.
        SaveSettings(sPath, True)
        Return True
    End Function

    ''' <summary>The control that shows the block's settings, or Nothing when it has none to edit.</summary>
    Protected Overridable Function SettingsControl() As System.Windows.Forms.Control
        ' Nothing makes EditSettingsEx show the long description in a label.
        Return Nothing
    End Function

    ''' <summary>Takes the values of the settings control over.</summary>
    Protected Overridable Sub SettingsFromControl(ByVal oCtl As System.Windows.Forms.Control)
    End Sub

    ''' <summary>
    ''' These blocks draw nothing and ignore clicks on the vote and on tracks.
    ''' </summary>
    Public Overrides Sub Plot(ByVal sUniqueId As String, ByVal sName As String, ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oPlot As CSystemPlotExBase, ByVal oDisplaySettings As INSDisplaySettings)
    End Sub

    Public Overrides Sub ClickVote(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyId As String, ByVal sBlockId As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oSymbol As INSSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String)
    End Sub

    Public Overrides Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueId As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sName As String, ByVal nType As enuTrackType)
    End Sub

End Class
