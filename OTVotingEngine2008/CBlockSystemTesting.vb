Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

''' <summary>
''' The "Systems" block, first block of a branch: runs its systems (plug-in systems named by
''' ProgID, with their parameter values) over the bars and adds each one's signals to its node as
''' a track. A system whose library is not licensed (goSecurity.AuthorizedSystem) is skipped.
''' </summary>
<Serializable()> Public Class CBlockSystemTesting
    Inherits AlbeTix.CStrategyBlockBase

    ''' <summary>One system of the block: its ProgID, parameter values and whether it is forced to pass.</summary>
    Friend Class CSystemEntry
        ''' <summary>
        ''' Passed to CVotingEngineLib.CreateSystemObject by each method here that needs the system,
        ''' which creates the object again each time.
        ''' </summary>
        Public sProgID As String
        ''' <summary>
        ''' Values by parameter index. The array may be shorter or longer than the system's
        ''' NumParameters, and Analyze sets only the indices that both have.
        ''' </summary>
        Public afParams() As Single
        ''' <summary>
        ''' Stored with the entry and handed to the track in Analyze next to the passed flag.
        ''' </summary>
        Public bForced As Boolean
    End Class

    ''' <summary>
    ''' List order gives the one-based "System n" names used by the parameter lists and the
    ''' zero-based _i suffixes of the stored keys, so reordering entries renames them.
    ''' </summary>
    Private mcolSystems As New List(Of CSystemEntry)

    ''' <summary>
    ''' Returns the live list, so changes made through it alter the block without setting mbDirty.
    ''' </summary>
    Friend ReadOnly Property Systems() As List(Of CSystemEntry)
        Get
            Return mcolSystems
        End Get
    End Property

    ''' <summary>Adds a system to the block (parameters in the order of the system's ParameterValue).</summary>
    Friend Sub AddSystem(ByVal sProgID As String, ByVal afParams() As Single, ByVal bForced As Boolean)
        ' A Nothing array becomes an empty one, so later Length reads and the Array.ConvertAll in
        ' SaveSettings, which throws on Nothing, still work.
        mcolSystems.Add(New CSystemEntry With {.sProgID = sProgID, .afParams = If(afParams, New Single() {}), .bForced = bForced})
        mbDirty = True
    End Sub

    Public Overrides Function Name() As String
        Return "Systems"
    End Function

    Public Overrides Function Description() As String
        Return TL("System Testing")
    End Function

    Public Overrides Function LongDescription() As String
        Return TL("Runs the selected systems and passes their signals on.")
    End Function

    Public Overrides ReadOnly Property AcceptsMultipleConnections() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property HasFilters() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property HasTracks() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property HasVote() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Function MechanicalExits() As Boolean
        Return False
    End Function

    Public Overrides Function NoOptimization() As Boolean
        Return False
    End Function

    ''' <summary>What a search (the Strategy Finder) may vary: each system's parameters by name ("System 1", "System 2" ...), and whether it is forced.</summary>
    Public Overrides Sub GetParameterList(ByVal colList As SortedList)
        Dim colItem As SortedList
        Dim oSystem As CSystemBase
        For i As Integer = 0 To mcolSystems.Count - 1
            ' A system object is created only to read its parameter count and names.
            oSystem = CVotingEngineLib.CreateSystemObject(mcolSystems(i).sProgID)
            ' Each system's entry is a case-insensitive list holding "Forced" as a boolean and
            ' each parameter name as a numeric field.
            colItem = New SortedList(New CaseInsensitiveComparer)
            colItem.Add("Forced", enuFieldType.otBoolean)
            For j As Integer = 0 To oSystem.NumParameters - 1
                ' Set through the indexer, so a parameter name equal to a key already present
                ' (ignoring case) replaces that entry instead of throwing as Add would.
                colItem(oSystem.ParameterName(j)) = enuFieldType.NumericField
            Next
            ' Keys are one-based: the first entry is "System 1".
            colList("System " & (i + 1)) = colItem
        Next
    End Sub

    ''' <summary>Takes the values of a list shaped as GetParameterList's; what it does not name stays.</summary>
    Public Overrides Sub SetParameters(ByVal colList As SortedList)
        Dim colItem As SortedList
        Dim oSystem As CSystemBase
        For i As Integer = 0 To mcolSystems.Count - 1
            ' Systems the list does not mention keep their forced flag and their values.
            If Not colList.Contains("System " & (i + 1)) Then Continue For
            colItem = CType(colList("System " & (i + 1)), SortedList)
            If colItem.Contains("Forced") Then mcolSystems(i).bForced = CBool(colItem("Forced"))
            oSystem = CVotingEngineLib.CreateSystemObject(mcolSystems(i).sProgID)
            ' A shorter stored array is grown with ReDim Preserve so every parameter index can be
            ' written, and the new slots hold 0 until a value is supplied. A longer array is left
            ' as it is.
            If mcolSystems(i).afParams.Length < oSystem.NumParameters Then ReDim Preserve mcolSystems(i).afParams(oSystem.NumParameters - 1)
            For j As Integer = 0 To oSystem.NumParameters - 1
                ' Values are matched by parameter name, so their order in the list does not
                ' matter.
                If colItem.Contains(oSystem.ParameterName(j)) Then mcolSystems(i).afParams(j) = CSng(colItem(oSystem.ParameterName(j)))
            Next
        Next
        ' Set even when nothing was taken, so the next SaveSettings writes.
        mbDirty = True
    End Sub

    Public Overrides Sub SetTimeFrames(ByVal nNumPCs As Short, ByRef anPeriodicity() As enuPeriodicity, ByRef anCompression() As Short)
    End Sub

#Region " Settings "

    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String)
        Me.LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, Nothing, Nothing)
    End Sub

    ''' <summary>Section "Systems": Count, then ProgID_i, Params_i (values joined by ";") and Forced_i.</summary>
    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As dao.Database, ByVal oADOConn As JetOleDb.OleDbConnection)
        Dim sError As String = String.Empty
        Dim i, nCount As Integer
        Dim asParams() As String
        Dim oEntry As CSystemEntry
        Try
            Dim oIni As New CIni(sStrategyPath, msUniqueID, sStrategyPassWord, oDB)
            ' Cleared before reading so that a reload replaces the systems rather than appending
            ' to them.
            mcolSystems.Clear()
            nCount = oIni.LoadData("Systems", "Count", 0)
            For i = 0 To nCount - 1
                oEntry = New CSystemEntry
                oEntry.sProgID = oIni.LoadData("Systems", "ProgID_" & i, "")
                ' Empty pieces are dropped, so an empty or missing value gives a zero-length
                ' array, and the ReDim to -1 below leaves an empty parameter array. Example:
                ' "1.5;20" gives 1.5 and 20.
                asParams = oIni.LoadData("Systems", "Params_" & i, "").Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                ReDim oEntry.afParams(asParams.Length - 1)
                For j As Integer = 0 To asParams.Length - 1
                    ' Parsed with the invariant culture to match the format SaveSettings writes.
                    ' Text that does not parse throws, which leaves the entries read so far in the
                    ' list and mbDirty unchanged.
                    oEntry.afParams(j) = Single.Parse(asParams(j), Globalization.CultureInfo.InvariantCulture)
                Next
                oEntry.bForced = oIni.LoadData("Systems", "Forced_" & i, False)
                mcolSystems.Add(oEntry)
            Next
            ' SettingsDate is kept in section General, apart from the system list.
            mdSettingsDate = oIni.LoadData("General", "SettingsDate", Now)
            oIni.Dispose()
            mbDirty = False
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

    Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)
        Dim sError As String = String.Empty
        Dim i As Integer
        Dim asParams() As String
        Try
            ' Skips the write unless something changed or the caller forces it.
            If Not mbDirty And Not bReSave Then Exit Sub
            Dim oIni As New CIni(sPath, msUniqueID)
            ' LoadSettings reads only Count entries, so after the list shrinks, keys with a higher
            ' index are never read back.
            oIni.SaveData("Systems", "Count", mcolSystems.Count)
            For i = 0 To mcolSystems.Count - 1
                ' The "R" format with the invariant culture writes a Single that parses back to
                ' the same value and always uses "." as the decimal separator, which keeps ";"
                ' free as the list separator. For example, 0.1 and 20 are stored as "0.1;20".
                asParams = Array.ConvertAll(mcolSystems(i).afParams, Function(f As Single) f.ToString("R", Globalization.CultureInfo.InvariantCulture))
                oIni.SaveData("Systems", "ProgID_" & i, mcolSystems(i).sProgID)
                oIni.SaveData("Systems", "Params_" & i, String.Join(";", asParams))
                oIni.SaveData("Systems", "Forced_" & i, mcolSystems(i).bForced)
            Next
            mdSettingsDate = Now
            oIni.SaveData("General", "SettingsDate", mdSettingsDate)
            oIni.Dispose()
            mbDirty = False
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

    Public Overrides Sub DeleteSettings(ByVal sPath As String)
        Dim oIni As New CIni(sPath, msUniqueID)
        oIni.DropTable()
        oIni.Dispose()
    End Sub

    Public Overrides Function EditSettings(ByVal sProfileName As String, ByVal sPath As String) As Boolean
        Return EditSettingsEx(sProfileName, sPath, Nothing)
    End Function

    Public Overrides Function EditSettingsEx(ByVal sProfileName As String, ByVal sPath As String, ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter) As Boolean
        Dim oForm As New System.Windows.Forms.Form
        Dim oCtl As New ctlBlockSystemTesting
        Dim oTParam As DataTable = Nothing, oTAdd As DataTable = Nothing
        Dim oDS As DataSet = Nothing
        Dim oIni As CIni = Nothing
        Dim bOK As Boolean
        oForm.Text = Description()
        oForm.Controls.Add(oCtl)
        oCtl.Dock = System.Windows.Forms.DockStyle.Fill
        ' InitUI creates the two tables and the data set and returns them through the ByRef
        ' arguments; GetValuesFromUI later reads the rows from those same tables.
        InitUI(oCtl, sPath, delAddParam, oTParam, oTAdd, oDS, oIni)
        bOK = oForm.ShowDialog() = System.Windows.Forms.DialogResult.OK
        ' On OK the list is rebuilt from the tables and saved with bReSave True; otherwise the
        ' block keeps its systems.
        If bOK Then GetValuesFromUI(oCtl, oTParam, oTAdd, oDS, oIni) : SaveSettings(sPath, True)
        oForm.Dispose()
        Return bOK
    End Function

    ''' <summary>
    ''' Fills the control with the systems: oTAdd gets one row per system (Number, ProgID, Forced)
    ''' and oTParam one row per parameter (Number, Parameter, Value); oDS relates the two.
    ''' </summary>
    Friend Sub InitUI(ByVal oCtl As ctlBlockSystemTesting, ByVal sPath As String, ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter, ByRef oTParam As DataTable, ByRef oTAdd As DataTable, ByRef oDS As DataSet, ByRef oIni As CIni)
        Dim i, j As Integer
        mdelAddParam = delAddParam
        oTAdd = New DataTable("Systems")
        oTAdd.Columns.Add("Number", GetType(Integer))
        oTAdd.Columns.Add("ProgID", GetType(String))
        oTAdd.Columns.Add("Forced", GetType(Boolean))
        oTParam = New DataTable("Parameters")
        oTParam.Columns.Add("Number", GetType(Integer))
        oTParam.Columns.Add("Parameter", GetType(Integer))
        oTParam.Columns.Add("Value", GetType(Single))
        For i = 0 To mcolSystems.Count - 1
            ' Number is the zero-based list index and links each parameter row to its system row;
            ' the parameter rows hold the parameter index in Parameter.
            oTAdd.Rows.Add(i, mcolSystems(i).sProgID, mcolSystems(i).bForced)
            For j = 0 To mcolSystems(i).afParams.Length - 1
                oTParam.Rows.Add(i, j, mcolSystems(i).afParams(j))
            Next
        Next
        oDS = New DataSet
        oDS.Tables.Add(oTAdd)
        oDS.Tables.Add(oTParam)
        ' The control receives these same table objects, which GetValuesFromUI reads back after
        ' the dialog.
        oCtl.Initialize(oTAdd, oTParam)
    End Sub

    Friend Sub GetValuesFromUI(ByVal oCtl As ctlBlockSystemTesting, ByVal oTParam As DataTable, ByVal oTAdd As DataTable, ByVal oDS As DataSet, ByVal oIni As CIni)
        Dim oEntry As CSystemEntry
        Dim colParams As List(Of Single)
        ' The whole list is rebuilt from the tables in row order, replacing every earlier entry.
        mcolSystems.Clear()
        For Each oRow As DataRow In oTAdd.Rows
            oEntry = New CSystemEntry With {.sProgID = CStr(oRow("ProgID")), .bForced = CBool(oRow("Forced"))}
            colParams = New List(Of Single)
            ' Takes the parameters of this row's system, sorted by index. The index values
            ' themselves are not kept, so rows with Parameter 0 and 2 become positions 0 and 1.
            ' Example: Parameter 1 = 20 and Parameter 0 = 1.5 give 1.5, 20.
            For Each oParam As DataRow In oTParam.Select("Number = " & CInt(oRow("Number")), "Parameter ASC")
                colParams.Add(CSng(oParam("Value")))
            Next
            oEntry.afParams = colParams.ToArray()
            mcolSystems.Add(oEntry)
        Next
        mbDirty = True
    End Sub

