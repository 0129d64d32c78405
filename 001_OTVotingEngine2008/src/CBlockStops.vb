Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

''' <summary>The Orders block: turns the voted signals into orders with stop exits.</summary>
<Serializable()> Public Class CBlockStops
    Inherits CBlockSettingsBase


    ''' <summary>When the exit of an order is executed.</summary>
    Public Enum enumExitExecution
        eExitOnClose = 0
        eExitOnNextOpen = 1
    End Enum

    Private mbReversingSignals As Boolean = True
    Private mnExitExecution As enumExitExecution
    Private mnOptimizeExitsBy As enuCalculationType
    Private mdtStops As DataTable
    Private mdtParameters As DataTable
    Private mbCacheExits As Boolean = True

    ''' <summary>True when an opposite voted signal exits the open order.</summary>
    Public Property ReversingSignals() As Boolean
        Get
            Return mbReversingSignals
        End Get
        Set(ByVal Value As Boolean)
            mbReversingSignals = Value
        End Set
    End Property

    ''' <summary>True when computed exits are kept between calls (until ResetCache).</summary>
    Public Property CacheExits() As Boolean
        Get
            Return mbCacheExits
        End Get
        Set(ByVal Value As Boolean)
            mbCacheExits = Value
        End Set
    End Property

    Public Overrides ReadOnly Property AllowedAsLastBlock() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Turns the voted signals on records nBeg to nEnd into orders with their stop exits; returns
    ''' the number of orders in aoOrders.
    ''' </summary>
    Friend Function ApplyStops(ByVal oDP As CNSDPBase, ByVal anTBO() As Integer, ByVal afClose() As Single, ByVal nNumBarsPerYear As Integer, ByVal tCommissions As TypeTradeCommissions, ByVal anLongScore() As Short, ByVal anShortScore() As Short, ByRef anSig() As Integer, ByVal anExitSig() As Integer, ByVal nNumSig As Integer, ByRef aoOrders() As COrderStrategy, ByVal nBeg As Integer, ByVal nEnd As Integer, ByVal bUseReinforcingSignals As Boolean, ByVal bOptimize As Boolean, ByVal bMechanicalExits As Boolean, ByVal bOneOrderOnly As Boolean) As Integer
        Throw New NotImplementedException()
    End Function

    ''' <summary>Orders from the node's vote line through ApplyStops.</summary>
    Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase)
        Dim anSig() As Integer = Nothing
        Dim anLongScore() As Short = Nothing
        Dim anShortScore() As Short = Nothing
        Dim aoOrders() As COrderStrategy = Nothing
        Dim nNumSig, nNumOrders As Integer
        Dim oOTDP As COTDPBase = CType(oDP, COTDPBase)
        nNumSig = oSignals.VotedSignalsRange(nPeriodicity, nCompression, 0, oDP.NumRec, anSig, anLongScore, anShortScore)
        If nNumSig <= 0 Or lNumRec <= 0 Then Exit Sub
        nNumOrders = ApplyStops(oDP, oOTDP.ArrTBO, oOTDP.ArrClose, oOTDP.TradePeriodPC.NumBarsPerYear, tSettings.tCommissions, anLongScore, anShortScore, anSig, Nothing, nNumSig, aoOrders, lStartRec, lStartRec + lNumRec - 1, False, bOptimize, MechanicalExits(), False)
        oSignals.SetVoteLineRange(nPeriodicity, nCompression, 0, nNumSig, anSig, anLongScore, anShortScore)
        oSignals.SetOrders(nPeriodicity, nCompression, nNumOrders, aoOrders)
    End Sub


    Public Overrides Function Name() As String
        Return "Orders"
    End Function

    Public Overrides Function Description() As String
        Return TL("Orders")
    End Function

    Public Overrides Function LongDescription() As String
        Return TL("Turns the voted signals into orders and exits them with stops.")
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
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property HasVote() As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Sub LoadIni(ByVal oIni As OTUtility2008.CIni)
        Dim i As Integer
        MyBase.LoadIni(oIni)
        mnExitExecution = CType(oIni.LoadData("Exits", "ExitExecution", 0), enumExitExecution)
        mnOptimizeExitsBy = CType(oIni.LoadData("Exits", "OptimizeExitsBy", 0), enuCalculationType)
        mbReversingSignals = oIni.LoadData("Exits", "ReversingSignals", True)
        NewStopTables()
        For i = 0 To oIni.LoadData("Stops", "Count", 0) - 1
            mdtStops.Rows.Add(i, oIni.LoadData("Stops", "ProgID_" & i, ""), oIni.LoadData("Stops", "Active_" & i, True))
            For Each sValue As String In oIni.LoadData("Stops", "Params_" & i, "").Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                mdtParameters.Rows.Add(i, mdtParameters.Select("Number = " & i).Length, Single.Parse(sValue, Globalization.CultureInfo.InvariantCulture))
            Next
        Next
    End Sub

    ''' <summary>The stops (Number, ProgID, Active) and their parameter values (Number, Parameter, Value).</summary>
    Private Sub NewStopTables()
        mdtStops = New DataTable("Stops")
        mdtStops.Columns.Add("Number", GetType(Integer))
        mdtStops.Columns.Add("ProgID", GetType(String))
        mdtStops.Columns.Add("Active", GetType(Boolean))
        mdtParameters = New DataTable("Parameters")
        mdtParameters.Columns.Add("Number", GetType(Integer))
        mdtParameters.Columns.Add("Parameter", GetType(Integer))
        mdtParameters.Columns.Add("Value", GetType(Single))
    End Sub

    Protected Overrides Sub SaveIni(ByVal oIni As OTUtility2008.CIni)
        MyBase.SaveIni(oIni)
        oIni.SaveData("Exits", "ExitExecution", CInt(mnExitExecution))
        oIni.SaveData("Exits", "OptimizeExitsBy", CInt(mnOptimizeExitsBy))
        oIni.SaveData("Exits", "ReversingSignals", mbReversingSignals)
        If mdtStops Is Nothing Then NewStopTables()
        oIni.SaveData("Stops", "Count", mdtStops.Rows.Count)
        For i As Integer = 0 To mdtStops.Rows.Count - 1
            oIni.SaveData("Stops", "ProgID_" & i, CStr(mdtStops.Rows(i)("ProgID")))
            oIni.SaveData("Stops", "Active_" & i, CBool(mdtStops.Rows(i)("Active")))
            oIni.SaveData("Stops", "Params_" & i, String.Join(";", Array.ConvertAll(mdtParameters.Select("Number = " & CInt(mdtStops.Rows(i)("Number")), "Parameter ASC"), Function(r As DataRow) CSng(r("Value")).ToString("R", Globalization.CultureInfo.InvariantCulture))))
        Next
    End Sub

    ''' <summary>Edits the exits and the stops in ctlBlockStopsExits; on OK they are saved.</summary>
    Public Overrides Function EditSettingsEx(ByVal sProfileName As String, ByVal sPath As String, ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter) As Boolean
        Dim oForm As New System.Windows.Forms.Form
        Dim oCtl As New ctlBlockStopsExits
        Dim oOK As New System.Windows.Forms.Button With {.Text = TL("OK"), .DialogResult = System.Windows.Forms.DialogResult.OK, .Dock = System.Windows.Forms.DockStyle.Bottom}
        Dim bOK As Boolean
        If mdtStops Is Nothing Then NewStopTables()
        oForm.Text = Description()
        oCtl.Dock = System.Windows.Forms.DockStyle.Fill
        oForm.Controls.Add(oCtl)
        oForm.Controls.Add(oOK)
        oForm.AcceptButton = oOK
        oForm.ClientSize = New System.Drawing.Size(oCtl.Width, oCtl.Height + oOK.Height)
        oCtl.Initialize(mnExitExecution, mnOptimizeExitsBy, mdtStops, mdtParameters, False, False, delAddParam)
        bOK = oForm.ShowDialog() = System.Windows.Forms.DialogResult.OK
        If bOK Then
            oCtl.GetValues(mnExitExecution, mnOptimizeExitsBy)
            mbDirty = mbDirty Or oCtl.DataChanged
            SaveSettings(sPath, True)
        End If
        oForm.Dispose()
        Return bOK
    End Function


End Class
