' Simulates trades from voted entry signals by replaying a stored trade-plan template over price
' bars; the template holds a long plan and a short plan, each made of steps and conditions. The
' load, save, edit and serialization members move the template between a per-block Jet table, the
' INI settings and the editor, and compile its VBA stop scripts on the way in. Analyze passes the
' plan signal line to ApplyPlan, which walks the bars and drives ProcessPlan, ProcessConditions,
' TestVirtuals, TestOrders and ProcessOrder for each accepted entry, then stores the marked line
' and the orders. A replay marks run state on moTemplate's own plans, so ResetPlan must follow
' each one.
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports System.Security.Permissions
Imports AlbeTix
Imports OTUtility2008

<Serializable()> _
Partial Public Class CBlockTradePlans
    Inherits CStrategyBlockBase
    Implements ISerializable

    ''' <summary>
    ''' Positions of the entry scan in ApplyPlan. Only None, PendingLong and PendingShort are
    ''' assigned by that scan.
    ''' </summary>
    Private Enum enuSignalState
        None = 0
        InLong = 1
        PendingLong = 2
        PendingExitLong = 3
        ReEntryLong = 4
        InShort = 5
        PendingShort = 6
        PendingExitShort = 7
        ReEntryShort = 8
    End Enum

    ''' <summary>
    ''' Tolerance for treating an accumulated position as flat. ProcessEntry, ProcessExit and
    ''' ApplyPlan compare Abs(fCloseableQuantity) against it instead of testing for exactly zero,
    ''' because quantities are Single sums of fractional percentages.
    ''' </summary>
    Private Const MIN_QUANTITY As Single = 0.000001
    Private Const ATR_PERIODS As Int16 = 14
    ''' <summary>
    ''' Returned by Name and by the shared BlockName, and through Name also used as the VBA
    ''' notification name.
    ''' </summary>
    Private Const BLOCK_NAME As String = "TradePlans"
    ''' <summary>
    ''' Upper bound for a freshly allocated per-order fill array, giving 11 slots before AppendOrder
    ''' has to grow it.
    ''' </summary>
    Private Const INITIAL_TPORDER_SIZE As Integer = 10
    Private Const INI_SECTION_DEFAULT As String = "Default"
    Private Const INI_ITEM_VERSION As String = "Version"

    ''' <summary>
    ''' Path of the strategy database, set only by LoadSettings. The VBA script handlers treat
    ''' Nothing here as "not loaded yet" and return without doing any work.
    ''' </summary>
    Private msStrategyPath As String
    ''' <summary>
    ''' File name of the strategy without its extension. It is used in progress text and the editor
    ''' title, and as the strategy part of the VBA script key.
    ''' </summary>
    Private msStrategyDisplayName As String

    ''' <summary>
    ''' Voting block that Analyze uses to vote the driver child signals before their line is read.
    ''' </summary>
    Private moVote As CBlockVoting

    ''' <summary>
    ''' Supplies library templates and performs cloning, editing, comparison and binary conversion
    ''' of templates and plans for this block.
    ''' </summary>
    Private moTradePlanMgr As ITradePlanManager

    ''' <summary>
    ''' The block's single template. Its LongPlan and ShortPlan are also the objects ProcessPlan
    ''' marks while replaying, so ResetPlan runs around every replay. When this is Nothing, Analyze
    ''' writes an empty line and Plot draws nothing.
    ''' </summary>
    Private moTemplate As ITradePlanTemplate
    ''' <summary>
    ''' Decides which directions IsValidEntry accepts. It is loaded from and saved to the
    ''' TradePlanExecution/EnterTrades INI entry.
    ''' </summary>
    Private mnEntryType As ITradePlan.enuEntryType
    ''' <summary>
    ''' When set, the entry scan in ApplyPlan stops after the first trade that counts as an order.
    ''' </summary>
    Private mbOneOrderOnly As Boolean

#Region " Public Properties "
    ''' <summary>
    ''' Plain accessor for mbOneOrderOnly. SaveINISettings does not write this value and
    ''' ApplySettings does not restore it.
    ''' </summary>
    Public Property OneOrderOnly() As Boolean
        Get
            Dim info As String = String.Empty
            Try
                OneOrderOnly = mbOneOrderOnly
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, info)
                'The code in this Catch handles any native exceptions that might occur
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & info, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbOneOrderOnly = Value
        End Set
    End Property
