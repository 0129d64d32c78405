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

    Public Overrides Sub GetParameterList(ByVal colList As SortedList)
    End Sub

    Public Overrides Sub SetParameters(ByVal colList As SortedList)
    End Sub

    Public Overrides Sub SetTimeFrames(ByVal nNumPCs As Short, ByRef anPeriodicity() As enuPeriodicity, ByRef anCompression() As Short)
    End Sub

    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String)
        Me.LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, Nothing, Nothing)
    End Sub

    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As dao.Database, ByVal oADOConn As JetOleDb.OleDbConnection)
        Dim sError As String = String.Empty
        Try
            Dim oIni As New OTUtility2008.CIni(sStrategyPath, msUniqueID, sStrategyPassWord, oDB)
            LoadIni(oIni)
            oIni.Dispose()
            mbDirty = False
        Catch ex As Exception When ModOTError.FilterNativeException(IntPtr.Zero, sError)
            ModOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

    Protected Overridable Sub LoadIni(ByVal oIni As OTUtility2008.CIni)
        mdSettingsDate = oIni.LoadData("General", "SettingsDate", Now)
    End Sub

    Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)
        Dim sError As String = String.Empty
        Try
            If Not mbDirty And Not bReSave Then Exit Sub
            Dim oIni As New OTUtility2008.CIni(sPath, msUniqueID)
            SaveIni(oIni)
            oIni.Dispose()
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
            oIni.DropTable()
            oIni.Dispose()
        Catch ex As Exception When ModOTError.FilterNativeException(IntPtr.Zero, sError)
            ModOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

    Public Overrides Function EditSettings(ByVal sProfileName As String, ByVal sPath As String) As Boolean
        Return EditSettingsEx(sProfileName, sPath, Nothing)
    End Function

    Public Overrides Function EditSettingsEx(ByVal sProfileName As String, ByVal sPath As String, ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overrides Sub Plot(ByVal sUniqueId As String, ByVal sName As String, ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oPlot As CSystemPlotExBase, ByVal oDisplaySettings As INSDisplaySettings)
    End Sub

    Public Overrides Sub ClickVote(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyId As String, ByVal sBlockId As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oSymbol As INSSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String)
    End Sub

    Public Overrides Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueId As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sName As String, ByVal nType As enuTrackType)
    End Sub

End Class