#End Region

    ''' <summary>Each system's signals on records lStartRec to lStartRec + lNumRec - 1 become a track (passed).</summary>
    Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase)
        Dim sError As String = String.Empty
        Dim oSystem As CSystemBase
        Dim oSysSignals As CSignals
        Dim anSig() As Integer
        Dim anRec() As Integer
        Dim aeSig() As enuSignals
        Dim i, j As Integer
        Try
            For Each oEntry As CSystemEntry In mcolSystems
                oSystem = CVotingEngineLib.CreateSystemObject(oEntry.sProgID)
                ' Systems from an unlicensed library are skipped without a message, and no track
                ' is added for them.
                If Not goSecurity.AuthorizedSystem(oSystem.LibraryID) Then Continue For
                ' Only indices that both the stored values and the system have are set; extra
                ' stored values are ignored, and missing ones leave the system's own values in
                ' place.
                For i = 0 To Math.Min(oEntry.afParams.Length, oSystem.NumParameters) - 1
                    oSystem.ParameterValue(i) = oEntry.afParams(i)
                Next
                oSysSignals = New CSignals
                ' The end record is inclusive: lStartRec 100 and lNumRec 50 run records 100 to
                ' 149.
                oSystem.CreateSignals(lStartRec, lStartRec + lNumRec - 1, oDP, oSysSignals, goIndiLib)
                aeSig = oSysSignals.ArrSignals
                ' With no signals the arrays get length 0, and the system still gets an empty
                ' track.
                ReDim anSig(oSysSignals.NumberOfSignals - 1)
                ReDim anRec(oSysSignals.NumberOfSignals - 1)
                For j = 0 To oSysSignals.NumberOfSignals - 1
                    ' Signals are converted to integers and their record numbers copied into a
                    ' parallel array, which is the form AddSystem takes.
                    anSig(j) = CInt(aeSig(j))
                    anRec(j) = oSysSignals.ArrRecordNumbers(j)
                Next
                ' Every track is added as passed (True); the forced flag comes from the entry, and
                ' the color is the system's first line color.
                oSignals.AddSystem(nPeriodicity, nCompression, oSystem.ShortName, True, oEntry.bForced, oSystem.LineColor(0), anSig.Length, anSig, anRec)
            Next
            ' Counted once per Analyze call after all systems, even when none was added; an
            ' exception part way through skips it.
            oSignals.TickCount(nPeriodicity, nCompression) += 1
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Draws nothing; the two click handlers below likewise ignore clicks.
    ''' </summary>
    Public Overrides Sub Plot(ByVal sUniqueId As String, ByVal sName As String, ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oPlot As CSystemPlotExBase, ByVal oDisplaySettings As INSDisplaySettings)
    End Sub

    Public Overrides Sub ClickVote(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyId As String, ByVal sBlockId As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oSymbol As INSSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String)
    End Sub

    Public Overrides Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueId As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sName As String, ByVal nType As enuTrackType)
    End Sub

End Class