#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Deserialization constructor. It reads the keys that GetObjectData writes, under the same
    ''' names, decodes and recompiles the template from its bytes, then restores the entry type from
    ''' the INI snapshot.
    ''' </summary>
    Protected Sub New(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext)
        'Initialize
        Me.New()

        Dim anTradePlan() As Byte

        anTradePlan = oData.GetValue("manTradePlan", GetType(Byte()))
        moTemplate = TemplateFromBinary(anTradePlan)

        Dim oIni As CIni
        oIni = oData.GetValue("oIni", GetType(CIni))
        ApplySettings(oIni)

        ' A deserialized block has not yet been written to any strategy file, so it is marked
        ' dirty and given a fresh settings date, replacing the one ApplySettings just read.
        mbDirty = True
        mdSettingsDate = Now()
    End Sub

    ''' <summary>
    ''' Writes the template as bytes (Nothing when there is no template) and a new in-memory INI
    ''' holding the entry type and settings date. The key names must stay identical to those the
    ''' deserialization constructor reads.
    ''' </summary>
    <SecurityPermissionAttribute(SecurityAction.Demand, SerializationFormatter:=True)> _
    Protected Sub GetObjectData(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        Dim anTradePlan() As Byte = Nothing
        Dim oIni As CIni

        oIni = New CIni
        TemplateToBinary(moTemplate, anTradePlan)

        oData.AddValue("manTradePlan", anTradePlan, GetType(Byte()))

        SaveINISettings(oIni)
        oData.AddValue("oIni", oIni, GetType(CIni))

    End Sub

    ''' <summary>
    ''' Returns the fixed block name. The Try block only routes native exceptions into the shared
    ''' logging.
    ''' </summary>
    Public Overrides Function Name() As String
        Const sPROCEDURE As String = "Name"
        Dim info As String = String.Empty

        Try
            Name = BLOCK_NAME
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, info)
            'The code in this Catch handles any native exceptions that might occur
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & info, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the localized "No Trade Plan" text when no template is loaded or the template has no
    ''' name. Otherwise it inserts the template name into the %1 placeholder of the translated text.
    ''' </summary>
    Public Overrides Function Description() As String
        Const sPROCEDURE As String = "Description"
        Dim info As String = String.Empty

        Try
            Dim sDefaultName As String = TL("No Trade Plan")
            Dim sTemplateBase As String = ""

            If moTemplate Is Nothing OrElse moTemplate.TemplateName Is Nothing Then
                Return (sDefaultName)
            Else
                sTemplateBase = TL("Based on: %1", moTemplate.TemplateName)
                Return (sTemplateBase)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, info)
            'The code in this Catch handles any native exceptions that might occur
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & info, False)
        End Try
    End Function

    Public Overrides Function LongDescription() As String
        Const sPROCEDURE As String = "LongDescription"
        Dim info As String = String.Empty

        Try

            Return ("Evaluates signals and executes trade plans.")

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, info)
            'The code in this Catch handles any native exceptions that might occur
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & info, False)
        End Try
    End Function

    ''' <summary>
    ''' The block is not bound to a symbol, so it reports an empty string.
    ''' </summary>
    Public Overrides ReadOnly Property Symbol() As String
        Get
            Const sPROCEDURE As String = "Symbol"
            Dim info As String = String.Empty
            Dim sSymbol As String

            Try
                sSymbol = ""

                Return (sSymbol)

            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, info)
                'The code in this Catch handles any native exceptions that might occur
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & info, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Reports zero. Analyze works on whatever periodicity and compression it is called with.
    ''' </summary>
    Public Overrides ReadOnly Property Timeframe() As Integer
        Get
            Const sPROCEDURE As String = "Timeframe"
            Dim info As String = String.Empty
            Dim nTimeframe As Integer

            Try

                nTimeframe = 0

                Return (nTimeframe)

            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, info)
                'The code in this Catch handles any native exceptions that might occur
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & info, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Several upstream blocks may be connected. Analyze treats the first child signal as the plan
    ''' line and the remaining ones as drivers.
    ''' </summary>
    Public Overrides ReadOnly Property AcceptsMultipleConnections() As Boolean
        Get
            Const sPROCEDURE As String = "AcceptsMultipleConnections"
            Dim info As String = String.Empty
            Dim bAcceptsMultipleConnections As Boolean

            Try

                bAcceptsMultipleConnections = True

                Return (bAcceptsMultipleConnections)

            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, info)
                'The code in this Catch handles any native exceptions that might occur
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & info, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The block has no tracks of its own. Analyze instead votes child signals that have tracks
    ''' through moVote.
    ''' </summary>
    Public Overrides ReadOnly Property HasTracks() As Boolean
        Get
            Const sPROCEDURE As String = "HasTracks"
            Dim info As String = String.Empty
            Dim bHasTracks As Boolean

            Try

                bHasTracks = False

                Return (bHasTracks)

            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, info)
                'The code in this Catch handles any native exceptions that might occur
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & info, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The block produces a vote line: Analyze writes the trade-marked signal line back with
    ''' SetVoteLineRange.
    ''' </summary>
    Public Overrides ReadOnly Property HasVote() As Boolean
        Get
            Const sPROCEDURE As String = "HasVote"
            Dim info As String = String.Empty
            Dim bHasVote As Boolean

            Try

                bHasVote = True

                Return (bHasVote)

            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, info)
                'The code in this Catch handles any native exceptions that might occur
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & info, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property HasFilters() As Boolean
        Get
            Const sPROCEDURE As String = "HasFilters"
            Dim info As String = String.Empty
            Dim bHasFilters As Boolean

            Try
                bHasFilters = False

                Return (bHasFilters)

            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, info)
                'The code in this Catch handles any native exceptions that might occur
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & info, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Reports that the block may stand last in a strategy chain.
    ''' </summary>
    Public Overrides ReadOnly Property AllowedAsLastBlock() As Boolean
        Get
            Const sPROCEDURE As String = "AllowedAsLastBlock"
            Dim info As String = String.Empty
            Dim bAllowedAsLastBlock As Boolean

            Try

                bAllowedAsLastBlock = True

                Return (bAllowedAsLastBlock)

            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, info)
                'The code in this Catch handles any native exceptions that might occur
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & info, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Convenience overload. Passing Nothing for both the DAO database and the ADO connection makes
    ''' the full overload build its own connection on sStrategyPath.
    ''' </summary>
    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String)
        Const sPROCEDURE As String = "LoadSettings"
        Dim info As String = String.Empty

        Try

            LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, Nothing, Nothing)

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, info)
            'The code in this Catch handles any native exceptions that might occur
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & info, False)
        End Try

    End Sub

    ''' <summary>
    ''' Loads this block's template and INI settings. The order of steps is: resolve the database
    ''' path, open or reuse a connection, upgrade older stored layouts, ensure and check the table,
    ''' then decode the stored template or fall back to the manager's default template. The method
    ''' ends by clearing mbDirty, because memory now matches the store.
    ''' </summary>
    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As dao.Database, ByVal oADOConn As OleDb.OleDbConnection)
        Const sPROCEDURE As String = "LoadSettings"
        Dim info As String = String.Empty
        Dim anTradePlanData() As Byte = Nothing
        Dim bStrategyCreated As Boolean
        Dim oADOConnCStr As CADOConnection
        Dim oIni As CIni
        Dim sResultString As String = Nothing

        Try
            ' The database name is used only when both a DAO database and an ADO connection are
            ' supplied. If either is missing, the explicit path is used.
            If oDB Is Nothing Or oADOConn Is Nothing Then
                msStrategyPath = sStrategyPath
            Else
                msStrategyPath = oDB.Name
            End If
            msStrategyDisplayName = IO.Path.GetFileNameWithoutExtension(msStrategyPath)

            goProcess.ProcessMajor = TL("Loading: %1: %2", msStrategyDisplayName, msUniqueID)

            ' INI settings are scoped by msUniqueID, so several blocks of this type can share one
            ' strategy file.
            oIni = New CIni(msStrategyPath, msUniqueID, sStrategyPassWord, oDB)

            ' Open the links to the (manager) Access database...
            If oADOConn Is Nothing Then
                ' Without a caller connection, a new Jet OLE DB connection is built on the
                ' strategy path in shared mode with the strategy password. Otherwise the caller's
                ' connection is wrapped.
                oADOConnCStr = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;" & _
                    "Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;" & _
                    "Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;" & _
                    "Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msStrategyPath, sStrategyPassWord)
            Else
                oADOConnCStr = New CADOConnection(oADOConn)
            End If
            ' A wrapped caller connection may already be open, so only a closed one is opened
            ' here.
            If oADOConnCStr.State = ConnectionState.Closed Then
                oADOConnCStr.Open()
            End If

            ' Version conversion runs first, so each converter sees the table layout it reads.
            ' CreateAllTables afterwards only adds the _Data table if no converter left one
            ' behind.
            CheckVersion(oIni, oADOConnCStr)

            ' If the database is not set up properly, create the tables...
            bStrategyCreated = CreateAllTables(oADOConnCStr)

            ' Raises an error when the _Data table lacks the expected two columns and key. This
            ' stops a load on a damaged schema before the template is read.
            ValidateTables(oADOConnCStr)

            ' Retrieve the trade plans...
            LoadTradePlanData(oADOConnCStr, Nothing, anTradePlanData)

            ' Decoding also compiles the template's VBA stop scripts. A missing or empty blob
            ' yields Nothing.
            moTemplate = TemplateFromBinary(anTradePlanData)
            If moTemplate Is Nothing Then

                ' No stored template: the manager's default library template is used and its
                ' scripts are compiled. A compile error is shown to the user but does not abort
                ' the load.
                moTemplate = moTradePlanMgr.TradePlanTemplate(moTradePlanMgr.DefaultTemplate)

                If CompileTemplate(msStrategyDisplayName, msUniqueID, moTemplate, sResultString) = False Then
                    MsgBox(TL("A compiler error was encountered with your VBA Script: '%1'", sResultString), MsgBoxStyle.Information, TL("VBA Compiler Error"))
                End If
            End If

            ApplySettings(oIni)

            ' The date still equals the sentinel default that ApplySettings returns when the INI
            ' has no SettingsDate, so a real timestamp is stored once here.
            If mdSettingsDate = #1/1/1970# Then
                ' If we have not touched this strategy since the new date scheme, set an initial date on it...
                mdSettingsDate = Now
                oIni.SaveData("General", "SettingsDate", mdSettingsDate)
            End If

            ' Refreshes the manager's SDK collections once the template is in place.
            moTradePlanMgr.UpdateSDKCollections()

            oIni.Dispose()

            oADOConnCStr.Close()
            oADOConnCStr.Dispose()
            oADOConnCStr = Nothing

            ' Cleared last, after the INI and connection are released, because everything in
            ' memory now reflects the stored state.
            mbDirty = False

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, info)
            'The code in this Catch handles any native exceptions that might occur
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & info, False)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the _Data table only when it is missing and reports whether it did. An existing
    ''' table and its row are left untouched.
    ''' </summary>
    Private Function CreateAllTables(ByVal oConn As CADOConnection) As Boolean

        CreateAllTables = False

        If oConn.TableExists(msUniqueID & "_Data") = False Then
            CreateTradePlansTable(oConn)
            CreateAllTables = True
        End If

    End Function

    ''' <summary>
    ''' Reads the entry type and settings date from the INI. Missing entries fall back to "both
    ''' directions" and to the sentinel default that LoadSettings later replaces.
    ''' </summary>
    Private Sub ApplySettings(ByVal oIni As CIni)

        mnEntryType = oIni.LoadData("TradePlanExecution", "EnterTrades", ITradePlan.enuEntryType.BothLongOrShort)
        mdSettingsDate = oIni.LoadData("General", "SettingsDate", #1/1/1970#)

    End Sub

    ''' <summary>
    ''' Writes the template to the _Data table and the settings to the INI at sPath. With bReSave
    ''' the target file may be new or copied, so the table is created before anything is written.
    ''' </summary>
    Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)
        Const sPROCEDURE As String = "SaveSettings"
        Dim info As String = String.Empty
        Dim oADOConn As CADOConnection

        Try
            Dim oIni As CIni

            oADOConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;" & _
                "Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;" & _
                "Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;" & _
                "Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sPath)
            oIni = New CIni(sPath, msUniqueID)

            goProcess.ProcessMajor = TL("Saving: %1: %2", IO.Path.GetFileNameWithoutExtension(sPath), msUniqueID)

            ' The settings date only moves forward when something changed since the last load or
            ' save.
            If mbDirty = True Then
                mdSettingsDate = Now
            End If

            If bReSave Then
                oADOConn.Open()
                ' A resave may target a file that lacks this block's table. SaveTemplateData first
                ' deletes from and then inserts into that table, so it must exist.
                CreateAllTables(oADOConn)

                SaveTemplateData(oADOConn, moTemplate)

                oADOConn.Close()

                SaveINISettings(oIni)
            Else
                oADOConn.Open()

                SaveTemplateData(oADOConn, moTemplate)

                oADOConn.Close()

                SaveINISettings(oIni)
                ' Re-reading the INI just written keeps mnEntryType and mdSettingsDate equal to
                ' what is on disk.
                ApplySettings(oIni)
            End If

            oIni.Dispose()

            ' Cleared only after both the table and the INI were written. An exception before this
            ' point leaves the block dirty.
            mbDirty = False

            oADOConn.Dispose()

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, info)
            'The code in this Catch handles any native exceptions that might occur
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & info, False)
        End Try
    End Sub

    ''' <summary>
    ''' Plain edit without Strategy Finder support. Passing Nothing for the delegate makes
    ''' EditSettingsEx open the editor without the parameter callback.
    ''' </summary>
    Public Overrides Function EditSettings(ByVal sProfileName As String, ByVal sStrategyPath As String) As Boolean
        Const sPROCEDURE As String = "EditSettings"
        Dim info As String = String.Empty
        Try
            EditSettings = EditSettingsEx(sProfileName, sStrategyPath, Nothing)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, info)
            'The code in this Catch handles any native exceptions that might occur
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & info, False)
        End Try
    End Function

    ''' <summary>
    ''' Opens the template editor on a clone and decides afterwards whether anything changed. It
    ''' compares the INI snapshot first, then the templates, then the entry type directly. Only a
    ''' changed edit replaces moTemplate and recompiles its scripts. This method can raise mbDirty
    ''' but never clears it.
    ''' </summary>
    Public Overrides Function EditSettingsEx(ByVal sProfileName As String, ByVal sPath As String, ByVal delAddParam As DelegateAddStrategyFinderParameter) As Boolean
        Const sPROCEDURE As String = "EditSettingsEx"
        Dim info As String = String.Empty
        Dim bChanged As Boolean
        Dim bSuccess As Boolean
        Dim oOldIni As CIni
        Dim oNewIni As CIni
        Dim oOldTemplate As ITradePlanTemplate
        Dim oNewTemplate As ITradePlanTemplate
        Dim sResultString As String = Nothing
        Dim nOldEntryType As ITradePlan.enuEntryType

        Try
            oOldIni = New CIni
            oNewIni = New CIni
            ' Stored on the base so that AddStrategyFinderParameters can forward parameters while
            ' the editor is open.
            mdelAddParam = delAddParam
            ' Snapshot of the settings before editing, used by the change test after the dialog
            ' closes.
            SaveINISettings(oOldIni)

            If Not moTemplate Is Nothing Then
                ' Clears replay marks first, so run state left by Analyze or Plot does not appear
                ' as a template difference in CompareTo.
                ResetPlan(moTemplate.LongPlan)
                ResetPlan(moTemplate.ShortPlan)

                ' Makes two clones: one kept as the before-image, one handed to the editor. An
                ' edit that fails or is cancelled therefore leaves moTemplate untouched.
                oOldTemplate = moTradePlanMgr.CloneTemplate(moTemplate)
                oNewTemplate = moTradePlanMgr.CloneTemplate(moTemplate)
            Else
                oOldTemplate = Nothing
                ' With no template yet, the editor starts from the manager's default template and
                ' there is no before-image. Any successful edit then counts as a change.
                oNewTemplate = moTradePlanMgr.TradePlanTemplate(moTradePlanMgr.DefaultTemplate)
            End If

            ' Captured so that a new entry type chosen in the editor is detected by the third
            ' comparison below.
            nOldEntryType = mnEntryType
            If delAddParam Is Nothing Then
                bSuccess = moTradePlanMgr.EditTemplate(oNewTemplate, mnEntryType, msStrategyDisplayName, Nothing)
            Else
                bSuccess = moTradePlanMgr.EditTemplate(oNewTemplate, mnEntryType, msStrategyDisplayName, AddressOf AddStrategyFinderParameters)
            End If

            If bSuccess Then
                SaveINISettings(oNewIni)

                ' CompareTo returns 0 for equal INI contents. Each later test only runs while no
                ' change has been found yet.
                bChanged = Not oOldIni.CompareTo(oNewIni) = 0
                If Not bChanged Then
                    If Not oOldTemplate Is Nothing Then
                        bChanged = oOldTemplate.CompareTo(oNewTemplate) <> 0
                    Else
                        bChanged = Not oNewTemplate Is Nothing
                    End If
                End If
                If Not bChanged Then
                    bChanged = mnEntryType.CompareTo(nOldEntryType) <> 0
                End If

                If bChanged Then
                    ' moTemplate receives its own clone of the edited template, and that clone's
                    ' VBA stop scripts are compiled next. A compile error is shown but the new
                    ' template is kept.
                    moTemplate = moTradePlanMgr.CloneTemplate(oNewTemplate)

                    If CompileTemplate(msStrategyDisplayName, msUniqueID, moTemplate, sResultString) = False Then
                        MsgBox(TL("A compiler error was encountered with your VBA Script: '%1'", sResultString), MsgBoxStyle.Information, TL("VBA Compiler Error"))
                    End If
                End If
            End If

            ' The Or keeps an earlier unsaved change marked even when this edit changed nothing.
            mbDirty = mbDirty Or bChanged

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, info)
            'The code in this Catch handles any native exceptions that might occur
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & info, False)
        End Try

    End Function

    ''' <summary>
    ''' Drops this block's tables from the strategy file, including the _TradePlans layout handled
    ''' by the converters. Tables that do not exist are skipped.
    ''' </summary>
    Public Overrides Sub DeleteSettings(ByVal sPath As String)
        Const sPROCEDURE As String = "DeleteSettings"
        Dim info As String = String.Empty

        Try

            Dim oADOConn As CADOConnection
            oADOConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;" & _
                "Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;" & _
                "Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;" & _
                "Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sPath)

            oADOConn.Open()
            If oADOConn.TableExists(msUniqueID & "_TradePlans") Then
                oADOConn.ExecuteNonQuery("DROP TABLE [" & msUniqueID & "_TradePlans]")
            End If
            If oADOConn.TableExists(msUniqueID & "_Data") Then
                oADOConn.ExecuteNonQuery("DROP TABLE [" & msUniqueID & "_Data]")
            End If
            oADOConn.Close()
            oADOConn.Dispose()

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, info)
            'The code in this Catch handles any native exceptions that might occur
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & info, False)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the timeframe list from parallel arrays, pairing anPeriodicity(i) with
    ''' anCompression(i) for i from 0 to nNumPCs - 1. CPeriod serves as both key and comparer, so
    ''' adding the same periodicity and compression twice throws from SortedList.Add.
    ''' </summary>
    Public Overrides Sub SetTimeFrames(ByVal nNumPCs As Short, ByRef anPeriodicity() As AlbeTix.enuPeriodicity, ByRef anCompression() As Short)
        Const sPROCEDURE As String = "SetTimeFrames"
        Dim info As String = String.Empty
        Dim nIndex As Integer
        Dim oPeriod As CPeriod

        Try
            mcolTimeframes = New SortedList(New CPeriod, nNumPCs)

            For nIndex = 0 To nNumPCs - 1
                oPeriod = New CPeriod(CInt(anPeriodicity.GetValue(nIndex)), CShort(anCompression.GetValue(nIndex)))
                mcolTimeframes.Add(oPeriod, oPeriod)
            Next
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, info)
            'The code in this Catch handles any native exceptions that might occur
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & info, False)
        End Try

    End Sub

    ''' <summary>
    ''' Describes the tunable parameters as a tree of nested SortedLists. The levels are: direction
    ''' ("Both", or "Long" and "Short"), then "Step n" holding QuantityPercent and "Condition n",
    ''' each condition holding an "Order" list and, when a stop is attached, a list named after the
    ''' stop. Leaf values are parameter types, and SetParameters walks the same keys.
    ''' </summary>
    Public Overrides Sub GetParameterList(ByVal colList As SortedList)
        Const sPROCEDURE As String = "GetParameterList"
        Dim info As String = String.Empty
        Dim fBoth As Boolean
        Dim oTradePlan As ITradePlan = Nothing
        Dim colLongShort As SortedList
        Dim colStep As SortedList
        Dim colCondition As SortedList
        Dim colOrder As SortedList
        Dim colStop As SortedList
        Dim oCondition As ITradeCondition
        Dim oStep As ITradeStep
        Dim oStop As INSPlottable
        Dim nLongShort As Integer
        Dim nCond As Integer
        Dim nStep As Integer
        Dim nStopParam As Integer

        Try
            ' Both plans are reset so that leftover run state cannot make otherwise equal plans
            ' compare as different below.
            ResetPlan(moTemplate.LongPlan)
            ResetPlan(moTemplate.ShortPlan)
            ' A clone of the short plan, set to the entry direction, is compared with the long
            ' plan. When they match, a single "Both" branch is listed instead of two.
            oTradePlan = moTradePlanMgr.CloneTradePlan(moTemplate.ShortPlan)
            oTradePlan.SetDirection(IOrder.enuOrderAction.eEnter)

            fBoth = moTemplate.LongPlan.CompareTo(oTradePlan) = 0
            oTradePlan = Nothing

            For nLongShort = 0 To 1
                colLongShort = New SortedList(New System.Collections.CaseInsensitiveComparer)

                ' In the "Both" case the loop runs once (Exit For below) using the long plan.
                ' Otherwise pass 0 lists the long plan and pass 1 the short plan.
                If fBoth Then
                    colList.Add("Both", colLongShort)
                    oTradePlan = moTradePlanMgr.CloneTradePlan(moTemplate.LongPlan)
                ElseIf nLongShort = 0 Then
                    colList.Add("Long", colLongShort)
                    oTradePlan = moTradePlanMgr.CloneTradePlan(moTemplate.LongPlan)
                End If
                If nLongShort = 1 Then
                    colList.Add("Short", colLongShort)
                    oTradePlan = moTradePlanMgr.CloneTradePlan(moTemplate.ShortPlan)
                End If
                ' Reached only when no plan was chosen. It ends the whole listing.
                If oTradePlan Is Nothing Then Exit Sub

                For nStep = 0 To oTradePlan.NumSteps - 1
                    colStep = New SortedList(New System.Collections.CaseInsensitiveComparer)
                    ' Step and condition keys are numbered from 1, so plan step 0 is listed as
                    ' "Step 1".
                    colLongShort.Add("Step " & CStr(nStep + 1), colStep)

                    oStep = oTradePlan.Steps(nStep)

                    ' Step-level QuantityPercent is listed once per step, alongside the
                    ' per-condition order quantities.
                    colStep.Add("QuantityPercent", enuParamType.eDouble)

                    For nCond = 0 To oStep.NumConditions - 1
                        oCondition = oStep.Conditions(nCond)

                        colCondition = New SortedList(New System.Collections.CaseInsensitiveComparer)
                        colStep.Add("Condition " & CStr(nCond + 1), colCondition)

                        colOrder = New SortedList(New System.Collections.CaseInsensitiveComparer)
                        colCondition.Add("Order", colOrder)
                        colOrder.Add("QuantityPercent", enuParamType.eDouble)
                        colOrder.Add("StopQuantity", enuParamType.eDouble)
                        colOrder.Add("LimitQuantity", enuParamType.eDouble)
                        colOrder.Add("TrailQuantity", enuParamType.eDouble)
                        colOrder.Add("TimeLimit", enuParamType.eInteger)
                        colOrder.Add("ATRPeriods", enuParamType.eInteger)

                        colStop = New SortedList(New System.Collections.CaseInsensitiveComparer)
                        ' The stop branch is only added when a stop object is attached. The stop's
                        ' own parameters follow the two shared stop settings, keyed by the stop's
                        ' parameter names.
                        If Not oCondition.Stop Is Nothing Then
                            colCondition.Add(oCondition.Stop.Name, colStop)

                            oStop = oCondition.Stop

                            colStop.Add("UseClosePrice", enuParamType.eBoolean)
                            colStop.Add("Unit", enuParamType.eInteger)

                            For nStopParam = 0 To oStop.NumParameters - 1
                                colStop.Add(oStop.ParameterName(nStopParam), oStop.ParameterType(nStopParam))
                            Next
                        End If
                    Next
                Next

                If fBoth Then Exit For
            Next

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, info)
            'The code in this Catch handles any native exceptions that might occur
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & info, False)
        End Try
    End Sub

    ''' <summary>
    ''' Applies a parameter tree shaped like GetParameterList's output onto the template plans, then
    ''' stores the template in the strategy database. Keys missing from the tree leave the current
    ''' values in place.
    ''' </summary>
    Public Overrides Sub SetParameters(ByVal colList As SortedList)
        Const sPROCEDURE As String = "SetParameters"
        Dim info As String = String.Empty
        Dim nLongShort As Integer
        Dim nStep As Integer
        Dim nCond As Integer
        Dim nStopParam As Integer
        Dim fBoth As Boolean
        Dim fLong As Boolean
        Dim fShort As Boolean
        Dim oTradePlan As ITradePlan = Nothing
        Dim colLongShort As SortedList = Nothing
        Dim colStep As SortedList
        Dim colCondition As SortedList
        Dim colOrder As SortedList
        Dim colStop As SortedList
        Dim oCondition As ITradeCondition
        Dim oStep As ITradeStep
        Dim oStop As ITradeCondition.TypeStopInfo
        Dim oConn As CADOConnection

        Try
            ' Connection on the path recorded by LoadSettings. It is opened only after all edits
            ' have been applied.
            oConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;" & _
                "Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;" & _
                "Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;" & _
                "Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msStrategyPath)

            For nLongShort = 0 To 1
                ' The flags are re-read on each pass. "Both" takes precedence over the
                ' per-direction keys, and its edits are applied to the long plan.
                fBoth = colList.Contains("Both")
                fLong = colList.Contains("Long")
                fShort = colList.Contains("Short")

                If fBoth Then
                    oTradePlan = moTemplate.LongPlan
                    colLongShort = colList.Item("Both")
                ElseIf nLongShort = 0 And fLong Then
                    oTradePlan = moTemplate.LongPlan
                    colLongShort = colList.Item("Long")
                ElseIf fShort Then
                    oTradePlan = moTemplate.ShortPlan
                    colLongShort = colList.Item("Short")
                End If
                If oTradePlan Is Nothing Then Exit Sub

                For nStep = 0 To oTradePlan.NumSteps - 1
                    ' Step keys are 1-based: plan step 0 is read from "Step 1", and conditions
                    ' follow the same numbering.
                    If colLongShort.Contains("Step " & CStr(nStep + 1)) = True Then
                        oStep = oTradePlan.Steps(nStep)

                        colStep = colLongShort.Item("Step " & CStr(nStep + 1))

                        If colStep.Contains("QuantityPercent") Then oStep.QuantityPercent = colStep("QuantityPercent")

                        For nCond = 0 To oStep.NumConditions - 1
                            If colStep.Contains("Condition " & CStr(nCond + 1)) = True Then
                                oCondition = oStep.Conditions(nCond)

                                colCondition = colStep.Item("Condition " & CStr(nCond + 1))

                                If colCondition.Contains("Order") Then
                                    colOrder = colCondition.Item("Order")

                                    If colOrder.Contains("QuantityPercent") Then oCondition.QuantityPercent = colOrder("QuantityPercent")
                                    ' The order quantities are stored on the condition as offsets:
                                    ' StopQuantity, LimitQuantity and TrailQuantity become
                                    ' StopOffset, LimitOffset and TrailOffset as Single.
                                    If colOrder.Contains("StopQuantity") Then oCondition.StopOffset = CSng(colOrder("StopQuantity"))
                                    If colOrder.Contains("LimitQuantity") Then oCondition.LimitOffset = CSng(colOrder("LimitQuantity"))
                                    If colOrder.Contains("TrailQuantity") Then oCondition.TrailOffset = CSng(colOrder("TrailQuantity"))
                                    If colOrder.Contains("TimeLimit") Then oCondition.TimeLimit = colOrder("TimeLimit")
                                    If colOrder.Contains("ATRPeriods") Then oCondition.ATRPeriods = colOrder("ATRPeriods")
                                End If

                                ' Stop values are matched by the stop's current name. A tree built
                                ' against a different stop type is therefore ignored for that
                                ' condition.
                                If Not oCondition.Stop Is Nothing AndAlso colCondition.Contains(oCondition.Stop.Name) = True Then
                                    oStop = oCondition.StopInfo

                                    colStop = colCondition.Item(oCondition.Stop.Name)

                                    If colStop.Contains("UseClosePrice") Then oStop.bUseClosePrice = colStop("UseClosePrice")
                                    If colStop.Contains("Unit") Then oStop.nUnit = CInt(colStop("Unit"))
                                    ' Each stored stop parameter is looked up by its own name, so
                                    ' parameters absent from the tree keep their values.
                                    For nStopParam = 0 To oStop.nNumParams - 1
                                        If colStop.Contains(oStop.asParamNames(nStopParam)) = True Then
                                            oStop.afParamValues(nStopParam) = colStop(oStop.asParamNames(nStopParam))
                                        End If
                                    Next
                                End If
                            End If
                        Next
                    End If
                Next

                ' With "Both", clones of the edited long plan become both plans and the loop ends.
                ' A short-only tree also ends after its single pass.
                If fBoth Then
                    moTemplate.LongPlan = moTradePlanMgr.CloneTradePlan(oTradePlan)
                    moTemplate.ShortPlan = moTradePlanMgr.CloneTradePlan(oTradePlan)
                    Exit For
                ElseIf nLongShort = 0 And fLong Then
                    moTemplate.LongPlan = moTradePlanMgr.CloneTradePlan(oTradePlan)
                ElseIf fShort Then
                    moTemplate.ShortPlan = moTradePlanMgr.CloneTradePlan(oTradePlan)
                    If nLongShort = 0 Then Exit For
                End If
            Next

            ' Persist selections to template table...
            oConn.Open()

            ' SaveTemplateData replaces the block's single stored row with the edited template.
            SaveTemplateData(oConn, moTemplate)

            oConn.Close()
            oConn.Dispose()

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, info)
            'The code in this Catch handles any native exceptions that might occur
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & info, False)
        End Try
    End Sub

    ''' <summary>
    ''' Builds this block's output for one periodicity and compression. The plan line (bar numbers
    ''' plus long and short scores) comes from the first child signal when there are several
    ''' children, otherwise from oSignals itself. The remaining children that vote or have tracks
    ''' form a driver line. ApplyPlan then simulates trades over records nStartRec to nStartRec +
    ''' nNumRec - 1, and the marked line and the orders are written back.
    ''' </summary>
    Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase)
        Const sPROCEDURE As String = "Analyze"
        Dim info As String = String.Empty
        Dim lStartTime As Long
        Dim anTBO() As Integer
        Dim anTradeTBO() As Integer = Nothing
        Dim anLongScore() As Short = Nothing
        Dim anShortScore() As Short = Nothing
        Dim anDriverTBO() As Integer = Nothing
        Dim anDriverScore() As Short = Nothing
        Dim aoOrders() As COrderStrategy = Nothing
        Dim fOneStep As Boolean
        Dim nIndex As Integer
        Dim nNumPlanLines As Integer
        Dim nNumOrders As Integer
        Dim nNumDriverLines As Integer

        Try
            Dim oOTDP As COTDPBase
            Dim oPeriod As New CPeriod(nPeriodicity, nCompression)
            Dim oNewSignals As CVotingSignalsBase

            lStartTime = Now.Ticks

            If oSignals.NumChildSignals > 1 Then
                nNumPlanLines = oSignals.ChildSignals(0).VotedSignalsRange(oPeriod.Periodicity, oPeriod.Compression, 0, oDP.NumRec, anTradeTBO, anLongScore, anShortScore)
            Else
                nNumPlanLines = oSignals.VotedSignalsRange(oPeriod.Periodicity, oPeriod.Compression, 0, oDP.NumRec, anTradeTBO, anLongScore, anShortScore)
            End If

            ' Nothing to simulate when there is no data, no requested range, no template or an
            ' empty plan line. A vote line without data is still written for this period before
            ' returning.
            fOneStep = (oDP.NumRec <= 0) Or (nNumRec <= 0)
            fOneStep = fOneStep Or moTemplate Is Nothing
            fOneStep = fOneStep Or nNumPlanLines <= 0
            If fOneStep Then
                oSignals.SetVoteLine(oPeriod.Periodicity, oPeriod.Compression, 0, Nothing, Nothing, Nothing, Nothing)
                Exit Sub
            End If

            oNewSignals = New CVotingSignals("", False, False, False, 0)
            ' Child 0 is the plan line, so drivers start at index 1. Children with tracks are
            ' voted through moVote before being added.
            For nIndex = 1 To oSignals.NumChildSignals - 1
                If oSignals.ChildSignals(nIndex).HasVote Then
                    oNewSignals.NumChildSignals += 1
                    oNewSignals.ChildSignals(oNewSignals.NumChildSignals - 1) = oSignals.ChildSignals(nIndex)
                ElseIf oSignals.ChildSignals(nIndex).HasTracks Then
                    moVote.Analyze(oDP, oPeriod.Periodicity, oPeriod.Compression, nStartRec, nNumRec, bOptimize, tSettings, oSymbol, oResult, oSignals.ChildSignals(nIndex))
                    oNewSignals.NumChildSignals += 1
                    oNewSignals.ChildSignals(oNewSignals.NumChildSignals - 1) = oSignals.ChildSignals(nIndex)
                End If
            Next

            ' With several drivers the combined set is voted first. A single driver's line is read
            ' directly.
            If oNewSignals.NumChildSignals > 0 Then
                If oNewSignals.NumChildSignals > 1 Then
                    moVote.Analyze(oDP, oPeriod.Periodicity, oPeriod.Compression, nStartRec, nNumRec, bOptimize, tSettings, oSymbol, oResult, oNewSignals)
                    nNumDriverLines = oNewSignals.VotedSignalsRange(oPeriod.Periodicity, oPeriod.Compression, 0, oDP.NumRec, anDriverTBO, anDriverScore, anDriverScore)
                Else
                    nNumDriverLines = oNewSignals.ChildSignals(0).VotedSignalsRange(oPeriod.Periodicity, oPeriod.Compression, 0, oDP.NumRec, anDriverTBO, anDriverScore, anDriverScore)
                End If
            End If

            ' An empty driver line is passed on as Nothing.
            If nNumDriverLines = 0 Then anDriverTBO = Nothing
            ' ApplyPlan marks entries and exits directly in the array it receives, so it gets this
            ' copy sized to the number of plan lines.
            ReDim anTBO(nNumPlanLines - 1)
            anTradeTBO.CopyTo(anTBO, 0)

            ' Implicit narrowing to COTDPBase. A data provider of any other type throws
            ' InvalidCastException here.
            oOTDP = oDP

            ' The last scanned record is nStartRec + nNumRec - 1; for example, start 100 with 50
            ' records scans 100 to 149. MechanicalExits is evaluated once per call and copied onto
            ' every order.
            nNumOrders = ApplyPlan(oDP, oOTDP, oOTDP.ArrTBO, oOTDP.ArrClose, oOTDP.TradePeriodPC.NumBarsPerYear, tSettings.tCommissions, anLongScore, anShortScore, _
                anTBO, anDriverTBO, nNumPlanLines, aoOrders, nStartRec, nStartRec + nNumRec - 1, MechanicalExits)

            ' The marked line replaces the vote line and the orders are attached for the same
            ' period. TickCount is incremented only after both are set.
            oSignals.SetVoteLineRange(oPeriod.Periodicity, oPeriod.Compression, 0, nNumPlanLines, anTBO, anLongScore, anShortScore)
            oSignals.SetOrders(oPeriod.Periodicity, oPeriod.Compression, nNumOrders, aoOrders)
            oSignals.TickCount(oPeriod.Periodicity, oPeriod.Compression) += 1

            TraceTiming(lStartTime, "Analyzing Trade Plans: ")

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, info)
            'The code in this Catch handles any native exceptions that might occur
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & info, False)
        End Try
    End Sub

    ''' <summary>
    ''' Draws the plan steps of existing orders on an order-signals plot. An order is replayed when
    ''' its exit lies in the visible range and it either executed both entry and exit or exits on
    ''' the last visible bar. Each such order runs through ProcessPlan in plot mode from its signal
    ''' bar, and the plan is reset afterwards.
    ''' </summary>
    Public Overrides Sub Plot(ByVal sUniqueID As String, ByVal sName As String, ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oPlot As CSystemPlotExBase, ByVal oDisplaySettings As INSDisplaySettings)
        Const sPROCEDURE As String = "Plot"
        Dim info As String = String.Empty
        Dim oSignals2 As CVotingSignalsBase
        Dim nSignals As Integer
        Dim anSigTBO() As Integer = Nothing
        Dim anSig() As Integer = Nothing
        Dim anSigLongScore() As Short = Nothing
        Dim anSigShortScore() As Short = Nothing
        Dim aoOrders() As COrderStrategy = Nothing
        Dim oOrder As COrderStrategy
        Dim oNewOrder As COrderStrategy
        Dim lStartTime As Long
        Dim oPlan As ITradePlan
        Dim oOTDP As COTDPBase
        Dim oProfitData As CProfitData
        Dim fCloseableQuantity As Single
        Dim fLastOrderPrice As Single
        Dim nLastOrderRec As Integer
        Dim afReturnNet() As Single = Nothing
        Dim afReturnGross() As Single = Nothing
        Dim afTimeWidth() As Single = Nothing
        Dim afAmountInvested() As Single = Nothing
        Dim nNumPlanExits As Integer
        Dim nFinalExitRec As Integer
        Dim nFinalExitCode As Integer
        Dim oTradeCommissions As TypeTradeCommissions

        Try
            lStartTime = Now.Ticks

            If moTemplate Is Nothing Then Exit Sub
            If oPlot.PlotType <> enuPlotType.eOrderSignals Then Exit Sub

            ' Orders are read back from the signals stored under this block's ID, which are the
            ' ones Analyze attached with SetOrders.
            oSignals2 = oSignals.GetSignals(sUniqueID)
            If oSignals2 Is Nothing Then Exit Sub

            nSignals = oSignals2.VotedSignals(nPeriodicity, nCompression, anSigTBO, anSig, anSigLongScore, anSigShortScore)

            If nSignals = 0 Then Exit Sub

            oSignals2.GetOrders(nPeriodicity, nCompression, aoOrders)

            oOTDP = oDP
            oProfitData = CProfitData.GetProfitData(oSymbol, oOTDP)

            ' The visible range is nStartRec to nStartRec + nNumRec - 1. An order exiting on its
            ' last bar is drawn even if its execution codes are still zero.
            For Each oOrder In aoOrders
                If (oOrder.nExitRec >= nStartRec) And (oOrder.nExitRec <= nStartRec + nNumRec - 1) And
                        ((oOrder.nEntryExecution <> 0 And oOrder.nExitExecution <> 0) Or oOrder.nExitRec = nStartRec + nNumRec - 1) Then
                    oNewOrder = New COrderStrategy

                    If oOrder.bLong Then
                        oPlan = moTemplate.LongPlan
                    Else
                        oPlan = moTemplate.ShortPlan
                    End If
                    ' Replays use a unit initial quantity, as ApplyPlan does, so each step's
                    ' quantity is its percentage divided by 100.
                    oPlan.InitialQuantity = 1
                    fCloseableQuantity = 0

                    ReDim oNewOrder.aoOrderTradePlan(INITIAL_TPORDER_SIZE)

                    ' Plot mode: tCommissions is an unset local here and the fills written into
                    ' oNewOrder are discarded right after. Only the drawing done by PlotTradeStep
                    ' remains.
                    ProcessPlan(oPlan, oDP, oOTDP, oOTDP.ArrTBO, oOrder.nSigEntryRec, oOrder.nSigEntryRec, oOrder.nExitRec, anSigLongScore, anSigShortScore, _
                     oTradeCommissions, oOTDP.TradePeriodPC.NumBarsPerYear, oNewOrder, fCloseableQuantity, fLastOrderPrice, nLastOrderRec, afReturnNet, _
                     afReturnGross, afTimeWidth, afAmountInvested, 0, nNumPlanExits, nFinalExitRec, nFinalExitCode, False, True, oPlot, oDisplaySettings)

                    oNewOrder = Nothing

                    ' Clears the marks ProcessPlan left on the shared template plan before the
                    ' next order is replayed.
                    ResetPlan(oPlan)
                End If
            Next

            TraceTiming(lStartTime, "Plotting Trade Plans: ")

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, info)
            'The code in this Catch handles any native exceptions that might occur
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & info, False)
        End Try
    End Sub

    ''' <summary>
    ''' Has an empty body, so no current stops are reported.
    ''' </summary>
    Public Overrides Sub GetCurrentStops(ByVal sUniqueId As String, ByVal oDP As CNSDPBase,
                                         ByVal oSignals As CVotingSignalsBase, ByVal oResult As CVotingResultBase, ByVal oStopInfo As CStopInfoBase)
        Const sPROCEDURE As String = "GetCurrentStops"
        Dim info As String = String.Empty
        Try


        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, info)
            'The code in this Catch handles any native exceptions that might occur
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & info, False)
        End Try
    End Sub


    ''' <summary>
    ''' Has an empty body, so track clicks are ignored.
    ''' </summary>
    Public Overrides Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueID As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sName As String, ByVal nType As enuTrackType)
        Const sPROCEDURE As String = "ClickTrack"
        Dim info As String = String.Empty
        Try


        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, info)
            'The code in this Catch handles any native exceptions that might occur
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & info, False)
        End Try
    End Sub

    ''' <summary>
    ''' A right click without modifiers opens the system assistant. A right click with Shift calls
    ''' DoVoteProbe, whose body is empty.
    ''' </summary>
    Public Overrides Sub ClickVote(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyID As String, ByVal sBlockID As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oSymbol As INSSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String)
        Const sPROCEDURE As String = "ClickVote"
        Dim info As String = String.Empty
        Try
            If (nButton) = enuMouseButtons.mbRightButton And CInt(nShift) = enuShiftHeldDown.shNoShift Then
                DoAssistant(oDP, oResult)
            ElseIf (nButton) = enuMouseButtons.mbRightButton And CInt(nShift) = enuShiftHeldDown.shShift Then
                DoVoteProbe(oDP, oSignals, lRec)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, info)
            'The code in this Catch handles any native exceptions that might occur
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & info, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False as soon as any condition in either plan has a next-pivot-point stop attached,
    ''' and True otherwise, including when no template is loaded. Analyze and GetStops pass the
    ''' result to ApplyPlan, which copies it onto each order.
    ''' </summary>
    Public Overrides Function MechanicalExits() As Boolean
        Const sPROCEDURE As String = "MechanicalExits"
        Dim info As String = String.Empty
        Dim oStep As ITradeStep
        Dim oCondition As ITradeCondition

        Try
            If Not moTemplate Is Nothing Then
                For Each oStep In moTemplate.LongPlan.Steps
                    For Each oCondition In oStep.Conditions
                        If Not oCondition.Stop Is Nothing AndAlso TypeOf oCondition.Stop Is OTStops2008.CStops_NextPivotPoint Then
                            MechanicalExits = False
                            Exit Function
                        End If
                    Next
                Next

                For Each oStep In moTemplate.ShortPlan.Steps
                    For Each oCondition In oStep.Conditions
                        If Not oCondition.Stop Is Nothing AndAlso TypeOf oCondition.Stop Is OTStops2008.CStops_NextPivotPoint Then
                            MechanicalExits = False
                            Exit Function
                        End If
                    Next
                Next
            End If

            MechanicalExits = True
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, info)
            'The code in this Catch handles any native exceptions that might occur
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & info, False)
        End Try
    End Function

#End Region

#Region " Scriptable and Programmable (SDK) Methods and Properties "

    ''' <summary>
    ''' Shared access to the block name without needing an instance.
    ''' </summary>
    Friend Shared Function BlockName() As String

        BlockName = BLOCK_NAME

    End Function

