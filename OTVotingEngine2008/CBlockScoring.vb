' Scores signals voted by earlier blocks with a long and a short neural network, and passes on
' only those whose score, or predicted target when mbTargetCutoff is set, reaches mfCutOff.
' Settings live in a per-block ini section and in Jet tables whose names start with msUniqueID.
' LoadSettings creates, upgrades and validates those tables before it builds moLongNN, moShortNN
' and the matNN array of trained networks. The host drives Analyze in passes: initialize counts
' stored samples, collect writes inputs and targets to the data tables, train runs the solver
' form, and score sets the vote line. GetObjectData and the protected constructor must use
' matching keys.
Option Strict Off
Option Explicit On

Imports AlbeTix
Imports AlbeTix.modOTError
Imports AlbeTix.modLocalize
Imports AlbeTix.modMain
Imports OTUtility2008
Imports OTUtility2008.modAppUtils
Imports OTUtility2008.modDBUtils
Imports System.Runtime.InteropServices

<Serializable()> Partial Public Class CBlockScoring
    Inherits AlbeTix.CStrategyBlockBase
    Implements System.Runtime.Serialization.ISerializable, System.IDisposable

    ''' <summary>
    ''' Suffix appended to msUniqueID to name the block's inputs table. Several SQL strings below
    ''' spell the same suffix literally, so the constant and those strings must change together.
    ''' </summary>
    Private Const INPUTS_TABLE As String = "_NNInputs"
    ''' <summary>
    ''' Suffix of the per-block parameter table, which is keyed on Number and Parameter. Like
    ''' INPUTS_TABLE, it is also spelled literally inside SQL strings elsewhere in the class.
    ''' </summary>
    Private Const SYSTEMPARAMS_TABLE As String = "_SystemParams"

    ''' <summary>
    ''' Full path of the strategy database. Every connection string in the class ends with it, so
    ''' LoadSettings must set it before most other members can reach the database.
    ''' </summary>
    Private msStrategyPath As String
    ''' <summary>
    ''' Prefix for this block's scripts, built from the database file name and msUniqueID. Input
    ''' scripts are named by appending Input to it, and the script deletion calls use it to find
    ''' this block's scripts.
    ''' </summary>
    Private msVBARootName As String
    ''' <summary>
    ''' Selection state passed to and from the settings form. Each value is reloaded from the ini
    ''' only when the matching network mode is on (per symbol, dynamic or cluster), and it is saved
    ''' unconditionally.
    ''' </summary>
    Private msSelectedSymbol As String
    Private mdSelectedDate As Date
    Private mnSelectedIndividual As Integer
    ''' <summary>
    ''' One-based Collection of TypeInput items; SetParameters re-adds them keyed by their number.
    ''' With fewer than two items Analyze returns at once, and Trainable reports no training.
    ''' </summary>
    Private mcolInputs As Collection
    ''' <summary>
    ''' Stop and trade-plan objects filled by InitStops. Which of the two stops is enabled, or else
    ''' mbTradePlan, decides how trades are measured for targets and what Description shows.
    ''' </summary>
    Private moStops As CBlockStops
    Private moTradePlans As CBlockTradePlans
    Private mbTradePlan As Boolean
    ''' <summary>
    ''' Date range of the collected samples. The defaults (start today, end at a fixed early date)
    ''' form an inverted range, so the first collected record moves both ends.
    ''' </summary>
    Private mdTrainDateStart As Date
    Private mdTrainDateEnd As Date
    ''' <summary>
    ''' Rows already stored in the long and short sample tables, refreshed by CountSamples.
    ''' SaveDataToTable numbers new rows after these counts.
    ''' </summary>
    Private mnLongSamples As Integer
    Private mnShortSamples As Integer
    ''' <summary>
    ''' Threshold compared with the 0 to 100 score, or with the raw predicted target when
    ''' mbTargetCutoff is True. The default of 0 lets every scored record with a non-negative value
    ''' pass.
    ''' </summary>
    Private mfCutOff As Single
    ''' <summary>
    ''' True when the networks must be trained again. Train clears it only after the database shows
    ''' that a trained network exists, and SetParameters sets it on every call.
    ''' </summary>
    Private mbRetrain As Boolean
    ''' <summary>
    ''' Chooses the measure CalculateTargetPerRecord turns each trade into, and which clipping and
    ''' display rules AssignScore and CalculateActualScore apply to the result.
    ''' </summary>
    Private mnTargetType As OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType
    Private mbShowLongSettings As Boolean
    ''' <summary>
    ''' Tolerance handed to IsWithinRange in PerformRescale. A value of 0 turns the range check off,
    ''' so every record with a network is run.
    ''' </summary>
    Private mnIgnoreSamples As Integer
    ''' <summary>
    ''' When True, AssignScore appends one line per scored record to a text file beside the
    ''' database; its negation is also passed to the solver form's Run.
    ''' </summary>
    Private mbLogScore As Boolean
    ''' <summary>
    ''' When True, AssignScore shows the raw prediction instead of the 0 to 100 score for the
    ''' raw-value target types, and may divide it by tick size and multiplier.
    ''' </summary>
    Private mbExtraTargets As Boolean
    ''' <summary>
    ''' Extra parameter for some target types, and the divisor used by the tick targets when the
    ''' data has a tick size of 0.
    ''' </summary>
    Private mfTargetParameter As Single
    Private msVBATargetLong As String
    Private msVBATargetshort As String
    ''' <summary>
    ''' When True, collected samples are kept between runs instead of deleted, and a collect pass
    ''' still collects with retraining off; with retraining off, both training methods then do
    ''' nothing.
    ''' </summary>
    Private mbCollect As Boolean
    ''' <summary>
    ''' Switches the cutoff test, and the long-versus-short comparison in Score, from the score to
    ''' the predicted target value.
    ''' </summary>
    Private mbTargetCutoff As Boolean
    ''' <summary>
    ''' Divisor applied to predictions only when mbExtraTargets and mbTargetCutoff are both on,
    ''' alone for range and tick targets and together with the tick size for the other targets.
    ''' </summary>
    Private mfTickMultiplier As Single
    ''' <summary>
    ''' Inputs and their parameters as loaded from the block tables. mdsData relates the two on
    ''' Number, so EditSettingsEx can look for pending changes across both.
    ''' </summary>
    Private mdtNNInputs As DataTable
    Private mdtSystemParams As DataTable
    Private mdsData As DataSet
    ''' <summary>
    ''' Cached copies of the trained weight, grid and certainty tables, L for long and S for short.
    ''' GetObjectData refreshes them from the database before writing them, and CopyNetworks writes
    ''' them into another database.
    ''' </summary>
    Private mdtWihL As DataTable
    Private mdtWihS As DataTable
    Private mdtWhhL As DataTable
    Private mdtWhhS As DataTable
    Private mdtWhoL As DataTable
    Private mdtWhoS As DataTable
    Private mdtGridL As DataTable
    Private mdtGridS As DataTable
    Private mdtCertaintyL As DataTable
    Private mdtCertaintyS As DataTable
    ''' <summary>
    ''' The two target stops edited by the form and by SetParameters. SetParameters enables one of
    ''' them or neither, depending on its Target value.
    ''' </summary>
    Private moStopNBar As AlbeTix.CStopBase
    Private moStopNPP As AlbeTix.CStopBase
    ''' <summary>
    ''' Template networks for each side. moLongNN also carries the Global, Dynamic, Cluster,
    ''' DynamicStep and NumIndividuals settings that the class reads for both sides.
    ''' </summary>
    Private moLongNN As OTNeuralNetworkSolver2008.CNeuralNetwork
    Private moShortNN As OTNeuralNetworkSolver2008.CNeuralNetwork
    ''' <summary>
    ''' Filled by LoadNetworksFromDB with dates outermost and individuals innermost, and by
    ''' InitializeDynamicBoundaries with one entry per training window. LoadLocalNetwork scans it
    ''' from the end.
    ''' </summary>
    Private matNN() As OTNeuralNetworkSolver2008.CDynamicClusterNetwork  'Store references to multiple trained networks for dynamic or clustering networks.

    ''' <summary>
    ''' How the outputs of cluster individuals are combined into one score: average, minimum or
    ''' maximum. It is saved to the ini as an integer.
    ''' </summary>
    Private mnClusterMethod As enuClusterMethod

    ''' <summary>
    ''' Deserialization constructor: reads back the keys GetObjectData writes, rebuilds the relation
    ''' between the two input tables, and then applies the stored ini settings.
    ''' </summary>
    Protected Sub New(ByVal oData As System.Runtime.Serialization.SerializationInfo, ByVal oContext As System.Runtime.Serialization.StreamingContext)
        Me.New()

        ' A deserialized block is treated as changed and stamped with the current time, so the
        ' next SaveSettings writes it out.
        mbDirty = True
        mdSettingsDate = Now

        mdtNNInputs = oData.GetValue("mdtNNInputs", GetType(DataTable))
        mdtSystemParams = oData.GetValue("mdtSystemParams", GetType(DataTable))

        ' The relation is rebuilt from the two restored tables; it is not itself part of the
        ' stream.
        mdsData = OTUtility2008.CADOConnection.ConnectTables("Parameters", mdtNNInputs, "Number", mdtSystemParams, "Number")

        moLongNN = oData.GetValue("moLongNN", GetType(OTNeuralNetworkSolver2008.CNeuralNetwork))
        moShortNN = oData.GetValue("moShortNN", GetType(OTNeuralNetworkSolver2008.CNeuralNetwork))

        mdtWihL = oData.GetValue("mdtWihL", GetType(DataTable))
        mdtWihS = oData.GetValue("mdtWihS", GetType(DataTable))

        mdtWhhL = oData.GetValue("mdtWhhL", GetType(DataTable))
        mdtWhhS = oData.GetValue("mdtWhhS", GetType(DataTable))

        mdtWhoL = oData.GetValue("mdtWhoL", GetType(DataTable))
        mdtWhoS = oData.GetValue("mdtWhoS", GetType(DataTable))

        mdtGridL = oData.GetValue("mdtGridL", GetType(DataTable))
        mdtGridS = oData.GetValue("mdtGridS", GetType(DataTable))

        mdtCertaintyL = oData.GetValue("mdtCertaintyL", GetType(DataTable))
        mdtCertaintyS = oData.GetValue("mdtCertaintyS", GetType(DataTable))

        ' Settings are applied last, because ApplySettings rebuilds mcolInputs from the tables
        ' restored above. False means the stops are not reinitialized here.
        Dim oIni As CIni = oData.GetValue("oIni", GetType(CIni))

        Call ApplySettings(oIni, False)
    End Sub

    ' This method is called by .NET serialization.
    <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)> _
    Protected Sub GetObjectData(ByVal oData As System.Runtime.Serialization.SerializationInfo, ByVal oContext As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        ' Serialization writer. It reloads the cached weight, grid and certainty tables from the
        ' strategy database before adding them, so the stream carries what is stored now and not
        ' what was loaded earlier.
        Dim oIni As New CIni
        Dim bExistL As Boolean
        Dim bExistS As Boolean
        Dim oConn As CADOConnection
        Dim sLoad As String
        Dim sTable As String
        Dim sName As String
        Dim sSQL As String
        Dim sTableName As String

        ' Built from msStrategyPath, so the block must have been loaded before it is serialized.
        oConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msStrategyPath)

        ' Every key written here must match a key read in the protected constructor.
        oData.AddValue("mdtNNInputs", mdtNNInputs, GetType(DataTable))
        oData.AddValue("mdtSystemParams", mdtSystemParams, GetType(DataTable))

        oData.AddValue("moLongNN", moLongNN, GetType(OTNeuralNetworkSolver2008.CNeuralNetwork))
        oData.AddValue("moShortNN", moShortNN, GetType(OTNeuralNetworkSolver2008.CNeuralNetwork))

        ' SQL pieces: weight and grid tables are ordered by ID, certainty tables by Epoch.
        ' EditOrderStatement then appends the symbol, date and individual keys that the side's
        ' network mode needs.
        sLoad = "SELECT * FROM ["
        sTable = "] ORDER BY ID ASC"
        sName = "] ORDER BY Epoch ASC"
        oConn.Open()
        sTableName = msUniqueID & "_Winputhidden-L"
        ' Whether the input-hidden table exists decides below whether any long table is
        ' serialized. The other tables are only refreshed when they exist.
        bExistL = oConn.TableExists(sTableName)
        If bExistL Then
            ' The previous cached copy is disposed before it is replaced.
            If Not mdtWihL Is Nothing Then mdtWihL.Dispose()
            sSQL = sLoad & sTableName & sTable & EditOrderStatement(True)
            mdtWihL = oConn.GetDataTable(sSQL, sTableName)
        End If
        sTableName = msUniqueID & "_Winputhidden-S"
        bExistS = oConn.TableExists(sTableName)
        If bExistS Then
            If Not mdtWihS Is Nothing Then mdtWihS.Dispose()
            sSQL = sLoad & sTableName & sTable & EditOrderStatement(False)
            mdtWihS = oConn.GetDataTable(sSQL, sTableName)
        End If
        sTableName = msUniqueID & "_Whiddenhidden-L"
        If oConn.TableExists(sTableName) Then
            If Not mdtWhhL Is Nothing Then mdtWhhL.Dispose()
            sSQL = sLoad & sTableName & sTable & EditOrderStatement(True)
            mdtWhhL = oConn.GetDataTable(sSQL, sTableName)
        End If
        sTableName = msUniqueID & "_Whiddenhidden-S"
        If oConn.TableExists(sTableName) Then
            If Not mdtWhhS Is Nothing Then mdtWhhS.Dispose()
            sSQL = sLoad & sTableName & sTable & EditOrderStatement(False)
            mdtWhhS = oConn.GetDataTable(sSQL, sTableName)
        End If
        sTableName = msUniqueID & "_Whiddenoutput-L"
        If oConn.TableExists(sTableName) Then
            If Not mdtWhoL Is Nothing Then mdtWhoL.Dispose()
            sSQL = sLoad & sTableName & sTable & EditOrderStatement(True)
            mdtWhoL = oConn.GetDataTable(sSQL, sTableName)
        End If
        sTableName = msUniqueID & "_Whiddenoutput-S"
        If oConn.TableExists(sTableName) Then
            If Not mdtWhoS Is Nothing Then mdtWhoS.Dispose()
            sSQL = sLoad & sTableName & sTable & EditOrderStatement(False)
            mdtWhoS = oConn.GetDataTable(sSQL, sTableName)
        End If
        sTableName = msUniqueID & "_Grid-L"
        If oConn.TableExists(sTableName) Then
            If Not mdtGridL Is Nothing Then mdtGridL.Dispose()
            sSQL = sLoad & sTableName & sTable & EditOrderStatement(True)
            mdtGridL = oConn.GetDataTable(sSQL, sTableName)
        End If
        sTableName = msUniqueID & "_Grid-S"
        If oConn.TableExists(sTableName) Then
            If Not mdtGridS Is Nothing Then mdtGridS.Dispose()
            sSQL = sLoad & sTableName & sTable & EditOrderStatement(False)
            mdtGridS = oConn.GetDataTable(sSQL, sTableName)
        End If
        sTableName = msUniqueID & "_Certainty-L"
        If oConn.TableExists(sTableName) Then
            If Not mdtCertaintyL Is Nothing Then mdtCertaintyL.Dispose()
            sSQL = sLoad & sTableName & sName & EditOrderStatement(True)
            mdtCertaintyL = oConn.GetDataTable(sSQL, sTableName)
        End If
        sTableName = msUniqueID & "_Certainty-S"
        If oConn.TableExists(sTableName) Then
            If Not mdtCertaintyS Is Nothing Then mdtCertaintyS.Dispose()
            sSQL = sLoad & sTableName & sName & EditOrderStatement(False)
            mdtCertaintyS = oConn.GetDataTable(sSQL, sTableName)
        End If

        ' Only the flag decides what is written: when the input-hidden table was missing, every
        ' table of that side is written as Nothing, even if an older cached copy exists. The
        ' hidden-hidden table also needs the network's extra layer.
        oData.AddValue("mdtWihL", IIf(bExistL, mdtWihL, Nothing), GetType(DataTable))
        oData.AddValue("mdtWhhL", IIf(bExistL And moLongNN.ExtraLayer, mdtWhhL, Nothing), GetType(DataTable))
        oData.AddValue("mdtWhoL", IIf(bExistL, mdtWhoL, Nothing), GetType(DataTable))
        oData.AddValue("mdtGridL", IIf(bExistL, mdtGridL, Nothing), GetType(DataTable))
        oData.AddValue("mdtCertaintyL", IIf(bExistL, mdtCertaintyL, Nothing), GetType(DataTable))

        oData.AddValue("mdtWihS", IIf(bExistS, mdtWihS, Nothing), GetType(DataTable))
        oData.AddValue("mdtWhhS", IIf(bExistS And moShortNN.ExtraLayer, mdtWhhS, Nothing), GetType(DataTable))
        oData.AddValue("mdtWhoS", IIf(bExistS, mdtWhoS, Nothing), GetType(DataTable))
        oData.AddValue("mdtGridS", IIf(bExistS, mdtGridS, Nothing), GetType(DataTable))
        oData.AddValue("mdtCertaintyS", IIf(bExistS, mdtCertaintyS, Nothing), GetType(DataTable))

        ' The connection is closed before the settings are captured, since the ini snapshot needs
        ' no database.
        oConn.Close()
        oConn.Dispose()
        oConn = Nothing

        ' Settings go into a new in-memory CIni, which is serialized as a single value.
        SaveINISettings(oIni)
        oData.AddValue("oIni", oIni, GetType(CIni))

    End Sub

    ''' <summary>
    ''' Fixed display name of the block; VBAScriptNotifyName returns the same text.
    ''' </summary>
    Public Overrides Function Name() As String
        'If you create another version of this block,
        'change this name to the new version's name here.
        Dim sERR As String = String.Empty

        ' Every public member follows this pattern. The When filter lets FilterNativeException
        ' gather native details into sERR, LogError records the exception, and the member returns
        ' normally instead of throwing; a function returns whatever was assigned before the
        ' failure.
        Try
            Name = "NN Score"
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERR)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERR, False)
        End Try

    End Function

    ''' <summary>
    ''' Builds a short status text: trained or not, then the input count, then the source of the
    ''' target.
    ''' </summary>
    Public Overrides Function Description() As String
        Dim sERR As String = String.Empty
        Dim bLongTrained As Boolean, bShortTrained As Boolean
        Dim bLongTrainedOld As Boolean, bShortTrainedOld As Boolean

        Try
            Dim oConn As CADOConnection
            Dim sDesc As String

            ' Without a database path no check is made, all four flags stay False, and the text
            ' starts with Not Trained.
            If msStrategyPath IsNot Nothing Then
                oConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msStrategyPath)
                oConn.Open()
                ' One call on moLongNN reports both sides and the older-format flags.
                moLongNN.CheckNetworkExistance(oConn, msUniqueID, bLongTrained, bShortTrained, bLongTrainedOld, bShortTrainedOld)
                oConn.Close()
                oConn.Dispose()
            End If

            ' Either side being trained is enough: long trained and short not gives Trained.
            sDesc = CStr(IIf(bLongTrained Or bShortTrained, "", "Not ")) & "Trained" & vbNewLine
            If mcolInputs Is Nothing OrElse mcolInputs.Count = 0 Then
                sDesc = sDesc & "Not Configured"
            Else
                ' Plural only above one input: a count of 1 gives 1 Input, and 3 gives 3 Inputs.
                sDesc = sDesc & mcolInputs.Count & " Input" & CStr(IIf(mcolInputs.Count > 1, "s", "")) & vbNewLine
                ' Precedence of the target source: the N-bar stop, then the next-pivot-point stop,
                ' then the trade plan, and otherwise the orders themselves.
                If moStopNBar.Enabled Then
                    sDesc = sDesc & "N-Bar"
                ElseIf moStopNPP.Enabled Then
                    sDesc = sDesc & "Next Pivot Point"
                ElseIf mbTradePlan Then
                    sDesc = sDesc & "Trade Plan"
                Else
                    sDesc = sDesc & "Orders"
                End If
            End If

            ' The whole text, count included, passes through TL for translation.
            Description = TL(sDesc)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERR)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERR, False)
        End Try

    End Function

    Public Overrides Function LongDescription() As String
        Dim sERR As String = String.Empty

        Try
            LongDescription = "Assings a score to the signal line using neural network technology"
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERR)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERR, False)
        End Try

    End Function

    ''' <summary>
    ''' This block ties itself to no symbol (an empty text) and no timeframe (0).
    ''' </summary>
    Public Overrides ReadOnly Property Symbol() As String
        Get
            Dim sERR As String = String.Empty

            Try
                Symbol = ""
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERR)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERR, False)
            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property Timeframe() As Integer
        Get
            Dim sERR As String = String.Empty

            Try
                Timeframe = 0
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERR)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERR, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Capability flags reported to the host: a single input connection, no tracks, a vote line, no
    ''' filters, and the block may be the last one of a strategy.
    ''' </summary>
    Public Overrides ReadOnly Property AcceptsMultipleConnections() As Boolean
        Get
            Dim sERR As String = String.Empty

            Try
                AcceptsMultipleConnections = False
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERR)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERR, False)
            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property HasTracks() As Boolean
        Get
            Dim sERR As String = String.Empty

            Try
                HasTracks = False
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERR)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERR, False)
            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property HasVote() As Boolean
        Get
            Dim sERR As String = String.Empty

            Try
                HasVote = True
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERR)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERR, False)
            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property HasFilters() As Boolean
        Get
            Dim sERR As String = String.Empty

            Try
                HasFilters = False
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERR)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERR, False)
            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property AllowedAsLastBlock() As Boolean
        Get
            Dim sERR As String = String.Empty

            Try
                AllowedAsLastBlock = True
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERR)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERR, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Training is offered only when retraining or collection is on and more than one input is
    ''' configured; TrainType then decides whether new data are needed.
    ''' </summary>
    Public Overrides ReadOnly Property Trainable() As AlbeTix.enuAITrain
        Get
            Dim sERR As String = String.Empty

            Try
                ' Or and And here do not short-circuit, so mcolInputs.Count is read in every case
                ' and mcolInputs must already be loaded.
                If (mbRetrain Or mbCollect) And (mcolInputs.Count > 1) Then
                    Trainable = TrainType()
                Else
                    Trainable = AlbeTix.enuAITrain.kNo
                End If
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERR)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERR, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Loads without a shared DAO database or connection, so the other overload builds its own
    ''' connection from the path.
    ''' </summary>
    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String)
        Dim sERR As String = String.Empty

        Try
            LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, Nothing, Nothing)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERR)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERR, False)
        End Try

    End Sub

    ''' <summary>
    ''' Loads the block from a strategy database: opens or wraps a connection, prepares and upgrades
    ''' the tables, reads the inputs and networks, applies the settings, and regenerates the input
    ''' scripts.
    ''' </summary>
    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As dao.Database, ByVal oADOConn As JetOleDb.OleDbConnection)
        Dim sERR As String = String.Empty

        Try
            ' Or evaluates both sides. Only when both shared objects are given is the path taken
            ' from the DAO database rather than from sStrategyPath.
            If (oDB Is Nothing Or oADOConn Is Nothing) Then
                msStrategyPath = sStrategyPath
            Else
                msStrategyPath = oDB.Name
            End If

            Dim oConn As CADOConnection
            Dim oIni As CIni
            Dim sVBALibrary As String = System.IO.Path.GetFileNameWithoutExtension(msStrategyPath)
            ' For a database named Alpha.mdb and an ID of B1, the text handed to ScriptNameFix is
            ' Alpha_B1_.
            msVBARootName = OTVBA2008.CIDE.ScriptNameFix(sVBALibrary & "_" & msUniqueID & "_")
            Dim sInputBlock As String = msVBARootName & "Input"

            goProcess.ProcessMajor = TL("Loading: %1: %2", System.IO.Path.GetFileNameWithoutExtension(msStrategyPath), msUniqueID)
            ' The CIni is bound to this block's section through msUniqueID, and it shares the DAO
            ' database when one is given.
            oIni = New CIni(msStrategyPath, msUniqueID, sStrategyPassWord, oDB)
            If (oDB Is Nothing Or oADOConn Is Nothing) Then
                oConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msStrategyPath, sStrategyPassWord)
            Else
                oConn = New CADOConnection(oADOConn)
            End If
            ' A passed-in connection may already be open, so it is opened only when closed.
            If oConn.State = ConnectionState.Closed Then oConn.Open()

            ' Order matters: tables are created before the version upgrade; the upgraded schema is
            ' validated before inputs load, since ValidateTables raises on a mismatch; old scripts
            ' are deleted before new ones are written; and scripts come last because they use the
            ' target script names that ApplySettings loads.
            CreateAllTables(oConn, oIni)
            CheckVersion(oIni, oConn)
            ValidateTables(oConn)
            Call UpdateMeasurements(oConn, msUniqueID, False)
            LoadInputs(oConn)
            Call CStrategyManager.DeleteScriptsOfThisBlock(sVBALibrary, msVBARootName)
            Call InitNetworks(msStrategyPath, oIni)
            Call InitializeNetworksFromDB(oIni)
            ApplySettings(oIni, False)
            Call SaveInputScripts(mdtNNInputs, msVBATargetLong, msVBATargetshort, msVBARootName, sInputBlock, sVBALibrary)

            ' A missing settings date comes back as the fixed default. The first load then stamps
            ' the current time and stores it, so later loads keep that stamp.
            mdSettingsDate = oIni.LoadData("General", "SettingsDate", #1/1/1970#)
            If mdSettingsDate = #1/1/1970# Then
                mdSettingsDate = Now
                oIni.SaveData("General", "SettingsDate", mdSettingsDate)
            End If

            oIni.Dispose()
            oConn.Close()
            oConn.Dispose()
            oConn = Nothing
            oIni.Dispose()
            oIni = Nothing

            ' A fresh load leaves the block clean.
            mbDirty = False
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERR)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERR, False)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the block either to another database (bReSave True) or back to its own profile
    ''' database (False).
    ''' </summary>
    Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)
        Dim sERR As String = String.Empty

        Try
            Dim dt As DataTable
            Dim oConn As CADOConnection
            Dim oIni As CIni = New CIni(sPath, msUniqueID)
            Dim sLoad As String

            oConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sPath)

            goProcess.ProcessMajor = TL("Saving: %1: %2", System.IO.Path.GetFileNameWithoutExtension(sPath), msUniqueID)

            'If the block is dirty, it is very likely also that the measurements, stops and RealTicks changed for this block,
            'which can lead to new network settings. This in term can lead to a need to retrain the networks.
            'Let's cover this base by simply setting the settings date of the block to the current date, as in "now ..."
            If mbDirty Then mdSettingsDate = Now

            ' Resave path: makes sure the tables exist, stamps the version so the next load runs
            ' only the later conversion steps, writes copies of the two in-memory tables, points
            ' both networks at the new path, and copies the cached network tables and the ini.
            If bReSave Then
                'Saving the block for a strategy others as user profile.
                oConn.Open()
                CreateAllTables(oConn, oIni)
                oIni.SaveData("General", "StrategyVersion", "2006 R1")
                oConn.Close()
                'Save Inputs table
                sLoad = "SELECT * FROM [" & msUniqueID & "_NNInputs] ORDER BY Number ASC"
                ' Update receives the copy returned by CopyAdd, and that copy is disposed right
                ' after.
                dt = CADOConnection.CopyAdd(mdtNNInputs)
                oConn.Update(dt, sLoad)
                dt.Dispose()
                dt = Nothing
                'Save Params table
                sLoad = "SELECT * FROM [" & msUniqueID & "_SystemParams] ORDER BY Number ASC, Parameter ASC"
                dt = CADOConnection.CopyAdd(mdtSystemParams)
                oConn.Update(dt, sLoad)
                dt.Dispose()
                dt = Nothing
                'Save Networks
                moLongNN.Path = sPath
                moShortNN.Path = sPath
                Call CopyNetworks(oConn)
                Call SaveINISettings(oIni)
            Else
                'Saving the block for the user profile.
                sLoad = "DELETE * FROM [" & msUniqueID & "_NNInputs]"
                ' Profile path: each table is emptied first and then refilled from the in-memory
                ' copy, so rows removed in memory do not stay behind in the database.
                oConn.Open()
                oConn.ExecuteNonQuery(sLoad)
                oConn.Close()
                'Save Inputs table.
                sLoad = "SELECT * FROM [" & msUniqueID & "_NNInputs] ORDER BY Number ASC"
                dt = CADOConnection.CopyAdd(mdtNNInputs)
                oConn.Update(dt, sLoad)
                dt.Dispose()
                dt = Nothing
                sLoad = "DELETE * FROM [" & msUniqueID & "_SystemParams]"
                oConn.Open()
                oConn.ExecuteNonQuery(sLoad)
                oConn.Close()
                'Save Params table.
                sLoad = "SELECT * FROM [" & msUniqueID & "_SystemParams] ORDER BY Number ASC, Parameter ASC"
                dt = CADOConnection.CopyAdd(mdtSystemParams)
                oConn.Update(dt, sLoad)
                dt.Dispose()
                dt = Nothing

                'Finally, save settings.
                SaveINISettings(oIni)
                ' Settings are read back from what was just saved, this time reinitializing the
                ' stops (True).
                ApplySettings(oIni, True)
            End If

            oConn.Dispose()
            oConn = Nothing
            oIni.Dispose()
            oIni = Nothing
            ' Both paths end with the block marked clean.
            mbDirty = False
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERR)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERR, False)
        End Try

    End Sub

    ''' <summary>
    ''' A plain edit is EditSettingsEx without a finder delegate.
    ''' </summary>
    Public Overrides Function EditSettings(ByVal sProfileName As String, ByVal sStrategyPath As String) As Boolean
        Dim sERR As String = String.Empty

        Try
            EditSettings = EditSettingsEx(sProfileName, sStrategyPath, Nothing)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERR)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERR, False)
        End Try

    End Function

    ''' <summary>
    ''' Shows the configuration form. On OK it takes the form's values, rebuilds the input tables,
    ''' and works out mbDirty from a settings snapshot and the tables' pending changes.
    ''' </summary>
    Public Overrides Function EditSettingsEx(ByVal sProfileName As String, ByVal sPath As String, ByVal delAddParam As DelegateAddStrategyFinderParameter) As Boolean
        Dim delFinderParam As DelegateAddStrategyFinderParameter
        Dim sERR As String = String.Empty

        Try
            Dim bOK As Boolean
            Dim frmConfig As New frmBlockScore
            Dim oNewINI As CIni
            Dim oOrigINI As New CIni

            'Initialize form values.
            oNewINI = New CIni()
            ' Any non-null delegate means a parameter search was requested, which this block
            ' refuses with a message.
            If Not delAddParam Is Nothing Then
                MsgBox(TL("This block does not have any parameters which can be added to a Strategy Wizard experiment."), MsgBoxStyle.Information, TL("Strategy Wizard"))
                EditSettingsEx = False
                Exit Function
            End If

            ' Use needs authorization for at least one of the three market types.
            If Not (modMain.goSecurity.AuthorizedARM2Stocks() Or modMain.goSecurity.AuthorizedARM2Futures() Or modMain.goSecurity.AuthorizedARM2Funds()) Then
                MsgBox(TL("You're not authorized to use NN Score."), MsgBoxStyle.Exclamation, TL("Not Authorized"))
                EditSettingsEx = False
                Exit Function
            End If

            ' Reaching this line means delAddParam is Nothing.
            mdelAddParam = delAddParam

            ' Snapshot of the current settings, used both to reinitialize the networks and, after
            ' OK, to detect changes.
            SaveINISettings(oOrigINI)

            ' Networks are reloaded from the snapshot and this block's scripts removed before the
            ' form opens; the scripts are written again after it closes, whether or not OK was
            ' clicked.
            InitNetworks(sPath, oOrigINI)
            Dim stLibraryName As String = System.IO.Path.GetFileNameWithoutExtension(sPath)
            CStrategyManager.DeleteScriptsOfThisBlock(stLibraryName, msVBARootName)

            If Me.mdelAddParam IsNot Nothing Then
                delFinderParam = New DelegateAddStrategyFinderParameter(AddressOf Me.AddStrategyFinderParameters)
            End If

            frmConfig.Initialize(sPath, msUniqueID, mcolInputs, Me.moStopNBar, moStopNPP, mnTargetType, mbRetrain, mfCutOff, mbShowLongSettings, moLongNN, moShortNN, msVBARootName, msSelectedSymbol, mdSelectedDate, mnSelectedIndividual, mnIgnoreSamples, mbLogScore, mbExtraTargets, mfTargetParameter, msVBATargetLong, msVBATargetshort, mbCollect, mbTargetCutoff, mfTickMultiplier, mnClusterMethod, delFinderParam)

            ' Only an OK result counts as accepted.
            bOK = (frmConfig.ShowDialog = System.Windows.Forms.DialogResult.OK)

            ' Resets requested in the form apply even on Cancel. Clearing matNN then keeps any
            ' earlier trained network from being used for scoring.
            If frmConfig.NNResetLong Then moLongNN.ResetNetwork()
            If frmConfig.NNResetShort Then moShortNN.ResetNetwork()
            If frmConfig.NNResetLong Or frmConfig.NNResetShort Then matNN = Nothing

            'Save values if user clicked on OK.
            If bOK Then
                frmConfig.GetValues(mcolInputs, moStopNBar, moStopNPP, mnTargetType, mbRetrain, mfCutOff, mbShowLongSettings, moLongNN, moShortNN, msSelectedSymbol, mnIgnoreSamples, msVBATargetLong, msVBATargetshort, mbCollect, mbTargetCutoff, mfTickMultiplier, mdSelectedDate, mnSelectedIndividual, mnClusterMethod)

                Call UpdateAIDataTables(mcolInputs, False, mdtNNInputs, mdtSystemParams)

                ' Dirty detection stops at the first hit: a different ini snapshot, then pending
                ' changes in the inputs table, the parameter table and the dataset. Example: when
                ' only the cutoff changed, the snapshots differ and the table checks are skipped.
                If Not mbDirty Then
                    SaveINISettings(oNewINI)
                    mbDirty = (oOrigINI.CompareTo(oNewINI) <> 0)
                End If

                If Not mbDirty Then
                    mbDirty = (Not mdtNNInputs.GetChanges Is Nothing)
                End If

                If Not mbDirty Then
                    mbDirty = (Not mdtSystemParams.GetChanges Is Nothing)
                End If

                If Not mbDirty Then
                    mbDirty = (Not mdsData.GetChanges Is Nothing)
                End If

            End If

            'Save input scripts.
            Call SaveInputScripts(mdtNNInputs, msVBATargetLong, msVBATargetshort, msVBARootName, msVBARootName & "Input", stLibraryName)

            'Clean up.
            oOrigINI.Dispose()
            oOrigINI = Nothing
            oNewINI.Dispose()
            oNewINI = Nothing
            frmConfig.Dispose()

            'Finally, return local OK variable.
            EditSettingsEx = bOK
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERR)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERR, False)
        End Try

    End Function

    ''' <summary>
    ''' Removes everything the block stored: its own tables, the solver's result tables, and its
    ''' scripts.
    ''' </summary>
    Public Overrides Sub DeleteSettings(ByVal sPath As String)
        Dim sERR As String = String.Empty

        Try
            Dim oConn As CADOConnection

            oConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sPath)
            oConn.Open()
            ' Each drop is guarded by TableExists, so deleting a block whose tables are partly
            ' missing does not raise.
            If oConn.TableExists(Me.msUniqueID & INPUTS_TABLE) Then oConn.ExecuteNonQuery("DROP TABLE [" & msUniqueID & "_NNInputs]")
            If oConn.TableExists(Me.msUniqueID & SYSTEMPARAMS_TABLE) Then oConn.ExecuteNonQuery("DROP TABLE [" & msUniqueID & "_SystemParams]")
            If oConn.TableExists(Me.msUniqueID) Then oConn.ExecuteNonQuery("DROP TABLE [" & msUniqueID & "]") 'This is for the configuration table.
            oConn.Close()
            oConn.Dispose()
            oConn = Nothing

            'This will clean the network tables created by neural network solver project. We have to provide the block's path and uniquie ID for the function to remove.
            OTNeuralNetworkSolver2008.CNeuralNetwork.DeleteResults(sPath, msUniqueID, False)

            ' The script root is rebuilt from sPath the same way LoadSettings builds it, so it
            ' works even when the block was not loaded from this path.
            Dim sVBARoot As String = System.IO.Path.GetFileNameWithoutExtension(sPath)
            msVBARootName = OTVBA2008.CIDE.ScriptNameFix(sVBARoot & "_" & msUniqueID & "_")
            'Delete the VBA script.
            Call CStrategyManager.DeleteScriptsOfThisBlock(sVBARoot, msVBARootName)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERR)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERR, False)
        End Try

    End Sub

    ''' <summary>
    ''' Replaces the timeframe list with one CPeriod per entry, sorted by the CPeriod comparer.
    ''' </summary>
    Public Overrides Sub SetTimeFrames(ByVal nNumPCs As Short, ByRef anPeriodicity() As AlbeTix.enuPeriodicity, ByRef anCompression() As Short)
        Dim sERR As String = String.Empty

        Try
            Dim nCount As Integer
            Dim oPer As OTUtility2008.CPeriod

            ' nNumPCs sets both the loop count and the starting capacity. A duplicate period makes
            ' SortedList.Add throw; that is logged and leaves the list partly filled.
            mcolTimeframes = New SortedList(New CPeriod, nNumPCs)
            For nCount = 0 To nNumPCs - 1
                oPer = New CPeriod(CType(anPeriodicity.GetValue(nCount), AlbeTix.enuPeriodicity), anCompression.GetValue(nCount))
                mcolTimeframes.Add(oPer, oPer)
            Next nCount
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERR)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERR, False)
        End Try

    End Sub

    ''' <summary>
    ''' Lists the names and field types an optimizer may set. Each name must match the key
    ''' SetParameters looks for, including the spelling Ingore Samples.
    ''' </summary>
    Public Overrides Sub GetParameterList(ByVal colList As SortedList)
        Dim sERR As String = String.Empty

        Try
            Dim nCount As Integer

            colList.Add("Cutoff", AlbeTix.enuFieldType.Numeric)
            colList.Add("Ingore Samples", AlbeTix.enuFieldType.Integer)
            colList.Add("Cluster Method", AlbeTix.enuFieldType.Integer)
            colList.Add("Filter Type", AlbeTix.enuFieldType.Boolean)
            colList.Add("Target Calculation", AlbeTix.enuFieldType.Integer)
            colList.Add("Target", AlbeTix.enuFieldType.Integer)
            colList.Add("Target Number of Bars", AlbeTix.enuFieldType.Integer)
            colList.Add("Target NPP Term", AlbeTix.enuFieldType.Integer)
            colList.Add("Symbol Network", AlbeTix.enuFieldType.Boolean)
            colList.Add("Dynamic Network", AlbeTix.enuFieldType.Boolean)
            colList.Add("Dynamic Step", AlbeTix.enuFieldType.Integer)
            colList.Add("Cluster Network", AlbeTix.enuFieldType.Boolean)
            colList.Add("Number of Individuals", AlbeTix.enuFieldType.Integer)
            colList.Add("Number of Bars", AlbeTix.enuFieldType.Integer)
            colList.Add("Samples Out of Range", AlbeTix.enuFieldType.Integer)
            colList.Add("Iterations", AlbeTix.enuFieldType.Integer)
            colList.Add("Precision", AlbeTix.enuFieldType.Integer)
            colList.Add("Long Transfer Function", AlbeTix.enuFieldType.Integer)
            colList.Add("Short Transfer Function", AlbeTix.enuFieldType.Integer)
            colList.Add("Long Hidden Neurons", AlbeTix.enuFieldType.Integer)
            colList.Add("Short Hidden Neurons", AlbeTix.enuFieldType.Integer)
            colList.Add("Long Hidden Neurons EL", AlbeTix.enuFieldType.Integer)
            colList.Add("Short Hidden Neurons EL", AlbeTix.enuFieldType.Integer)
            colList.Add("Long Max Samples", AlbeTix.enuFieldType.Integer)
            colList.Add("Short Max Samples", AlbeTix.enuFieldType.Integer)
            colList.Add("Long Extra Layer", AlbeTix.enuFieldType.Boolean)
            colList.Add("Short Extra Layer", AlbeTix.enuFieldType.Boolean)

            'End of unmutable parameters.
            If mcolInputs Is Nothing Then Exit Sub

            'Inputs are mutable, so it makes sense to show them to get customized:
            For nCount = 1 To mcolInputs.Count

                ' Inputs are offered as the booleans Input 1 to Input n; False removes that input
                ' in SetParameters.
                colList.Add("Input " & nCount, AlbeTix.enuFieldType.Boolean)

            Next nCount
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERR)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERR, False)
        End Try

    End Sub

    ''' <summary>
    ''' Applies values chosen by an optimizer, then drops deselected inputs and renumbers the rest,
    ''' deletes old results, saves, and reloads the networks from the database.
    ''' </summary>
    Public Overrides Sub SetParameters(ByVal colList As SortedList)
        Dim sERR As String = String.Empty

        Try
            'As we change parameters, the network has to be re-trained. So go ahead, and set the retrain flag.
            mbRetrain = True

            ' The cutoff is kept as a Single, so fractional values such as 62.5 stay as they are.
            If colList.Contains("Cutoff") Then mfCutOff = CSng(colList.Item("Cutoff"))

            ' With Option Strict Off these assignments convert the list values implicitly.
            If colList.Contains("Ingore Samples") Then mnIgnoreSamples = colList.Item("Ingore Samples")

            If colList.Contains("Cluster Method") Then mnClusterMethod = colList.Item("Cluster Method")

            If colList.Contains("Filter Type") Then mbTargetCutoff = colList.Item("Filter Type")

            If colList.Contains("Target Calculation") Then mnTargetType = colList.Item("Target Calculation")

            ' Target 0 enables only the N-bar stop, 1 only the next-pivot-point stop, and 2
            ' neither, so targets then come from the trade plan or the orders. Any other value
            ' leaves the stops as they were.
            If colList.Contains("Target") Then
                Select Case CInt(colList.Item("Target"))
                    Case 0
                        moStopNBar.Enabled = True
                        moStopNPP.Enabled = False
                    Case 1
                        moStopNBar.Enabled = False
                        moStopNPP.Enabled = True
                    Case 2 'This handles option C.
                        moStopNBar.Enabled = False
                        moStopNPP.Enabled = False
                End Select
            End If

            If colList.Contains("Target Number of Bars") Then
                If Not moStopNBar Is Nothing Then
                    ' Only the first parameter of the N-bar stop is set.
                    If moStopNBar.NumParameters > 0 Then
                        moStopNBar.ParameterValue(0) = colList.Item("Target Number of Bars")
                    End If
                End If
            End If

            If colList.Contains("Target NPP Term") Then
                If Not moStopNPP Is Nothing Then
                    If moStopNPP.NumParameters > 0 Then
                        ' For the pivot stop the Term property is set instead, behind the same
                        ' parameter-count check.
                        moStopNPP.Term = colList.Item("Target NPP Term")
                    End If
                End If
            End If

            If colList.Contains("Symbol Network") Then
                ' Symbol Network True means per-symbol networks, which is Global False. The shared
                ' structural settings are always set on both sides together.
                moLongNN.Global = Not CBool(colList.Item("Symbol Network"))
                moShortNN.Global = Not CBool(colList.Item("Symbol Network"))
            End If

            If colList.Contains("Dynamic Network") Then
                moLongNN.Dynamic = CBool(colList.Item("Dynamic Network"))
                moShortNN.Dynamic = CBool(colList.Item("Dynamic Network"))
            End If

            If colList.Contains("Dynamic Step") Then
                moLongNN.DynamicStep = CInt(colList.Item("Dynamic Step"))
                moShortNN.DynamicStep = CInt(colList.Item("Dynamic Step"))
            End If

            If colList.Contains("Cluster Network") Then
                moLongNN.Cluster = CBool(colList.Item("Cluster Network"))
                moShortNN.Cluster = CBool(colList.Item("Cluster Network"))
            End If

            If colList.Contains("Number of Individuals") Then
                moLongNN.NumIndividuals = colList.Item("Number of Individuals")
                moShortNN.NumIndividuals = colList.Item("Number of Individuals")
            End If

            If colList.Contains("Number of Bars") Then
                moLongNN.BarsPriorTo = colList.Item("Number of Bars")
                moShortNN.BarsPriorTo = colList.Item("Number of Bars")
            End If

            If colList.Contains("Samples Out of Range") Then
                moLongNN.SamplesOutOfRange = colList.Item("Samples Out of Range")
                moShortNN.SamplesOutOfRange = colList.Item("Samples Out of Range")
            End If

            If colList.Contains("Iterations") Then
                moLongNN.Epochs = colList.Item("Iterations")
                moShortNN.Epochs = colList.Item("Iterations")
            End If

            If colList.Contains("Precision") Then
                moLongNN.Precision = colList.Item("Precision")
                moShortNN.Precision = colList.Item("Precision")
            End If

            ' From here each side has its own value.
            If colList.Contains("Long Transfer Function") Then
                moLongNN.TransferFunction = CType(colList.Item("Long Transfer Function"), OTNeuralNetworkSolver2008.CNeuralNetwork.enuTransferFunction)
            End If

            If colList.Contains("Short Transfer Function") Then
                moShortNN.TransferFunction = CType(colList.Item("Short Transfer Function"), OTNeuralNetworkSolver2008.CNeuralNetwork.enuTransferFunction)
            End If

            If colList.Contains("Long Hidden Neurons") Then
                moLongNN.HiddenNeurons = CShort(colList.Item("Long Hidden Neurons"))
            End If

            If colList.Contains("Short Hidden Neurons") Then
                moShortNN.HiddenNeurons = CShort(colList.Item("Short Hidden Neurons"))
            End If

            If colList.Contains("Long Hidden Neurons EL") Then
                moLongNN.HiddenNeuronsTwo = CShort(colList.Item("Long Hidden Neurons EL"))
            End If

            If colList.Contains("Short Hidden Neurons EL") Then
                moShortNN.HiddenNeuronsTwo = CShort(colList.Item("Short Hidden Neurons EL"))
            End If

            If colList.Contains("Long Max Samples") Then
                moLongNN.MaxSamples = CInt(colList.Item("Long Max Samples"))
            End If

            If colList.Contains("Short Max Samples") Then
                moShortNN.MaxSamples = CInt(colList.Item("Short Max Samples"))
            End If

            If colList.Contains("Long Extra Layer") Then
                moLongNN.ExtraLayer = CBool(colList.Item("Long Extra Layer"))
            End If

            If colList.Contains("Short Extra Layer") Then
                moShortNN.ExtraLayer = CBool(colList.Item("Short Extra Layer"))
            End If

            Dim oTypeArray() As TypeInput
            Dim nCount As Integer
            Dim oIni As CIni

            If Not mcolInputs Is Nothing Then

                ' Walks backwards so removing an item does not shift the ones not yet checked:
                ' with four inputs and Input 2 False, inputs 4 and 3 are checked first, then 2 is
                ' removed.
                For nCount = mcolInputs.Count To 1 Step -1
                    If colList.Contains("Input " & nCount) Then
                        If Not CBool(colList.Item("Input " & nCount)) Then mcolInputs.Remove(nCount)
                    End If
                Next nCount

                'Remember new type order.
                ReDim oTypeArray(mcolInputs.Count)

                ' The array is sized with Count, giving indexes 0 to Count; slot 0 stays empty so
                ' the copy is one-based like the Collection.
                For nCount = 1 To mcolInputs.Count
                    oTypeArray(nCount) = mcolInputs.Item(nCount)
                    ' Renumbering closes the gaps: after removing input 2 of 4, the old inputs 3
                    ' and 4 become 2 and 3.
                    oTypeArray(nCount).nNumber = nCount
                Next nCount

                'Empty collection.
                mcolInputs.Clear()

                'Add new order.
                For nCount = 1 To oTypeArray.Length - 1
                    ' After the Collection is cleared, re-adding under the new numbers keeps each
                    ' key equal to nNumber.
                    mcolInputs.Add(oTypeArray(nCount), oTypeArray(nCount).nNumber)
                Next nCount

                ' Input counts for each side are recomputed from the reduced list before the
                ' tables are rebuilt from it. Any change made here invalidates trained networks,
                ' so the stored results are deleted next.
                moLongNN.Inputs = CountInputs(mcolInputs, True)
                moShortNN.Inputs = CountInputs(mcolInputs, False)
                UpdateAIDataTables(mcolInputs, False, mdtNNInputs, mdtSystemParams)
            End If

            'Look for old results and delete them.
            OTNeuralNetworkSolver2008.CNeuralNetwork.DeleteResults(Me.msStrategyPath, Me.msUniqueID, False)

            'If Automatic is checked for long side, update automatic settings.
            If moLongNN.Automatic Then moLongNN.SetAutomaticSettings()

            'If Automatic is checked for short side, update automatic settings.
            If moShortNN.Automatic Then moShortNN.SetAutomaticSettings()

            ' Settings are saved to the profile database first, and the networks are then reloaded
            ' from it through a fresh CIni.
            SaveSettings(msStrategyPath, False)
            oIni = New CIni(msStrategyPath, Me.msUniqueID)
            Call Me.LoadNetworksFromDB(oIni)
            oIni.Dispose()

            mdSettingsDate = Now
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERR)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERR, False)
        End Try

    End Sub

    ''' <summary>
    ''' Draws nothing.
    ''' </summary>
    Public Overrides Sub Plot(ByVal sUniqueID As String, ByVal sName As String, ByVal oDP As AlbeTix.CNSDPBase, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal oSymbol As AlbeTix.INSSymbol, ByVal oResult As AlbeTix.CVotingResultBase, ByVal oSignals As AlbeTix.CVotingSignalsBase, ByVal oPlot As AlbeTix.CSystemPlotExBase, ByVal oDisplaySettings As AlbeTix.INSDisplaySettings)
        Dim sERR As String = String.Empty

        Try
            'Plot function is not currently used.
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERR)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERR, False)
        End Try

    End Sub

    ''' <summary>
    ''' Handles clicks on the vote line; only button 1 does anything.
    ''' </summary>
    Public Overrides Sub ClickVote(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyID As String, ByVal sBlockID As String, ByVal oDP As AlbeTix.CNSDPBase, ByVal oResult As AlbeTix.CVotingResultBase, ByVal oSignals As AlbeTix.CVotingSignalsBase, ByVal oSymbol As AlbeTix.INSSymbol, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String)
        Dim sERR As String = String.Empty

        Try
            'A plain click launches the scoring assistant, a shift click probes the vote.
            If nButton = 1 And nShift = 0 Then
                DoAssistant(oDP, oResult)
                Exit Sub
            End If

            If nButton = 1 And nShift = 1 Then
                DoVoteProbe(oDP, oSignals, lRec, oSymbol, oResult)
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERR)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERR, False)
        End Try

    End Sub

    Public Overrides Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueID As String, ByVal oDP As AlbeTix.CNSDPBase, ByVal oResult As AlbeTix.CVotingResultBase, ByVal oSignals As AlbeTix.CVotingSignalsBase, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal sName As String, ByVal nType As AlbeTix.enuTrackType)
        Dim sERR As String = String.Empty

        Try
            'No track for this block.
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERR)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERR, False)
        End Try

    End Sub

    ''' <summary>
    ''' Releases the inputs table, the parameter table and the dataset relating them; the cached
    ''' network tables are not disposed here.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        Dim sERR As String = String.Empty

        Try
            If Not mdtNNInputs Is Nothing Then
                mdtNNInputs.Dispose()
            End If

            If Not mdtSystemParams Is Nothing Then
                mdtSystemParams.Dispose()
            End If

            If Not mdsData Is Nothing Then
                mdsData.Dispose()
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERR)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERR, False)
        End Try

    End Sub

    ''' <summary>
    ''' Runs one pass of the host's training cycle.
    ''' </summary>
    Public Overrides Sub Analyze(ByVal oDP As AlbeTix.CNSDPBase, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As AlbeTix.TypeAnalyzeSettings, ByVal oSymbol As AlbeTix.INSSymbol, ByVal oResult As AlbeTix.CVotingResultBase, ByRef oSignals As AlbeTix.CVotingSignalsBase)
        Dim sERR As String = String.Empty

        Try
            Dim nPass As AlbeTix.enuNeuralNetworkPass = tSettings.nPass

            ' With collection and retraining both off, a collect pass becomes a score pass, so a
            ' trained block keeps scoring while the host runs its collection cycle.
            If Not mbCollect AndAlso (Not mbRetrain And nPass = AlbeTix.enuNeuralNetworkPass.kNNCollect) Then
                nPass = AlbeTix.enuNeuralNetworkPass.kNNScore
            End If

            ' Returns when fewer than two inputs exist, or when neither collection nor retraining
            ' is on and the pass is not scoring; in that second case only scoring runs.
            If (mcolInputs.Count < 2) Or (Not (mbCollect Or mbRetrain) And nPass <> AlbeTix.enuNeuralNetworkPass.kNNScore) Then Exit Sub

            Select Case nPass
                Case AlbeTix.enuNeuralNetworkPass.kNNInitialize
                    InitializeDataCollection()

                Case AlbeTix.enuNeuralNetworkPass.kNNTrainSymbol
                    TrainPerSymbol(oSymbol)

                Case AlbeTix.enuNeuralNetworkPass.kNNCollect
                    PerformDataCollection(oDP, lStartRec, lNumRec, tSettings, oSymbol, oResult, oSignals)

                Case AlbeTix.enuNeuralNetworkPass.kNNPrepare
                    'No action in this pass.

                Case AlbeTix.enuNeuralNetworkPass.kNNTrain
                    Train()

                Case AlbeTix.enuNeuralNetworkPass.kNNScore
                    ' From Analyze no probe is passed, so the three probe outputs are not used.
                    Score(oDP, lStartRec, lNumRec, tSettings, oSignals, nPeriodicity, oSymbol, 0, 0, 0, Nothing)

            End Select
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERR)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERR, False)
        End Try

    End Sub

    ''' <summary>
    ''' Script notifications carry the block name and are switched off.
    ''' </summary>
    Public Overrides ReadOnly Property VBAScriptNotifyName() As String
        Get
            Dim sERR As String = String.Empty

            Try
                VBAScriptNotifyName = Name()
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERR)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERR, False)
            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property VBAScriptNotifyPriority() As AlbeTix.enumNotifyPriority
        Get
            Dim sERR As String = String.Empty

            Try
                VBAScriptNotifyPriority = enumNotifyPriority.NOTIFY_DO_NOT_NOTIFY
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERR)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERR, False)
            End Try

        End Get
    End Property

    Public Overrides Sub VBAScriptDeleted(ByVal nType As AlbeTix.enumVBAScriptType, ByVal sProgID As String)
        Dim sERR As String = String.Empty

        Try
            'Do nothing.
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERR)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERR, False)
        End Try

    End Sub

    Public Overrides Sub VBAScriptChanged(ByRef anType() As AlbeTix.enumVBAScriptType, ByRef asProgID() As String)
        Dim sERR As String = String.Empty

        Try
            'Do nothing.
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERR)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERR, False)
        End Try

    End Sub

    Public Overrides Sub VBAScriptChangedFinalCall()
        Dim sERR As String = String.Empty

        Try
            'Do nothing.
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERR)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERR, False)
        End Try

    End Sub

    ''' <summary>
    ''' Sets up the stops and the input collection, then reads the block-level settings from the
    ''' ini. Each default applies when its key is missing.
    ''' </summary>
    Private Sub ApplySettings(ByVal oIni As OTUtility2008.CIni, ByVal bInitStops As Boolean)
        'This method does not handle any errors on its own and simply dumps everything in the caller.

        InitStops(oIni, msStrategyPath, moTradePlans, moStops, moStopNBar, moStopNPP, mbTradePlan, bInitStops)
        ' The input collection is rebuilt from the two tables, so they must be loaded first.
        InitInputs(mdtNNInputs, mdtSystemParams, False, mcolInputs)

        ' Defaults: cutoff 0, score-based cutoff, tick multiplier 1, retraining on, collection
        ' off, and gross profit percent as the target.
        mfCutOff = oIni.LoadData("ScoreCutoff", "Value", 0.0)
        mbTargetCutoff = oIni.LoadData("TargetCutoff", "Value", False)
        mfTickMultiplier = oIni.LoadData("Settings", "TickMultiplier", 1)

        mbRetrain = oIni.LoadData("Train", "Value", True)
        mbCollect = oIni.LoadData("Samples", "Collect", False)
        mnTargetType = oIni.LoadData("TargetType", "Value", CInt(OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuProfitPctGross))
        ' Start today and end at the fixed early date form the inverted default range, which
        ' collection widens.
        mdTrainDateStart = oIni.LoadData("Samples", "StartDate", Today)
        mdTrainDateEnd = oIni.LoadData("Samples", "EndDate", #1/1/1970#)
        mbShowLongSettings = oIni.LoadData("Settings", "ShowLong", True)

        mbExtraTargets = oIni.LoadData("Research", "ExtraTargets", False)
        mfTargetParameter = oIni.LoadData("Settings", "TargetParameter", 20)
        msVBATargetLong = oIni.LoadData("Settings", "VBATargetLong", "")
        msVBATargetshort = oIni.LoadData("Settings", "VBATargetShort", "")
        mnClusterMethod = oIni.LoadData("Settings", "ClusterMethod", enuClusterMethod.enuAverage)

    End Sub

    ''' <summary>
    ''' Checks that both block tables have the columns, types, keys and field counts the create
    ''' methods produce.
    ''' </summary>
    Private Sub ValidateTables(ByVal oConn As OTUtility2008.CADOConnection)
        Dim bOK As Boolean

        ' Results are combined with And, which does not short-circuit, so every check runs.
        bOK = oConn.FieldTypeCheck(msUniqueID & INPUTS_TABLE, "Number", OleDb.OleDbType.Integer, 0, True, False, Nothing)
        bOK = bOK And oConn.FieldTypeCheck(msUniqueID & INPUTS_TABLE, "Measurement", OleDb.OleDbType.WChar, 255, True, False, Nothing)
        bOK = bOK And oConn.FieldTypeCheck(msUniqueID & INPUTS_TABLE, "Symbol", OleDb.OleDbType.WChar, 255, True, False, Nothing)
        bOK = bOK And oConn.FieldTypeCheck(msUniqueID & INPUTS_TABLE, "Tolerance", OleDb.OleDbType.Integer, 0, True, False, Nothing)
        bOK = bOK And oConn.FieldTypeCheck(msUniqueID & INPUTS_TABLE, "Signal", OleDb.OleDbType.Integer, 0, True, False, Nothing)
        bOK = bOK And oConn.FieldTypeCheck(msUniqueID & INPUTS_TABLE, "Type", OleDb.OleDbType.Integer, 0, True, False, Nothing)
        bOK = bOK And oConn.PrimaryKeyCheck(msUniqueID & INPUTS_TABLE, "Number")
        ' Six fields here and four below match the CREATE statements.
        bOK = bOK And oConn.NumFieldCheck(msUniqueID & INPUTS_TABLE, 6)

        bOK = bOK And oConn.FieldTypeCheck(msUniqueID & SYSTEMPARAMS_TABLE, "Number", OleDb.OleDbType.Integer, 0, True, False, Nothing)
        bOK = bOK And oConn.FieldTypeCheck(msUniqueID & SYSTEMPARAMS_TABLE, "Parameter", OleDb.OleDbType.Integer, 0, True, False, Nothing)
        bOK = bOK And oConn.FieldTypeCheck(msUniqueID & SYSTEMPARAMS_TABLE, "ParameterName", OleDb.OleDbType.WChar, 255, True, False, Nothing)
        bOK = bOK And oConn.FieldTypeCheck(msUniqueID & SYSTEMPARAMS_TABLE, "Value", OleDb.OleDbType.Single, 0, True, False, Nothing)
        bOK = bOK And oConn.PrimaryKeyCheck(msUniqueID & SYSTEMPARAMS_TABLE, "Number", "Parameter")
        bOK = bOK And oConn.NumFieldCheck(msUniqueID & SYSTEMPARAMS_TABLE, 4)

        ' Raises instead of returning, so LoadSettings stops before loading inputs and logs the
        ' error.
        If Not bOK Then Err.Raise(-1, "CBlockScoring.ValidateTables", "The strategy database has an incorrect schema, and cannot be loaded!")
    End Sub

    ''' <summary>
    ''' Creates only the tables that are missing, so existing data are kept.
    ''' </summary>
    Private Sub CreateAllTables(ByVal oConn As OTUtility2008.CADOConnection, ByVal oIni As OTUtility2008.CIni)
        'These methods do not handle any errors on their own and simply dump everything in the caller.

        If Not oConn.TableExists(msUniqueID & INPUTS_TABLE) Then CreateNNInputsTable(oConn)
        If Not oConn.TableExists(msUniqueID & SYSTEMPARAMS_TABLE) Then CreateSystemParamsTable(oConn)

    End Sub

    ''' <summary>
    ''' Creates the long or short sample table: fixed columns Rec, Symbol, Date, TargetDate and
    ''' Target, then Input1 to InputN. Example: two inputs add Input1 and Input2. Rec is the key;
    ''' SaveDataToTable numbers rows after the stored count.
    ''' </summary>
    Private Sub CreateDataTable(ByVal nNumInputs As Integer, ByVal bLong As Boolean)
        Dim oADOConnection As CADOConnection
        Dim sSQL As String
        Dim nCount As Integer

        ' Opens its own connection on msStrategyPath.
        oADOConnection = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msStrategyPath)
        sSQL = "CREATE TABLE [" & msUniqueID & CStr(IIf(bLong, "_Data-L", "_Data-S"))
        sSQL = sSQL & "] ([Rec]                  INT NOT NULL, " & _
                      "[Symbol]                TEXT(255) NOT NULL, " & _
                      "[Date]                  DATE NOT NULL, " & _
                      "[TargetDate]            DATE NOT NULL, " & _
                      "[Target]                FLOAT NOT NULL, "

        ' Column names follow the same numbering SaveDataToTable uses in its INSERT.
        For nCount = 1 To nNumInputs
            sSQL = sSQL & "[Input" & nCount & "]   FLOAT NOT NULL, "
        Next nCount

        sSQL = sSQL & "Primary Key ([Rec]))"

        oADOConnection.Open()
        oADOConnection.ExecuteNonQuery(sSQL)
        oADOConnection.Close()
        oADOConnection.Dispose()
        oADOConnection = Nothing

    End Sub

    ''' <summary>
    ''' The schema must stay in step with ValidateTables: six fields keyed by Number.
    ''' </summary>
    Private Sub CreateNNInputsTable(ByVal oConn As OTUtility2008.CADOConnection)
        Dim sSQL As String

        sSQL = "CREATE TABLE [" & Me.msUniqueID & "_NNInputs] "
        sSQL = sSQL & "([Number]             INT NOT NULL, " & _
                      "[Measurement]         TEXT(255) NOT NULL, " & _
                      "[Symbol]              TEXT(255) NOT NULL, " & _
                      "[Tolerance]           INT NOT NULL, " & _
                      "[Signal]              INT NOT NULL, " & _
                      "[Type]                INT NOT NULL, " & _
                      "Primary Key ([Number]))"

        oConn.ExecuteNonQuery(sSQL)

    End Sub

    ''' <summary>
    ''' Composite key: one row per input Number and parameter index.
    ''' </summary>
    Private Sub CreateSystemParamsTable(ByVal oConn As OTUtility2008.CADOConnection)
        Dim sSQL As String

        sSQL = "CREATE TABLE [" & Me.msUniqueID & "_SystemParams] "
        sSQL = sSQL & "([Number]             INT NOT NULL, " & _
                      "[Parameter]           INT NOT NULL, " & _
                      "[ParameterName]       TEXT(255) NOT NULL, " & _
                      "[Value]               SINGLE NOT NULL, " & _
                      "Primary Key ([Number], [Parameter]))"

        oConn.ExecuteNonQuery(sSQL)

    End Sub

    ''' <summary>
    ''' Replaces the stored parameter rows of one named indicator: it deletes every row with that
    ''' name, then inserts one row per parameter index with its name and value. SQLFixup prepares
    ''' quoted text, and NumericToUS writes numbers with a dot whatever the regional settings.
    ''' </summary>
    Private Sub AddInputParameter(ByVal oConnection As OTUtility2008.CADOConnection, ByVal oIndicator As AlbeTix.INSPlottable, ByVal sName As String)
        Dim nCount As Integer
        Dim sSQL As String
        Dim fValue As Single

        'Delete parameters with the same Name.
        sSQL = "DELETE FROM [" & msUniqueID & "_Parameters] WHERE [Name]='" & OTUtility2008.SQLFixup(sName) & "'"
        oConnection.ExecuteNonQuery(sSQL)

        'Insert parameters.
        For nCount = 0 To oIndicator.NumParameters - 1
            fValue = oIndicator.ParameterValue(nCount)
            sSQL = "INSERT INTO [" & msUniqueID & "_Parameters] ([Name], [Parameter], [ParameterName], [Value]) " & _
                   "VALUES ('" & OTUtility2008.SQLFixup(sName) & "', " & nCount & ", '" & OTUtility2008.SQLFixup(oIndicator.ParameterName(nCount)) & "', " & OTUtility2008.NumericToUS(fValue) & ")"
            oConnection.ExecuteNonQuery(sSQL)
        Next nCount

    End Sub

    ''' <summary>
    ''' Replaces the in-memory input tables and their relation with fresh copies read in Number
    ''' order.
    ''' </summary>
    Private Sub LoadInputs(ByVal oConnection As OTUtility2008.CADOConnection)
        'Clear existing data.
        If Not mdtNNInputs Is Nothing Then
            mdtNNInputs.Dispose()
        End If

        If Not mdtSystemParams Is Nothing Then
            mdtSystemParams.Dispose()
        End If

        If Not mdsData Is Nothing Then
            mdsData.Dispose()
        End If

        'Create new relationship.
        mdtNNInputs = oConnection.GetDataTable("SELECT * FROM [" & msUniqueID & "_NNInputs] ORDER BY Number ASC", msUniqueID & INPUTS_TABLE)
        mdtSystemParams = oConnection.GetDataTable("SELECT * FROM [" & msUniqueID & "_SystemParams] ORDER BY Number ASC, Parameter ASC", msUniqueID & SYSTEMPARAMS_TABLE)
        ' The relation on Number ties each input row to its parameter rows.
        mdsData = OTUtility2008.CADOConnection.ConnectTables("Parameters", mdtNNInputs, "Number", mdtSystemParams, "Number")

    End Sub

    ''' <summary>
    ''' Makes sure both networks exist, points them at msStrategyPath, and loads their settings from
    ''' oIni. Existing network objects are reused.
    ''' </summary>
    Private Sub InitNetworks(ByVal sPath As String, ByVal oIni As OTUtility2008.CIni)
        'This method initializes short and long networks without the potential retrieval of actual weight matrices.

        If moLongNN Is Nothing Then
            moLongNN = New OTNeuralNetworkSolver2008.CNeuralNetwork
        End If

        moLongNN.Path = msStrategyPath
        LoadINISettings(moLongNN, oIni, True)

        If moShortNN Is Nothing Then
            moShortNN = New OTNeuralNetworkSolver2008.CNeuralNetwork
        End If

        moShortNN.Path = msStrategyPath
        LoadINISettings(moShortNN, oIni, False)

    End Sub

    ''' <summary>
    ''' Copies network settings from the ini into oNN. Keys with a Long or Short suffix are per
    ''' side; the rest are shared and read identically into both networks. It also sets several
    ''' block fields.
    ''' </summary>
    Public Sub LoadINISettings(ByRef oNN As OTNeuralNetworkSolver2008.CNeuralNetwork, ByVal oIni As OTUtility2008.CIni, ByVal bLong As Boolean)
        'Loads neural network settings from an ini file or selected section using OTUtility2008.CIni.
        Dim sERR As String = String.Empty

        Try
            Dim sSuffix As String

            ' sSuffix picks keys such as HiddenNeuronsLong or HiddenNeuronsShort.
            sSuffix = IIf(bLong, "Long", "Short")

            oNN.Automatic = oIni.LoadData("Settings", "Automatic" & sSuffix, True)
            oNN.Inputs = oIni.LoadData("Settings", "Inputs" & sSuffix, 0)
            oNN.ExtraLayer = oIni.LoadData("Settings", "ExtraLayer" & sSuffix, False)
            oNN.TransferFunction = oIni.LoadData("Settings", "TransferFunction" & sSuffix, 0)
            oNN.HiddenNeurons = oIni.LoadData("Settings", "HiddenNeurons" & sSuffix, 10)
            oNN.HiddenNeuronsTwo = oIni.LoadData("Settings", "HiddenNeuronsExtra" & sSuffix, 10)
            oNN.MaxSamples = oIni.LoadData("Settings", "MaxSamples" & sSuffix, 1000)
            ' From here the keys carry no suffix, so both networks receive the same values.
            oNN.Epochs = oIni.LoadData("Convergence", "Epochs", 300)
            oNN.Precision = oIni.LoadData("Convergence", "Precision", 1)
            oNN.TrainFor = oIni.LoadData("Settings", "TrainFor", 0)
            oNN.BackTest = oIni.LoadData("TrainPeriod", "BackTest", True)
            oNN.BarsPriorTo = oIni.LoadData("TrainPeriod", "NumBars", 1000)
            oNN.LastDate = oIni.LoadData("TrainPeriod", "LastDate", Today)
            oNN.Global = oIni.LoadData("Settings", "Global", True)
            oNN.Dynamic = oIni.LoadData("Settings", "Dynamic", False)
            oNN.DynamicStep = oIni.LoadData("Settings", "DynamicStep", CInt(OTNeuralNetworkSolver2008.CNeuralNetwork.enuDynamicStepType.enuQuarterlyFirst))
            oNN.Cluster = oIni.LoadData("Settings", "Cluster", False)
            oNN.NumIndividuals = oIni.LoadData("Settings", "NumIndividuals", 10)
            oNN.SamplesOutOfRange = oIni.LoadData("Preprocessing", "RescalingRange", 10)
            oNN.Manual = oIni.LoadData("Settings", "Manual", False)

            ' Selection fields are read only when the mode uses them, so the others keep their
            ' previous values.
            If Not oNN.Global Then msSelectedSymbol = oIni.LoadData("Settings", "ShowSymbol", "")
            If oNN.Dynamic Then mdSelectedDate = oIni.LoadData("Settings", "ShowDate", #1/1/1970#)
            If oNN.Cluster Then mnSelectedIndividual = oIni.LoadData("Settings", "ShowIndividual", 0)

            ' These block fields are written on every call, so the last network loaded sets them.
            mnIgnoreSamples = oIni.LoadData("Settings", "IgnoreNewSamples", 0)
            mbLogScore = oIni.LoadData("Settings", "LogScore", False)
            msVBATargetLong = oIni.LoadData("Settings", "VBATargetLong", "")
            msVBATargetshort = oIni.LoadData("Settings", "VBATargetShort", "")
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERR)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERR, False)
        End Try

    End Sub

    ''' <summary>
    ''' Mirror of LoadINISettings plus the block fields. Shared keys are written from moLongNN only,
    ''' so after a reload both networks take the long side's value: a short network with 500 epochs
    ''' and a long one with 300 both come back with 300.
    ''' </summary>
    Friend Sub SaveINISettings(ByVal oIni As OTUtility2008.CIni)
        'Saves neural network settings to an ini file or selected section using OTUtility2008.CIni.
        Call SaveStop(oIni, moStopNBar)
        Call SaveStop(oIni, moStopNPP)
        oIni.SaveData("ScoreCutoff", "Value", mfCutOff)
        oIni.SaveData("TargetCutoff", "Value", mbTargetCutoff)
        oIni.SaveData("Settings", "TickMultiplier", mfTickMultiplier)
        oIni.SaveData("Train", "Value", mbRetrain)
        oIni.SaveData("Samples", "Collect", mbCollect)
        oIni.SaveData("TargetType", "Value", CInt(mnTargetType))
        oIni.SaveData("Samples", "StartDate", mdTrainDateStart)
        oIni.SaveData("Samples", "EndDate", mdTrainDateEnd)
        oIni.SaveData("Settings", "ShowLong", mbShowLongSettings)
        ' A symbol of Nothing is stored as an empty text.
        oIni.SaveData("Settings", "ShowSymbol", CStr(IIf(msSelectedSymbol Is Nothing, "", msSelectedSymbol)))
        oIni.SaveData("Settings", "ShowDate", mdSelectedDate)
        oIni.SaveData("Settings", "ShowIndividual", mnSelectedIndividual)
        oIni.SaveData("Settings", "IgnoreNewSamples", mnIgnoreSamples)
        oIni.SaveData("Research", "ExtraTargets", mbExtraTargets)
        oIni.SaveData("Settings", "TargetParameter", mfTargetParameter)
        oIni.SaveData("Settings", "AutomaticLong", moLongNN.Automatic)
        oIni.SaveData("Settings", "AutomaticShort", moShortNN.Automatic)
        oIni.SaveData("Settings", "TrainFor", CInt(moLongNN.TrainFor))
        oIni.SaveData("Settings", "InputsLong", CInt(moLongNN.Inputs))
        oIni.SaveData("Settings", "InputsShort", CInt(moShortNN.Inputs))
        oIni.SaveData("Settings", "ExtraLayerLong", moLongNN.ExtraLayer)
        oIni.SaveData("Settings", "ExtraLayerShort", moShortNN.ExtraLayer)
        oIni.SaveData("Settings", "TransferFunctionLong", CInt(moLongNN.TransferFunction))
        oIni.SaveData("Settings", "TransferFunctionShort", CInt(moShortNN.TransferFunction))
        oIni.SaveData("Settings", "HiddenNeuronsLong", CInt(moLongNN.HiddenNeurons))
        oIni.SaveData("Settings", "HiddenNeuronsShort", CInt(moShortNN.HiddenNeurons))
        oIni.SaveData("Settings", "HiddenNeuronsExtraLong", CInt(moLongNN.HiddenNeuronsTwo))
        oIni.SaveData("Settings", "HiddenNeuronsExtraShort", CInt(moShortNN.HiddenNeuronsTwo))
        oIni.SaveData("Settings", "MaxSamplesLong", moLongNN.MaxSamples)
        oIni.SaveData("Settings", "MaxSamplesShort", moShortNN.MaxSamples)
        oIni.SaveData("Convergence", "Epochs", moLongNN.Epochs)
        oIni.SaveData("Convergence", "Precision", moLongNN.Precision)
        oIni.SaveData("TrainPeriod", "BackTest", moLongNN.BackTest)
        oIni.SaveData("TrainPeriod", "NumBars", moLongNN.BarsPriorTo)
        oIni.SaveData("TrainPeriod", "LastDate", moLongNN.LastDate)
        oIni.SaveData("Settings", "Global", moLongNN.Global)
        oIni.SaveData("Settings", "Dynamic", moLongNN.Dynamic)
        oIni.SaveData("Settings", "DynamicStep", CInt(moLongNN.DynamicStep))
        oIni.SaveData("Settings", "Cluster", moLongNN.Cluster)
        oIni.SaveData("Settings", "NumIndividuals", moLongNN.NumIndividuals)
        oIni.SaveData("Preprocessing", "RescalingRange", moLongNN.SamplesOutOfRange)
        oIni.SaveData("Settings", "LogScore", mbLogScore)
        oIni.SaveData("Settings", "VBATargetLong", msVBATargetLong)
        oIni.SaveData("Settings", "VBATargetShort", msVBATargetshort)
        oIni.SaveData("Settings", "ClusterMethod", CInt(mnClusterMethod))
        ' The settings date lets a later load tell when the settings last changed.
        oIni.SaveData("General", "SettingsDate", mdSettingsDate)

    End Sub

    ''' <summary>
    ''' Writes the cached network tables into the database behind oConn, creating each side's tables
    ''' first, with the same ordering used when they were read.
    ''' </summary>
    Private Sub CopyNetworks(ByVal oConn As OTUtility2008.CADOConnection)
        Dim dt As DataTable
        Dim sSelect As String
        Dim sEpoch As String
        Dim sList As String
        Dim sLoad As String

        sSelect = "SELECT * FROM [" & msUniqueID
        sList = "] ORDER BY ID ASC"
        sEpoch = "] ORDER BY Epoch ASC"

        If Not mdtWihL Is Nothing Then 'Check for mdtWihL will do, Because if this is here, mdtWhoL will also be here.
            oConn.Open()
            ' The connection is opened only around table creation.
            moLongNN.CreateAllTables(oConn, True, msUniqueID)
            oConn.Close()

            sLoad = sSelect & "_Winputhidden-L" & sList & EditOrderStatement(True)
            dt = OTUtility2008.CADOConnection.CopyAdd(mdtWihL)
            oConn.Update(dt, sLoad)
            If Not dt Is Nothing Then dt.Dispose() : dt = Nothing
        End If

        If Not mdtWihS Is Nothing Then 'Check for mdtWihS will do, Because if this is here, mdtWhoS will also be here.
            oConn.Open()
            moShortNN.CreateAllTables(oConn, False, msUniqueID)
            oConn.Close()

            sLoad = sSelect & "_Winputhidden-S" & sList & EditOrderStatement(False)
            dt = OTUtility2008.CADOConnection.CopyAdd(mdtWihS)
            oConn.Update(dt, sLoad)
            If Not dt Is Nothing Then dt.Dispose() : dt = Nothing
        End If

        ' The hidden-hidden, output, grid and certainty tables are written only when their cached
        ' copies exist, into the tables created above.
        If Not mdtWhhL Is Nothing Then
            sLoad = sSelect & "_Whiddenhidden-L" & sList & EditOrderStatement(True)
            dt = OTUtility2008.CADOConnection.CopyAdd(mdtWhhL)
            oConn.Update(dt, sLoad)
            If Not dt Is Nothing Then dt.Dispose() : dt = Nothing
        End If

        If Not mdtWhhS Is Nothing Then
            sLoad = sSelect & "_Whiddenhidden-S" & sList & EditOrderStatement(False)
            dt = OTUtility2008.CADOConnection.CopyAdd(mdtWhhS)
            oConn.Update(dt, sLoad)
            If Not dt Is Nothing Then dt.Dispose() : dt = Nothing
        End If

        If Not mdtWhoL Is Nothing Then
            sLoad = sSelect & "_Whiddenoutput-L" & sList & EditOrderStatement(True)
            dt = OTUtility2008.CADOConnection.CopyAdd(mdtWhoL)
            oConn.Update(dt, sLoad)
            If Not dt Is Nothing Then dt.Dispose() : dt = Nothing
        End If

        If Not mdtWhoS Is Nothing Then
            sLoad = sSelect & "_Whiddenoutput-S" & sList & EditOrderStatement(False)
            dt = OTUtility2008.CADOConnection.CopyAdd(mdtWhoS)
            oConn.Update(dt, sLoad)
            If Not dt Is Nothing Then dt.Dispose() : dt = Nothing
        End If

        'Save grid.
        If Not mdtGridL Is Nothing Then
            sLoad = sSelect & "_Grid-L" & sList & EditOrderStatement(True)
            dt = OTUtility2008.CADOConnection.CopyAdd(mdtGridL)
            oConn.Update(dt, sLoad)
            If Not dt Is Nothing Then dt.Dispose() : dt = Nothing
        End If

        If Not mdtGridS Is Nothing Then
            sLoad = sSelect & "_Grid-S" & sList & EditOrderStatement(False)
            dt = OTUtility2008.CADOConnection.CopyAdd(mdtGridS)
            oConn.Update(dt, sLoad)
            If Not dt Is Nothing Then dt.Dispose() : dt = Nothing
        End If

        'Save certainty chart data.
        If Not mdtCertaintyL Is Nothing Then
            ' Certainty tables are ordered by Epoch rather than ID.
            sLoad = sSelect & "_Certainty-L" & sEpoch & EditOrderStatement(True)
            dt = OTUtility2008.CADOConnection.CopyAdd(mdtCertaintyL)
            oConn.Update(dt, sLoad)
            If Not dt Is Nothing Then dt.Dispose() : dt = Nothing
        End If

        If Not mdtCertaintyS Is Nothing Then
            sLoad = sSelect & "_Certainty-S" & sEpoch & EditOrderStatement(False)
            dt = OTUtility2008.CADOConnection.CopyAdd(mdtCertaintyS)
            oConn.Update(dt, sLoad)
            If Not dt Is Nothing Then dt.Dispose() : dt = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Builds extra ORDER BY keys so rows of per-symbol, dynamic or cluster networks sort by
    ''' symbol, date and individual after the leading key. Example: a long network that is per
    ''' symbol and dynamic gives , Symbol ASC, Date ASC.
    ''' </summary>
    Private Function EditOrderStatement(ByVal bLong As Boolean) As String
        Dim sOrder As String = ""

        If bLong Then
            If Not moLongNN.Global Then sOrder = sOrder & ", Symbol ASC"
            If moLongNN.Dynamic Then sOrder = sOrder & ", Date ASC"
            If moLongNN.Cluster Then sOrder = sOrder & ", Individual"
        Else
            If Not moShortNN.Global Then sOrder = sOrder & ", Symbol ASC"
            If moShortNN.Dynamic Then sOrder = sOrder & ", Date ASC"
            If moShortNN.Cluster Then sOrder = sOrder & ", Individual"
        End If

        Return sOrder

    End Function

    ''' <summary>
    ''' Counts the rows in one side's sample table. It returns True only when the table is missing,
    ''' which callers take as a request to create it. nSamples is 0 then, and also when TrainFor
    ''' excludes the side.
    ''' </summary>
    Private Function CountSamples(ByVal bLong As Boolean, ByRef nSamples As Integer) As Boolean
        'This method does not handle any errors on its own and simply dumps everything in the caller.

        Dim bExist As Boolean
        Dim oConn As OTUtility2008.CADOConnection
        Dim oDB As dao.Database
        Dim oRS As dao.Recordset
        Dim sSQL As String
        Dim sTable As String

        'Check for filters and do use them.
        If bLong Then
            ' Both branches read moLongNN.TrainFor.
            If moLongNN.TrainFor = OTNeuralNetworkSolver2008.CNeuralNetwork.enuTrainFor.enuTrainShort Then
                nSamples = 0
                Return False
            End If

            sTable = msUniqueID & "_Data-L"
        Else
            If moLongNN.TrainFor = OTNeuralNetworkSolver2008.CNeuralNetwork.enuTrainFor.enuTrainLong Then
                nSamples = 0
                Return False
            End If

            sTable = msUniqueID & "_Data-S"
        End If

        'First step - Check Connection then whether table exists before doing the rest.
        oConn = New OTUtility2008.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msStrategyPath)
        ' Existence is checked over OLE DB, and the count is read through DAO.
        oConn.Open()
        bExist = oConn.TableExists(sTable)
        oConn.Close()
        oConn.Dispose()
        oConn = Nothing

        'Second step - get count if table exists.
        If Not bExist Then
            nSamples = 0
            ' A missing table gives zero samples and True.
            Return True
        End If

        oDB = goDBEngine.OpenDatabase(msStrategyPath, False, False)
        sSQL = "SELECT COUNT(*) AS RecNum FROM [" & sTable & "]"
        oRS = oDB.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenDynaset)
        ' The count of an existing table; the result is False even when that count is 0.
        nSamples = oRS.Fields("RecNum").Value
        oRS.Close()
        oDB.Close()
        oDB = Nothing

        Return False

    End Function

    ''' <summary>
    ''' Drops the sample tables that hold no rows, long first, then short.
    ''' </summary>
    Private Sub RemoveEmptyTables()
        'Attempt to remove empty data tables.
        Call RemoveEmptyDataTable(True)
        Call RemoveEmptyDataTable(False)

    End Sub

    ''' <summary>
    ''' Drops one side's sample table when CountSamples finds no rows in it.
    ''' </summary>
    Private Sub RemoveEmptyDataTable(ByVal bLong As Boolean)
        Dim bExist As Boolean
        Dim nSamples As Integer
        Dim sTable As String
        Dim oConn As OTUtility2008.CADOConnection

        sTable = msUniqueID & CStr(IIf(bLong, "_Data-L", "_Data-S"))
        oConn = New OTUtility2008.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msStrategyPath)
        oConn.Open()
        bExist = oConn.TableExists(sTable)
        oConn.Close()
        If bExist Then
            ' CountSamples also reports 0 when TrainFor excludes this side, so that side's table
            ' is dropped even if it has rows.
            CountSamples(bLong, nSamples)
            If nSamples <= 0 Then
                oConn.Open()
                oConn.ExecuteNonQuery("DROP TABLE [" & sTable & "]")
                oConn.Close()
            End If
        End If
        oConn.Dispose()

    End Sub

    ''' <summary>
    ''' For dynamic networks, cuts the collected range into training windows at each DynamicStep
    ''' boundary and stores one matNN entry per window.
    ''' </summary>
    Private Sub InitializeDynamicBoundaries(ByVal oDP As AlbeTix.CNSDPBase)
        Dim dDate As Date
        Dim dNextDate As Date
        Dim dToday As Date
        Dim bNewOne As Boolean
        Dim nRec As Integer
        Dim nCount As Integer

        'This is for actual network trained.
        If moLongNN.Dynamic Then
            ' An empty or inverted range, such as before any collection, builds no windows.
            If mdTrainDateStart >= mdTrainDateEnd Then Exit Sub

            dDate = mdTrainDateStart
            dToday = Today

            ' If the existing windows already cover the range nothing is rebuilt; otherwise the
            ' walk starts from the earlier of the two start dates.
            If Not matNN Is Nothing Then
                If matNN.Length <> 0 AndAlso matNN(0).StartDataCollection <> Date.MinValue Then
                    If matNN(0).StartDataCollection <= mdTrainDateStart AndAlso matNN(matNN.Length - 1).EndAnalysis >= mdTrainDateEnd Then
                        'Already initiated
                        Exit Sub
                    Else
                        If mdTrainDateStart > matNN(0).StartDataCollection AndAlso matNN(0).StartDataCollection <> Date.MinValue Then
                            dDate = matNN(0).StartDataCollection
                        End If
                    End If
                End If
            End If

            ' Walks the trade dates up to today, comparing each date with the next trade date.
            Do While dDate < dToday
                dNextDate = oDP.TradePeriod(oDP.Periodicity, oDP.Compression).NextTradeDate(dDate)

                ' Boundary rules: daily when the day changes; weekly when the weekday number
                ' drops, as from Friday (5) to Monday (1); monthly when the day number drops, as
                ' from 31 to 1; quarterly and semiannual add a month test on the next date; yearly
                ' when the year grows.
                Select Case moLongNN.DynamicStep
                    Case OTNeuralNetworkSolver2008.CNeuralNetwork.enuDynamicStepType.enuDaily
                        bNewOne = (dDate.DayOfYear <> dNextDate.DayOfYear)
                    Case OTNeuralNetworkSolver2008.CNeuralNetwork.enuDynamicStepType.enuWeekly
                        bNewOne = (dDate.DayOfWeek > dNextDate.DayOfWeek)
                    Case OTNeuralNetworkSolver2008.CNeuralNetwork.enuDynamicStepType.enuMonthlyFirst
                        bNewOne = (dDate.Day > dNextDate.Day)
                    Case OTNeuralNetworkSolver2008.CNeuralNetwork.enuDynamicStepType.enuQuarterlyFirst
                        bNewOne = (dDate.Day > dNextDate.Day) And ((dNextDate.Month = 1) Or (dNextDate.Month = 4) Or (dNextDate.Month = 7) Or (dNextDate.Month = 10))
                    Case OTNeuralNetworkSolver2008.CNeuralNetwork.enuDynamicStepType.enuSemiannualFirst
                        bNewOne = (dDate.Day > dNextDate.Day) And ((dNextDate.Month = 1) Or (dNextDate.Month = 7))
                    Case OTNeuralNetworkSolver2008.CNeuralNetwork.enuDynamicStepType.enuYearlyFirst
                        bNewOne = (dDate.Year < dNextDate.Year)
                End Select

                If bNewOne Then
                    ' nCount starts at 0, so entries are written from the start of the array,
                    ' which grows by one per boundary.
                    ReDim Preserve matNN(nCount)
                    matNN(nCount) = New OTNeuralNetworkSolver2008.CDynamicClusterNetwork

                    nRec = oDP.FindRecordByDate(dNextDate)
                    ' A window's data start BarsPriorTo bars before the boundary, clipped to the
                    ' first record: with BarsPriorTo 1000, a boundary at record 1200 starts at
                    ' record 200, and one at record 600 starts at record 0.
                    matNN(nCount).StartDataCollection = oDP.Date(System.Math.Max(nRec - moLongNN.BarsPriorTo, 0))
                    ' The window's data end at the last date before the boundary.
                    matNN(nCount).EndDataCollection = dDate
                    ' Analysis runs to the end of training until the next boundary shortens it.
                    matNN(nCount).EndAnalysis = mdTrainDateEnd
                    If nCount > 0 Then
                        ' Chains the windows: the previous window's analysis now ends where this
                        ' window's data end.
                        matNN(nCount - 1).EndAnalysis = dDate
                    End If

                    nCount = nCount + 1
                End If

                dDate = dNextDate
            Loop
        End If

    End Sub

    ''' <summary>
    ''' Decides whether a dynamic network needs new data. It returns kData when a step boundary has
    ''' passed since the latest trained window and kNo otherwise; non-dynamic networks, or an empty
    ''' matNN, always give kData.
    ''' </summary>
    Private Function TrainType() As AlbeTix.enuAITrain
        Dim bNewOne As Boolean
        Dim nDay As Integer
        Dim dDate As Date
        Dim dTarget As Date
        Dim dToday As Date
        Dim j As Integer

        ' Any non-dynamic setup is always offered a data pass.
        If moLongNN Is Nothing OrElse (Not moLongNN.Dynamic) Then Return AlbeTix.enuAITrain.kData
        If matNN Is Nothing OrElse matNN.Length = 0 Then Return AlbeTix.enuAITrain.kData

        ' Starts from the first window's end, then takes the latest end among the windows trained
        ' on either side.
        dDate = matNN(0).EndDataCollection
        For j = 1 To matNN.Length - 1
            If matNN(j).EndDataCollection > dDate AndAlso (matNN(j).TrainedLong Or matNN(j).TrainedShort) Then
                dDate = matNN(j).EndDataCollection
            End If
        Next j

        'Compare last trained date and Today.
        dToday = Today
        ' A latest end after today means nothing new is due.
        If dToday < dDate Then Return AlbeTix.enuAITrain.kNo

        'Check whether a new step boundary was passed since the last training.
        dTarget = dDate.AddDays(1)
        ' Days are walked from the day after the latest end; nDay counts the days already passed
        ' and starts at 0.
        Do While dTarget.Date <= dToday.Date
            ' Example, weekly, latest end a Friday: the next Sunday has nDay 1 and fails nDay >=
            ' 7; the Sunday after has nDay 8 and passes, giving kData. Daily passes on the first
            ' day after.
            Select Case moLongNN.DynamicStep
                Case OTNeuralNetworkSolver2008.CNeuralNetwork.enuDynamicStepType.enuDaily
                    bNewOne = True
                Case OTNeuralNetworkSolver2008.CNeuralNetwork.enuDynamicStepType.enuWeekly
                    bNewOne = (nDay >= 7) AndAlso (dTarget.DayOfWeek = DayOfWeek.Sunday)
                Case OTNeuralNetworkSolver2008.CNeuralNetwork.enuDynamicStepType.enuMonthlyFirst
                    bNewOne = (nDay >= 28) AndAlso (dTarget.Day = 1)
                Case OTNeuralNetworkSolver2008.CNeuralNetwork.enuDynamicStepType.enuQuarterlyFirst
                    bNewOne = ((nDay >= 28) AndAlso (dTarget.Day = 1)) And ((dTarget.Month = 1) Or (dTarget.Month = 4) Or (dTarget.Month = 7) Or (dTarget.Month = 10))
                Case OTNeuralNetworkSolver2008.CNeuralNetwork.enuDynamicStepType.enuSemiannualFirst
                    bNewOne = ((nDay >= 28) AndAlso (dTarget.Day = 1)) And ((dTarget.Month = 1) Or (dTarget.Month = 7))
                Case OTNeuralNetworkSolver2008.CNeuralNetwork.enuDynamicStepType.enuYearlyFirst
                    bNewOne = (nDay >= 365) AndAlso (dTarget.DayOfYear = 1)
            End Select

            ' The first boundary found ends the search.
            If bNewOne Then Return AlbeTix.enuAITrain.kData

            'Move on
            dTarget = dTarget.AddDays(1)
            nDay += 1

        Loop

        Return AlbeTix.enuAITrain.kNo

    End Function

    ''' <summary>
    ''' Reloads both networks' settings, then the trained networks into matNN.
    ''' </summary>
    Private Sub InitializeNetworksFromDB(ByVal oIni As OTUtility2008.CIni)
        'In addition to initializing the structure, this sub initializes the long and short networks.
        LoadINISettings(moLongNN, oIni, True)
        LoadINISettings(moShortNN, oIni, False)
        'Get existing networks from the database.
        Call LoadNetworksFromDB(oIni)
    End Sub

    ''' <summary>
    ''' Rebuilds matNN from the trained tables: one entry per combination of training date, symbol
    ''' and cluster individual, each with its own long and short network loaded with the matching
    ''' weights. When nothing is trained, matNN is left untouched.
    ''' </summary>
    Public Sub LoadNetworksFromDB(ByVal oIni As OTUtility2008.CIni)
        Dim sERR As String = String.Empty
        Dim laStartDataCollection() As Date
        Dim laIndividual() As Integer
        Dim lasSymbol() As String
        Dim bDynamic As Boolean
        Dim bCluster As Boolean
        Dim bExistLong As Boolean, bExistShort As Boolean
        Dim bPrevExistLong As Boolean, bPrevExistShort As Boolean
        Dim bGlobal As Boolean
        Dim dtEndDataCollection As Date
        Dim dtCertaintyL As DataTable
        Dim dtCertaintyS As DataTable
        Dim dtWhoL As DataTable
        Dim dtWhoS As DataTable
        Dim dtGridL As DataTable
        Dim dtGridS As DataTable
        Dim dtWihL As DataTable
        Dim dtWihS As DataTable
        Dim nDate As Integer
        Dim nSymbol As Integer
        Dim nIndividual As Integer
        Dim nNetCounter As Integer
        Dim nLongCount As Integer
        Dim nClusterCount As Integer
        Dim nShortCount As Integer
        Dim oConn As OTUtility2008.CADOConnection
        Dim sSymbol As String

        Try
            ' Each count is 1 when its mode is off, so a plain global network gives a single
            ' entry.
            nLongCount = 1
            nShortCount = 1
            nClusterCount = 1

            'Get actual networks.
            oConn = New OTUtility2008.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msStrategyPath)
            oConn.Open()
            ' One call on moLongNN reports whether each side has trained tables.
            Call moLongNN.CheckNetworkExistance(oConn, msUniqueID, bExistLong, bExistShort, bPrevExistLong, bPrevExistShort)

            If Not (bExistLong Or bExistShort) Then
                oConn.Close()
                oConn.Dispose()
                Exit Sub
            End If

            'Check for dynamic/cluster networks. Long and short networks share the same structure.
            If moLongNN.Dynamic Then
                ' For dynamic networks, the length of the stored date array sets nLongCount.
                bDynamic = moLongNN.GetTrainedNets(oConn, msUniqueID, OTNeuralNetworkSolver2008.CNeuralNetwork.enuNetworkType.kDynamicNN, Nothing, laStartDataCollection, Nothing)
                If bDynamic Then nLongCount = laStartDataCollection.Length
            End If

            If Not moLongNN.Global Then
                ' For per-symbol networks, the symbol list sets nShortCount, which here counts
                ' symbols.
                bGlobal = moLongNN.GetTrainedNets(oConn, msUniqueID, OTNeuralNetworkSolver2008.CNeuralNetwork.enuNetworkType.kGlobalNN, lasSymbol, Nothing, Nothing)
                If bGlobal Then nShortCount = lasSymbol.Length
            End If

            If moLongNN.Cluster Then
                bCluster = moLongNN.GetTrainedNets(oConn, msUniqueID, OTNeuralNetworkSolver2008.CNeuralNetwork.enuNetworkType.kClusteringNN, Nothing, Nothing, laIndividual)
                If bCluster Then nClusterCount = laIndividual.Length
            End If

            'Load DataTables.
            If bExistLong Then
                ' Both sides' tables are read through moLongNN with the side flag; a failed read
                ' leaves matNN as it was.
                If Not moLongNN.LoadDataTables(oConn, True, Me.msUniqueID, dtWihL, dtWhoL, dtGridL, dtCertaintyL) Then
                    oConn.Close()
                    oConn.Dispose()
                    Exit Sub
                End If
            End If

            If bExistShort Then
                If Not moLongNN.LoadDataTables(oConn, False, Me.msUniqueID, dtWihS, dtWhoS, dtGridS, dtCertaintyS) Then
                    oConn.Close()
                    oConn.Dispose()
                    Exit Sub
                End If
            End If

            'It is important to resize the matNN array to the proper size.
            ReDim matNN(nLongCount * nShortCount * nClusterCount - 1)

            ' The size is the product of the three counts: 3 dates, 2 symbols and 5 individuals
            ' give 30 entries. Dates are the outer loop, so entry (nDate * nShortCount + nSymbol)
            ' * nClusterCount + nIndividual holds that key, and later dates sit at higher indexes,
            ' which LoadLocalNetwork's backward scan relies on.
            For nDate = 0 To nLongCount - 1
                ' When a mode is off its key stays at its default value, and LoadNetwork receives
                ' it as is.
                If bDynamic Then dtEndDataCollection = laStartDataCollection(nDate)

                For nSymbol = 0 To nShortCount - 1
                    ' bGlobal is True here when a per-symbol list was read, so each entry gets its
                    ' symbol.
                    If bGlobal Then sSymbol = lasSymbol(nSymbol)

                    For nIndividual = 0 To nClusterCount - 1
                        'It is important to initialize each object in the array.
                        matNN(nNetCounter) = New OTNeuralNetworkSolver2008.CDynamicClusterNetwork

                        'Long network properties
                        If bExistLong Then
                            matNN(nNetCounter).LongNeuralNetwork = New OTNeuralNetworkSolver2008.CNeuralNetwork
                            Call Me.LoadINISettings(matNN(nNetCounter).LongNeuralNetwork, oIni, True)
                            ' TrainedLong records whether weights were found for this key.
                            matNN(nNetCounter).TrainedLong = matNN(nNetCounter).LongNeuralNetwork.LoadNetwork(dtWihL, dtWhoL, dtGridL, dtCertaintyL, sSymbol, dtEndDataCollection, nIndividual)
                        End If

                        'Short network properties
                        If bExistShort Then
                            matNN(nNetCounter).ShortNeuralNetwork = New OTNeuralNetworkSolver2008.CNeuralNetwork
                            Call Me.LoadINISettings(matNN(nNetCounter).ShortNeuralNetwork, oIni, False)
                            matNN(nNetCounter).TrainedShort = matNN(nNetCounter).ShortNeuralNetwork.LoadNetwork(dtWihS, dtWhoS, dtGridS, dtCertaintyS, sSymbol, dtEndDataCollection, nIndividual)
                        End If

                        matNN(nNetCounter).Individual = nIndividual
                        matNN(nNetCounter).Symbol = sSymbol
                        matNN(nNetCounter).EndDataCollection = dtEndDataCollection
                        nNetCounter = nNetCounter + 1
                    Next nIndividual
                Next nSymbol
            Next nDate

            oConn.Close()
            oConn.Dispose()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERR)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERR, False)
        End Try

    End Sub

    ''' <summary>
    ''' Prepares a collection run: reinitializes the stops, deletes old results unless samples are
    ''' kept between runs, and refreshes the sample counts.
    ''' </summary>
    Private Sub InitializeDataCollection()
        'Initializes data collection for the long and short sides.
        Dim oIni As CIni

        'Configure stops.
        oIni = New CIni(msStrategyPath, msUniqueID)
        Call InitStops(oIni, msStrategyPath, moTradePlans, moStops, moStopNBar, moStopNPP, mbTradePlan, True)
        oIni.Dispose()
        oIni = Nothing

        If Not mbCollect Then
            ' Dropping results here is what makes each run start from empty tables when collection
            ' is off.
            Call OTNeuralNetworkSolver2008.CNeuralNetwork.DeleteResults(msStrategyPath, msUniqueID, moLongNN.Dynamic)
        End If

        'Count existing samples.
        Call CountSamples(True, mnLongSamples)
        Call CountSamples(False, mnShortSamples)
        ' With no stored samples the date range is reset to its inverted default, so
        ' PerformDataCollection sets it afresh.
        If mnLongSamples = 0 And mnShortSamples = 0 Then
            mdTrainDateStart = Today
            mdTrainDateEnd = #1/1/1970#
        End If
    End Sub

    ''' <summary>
    ''' Collects samples for one symbol. CountSamples returns True only for a missing table, which
    ''' is then created with that side's input count; the data are then written, the collected date
    ''' range widened, and the dynamic windows rebuilt.
    ''' </summary>
    Private Sub PerformDataCollection(ByVal oDP As AlbeTix.CNSDPBase, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal tSettings As AlbeTix.TypeAnalyzeSettings, ByVal oSymbol As AlbeTix.INSSymbol, ByVal oResult As AlbeTix.CVotingResultBase, ByVal oSignals As AlbeTix.CVotingSignalsBase)
        Dim nStartRec As Integer
        Dim nNumRec As Integer

        'Create data table for long side.
        If CountSamples(True, mnLongSamples) Then CreateDataTable(CountInputs(mcolInputs, True), True)

        'Create data table for short side.
        If CountSamples(False, mnShortSamples) Then CreateDataTable(CountInputs(mcolInputs, False), False)

        'Collect prediction target and data.
        Call CollectData(oDP, oSymbol, lStartRec, lNumRec, tSettings, oSignals, oResult)

        ' The training period is recomputed here to widen the stored range; CollectData computes
        ' the same period for itself.
        Call GetTrainingPeriod(False, Nothing, moLongNN, oDP, lStartRec, lNumRec, tSettings, nStartRec, nNumRec)

        ' Dynamic networks load from record 0 to lNumRec, so the range follows the whole load;
        ' otherwise only the training window counts. Example: nStartRec 100 and nNumRec 50 compare
        ' the dates at records 100 and 149.
        If moLongNN.Dynamic Then
            If oDP.Date(0) < mdTrainDateStart Then mdTrainDateStart = oDP.Date(0)
            If lNumRec > 0 Then
                If oDP.Date(lNumRec - 1) > mdTrainDateEnd Then mdTrainDateEnd = oDP.Date(lNumRec - 1)
            End If
        Else
            If oDP.Date(nStartRec) < mdTrainDateStart Then mdTrainDateStart = oDP.Date(nStartRec)
            If nNumRec > 0 Then
                If oDP.Date(nStartRec + nNumRec - 1) > mdTrainDateEnd Then mdTrainDateEnd = oDP.Date(nStartRec + nNumRec - 1)
            End If
        End If

        ' Windows are rebuilt after the range is widened.
        Call InitializeDynamicBoundaries(oDP)

    End Sub

    ''' <summary>
    ''' Trains networks for one symbol as soon as its data are collected; this applies only to
    ''' per-symbol networks.
    ''' </summary>
    Private Sub TrainPerSymbol(ByVal oSymbol As AlbeTix.INSSymbol)
        'Train networks per symbol rather than waiting for the block cycle to finish.
        Dim bTrained As Boolean
        Dim oConn As OTUtility2008.CADOConnection
        Dim oIni As CIni
        Dim oProcessForm As OTNeuralNetworkSolver2008.frmNNRun
        Dim sSymbol As String

        ' Collecting without retraining only gathers samples.
        If mbCollect AndAlso Not mbRetrain Then Exit Sub

        If Not moLongNN.Global Then
            sSymbol = oSymbol.Symbol 'The commodity must be replaced with the dynamic symbol.
            ' Options on futures use their commodity, which is the key stored with per-symbol
            ' networks.
            If oSymbol.SymbolType = enuSymbolType.OptionsOnFutures Then sSymbol = oSymbol.GetString("Commodity")

            oConn = New OTUtility2008.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msStrategyPath)
            oConn.Open()
            ' Symbols already trained are skipped, so each symbol is trained once.
            bTrained = moLongNN.IsTrainedSymbol(oConn, msUniqueID, sSymbol)
            oConn.Close()
            oConn.Dispose()

            'Don't train if already trained.
            If bTrained Then Exit Sub

            oIni = New CIni(msStrategyPath, msUniqueID)
            InitNetworks(msStrategyPath, oIni)

            'Start the training process.
            oProcessForm = New OTNeuralNetworkSolver2008.frmNNRun
            oProcessForm.Show()
            ' The solver form trains for this symbol, given matNN, both template networks, and the
            ' input types each side uses.
            oProcessForm.Run(msUniqueID, sSymbol, matNN, moLongNN, moShortNN, GetInputTypes(mcolInputs, True), GetInputTypes(mcolInputs, False), Not mbLogScore)
            oProcessForm.Dispose()

            'Save output.
            oIni.SaveData("Samples", "StartDate", mdTrainDateStart)
            oIni.SaveData("Samples", "EndDate", mdTrainDateEnd)
            ' Sample counts are stored as 0.
            oIni.SaveData("Samples", "NumLong", 0)
            oIni.SaveData("Samples", "NumShort", 0)
            oIni.Dispose()
            oIni = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Trains global networks after all symbols are collected, then removes empty sample tables and
    ''' compacts the database whatever the network mode.
    ''' </summary>
    Private Sub Train()
        'Train neural networks.
        Dim oIni As CIni
        Dim bExistLong As Boolean
        Dim bPrevExistLong As Boolean
        Dim bExistShort As Boolean
        Dim bPrevExistShort As Boolean
        Dim oConn As OTUtility2008.CADOConnection
        Dim oProcessForm As OTNeuralNetworkSolver2008.frmNNRun

        ' Collecting without retraining skips training but still reaches neither cleanup step
        ' below.
        If mbCollect AndAlso Not mbRetrain Then Exit Sub

        If moLongNN.Global Then
            oIni = New CIni(msStrategyPath, msUniqueID)
            InitNetworks(msStrategyPath, oIni)

            'Start the training process.
            oProcessForm = New OTNeuralNetworkSolver2008.frmNNRun
            oProcessForm.Show()
            oProcessForm.Run(msUniqueID, Nothing, matNN, moLongNN, moShortNN, GetInputTypes(mcolInputs, True), GetInputTypes(mcolInputs, False), Not mbLogScore)
            oProcessForm.Dispose()

            'Check which networks were trained.
            oConn = New OTUtility2008.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msStrategyPath)
            oConn.Open()
            moLongNN.CheckNetworkExistance(oConn, msUniqueID, bExistLong, bExistShort, bPrevExistLong, bPrevExistShort)
            oConn.Close()
            oConn.Dispose()

            ' Only when a trained network exists is retraining switched off and the run's date
            ' range and sample counts saved; the networks are then reloaded from the database.
            If bExistLong Or bExistShort Then
                'After checking the existence, save the output of training results to the .ini file.
                InitNetworks(msStrategyPath, oIni)
                mbRetrain = False
                oIni.SaveData("Train", "Value", mbRetrain)
                oIni.SaveData("Samples", "StartDate", mdTrainDateStart)
                oIni.SaveData("Samples", "EndDate", mdTrainDateEnd)
                oIni.SaveData("Samples", "NumLong", mnLongSamples)
                oIni.SaveData("Samples", "NumShort", mnShortSamples)
                InitializeNetworksFromDB(oIni)
            End If
            oIni.Dispose()
            oIni = Nothing
        End If

        ' Runs for per-symbol networks too, since those were trained earlier in TrainPerSymbol.
        Call RemoveEmptyTables()
        DBCompact(msStrategyPath)

    End Sub

    ''' <summary>
    ''' Fills the target values and bars in trade for records nStartRec to nStartRec + nNumRec - 1.
    ''' The arrays are sized from index 0, so earlier slots stay 0.
    ''' </summary>
    Private Sub CalculateTarget(ByVal bLong As Boolean, ByVal oDP As AlbeTix.COTDPBase, ByVal oSymbol As AlbeTix.INSSymbol, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByRef afTarget() As Single, ByRef anBarsInTrade() As Integer, ByVal tSettings As AlbeTix.TypeAnalyzeSettings, ByVal oResult As AlbeTix.CVotingResultBase, ByVal anLongScore() As Short, ByVal anShortScore() As Short)
        Dim nRec As Integer

        'Initialize arguments.
        ReDim anBarsInTrade(nStartRec + nNumRec - 1)
        ReDim afTarget(nStartRec + nNumRec - 1)
        For nRec = nStartRec To nStartRec + nNumRec - 1
            CalculateTargetPerRecord(bLong, oDP, oSymbol, nRec, anBarsInTrade, afTarget, tSettings, oResult, anLongScore, anShortScore)
        Next

    End Sub

    ''' <summary>
    ''' Measures the trade that starts at nRec and turns it into one target value according to
    ''' mnTargetType.
    ''' </summary>
    Private Sub CalculateTargetPerRecord(ByVal bLong As Boolean, ByVal oDP As AlbeTix.COTDPBase, ByVal oSymbol As AlbeTix.INSSymbol, ByVal nRec As Integer, ByRef anBarsInTrade() As Integer, ByRef afTarget() As Single, ByVal tSettings As AlbeTix.TypeAnalyzeSettings, ByVal oResult As AlbeTix.CVotingResultBase, ByVal anLongScore() As Short, ByVal anShortScore() As Short)
        Dim nExitRec As Integer
        Dim oOrder As AlbeTix.COrderStrategy

        If Not GetTargetOrders(bLong, nRec, oDP, oSymbol, mbTradePlan, moTradePlans, moStops, tSettings, oResult, anLongScore, anShortScore, nExitRec, oOrder) Then
            ' No trade for this record gives NaN, which FormatData drops.
            afTarget(nRec) = Single.NaN
            Exit Sub
        End If

        ' Stored as the offset from nRec to the exit; FormatData adds it to nRec to find the
        ' target date and to check that the exit lies inside the loaded range.
        anBarsInTrade(nRec) = nExitRec

        Select Case mnTargetType
            Case OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuProfitPctGross
                afTarget(nRec) = oOrder.fProfitPctGross
            Case OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuAPR
                afTarget(nRec) = oOrder.fAPR
            Case OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuBinary
                ' Binary: 1 for a profitable trade, 0 otherwise, break-even included.
                afTarget(nRec) = IIf(oOrder.fProfitPctGross > 0, 1, 0)
            Case OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuSignalLoss
                afTarget(nRec) = SignalToNoiseRatio(bLong, nRec, nExitRec, oDP)
            Case OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuExcursion
                afTarget(nRec) = Excursion(bLong, nRec, nExitRec, oOrder.fProfitPctGross, oDP)
            Case OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuProfitLoss
                afTarget(nRec) = WildersRisk(bLong, nRec, nExitRec, oDP)
            Case OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuRange
                afTarget(nRec) = Range(nRec, nExitRec, oDP, mfTargetParameter)
            Case OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuNetRange
                afTarget(nRec) = NetRange(nRec, nExitRec, oDP, mfTargetParameter)
            Case OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuDirectionChanges
                afTarget(nRec) = RangeSignChanges(nRec, nExitRec, oDP)
            Case OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuVariance
                afTarget(nRec) = DirectionChanges(nRec, nExitRec, oDP)
            Case OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuHurst
                afTarget(nRec) = HurstExponent(nRec, nExitRec, oDP, mfTargetParameter)
            Case OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuVBA
                afTarget(nRec) = VBATarget(bLong, nRec, nExitRec, oDP, msVBARootName)
            Case OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuTicks
                ' Ticks: price change divided by the tick size, sign-flipped for shorts, with
                ' mfTargetParameter as divisor when the tick size is 0. Example: entry 100.00,
                ' exit 100.50 and tick 0.25 give 2 for a long and -2 for a short.
                afTarget(nRec) = (oOrder.fExitValue - oOrder.fEntryValue) / CDbl(IIf(oDP.TickSize <> 0, oDP.TickSize, mfTargetParameter)) * CInt(IIf(bLong, 1, -1))
            Case OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuTicksPositive
                ' Positive ticks: as above but floored at 0, so the short example gives 0.
                afTarget(nRec) = Math.Max(0, (oOrder.fExitValue - oOrder.fEntryValue) / CDbl(IIf(oDP.TickSize <> 0, oDP.TickSize, mfTargetParameter)) * CInt(IIf(bLong, 1, -1)))
        End Select

    End Sub

    ''' <summary>
    ''' Computes the score and predicted target of each record for one side. Each record runs every
    ''' matching network (all individuals for clusters), turns the output into a 0 to 100 score or
    ''' raw units, combines individuals by mnClusterMethod, and is logged when requested.
    ''' </summary>
    Private Sub AssignScore(ByVal bLong As Boolean, ByVal oDP As AlbeTix.INSDP, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal anVotedSig As System.Array, ByVal anVotedRec As System.Array, ByRef anScore() As Short, ByRef afPrediction() As Single, ByVal afData(,) As Single, ByVal oSymbol As AlbeTix.INSSymbol, ByRef oSignals As AlbeTix.INSVotingSignals, ByVal tSettings As AlbeTix.TypeAnalyzeSettings)
        Dim afActualScore() As Single
        Dim afActualTarget() As Single
        Dim afInputs() As Single
        Dim anInputSignal() As Integer
        Dim dNetworkEndDate As Date
        Dim fClusterPrediction As Single, fCluster As Single, fNNValue As Single, fNNScore As Single
        Dim nIndividual As Integer
        Dim nNumSigToAvg As Integer
        Dim nNoOfInputs As Integer
        Dim nRec As Integer
        Dim nVotedRecCount As Integer
        Dim oNN As OTNeuralNetworkSolver2008.CNeuralNetwork

        'In case of cluster networks, the score is averaged over all individuals.
        nNumSigToAvg = 1
        ' Cluster networks run once per individual.
        If moLongNN.Cluster Then nNumSigToAvg = moLongNN.NumIndividuals

        'Prepare input array.
        nNoOfInputs = CountInputs(mcolInputs, bLong)
        ' Sized one larger than the input count; PerformRescale fills slots from 0.
        ReDim afInputs(nNoOfInputs)

        'Load information into a data array.
        anInputSignal = GetSignalTypes(mcolInputs)

        'Initializes output new dimensions.
        ReDim afPrediction(nStartRec + nNumRec - 1)
        ReDim anScore(nStartRec + nNumRec - 1)

        ' Actual targets for the log are computed only for non-cluster networks; with clusters
        ' those arrays stay zero.
        If mbLogScore And Not moLongNN.Cluster Then CalculateActualScore(oDP, nStartRec + nNumRec - 1, oSymbol, tSettings, Nothing, bLong, anScore, afActualTarget, afActualScore)
        If mbLogScore And moLongNN.Cluster Then
            ReDim afActualTarget(nStartRec + nNumRec - 1)
            ReDim afActualScore(nStartRec + nNumRec - 1)
        End If

        For nRec = nStartRec To nStartRec + nNumRec - 1
            fCluster = 0 'Summation of score for each cluster network at current rec.
            fClusterPrediction = 0 'Summation of prediction for each cluster network at current rec.
            fNNScore = 0 'Score value assigned by the networks.
            nVotedRecCount = 0

            For nIndividual = 0 To nNumSigToAvg - 1
                'Run score calculation for each selected individual.
                oNN = LoadLocalNetwork(bLong, oSymbol, oDP.Date(nRec), nIndividual, dNetworkEndDate)
                ' With no network for this symbol, date and individual, the record keeps score 0.
                If Not oNN Is Nothing Then
                    anScore(nRec) = 0
                    ' When the range check is on and an input is out of range, the network is not
                    ' run and the record keeps score 0.
                    If PerformRescale(oNN, afData, bLong, nRec, afInputs) Then
                        ' An output between 0 and 1 becomes a score: 0.734 gives 73.4. NaN becomes
                        ' 0 and is not counted as a valid output.
                        fNNValue = oNN.RunNetwork(afInputs) * 100
                        If Single.IsNaN(fNNValue) Then
                            fNNValue = 0
                        Else
                            'The network returns a value between 0 and 1.
                            afPrediction(nRec) = oNN.InvRescale(fNNValue / 100, oNN.Inputs)
                            'Clip the score only for targets that are not raw values.
                            If mnTargetType <> OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuRange _
                            And mnTargetType <> OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuNetRange _
                            And mnTargetType <> OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuDirectionChanges _
                            And mnTargetType <> OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuVariance _
                            And mnTargetType <> OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuHurst _
                            And mnTargetType <> OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuVBA _
                            And mnTargetType <> OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuTicks _
                            And mnTargetType <> OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuTicksPositive _
                            And Not mbTargetCutoff Then
                                ' Clipping to 0 to 100 applies only to the scaled target types,
                                ' and only when the cutoff uses the score.
                                If fNNValue > 100 Then fNNValue = 100
                                If fNNValue < 0 Then fNNValue = 0
                            End If

                            ' Only valid outputs are counted, for the cluster average below.
                            nVotedRecCount = nVotedRecCount + 1
                        End If

                        ' The score taken from a NaN output is 0.
                        fNNScore = fNNValue
                        ' Raw-value targets can show the prediction itself: Hurst in percent, the
                        ' others as they are.
                        If mbExtraTargets Then
                            'Replace the score with raw values for display.
                            If mnTargetType = OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuRange _
                            Or mnTargetType = OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuNetRange _
                            Or mnTargetType = OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuDirectionChanges _
                            Or mnTargetType = OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuVariance _
                            Or mnTargetType = OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuHurst _
                            Or mnTargetType = OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuVBA _
                            Or mnTargetType = OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuTicks _
                            Or mnTargetType = OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuTicksPositive Then
                                If mnTargetType = OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuHurst Then
                                    'Convert to %
                                    fNNScore = afPrediction(nRec) * 100
                                Else
                                    fNNScore = afPrediction(nRec)
                                End If
                            End If

                            ' With the cutoff on the target, range and tick predictions are
                            ' divided by the tick multiplier, the others except Hurst by tick size
                            ' times multiplier, with 0.01 when the tick size is 0. Example:
                            ' prediction 0.5, tick 0.25 and multiplier 1 give 2.
                            If mbTargetCutoff And mnTargetType <> OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuHurst Then
                                If mnTargetType = OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuRange _
                                Or mnTargetType = OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuNetRange _
                                Or mnTargetType = OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuTicks _
                                Or mnTargetType = OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuTicksPositive Then
                                    fNNScore = afPrediction(nRec) / mfTickMultiplier
                                Else
                                    fNNScore = afPrediction(nRec) / (CSng(IIf(oDP.TickSize <> 0, oDP.TickSize, 0.01)) * mfTickMultiplier)
                                End If
                            End If
                        End If

                        ' Minimum and maximum start from the first individual's value.
                        If moLongNN.Cluster Then
                            Select Case mnClusterMethod
                                Case enuClusterMethod.enuAverage
                                    fCluster = fCluster + fNNScore
                                    fClusterPrediction = fClusterPrediction + afPrediction(nRec)
                                Case enuClusterMethod.enuMinimum
                                    fCluster = IIf(nIndividual = 0, fNNScore, Math.Min(fCluster, fNNScore))
                                    fClusterPrediction = IIf(nIndividual = 0, afPrediction(nRec), Math.Min(fClusterPrediction, afPrediction(nRec)))
                                Case enuClusterMethod.enuMaximum
                                    fCluster = IIf(nIndividual = 0, fNNScore, Math.Max(fCluster, fNNScore))
                                    fClusterPrediction = IIf(nIndividual = 0, afPrediction(nRec), Math.Max(fClusterPrediction, afPrediction(nRec)))
                            End Select
                        End If
                    End If
                End If
            Next nIndividual

            'Average score and prediction between the clusters.
            If moLongNN.Cluster Then
                ' The average divides by valid outputs only and is clamped to 0 to 100. Example:
                ' outputs 60, 80 and one NaN add to 140 over 2, giving 70. Minimum and maximum are
                ' stored without clamping.
                If mnClusterMethod = enuClusterMethod.enuAverage Then
                    anScore(nRec) = Math.Min(Math.Max(0, CShort(IIf(nVotedRecCount > 0, fCluster / nVotedRecCount, fCluster))), 100)
                    afPrediction(nRec) = IIf(nVotedRecCount > 0, fClusterPrediction / nVotedRecCount, fClusterPrediction)
                Else
                    anScore(nRec) = fCluster
                    afPrediction(nRec) = fClusterPrediction
                End If
            Else
                ' Assigning a Single to the Short array rounds implicitly: 73.4 gives 73.
                anScore(nRec) = fNNScore
            End If

            If mbLogScore Then
                ' The logged network value is the one from the last individual that ran.
                LogScore(bLong, oDP, nRec, fNNValue, afPrediction(nRec), afActualScore(nRec), afActualTarget(nRec), IsVotedRec(nRec, anVotedSig, anVotedRec, bLong))
            End If
        Next nRec

    End Sub

    ''' <summary>
    ''' Scales the inputs this side uses into afInputs, packed from slot 0, and returns False when
    ''' any value falls outside the network's range while mnIgnoreSamples is above 0.
    ''' </summary>
    Private Function PerformRescale(ByVal oNeuralNet As OTNeuralNetworkSolver2008.CNeuralNetwork, ByVal afData(,) As Single, ByVal bLong As Boolean, ByVal nRec As Integer, ByRef afInputs() As Single) As Boolean
        Dim anInputSignal() As Integer = GetSignalTypes(mcolInputs)
        Dim bRescaleSuccess As Boolean = True
        Dim nInCounter As Integer = 0
        Dim nCount As Integer

        'Load data.
        For nCount = 1 To mcolInputs.Count
            ' Signal 0 feeds both sides, 1 only long and 2 only short. Example for long with
            ' signals 0, 2, 1: inputs 1 and 3 go to slots 0 and 1.
            If anInputSignal(nCount) = 0 Or CBool(IIf(bLong, anInputSignal(nCount) = 1, anInputSignal(nCount) = 2)) Then
                'Rescale input.
                If mnIgnoreSamples > 0 Then bRescaleSuccess = bRescaleSuccess And oNeuralNet.IsWithinRange(CDbl(afData(nCount, nRec)), nInCounter, mnIgnoreSamples)
                ' Every input is still rescaled after a failed range check; only the returned flag
                ' changes.
                afInputs(nInCounter) = oNeuralNet.Rescale(CDbl(afData(nCount, nRec)), nInCounter)
                nInCounter = nInCounter + 1
            End If
        Next nCount

        'Function returns true if all inputs are within range.
        Return bRescaleSuccess

    End Function

    ''' <summary>
    ''' Appends one comma-separated line per scored record to a text file beside the database, named
    ''' from the database, the block ID and the side; Alpha.mdb with ID B1 gives Alpha_B1-L.txt for
    ''' long.
    ''' </summary>
    Private Sub LogScore(ByVal bLong As Boolean, ByVal oDP As AlbeTix.INSDP, ByVal nRec As Integer, ByVal fNNScore As Single, ByVal fNNTarget As Single, ByVal fActualScore As Single, ByVal fActualTarget As Single, ByVal bIsVotedRec As Boolean)
        Dim bFileCreated As Boolean
        Dim oSW As System.IO.StreamWriter
        Dim sFilename As String
        Dim sHeading As String
        Dim sString As String

        sFilename = System.IO.Path.GetDirectoryName(msStrategyPath) & "\" & System.IO.Path.GetFileNameWithoutExtension(msStrategyPath) & "_" & msUniqueID & CStr(IIf(bLong, "-L.txt", "-S.txt"))
        sHeading = "Symbol, Date, NN Score, NN Target, Actual Score, Actual Target, Voted Rec"

        ' The header line is written only when the file is new.
        If Not FileExists(sFilename) Then bFileCreated = True

        ' Opened for appending with read/write sharing and closed after each line.
        oSW = New System.IO.StreamWriter(New System.IO.FileStream(sFilename, System.IO.FileMode.Append, System.IO.FileAccess.Write, System.IO.FileShare.ReadWrite))
        ' CSng of a Boolean writes -1 for True and 0 for False.
        sString = oDP.Symbol & ", " & oDP.ArrDate(nRec) & ", " & fNNScore & ", " & fNNTarget & ", " & fActualScore & ", " & fActualTarget & ", " & CSng(bIsVotedRec)

        oSW.AutoFlush = True
        If bFileCreated Then oSW.WriteLine(sHeading)
        oSW.WriteLine(sString)
        oSW.Close()
    End Sub

    ''' <summary>
    ''' Finds the trained network of one side for a symbol, date and individual, and sets dEndDate
    ''' to the data end of the entry it found; returns Nothing when none matches.
    ''' </summary>
    Private Function LoadLocalNetwork(ByVal bLong As Boolean, ByVal oSymbol As AlbeTix.INSSymbol, ByVal dDate As Date, ByVal nIndividual As Integer, ByRef dEndDate As Date) As OTNeuralNetworkSolver2008.CNeuralNetwork
        Dim nCount As Integer
        Dim bOK As Boolean
        Dim sSymbol As String

        ' Before any network is loaded there is nothing to match.
        If (matNN Is Nothing) Then
            LoadLocalNetwork = Nothing
            Exit Function
        End If

        ' Scans from the last entry, so the latest matching window wins. Example: for windows
        ' whose data end at days 10 and 20, a record at day 15 uses the first, one at day 25 the
        ' second, and one at day 5 matches neither.
        For nCount = matNN.Length - 1 To 0 Step -1
            bOK = True
            ' Each active mode must match: the individual for clusters, the symbol for per-symbol
            ' networks, and a date after the window's data end for dynamic ones.
            If moLongNN.Cluster Then bOK = (matNN(nCount).Individual = nIndividual)

            If bOK And Not moLongNN.Global Then
                sSymbol = oSymbol.Symbol 'The commodity must be replaced with the dynamic symbol.
                If oSymbol.SymbolType = enuSymbolType.OptionsOnFutures Then sSymbol = oSymbol.GetString("Commodity")
                bOK = bOK And sSymbol = matNN(nCount).Symbol
            End If

            If bOK And moLongNN.Dynamic Then
                bOK = bOK And dDate > matNN(nCount).EndDataCollection
            End If

            ' The entry's side network may itself be Nothing when that side had no trained tables.
            If bOK Then
                dEndDate = matNN(nCount).EndDataCollection
                If bLong Then
                    LoadLocalNetwork = matNN(nCount).LongNeuralNetwork
                    Exit Function
                Else
                    LoadLocalNetwork = matNN(nCount).ShortNeuralNetwork
                    Exit Function
                End If
            End If
        Next nCount

        LoadLocalNetwork = Nothing

    End Function

    ''' <summary>
    ''' Builds the rows to save for one side: the target in column 0 and the used inputs from column
    ''' 1, one row per kept record, plus symbol, signal date and target date strings. Returns False
    ''' when no row is kept.
    ''' </summary>
    Private Function FormatData(ByVal bLong As Boolean, ByVal oDP As AlbeTix.INSDP, ByVal oSymbol As AlbeTix.INSSymbol, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal anVotedSig As System.Array, ByVal anVotedRec As System.Array, ByVal afData(,) As Single, ByVal afTarget() As Single, ByVal anBarsInTrade() As Integer, ByRef afFormatData(,) As Single, ByRef asInfo(,) As String) As Boolean
        ' Without voted signals every record is a candidate.
        Dim bFullMatch As Boolean = anVotedSig Is Nothing
        Dim bRemove As Boolean
        Dim nInputCol As Integer
        Dim nCount As Integer
        Dim nNoOfInputs As Integer
        Dim nRec As Integer
        Dim nIndividual As Integer
        Dim nInputs As Integer = mcolInputs.Count
        Dim oInput As TypeInput
        Dim sSymbol As String

        'Prepare input array.
        nNoOfInputs = CountInputs(mcolInputs, bLong)
        ' Sized for the whole range, then trimmed to the kept rows at the end.
        ReDim afFormatData(nNoOfInputs, nStartRec + nNumRec)
        ReDim asInfo(2, nStartRec + nNumRec)

        sSymbol = oSymbol.Symbol 'The commodity must be replaced with the dynamic symbol.
        If oSymbol.SymbolType = enuSymbolType.OptionsOnFutures Then sSymbol = oSymbol.GetString("Commodity")

        For nRec = nStartRec To nStartRec + nNumRec - 1
            If bFullMatch OrElse IsVotedRec(nRec, anVotedSig, anVotedRec, bLong) Then
                ' A record is kept only when its trade exits inside the loaded range; example:
                ' start 0 with 100 records, record 95 with 10 bars in trade ends at 105 and is
                ' skipped. A NaN target, or any value at or beyond 1E+38 in size, marks the row
                ' for removal.
                If nRec + anBarsInTrade(nRec) < nStartRec + nNumRec Then
                    'Target.
                    bRemove = (Single.IsNaN(afTarget(nRec)) Or afTarget(nRec) <= -1.0E+38F Or afTarget(nRec) >= 1.0E+38F)

                    'Rec
                    afData(0, nRec) = afTarget(nRec)
                    ' Rows are written at the row counter; a removed row is overwritten by the
                    ' next one because the counter does not advance.
                    afFormatData(0, nIndividual) = afData(0, nRec)

                    'Inputs
                    nInputCol = 0
                    For nCount = 1 To nInputs
                        oInput = mcolInputs.Item(nCount)
                        ' Inputs dedicated to the other side are skipped, and kept inputs take
                        ' columns 1, 2 and so on in order.
                        If oInput.nSignal <> CInt(IIf(bLong, modAIUtils.enuSignalType.enuShort, modAIUtils.enuSignalType.enuLong)) Then
                            nInputCol += 1
                            afFormatData(nInputCol, nIndividual) = afData(nCount, nRec)
                            If (afData(nCount, nRec) <= -1.0E+38F Or afData(nCount, nRec) >= 1.0E+38F) Or Single.IsNaN(afData(nCount, nRec)) Then bRemove = True
                        End If
                    Next nCount

                    'Info strings
                    asInfo(0, nIndividual) = sSymbol
                    ' Dates are formatted for SQL literals.
                    asInfo(1, nIndividual) = DateFormatToUS(oDP.Date(nRec))
                    asInfo(2, nIndividual) = DateFormatToUS(oDP.Date(nRec + anBarsInTrade(nRec)))

                    If Not bRemove Then nIndividual += 1
                End If
            End If
        Next nRec

        ' No kept row means nothing to save.
        If nIndividual = 0 Then Return False

        'Resize arrays accordingly.
        ReDim Preserve afFormatData(nNoOfInputs, nIndividual - 1)
        ' Trimmed to the kept rows; the first dimension is the column.
        ReDim Preserve asInfo(2, nIndividual - 1)

        Return True

    End Function

    ''' <summary>
    ''' Inserts the formatted rows into one side's sample table, one INSERT per row. Rec numbers
    ''' continue after the stored count: with 500 rows stored, the first new row gets 501.
    ''' </summary>
    Private Sub SaveDataToTable(ByVal bLong As Boolean, ByVal afData(,) As Single, ByVal asInfo(,) As String)
        Dim nPrevSamples As Integer
        Dim nCount As Integer
        Dim nCol As Integer
        Dim nRec As Integer
        Dim nRow As Integer
        Dim oConn As OTUtility2008.CADOConnection = New OTUtility2008.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msStrategyPath)

        ' The stored count comes from the CountSamples call made at the start of
        ' PerformDataCollection.
        nPrevSamples = CInt(IIf(bLong, mnLongSamples, mnShortSamples))
        Dim sSQL As String, sNewSQL As String
        Dim sTable As String = msUniqueID & CStr(IIf(bLong, "_Data-L", "_Data-S"))
        sSQL = "INSERT INTO [" & sTable & "]"
        ' The column count comes from the first dimension, so the statement lists Input1 to InputN
        ' after Target.
        nCol = UBound(afData, 1)
        nRow = UBound(afData, 2)

        sSQL = sSQL & " ([Rec], [Symbol], [Date], [TargetDate], [Target]"
        For nCount = 1 To nCol
            sSQL = sSQL & ", [Input" & nCount & "]"
        Next nCount
        sSQL = sSQL & ") VALUES ('"
        oConn.Open()

        For nRec = 0 To nRow
            sNewSQL = sSQL & (nPrevSamples + nRec + 1) & "', '" & SQLFixup(asInfo(0, nRec)) & "', '" & SQLFixup(asInfo(1, nRec)) & "', '" & SQLFixup(asInfo(2, nRec)) & "'"
            For nCount = 0 To nCol
                ' Value 0 goes to Target and values 1 to N to the inputs, written with a dot as
                ' decimal separator.
                sNewSQL = sNewSQL & ", " & NumericToUS(afData(nCount, nRec))
            Next nCount
            sNewSQL = sNewSQL & ")"
            oConn.ExecuteNonQuery(sNewSQL)
        Next nRec

        oConn.Close()
        oConn.Dispose()
        oConn = Nothing
    End Sub

    ''' <summary>
    ''' Scores all records for both sides, keeps the signals or orders that pass the cutoff, and
    ''' sets the vote line. When oProbe is given, it also reports the probed record's side, score
    ''' and prediction through the ByRef arguments.
    ''' </summary>
    Private Sub Score(ByVal oDP As AlbeTix.CNSDPBase, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal tSettings As AlbeTix.TypeAnalyzeSettings, ByVal oSignals As AlbeTix.INSVotingSignals, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal oSymbol As AlbeTix.INSSymbol, ByRef nSignalProbe As AlbeTix.enuSignals, ByRef nScoreProbe As Integer, ByRef fPrediction As Single, ByRef oProbe As CAIProbe)
        Dim afData(,) As Single
        Dim afPredictionLong() As Single
        Dim afPredictionShort() As Single
        Dim anSignals() As Integer
        Dim anScoreLong() As Short
        Dim anScoreShort() As Short
        Dim anLongSig() As Integer
        Dim anVotedRec() As Integer
        Dim anVotedSig() As Integer
        Dim aoOrders() As AlbeTix.COrderStrategy = Nothing

        'Initialize arrays.
        ReDim anScoreLong(nStartRec + nNumRec - 1)
        ReDim anScoreShort(nStartRec + nNumRec - 1)
        ReDim afPredictionLong(nStartRec + nNumRec - 1)
        ReDim afPredictionShort(nStartRec + nNumRec - 1)

        Dim aoTrades() As AlbeTix.COrderStrategy
        Dim bNoChildSignals As Boolean
        Dim bThisIsLongSig As Boolean
        Dim bTrainLong As Boolean
        Dim bTrainShort As Boolean
        Dim nNoOfOrders As Integer
        Dim nRec As Integer
        Dim nIndex As Integer
        Dim oProbeLong As CAIProbe
        Dim oOrder As AlbeTix.COrderStrategy
        Dim oProbeShort As CAIProbe

        'Permission check
        If Not modMain.goSecurity.AuthorizedARM2(oDP.SymbolType) Then
            oSignals.SetVoteLine(nPeriodicity, oDP.Compression, 0, Nothing, Nothing, Nothing, Nothing)
            Exit Sub
        End If

        'Get the voted signals and orders.
        oSignals.VotedSignals(nPeriodicity, oDP.Compression, anVotedSig, anVotedRec, Nothing, Nothing)

        ' Orders come from the signals as well; when there are any, they decide which signals are
        ' kept.
        oSignals.GetOrders(nPeriodicity, oDP.Compression, aoTrades)

        ' With no child signals every record is scored on its own; with children, only voted
        ' records or orders count.
        bNoChildSignals = oSignals.NumChildSignals <= 0
        ' A side is scored unless TrainFor restricts training to the other side.
        bTrainLong = Not (moLongNN.TrainFor = OTNeuralNetworkSolver2008.CNeuralNetwork.enuTrainFor.enuTrainShort)
        bTrainShort = Not (moShortNN.TrainFor = OTNeuralNetworkSolver2008.CNeuralNetwork.enuTrainFor.enuTrainLong)

        ' Children exist but voted nothing: returns without touching the vote line.
        If Not bNoChildSignals And anVotedRec Is Nothing Then Exit Sub

        ' Separate probe objects gather each side's input details during the upload.
        If Not oProbe Is Nothing Then
            oProbeLong = New CAIProbe()
            oProbeLong.Rec = oProbe.Rec
            oProbeShort = New CAIProbe()
            oProbeShort.Rec = oProbe.Rec
        End If

        'Load Data for scoring.
        Call UploadData(mcolInputs, oDP, nStartRec, nNumRec, msVBARootName & "Input", afData, oProbeLong, oProbeShort)
        ' Each side is scored only when TrainFor includes it and input data were loaded.
        If bTrainLong AndAlso afData IsNot Nothing Then Call AssignScore(True, oDP, nStartRec, nNumRec, anVotedSig, anVotedRec, anScoreLong, afPredictionLong, afData, oSymbol, oSignals, tSettings)

        If bTrainShort AndAlso afData IsNot Nothing Then Call AssignScore(False, oDP, nStartRec, nNumRec, anVotedSig, anVotedRec, anScoreShort, afPredictionShort, afData, oSymbol, oSignals, tSettings)

        'Find orders that trigger signals.
        If Not aoTrades Is Nothing Then
            'Loop through orders.
            For Each oOrder In aoTrades

                ' An order passes when its side's score or prediction at the signal entry reaches
                ' the cutoff; its entry and exit signals are added, and the exit is added twice
                ' when the signal exit and the actual exit differ.
                If FilterByOrder(oOrder, afPredictionLong, anScoreLong, afPredictionShort, anScoreShort) Then
                    'Add entry and exit.
                    Call AddSignal(oOrder.nSigEntryRec, oOrder.bLong, anLongSig, anSignals, nIndex)
                    Call AddSignalFromOrder(anVotedRec, anVotedSig, oOrder.nEntryRec, oOrder.nEntryExecution, anLongSig, anSignals, nIndex)
                    Call AddSignalFromOrder(anVotedRec, anVotedSig, oOrder.nSigExitRec, oOrder.nExitExecution, anLongSig, anSignals, nIndex)
                    If oOrder.nSigExitRec <> oOrder.nExitRec Then Call AddSignalFromOrder(anVotedRec, anVotedSig, oOrder.nExitRec, oOrder.nExitExecution, anLongSig, anSignals, nIndex)

                    'Assign order to order array.
                    ReDim Preserve aoOrders(nNoOfOrders)
                    aoOrders(nNoOfOrders) = oOrder
                    If oOrder.bLong Then
                        ' The order's nADV is set to that side's score at the signal entry.
                        aoOrders(nNoOfOrders).nADV = anScoreLong(oOrder.nSigEntryRec)
                    Else
                        aoOrders(nNoOfOrders).nADV = anScoreShort(oOrder.nSigEntryRec)
                    End If
                    nNoOfOrders = nNoOfOrders + 1

                    'If the probe is on this record, remember the long/short flag and stop.
                    If oProbe IsNot Nothing AndAlso oProbe.Rec = oOrder.nSigEntryRec Then
                        ' The loop stops at the probed order, so later orders are not added.
                        bThisIsLongSig = oOrder.bLong
                        Exit For
                    End If
                End If
            Next oOrder

        Else
            ' Without orders, each record is tested on its own.
            For nRec = nStartRec To nStartRec + nNumRec - 1
                If bNoChildSignals Then
                    ' No children: long is added when it passes the cutoff and is not beaten by
                    ' short (or short is not trained), and short is then skipped for this record;
                    ' short is tested only when long was not added.
                    If bTrainLong AndAlso CSng(IIf(mbTargetCutoff, afPredictionLong(nRec), anScoreLong(nRec))) >= mfCutOff Then
                        If Not bTrainShort OrElse CBool(IIf(mbTargetCutoff, afPredictionLong(nRec) >= afPredictionShort(nRec), anScoreLong(nRec) >= anScoreShort(nRec))) Then
                            Call AddSignal(nRec, True, anLongSig, anSignals, nIndex)

                            If oProbe Is Nothing OrElse oProbe.Rec <> nRec Then Continue For
                            bThisIsLongSig = True
                            Exit For
                        End If
                    End If

                    ' Short is judged only against the cutoff, not against the long value.
                    If bTrainShort AndAlso CSng(IIf(mbTargetCutoff, afPredictionShort(nRec), anScoreShort(nRec))) >= mfCutOff Then
                        Call AddSignal(nRec, False, anLongSig, anSignals, nIndex)

                        If oProbe IsNot Nothing AndAlso oProbe.Rec = nRec Then Exit For
                    End If

                ElseIf IsVotedRec(nRec, anVotedSig, anVotedRec, True) Then
                    ' With children, only the side that was voted at this record is tested.
                    If bTrainLong AndAlso CSng(IIf(mbTargetCutoff, afPredictionLong(nRec), anScoreLong(nRec))) >= mfCutOff Then
                        AddSignal(nRec, True, anLongSig, anSignals, nIndex)

                        If oProbe IsNot Nothing AndAlso oProbe.Rec = nRec Then
                            bThisIsLongSig = True
                            Exit For
                        End If
                    End If

                ElseIf IsVotedRec(nRec, anVotedSig, anVotedRec, False) Then
                    If bTrainShort AndAlso CSng(IIf(mbTargetCutoff, afPredictionShort(nRec), anScoreShort(nRec))) >= mfCutOff Then
                        AddSignal(nRec, False, anLongSig, anSignals, nIndex)

                        If oProbe IsNot Nothing AndAlso oProbe.Rec = nRec Then Exit For
                    End If

                End If
            Next nRec

        End If

        'Set the vote line from the signals found above.
        If anSignals Is Nothing Then
            ' No passing record gives an empty vote line.
            oSignals.SetVoteLine(nPeriodicity, oDP.Compression, 0, Nothing, Nothing, Nothing, Nothing)
        Else
            ' Arguments in parentheses are passed by value, so the callee cannot replace the
            ' caller's array variables.
            oSignals.SetVoteLine(nPeriodicity, oDP.Compression, anSignals.Length, (anLongSig), (anSignals), (anScoreLong), (anScoreShort))

            If Not aoOrders Is Nothing Then oSignals.SetOrders(nPeriodicity, oDP.Compression, aoOrders.Length, aoOrders)

            If oProbe Is Nothing Then Exit Sub

            'This condition is true if the probing record actually turned a signal.
            If IsVotedRec(oProbe.Rec, anLongSig, anSignals, bThisIsLongSig) Then
                ' The probe reports only when its record ended up as a signal of the recorded
                ' side; oProbe is then replaced by that side's copy.
                oProbe.LongSig = bThisIsLongSig
                nSignalProbe = IIf(oProbe.LongSig, AlbeTix.enuSignals.kuLong, AlbeTix.enuSignals.kuShort)
                If bTrainLong AndAlso oProbe.LongSig Then
                    oProbe = oProbeLong
                    fPrediction = afPredictionLong(oProbe.Rec)
                    nScoreProbe = anScoreLong.GetValue(oProbe.Rec)
                ElseIf bTrainShort Then
                    oProbe = oProbeShort
                    fPrediction = afPredictionShort(oProbe.Rec)
                    nScoreProbe = anScoreShort.GetValue(oProbe.Rec)
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' True when the order's side passes the cutoff at its signal entry record, on the prediction
    ''' or the score depending on mbTargetCutoff.
    ''' </summary>
    Private Function FilterByOrder(ByVal oOrder As AlbeTix.COrderStrategy, ByVal afPredictionLong() As Single, ByVal anScoreLong() As Short, ByVal afPredictionShort() As Single, ByVal anScoreShort() As Short) As Boolean

        'This function will determine if a record qualifies for a particular order.
        If oOrder.bLong Then
            If mbTargetCutoff Then
                Return (afPredictionLong(oOrder.nSigEntryRec) >= mfCutOff)
            Else
                Return (anScoreLong(oOrder.nSigEntryRec) >= mfCutOff)
            End If
        Else
            If mbTargetCutoff Then
                Return (afPredictionShort(oOrder.nSigEntryRec) >= mfCutOff)
            Else
                Return (anScoreShort(oOrder.nSigEntryRec) >= mfCutOff)
            End If
        End If

    End Function

    ''' <summary>
    ''' Loads inputs and computes targets for one symbol, then formats and saves samples for each
    ''' side that TrainFor allows.
    ''' </summary>
    Private Sub CollectData(ByVal oDP As AlbeTix.COTDPBase, ByVal oSymbol As AlbeTix.INSSymbol, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal tSettings As AlbeTix.TypeAnalyzeSettings, ByVal oSignals As AlbeTix.INSVotingSignals, ByVal oResult As AlbeTix.CVotingResultBase)
        Dim afData(,) As Single
        Dim afFormatData(,) As Single
        Dim afTargetLong() As Single
        Dim afTargetShort() As Single
        Dim anBarsInTradeLong() As Integer
        Dim anBarsInTradeShort() As Integer
        Dim anLongScore() As Short
        Dim anShortScore() As Short
        Dim anVotedRec() As Integer
        Dim anVotedSig() As Integer
        Dim asInfo(,) As String
        Dim nNumRec As Integer
        Dim nStartRec As Integer

        Call GetTrainingPeriod(False, Nothing, moLongNN, oDP, lStartRec, lNumRec, tSettings, nStartRec, nNumRec)

        'Load in signals from long and short voted signals.
        oSignals.VotedSignals(oDP.Periodicity, oDP.Compression, anVotedSig, anVotedRec, anLongScore, anShortScore)

        ' Dynamic networks load from record 0 so every window can draw its prior bars; the others
        ' load only the training period.
        Dim nStartLoad As Integer, nEndLoad As Integer

        If moLongNN.Dynamic Then
            nStartLoad = 0
            nEndLoad = lNumRec
        Else
            nStartLoad = nStartRec
            nEndLoad = nNumRec
        End If

        ' The input script named from msVBARootName supplies the inputs.
        Call UploadData(mcolInputs, oDP, nStartLoad, nEndLoad, msVBARootName & "Input", afData, Nothing, Nothing)

        'Get long side data.
        If moLongNN.TrainFor <> OTNeuralNetworkSolver2008.CNeuralNetwork.enuTrainFor.enuTrainShort Then
            ' The voted scores of both sides are handed on to the target calculation.
            Call CalculateTarget(True, oDP, oSymbol, nStartLoad, nEndLoad, afTargetLong, anBarsInTradeLong, tSettings, oResult, anLongScore, anShortScore)
            If FormatData(True, oDP, oSymbol, nStartLoad, nEndLoad, anVotedSig, anVotedRec, afData, afTargetLong, anBarsInTradeLong, afFormatData, asInfo) Then
                Call SaveDataToTable(True, afFormatData, asInfo)
            End If
        End If

        'Get short side data.
        If moShortNN.TrainFor <> OTNeuralNetworkSolver2008.CNeuralNetwork.enuTrainFor.enuTrainLong Then
            Call CalculateTarget(False, oDP, oSymbol, nStartLoad, nEndLoad, afTargetShort, anBarsInTradeShort, tSettings, oResult, anLongScore, anShortScore)
            If FormatData(False, oDP, oSymbol, nStartLoad, nEndLoad, anVotedSig, anVotedRec, afData, afTargetShort, anBarsInTradeShort, afFormatData, asInfo) Then
                Call SaveDataToTable(False, afFormatData, asInfo)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Computes the actual target of each record up to nEndRec where a network exists, and converts
    ''' it to the scale a network output would have, for the log and the probe.
    ''' </summary>
    Private Sub CalculateActualScore(ByVal oDP As AlbeTix.INSDP, ByVal nEndRec As Integer, ByVal oSymbol As AlbeTix.INSSymbol, ByVal tSettings As AlbeTix.TypeAnalyzeSettings, ByVal oResult As AlbeTix.CVotingResultBase, ByVal bLong As Boolean, ByVal anScore() As Short, ByRef afActualValue() As Single, ByRef afActualScore() As Single)
        Dim anTradeSig(nEndRec) As Integer

        'Initialize function.
        ReDim afActualValue(nEndRec)
        ReDim afActualScore(nEndRec)

        'Initialize analysis settings type.
        tSettings.bOptimized = True

        ' tSettings is a ByVal copy, so marking it optimized just above does not reach the caller.
        Dim dNetworkEndDate As Date
        Dim nRec As Integer
        Dim oNeuralNet As OTNeuralNetworkSolver2008.CNeuralNetwork

        'Initialize stop class.
        Dim oIni As New CIni(msStrategyPath, msUniqueID)
        ' Stops are reinitialized before trades are measured.
        InitStops(oIni, msStrategyPath, moTradePlans, moStops, moStopNBar, moStopNPP, mbTradePlan, True)
        oIni.Dispose()
        oIni = Nothing

        For nRec = 0 To nEndRec
            ' Only individual 0 is checked; records with no network keep 0.
            oNeuralNet = LoadLocalNetwork(bLong, oSymbol, oDP.Date(nRec), 0, dNetworkEndDate)
            If Not oNeuralNet Is Nothing Then
                CalculateTargetPerRecord(bLong, oDP, oSymbol, nRec, anTradeSig, afActualValue, tSettings, oResult, anScore, anScore)
                If Not Single.IsNaN(afActualValue(nRec)) Then
                    ' Hurst targets are shown in percent, and the raw-value targets as they are.
                    If mnTargetType = OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuHurst Then
                        'Convert to %.
                        afActualScore(nRec) = afActualValue(nRec) * 100
                    ElseIf mnTargetType = OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuBinary _
                    Or mnTargetType = OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuVariance _
                    Or mnTargetType = OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuRange _
                    Or mnTargetType = OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuNetRange _
                    Or mnTargetType = OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuVBA _
                    Or mnTargetType = OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuDirectionChanges _
                    Or mnTargetType = OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuTicks _
                    Or mnTargetType = OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType.enuTicksPositive Then
                        'Assign raw value to score for readability purposes.
                        afActualScore(nRec) = afActualValue(nRec)
                    Else
                        ' Scaled targets use the rescaling slot equal to the input count, times
                        ' 100, matching the score scale.
                        afActualScore(nRec) = oNeuralNet.Rescale(CDbl(afActualValue(nRec)), oNeuralNet.Inputs) * 100
                    End If
                End If
            End If
        Next nRec

    End Sub

    ''' <summary>
    ''' Does nothing.
    ''' </summary>
    Public Sub DoAssistant(ByVal oDP As AlbeTix.INSDP, ByVal oResult As AlbeTix.CVotingResultBase)
        Dim sERR As String = String.Empty

        Try
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERR)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERR, False)
        End Try

    End Sub

    ''' <summary>
    ''' Shows the probe form for one record: checks for trained networks, rescores the whole series
    ''' with a probe on nRec, marks binary inputs, computes the actual outcome, and loads the
    ''' network description.
    ''' </summary>
    Public Sub DoVoteProbe(ByVal oDP As AlbeTix.CNSDPBase, ByVal oSignals As AlbeTix.CVotingSignalsBase, ByVal nRec As Integer, ByVal oSymbol As AlbeTix.INSSymbol, ByVal oResult As AlbeTix.CVotingResultBase)
        Dim sERR As String = String.Empty
        Dim afActualScore() As Single
        Dim afActualValue() As Single
        Dim anLongScore() As Short
        Dim anShortScore() As Short
        Dim anVotedRec() As Integer
        Dim anVotedSig() As Integer
        Dim bExistLong As Boolean, bExistShort As Boolean
        Dim bPrevExistLong As Boolean, bPrevExistShort As Boolean
        Dim dNetworkEndDate As Date
        Dim fPred As Single
        Dim oPropertiesForm As frmBlockScoringProbe
        Dim nProbe As Integer
        Dim nSignal As AlbeTix.enuSignals
        Dim oConn As CADOConnection
        Dim oNeuralNet As OTNeuralNetworkSolver2008.CNeuralNetwork
        Dim oProbe As CAIProbe
        Dim sHeader As String
        Dim sInputId As String
        Dim sCertainty As String
        Dim oIn As TypeInput
        Dim oAnalysisSettings As AlbeTix.TypeAnalyzeSettings
        Dim nCount As Integer
        Dim nInputsMatched As Integer

        ' Records outside 0 to NumRec - 1 are ignored.
        Try
            'Exit if record is out of range.
            If nRec > oDP.NumRec - 1 Or nRec < 0 Then Exit Sub

            'Open the strategy database.
            oConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msStrategyPath)
            oConn.Open()

            ' Training state is read once, and the connection is closed before scoring.
            moLongNN.CheckNetworkExistance(oConn, msUniqueID, bExistLong, bExistShort, bPrevExistLong, bPrevExistShort)
            oConn.Close()
            oConn.Dispose()

            'If neither long or short networks were trained. Bail out.
            If Not bExistLong And Not bExistShort Then
                ' Without a trained network of either side there is nothing to probe.
                MsgBox(TL("No trained network!"), MsgBoxStyle.Exclamation, TL("Neural Network Probe"))
                Exit Sub
            End If

            'Create new structure and assign values.
            oProbe = New CAIProbe
            ' Score fills nSignal, nProbe and fPred, and may swap oProbe for the copy of the
            ' signalled side.
            oProbe.Rec = nRec

            'Do scoring.
            Call Score(oDP, 0, oDP.NumRec, Nothing, oSignals, oDP.Periodicity, oSymbol, nSignal, nProbe, fPred, oProbe)

            'Find out if this was a long or short signal.
            oProbe.LongSig = CBool(IIf(nSignal = AlbeTix.enuSignals.kuLong, True, False))

            ' With no input details collected for the probe, nothing is shown.
            If oProbe.GeneResults.Count = 0 Then Exit Sub

            'Determine boolean/non-binary inputs.
            For nCount = 0 To mcolInputs.Count - 1
                ' GeneResults is packed with the inputs of the probed side, and nInputsMatched
                ' walks it in the same order.
                oIn = mcolInputs(nCount + 1)
                ' And binds tighter than Or: an input counts when the probe is long and the input
                ' is not short-only, or the probe is short and the input is not long-only.
                If oProbe.LongSig And Not oIn.nSignal = modAIUtils.enuSignalType.enuShort Or Not oProbe.LongSig And Not oIn.nSignal = modAIUtils.enuSignalType.enuLong Then
                    If oIn.nType = modAIUtils.enuInputType.enuBinary Then
                        oProbe.GeneResults(nInputsMatched).BoolOperator = True
                    Else
                        oProbe.GeneResults(nInputsMatched).BoolOperator = False
                    End If

                    nInputsMatched += 1
                End If
            Next nCount

            ' Voted scores are read again for the actual-score calculation.
            Call oSignals.VotedSignals(oDP.Periodicity, oDP.Compression, anVotedSig, anVotedRec, anLongScore, anShortScore)

            If nSignal = AlbeTix.enuSignals.kuLong Then
                ' oAnalysisSettings is a default structure here.
                Call CalculateActualScore(oDP, nRec, oSymbol, oAnalysisSettings, oResult, True, anLongScore, afActualValue, afActualScore)
                oNeuralNet = LoadLocalNetwork(True, oSymbol, oDP.Date(nRec), 0, dNetworkEndDate)
                If oNeuralNet Is Nothing Then
                    MsgBox(TL("No trained network!"), MsgBoxStyle.Exclamation, TL("Neural Network Probe"))
                    Exit Sub
                End If
                Call moLongNN.GetNetworkInfo(msStrategyPath, msUniqueID, oDP.Symbol, dNetworkEndDate, 0, bExistLong, bExistShort, sHeader, sCertainty, oNeuralNet, Nothing)
            Else
                Call CalculateActualScore(oDP, nRec, oSymbol, oAnalysisSettings, oResult, False, anShortScore, afActualValue, afActualScore)
                oNeuralNet = LoadLocalNetwork(False, oSymbol, oDP.Date(nRec), 0, dNetworkEndDate)
                If oNeuralNet Is Nothing Then
                    MsgBox(TL("No trained network!"), MsgBoxStyle.Exclamation, TL("Neural Network Probe"))
                    Exit Sub
                End If
                Call moShortNN.GetNetworkInfo(msStrategyPath, msUniqueID, oDP.Symbol, dNetworkEndDate, 0, bExistLong, bExistShort, sInputId, sHeader, Nothing, oNeuralNet)
            End If

            ' For clusters the header is replaced, since the score shown is the combined one.
            If moLongNN.Cluster Then sHeader = "A cluster of " & moLongNN.NumIndividuals & " neural networks was trained." & vbCrLf & "Cluster score and prediction are displayed."

            ' The actual score is rounded to an integer for display.
            oPropertiesForm = New frmBlockScoringProbe(nSignal, nProbe, mcolInputs, sHeader, mnTargetType, moStopNBar, moStopNPP, oProbe, fPred, afActualValue(nRec), CInt(afActualScore(nRec)))

            'Initiate the probing process.
            oPropertiesForm.ShowDialog()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERR)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERR, False)
        End Try

    End Sub

    ''' <summary>
    ''' Upgrades stored data step by step. Each block matches the stored version, converts, and
    ''' saves the next version, so an old database runs through every later step in one call; an
    ''' unrecognized version runs none.
    ''' </summary>
    Private Sub CheckVersion(ByVal oIni As OTUtility2008.CIni, ByVal oConn As OTUtility2008.CADOConnection)
        'This method does not handle any errors on its own and simply dumps everything in the caller.
        Dim sVersion As String

        modSDK.UpdateVersion(oIni)
        sVersion = oIni.LoadData("General", "StrategyVersion", "")

        ' The comparison ignores case.
        If String.Compare(sVersion, "2004 R1", True) = 0 Then
            ConvertFrom2004R1to2004R2(oConn)
            sVersion = "2004 R2"
            oIni.SaveData("General", "StrategyVersion", sVersion)
        End If

        If String.Compare(sVersion, "2004 R2", True) = 0 Then
            ConvertFrom2004R2to2004R3(oConn)
            sVersion = "2004 R3"
            oIni.SaveData("General", "StrategyVersion", sVersion)
        End If

        If String.Compare(sVersion, "2004 R3", True) = 0 Then
            ConvertFrom2004R3to2005R1(oConn)
            sVersion = "2005 R1"
            oIni.SaveData("General", "StrategyVersion", sVersion)
        End If

        If String.Compare(sVersion, "2005 R1", True) = 0 Then
            ConvertFrom2005R1to2005R2E(oConn)
            sVersion = "2005 R2E"
            oIni.SaveData("General", "StrategyVersion", sVersion)
        End If

        If String.Compare(sVersion, "2005 R2E", True) = 0 Then
            ConvertFrom2005R2Eto2006R1(oConn, oIni)
            sVersion = "2006 R1"
            oIni.SaveData("General", "StrategyVersion", sVersion)
        End If

        If String.Compare(sVersion, "2006 R1", True) = 0 Then
            ConvertFrom2006R1to2007R3A(oConn)
            sVersion = "2007 R3A"
            oIni.SaveData("General", "StrategyVersion", sVersion)
        End If

        If String.Compare(sVersion, "2007 R3A", True) = 0 Then
            ConvertFrom2007R3Ato2007R4O(oConn)
            sVersion = "2007 R4O"
            oIni.SaveData("General", "StrategyVersion", sVersion)
        End If
    End Sub

    ''' <summary>
    ''' Adds NumBarsAgo1 set to 0 and replaces NumBarsAgo with NumBarsAgo2 by adding, copying and
    ''' dropping. If a new column already exists the step logs it and skips the rest.
    ''' </summary>
    Private Sub ConvertFrom2004R1to2004R2(ByVal oConn As OTUtility2008.CADOConnection)
        Dim sTable As String

        sTable = Me.msUniqueID & "_Inputs"

        'Add the new column
        If oConn.FieldExists(sTable, "NumBarsAgo1") Then
            AlbeTix.modOTError.Log("ConvertFrom2004R1to2004R2: field NumBarsAgo1 already exists in " & sTable)
            Exit Sub
        End If

        ' The column is added as text and then filled, so existing rows get a value.
        oConn.ExecuteNonQuery("ALTER TABLE [" & sTable & "] ADD [NumBarsAgo1] TEXT(255) NOT NULL")
        oConn.ExecuteNonQuery("UPDATE [" & sTable & "] SET [NumBarsAgo1] = 0")

        If oConn.FieldExists(sTable, "NumBarsAgo2") Then
            AlbeTix.modOTError.Log("ConvertFrom2004R1to2004R2: field NumBarsAgo2 already exists in " & sTable)
            Exit Sub
        End If

        oConn.ExecuteNonQuery("ALTER TABLE [" & sTable & "] ADD [NumBarsAgo2] TEXT(255) NOT NULL")
        oConn.ExecuteNonQuery("UPDATE [" & sTable & "] SET [NumBarsAgo2] = [NumBarsAgo]")
        oConn.ExecuteNonQuery("ALTER TABLE [" & sTable & "] DROP [NumBarsAgo]")

    End Sub

    ''' <summary>
    ''' Adds Symbol and Timeframe to the measurements table and Normalization to the inputs table,
    ''' each filled with a default; a column that already exists is logged and ends the step.
    ''' </summary>
    Private Sub ConvertFrom2004R2to2004R3(ByVal oConn As OTUtility2008.CADOConnection)
        'Adds the Symbol and Timeframe columns to the measurements and the Normalization column to the inputs.
        Dim sCurrencySymbol As String
        sCurrencySymbol = ""
        Dim sTable As String

        sTable = Me.msUniqueID & "_Measurements"
        If oConn.FieldExists(sTable, "Symbol") Then
            AlbeTix.modOTError.Log("ConvertFrom2004R2to2004R3: field Symbol already exists in " & sTable)
            Exit Sub
        End If
        'Add the new columns
        oConn.ExecuteNonQuery("ALTER TABLE [" & sTable & "] ADD [Symbol] TEXT(255) NOT NULL")
        oConn.ExecuteNonQuery("UPDATE [" & sTable & "] SET [Symbol] = ''" & sCurrencySymbol)
        If oConn.FieldExists(sTable, "Timeframe") Then
            AlbeTix.modOTError.Log("ConvertFrom2004R2to2004R3: field Timeframe already exists in " & sTable)
            Exit Sub
        End If
        oConn.ExecuteNonQuery("ALTER TABLE [" & sTable & "] ADD [Timeframe] INT NOT NULL")
        oConn.ExecuteNonQuery("UPDATE [" & sTable & "] SET [Timeframe] = 0")

        'Add new Normalization column to Inputs table.
        sTable = Me.msUniqueID & "_Inputs"
        If oConn.FieldExists(sTable, "Normalization") Then
            AlbeTix.modOTError.Log("ConvertFrom2004R2to2004R3: field Normalization already exists in " & sTable)
            Exit Sub
        End If
        oConn.ExecuteNonQuery("ALTER TABLE [" & sTable & "] ADD [Normalization] TEXT(255) NOT NULL")
        oConn.ExecuteNonQuery("UPDATE [" & sTable & "] SET [Normalization] = ''" & sCurrencySymbol)

    End Sub

    ''' <summary>
    ''' Merges the four moving-average names into one Moving Average measurement with a Type
    ''' parameter at index 0, moving Periods to index 1, then renames three high and low
    ''' measurements.
    ''' </summary>
    Private Sub ConvertFrom2004R3to2005R1(ByVal oConn As OTUtility2008.CADOConnection)

        'Need to rename some indicators in the Measurements table.
        'Need to distinguish between Moving Average Types.

        Dim anNewMATypes() As enuMAType
        Dim asNewH_Lmeasurements() As String
        Dim asOldH_Lmeasurements() As String
        Dim asOldMATypes() As String
        Dim dt As DataTable
        Dim nCount As Integer
        Dim nSubCount As Integer
        Dim sName As String
        Dim sMeasurementTable As String
        Dim sNewMeasurementValue As String
        Dim sOldMeasurementValue As String
        Dim sTable As String
        Dim sCommand As String

        'Declare indicators to be changed.
        asOldMATypes = {"Moving Average (Exponential)", "Moving Average (Simple)", "Moving Average (Triangular)", "Moving Average (Weighted)"}
        ' The arrays are parallel: each old moving-average name maps to the enuMAType at the same
        ' index, and each old high/low name to the new name at the same index.
        asOldH_Lmeasurements = {"Highest High Price Indicator", "Highest Volume Indicator", "Lowest Low Price Indicator"}
        asNewH_Lmeasurements = {"Highest High Price", "Highest Volume", "Lowest Low Price"}
        anNewMATypes = {enuMAType.enuExponential, enuMAType.enuSimple, enuMAType.enuTriangular, enuMAType.enuWeighted}

        sMeasurementTable = Me.msUniqueID & "_Measurements"
        sTable = Me.msUniqueID & "_Parameters"

        For nCount = 0 To asOldMATypes.Length - 1
            sCommand = "SELECT * FROM [" & sMeasurementTable & "] WHERE Measurement='" & SQLFixup(asOldMATypes(nCount)) & "'"

            dt = oConn.GetDataTable(sCommand, sMeasurementTable)
            If dt.Rows.Count > 0 Then
                For nSubCount = 0 To dt.Rows.Count - 1
                    sName = dt.Rows(nSubCount).Item("Name")

                    ' Periods moves to index 1 to free index 0 for the Type row inserted next.
                    sCommand = "UPDATE [" & sTable & "] SET Parameter = 1 WHERE Name='" & SQLFixup(sName) & "' AND ParameterName='Periods'"
                    oConn.ExecuteNonQuery(sCommand)

                    sCommand = "INSERT INTO [" & sTable & "] ([Name], [Parameter], [ParameterName], [Value]) VALUES ('" & SQLFixup(sName) & "', 0, '" & SQLFixup("Type") & "', " & NumericToUS(CInt(anNewMATypes(nCount))) & ")"
                    oConn.ExecuteNonQuery(sCommand)
                Next nSubCount

                ' Renamed after all its rows have their Type parameter.
                sCommand = "UPDATE [" & sMeasurementTable & "] SET Measurement = 'Moving Average' WHERE Measurement='" & SQLFixup(asOldMATypes(nCount)) & "'"
                oConn.ExecuteNonQuery(sCommand)
            End If

            dt.Dispose()
        Next nCount

        For nCount = 0 To asOldH_Lmeasurements.Length - 1
            sCommand = "SELECT * FROM [" & sMeasurementTable & "] WHERE Measurement='" & SQLFixup(asOldH_Lmeasurements(nCount)) & "'"
            dt = oConn.GetDataTable(sCommand, sMeasurementTable)
            If dt.Rows.Count > 0 Then
                For nSubCount = 0 To dt.Rows.Count - 1
                    ' The UPDATE matches by name, so it changes every matching row at once.
                    sOldMeasurementValue = SQLFixup(asOldH_Lmeasurements(nCount))
                    sNewMeasurementValue = SQLFixup(asNewH_Lmeasurements(nCount))
                    sCommand = "UPDATE [" & sMeasurementTable & "] SET [" & sMeasurementTable & "].[Measurement] = '" & sNewMeasurementValue & "' WHERE ((([" & sMeasurementTable & "].[Measurement])='" & sOldMeasurementValue & "'));"
                    oConn.ExecuteNonQuery(sCommand)
                Next nSubCount
            End If
            dt.Dispose()
        Next nCount

    End Sub

    ''' <summary>
    ''' Reverses the merge: reads the stored Type, removes that row, moves Periods back to index 0,
    ''' and restores the specific moving-average name. Example: Type 1 gives Moving Average
    ''' (Simple).
    ''' </summary>
    Private Sub ConvertFrom2005R1to2005R2E(ByVal oConn As OTUtility2008.CADOConnection)
        Dim asOldMATypes() As String
        Dim dt As DataTable
        Dim dtParams As DataTable
        Dim nTypeision As Integer
        Dim nCount As Integer
        Dim sName As String
        Dim sTable As String
        Dim sParams As String
        Dim sCommand As String

        asOldMATypes = {"Moving Average (Exponential)", "Moving Average (Simple)", "Moving Average (Triangular)", "Moving Average (Weighted)"}

        sTable = Me.msUniqueID & "_Measurements"
        sParams = Me.msUniqueID & "_Parameters"

        If oConn.TableExists(sTable) Then
            sCommand = "SELECT * FROM [" & sTable & "] WHERE [Measurement]='Moving Average'"
            dt = oConn.GetDataTable(sCommand, sTable)
            If dt.Rows.Count > 0 Then
                For nCount = 0 To dt.Rows.Count - 1
                    sName = dt.Rows.Item(nCount).Item("Name")
                    sCommand = "SELECT * FROM [" & sParams & "] WHERE [Name] = '" & SQLFixup(sName) & "' AND ParameterName = 'Type'"
                    dtParams = oConn.GetDataTable(sCommand, sParams)
                    If dtParams.Rows.Count > 0 Then
                        nTypeision = dtParams.Rows.Item(0).Item("Value")
                        sCommand = "DELETE * FROM [" & sParams & "] WHERE [Name] = '" & SQLFixup(sName) & "' AND [ParameterName] = 'Type'"
                        oConn.ExecuteNonQuery(sCommand)
                        sCommand = "UPDATE [" & sParams & "] SET Parameter = 0 WHERE Name='" & SQLFixup(sName) & "' AND ParameterName='Periods'"
                        oConn.ExecuteNonQuery(sCommand)
                        ' The Type value indexes asOldMATypes, whose order matches enuMAType.
                        sCommand = "UPDATE [" & sTable & "] SET [Measurement] = '" & SQLFixup(asOldMATypes(nTypeision)) & "' WHERE Name='" & SQLFixup(sName) & "'"
                        oConn.ExecuteNonQuery(sCommand)
                    End If
                    dtParams.Dispose()
                Next nCount
            End If
            dt.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Moves network settings from the old _Settings table into the ini, rebuilds both networks
    ''' from it, and drops the table.
    ''' </summary>
    Private Sub ConvertFrom2005R2Eto2006R1(ByVal oConn As OTUtility2008.CADOConnection, ByVal oIni As OTUtility2008.CIni)
        'Initialize the new tables.
        CreateAllTables(oConn, oIni)

        'Convert the neural settings from the old format structure.
        ConvertToOT2006(oConn, msUniqueID, False, msStrategyPath)

        'Copy settings into the ini.
        If Not oConn.TableExists(Me.msUniqueID & "_Settings") Then Exit Sub

        Dim dt As DataTable
        ' Only the first row is used, and each of its values goes to both sides.
        dt = oConn.GetDataTable("SELECT * FROM [" & Me.msUniqueID & "_Settings] ORDER BY Automatic ASC", Me.msUniqueID & "_Settings")
        If dt.Rows.Count > 0 Then
            oIni.SaveData("Settings", "AutomaticLong", CBool(dt.Rows(0).Item("Automatic")))
            oIni.SaveData("Settings", "AutomaticShort", CBool(dt.Rows(0).Item("Automatic")))
            oIni.SaveData("Settings", "TrainFor", CInt(dt.Rows(0).Item("TrainFor")))
            oIni.SaveData("Settings", "InputsLong", CInt(dt.Rows(0).Item("NoOfInputs")))
            oIni.SaveData("Settings", "InputsShort", CInt(dt.Rows(0).Item("NoOfInputs")))
            oIni.SaveData("Settings", "ExtraLayerLong", CBool(dt.Rows(0).Item("ExtraLayer")))
            oIni.SaveData("Settings", "ExtraLayerShort", CBool(dt.Rows(0).Item("ExtraLayer")))
            oIni.SaveData("Settings", "HiddenNeuronsLong", CInt(dt.Rows(0).Item("NoOfHidNeu")))
            oIni.SaveData("Settings", "HiddenNeuronsShort", CInt(dt.Rows(0).Item("NoOfHidNeu")))
            oIni.SaveData("Settings", "HiddenNeuronsExtraLong", CInt(dt.Rows(0).Item("NoOfHidNeu2")))
            oIni.SaveData("Settings", "HiddenNeuronsExtraShort", CInt(dt.Rows(0).Item("NoOfHidNeu2")))
            oIni.SaveData("Settings", "MaxSamplesLong", CInt(dt.Rows(0).Item("MaxSamples")))
            oIni.SaveData("Settings", "MaxSamplesShort", CInt(dt.Rows(0).Item("MaxSamples")))
            oIni.SaveData("Convergence", "Epochs", CInt(dt.Rows(0).Item("NumEpochs")))
            oIni.SaveData("Convergence", "Precision", CInt(dt.Rows(0).Item("Precision")))
            ' BackTest is stored as the inverse of the old TrainPeriod flag.
            oIni.SaveData("TrainPeriod", "BackTest", Not CBool(dt.Rows(0).Item("TrainPeriod")))
            oIni.SaveData("TrainPeriod", "NumBars", CInt(dt.Rows(0).Item("BarsPriorTo")))
            oIni.SaveData("TrainPeriod", "LastDate", CDate(dt.Rows(0).Item("LastDate")))
            oIni.SaveData("Settings", "Global", CBool(dt.Rows(0).Item("Global")))
        End If
        dt.Dispose()
        dt = Nothing

        'Update variables.
        moLongNN = New OTNeuralNetworkSolver2008.CNeuralNetwork
        ' New network objects pick up the converted settings.
        moLongNN.Path = Me.msStrategyPath
        LoadINISettings(moLongNN, oIni, True)

        moShortNN = New OTNeuralNetworkSolver2008.CNeuralNetwork
        moShortNN.Path = Me.msStrategyPath
        LoadINISettings(moShortNN, oIni, False)

        'Remove settings table.
        oConn.ExecuteNonQuery("DROP TABLE [" & Me.msUniqueID & "_Settings]")
    End Sub

    ''' <summary>
    ''' Converts the bounds tables of both sides.
    ''' </summary>
    Private Sub ConvertFrom2006R1to2007R3A(ByVal oConn As OTUtility2008.CADOConnection)
        ConvertBoundsToGrid(oConn, True)
        ConvertBoundsToGrid(oConn, False)

    End Sub

    ''' <summary>
    ''' Turns each row of an old bounds table into a grid row: ID, the symbol when per symbol, the
    ''' performance flag, then 101 values.
    ''' </summary>
    Private Sub ConvertBoundsToGrid(ByVal oConn As OTUtility2008.CADOConnection, ByVal bLong As Boolean)
        'Convert the old bounds table into a grid table.

        Dim abPerf() As Boolean = Nothing
        Dim adUpBound() As Single = Nothing
        Dim adLoBound() As Single = Nothing
        Dim anID() As Integer = Nothing
        Dim asSymbol() As String = Nothing
        Dim dt As DataTable
        Dim nCount As Integer
        Dim nSubCount As Integer
        Dim oNN As New OTNeuralNetworkSolver2008.CNeuralNetwork
        Dim sBoundTable As String
        Dim sInputLine As String
        Dim sTable As String
        Dim sCommand As String

        'The structure is handled through the CNeuralNetwork class.
        sBoundTable = msUniqueID & "_Bounds-" & CStr(IIf(bLong, "L", "S"))

        If oConn.TableExists(sBoundTable) Then
            ' Per-symbol tables are recognized by a SYMBOL column.
            oNN.Global = Not oConn.FieldExists(sBoundTable, "SYMBOL")

            sTable = "SELECT * FROM [" & sBoundTable & "]"
            'Force Bounds table to be ordered by ID.
            sTable = sTable & " ORDER BY ID ASC"

            dt = oConn.GetDataTable(sTable, sBoundTable)
            If dt Is Nothing Then Exit Sub
            ' An empty bounds table is left in place.
            If dt.Rows.Count = 0 Then Exit Sub

            ReDim anID(dt.Rows.Count - 1)
            ReDim Preserve abPerf(dt.Rows.Count - 1)
            ReDim Preserve adLoBound(dt.Rows.Count - 1)
            ReDim Preserve adUpBound(dt.Rows.Count - 1)
            If Not oNN.Global Then ReDim asSymbol(dt.Rows.Count - 1)

            For nCount = 0 To dt.Rows.Count - 1
                anID(nCount) = CInt(dt.Rows.Item(nCount).Item("ID"))
                abPerf(nCount) = (CInt(dt.Rows.Item(nCount).Item("Perf")) <> 0)
                adLoBound(nCount) = dt.Rows.Item(nCount).Item("LoBound")
                adUpBound(nCount) = dt.Rows.Item(nCount).Item("UpBound")
                If Not oNN.Global Then asSymbol(nCount) = dt.Rows.Item(nCount).Item("Symbol")
            Next nCount
            dt.Dispose()
            dt = Nothing

            ' The grid table is created for the detected Global setting before rows are inserted.
            oNN.CreateGridTable(oConn, bLong, msUniqueID)

            For nCount = 0 To abPerf.Length - 1
                sInputLine = NumericToUS(anID(nCount)) & ", "
                If Not oNN.Global Then sInputLine = sInputLine & "'" & SQLFixup(asSymbol(nCount)) & "', "
                sInputLine = sInputLine & abPerf(nCount) & ", "
                ' Values 0 to 49 repeat the lower bound and 50 to 100 the upper bound, giving 50
                ' and 51 values.
                For nSubCount = 0 To 100
                    If nSubCount < 50 Then
                        sInputLine = sInputLine & NumericToUS(adLoBound(nCount)) & ", "
                    Else
                        sInputLine = sInputLine & NumericToUS(adUpBound(nCount)) & ", "
                    End If
                Next nSubCount
                ' Removes the trailing comma and space.
                sInputLine = sInputLine.Substring(0, sInputLine.Length - 2)

                ' No column list follows, so the values must follow the column order
                ' CreateGridTable uses.
                sCommand = "INSERT INTO [" & msUniqueID & CStr(IIf(bLong, "_Grid-L", "_Grid-S"))
                sCommand = sCommand & "] VALUES(" & sInputLine & ")"

                oConn.ExecuteNonQuery(sCommand)
            Next nCount

            ' The old table is dropped only after every row is inserted.
            oConn.ExecuteNonQuery("DROP TABLE [" & sBoundTable & "]")

        End If

    End Sub

    ''' <summary>
    ''' Adds TargetDate to each existing sample table and fills it with the row's Date.
    ''' </summary>
    Private Sub ConvertFrom2007R3Ato2007R4O(ByVal oConn As OTUtility2008.CADOConnection)
        Dim sDataTable As String

        sDataTable = msUniqueID & "_Data-L"
        If oConn.TableExists(sDataTable) Then
            oConn.ExecuteNonQuery("ALTER TABLE [" & sDataTable & "] ADD [TargetDate] DATE NOT NULL")
            oConn.ExecuteNonQuery("UPDATE [" & sDataTable & "] SET [TargetDate] = [Date]")
        End If

        sDataTable = msUniqueID & "_Data-S"
        If oConn.TableExists(sDataTable) Then
            oConn.ExecuteNonQuery("ALTER TABLE [" & sDataTable & "] ADD [TargetDate] DATE NOT NULL")
            oConn.ExecuteNonQuery("UPDATE [" & sDataTable & "] SET [TargetDate] = [Date]")
        End If

    End Sub

    ''' <summary>
    ''' Saved to the ini as integers; only averaging clamps the combined score.
    ''' </summary>
    Public Enum enuClusterMethod
        enuAverage = 0
        enuMinimum = 1
        enuMaximum = 2
    End Enum

    ''' <summary>
    ''' Order must match asOldMATypes in the conversion methods, where these values are stored and
    ''' later used as indexes.
    ''' </summary>
    Private Enum enuMAType
        enuExponential = 0
        enuSimple = 1
        enuTriangular = 2
        enuWeighted = 3
    End Enum

End Class