#End Region

#Region " VBS Methods and Properties "

#Region " Scriptable Delegate Methods and Properties "


    ''' <summary>
    ''' VBA notifications for this block are labelled with the block name.
    ''' </summary>
    Public Overrides ReadOnly Property VBAScriptNotifyName() As String
        Get
            Const sPROCEDURE As String = "VBAScriptNotifyName"
            Dim info As String = String.Empty

            Try
                VBAScriptNotifyName = Name()

            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, info)
                'The code in this Catch handles any native exceptions that might occur
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & info, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property VBAScriptNotifyPriority() As AlbeTix.enumNotifyPriority
        Get
            Const sPROCEDURE As String = "VBAScriptNotifyPriority"
            Dim info As String = String.Empty

            Try
                VBAScriptNotifyPriority = enumNotifyPriority.Support_Script_Changed

            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, info)
                'The code in this Catch handles any native exceptions that might occur
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & info, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Only deleted stop scripts matter, and only once the block has been loaded. The manager's SDK
    ''' collections are then refreshed.
    ''' </summary>
    Public Overrides Sub VBAScriptDeleted(ByVal nType As AlbeTix.enumVBAScriptType, ByVal sProgID As String)
        Const sPROCEDURE As String = "VBAScriptDeleted"
        Dim info As String = String.Empty

        Try
            If nType <> enumVBAScriptType.eVBAStops Then Exit Sub

            If msStrategyPath Is Nothing Then Exit Sub

            moTradePlanMgr.UpdateSDKCollections()


        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, info)
            'The code in this Catch handles any native exceptions that might occur
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & info, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reacts when any of the changed scripts is a stop script. It refreshes the manager's
    ''' collections and pushes the stored stop settings back into the compiled VBA stop objects of
    ''' both plans.
    ''' </summary>
    Public Overrides Sub VBAScriptChanged(ByRef anType() As AlbeTix.enumVBAScriptType, ByRef asProgID() As String)
        Const sPROCEDURE As String = "VBAScriptChanged"
        Dim info As String = String.Empty
        Dim nTypeIndex As Integer
        Dim fFound As Boolean

        Try
            If msStrategyPath Is Nothing Then Exit Sub

            ' Make sure a stop script is being compiled...
            For nTypeIndex = 0 To anType.Length - 1
                ' Elements are read through GetValue and CInt, so the comparison uses the enum's
                ' integer value.
                If CInt(anType.GetValue(nTypeIndex)) = enumVBAScriptType.eVBAStops Then
                    fFound = True
                    Exit For
                End If
            Next nTypeIndex
            If fFound Then
                moTradePlanMgr.UpdateSDKCollections()

                ' Reset the pointers to our templates properly (i.e. for other stops)..
                If Not moTemplate Is Nothing Then
                    PrepareVBAStops(moTemplate.LongPlan)
                    PrepareVBAStops(moTemplate.ShortPlan)
                End If
            End If
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, info)
            'The code in this Catch handles any native exceptions that might occur
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & info, False)
        End Try
    End Sub

    ''' <summary>
    ''' Has an empty body.
    ''' </summary>
    Public Overrides Sub VBAScriptChangedFinalCall()
        Const sPROCEDURE As String = "VBAScriptChangedFinalCall"
        Dim info As String = String.Empty

        Try

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, info)
            'The code in this Catch handles any native exceptions that might occur
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & info, False)
        End Try
    End Sub

    ''' <summary>
    ''' Support-module, trade-plan, system SDK delegate and draw-tool compiles leave the plans
    ''' alone. Any other compile type re-syncs the VBA stop objects with the stored stop settings.
    ''' </summary>
    Public Overrides Sub DelegatesUpdated(ByVal nType As AlbeTix.enuVBACompileProject)
        Const sPROCEDURE As String = "DelegatesUpdated"
        Dim info As String = String.Empty

        Try
            If nType = enuVBACompileProject.eSupportModuleCompile Then
            ElseIf nType = enuVBACompileProject.eTradePlansCompile Then
            ElseIf nType = enuVBACompileProject.eSystemSDKDelegate Then
            ElseIf nType <> enuVBACompileProject.eDrawToolCompile Then
                If Not moTemplate Is Nothing Then
                    PrepareVBAStops(moTemplate.LongPlan)
                    PrepareVBAStops(moTemplate.ShortPlan)
                End If
            End If

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, info)
            'The code in this Catch handles any native exceptions that might occur
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & info, False)
        End Try
    End Sub

#End Region

#End Region

#Region " INI Methods "

    ''' <summary>
    ''' Writes the two settings that ApplySettings reads back. The entry type is stored as its
    ''' integer value.
    ''' </summary>
    Friend Sub SaveINISettings(ByVal oIni As CIni)

        oIni.SaveData("TradePlanExecution", "EnterTrades", CInt(mnEntryType))

        oIni.SaveData("General", "SettingsDate", mdSettingsDate)

    End Sub

#End Region

#Region " Root Methods "

    ''' <summary>
    ''' Accepts the table only when it has a TemplateBase text column of 255 characters as primary
    ''' key, a binary TradePlanData column and no other fields. Anything else raises error -1 with a
    ''' schema message.
    ''' </summary>
    Private Sub ValidateTables(ByVal oConn As CADOConnection)
        Dim fRes As Boolean

        fRes = oConn.FieldTypeCheck(msUniqueID & "_Data", "TemplateBase", OleDb.OleDbType.WChar, 255, True, False, Nothing) And _
            oConn.FieldTypeCheck(msUniqueID & "_Data", "TradePlanData", OleDb.OleDbType.Binary, 0, False, False, Nothing)
        fRes = fRes And oConn.PrimaryKeyCheck(msUniqueID & "_Data", New String() {"TemplateBase"})
        fRes = fRes And oConn.NumFieldCheck(msUniqueID & "_Data", 2)

        If Not fRes Then
            Call Err.Raise(-1, "CBlockTradePlans.ValidateTables", "The strategy database has an incorrect schema, and cannot be loaded!")
        End If
    End Sub

    ''' <summary>
    ''' Always produces an empty _Data table: an existing one is dropped together with its contents,
    ''' then recreated with TemplateBase as primary key.
    ''' </summary>
    Private Sub CreateTradePlansTable(ByVal oConn As CADOConnection)
        Dim sCmd As String

        If oConn.TableExists(msUniqueID & "_Data") Then
            sCmd = "Drop Table [" & msUniqueID & "_Data]"
            oConn.ExecuteNonQuery(sCmd)
        End If

        sCmd = "CREATE TABLE [" & msUniqueID & "_Data] ([TemplateBase]  TEXT(255) NOT NULL, " & _
            " [TradePlanData] IMAGE, Primary Key ([TemplateBase]))"
        oConn.ExecuteNonQuery(sCmd)
    End Sub

    ''' <summary>
    ''' Shows the modal system assistant, titled with this block's ID.
    ''' </summary>
    Public Sub DoAssistant(ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase)
        Const sPROCEDURE As String = "DoAssistant"
        Dim info As String = String.Empty

        Try
            Dim oAssist As FrmSystemAssistant
            oAssist = New FrmSystemAssistant("Assistant for " & msUniqueID, Nothing, msUniqueID, "", "", "", "", False, enuSystemClass.eVoting)
            oAssist.ShowDialog()

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, info)
            'The code in this Catch handles any native exceptions that might occur
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & info, False)
        End Try

    End Sub

    ''' <summary>
    ''' Has an empty body.
    ''' </summary>
    Public Sub DoVoteProbe(ByVal oDP As CNSDPBase, ByVal oSignals As CVotingSignalsBase, ByVal nRec As Integer)
        Const sPROCEDURE As String = "DoVoteProbe"
        Dim info As String = String.Empty

        Try


        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, info)
            'The code in this Catch handles any native exceptions that might occur
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & info, False)
        End Try
    End Sub

    ''' <summary>
    ''' Scans records nBeg to nEnd of the signal line for entries and runs the plan for each
    ''' accepted one. An accepted bar is visited twice. In state None the entry is validated and an
    ''' order slot created; nIndex is then stepped back, and on the revisit the pending state runs
    ''' the single-trade overload. The return value is the number of orders kept in aoOrders.
    ''' </summary>
    Friend Overloads Function ApplyPlan(ByVal oDP As CNSDPBase, ByVal oOTDP As COTDPBase, ByVal anTBO() As Integer, ByVal afClose() As Single, ByVal nNumBarsPerYear As Integer, _
        ByVal tCommissions As TypeTradeCommissions, ByVal anLongScore() As Short, ByVal anShortScore() As Short, _
        ByRef anSig() As Integer, ByVal anExitSig() As Integer, ByVal nNumSig As Integer, ByRef aoOrders() As COrderStrategy, _
        ByVal nBeg As Integer, ByVal nEnd As Integer, ByVal bMechanicalExits As Boolean) As Integer

        Dim nSigCnt As Integer
        Dim nSigState As enuSignalState
        Dim nIndex As Integer
        Dim afAPRNet() As Single
        Dim afAPRGross() As Single

        ' The arrays are sized for nNumSig orders and trimmed to the real count after the scan.
        ReDim aoOrders(nNumSig - 1)
        ReDim afAPRNet(nNumSig - 1)
        ReDim afAPRGross(nNumSig - 1)

        For nIndex = nBeg To nEnd
            Select Case nSigState
                Case enuSignalState.None
                    ' Long is tested before short. On a bar carrying both, only the long entry is
                    ' considered; if it is rejected, the short bit is not examined on this pass.
                    If anSig(nIndex) And enuSignals.eLong Then
                        If IsValidEntry(True, anSig(nIndex)) Then
                            nSigState = enuSignalState.PendingLong
                            ' Stepping back makes the For loop revisit this same bar, now in
                            ' PendingLong, so the trade starts on the signal bar.
                            nIndex -= 1

                            aoOrders(nSigCnt) = New COrderStrategy
                        Else
                            ' A rejected long entry has its long bit cleared from the line.
                            anSig(nIndex) = anSig(nIndex) And Not enuSignals.eLong
                        End If
                    ElseIf anSig(nIndex) And enuSignals.eShort Then
                        If IsValidEntry(False, anSig(nIndex)) Then
                            nSigState = enuSignalState.PendingShort
                            nIndex -= 1

                            aoOrders(nSigCnt) = New COrderStrategy
                        Else
                            anSig(nIndex) = anSig(nIndex) And Not enuSignals.eShort
                        End If
                    End If
                Case enuSignalState.PendingLong
                    ' The single-trade overload gets nIndex as both start and signal record and
                    ' marks the line from there. The scan then continues with the next bar. Bars
                    ' inside the trade have been cleared, so they no longer hold entries.
                    If ApplyPlan(True, oDP, oOTDP, anTBO, anLongScore, anShortScore, anSig, nIndex, nEnd, nIndex, tCommissions, aoOrders(nSigCnt), nNumBarsPerYear, bMechanicalExits, afAPRNet(nSigCnt), afAPRGross(nSigCnt)) Then
                        nSigCnt += 1
                        ' With OneOrderOnly, the first produced trade ends the scan.
                        If mbOneOrderOnly Then Exit For
                    End If
                    ' The state returns to None whether or not a trade was produced. An unused
                    ' slot is overwritten by the next accepted entry, because nSigCnt did not
                    ' advance.
                    nSigState = enuSignalState.None
                Case enuSignalState.PendingShort
                    If ApplyPlan(False, oDP, oOTDP, anTBO, anLongScore, anShortScore, anSig, nIndex, nEnd, nIndex, tCommissions, aoOrders(nSigCnt), nNumBarsPerYear, bMechanicalExits, afAPRNet(nSigCnt), afAPRGross(nSigCnt)) Then
                        nSigCnt += 1
                        If mbOneOrderOnly Then Exit For
                    End If
                    nSigState = enuSignalState.None
            End Select
        Next nIndex

        ' ReDim Preserve to nSigCnt - 1 yields an empty array when no order was kept.
        If nSigCnt <> nNumSig Then
            ReDim Preserve aoOrders(nSigCnt - 1)
            ReDim Preserve afAPRNet(nSigCnt - 1)
            ReDim Preserve afAPRGross(nSigCnt - 1)
        End If

        ' Per-order profit percentages and APR are derived only when orders exist.
        If nSigCnt > 0 Then CalculateTradePlanOrders(anTBO, nNumBarsPerYear, oDP.ProfitData, tCommissions, aoOrders, afAPRNet, afAPRGross, nSigCnt)

        ApplyPlan = nSigCnt
    End Function

    ''' <summary>
    ''' Runs one trade through the long or short plan starting at nStartRec and fills oOrder. It
    ''' sets entry and exit records and values, the fill list scaled to the largest exposure, the
    ''' stop snapshot and the execution codes. It also writes entry and exit marks into anSig, and
    ''' the caller sees them because arrays are references. Returns True once the plan ran, and
    ''' False when nStartRec is not above 0 or the plan is Nothing.
    ''' </summary>
    Friend Overloads Function ApplyPlan(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByVal oOTDP As IOTDP, ByVal anTBO() As Integer,
                              ByVal anLongScore() As Short, ByVal anShortScore() As Short, ByVal anSig() As Integer, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal nSigRec As Integer,
                              ByVal tCommissions As TypeTradeCommissions, ByRef oOrder As COrderStrategy, ByVal nNumBarsPerYear As Integer,
                              ByVal bMechanicalExits As Boolean, ByRef fAPRNet As Single, ByRef fAPRGross As Single) As Boolean

        Dim afReturnNet() As Single = Nothing
        Dim afReturnGross() As Single = Nothing
        Dim afTimeWidth() As Single = Nothing
        Dim afAmountInvested() As Single = Nothing
        Dim bCancelledEntry As Boolean
        Dim fOrders As Boolean
        Dim fFinalExecuted As Boolean
        Dim fCloseableQuantity As Single
        Dim fLastOrderPrice As Single
        Dim fAPRExposure As Single
        Dim fAPROverlap As Single
        Dim fAPRWL As Single
        Dim fAPRWeight As Single
        Dim fMaxExposure As Single
        Dim nExitBit As Integer
        Dim nFinalExitCode As Integer
        Dim nFinalExitRec As Integer
        Dim nLastOrderRec As Integer
        Dim nNumPlanExits As Integer
        Dim nNumPlanOrders As Integer
        Dim nIndex As Integer
        Dim nOrdBit As Integer
        Dim oPlan As ITradePlan
        Dim oOrder2 As COrderStrategy

        ' Scratch order filled by ProcessPlan. Only selected fields are copied into oOrder below.
        oOrder2 = New COrderStrategy

        ' Record 0 is never used as a start, so no trade can begin on the first bar.
        If nStartRec > 0 Then
            If bLong Then
                oPlan = moTemplate.LongPlan
            Else
                oPlan = moTemplate.ShortPlan
            End If
            If oPlan Is Nothing Then Exit Function

            ' Quantities are simulated for a unit position. LargestExposure then gives the divisor
            ' that normalizes fills and weights.
            oPlan.InitialQuantity = 1
            fMaxExposure = LargestExposure(oPlan)

            ' New fill array with INITIAL_TPORDER_SIZE + 1 slots. AppendOrder grows it as needed,
            ' and the trim below cuts it to nNumPlanOrders.
            ReDim oOrder2.aoOrderTradePlan(INITIAL_TPORDER_SIZE)

            ProcessPlan(oPlan, oDP, oOTDP, anTBO, nSigRec, nStartRec, nEndRec, anLongScore, anShortScore, tCommissions, nNumBarsPerYear, oOrder2, _
                fCloseableQuantity, fLastOrderPrice, nLastOrderRec, afReturnNet, afReturnGross, afTimeWidth, afAmountInvested, _
                nNumPlanOrders, nNumPlanExits, nFinalExitRec, nFinalExitCode, bCancelledEntry)

            ' The fill list is trimmed to the fills actually appended, or set to Nothing when
            ' there were none.
            If nNumPlanOrders > 0 Then
                ReDim Preserve oOrder2.aoOrderTradePlan(nNumPlanOrders - 1)
            Else
                oOrder2.aoOrderTradePlan = Nothing
            End If

            oOrder.bLong = bLong
            oOrder.sSource = msUniqueID
            oOrder.nSigEntryRec = nSigRec
            ' A cancelled entry keeps whatever entry record oOrder already had; the cancel record
            ' was stored on oOrder2 instead.
            If bCancelledEntry = False Then oOrder.nEntryRec = oOrder2.nEntryRec
            oOrder.aoOrderTradePlan = oOrder2.aoOrderTradePlan

            If bCancelledEntry = False Then
                ' ProcessEntry sets sSource on the first fill, so a non-Nothing source means the
                ' plan actually opened a position.
                fOrders = Not oOrder2.sSource Is Nothing
                If fOrders Then
                    For nIndex = 0 To nNumPlanExits - 1
                        ' Each exit's return is weighted by the quantity held over the largest
                        ' exposure and by its time width. Example: one exit with amount 1, max
                        ' exposure 1, width 0.02 years and net return 5 gives fAPRWL 0.1 and
                        ' exposure 0.02, so fAPRNet = 0.1 / 0.02 * 100 = 500.
                        fAPRWeight = afAmountInvested(nIndex) / fMaxExposure

                        fAPRWL = fAPRWL + fAPRWeight * afTimeWidth(nIndex) * afReturnNet(nIndex)
                        fAPROverlap = fAPROverlap + fAPRWeight * afTimeWidth(nIndex) * afReturnGross(nIndex)
                        fAPRExposure = fAPRExposure + fAPRWeight * afTimeWidth(nIndex)
                    Next
                    ' When no exits were recorded, the APR outputs keep their incoming values.
                    If fAPRExposure <> 0 Then
                        fAPRNet = fAPRWL / fAPRExposure * 100
                        fAPRGross = fAPROverlap / fAPRExposure * 100
                    End If

                    If Not oOrder.aoOrderTradePlan Is Nothing Then
                        For nIndex = 0 To oOrder.aoOrderTradePlan.Length - 1
                            With oOrder.aoOrderTradePlan(nIndex)
                                ' Fill quantities are rescaled so the largest single order becomes
                                ' 1. For example, orders of 0.5 and 0.25 with max exposure 0.5
                                ' become 1 and 0.5.
                                .fQuantity = .fQuantity / fMaxExposure
                            End With
                        Next
                    End If
                End If

                ' Entry execution code: &HF000000 plus &H1000 (long) or &H2000 (short) when no
                ' position was opened, and &H7000000 when one was.
                If Not fOrders Then
                    nOrdBit = &HF000000
                    If bLong Then
                        nOrdBit = nOrdBit Or &H1000
                    Else
                        nOrdBit = nOrdBit Or &H2000
                    End If
                Else
                    nOrdBit = &H7000000
                End If

                ' The trade counts as still open at the end when the scratch exit reached nEndRec,
                ' the plan did not complete and a position was opened.
                fFinalExecuted = (oOrder2.nExitRec >= nEndRec) And Not oPlan.Completed And fOrders

                If fFinalExecuted And (oOrder2.nEntryRec <= nEndRec) Then
                    ' A remaining open position gets &H1F0 as exit code unless a final exit code
                    ' was recorded. The stop snapshot of the last step is then kept on the order.
                    If System.Math.Abs(fCloseableQuantity) > MIN_QUANTITY Then
                        If nFinalExitCode = 0 Then
                            nExitBit = &H1F0
                        Else
                            nExitBit = nFinalExitCode
                        End If
                    End If

                    oOrder.asStops = oOrder2.asStops
                    oOrder.afStopLevels = oOrder2.afStopLevels
                    oOrder.abStopActive = oOrder2.abStopActive
                ElseIf oPlan.Completed Then
                    nExitBit = &H7000000
                    If nFinalExitCode = 0 Then
                        nFinalExitCode = &H170
                        nFinalExitRec = oOrder2.nExitRec
                    End If
                Else
                    nExitBit = &H1F0
                End If

                ' Bars strictly between the signal and the exit are cleared, so the entry scan in
                ' the list overload finds no new entries inside this trade.
                For nIndex = nSigRec + 1 To oOrder2.nExitRec - 1
                    anSig(nIndex) = 0
                Next nIndex
                ' A bare long or short signal on the exit bar is also cleared, but only when all
                ' three hold. The exit must lie after the entry, or the entry fell on the last
                ' record but not on the signal bar. And the trade must be either still open at the
                ' end or have never opened a position.
                If ((anSig(oOrder2.nExitRec) = enuSignals.eLong) Or (anSig(oOrder2.nExitRec) = enuSignals.eShort)) And _
                    (oOrder2.nEntryRec < oOrder2.nExitRec Or ((oOrder2.nEntryRec = nEndRec) And (oOrder2.nEntryRec <> nSigRec))) And _
                    (fFinalExecuted Or Not fOrders) Then
                    anSig(oOrder2.nExitRec) = 0
                End If

                If bLong Then
                    ' The entry bar gets &H10000 for long or &H20000 for short, plus the entry
                    ' code; IsValidEntry refuses later entries on bars carrying either bit unless
                    ' &H100000 is also set. The exit bar gets &H40000 (long) or &H80000 (short)
                    ' only for exit codes other than 0 and &H1F0.
                    anSig(oOrder2.nEntryRec) = anSig(oOrder2.nEntryRec) Or &H10000 Or nOrdBit
                    If nExitBit <> &H1F0 And nExitBit <> 0 Then
                        anSig(oOrder2.nExitRec) = anSig(oOrder2.nExitRec) Or &H40000 Or nExitBit
                    Else
                        anSig(oOrder2.nExitRec) = anSig(oOrder2.nExitRec) Or nExitBit
                    End If
                Else
                    anSig(oOrder2.nEntryRec) = anSig(oOrder2.nEntryRec) Or &H20000 Or nOrdBit
                    If nExitBit <> &H1F0 And nExitBit <> 0 Then
                        anSig(oOrder2.nExitRec) = anSig(oOrder2.nExitRec) Or &H80000 Or nExitBit
                    Else
                        anSig(oOrder2.nExitRec) = anSig(oOrder2.nExitRec) Or nExitBit
                    End If
                End If
                ' The final exit code is ORed in at its own record, which can differ from the exit
                ' record.
                anSig(nFinalExitRec) = anSig(nFinalExitRec) Or nFinalExitCode

                ' nADV takes the signal bar's score from the score array of the trade's direction,
                ' when that array was passed.
                If bLong Then
                    If Not anLongScore Is Nothing Then
                        oOrder.nADV = anLongScore(oOrder.nSigEntryRec)
                    End If
                Else
                    If Not anShortScore Is Nothing Then
                        oOrder.nADV = anShortScore(oOrder.nSigEntryRec)
                    End If
                End If

                If fOrders Then
                    ' The signal exit record is the final exit record when it lies within the
                    ' trade, otherwise the trade's exit record.
                    If nFinalExitRec >= oOrder2.nEntryRec And nFinalExitRec <= oOrder2.nExitRec Then
                        oOrder.nSigExitRec = nFinalExitRec
                    Else
                        oOrder.nSigExitRec = oOrder2.nExitRec
                    End If
                End If

                oOrder.fEntryValue = oOrder2.fEntryValue

                oOrder.fEntryExchangeRate = oOrder2.fEntryExchangeRate

                oOrder.nEntryExecution = nOrdBit
                oOrder.nExitRec = oOrder2.nExitRec
                oOrder.fExitValue = oOrder2.fExitValue
                oOrder.fExitExchangeRate = oOrder2.fExitExchangeRate
                If fOrders Then
                    oOrder.nExitExecution = nExitBit
                End If

                oOrder.fMargin = oOrder2.fMargin
            Else
                ' Cancelled entry: bars between the signal and the cancel record are cleared. The
                ' cancel record gets the direction bit plus &H1000 or &H2000, and the entry
                ' execution becomes &H7000000.
                oOrder.nEntryExecution = &H7000000
                For nIndex = nSigRec + 1 To oOrder2.nEntryRec - 1
                    anSig(nIndex) = 0
                Next nIndex
                If bLong Then
                    anSig(oOrder2.nEntryRec) = anSig(oOrder2.nEntryRec) Or &H10000 Or &H1000
                Else
                    anSig(oOrder2.nEntryRec) = anSig(oOrder2.nEntryRec) Or &H20000 Or &H2000
                End If
            End If

            ' &H100000 marks an entry bar with no opened position or a cancelled entry. This is
            ' the bit that lets IsValidEntry accept that bar again.
            If Not fOrders Or bCancelledEntry Then
                anSig(oOrder2.nEntryRec) = anSig(oOrder2.nEntryRec) Or &H100000
            End If

            oOrder.bMechanical = bMechanicalExits

            ' Clears the marks left on the shared template plan, so the next trade starts again
            ' from step 0.
            ResetPlan(oPlan)

            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns every run-state field of the plan, its steps and its conditions to the initial
    ''' values: not started or completed, step 0, no order events, zero prices and quantities, empty
    ''' order IDs and dates. Stop and limit offsets are cleared only on stop orders and
    ''' virtual-dependent conditions, whose offsets TestVirtuals and ProcessConditions overwrite
    ''' during a run. Other order types keep their configured offsets.
    ''' </summary>
    Private Sub ResetPlan(ByVal oTradePlan As ITradePlan)
        Dim oStep As ITradeStep
        Dim oCondition As ITradeCondition

        'Legacy support.
        oTradePlan.Started = False
        oTradePlan.Completed = False

        oTradePlan.InitialOrderLevel = 0
        oTradePlan.CurrentStep = 0
        oTradePlan.PreviousStep = 0
        For Each oStep In oTradePlan.Steps
            oStep.Completed = False
            oStep.Started = False
            oStep.StartDate = Nothing
            oStep.CompletedDate = Nothing

            For Each oCondition In oStep.Conditions
                oCondition.ConditionMet = False
                oCondition.Satisfied = False
                oCondition.OrderSubmitted = False
                oCondition.OrderFilled = False
                oCondition.SubmittedPrice = 0
                oCondition.ExecutedPrice = 0
                oCondition.OrderEvent = IOrder.enuOrderEvent.eOrderNoEvent
                oCondition.Quantity = 0
                oCondition.OrderNumber = ""
                oCondition.OrderToken = ""
                oCondition.DateSatisfied = Nothing
                oCondition.DateSubmitted = Nothing
                oCondition.DateModified = Nothing
                oCondition.DateExecuted = Nothing

                ' Virtual stop prices are implied orders, so they must be reset.
                If oCondition.OrderType = IOrder.enuOrderType.eStop OrElse COrderUtils.IsVirtualDependent(oCondition) Then
                    oCondition.StopOffset = 0
                    oCondition.LimitOffset = 0
                End If
            Next oCondition
        Next oStep

    End Sub

#Region " Apply Plan Methods "

    ''' <summary>
    ''' Runs the plan from its current step over records nStartRec to nEndRec. Each call handles one
    ''' step: ProcessConditions finds the first condition that fires, the step is marked complete,
    ''' and the plan continues from the executed record. The method calls itself until the plan
    ''' completes, nothing fires or the records run out; at that point any open position is closed
    ''' at the close of nEndRec. The ByRef arguments accumulate fills, returns and exit codes across
    ''' the recursion.
    ''' </summary>
    Private Sub ProcessPlan(ByVal oTradePlan As ITradePlan, ByVal oDP As CNSDPBase, ByVal oOTDP As IOTDP, ByVal anTBO() As Integer,
                            ByVal nSigRec As Integer, ByVal nStartRec As Integer, ByVal nEndRec As Integer,
                            ByVal anLongScore() As Int16, ByVal anShortScore() As Int16, ByVal tCommissions As TypeTradeCommissions, ByVal nNumBarsPerYear As Integer,
                            ByRef oOrder As COrderStrategy, ByRef fCloseableQuantity As Single, ByRef fLastOrderPrice As Single, ByRef nLastOrderRec As Integer,
                            ByRef afReturnNet() As Single, ByRef afReturnGross() As Single, ByRef afTimeWidth() As Single,
                            ByRef afAmountInvested() As Single, ByRef nNumPlanOrders As Integer, ByRef nNumPlanExits As Integer, ByRef nFinalExitRec As Integer, ByRef nFinalExitCode As Integer,
                            ByRef bCancelledEntry As Boolean, Optional bPlot As Boolean = False, Optional oSystemPlot As CSystemPlotBase = Nothing, Optional oDisplaySettings As INSDisplaySettings = Nothing)
        Dim nExprec As Integer
        Dim oStep As ITradeStep
        Dim nStepCode As Integer
        Dim nNextStep As Integer
        Dim nCurrentStep As Integer

        Dim fConditionsProcessed As Boolean
        Dim dRecentOrderLevel As Double

        Dim qty As Single

        ' A plan without steps, or one already completed, changes nothing, so the caller sees no
        ' position.
        If oTradePlan.NumSteps = 0 Then Exit Sub

        If oTradePlan.Completed Then Exit Sub

        ' Load the current step for processing...
        oStep = oTradePlan.Steps(oTradePlan.CurrentStep)

        ' StartDate is set only the first time the step is entered, not on each recursive call for
        ' the same step.
        If Not oStep.Started Then
            oStep.StartDate = oDP.Date(nStartRec)
            oStep.Started = True
        End If

        ' Position size before this step's conditions run.
        qty = fCloseableQuantity

        ' Reference price for conditions whose offsets are relative to the most recent order, as
        ' the plan reports it at nStartRec.
        dRecentOrderLevel = oTradePlan.GetRecentOrderLevel(oDP, nStartRec)

        ' Process the conditions until satisfied by a price condition FIRST (before any other condition).
        ' Then return the record of this fill or the next condition met.
        ' Finally, the condition that caused the execution of a price stop or target will start the next step or complete the plan; else we need to continue examining conditions on 
        ' the same step based on other signals and new conditions met...
        fConditionsProcessed = ProcessConditions(nSigRec, nStartRec, nEndRec, anLongScore, anShortScore, oTradePlan, oStep, oDP, oOTDP, anTBO, oTradePlan.InitialOrderLevel, dRecentOrderLevel, _
            tCommissions, nNumBarsPerYear, nExprec, nStepCode, nNextStep, oOrder, fCloseableQuantity, fLastOrderPrice, nLastOrderRec, afReturnNet, afReturnGross, afTimeWidth, afAmountInvested, _
            nNumPlanOrders, nNumPlanExits, nFinalExitRec, nFinalExitCode, bCancelledEntry)

        ' If any condition is fulfilled demonstrated by the return value of true, begin processing
        ' the next step with the rec of processing the order of the next step...

        If fConditionsProcessed Then
            nCurrentStep = oTradePlan.CurrentStep
            oStep.Completed = True
            oStep.CompletedDate = oDP.[Date](nExprec)
            ' A NextStep of 0 ends the plan. The current step only moves forward: a non-zero
            ' NextStep at or below the current step leaves CurrentStep unchanged, so the same step
            ' is evaluated again from the executed record.
            oTradePlan.Completed = (nNextStep = 0)
            If Not oTradePlan.Completed And (nNextStep > oTradePlan.CurrentStep) Then
                oTradePlan.PreviousStep = oTradePlan.CurrentStep
                oTradePlan.CurrentStep = nNextStep
            End If


            ' Plot completed steps.
            If bPlot Then
                ' Step 0 is drawn up to the executed record. Later steps use nStepCode, the exit
                ' record returned by ProcessConditions, as their end.
                If nCurrentStep = 0 Then
                    PlotTradeStep(oStep, oTradePlan.InitialOrderLevel, dRecentOrderLevel, nStartRec, nExprec, nExprec, nSigRec, False, oDP, oSystemPlot, oDisplaySettings, anLongScore, anShortScore)
                Else
                    PlotTradeStep(oStep, oTradePlan.InitialOrderLevel, dRecentOrderLevel, nStartRec, nStepCode, nExprec, nSigRec, False, oDP, oSystemPlot, oDisplaySettings, anLongScore, anShortScore)
                End If
            End If

            ' The next step starts on the record where this step executed, so a fill and the next
            ' step's first check can fall on the same bar.
            nStartRec = nExprec
        End If

        ' End of processing: either nothing fired or the executed record moved past nEndRec.
        If Not fConditionsProcessed Or (nStartRec > nEndRec) Then
            ' Plot the current step...
            If bPlot Then PlotTradeStep(oStep, oTradePlan.InitialOrderLevel, dRecentOrderLevel, nStartRec, nEndRec, nStartRec, nSigRec, True, oDP, oSystemPlot, oDisplaySettings, anLongScore, anShortScore)

            ' Prepare an exit for any open positions...
            If Not oOrder.sSource Is Nothing Then
                ' Make sure we don't have a manual exit before we exit all positions by market on the
                ' fEndRec...
                If (oOrder.nExitRec <= 0) Or (oOrder.fExitValue <= 0) Then

                    ' When neither a virtual stop nor a timeout recorded an exit, the end of the
                    ' data becomes the final exit, with code &H1F0.
                    If nFinalExitCode = 0 Then
                        nFinalExitCode = &H1F0
                        nFinalExitRec = nEndRec
                    End If

                    ' The position is marked out at the close of the last record.
                    oOrder.nExitRec = nEndRec
                    ' Note that we exit the last position in anticipation of what happens in the next bar (no more information used).
                    oOrder.fExitValue = oDP.Close(nEndRec)

                    Dim sNewCondition As String
                    ' A final exit code other than the default gets an " - Order Pending" suffix
                    ' in the fill label.
                    If nFinalExitCode <> &H1F0 Then
                        sNewCondition = SigExitName(nFinalExitCode) & TL(" - Order Pending")
                    Else
                        sNewCondition = SigExitName(nFinalExitCode)
                    End If
                    ' The closing fill's quantity is the negative of the remaining position.
                    AppendOrder(oOrder, -fCloseableQuantity, oOrder.fExitValue, oOrder.nExitRec, oDP.Date(oOrder.nExitRec), anTBO(oOrder.nExitRec), sNewCondition, tCommissions, oDP.ProfitData, False, nNumPlanOrders)

                End If

                ' The last open leg, priced from fLastOrderPrice, is scored with
                ' CalculateTradeStats, which appends one more exit entry.
                CalculateTradeStats(nStartRec, oOrder.nExitRec, fLastOrderPrice, oOrder.fExitValue, anTBO, oDP.ProfitData, tCommissions, nNumBarsPerYear, _
                    fCloseableQuantity, afReturnNet, afReturnGross, afTimeWidth, afAmountInvested, nNumPlanExits)
            Else
                ' No position was ever opened: unless the entry was cancelled, entry, exit and
                ' final exit all point to nEndRec.
                If Not bCancelledEntry Then
                    nFinalExitRec = nEndRec
                    oOrder.nEntryRec = nEndRec
                    oOrder.nExitRec = nEndRec
                End If
            End If

            Exit Sub
        End If

        ' If the plan is not completed, we must continue analyzing (or plotting) conditions until we get a fill and 
        ' finally a plan completion...
        If Not oTradePlan.Completed Then
            ' Each recursion level handles one more executed step with the same accumulators.
            Call ProcessPlan(oTradePlan, oDP, oOTDP, anTBO,
                                nSigRec, nStartRec, nEndRec,
                                anLongScore, anShortScore, tCommissions, nNumBarsPerYear,
                                oOrder, fCloseableQuantity, fLastOrderPrice, nLastOrderRec,
                                afReturnNet, afReturnGross, afTimeWidth, afAmountInvested, nNumPlanOrders, nNumPlanExits, nFinalExitRec, nFinalExitCode, bCancelledEntry, bPlot, oSystemPlot, oDisplaySettings)
        End If
    End Sub

    ''' <summary>
    ''' Picks the condition of the current step that fires first, choosing between the virtual stop
    ''' from TestVirtuals and the order from TestOrders. It then feeds that condition bar by bar to
    ''' ProcessOrder until it is filled and satisfied, and returns True with nNextStep, nExecutedRec
    ''' and nExitRec set. On a timeout it either cancels the pending entry or closes the position at
    ''' the timed-out close, then returns False.
    ''' </summary>
    Private Function ProcessConditions(ByVal nSigRec As Integer, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal anLongScore() As Int16, ByVal anShortScore() As Int16, ByVal oTradePlan As ITradePlan, ByVal oCurrentStep As ITradeStep, ByVal oDP As CNSDPBase,
                                       ByVal oOTDP As IOTDP, ByVal anTBO() As Integer,
                                       ByVal dInitialOrderLevel As Double,
                                       ByVal dRecentOrderLevel As Double,
                                       ByVal tCommissions As TypeTradeCommissions,
                                       ByVal nNumBarsPerYear As Integer,
                                       ByRef nExecutedRec As Integer,
                                       ByRef nExitRec As Integer,
                                       ByRef nNextStep As Integer,
                                       ByRef oStrategyOrder As COrderStrategy,
                                       ByRef fCloseableQuantity As Single,
                                       ByRef fLastOrderPrice As Single,
                                       ByRef nLastOrderRec As Integer,
                                       ByRef afReturnNet() As Single,
                                       ByRef afReturnGross() As Single,
                                       ByRef afTimeWidth() As Single,
                                       ByRef afAmountInvested() As Single,
                                       ByRef nNumTPOrders As Integer,
                                       ByRef nNumPlanExits As Integer,
                                       ByRef nFinalExitRec As Integer,
                                       ByRef nFinalExitCode As Integer,
                                       ByRef bCancelledEntry As Boolean) As Boolean

        Dim oCondition As ITradeCondition = Nothing
        Dim oStopCondition As ITradeCondition
        Dim oOrder As ITradeCondition
        Dim dStop As Double
        Dim bTimeoutOccurred As Boolean
        Dim nTimedOut As Integer
        Dim nLow As Integer
        Dim nTriggerRec As Integer
        Dim nVirtualExitCode As Integer
        Dim nOrderRec As Integer
        Dim sConditionName As String
        Dim dOrderLevel As Double
        Dim dRelativeStop As Double
        Dim dA As Double
        Dim dOpen As Double
        Dim nRec As Integer

        oStopCondition = Nothing
        oOrder = Nothing
        sConditionName = ""
        ' Final exit information is kept per call. Only a virtual stop or a timeout sets it again
        ' below.
        nFinalExitRec = 0
        nFinalExitCode = 0

        nTriggerRec = nStartRec
        ' TestVirtuals returns the earliest firing stop condition together with its level in dStop
        ' and its record in nTriggerRec.
        oStopCondition = TestVirtuals(oTradePlan.CurrentStep, oCurrentStep, oDP, oCurrentStep.IsLong, anLongScore, anShortScore,
                    dInitialOrderLevel, dRecentOrderLevel, nStartRec, nEndRec, nSigRec, fCloseableQuantity,
                    dStop, nTriggerRec, nVirtualExitCode, oStrategyOrder)

        ' TestOrders returns the earliest ready order condition, its record and fill level, or
        ' flags a timeout.
        oOrder = TestOrders(oCurrentStep, oDP, oOTDP, nSigRec, nStartRec, nEndRec, dInitialOrderLevel, dRecentOrderLevel,
                    fCloseableQuantity, nOrderRec, dOrderLevel, bTimeoutOccurred, nTimedOut)

        ' When both fire, the earlier record wins. On the same record with both levels known, the
        ' level nearer the bar's open is taken as the first to occur. For example, open 50 with
        ' stop 48 and order 53 gives distances 2 and 3, so the stop is kept.
        If Not oStopCondition Is Nothing And Not oOrder Is Nothing Then
            If nTriggerRec = nOrderRec And dStop > 0 And dOrderLevel > 0 Then
                ' We have a true conflict in the timebar.  It is IMPOSSIBLE to tell which one occurred first in a bar
                ' consisting of more data than we receive.  Since we have a bar that has both an order condition and a virtual
                ' stop condition that occurs within it, the level closest to the open breaks the tie.
                dOpen = oDP.Open(nTriggerRec)
                dA = System.Math.Abs(dStop - dOpen)
                If dA < System.Math.Abs(dOrderLevel - dOpen) Then
                    oOrder = Nothing
                Else
                    oStopCondition = Nothing
                End If
            ElseIf nTriggerRec < nOrderRec Then
                ' Yes, the bar conflict has a virtual stop occur first...
                oOrder = Nothing
            Else
                ' Yes, the bar conflict has an order occur first...
                oStopCondition = Nothing
            End If
        End If

        If Not oStopCondition Is Nothing Then
            oCondition = oStopCondition
            dRelativeStop = dStop

            ' A virtual stop records its trigger record and exit code as the final exit.
            nFinalExitRec = nTriggerRec
            nFinalExitCode = nVirtualExitCode

            ' A stop is processed from its trigger record, an order from the start record.
            nLow = nTriggerRec
        ElseIf Not oOrder Is Nothing Then
            oCondition = oOrder
            nLow = nStartRec
            nTriggerRec = nOrderRec
        Else
            'Nothing was applied, so we start with the last record so that we don't 
            'execute after a partial fill has taken place.
            nTriggerRec = nEndRec
        End If
        ' nExitRec is the trigger or order record, or nEndRec when nothing fired.
        nExitRec = nTriggerRec

        If Not oCondition Is Nothing Then
            ' A hybrid stop order with no fills yet drops the final exit code.
            If oCondition.ConditionType = ITradeCondition.enuConditionType.eStopOrder Then
                If oCondition.VirtualType = ITradeCondition.enuVirtualType.eHybrid Then
                    If oStrategyOrder.aoOrderTradePlan Is Nothing OrElse oStrategyOrder.aoOrderTradePlan.Length <= 0 Then
                        nFinalExitCode = 0
                    End If
                End If

                ' Plain stop orders take the virtual stop level as their stop price. Adjustable
                ' limit or stop orders with absolute offsets take it as their limit or stop price,
                ' so GetOrderFillPrice prices them at that level.
                If oCondition.OrderType = IOrder.enuOrderType.eStop Then
                    oCondition.StopOffset = dRelativeStop
                End If
                'Modify the order condition's price to equal the stop level necessary to cause a preemptive stop out.
                If COrderUtils.IsAdjustable(oCondition.OrderType) Then
                    If COrderUtils.IsLimitOrder(oCondition.OrderType) AndAlso oCondition.LimitOffsetUnit = IOrder.enuOffsetUnit.eAbsolute Then
                        oCondition.LimitOffset = dRelativeStop
                    End If
                    If COrderUtils.IsStopOrder(oCondition.OrderType) AndAlso oCondition.StopOffsetUnit = IOrder.enuOffsetUnit.eAbsolute Then
                        oCondition.StopOffset = dRelativeStop
                    End If
                End If
            ElseIf oCondition.ConditionType = ITradeCondition.enuConditionType.eOrder AndAlso oCondition.OrderType = IOrder.enuOrderType.eStop Then
                ' A plain stop order condition starts with offset 0, so IsOrderReady only makes it
                ' wait one bar.
                oCondition.StopOffset = 0
            End If

            ' Fill label: the stop's short name for hybrids, "VBA" for scripts, and otherwise the
            ' order type text plus " Order".
            If oCondition.ConditionType = ITradeCondition.enuConditionType.eStopOrder OrElse oCondition.ConditionType = ITradeCondition.enuConditionType.eVirtualStop Then
                If oCondition.VirtualType = ITradeCondition.enuVirtualType.eHybrid Then
                    sConditionName = oCondition.Stop.ShortName
                ElseIf oCondition.VirtualType = ITradeCondition.enuVirtualType.eVBAScript Then
                    sConditionName = "VBA"
                End If
            Else
                sConditionName = COrderUtils.OrderTypeToString(oCondition.OrderType) & TL(" Order")
            End If

            ' The search ends only when ProcessOrder returns True and the condition is also
            ' Satisfied.
            For nRec = nLow To nEndRec
                If ProcessOrder(oTradePlan, oCondition, oDP, dInitialOrderLevel, dRecentOrderLevel, anTBO, nSigRec, nLow, nRec, oTradePlan.InitialQuantity, tCommissions, nNumBarsPerYear, sConditionName, nExecutedRec, _
                        oStrategyOrder, fCloseableQuantity, fLastOrderPrice, nLastOrderRec, afReturnNet, afReturnGross, afTimeWidth, afAmountInvested, nNumTPOrders, nNumPlanExits) AndAlso oCondition.Satisfied Then
                    nNextStep = oCondition.NextStep
                    ' When a plan-ending condition fires before any position was opened, the entry
                    ' counts as cancelled at the exit record.
                    If nNextStep = 0 And oStrategyOrder.sSource Is Nothing Then
                        oStrategyOrder.nEntryRec = nExitRec
                        bCancelledEntry = True
                    ElseIf oCondition.ConditionType = ITradeCondition.enuConditionType.eVirtualStop Then
                        nExecutedRec = nTriggerRec
                        If nNextStep = 0 Then oStrategyOrder.nExitRec = nExitRec
                    End If

                    Return True
                End If
            Next
        ElseIf bTimeoutOccurred Then
            ' A timeout while flat cancels the entry at the timed-out record. With a position
            ' open, the position is closed at that record's close with final code &H20, and
            ' nNextStep 0 ends the plan.
            If nNextStep = 0 And oStrategyOrder.sSource Is Nothing Then
                oStrategyOrder.nEntryRec = nTimedOut
                bCancelledEntry = True
            Else
                nFinalExitRec = nTimedOut
                nFinalExitCode = &H20

                oStrategyOrder.nExitRec = nTimedOut
                oStrategyOrder.fExitValue = oDP.Close(nTimedOut)

                AppendOrder(oStrategyOrder, -fCloseableQuantity, oStrategyOrder.fExitValue, oStrategyOrder.nExitRec, oDP.Date(oStrategyOrder.nExitRec), anTBO(oStrategyOrder.nExitRec), SigExitName(&H170), tCommissions, oDP.ProfitData, False, nNumTPOrders)

                nNextStep = 0
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Return the virtual stop condition that is violated first, before the current order is met or timed out.
    ''' </summary>
    Private Function TestVirtuals(ByVal nCurrentStep As Integer, ByVal oCurrentStep As ITradeStep, ByVal oDP As CNSDPBase, ByVal bLong As Boolean, ByRef anLongScore() As Int16, ByRef anShortScore() As Int16,
                                  ByVal dInitialOrderLevel As Double, ByVal dRecentOrderLevel As Double, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal nSigRec As Integer, ByVal fCloseableQuantity As Single, ByRef dCurrentVirtualLevel As Double,
                                  ByRef nFinalExitRec As Integer, ByRef nFinalExitCode As Integer,
                                  ByRef oStrategyOrder As COrderStrategy) As ITradeCondition

        ' Each virtual-stop or stop-order condition is tested from nStartRec. A candidate replaces
        ' the current choice only if it fires no later, and on the same record only if its level
        ' is nearer the open. nOrderReadyRec narrows with each accepted candidate. The choice's
        ' level, record and exit code come back through the ByRef arguments, and oStrategyOrder
        ' receives each hybrid stop's name, price and active flag.
        Dim bExit As Boolean
        Dim bReady As Boolean
        Dim dLevel As Double
        Dim dRecent As Double
        Dim dPrice As Double
        Dim dA As Double
        Dim dOpen As Double
        Dim fStopValue As Single
        Dim nIndex As Integer
        Dim nExitCode As Integer
        Dim nStopRec As Integer
        Dim nOrderReadyRec As Integer
        Dim nNumStops As Integer
        Dim oCondition As ITradeCondition
        Dim oReturnCondition As ITradeCondition = Nothing
        Dim sVBAKey As String

        'Virtual stop orders cannot trigger on the bar signaled or entered.
        If nSigRec = nStartRec Then nStartRec += 1

        ' The search window starts as the whole range and shrinks to each accepted candidate's
        ' record.
        nOrderReadyRec = nEndRec

        ' The arrays get one slot more than the condition count and are trimmed or emptied at the
        ' end.
        ReDim oStrategyOrder.asStops(oCurrentStep.NumConditions)
        ReDim oStrategyOrder.afStopLevels(oCurrentStep.NumConditions)
        ReDim oStrategyOrder.abStopActive(oCurrentStep.NumConditions)

        For nIndex = 0 To oCurrentStep.NumConditions - 1
            oCondition = oCurrentStep.Conditions(nIndex)
            nStopRec = nOrderReadyRec
            bExit = False
            dLevel = 0
            dPrice = 0

            If oCondition.ConditionType = ITradeCondition.enuConditionType.eVirtualStop Or _
                oCondition.ConditionType = ITradeCondition.enuConditionType.eStopOrder Then
                If oCondition.VirtualType = ITradeCondition.enuVirtualType.eHybrid Then
                    ' TestStop returns the firing record in nStopRec. A result after the current
                    ' best record is ignored.
                    If oCondition.TestStop(oDP, goIndiLib, bLong, nStartRec, anLongScore, anShortScore, nStopRec, dInitialOrderLevel, dRecentOrderLevel, _
                        dLevel, dPrice, bExit, fStopValue, nExitCode) AndAlso nStopRec <= nOrderReadyRec Then

                        If dLevel > 0 Then
                            If nStopRec = nOrderReadyRec And dCurrentVirtualLevel > 0 Then
                                dOpen = oDP.Open(nStopRec)
                                dA = System.Math.Abs(dLevel - dOpen)
                                bReady = dA < System.Math.Abs(dCurrentVirtualLevel - dOpen)
                            Else
                                bReady = True
                            End If
                        Else
                            ' A stop with no price level wins only when no level was chosen yet or
                            ' when it fires strictly earlier. In that case it clears the current
                            ' level.
                            bReady = dCurrentVirtualLevel = 0 Or nStopRec < nOrderReadyRec
                            If bReady Then dCurrentVirtualLevel = 0
                        End If

                        If bReady Then
                            ' Adjustable stop orders with absolute offsets adopt the stop level as
                            ' their price, and are then chosen only if they also pass IsOrderReady
                            ' on the stop record.
                            If COrderUtils.IsAdjustable(oCondition.OrderType) Then
                                If oCondition.ConditionType = ITradeCondition.enuConditionType.eStopOrder Then
                                    If COrderUtils.IsStopOrder(oCondition.OrderType) AndAlso oCondition.StopOffsetUnit = IOrder.enuOffsetUnit.eAbsolute Then
                                        oCondition.StopOffset = dLevel
                                        bReady = False
                                    End If

                                    If COrderUtils.IsLimitOrder(oCondition.OrderType) AndAlso oCondition.LimitOffsetUnit = IOrder.enuOffsetUnit.eAbsolute Then
                                        oCondition.LimitOffset = dLevel
                                        bReady = False
                                    End If
                                End If

                                If Not bReady Then
                                    If oCondition.UseInitialOrderLevel Then
                                        dRecent = dInitialOrderLevel
                                    Else
                                        dRecent = dRecentOrderLevel
                                    End If

                                    ' The reference price is either the initial or the most recent
                                    ' order level, as the condition is configured.
                                    bReady = IsOrderReady(oCondition, oDP, nSigRec, nStartRec, nStopRec, fCloseableQuantity, dRecent)
                                End If
                            End If

                            If bReady Then
                                oReturnCondition = oCondition
                                dCurrentVirtualLevel = dLevel
                                nOrderReadyRec = nStopRec
                                nFinalExitRec = nOrderReadyRec
                                nFinalExitCode = nExitCode
                            End If
                        End If
                    End If

                    ' Every hybrid condition is snapshotted, whether or not it was chosen.
                    oStrategyOrder.asStops(nNumStops) = oCondition.StopInfo.sName
                    oStrategyOrder.afStopLevels(nNumStops) = CSng(dPrice)
                    oStrategyOrder.abStopActive(nNumStops) = bExit
                    nNumStops += 1
                ElseIf oCondition.VirtualType = ITradeCondition.enuVirtualType.eVBAScript Then
                    ' The key is the block ID plus the "_LongPlan" or "_ShortPlan" suffix, the
                    ' same ID CompileTemplate compiled these scripts under.
                    sVBAKey = msUniqueID
                    If bLong Then
                        sVBAKey &= "_LongPlan"
                    Else
                        sVBAKey &= "_ShortPlan"
                    End If
                    ' A firing script condition has no price level and exit code &H140. It
                    ' replaces any earlier candidate without comparing records.
                    If oCondition.TestVBA_Strategy(msStrategyDisplayName, sVBAKey, oDP, goIndiLib, nCurrentStep, nIndex, nStartRec, anLongScore, anShortScore, nStopRec) Then
                        oReturnCondition = oCondition
                        dCurrentVirtualLevel = 0
                        nOrderReadyRec = nStopRec
                        nFinalExitRec = nOrderReadyRec
                        nFinalExitCode = &H140
                    End If
                End If
            End If
        Next

        ' The stop snapshot is kept only when no condition was chosen. Otherwise, or when there
        ' were no hybrid stops, the arrays become empty.
        If oReturnCondition Is Nothing And nNumStops > 0 Then
            ReDim Preserve oStrategyOrder.asStops(nNumStops - 1)
            ReDim Preserve oStrategyOrder.abStopActive(nNumStops - 1)
            ReDim Preserve oStrategyOrder.afStopLevels(nNumStops - 1)
        Else
            ReDim oStrategyOrder.asStops(-1)
            ReDim oStrategyOrder.abStopActive(-1)
            ReDim oStrategyOrder.afStopLevels(-1)
        End If

        Return oReturnCondition
    End Function

    ''' <summary>
    ''' Return the order condition to process first before a virtual stop is triggered and returns the order execution record.
    ''' </summary>
    Private Function TestOrders(ByVal oCurrentStep As ITradeStep, ByVal oDP As CNSDPBase, ByVal oOTDP As IOTDP, ByVal nSigRec As Integer, ByVal nStartRec As Integer, ByVal nEndRec As Integer,
                             ByVal dInitialOrderLevel As Double, ByVal dRecentOrderLevel As Double, ByVal fCloseableQuantity As Single, ByRef nOrderExecutedRec As Integer, ByRef dOrderLevel As Double, ByRef bOrderTimedOut As Boolean, ByRef nTimedOutRec As Integer) As ITradeCondition

        ' Plain order conditions are searched in order. Each later condition only searches up to
        ' the record found so far, because the For bound is read once from nOrderExecutedRec. A
        ' time limit counts TBO units from nStartRec: a limit of 3 starting at TBO 100 times out
        ' at TBO 103 (103 - 100 + 1 = 4 > 3). A timeout returns Nothing at once, discarding any
        ' order found before.
        Dim nRec As Integer
        Dim dRecentOrderLevel2 As Double
        Dim oOrder As ITradeCondition = Nothing
        Dim oCondition As ITradeCondition

        nOrderExecutedRec = nEndRec

        For Each oCondition In oCurrentStep.Conditions
            If oCondition.ConditionType = ITradeCondition.enuConditionType.eOrder Then

                If oCondition.UseInitialOrderLevel Then
                    dRecentOrderLevel2 = dInitialOrderLevel
                Else
                    dRecentOrderLevel2 = dRecentOrderLevel
                End If

                For nRec = nStartRec To nOrderExecutedRec
                    If IsOrderReady(oCondition, oDP, nSigRec, nStartRec, nRec, fCloseableQuantity, dRecentOrderLevel2) Then
                        oOrder = oCondition
                        nOrderExecutedRec = nRec
                        ' The fill price is computed now, so ProcessConditions can compare it with
                        ' a virtual stop level on the same record.
                        dOrderLevel = GetOrderFillPrice(oOrder, oDP, nStartRec, nRec, dRecentOrderLevel2, fCloseableQuantity)
                        Exit For
                    End If

                    bOrderTimedOut = oCondition.TimeLimit > 0 AndAlso oOTDP.TBO(nRec) - oOTDP.TBO(nStartRec) + 1 > oCondition.TimeLimit
                    If bOrderTimedOut Then
                        nTimedOutRec = nRec
                        Return Nothing
                    End If
                Next
            End If
        Next

        Return oOrder
    End Function

    ''' <summary>
    ''' Submits the condition's order on nStartRec and tries to fill it on record nRec. Returns True
    ''' when the order fills or is simply not ready yet, and False only when execution is refused. A
    ''' no-order condition is satisfied at once on nStartRec.
    ''' </summary>
    Private Function ProcessOrder(ByVal oTradePlan As ITradePlan, ByVal oOrder As ITradeCondition, ByVal oDP As CNSDPBase, ByVal dInitialOrderLevel As Double, ByVal dRecentOrderLevel As Double,
                      ByVal anTBO() As Integer, ByVal nSigRec As Integer, ByVal nStartRec As Integer,
                      ByVal nRec As Integer, ByVal fInitialQuantity As Single, ByVal tCommissions As TypeTradeCommissions, ByVal nNumBarsPerYear As Integer, ByVal sCondition As String,
                      ByRef nExecutedRec As Integer, ByRef oStrategyOrder As COrderStrategy, ByRef fCloseableQuantity As Single, ByRef fLastOrderPrice As Single,
                      ByRef nLastOrderRec As Integer, ByRef afReturnNet() As Single, ByRef afReturnGross() As Single, ByRef afTimeWidth() As Single,
                      ByRef afAmountInvested() As Single, ByRef nNumTPOrders As Integer, ByRef nNumPlanExits As Integer) As Boolean

        Dim dOrderLevel As Double

        ' Limit and stop offsets are measured either from the plan's initial order level or from
        ' its most recent one.
        If oOrder.UseInitialOrderLevel Then
            dOrderLevel = dInitialOrderLevel
        Else
            dOrderLevel = dRecentOrderLevel
        End If

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' DETERMINE WHETHER THE ORDER HAS BEEN SUBMITTED OR APPLIES.
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        If oOrder.OrderType = IOrder.enuOrderType.eNoOrder Then
            nExecutedRec = nStartRec
            oOrder.Satisfied = True
            Return True
        End If

        ' Calculate the order quantity as a percentage of the current quantity.
        oOrder.Quantity = fInitialQuantity * (oOrder.QuantityPercent / 100)

        ' Every order is submitted first.
        oOrder.OrderEvent = IOrder.enuOrderEvent.eOrderSubmitted

        ' The submission date is always the start record's date, even when the fill comes later.
        oOrder.DateSubmitted = oDP.Date(nStartRec)
        oOrder.OrderSubmitted = True

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' UPDATE THE TRADE PLAN ON ORDER FILLS AND CANCELS, AND AFFECT THE BAR
        '   (NO ORDER FILL POSSIBLE ON A BAR UNTIL SUBMITTED)...
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        If oOrder.OrderEvent = IOrder.enuOrderEvent.eOrderSubmitted Then
            ' If order conditions are met, we can execute the order...
            If IsOrderReady(oOrder, oDP, nSigRec, nStartRec, nRec, fCloseableQuantity, dOrderLevel) Then
                If ExecuteOrder(oOrder, oDP, anTBO, nStartRec, nRec, tCommissions, nNumBarsPerYear, sCondition, dOrderLevel, _
                        oStrategyOrder, fCloseableQuantity, fLastOrderPrice, nLastOrderRec, afReturnNet, afReturnGross, afTimeWidth, afAmountInvested, nNumTPOrders, nNumPlanExits) Then
                    ' The first step's fill price becomes the plan's initial order level, the
                    ' reference for conditions configured to use it.
                    If oTradePlan.CurrentStep = 0 Then oTradePlan.InitialOrderLevel = oOrder.ExecutedPrice

                    nExecutedRec = nRec

                    Return True
                Else
                    oOrder.OrderEvent = IOrder.enuOrderEvent.eOrderCanceled
                    Return False
                End If
            Else
                ' Not ready on this record. Returning True here does not end the search in
                ' ProcessConditions, which also requires Satisfied.
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Fills the order on nCurrentRec: it prices the order, routes it to ProcessEntry or
    ''' ProcessExit, and records the event, fill price, date and error flag on the condition.
    ''' </summary>
    Private Function ExecuteOrder(ByVal oOrder As ITradeCondition, ByVal oDP As CNSDPBase,
                                     ByVal anTBO() As Integer, ByVal nStartRec As Integer, ByVal nCurrentRec As Integer, ByVal tCommissions As TypeTradeCommissions, ByVal nNumBarsPerYear As Integer, ByVal sCondition As String,
                                     ByVal dEntry As Double, ByRef oStrategyOrder As COrderStrategy, ByRef fCloseableQuantity As Single, ByRef fLastOrderPrice As Single,
                                     ByRef nLastOrderRec As Integer, ByRef afReturnNet() As Single, ByRef afReturnGross() As Single,
                                     ByRef afTimeWidth() As Single, ByRef afAmountInvested() As Single, ByRef nNumPlanOrders As Integer, ByRef nNumPlanExits As Integer) As Boolean

        Dim fExecuted As Boolean
        Dim dOrderDate As Date
        Dim dOrderPrice As Double

        ' Get the fill price (even if we are the Virtual strategy...
        dOrderPrice = GetOrderFillPrice(oOrder, oDP, nStartRec, nCurrentRec, dEntry, fCloseableQuantity)

        ' The order number joins symbol, record and price with dashes, for example
        ' "XYZ-250-101.5". On the first fill from flat, ProcessEntry stores it as the order
        ' source.
        oOrder.OrderNumber = oDP.Symbol & "-" & CStr(nCurrentRec) & "-" & CStr(dOrderPrice)

        dOrderDate = oDP.Date(nCurrentRec)

        ' Enter and short-sell actions, and any order while flat, go through ProcessEntry. Other
        ' actions on an open position go through ProcessExit.
        If oOrder.OrderAction = IOrder.enuOrderAction.eEnter Or _
          oOrder.OrderAction = IOrder.enuOrderAction.eShortSell OrElse fCloseableQuantity = 0 Then
            fExecuted = ProcessEntry(oOrder, anTBO, nCurrentRec, dOrderDate, dOrderPrice, oDP.ProfitData, tCommissions, _
                    nNumBarsPerYear, sCondition, oStrategyOrder, fCloseableQuantity, fLastOrderPrice, nLastOrderRec, afReturnNet, afReturnGross, afTimeWidth, _
                    afAmountInvested, nNumPlanOrders, nNumPlanExits)
        Else
            fExecuted = ProcessExit(oOrder, anTBO, nCurrentRec, oDP.Date(nStartRec), dOrderDate, dOrderPrice, oDP.ProfitData, tCommissions, _
                    nNumBarsPerYear, sCondition, oStrategyOrder, fCloseableQuantity, fLastOrderPrice, nLastOrderRec, afReturnNet, afReturnGross, afTimeWidth, _
                    afAmountInvested, nNumPlanOrders, nNumPlanExits)
        End If

        If fExecuted Then
            oOrder.OrderEvent = IOrder.enuOrderEvent.eOrderExecuted
            oOrder.ExecutedPrice = dOrderPrice
            oOrder.DateExecuted = dOrderDate
        Else
            oOrder.OrderEvent = IOrder.enuOrderEvent.eOrderCanceled
        End If
        oOrder.OrderFilled = fExecuted
        oOrder.OrderError = (oOrder.OrderEvent = IOrder.enuOrderEvent.eOrderCanceled)

        Return fExecuted
    End Function

    ''' <summary>
    ''' Computes where the order fills on nCurrentRec, using that bar's open, high and low and the
    ''' close of nStartRec. Stop orders with a positive StopOffset use it as an absolute price,
    ''' while trailing and limit orders convert their offsets into prices relative to dEntry.
    ''' </summary>
    Private Function GetOrderFillPrice(ByVal oOrder As ITradeCondition, ByVal oDP As CNSDPBase, ByVal nStartRec As Integer, ByVal nCurrentRec As Integer, ByVal dEntry As Double, ByVal fCloseableQuantity As Single) As Double

        Dim fIsStopLoss As Boolean
        Dim dPrice As Double
        Dim dAbsolute As Double
        Dim dLimitAbs As Double
        Dim fOpen As Single
        Dim fClose As Single
        Dim fLow As Single
        Dim fHigh As Single
        Dim fPrevClose As Single

        fPrevClose = oDP.Close(nStartRec)
        fOpen = oDP.Open(nCurrentRec)
        fClose = oDP.Close(nCurrentRec)
        fLow = oDP.Low(nCurrentRec)
        fHigh = oDP.High(nCurrentRec)

        Select Case oOrder.OrderType
            Case IOrder.enuOrderType.eStop
                If oOrder.StopOffset > 0 Then
                    dAbsolute = CSng(oOrder.StopOffset)
                    If Not oOrder.Stop Is Nothing Then fIsStopLoss = Not oOrder.Stop.StopLossType
                End If
            Case IOrder.enuOrderType.eTrailing
                dAbsolute = COrderUtils.GetPriceFromOffset(oDP, nStartRec, oOrder.ATRPeriods, oOrder.StopOffset, oOrder.StopOffsetDirection, oOrder.StopOffsetUnit, dEntry, False)
            Case IOrder.enuOrderType.eLimit
                dLimitAbs = COrderUtils.GetPriceFromOffset(oDP, nStartRec, oOrder.ATRPeriods, oOrder.LimitOffset, oOrder.LimitOffsetDirection, oOrder.LimitOffsetUnit, dEntry, False)
            Case Else
                dAbsolute = 0
                dLimitAbs = 0
                fIsStopLoss = False
        End Select

        dPrice = COrderUtils.GetFillPrice(oOrder.OrderType, oOrder.OrderAction, fIsStopLoss, dAbsolute, dLimitAbs, fCloseableQuantity, fOpen, fHigh, fLow, fPrevClose, True)

        ' If the limit price is not found in the bar range, keep it at the open like a market order.
        If oOrder.OrderType <> IOrder.enuOrderType.eNextBarMarketOnOpen AndAlso Not (modMathUtils.CompareDoubleToSingle(dPrice, fLow, 0.00001) >= 0 And modMathUtils.CompareDoubleToSingle(dPrice, fHigh, 0.00001) <= 0) Then
            dPrice = fOpen
        End If

        Return dPrice
    End Function

    ''' <summary>
    ''' Adds a fill that opens or enlarges the position. Enter and cover add the order quantity and
    ''' other actions subtract it, so fCloseableQuantity is signed and its sign is later read as the
    ''' direction. The first fill from flat records the source, entry record and entry value; a fill
    ''' onto an existing position first scores the previous leg.
    ''' </summary>
    Private Function ProcessEntry(ByVal oOrder As ITradeCondition, ByVal anTBO() As Integer, ByVal nCurrentRec As Integer, ByVal dDate As Date,
                                  ByVal fFillPrice As Single, ByVal oProfitData As IProfitData, ByVal tCommissions As TypeTradeCommissions, ByVal nNumBarsPerYear As Integer, ByVal sCondition As String,
                                  ByRef oStrategyOrder As COrderStrategy, ByRef fCloseableQuantity As Single, ByRef fLastOrderPrice As Single, ByRef nLastOrderRec As Integer, ByRef afReturnNet() As Single, ByRef afReturnGross() As Single, ByRef afTimeWidth() As Single, _
                                  ByRef afAmountInvested() As Single, ByRef nNumTPOrders As Integer, ByRef nNumPlanExits As Integer) As Boolean

        Dim dQuantity As Single

        If oOrder.OrderAction = IOrder.enuOrderAction.eEnter Or oOrder.OrderAction = IOrder.enuOrderAction.eCover Then
            dQuantity = oOrder.Quantity
        Else
            dQuantity = -(oOrder.Quantity)
        End If

        ' This is only reached to store the order originating the position we will liquidate.
        If fCloseableQuantity = 0 Then
            oStrategyOrder.sSource = oOrder.OrderNumber
            oStrategyOrder.nEntryRec = nCurrentRec
        End If

        If fCloseableQuantity <> 0 Then
            CalculateTradeStats(nLastOrderRec, nCurrentRec, fLastOrderPrice, fFillPrice, anTBO, oProfitData, tCommissions, nNumBarsPerYear, fCloseableQuantity, _
                    afReturnNet, afReturnGross, afTimeWidth, afAmountInvested, nNumPlanExits)
        Else
            oStrategyOrder.fEntryValue = fFillPrice
        End If

        fLastOrderPrice = fFillPrice
        nLastOrderRec = nCurrentRec
        fCloseableQuantity += dQuantity

        ' A fill that brings the position within MIN_QUANTITY of zero closes the trade at this
        ' record and price.
        If System.Math.Abs(fCloseableQuantity) <= MIN_QUANTITY Then
            oStrategyOrder.nExitRec = nCurrentRec
            oStrategyOrder.fExitValue = fFillPrice
        End If

        AppendOrder(oStrategyOrder, dQuantity, fFillPrice, nCurrentRec, dDate, anTBO(nCurrentRec), sCondition, tCommissions, oProfitData, True, nNumTPOrders)

        Return True
    End Function

    ''' <summary>
    ''' Adds a fill against an open position. It first scores the leg since the previous fill, then
    ''' changes the signed position by the order quantity, adding for cover and enter and
    ''' subtracting otherwise. The trade's exit is recorded only when the position is flat and the
    ''' condition ends the plan.
    ''' </summary>
    Private Function ProcessExit(ByVal oOrder As ITradeCondition, ByVal anTBO() As Integer, ByVal nCurrentRec As Integer, ByVal dEntryDate As Date, ByVal dDate As Date,
                                 ByVal fFillPrice As Single, ByVal oProfitData As IProfitData, ByVal tCommissions As TypeTradeCommissions, ByVal nNumBarsPerYear As Integer, ByVal sCondition As String,
                                 ByRef oStrategyOrder As COrderStrategy, ByRef fCloseableQuantity As Single, ByRef fLastOrderPrice As Single, ByRef nLastOrderRec As Integer, ByRef afReturnNet() As Single, ByRef afReturnGross() As Single,
                                 ByRef afTimeWidth() As Single, ByRef afAmountInvested() As Single, ByRef nNumPlanOrders As Integer, ByRef nNumPlanExits As Integer) As Boolean

        Dim dQuantity As Single

        'Exit orders are anti-directional of the current aggregated position direction/size
        If oOrder.OrderAction = IOrder.enuOrderAction.eCover Or oOrder.OrderAction = IOrder.enuOrderAction.eEnter Then
            dQuantity = oOrder.Quantity
        Else
            dQuantity = -(oOrder.Quantity)
        End If

        CalculateTradeStats(nLastOrderRec, nCurrentRec, fLastOrderPrice, fFillPrice, anTBO, oProfitData, tCommissions, nNumBarsPerYear, fCloseableQuantity, _
                    afReturnNet, afReturnGross, afTimeWidth, afAmountInvested, nNumPlanExits)

        fLastOrderPrice = fFillPrice
        nLastOrderRec = nCurrentRec
        fCloseableQuantity = fCloseableQuantity + dQuantity

        If System.Math.Abs(fCloseableQuantity) <= MIN_QUANTITY And oOrder.NextStep = 0 Then
            oStrategyOrder.nExitRec = nCurrentRec
            oStrategyOrder.fExitValue = fFillPrice
        End If

        AppendOrder(oStrategyOrder, dQuantity, fFillPrice, nCurrentRec, dDate, anTBO(nCurrentRec), sCondition, tCommissions, oProfitData, False, nNumPlanOrders)

        Return True
    End Function

    ''' <summary>
    ''' Decides whether the order may fill on nCurrentRec. Most types wait for the bar after the
    ''' start (after the signal bar for absolute offsets) unless a position is open; limit and
    ''' stop-type orders also need their price inside the bar. Buy-side limits (enter, cover) need
    ''' limit &gt;= low and sell-side limits need limit &lt;= high. Trailing and stop-reverse exits
    ''' and short sells need stop &gt;= low, other actions stop &lt;= high.
    ''' </summary>
    Private Function IsOrderReady(ByVal oOrder As ITradeCondition, ByVal oDP As CNSDPBase, ByVal nSigRec As Integer, ByVal nStartRec As Integer, ByVal nCurrentRec As Integer, ByVal fCloseableQuantity As Single, _
            ByVal dEntry As Double) As Boolean

        Dim dLimit As Double
        Dim dStop As Double
        Dim fHigh As Single
        Dim fLow As Single
        Dim fClose As Single
        Dim fReady As Boolean

        fHigh = oDP.High(nCurrentRec)
        fLow = oDP.Low(nCurrentRec)
        fClose = oDP.Close(nCurrentRec)

        Select Case True
            Case oOrder.OrderType = IOrder.enuOrderType.eStop
                ' A stop whose level is already set, for example by a virtual stop, is ready at
                ' once. One without a level waits a bar.
                If oOrder.StopOffset > 0 Then
                    fReady = True
                ElseIf nCurrentRec >= nStartRec + 1 Then
                    fReady = True
                End If
            Case oOrder.OrderType = IOrder.enuOrderType.eNextBarMarketOnOpen
                ' A market-on-open order fills at once when a position is open, otherwise from the
                ' bar after the start.
                If Math.Abs(fCloseableQuantity) > 0 Then
                    fReady = True
                ElseIf nCurrentRec >= nStartRec + 1 Then
                    fReady = True
                End If
            Case oOrder.OrderType = IOrder.enuOrderType.eMarketOnClose
                If nCurrentRec >= nStartRec + 1 Then fReady = True
            Case oOrder.OrderType = IOrder.enuOrderType.eLimit
                If oOrder.LimitOffsetUnit = IOrder.enuOffsetUnit.eAbsolute Then
                    fReady = (nCurrentRec >= nSigRec + 1) Or Math.Abs(fCloseableQuantity) > 0
                Else
                    fReady = (nCurrentRec >= nStartRec + 1) Or Math.Abs(fCloseableQuantity) > 0
                End If
                If fReady Then
                    dLimit = COrderUtils.GetPriceFromOffset(oDP, nStartRec, oOrder.ATRPeriods, oOrder.LimitOffset, oOrder.LimitOffsetDirection, oOrder.LimitOffsetUnit, dEntry, False)

                    If oOrder.OrderAction = IOrder.enuOrderAction.eEnter Or oOrder.OrderAction = IOrder.enuOrderAction.eCover Then
                        fReady = modMathUtils.CompareDoubleToSingle(dLimit, fLow, 0.00001) >= 0
                    Else
                        fReady = modMathUtils.CompareDoubleToSingle(dLimit, fHigh, 0.00001) <= 0
                    End If
                End If
            Case oOrder.OrderType = IOrder.enuOrderType.eTrailing Or oOrder.OrderType = IOrder.enuOrderType.eStopReverse
                If oOrder.StopOffsetUnit = IOrder.enuOffsetUnit.eAbsolute Then
                    fReady = (nCurrentRec >= nSigRec + 1) Or Math.Abs(fCloseableQuantity) > 0
                Else
                    fReady = (nCurrentRec >= nStartRec + 1) Or Math.Abs(fCloseableQuantity) > 0
                End If

                If fReady Then
                    dStop = COrderUtils.GetPriceFromOffset(oDP, nStartRec, oOrder.ATRPeriods, oOrder.StopOffset, oOrder.StopOffsetDirection, oOrder.StopOffsetUnit, dEntry, False)

                    If oOrder.OrderAction = IOrder.enuOrderAction.eExit Or oOrder.OrderAction = IOrder.enuOrderAction.eShortSell Then
                        fReady = modMathUtils.CompareDoubleToSingle(dStop, fLow, 0.00001) >= 0
                    Else
                        fReady = modMathUtils.CompareDoubleToSingle(dStop, fHigh, 0.00001) <= 0
                    End If
                End If
        End Select


        ' When a stop reverse order is triggered, it continues as a limit order.
        If oOrder.OrderType = IOrder.enuOrderType.eStopReverse And fReady Then
            ' The type change is stored on the condition, so from here on it is treated as a limit
            ' order, in this call and in later ones. ResetPlan does not restore OrderType.
            oOrder.OrderType = IOrder.enuOrderType.eLimit
            Return IsOrderReady(oOrder, oDP, nSigRec, nStartRec, nCurrentRec, fCloseableQuantity, dEntry)
        Else
            Return fReady
        End If
    End Function

    ''' <summary>
    ''' True only when the base order support accepts the order type, the type/action pair and the
    ''' type/time-in-force pair.
    ''' </summary>
    Private Function IsOrderSupported(ByVal oOrder As ITradeCondition) As Boolean
        Dim fSupported As Boolean
        Dim fActionSupported As Boolean
        Dim fTIFSupported As Boolean

        Dim oOrderSupport As IOrderSupport = COrderUtils.GetBaseOrderSupport
        fActionSupported = oOrderSupport.IsOrderTypeSupported(oOrder.OrderType)
        fSupported = oOrderSupport.IsOrderActionSupported(oOrder.OrderType, oOrder.OrderAction)
        fTIFSupported = oOrderSupport.IsOrderTIFSupported(oOrder.OrderType, oOrder.OrderTIF)

        Return fActionSupported And fSupported And fTIFSupported
    End Function

    ''' <summary>
    ''' Rejects non-positive quantities, and limit or stop orders whose price computed from dEntry
    ''' is not positive.
    ''' </summary>
    Private Function IsOrderValid(ByVal oOrder As ITradeCondition, ByVal oDP As CNSDPBase, ByVal nStartRec As Integer, ByVal dEntry As Double) As Boolean
        Dim dOrderPrice As Double

        If oOrder.Quantity <= 0 Then Return False

        If COrderUtils.IsLimitOrder(oOrder.OrderType) Then
            dOrderPrice = COrderUtils.GetPriceFromOffset(oDP, nStartRec, oOrder.ATRPeriods, oOrder.LimitOffset, oOrder.LimitOffsetDirection, oOrder.LimitOffsetUnit, dEntry, False)
            If dOrderPrice <= 0 Then Return False
        End If

        If COrderUtils.IsStopOrder(oOrder.OrderType) Then
            dOrderPrice = COrderUtils.GetPriceFromOffset(oDP, nStartRec, oOrder.ATRPeriods, oOrder.StopOffset, oOrder.StopOffsetDirection, oOrder.StopOffsetUnit, dEntry, False)
            If dOrderPrice <= 0 Then Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Scores one leg from nEntryRec to nExitRec and appends its annualized net and gross return,
    ''' its width in years and the quantity held. Width is measured in TBO units, minimum 1.
    ''' Example: long from 100 to 110, price factor 1, no commissions, 5 units and 250 bars a year
    ''' give (10 / 100) / 5 * 250 = 5 for both returns and 5 / 250 = 0.02 for the width.
    ''' </summary>
    Private Sub CalculateTradeStats(ByVal nEntryRec As Integer, ByVal nExitRec As Integer, ByVal fEntryValue As Single, ByVal fExitValue As Single,
                ByVal anTBO() As Integer, ByVal oProfitData As IProfitData, ByVal tCommissions As TypeTradeCommissions, ByVal nNumBarsPerYear As Integer, ByVal fCloseableQuantity As Single,
                ByRef afReturnNet() As Single, ByRef afReturnGross() As Single, ByRef afTimeWidth() As Single, ByRef afAmountInvested() As Single, ByRef nNumPlanExits As Integer)

        Dim nWidth As Integer
        Dim fCommissions As Single
        Dim dDivideByThis As Double
        Dim sSigReturn As Single

        nWidth = anTBO(nExitRec) - anTBO(nEntryRec)
        If nWidth = 0 Then nWidth = 1

        ' ProfitData is recalculated for this leg before profit and commissions are read from it.
        oProfitData.Calculate(nEntryRec, fEntryValue, nExitRec, fExitValue)

        ' A positive position is scored as long; zero or negative as short.
        sSigReturn = CalculateProfit(fExitValue, fEntryValue, oProfitData, fCloseableQuantity > 0)
        fCommissions = CSng(CalculateCommissions(tCommissions, oProfitData, fEntryValue, fExitValue))

        ' Make room for the next calculation...
        ReDim Preserve afReturnNet(nNumPlanExits)
        ReDim Preserve afReturnGross(nNumPlanExits)
        ReDim Preserve afTimeWidth(nNumPlanExits)
        ReDim Preserve afAmountInvested(nNumPlanExits)

        ' Returns are relative to the entry price when the price factor is 1 and to the margin
        ' otherwise.
        If oProfitData.PriceFactor = 1 Then
            dDivideByThis = fEntryValue
        Else
            dDivideByThis = oProfitData.Margin
        End If
        afReturnNet(nNumPlanExits) = ((sSigReturn - fCommissions) / CSng(dDivideByThis)) / nWidth * nNumBarsPerYear
        afReturnGross(nNumPlanExits) = (sSigReturn / CSng(dDivideByThis)) / nWidth * nNumBarsPerYear
        afTimeWidth(nNumPlanExits) = nWidth / nNumBarsPerYear

        ' Track the quantity held for each exit entered.
        afAmountInvested(nNumPlanExits) = Math.Abs(fCloseableQuantity)

        nNumPlanExits += 1
    End Sub

    ''' <summary>
    ''' Profit of one unit between fEntryPrice and fClose. With a price factor above 1, the price
    ''' difference is multiplied by it and, for forex, divided by the exchange rate. The sign of
    ''' nDirection selects long (close minus entry) or short (entry minus close).
    ''' </summary>
    Private Function CalculateProfit(ByVal fClose As Single, ByVal fEntryPrice As Single, ByVal oProfitData As IProfitData, ByVal bLong As Boolean) As Single
        Dim nDirection As Single

        If bLong Then
            nDirection = enuSigSign.eLong
        Else
            nDirection = enuSigSign.eShort
        End If

        If oProfitData.PriceFactor > 1 Then
            If nDirection > 0 Then
                'Enter long position(buy), exit by covering(selling the contract)
                CalculateProfit = (fClose - fEntryPrice) * oProfitData.PriceFactor * nDirection
            Else
                'Enter short position(sell), exit by buy to cover
                CalculateProfit = (fEntryPrice - fClose) * oProfitData.PriceFactor * Math.Abs(nDirection)
            End If

            'Used to convert currency on the fly
            If oProfitData.SymbolType = enuSymbolType.eForex Then CalculateProfit /= CSng(oProfitData.ExchangeRate)
        Else
            If nDirection > 0 Then
                'Enter long position(buy), exit by covering(selling the contract)
                CalculateProfit = nDirection * fClose - nDirection * fEntryPrice
            Else
                'Enter short position(sell), exit by buy to cover
                CalculateProfit = Math.Abs(nDirection) * fEntryPrice - Math.Abs(nDirection) * fClose
            End If
        End If
    End Function

    ''' <summary>
    ''' Sets margin, APR and gross and net profit percentages on each order that has an exit record,
    ''' both execution codes and both values. The APR from ApplyPlan is turned back into a per-trade
    ''' percentage using the trade's width in years: APR 500 over 5 TBO units at 250 bars a year
    ''' gives 500 * 0.02 = 10.
    ''' </summary>
    Private Sub CalculateTradePlanOrders(ByVal alTBO() As Integer, ByVal nNumBarsPerYear As Integer, ByVal oProfitData As IProfitData, ByVal tCommissions As TypeTradeCommissions, ByVal aoOrders() As COrderStrategy, _
            ByVal afAPRNet() As Single, ByVal afAPRGross() As Single, ByVal nNumOrders As Integer)

        Dim nIndex As Integer
        Dim nWidth As Integer
        Dim nSigns As enuSigSign
        Dim dDivideByThis As Double

        For nIndex = 0 To nNumOrders - 1
            If aoOrders(nIndex).nExitRec <> 0 AndAlso _
                    (aoOrders(nIndex).nEntryExecution <> 0 And _
                    aoOrders(nIndex).nExitExecution <> 0 And _
                    aoOrders(nIndex).fEntryValue <> 0 And _
                    aoOrders(nIndex).fExitValue <> 0) Then
                oProfitData.Calculate(aoOrders(nIndex).nEntryRec, aoOrders(nIndex).fEntryValue, aoOrders(nIndex).nExitRec, aoOrders(nIndex).fExitValue)
                aoOrders(nIndex).fMargin = oProfitData.Margin

                nWidth = alTBO(aoOrders(nIndex).nExitRec) - alTBO(aoOrders(nIndex).nEntryRec)
                If nWidth = 0 Then nWidth = 1

                nSigns = IIf(aoOrders(nIndex).bLong = False, enuSigSign.eShort, enuSigSign.eLong)

                If oProfitData.PriceFactor = 1 Then
                    dDivideByThis = aoOrders(nIndex).fEntryValue
                Else
                    dDivideByThis = aoOrders(nIndex).fMargin
                End If

                ' A zero base or zero direction yields zero results instead of dividing.
                If dDivideByThis = 0 Or nSigns = 0 Then
                    aoOrders(nIndex).fAPR = 0
                    aoOrders(nIndex).fProfitPctGross = 0
                    aoOrders(nIndex).fProfitPctNet = 0
                Else
                    aoOrders(nIndex).fProfitPctGross = afAPRGross(nIndex) * (nWidth / nNumBarsPerYear)
                    aoOrders(nIndex).fProfitPctNet = afAPRNet(nIndex) * (nWidth / nNumBarsPerYear)
                    aoOrders(nIndex).fAPR = afAPRNet(nIndex)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Draws one step: a vertical marker on the order record, a second one on the exit record for
    ''' non-final steps, and the stop of each virtual or stop-order condition from entry to exit,
    ''' fed through a temporary signal list. Steps that have not started, and empty data, draw
    ''' nothing.
    ''' </summary>
    Private Sub PlotTradeStep(ByVal oTradeStep As ITradeStep, ByVal dInitialOrderLevel As Double, ByVal dRecentOrderLevel As Double, _
                            ByVal nEntryRec As Integer, ByVal nExitRec As Integer, ByVal nOrderRec As Integer, ByVal nSigRec As Integer, ByVal bFinalStep As Boolean, _
                            ByVal oDP As CNSDPBase, ByVal oSystemPlot As CSystemPlotBase, ByVal oDisplaySettings As INSDisplaySettings, ByVal anLongScore() As Int16, ByVal anShortScore() As Int16)

        Dim nColor As Integer
        Dim nSignal As enuSignals
        Dim oCondition As ITradeCondition
        Dim oSignals As New CSignals

        If Not oDP Is Nothing Then
            If oDP.NumRec <= 0 Then Exit Sub

            nColor = oDisplaySettings.LineColor("ChartOptions", "ColorTPMarkersStrategies", System.Drawing.Color.White.ToArgb)

            If oTradeStep.Started Then
                If oTradeStep.IsLong Then
                    nSignal = enuSignals.eLong
                Else
                    nSignal = enuSignals.eShort
                End If

                oSystemPlot.PlotPriceVerticalMarker(nOrderRec, oDP.High(nOrderRec), oDP.Low(nOrderRec), System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.FromArgb(nColor)), enuLineStyle.eSolid, 1)

                ' Plot our exits here as well...
                If Not bFinalStep And nEntryRec <> nExitRec Then
                    oSystemPlot.PlotPriceVerticalMarker(nExitRec, oDP.High(nExitRec), oDP.Low(nExitRec), System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.FromArgb(nColor)), enuLineStyle.eSolid, 1)
                End If

                ' Stops are drawn from the bar after the signal, matching TestVirtuals, which
                ' never triggers on the signal bar.
                If nSigRec = nEntryRec Then nEntryRec += 1

                For Each oCondition In oTradeStep.Conditions
                    If (oCondition.ConditionType = ITradeCondition.enuConditionType.eVirtualStop Or oCondition.ConditionType = ITradeCondition.enuConditionType.eStopOrder) AndAlso (nEntryRec >= 0 And nExitRec >= nEntryRec) Then
                        ' The initial order level is used only when the condition asks for it and
                        ' the level is known (above 0). Otherwise the recent level is used.
                        If oCondition.UseInitialOrderLevel And dInitialOrderLevel > 0 Then
                            oSignals.AddSignal(nSignal, CSng(dInitialOrderLevel), nEntryRec)
                        Else
                            oSignals.AddSignal(nSignal, CSng(dRecentOrderLevel), nEntryRec)
                        End If
                        oSignals.AddSignal(enuSignals.eExit, nExitRec)
                        oCondition.Plot(oDP, oSignals, goIndiLib, oSystemPlot, oDisplaySettings, anLongScore, anShortScore)
                        ' The signal list is reset so each condition plots only its own entry and
                        ' exit.
                        oSignals.Reset()
                    End If
                Next oCondition
            End If
        End If
    End Sub

    ''' <summary>
    ''' An entry is valid when mnEntryType allows the direction and the bar does not already carry a
    ''' plan entry mark (&amp;H10000 or &amp;H20000, together &amp;H30000), unless &amp;H100000 is
    ''' also set. For example, a bar holding &amp;H10000 is refused and one holding &amp;H110000 is
    ''' accepted.
    ''' </summary>
    Private Function IsValidEntry(ByVal bLong As Boolean, ByVal nCurrentSig As Integer) As Boolean
        Dim bValid As Boolean

        bValid = (bLong AndAlso (mnEntryType = ITradePlan.enuEntryType.BothLongOrShort Or mnEntryType = ITradePlan.enuEntryType.LongOnly)) Or _
            (Not bLong AndAlso (mnEntryType = ITradePlan.enuEntryType.BothLongOrShort Or mnEntryType = ITradePlan.enuEntryType.ShortOnly))
        bValid = bValid And (((nCurrentSig And &H30000) = 0) Or ((nCurrentSig And &H100000) = &H100000))

        Return bValid
    End Function

    ''' <summary>
    ''' Largest single order quantity in the plan: InitialQuantity times QuantityPercent / 100 over
    ''' order and stop-order conditions. With InitialQuantity 1 and conditions at 50 and 100 percent
    ''' it returns 1; with no such conditions it returns 0.
    ''' </summary>
    Private Function LargestExposure(ByVal oPlan As ITradePlan) As Single
        Dim oStep As ITradeStep
        Dim oCondition As ITradeCondition
        Dim fExp As Single
        Dim fMax As Single

        For Each oStep In oPlan.Steps
            For Each oCondition In oStep.Conditions
                If oCondition.ConditionType = ITradeCondition.enuConditionType.eStopOrder Or oCondition.ConditionType = ITradeCondition.enuConditionType.eOrder Then
                    fExp = oPlan.InitialQuantity * (oCondition.QuantityPercent / 100)
                    If fExp > fMax Then fMax = fExp
                End If
            Next
        Next

        Return fMax
    End Function

    ''' <summary>
    ''' Adds one fill at index nNumPlanOrders and advances the count. When the current length is at
    ''' least the count, the array is grown to upper bound nNumPlanOrders * 2, which always covers
    ''' the new index; writing index 3, for example, grows it to bound 6. The exchange rate is set
    ''' for this record and price before commissions are computed, so both use the same rate.
    ''' </summary>
    Private Sub AppendOrder(ByRef oOrder As COrderStrategy, ByVal fQuantity As Single, ByVal fFillPrice As Single, ByVal nRecord As Integer, ByVal dDate As Date, ByVal nTBO As Integer, ByVal sCondition As String,
                            ByVal tCommissions As TypeTradeCommissions, ByVal oProfitData As IProfitData, ByVal bEntry As Boolean, ByRef nNumPlanOrders As Integer)

        If oOrder.aoOrderTradePlan.Length >= nNumPlanOrders Then
            ReDim Preserve oOrder.aoOrderTradePlan(nNumPlanOrders * 2)
        End If

        oOrder.aoOrderTradePlan(nNumPlanOrders) = New COrderTradePlan
        With oOrder.aoOrderTradePlan(nNumPlanOrders)
            .fQuantity = fQuantity
            .dDate = dDate
            .nTBO = nTBO
            .fPrice = fFillPrice
            .sCondition = sCondition
            oProfitData.SetExchangeRate(nRecord, fFillPrice)
            .fCommissions = CalcTradePlanCommissions(tCommissions, oProfitData, fFillPrice, fQuantity, bEntry)
            .fExchangeRate = oProfitData.ExchangeRate
        End With

        nNumPlanOrders += 1
    End Sub

    ''' <summary>
    ''' Returns the first order with the given entry record, or Nothing when there is no array or no
    ''' match.
    ''' </summary>
    Private Function FindOrder(ByVal aoOrders() As COrderStrategy, ByVal nEntryRec As Integer) As COrderStrategy
        Dim oOrder As COrderStrategy

        If aoOrders Is Nothing Then Return Nothing

        For Each oOrder In aoOrders
            If oOrder.nEntryRec = nEntryRec Then Return oOrder
        Next oOrder

        Return Nothing
    End Function

    ''' <summary>
    ''' Runs the entry scan from nRec to the last record without score arrays, with nNumSig 1, so
    ''' aoOrders is sized for a single order. Empty data leaves aoOrders unchanged.
    ''' </summary>
    Public Sub GetStops(ByVal oDP As CNSDPBase, ByVal anSig() As Integer, ByVal nRec As Integer, ByVal oSymbol As INSSymbol, ByVal tSettings As TypeAnalyzeSettings, ByRef aoOrders() As COrderStrategy)
        Const sPROCEDURE As String = "GetStops"
        Dim info As String = String.Empty
        Dim oOTDP As COTDPBase

        Try
            If oDP.NumRec = 0 Then Exit Sub

            oOTDP = oDP

            ApplyPlan(oDP, oOTDP, oOTDP.ArrTBO, oOTDP.ArrClose, oOTDP.TradePeriodPC.NumBarsPerYear, tSettings.tCommissions, Nothing, Nothing, _
                anSig, Nothing, 1, aoOrders, nRec, oDP.NumRec - 1, MechanicalExits)

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, info)
            'The code in this Catch handles any native exceptions that might occur
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & info, False)
        End Try
    End Sub

#End Region
#End Region
#Region " Script Methods "

    ''' <summary>
    ''' This method helps to support the legacy TP modules from a back testing and live trading perspective.
    ''' </summary>
    ''' <param name="oTradePlan"></param>
    ''' <remarks>Nothing about a VBAStop object needs to change, whether low level or legacy.</remarks>
    Private Sub PrepareVBAStops(ByVal oTradePlan As ITradePlan)
        ' Copies stored stop settings into each compiled VBA stop of virtual-stop and stop-order
        ' conditions. Parameter values are copied only when the counts match, and each value only
        ' where the stored name equals the stop's parameter name at the same index, ignoring case.
        ' The entry calculation option, close-price flag and unit are copied whenever the stop is
        ' compiled.
        Dim nIndex As Integer
        Dim oStep As ITradeStep
        Dim oCondition As ITradeCondition

        If Not oTradePlan Is Nothing Then
            For Each oStep In oTradePlan.Steps
                For Each oCondition In oStep.Conditions
                    If oCondition.ConditionType = ITradeCondition.enuConditionType.eStopOrder Or oCondition.ConditionType = ITradeCondition.enuConditionType.eVirtualStop Then
                        If Not oCondition.Stop Is Nothing Then
                            If TypeOf oCondition.Stop Is OTVBA2008.CVBAStop AndAlso oCondition.Stop.Compiled Then
                                If oCondition.Stop.NumParameters = oCondition.StopInfo.nNumParams Then
                                    For nIndex = 0 To oCondition.StopInfo.nNumParams - 1
                                        If StrComp(oCondition.StopInfo.asParamNames(nIndex), oCondition.Stop.ParameterName(nIndex), CompareMethod.Text) = 0 Then
                                            oCondition.Stop.ParameterValue(nIndex) = oCondition.StopInfo.afParamValues(nIndex)
                                        End If
                                    Next
                                End If

                                ' Keep the meta data and the stop objects in sync.
                                oCondition.Stop.EntryCalcOption = oCondition.StopInfo.nEntryCalcOption
                                oCondition.Stop.UseClosePrice = oCondition.StopInfo.bUseClosePrice
                                oCondition.Stop.Unit = oCondition.StopInfo.nUnit
                            End If
                        End If
                    End If
                Next oCondition
            Next oStep
        End If
    End Sub

#End Region
#Region " Methods to Provide Versioning Support "

    ''' <summary>
    ''' Upgrades the stored layout. Every converter sets sVersion to "2007 PR3K", which none of the
    ''' later tests match, so at most one converter runs per load before the new label is saved. A
    ''' missing label, read as the empty default, matches no test and converts nothing.
    ''' </summary>
    Private Sub CheckVersion(ByVal oIni As CIni, ByVal oConn As CADOConnection)
        ' Provide legacy support for updating old strategies...
        UpdateVersion(oIni)

        Dim sVersion As String = oIni.LoadData("General", "StrategyVersion", "")

        If StrComp(sVersion, "2005 R1", CompareMethod.Text) = 0 Then
            ' Without the _TradePlans table there is nothing to convert, so only the label is
            ' updated.
            If oConn.TableExists(msUniqueID & "_TradePlans") Then

                UpdateTo2006PR4K(oConn, sVersion)

                oIni.SaveData("General", "StrategyVersion", sVersion)
            Else

                ' Nothing to convert, so set the strategy version to the current release...
                oIni.SaveData("General", "StrategyVersion", "2007 PR3K")

                Exit Sub
            End If
        End If

        If StrComp(sVersion, "2006 PR4K", CompareMethod.Text) = 0 Then
            UpdateTo2006PR5K(oConn, sVersion)

            oIni.SaveData("General", "StrategyVersion", sVersion)
        End If
        If StrComp(sVersion, "2006 PR5K", CompareMethod.Text) = 0 Then
            UpdateTo2007PR2C(oConn, sVersion)

            oIni.SaveData("General", "StrategyVersion", sVersion)
        End If
        If StrComp(sVersion, "2007 PR2C", CompareMethod.Text) = 0 Then
            UpdateTo2007PR3A(oConn, sVersion)

            oIni.SaveData("General", "StrategyVersion", sVersion)
        End If
        If StrComp(sVersion, "2007 PR3A", CompareMethod.Text) = 0 Then
            UpdateTo2007PR3D(oConn, sVersion)

            oIni.SaveData("General", "StrategyVersion", sVersion)
        End If
        If StrComp(sVersion, "2007 PR3D", CompareMethod.Text) = 0 Then
            UpdateTo2007PR3E(oConn, sVersion)

            oIni.SaveData("General", "StrategyVersion", sVersion)
        End If
        If StrComp(sVersion, "2007 PR3E", CompareMethod.Text) = 0 Then
            UpdateTo2007PR3I(oConn, sVersion)

            oIni.SaveData("General", "StrategyVersion", sVersion)
        End If
        If StrComp(sVersion, "2007 PR3I", CompareMethod.Text) = 0 Then
            UpdateTo2007PR3K(oConn, sVersion)

            oIni.SaveData("General", "StrategyVersion", sVersion)
        End If
    End Sub

    ''' <summary>
    ''' Carries the template marked Enabled in the _TradePlans table into the _Data layout. It reads
    ''' that template's name, drops the old table, recreates _Data empty, and saves the library
    ''' template of that name when a name was found.
    ''' </summary>
    Private Sub UpdateTo2006PR4K(ByVal oConn As CADOConnection, ByRef sVersion As String)
        Dim sCmd As String
        Dim oReader As OleDb.OleDbDataReader
        Dim oTemplate As ITradePlanTemplate
        Dim sTemplateBase As String = Nothing


        If oConn.TableExists(msUniqueID & "_TradePlans") Then
            ' Grab the active template base and store it in a local variable.  Our new table below is not keyed on
            ' enabled...
            sCmd = "Select [Template] FROM [" & msUniqueID & "_TradePlans] WHERE [Enabled] = True"

            oReader = oConn.GetDataReader(sCmd)
            If oReader.HasRows Then
                oReader.Read()
                sTemplateBase = oReader.Item("Template")
            End If
            oReader.Close()

            ' Now delete the old table and create a new table for holding representative data...
            sCmd = "Drop Table [" & msUniqueID & "_TradePlans]"
            oConn.ExecuteNonQuery(sCmd)

            CreateTradePlansTable(oConn)

            ' At this point we have an empty table for TP Templates, so if there is a prior
            ' valid template assignment based on the Enabled field, carry that forward
            ' to our next table type...
            If Not sTemplateBase Is Nothing AndAlso sTemplateBase.Length > 0 Then
                oTemplate = moTradePlanMgr.TradePlanTemplate(sTemplateBase)
                SaveTemplateData(oConn, oTemplate)
            End If
        End If

        sVersion = "2007 PR3K"
    End Sub

    ''' <summary>
    ''' Rebuilds the stored row from the library template named in it, or empties the table when no
    ''' such template is found. Only the stored name is used here.
    ''' </summary>
    Private Sub UpdateTo2006PR5K(ByVal oConn As CADOConnection, ByRef sVersion As String)

        Dim oTemplate As ITradePlanTemplate
        Dim sTemplateBase As String = Nothing

        If oConn.TableExists(msUniqueID & "_Data") Then
            LoadTradePlanData(oConn, sTemplateBase, Nothing)

            oTemplate = moTradePlanMgr.TradePlanTemplate(sTemplateBase)

            If Not oTemplate Is Nothing Then
                SaveTemplateData(oConn, oTemplate)
            Else
                ClearPlans(oConn)
            End If
        End If

        sVersion = "2007 PR3K"
    End Sub

    ''' <summary>
    ''' Performs the same conversion as UpdateTo2006PR5K: the stored template name selects a library
    ''' template, otherwise the table is cleared.
    ''' </summary>
    Private Sub UpdateTo2007PR2C(ByVal oConn As CADOConnection, ByRef sVersion As String)
        Dim oTemplate As ITradePlanTemplate
        Dim sTemplateBase As String = Nothing

        If oConn.TableExists(msUniqueID & "_Data") Then
            LoadTradePlanData(oConn, sTemplateBase, Nothing)

            oTemplate = moTradePlanMgr.TradePlanTemplate(sTemplateBase)

            If Not oTemplate Is Nothing Then
                SaveTemplateData(oConn, oTemplate)
            Else
                ClearPlans(oConn)
            End If
        End If

        sVersion = "2007 PR3K"
    End Sub

    ''' <summary>
    ''' The stored blob holds a single plan. It is decoded and used as the long plan, with a clone
    ''' as the short plan, under the stored template name. Without a blob, the library template of
    ''' that name is saved, or the table is cleared.
    ''' </summary>
    Private Sub UpdateTo2007PR3A(ByVal oConn As CADOConnection, ByRef sVersion As String)

        Dim anTradePlanData() As Byte = Nothing
        Dim oBinaryReader As IO.BinaryReader
        Dim oMemStream As IO.MemoryStream
        Dim oTemplate As ITradePlanTemplate
        Dim oPlan As ITradePlan
        Dim sTemplateBase As String = Nothing

        If oConn.TableExists(msUniqueID & "_Data") Then
            LoadTradePlanData(oConn, sTemplateBase, anTradePlanData)

            ' Convert the prior binary format (2007 PR2C) into a template with long and short plans...
            If Not anTradePlanData Is Nothing AndAlso anTradePlanData.Length > 0 Then
                oMemStream = New IO.MemoryStream(anTradePlanData)
                oBinaryReader = New IO.BinaryReader(oMemStream)

                oPlan = moTradePlanMgr.TradePlanFromPriorBinary(oBinaryReader, "2007 PR2C")

                oTemplate = moTradePlanMgr.EmptyTemplate()
                oTemplate.TemplateName = sTemplateBase

                oTemplate.LongPlan = oPlan
                oTemplate.ShortPlan = moTradePlanMgr.CloneTradePlan(oPlan)

                SaveTemplateData(oConn, oTemplate)
            Else
                oTemplate = moTradePlanMgr.TradePlanTemplate(sTemplateBase)

                If Not oTemplate Is Nothing Then
                    SaveTemplateData(oConn, oTemplate)
                Else
                    ClearPlans(oConn)
                End If
            End If
        End If

        sVersion = "2007 PR3K"
    End Sub

    ''' <summary>
    ''' Same shape as UpdateTo2007PR3A, but the single plan is decoded with the "2007 PR3D" reader.
    ''' </summary>
    Private Sub UpdateTo2007PR3D(ByVal oConn As CADOConnection, ByRef sVersion As String)

        Dim anTradePlanData() As Byte = Nothing
        Dim oBinaryReader As IO.BinaryReader
        Dim oMemStream As IO.MemoryStream
        Dim oTemplate As ITradePlanTemplate
        Dim oPlan As ITradePlan
        Dim sTemplateBase As String = Nothing

        If oConn.TableExists(msUniqueID & "_Data") Then
            LoadTradePlanData(oConn, sTemplateBase, anTradePlanData)

            ' Convert the prior binary format (2007 PR3D) into a template with long and short plans...
            If Not anTradePlanData Is Nothing AndAlso anTradePlanData.Length > 0 Then
                oMemStream = New IO.MemoryStream(anTradePlanData)
                oBinaryReader = New IO.BinaryReader(oMemStream)

                oPlan = moTradePlanMgr.TradePlanFromPriorBinary(oBinaryReader, "2007 PR3D")

                oTemplate = moTradePlanMgr.EmptyTemplate()
                oTemplate.TemplateName = sTemplateBase

                oTemplate.LongPlan = oPlan
                oTemplate.ShortPlan = moTradePlanMgr.CloneTradePlan(oPlan)

                SaveTemplateData(oConn, oTemplate)
            Else
                oTemplate = moTradePlanMgr.TradePlanTemplate(sTemplateBase)

                If Not oTemplate Is Nothing Then
                    SaveTemplateData(oConn, oTemplate)
                Else
                    ClearPlans(oConn)
                End If
            End If
        End If

        sVersion = "2007 PR3K"
    End Sub

    ''' <summary>
    ''' Convert all plans in an initial template into long and short templates to support browser based template construction.
    ''' </summary>
    ''' <param name="oConn">The connection from which to save the template to.</param>
    ''' <param name="sVersion">An update to the version being processed.</param>
    ''' <remarks></remarks>
    Private Sub UpdateTo2007PR3E(ByVal oConn As CADOConnection, ByRef sVersion As String)
        ' The blob starts with the template name, followed by the long plan and then the short
        ' plan, both in the "2007 PR3D" encoding. The reads must follow that order.
        Dim anTradePlanData() As Byte = Nothing
        Dim oBinaryReader As IO.BinaryReader
        Dim oMemStream As IO.MemoryStream
        Dim oTemplate As ITradePlanTemplate
        Dim sTemplateBase As String = Nothing

        If oConn.TableExists(msUniqueID & "_Data") Then
            LoadTradePlanData(oConn, sTemplateBase, anTradePlanData)

            If Not anTradePlanData Is Nothing AndAlso anTradePlanData.Length > 0 Then
                oMemStream = New IO.MemoryStream(anTradePlanData)
                oBinaryReader = New IO.BinaryReader(oMemStream)

                oTemplate = moTradePlanMgr.EmptyTemplate()

                oTemplate.TemplateName = oBinaryReader.ReadString()
                oTemplate.LongPlan = moTradePlanMgr.TradePlanFromPriorBinary(oBinaryReader, "2007 PR3D")
                oTemplate.ShortPlan = moTradePlanMgr.TradePlanFromPriorBinary(oBinaryReader, "2007 PR3D")

                SaveTemplateData(oConn, oTemplate)
            Else
                oTemplate = moTradePlanMgr.TradePlanTemplate(sTemplateBase)

                If Not oTemplate Is Nothing Then
                    SaveTemplateData(oConn, oTemplate)
                Else
                    ClearPlans(oConn)
                End If
            End If

        End If

        sVersion = "2007 PR3K"
    End Sub

    Private Sub UpdateTo2007PR3I(ByVal oConn As CADOConnection, ByRef sVersion As String)
        ' Same as UpdateTo2007PR3E, but both plans are in the "2007 PR3E" encoding.
        Dim anTradePlanData() As Byte = Nothing
        Dim oBinaryReader As IO.BinaryReader
        Dim oMemStream As IO.MemoryStream
        Dim oTemplate As ITradePlanTemplate
        Dim sTemplateBase As String = Nothing

        If oConn.TableExists(msUniqueID & "_Data") Then
            LoadTradePlanData(oConn, sTemplateBase, anTradePlanData)

            If Not anTradePlanData Is Nothing AndAlso anTradePlanData.Length > 0 Then
                oMemStream = New IO.MemoryStream(anTradePlanData)
                oBinaryReader = New IO.BinaryReader(oMemStream)

                oTemplate = moTradePlanMgr.EmptyTemplate()

                oTemplate.TemplateName = oBinaryReader.ReadString()
                oTemplate.LongPlan = moTradePlanMgr.TradePlanFromPriorBinary(oBinaryReader, "2007 PR3E")
                oTemplate.ShortPlan = moTradePlanMgr.TradePlanFromPriorBinary(oBinaryReader, "2007 PR3E")

                SaveTemplateData(oConn, oTemplate)
            Else
                oTemplate = moTradePlanMgr.TradePlanTemplate(sTemplateBase)

                If Not oTemplate Is Nothing Then
                    SaveTemplateData(oConn, oTemplate)
                Else
                    ClearPlans(oConn)
                End If
            End If

        End If

        sVersion = "2007 PR3K"
    End Sub

    Private Sub UpdateTo2007PR3K(ByVal oConn As CADOConnection, ByRef sVersion As String)
        ' Same as UpdateTo2007PR3E, but both plans are in the "2007 PR3I" encoding.
        ' SaveTemplateData writes the result back in the current template encoding.
        Dim anTradePlanData() As Byte = Nothing
        Dim oBinaryReader As IO.BinaryReader
        Dim oMemStream As IO.MemoryStream
        Dim oTemplate As ITradePlanTemplate
        Dim sTemplateBase As String = Nothing

        If oConn.TableExists(msUniqueID & "_Data") Then
            LoadTradePlanData(oConn, sTemplateBase, anTradePlanData)

            If Not anTradePlanData Is Nothing AndAlso anTradePlanData.Length > 0 Then
                oMemStream = New IO.MemoryStream(anTradePlanData)
                oBinaryReader = New IO.BinaryReader(oMemStream)

                oTemplate = moTradePlanMgr.EmptyTemplate()

                oTemplate.TemplateName = oBinaryReader.ReadString()
                oTemplate.LongPlan = moTradePlanMgr.TradePlanFromPriorBinary(oBinaryReader, "2007 PR3I")
                oTemplate.ShortPlan = moTradePlanMgr.TradePlanFromPriorBinary(oBinaryReader, "2007 PR3I")

                SaveTemplateData(oConn, oTemplate)
            Else
                oTemplate = moTradePlanMgr.TradePlanTemplate(sTemplateBase)

                If Not oTemplate Is Nothing Then
                    SaveTemplateData(oConn, oTemplate)
                Else
                    ClearPlans(oConn)
                End If
            End If

        End If

        sVersion = "2007 PR3K"
    End Sub

#End Region

#Region " Methods to Support Template Storage for Multiple Plans "

    ''' <summary>
    ''' Decodes a template from the stored bytes and compiles its VBA stop scripts. Nothing or an
    ''' empty array yields Nothing. A compile error is shown to the user, but the decoded template
    ''' is still returned.
    ''' </summary>
    Private Function TemplateFromBinary(ByVal anTradePlanData() As Byte) As ITradePlanTemplate
        Dim oBinaryReader As IO.BinaryReader
        Dim oMemStream As IO.MemoryStream
        Dim oTemplate As ITradePlanTemplate = Nothing
        Dim sErrorMsg As String = Nothing

        If Not anTradePlanData Is Nothing AndAlso anTradePlanData.Length > 0 Then
            oMemStream = New IO.MemoryStream(anTradePlanData)
            oBinaryReader = New IO.BinaryReader(oMemStream)
            oTemplate = moTradePlanMgr.TemplateFromBinary(oBinaryReader)
            oBinaryReader.Close()

            If CompileTemplate(msStrategyDisplayName, msUniqueID, oTemplate, sErrorMsg) = False Then
                MsgBox(TL("A compiler error was encountered with your VBA Script: '%1'", sErrorMsg), MsgBoxStyle.Information, TL("VBA Compiler Error"))
            End If
        End If

        Return oTemplate
    End Function

    ''' <summary>
    ''' Encodes the template into a byte array through its own ToBinary, or sets the array to
    ''' Nothing when there is no template.
    ''' </summary>
    Private Sub TemplateToBinary(ByVal oTemplate As ITradePlanTemplate, ByRef anTradePlanData() As Byte)
        Dim oMemStream As IO.MemoryStream
        Dim oBinaryWriter As IO.BinaryWriter

        If oTemplate Is Nothing Then
            anTradePlanData = Nothing
        Else
            oMemStream = New IO.MemoryStream
            oBinaryWriter = New IO.BinaryWriter(oMemStream)
            oTemplate.ToBinary(oBinaryWriter)
            ReDim anTradePlanData(oMemStream.Length)
            Array.Copy(oMemStream.GetBuffer, anTradePlanData, oMemStream.Length)
            oBinaryWriter.Close()
        End If
    End Sub

    ''' <summary>
    ''' Reads the first row of the _Data table. The blob arrives in 1024-byte chunks from GetBytes
    ''' on column 0, which is TradePlanData because it comes first in the SELECT; 2500 bytes, for
    ''' example, arrive as 1024, 1024 and 452 before a zero-length read ends the loop. With no row
    ''' or a null blob, anTradePlanData stays Nothing and sTemplateBase is not assigned.
    ''' </summary>
    Private Sub LoadTradePlanData(ByVal oConn As CADOConnection, ByRef sTemplateBase As String, ByRef anTradePlanData() As Byte)
        Dim anData() As Byte
        Dim nBytesRead As Integer
        Dim nOffset As Integer
        Dim oReader As OleDb.OleDbDataReader
        Dim sCmd As String

        anTradePlanData = Nothing

        ' Retrieve the trade plan information from the data table...
        sCmd = "Select [TradePlanData], [TemplateBase] From [" & msUniqueID & "_Data]"
        oReader = oConn.GetDataReaderEx(sCmd)
        If oReader.HasRows Then
            oReader.Read()
            If Not Convert.IsDBNull(oReader("TradePlanData")) Then
                ReDim anData(1024)

                nBytesRead = oReader.GetBytes(0, nOffset, anData, 0, 1024)
                nOffset += nBytesRead
                While nBytesRead > 0
                    ' Stretch the array to accomodate the incoming bytes...
                    ReDim Preserve anTradePlanData(nOffset)
                    Array.Copy(anData, 0, anTradePlanData, nOffset - nBytesRead, nBytesRead)

                    ReDim anData(1024)
                    nBytesRead = oReader.GetBytes(0, nOffset, anData, 0, 1024)
                    nOffset += nBytesRead
                End While

                sTemplateBase = oReader.Item("TemplateBase")
            End If
        End If

        ' Close the reader for proper cleanup (rollbacks on next call)...
        oReader.Close()
    End Sub

    ''' <summary>
    ''' Replaces the table's contents with this template. The table is cleared first, so it holds at
    ''' most one row, and the insert runs in its own transaction. A Nothing or unnamed template
    ''' leaves the table empty.
    ''' </summary>
    Private Sub SaveTemplateData(ByVal oConn As CADOConnection, ByVal oTemplate As ITradePlanTemplate)
        Dim anTradePlanData() As Byte
        Dim sCmd As String
        Dim oCommand As OleDb.OleDbCommand

        ClearPlans(oConn)

        anTradePlanData = Nothing
        TemplateToBinary(oTemplate, anTradePlanData)

        If Not anTradePlanData Is Nothing AndAlso Not oTemplate.TemplateName Is Nothing Then
            ' Create an insert statement for the template...
            sCmd = "Insert Into [" & msUniqueID & "_Data] " & _
                "([TemplateBase], [TradePlanData]) Values(@TemplateBase, @TradePlanData)"
            oCommand = New OleDb.OleDbCommand(sCmd, oConn.Connection)

            ' Add the necessary fields to our current record...
            oCommand.Parameters.Add("@TemplateBase", OleDb.OleDbType.WChar, 255, "TemplateBase")
            oCommand.Parameters.Add("@TradePlanData", OleDb.OleDbType.Binary, anTradePlanData.Length, "TradePlanData")

            oCommand.Parameters("@TemplateBase").Value = oTemplate.TemplateName

            ' Copy the binary data into the command object...
            oCommand.Parameters("@TradePlanData").Value = anTradePlanData

            ' Execute the insert statement, so that the template is added to the table...
            oCommand.Transaction = oConn.Connection.BeginTransaction
            oCommand.ExecuteNonQuery()
            oCommand.Transaction.Commit()
            ' Clean up and release the command object.
            oCommand.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Deletes every row of this block's _Data table; the table itself remains.
    ''' </summary>
    Private Sub ClearPlans(ByVal oConn As CADOConnection)
        Dim sCmd As String

        sCmd = "Delete FROM [" & msUniqueID & "_Data]"
        oConn.ExecuteNonQuery(sCmd)
    End Sub

#End Region

#Region " VBA Compilation Routines "

    ''' <summary>
    ''' Compiles the long plan's scripts under the "_LongPlan" ID, then the short plan's under
    ''' "_ShortPlan". A failure in the long plan skips the short one, and the function returns False
    ''' with sErrorMsg from the failing plan.
    ''' </summary>
    Private Function CompileTemplate(ByVal sStrategyName As String, ByVal sBlockID As String, ByVal oTemplate As ITradePlanTemplate, ByRef sErrorMsg As String) As Boolean

        If CompilePlan(sStrategyName, sBlockID & "_LongPlan", oTemplate.LongPlan, sErrorMsg) = False Then Exit Function
        If CompilePlan(sStrategyName, sBlockID & "_ShortPlan", oTemplate.ShortPlan, sErrorMsg) = False Then Exit Function

        Return True
    End Function

    ''' <summary>
    ''' Writes each VBA-script condition of the plan as a script named after its step and condition
    ''' index, and compiles them together when there is at least one. On success the script files
    ''' are deleted again. On failure the failed scripts are removed and their errors are formatted
    ''' into sErrorMsg.
    ''' </summary>
    Private Function CompilePlan(ByVal sStrategyName As String, ByVal sBlockID As String, ByVal oTradePlan As ITradePlan, ByRef sErrorMsg As String) As Boolean
        Dim i As Integer
        Dim j As Integer
        Dim oCondition As ITradeCondition
        Dim asErrors() As OTVBA2008.CIDE.VBAErrorMsg
        Dim sFailedFiles As String = Nothing
        Dim oStep As ITradeStep
        Dim fCodeCompiled As Boolean
        Dim sFunctionName As String
        Dim sVBAKey As String

        ' Starts from an empty script folder, so scripts of removed conditions are not compiled.
        DeleteAllVBAFiles(sStrategyName, sBlockID)

        ' We will save our rules from a canonical location in our project to the target file, and compile them with our file from there...
        sVBAKey = VBAKey(sStrategyName, sBlockID)

        If Not oTradePlan Is Nothing AndAlso oTradePlan.NumSteps > 0 Then
            For j = 0 To oTradePlan.NumSteps - 1
                oStep = oTradePlan.StepByIndex(j)
                For i = 0 To oStep.NumConditions - 1
                    oCondition = oStep.ConditionByIndex(i)

                    If (oCondition.ConditionType = ITradeCondition.enuConditionType.eStopOrder Or oCondition.ConditionType = ITradeCondition.enuConditionType.eVirtualStop) AndAlso oCondition.VirtualType = ITradeCondition.enuVirtualType.eVBAScript Then
                        sFunctionName = GetFunctionName(sVBAKey, j, i)
                        SaveScript(sVBAKey, sFunctionName, oCondition.VBARule)
                        fCodeCompiled = True
                    End If
                Next
            Next
        End If

        If fCodeCompiled Then
            ' Compile the file, and return a list of failed file id's along with a semicolon delimited list of Error messages for each file.
            OTVBA2008.CIDE.GetInstance.Compile(enuVBACompileProject.eTradePlansCompile, sVBAKey, False, False, False, False, Nothing, sFailedFiles)

            If Not sFailedFiles Is Nothing AndAlso sFailedFiles.Trim.Length > 0 Then

                asErrors = OTVBA2008.CIDE.GetFailedFileVBAErrorMsg(sFailedFiles)
                OTVBA2008.CIDE.DeleteFailedScripts(asErrors, enumVBAScriptType.eVBATradePlans, sVBAKey)

                sErrorMsg = OTVBA2008.CIDE.ConvertErrorMsgIntoString(asErrors, False, True, "Trade Plans")

                Return False
            End If
        End If

        'Cleanup the VBA project when successful as well...
        DeleteAllVBAFiles(sStrategyName, sBlockID)

        Return True

    End Function

    ''' <summary>
    ''' Recursively deletes the whole trade-plan script folder, for all keys.
    ''' </summary>
    Private Sub CleanVBADirectory()
        Dim sPath As String
        Dim oDir As IO.DirectoryInfo

        sPath = AppPath() & "\VBA" & OTVBA2008.CIDE.GetScriptDirectory(enumVBAScriptType.eVBATradePlans, "")
        oDir = New IO.DirectoryInfo(sPath)

        If oDir.Exists Then oDir.Delete(True)
    End Sub

    Private Sub DeleteAllVBAFiles(ByVal sStrategyName As String, ByVal sBlockID As String)
        Dim sPath As String
        Dim oDir As IO.DirectoryInfo
        Dim sVBAKey As String

        sVBAKey = VBAKey(sStrategyName, sBlockID)

        sPath = AppPath() & "\VBA" & OTVBA2008.CIDE.GetScriptDirectory(enumVBAScriptType.eVBATradePlans, sVBAKey)
        oDir = New IO.DirectoryInfo(sPath)

        If oDir.Exists Then
            OTVBA2008.CIDE.DeleteAllVBAFiles(sPath, True)
        End If
    End Sub

    ''' <summary>
    ''' Example: key "_Alpha_B1_LongPlan", step 2 and condition 0 give "_Alpha_B1_LongPlan_2_0"
    ''' before ScriptNameFix.
    ''' </summary>
    Private Function GetFunctionName(ByVal sVBAKey As String, ByVal nStep As Integer, ByVal nCondition As Integer) As String
        Return OTVBA2008.CIDE.ScriptNameFix(sVBAKey & "_" & nStep & "_" & nCondition).Trim
    End Function

    ''' <summary>
    ''' Scripts are stored as a single expression line. Line breaks become spaces, and "Return " is
    ''' prefixed unless the text already starts with Return (case-insensitive), so "Close &gt; Open"
    ''' is saved as "Return Close &gt; Open".
    ''' </summary>
    Private Sub SaveScript(ByVal sVBAKey As String, ByVal sFunction As String, ByVal sScript As String)
        sScript = sScript.Replace(vbCrLf, " ").Trim
        If InStr(sScript, "Return", CompareMethod.Text) <> 1 Then sScript = "Return " & sScript
        OTVBA2008.CIDE.SaveScript(enumVBAScriptType.eVBATradePlans, sVBAKey, sFunction, sScript, True)
    End Sub

    ''' <summary>
    ''' Example: strategy "Alpha" and ID "B1_ShortPlan" give "_Alpha_B1_ShortPlan".
    ''' </summary>
    Private Function VBAKey(ByVal sStrategyName As String, ByVal sBlockID As String) As String
        Return "_" & sStrategyName & "_" & sBlockID
    End Function

#End Region
End Class
