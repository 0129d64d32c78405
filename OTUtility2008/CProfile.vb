Option Strict Off
Option Explicit On

Imports AlbeTix
Imports dao
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Runtime.InteropServices

<ComClass("E7DA42A6-00E6-4d17-BA23-FDE27D511AC6", "BD85FCD3-5D22-43e4-85A3-E775D2C6158D")>
Partial Public Class CProfile
    Implements IDisposable, IWorld

    ''' <summary>
    ''' Default for the dates read from the settings store, and the value that LoadTestSettings
    ''' gives the last-optimized date and an unfixed market date.
    ''' </summary>
    Public Const DEF_DATE As Date = #1/1/1998#

    ''' <summary>
    ''' Profile name, lower-cased by the Name setter; Initialize blanks it when the stored type is
    ''' invalid or initialization fails.
    ''' </summary>
    Private msProfileName As String
    ''' <summary>
    ''' Short name of at most three upper-case characters that differs from every profile already in
    ''' goGlobals.gcolProfiles, produced by UniqueProfileShortName.
    ''' </summary>
    Private msProfileShortName As String
    ''' <summary>
    ''' Full path AppPath()\Profiles\&lt;name&gt;&lt;PROFILE_EXT&gt;; Initialize opens moIni over
    ''' this file, and ConfigurationDatabase returns it for non-global profiles.
    ''' </summary>
    Private msProfileDatabase As String
    ''' <summary>
    ''' Mode read from the settings store: "RT", "EOD" or "TEST" in any case, with any other text
    ''' read as EOD.
    ''' </summary>
    Private mnProfileMode As enuProfileMode
    ''' <summary>
    ''' Profile type and symbol type, both derived from the text in msSymbolType when Initialize
    ''' runs.
    ''' </summary>
    Private mnProfileType As enuProfileType
    Private mnSymbolType As enuSymbolType
    ''' <summary>
    ''' Raw type text ("Stocks", "Futures" or "Funds") from the settings store; the Columns-table
    ''' SQL also uses it as a column name and as a prefix, for example [Stocks] and [StocksFL].
    ''' </summary>
    Private msSymbolType As String
    ''' <summary>
    ''' Becomes True only at the end of a successful Initialize; until then, every call to
    ''' Initialize reads the settings store again.
    ''' </summary>
    Private mbInitialized As Boolean
    ''' <summary>
    ''' Settings store owned by this profile: Initialize creates it, SetProfileIni replaces it and
    ''' Dispose releases it. Members that read moIni without first calling Initialize need it to
    ''' exist already.
    ''' </summary>
    Private moIni As CIni

    Private mbGlobalScope As Boolean
    Private msDescription As String

    ''' <summary>
    ''' Change stamps that LoadPeriods sets whenever the period list is (re)loaded, except for the
    ''' lab and game profiles.
    ''' </summary>
    Private mdChangedData As Date
    Private mdChangedSignals As Date
    Private mdChangedBackTest As Date

    ''' <summary>
    ''' Smallest analyzed periodicity and its compression, computed by DetermineMinimumPC; they stay
    ''' 99 and 999 when no period is marked for analysis.
    ''' </summary>
    Private mnMinPeriodicity As enuPeriodicity
    Private mnMinCompression As Short
    ''' <summary>
    ''' Backtest and forward-test settings filled by LoadTestSettings; GetAnalyzeSettings hands
    ''' callers a version whose market and end dates are adjusted to the current time.
    ''' </summary>
    Private mtSettings As TypeAnalyzeSettings
    ''' <summary>
    ''' Update periodicity and compression, read in LoadTestSettings. They set the step that
    ''' NextBTDate, CalculateBTEndDate and BTMaxPeriodLength use, and a periodicity of 0 turns off
    ''' the bar-count check in ValidateNumberOfBarsLoadedEx.
    ''' </summary>
    Private mnUpdatePeriodicity As enuPeriodicity
    Private mnUpdateCompression As Short

    Private mbMechanical As Boolean
    'Grey bars
    Private msProfileList As String

    ''' <summary>
    ''' Analysis flags loaded by LoadAnalysisSettings; each setter writes the new value to the
    ''' "Analysis" section before updating the field.
    ''' </summary>
    Private mbAnalyzeFormingBars As Boolean
    Private mbAnalyzePriorBarCompletion As Boolean
    Private mnSecondsPriorBarCompletion As Integer
    Private mbEnableDataForReports As Boolean

    Public Property Name() As String
        Get
            Dim sNativeInfo As String = String.Empty
            ' Like the other getters in this class, a caught exception is logged and the property
            ' then returns the default value of its type.
            Try
                Name = msProfileName
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal sProfileName As String)
            ' The name is stored in lower case. The database path is the file as named under
            ' AppPath()\Profiles.
            msProfileName = LCase(sProfileName)
            ' The short name is taken from the name as given, before lower-casing; case does not
            ' affect it because UniqueProfileShortName upper-cases it. The collision suffix starts
            ' at "1".
            msProfileShortName = UniqueProfileShortName(sProfileName, "1")
            msProfileDatabase = AppPath() & "\Profiles\" & sProfileName & PROFILE_EXT
        End Set
    End Property

    ''' <summary>
    ''' Releases the settings store. Afterwards only Initialize(True) or SetProfileIni creates a new
    ''' one; once the profile is initialized, Initialize(False) leaves moIni as Nothing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim sNativeInfo As String = String.Empty
        Try
            If moIni IsNot Nothing Then
                moIni.Dispose()
            End If
            moIni = Nothing
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Property Shortname() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Shortname = msProfileShortName
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal sName As String)
            msProfileShortName = sName
        End Set
    End Property

    ''' <summary>
    ''' Returns the same path as ProfileDB; neither property calls Initialize.
    ''' </summary>
    Public ReadOnly Property ProfileDatabase() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ProfileDatabase = msProfileDatabase
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property ProfileType() As enuProfileType
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' Reading the type forces lazy initialization, so the first access opens the
                ' settings store and loads all profile settings.
                Initialize(False)
                ProfileType = mnProfileType
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property SymbolType() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Initialize(False)
                SymbolType = msSymbolType
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Reads the field without calling Initialize, so the value reflects the stored type only after
    ''' some other member has initialized the profile; before that it holds the enum default.
    ''' </summary>
    Public ReadOnly Property SymbolTypeEnum As enuSymbolType
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                SymbolTypeEnum = mnSymbolType
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property ProfileDB() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ProfileDB = msProfileDatabase
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Property GlobalScope() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Initialize(False)
                GlobalScope = mbGlobalScope
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal bScope As Boolean)
            ' Initialize(True) recreates the settings store if Dispose released it, so the write
            ' below always has a target.
            Initialize(True)
            moIni.SaveData(PROFILE_SECT_DESC, PROFILE_GLOBAL, bScope)
            mbGlobalScope = bScope
        End Set
    End Property

    Public Function ConfigurationDatabase() As String
        Dim sNativeInfo As String = String.Empty
        Try
            Initialize(False)

            ' A global-scope profile reads its column configuration from the shared configuration
            ' database, while a local one keeps it in its own profile database.
            If mbGlobalScope Then
                ConfigurationDatabase = goGlobals.ConfigDatabasePath
            Else
                ConfigurationDatabase = msProfileDatabase
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public ReadOnly Property SignalsRunDate() As Date
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' The active profile reads the task-list date through goProfileIni; any other
                ' profile reads it from its own store, which Initialize(True) creates if needed.
                If goProfile Is Me Then
                    SignalsRunDate = goProfileIni.LoadData(INI_SECT_TASK_LIST, "Signal Date Long", DEF_DATE)
                Else
                    Initialize(True)
                    SignalsRunDate = moIni.LoadData(INI_SECT_TASK_LIST, "Signal Date Long", DEF_DATE)
                End If
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Empties the grey-column list; this is the only way entries are removed.
    ''' </summary>
    Public Sub GreyReset()
        Dim sNativeInfo As String = String.Empty
        Try
            msProfileList = ""
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' A column counts as grey when its name, with any period prefix removed, appears between pipes
    ''' in msProfileList.
    ''' </summary>
    Public Property GreyColumn(ByVal sProfile As String) As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Dim sColPrefix As String
            Dim nPC As Short
            Dim nPer As enuPeriodicity
            Try
                ' DeductPrefix splits a field name into period, compression and bare name; when it
                ' succeeds, the bare name is what gets looked up, so every period variant of one
                ' column shares a single grey entry.
                If CPeriod.DeductPrefix(sProfile, nPer, nPC, sColPrefix) Then
                    sProfile = sColPrefix
                End If
                ' Matching on "|name|" means that "ab" does not match an entry "|abc|".
                GreyColumn = (InStr(msProfileList, "|" & sProfile & "|") > 0)
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal bFlag As Boolean)
            ' Setting False leaves the list unchanged. Setting True for a name that is already
            ' listed appends it again, which does not affect lookups.
            If bFlag Then
                msProfileList = msProfileList & "|" & sProfile & "|"
            End If
        End Set
    End Property

    Public Property ChangedData() As Date
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ChangedData = mdChangedData
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal dNewDate As Date)
            mdChangedData = dNewDate
        End Set
    End Property

    Public Property ChangedSignals() As Date
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ChangedSignals = mdChangedSignals
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal dNewDate As Date)
            mdChangedSignals = dNewDate
        End Set
    End Property

    Public Property ChangedBackTest() As Date
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' A stored date later than the machine clock is pulled back to goGlobals.OT_Now on
                ' every read, so callers never see a backtest change stamp in the future.
                If mdChangedBackTest > Now Then mdChangedBackTest = goGlobals.OT_Now
                ChangedBackTest = mdChangedBackTest
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal dNewDate As Date)
            mdChangedBackTest = dNewDate
        End Set
    End Property

    Public ReadOnly Property ProfileMode() As enuProfileMode
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Initialize(False)
                ProfileMode = mnProfileMode
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property IsEODProfile() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Initialize(False)
                ' Compares the loaded mode after forcing initialization; IsRTProfile and
                ' IsTestProfile work the same way for their modes.
                IsEODProfile = mnProfileMode = enuProfileMode.PROFMODE_EOD
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property IsRTProfile() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Initialize(False)
                IsRTProfile = mnProfileMode = enuProfileMode.PROFMODE_RT
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property IsOmniScanProfile() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Initialize(False)
                IsOmniScanProfile = mnProfileMode = enuProfileMode.PROFMODE_EOD
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property IsTestProfile() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Initialize(False)
                IsTestProfile = mnProfileMode = enuProfileMode.PROFMODE_TEST
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property IsUsingRTLoadSave() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Initialize(False)
                ' RT and TEST profiles share the real-time load and save path, while EOD profiles
                ' do not.
                IsUsingRTLoadSave = mnProfileMode = enuProfileMode.PROFMODE_RT Or mnProfileMode = enuProfileMode.PROFMODE_TEST
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Property Description() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Initialize(False)
                Description = msDescription
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal sDescription As String)
            Initialize(True)
            msDescription = sDescription
            moIni.SaveData(PROFILE_SECT_DESC, PROFILE_ITEM_DESC, sDescription)
        End Set
    End Property

    Public ReadOnly Property MinPeriodicity() As enuPeriodicity
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                MinPeriodicity = mnMinPeriodicity
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property MinCompression() As Short
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                MinCompression = mnMinCompression
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Reads mtSettings without calling Initialize; the value is loaded only once Initialize has
    ''' run LoadTestSettings.
    ''' </summary>
    Public ReadOnly Property BTLength() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                BTLength = mtSettings.nLenBT
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Gives the longest calendar span of one update period in days, or the compression for
    ''' intraday updates. For example, weeklys gives 7 and IntradayStandard with compression 15
    ''' gives 15.
    ''' </summary>
    Public ReadOnly Property BTMaxPeriodLength() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Select Case mnUpdatePeriodicity
                    Case enuPeriodicity.Dailys
                        BTMaxPeriodLength = 1
                    Case enuPeriodicity.weeklys
                        BTMaxPeriodLength = 7
                    Case enuPeriodicity.monthlys
                        BTMaxPeriodLength = 31
                    Case enuPeriodicity.quarterlys
                        BTMaxPeriodLength = 92
                    Case enuPeriodicity.yearlys
                        BTMaxPeriodLength = 366
                    Case enuPeriodicity.IntradayCustom
                        BTMaxPeriodLength = mnUpdateCompression
                    Case enuPeriodicity.IntradayStandard
                        BTMaxPeriodLength = mnUpdateCompression
                    Case Else
                        ' Any other periodicity raises an error, which goes to the catch below;
                        ' when that catch handles it, the property returns 0.
                        Err.Raise(vbObjectError, , "Invalid backtest update periodicity " & mnUpdatePeriodicity)
                End Select
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property FTLength() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                FTLength = mtSettings.nLenFT
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property FloatingBTPeriod() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                FloatingBTPeriod = mtSettings.bFloatingBacktest
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Property AnalyzeGroupComponents() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' Without GroupTrader the value is always False. With it, a missing key defaults
                ' to GroupTrader itself, which is True in this branch.
                If Not goGlobals.GroupTrader Then
                    AnalyzeGroupComponents = False
                Else
                    AnalyzeGroupComponents = goProfileIni.LoadData(INI_SECT_TASK_LIST, "AnalyzeGroups", goGlobals.GroupTrader)
                End If
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal bValue As Boolean)
            goProfileIni.SaveData(INI_SECT_TASK_LIST, "AnalyzeGroups", bValue)
        End Set
    End Property

    Public Property RunPortfolioSimulation() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' Uses moIni directly, so it depends on the settings store already being open;
                ' LoadAnalysisSettings reads it while Initialize is still running. A missing key
                ' defaults to True.
                RunPortfolioSimulation = moIni.LoadData(INI_SECT_TASK_LIST, "RunPortfolioSimulation", True)
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal bValue As Boolean)
            moIni.SaveData(INI_SECT_TASK_LIST, "RunPortfolioSimulation", bValue)
        End Set
    End Property

    Public ReadOnly Property PlotGroupChart() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' These read-only group settings use the same section, keys and defaults as
                ' LoadGroupTraderSettings, so both routes report the same values.
                PlotGroupChart = moIni.LoadData(PROFILE_SECT_GROUPTRADER, PROFILE_ITEM_PLOTGROUPCHART, True)
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property FastGroupCharts() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                FastGroupCharts = moIni.LoadData(PROFILE_SECT_GROUPTRADER, PROFILE_ITEM_FASTPLOT, True)
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property RunStrategiesOnGroups() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                RunStrategiesOnGroups = moIni.LoadData(PROFILE_SECT_GROUPTRADER, PROFILE_ITEM_RUNSTRATEGIESONGROUPS, False)
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Property ChartBookPage() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' Returns "Main" when no page has been stored.
                ChartBookPage = moIni.LoadData(PROFILE_SECT_GLOBAL, PROFILE_ITEM_CHARTBOOKPAGE, "Main")
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal sPage As String)
            moIni.SaveData(PROFILE_SECT_GLOBAL, PROFILE_ITEM_CHARTBOOKPAGE, sPage)
        End Set
    End Property

    Public Property FixedMarketDate() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                FixedMarketDate = mtSettings.bFixedMarketDate
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal bFixedMarketDate As Boolean)
            ' Persists the flag and updates mtSettings, so MarketDate switches between the stored
            ' date and the clock at once, without reloading.
            moIni.SaveData("Time Periods", "FixedMarketDate", bFixedMarketDate)
            mtSettings.bFixedMarketDate = bFixedMarketDate
        End Set
    End Property

    Public Property MarketDate() As Date
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' A fixed market date returns the stored date; otherwise each read returns the
                ' current machine time.
                If mtSettings.bFixedMarketDate Then
                    MarketDate = mtSettings.dMarketDate
                Else
                    MarketDate = Now
                End If
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal dMarketDate As Date)
            ' The date is stored even while the fixed flag is off. LoadTestSettings only loads it
            ' back when FixedMarketDate is True and uses DEF_DATE otherwise.
            moIni.SaveData("Time Periods", "MarketDate", dMarketDate)
            mtSettings.dMarketDate = dMarketDate
        End Set
    End Property

    Public Property AnalyzeFormingBars() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                AnalyzeFormingBars = mbAnalyzeFormingBars
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal bAnalyze As Boolean)
            ' Writes to the settings store first and then updates the field; the other analysis
            ' setters below follow the same order.
            moIni.SaveData("Analysis", "AnalyzeFormingBars", bAnalyze)
            mbAnalyzeFormingBars = bAnalyze
        End Set
    End Property

    Public Property AnalyzePriorBarCompletion() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                AnalyzePriorBarCompletion = mbAnalyzePriorBarCompletion
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal bAnalyze As Boolean)
            moIni.SaveData("Analysis", "AnalyzePriorBarCompletion", bAnalyze)
            mbAnalyzePriorBarCompletion = bAnalyze
        End Set
    End Property

    Public Property SecondsPriorBarCompletion() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                SecondsPriorBarCompletion = mnSecondsPriorBarCompletion
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal nSeconds As Integer)
            moIni.SaveData("Analysis", "SecondsPriorBarCompletion", nSeconds)
            mnSecondsPriorBarCompletion = nSeconds
        End Set
    End Property

    Public Property EnableDataForReports() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                EnableDataForReports = mbEnableDataForReports
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal bEnable As Boolean)
            moIni.SaveData("Analysis", "EnableDataForReports", bEnable)
            mbEnableDataForReports = bEnable
        End Set
    End Property

    ''' <summary>
    ''' Loads the profile settings once. bSetIni asks for the settings store to exist even when the
    ''' profile is already initialized, which callers that write to moIni need.
    ''' </summary>
    Private Sub Initialize(ByVal bSetIni As Boolean)
        Dim sPeriodicity As String

        Try

            ' A new store is created only when none exists and either the caller needs one or
            ' initialization has not happened yet.
            If moIni Is Nothing AndAlso (bSetIni Or Not mbInitialized) Then
                moIni = New CIni(msProfileDatabase, "Ini")
            End If

            ' After the first successful run, later calls do nothing beyond the store check above.
            If mbInitialized Then Exit Sub
            ' A missing type key is read as "Stocks".
            msSymbolType = moIni.LoadData(PROFILE_SECT_DESC, PROFILE_ITEM_TYPE, "Stocks")
            Select Case msSymbolType
                Case "Stocks"
                    mnProfileType = enuProfileType.PROFTYPE_STOCK
                    mnSymbolType = enuSymbolType.ST_Stock
                Case "Futures"
                    mnProfileType = enuProfileType.PROFTYPE_FUTURE
                    mnSymbolType = enuSymbolType.ST_Future
                Case "Funds"
                    mnProfileType = enuProfileType.PROFTYPE_FUND
                    mnSymbolType = enuSymbolType.ST_Fund
                ' An unknown type shows a message and blanks the name, path and type text. The
                ' method returns without setting mbInitialized, so every later call reads the
                ' store again and shows the message again.
                Case Else
                    MsgBox("Invalid profile type", MsgBoxStyle.Critical, "Open Profile")
                    msSymbolType = ""
                    msProfileName = ""
                    msProfileDatabase = ""
                    mnProfileType = enuProfileType.PROFTYPE_STOCK
                    mnSymbolType = enuSymbolType.ST_Stock
                    Exit Sub
            End Select

            sPeriodicity = moIni.LoadData(PROFILE_SECT_DESC, PROFILE_ITEM_MODE, "EOD")
            ' The mode is compared in upper case, so "rt" and "Rt" both select real-time mode;
            ' anything unrecognized selects EOD.
            Select Case UCase(sPeriodicity)
                Case "RT"
                    mnProfileMode = enuProfileMode.PROFMODE_RT
                Case "EOD"
                    mnProfileMode = enuProfileMode.PROFMODE_EOD
                Case "TEST"
                    mnProfileMode = enuProfileMode.PROFMODE_TEST
                Case Else
                    mnProfileMode = enuProfileMode.PROFMODE_EOD
            End Select

            mbGlobalScope = moIni.LoadData(PROFILE_SECT_DESC, PROFILE_GLOBAL, False)

            msDescription = moIni.LoadData(PROFILE_SECT_DESC, PROFILE_ITEM_DESC, "")

            mbMechanical = moIni.LoadData(PROFILE_SECT_GLOBAL, "Mechanical", True)

            ' LoadAnalysisSettings has to run after the mode is known, because the default for
            ' EnableDataForReports depends on mnProfileMode.
            LoadTestSettings()

            LoadAnalysisSettings()

            mbInitialized = True

        Catch ex As Exception
            ' On any failure the identity fields are blanked and the error is rethrown wrapped in
            ' a CException, so callers see a single "Profile Initialization Error".
            msSymbolType = "" : msProfileName = "" : msProfileDatabase = "" : mnProfileType = enuProfileType.PROFTYPE_STOCK
            Throw New CException("Profile Initialization Error", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Recursively builds a short name that no loaded profile uses. Example: "alpha" gives "ALP";
    ''' if that is taken it tries "al2", giving "AL2", then "al3", giving "AL3", and so on. A name
    ''' shorter than three characters, such as "ab", gives "AB", then "AB2".
    ''' </summary>
    Private Function UniqueProfileShortName(ByVal sName As String, ByVal sChar As String) As String
        ' The suffix digit rises by one at each recursion. Once its character code reaches 57, the
        ' digit "9", the name is returned as it stands and no further uniqueness check is made.
        If Asc(sChar) >= 57 Then
            UniqueProfileShortName = sName
            Exit Function
        End If

        ' Quotes and square brackets are removed before the name is cut, so the short name never
        ' contains them.
        sName = sName.Replace("'", "")
        sName = sName.Replace("[", "")
        sName = sName.Replace("]", "")

        ' An empty name, including one made empty by the removals above, becomes "p" and so yields
        ' "P".
        If Len(sName) = 0 Then sName = "p"

        Dim sShortName As String
        If Len(sName) <= 3 Then
            sShortName = UCase(sName)
        Else
            sShortName = UCase(Left(sName, 3))
        End If

        Dim vProfile As CProfile
        ' The comparison against existing short names is a plain string equality. After the first
        ' collision the method recurses once, and that call checks the whole collection again.
        For Each vProfile In goGlobals.gcolProfiles.Values
            If sShortName = vProfile.Shortname Then
                Dim sNewChar As String
                sNewChar = CStr(Chr(Asc(sChar) + 1))
                ' A name shorter than three characters gets the digit appended; a longer one keeps
                ' its first two characters plus the digit, so the result is always at most three
                ' characters long.
                If Len(sName) < 3 Then
                    sShortName = UniqueProfileShortName(sName & sNewChar, sNewChar)
                Else
                    sShortName = UniqueProfileShortName(Left(sName, 2) & sNewChar, sNewChar)
                End If
                Exit For
            End If
        Next

        UniqueProfileShortName = sShortName
    End Function

    ''' <summary>
    ''' Rebuilds goVote's period list from the PeriodSettings table, or creates and saves a default
    ''' daily and weekly pair when the table is empty. It then recomputes the minimum period and
    ''' checks that enough bars are loaded.
    ''' </summary>
    Public Sub LoadPeriods()
        Dim sNativeInfo As String = String.Empty
        Dim i As Integer
        Dim oP As CPeriod
        Dim nMaxBars As Integer
        Dim sSQL As String
        Dim rs As Recordset

        Try
            ' The voting periods are cleared and the daily limit is reset first, so a reload
            ' neither duplicates periods nor keeps an old limit.
            goVote.ClearPeriods()
            goGlobals.LimitBarsDaily = LIMITBARSDAILYDEFAULT

            ' Rows are sorted by periodicity, and within one periodicity by span (Bars times
            ' Compression) from largest to smallest; this order decides which daily row last sets
            ' LimitBarsDaily below.
            sSQL = "SELECT * FROM PeriodSettings " & "ORDER BY Periodicity ASC, Bars*Compression DESC"

            rs = goGlobals.gdbProfile.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)
            If Not rs.EOF Then
                While Not rs.EOF
                    oP = New CPeriod

                    With oP
                        .Periodicity = rs.Fields("Periodicity").Value
                        .Compression = rs.Fields("Compression").Value
                        ' Only a Use value of exactly 1 marks a period for analysis;
                        ' ValidateNumberOfBarsLoaded, however, selects rows where Use is any
                        ' nonzero value.
                        .Analyze = (CInt(rs.Fields("Use").Value) = 1)
                        .MinRecs = rs.Fields("Bars").Value
                        ' A null LastBars is read as 60 bars.
                        .LastBars = IIf(IsDBNull(rs.Fields("lastbars").Value), 60, rs.Fields("LastBars").Value)

                        ' A bar count of zero or less falls back to 50.
                        If .MinRecs <= 0 Then
                            .MinRecs = 50
                        End If

                        ' The bar count is capped at 100 below the largest bar buffer the
                        ' trade-period manager allows for this period. For example, a maximum of
                        ' 5000 limits a requested 6000 bars to 4900.
                        nMaxBars = goTradePeriodMgr.MaxTBOSize(.Periodicity, .Compression) - 100

                        If .MinRecs > nMaxBars Then
                            .MinRecs = nMaxBars
                        End If

                        ' In EOD mode each daily row overwrites LimitBarsDaily; because of the
                        ' DESC ordering, the last daily row read, the one with the smallest span,
                        ' decides the final value.
                        If ProfileMode = enuProfileMode.PROFMODE_EOD AndAlso .Periodicity = enuPeriodicity.Dailys Then
                            goGlobals.LimitBarsDaily = .MinRecs
                        End If
                    End With
                    goVote.AddPeriod(oP)
                    rs.MoveNext()
                End While
                rs.Close()
                rs = Nothing

                ' The minimum period must be set before the validation below, which uses it in EOD
                ' mode.
                DetermineMinimumPC(mnMinPeriodicity, mnMinCompression)

                ValidateNumberOfBarsLoaded()

                ' The lab and game profiles keep their change stamps; every other profile marks
                ' data and signals as changed now.
                If Not UCase(msProfileName) = UCase(LABPROFNAME) And Not UCase(msProfileName) = UCase(GAME_PROFILE_NAME) Then
                    ChangedData = Now
                    ' The backtest stamp comes from the active profile's task list; the
                    ' ChangedBackTest getter pulls a future date back to the current time.
                    ChangedBackTest = goProfileIni.LoadData(INI_SECT_TASK_LIST, INI_ITEM_DATE_TEST_PERIOD, DEF_DATE)
                    ChangedSignals = Now
                End If
            Else
                ' With an empty table, two analyzed defaults are created: DAILY with
                ' LIMITBARSDAILYDEFAULT bars and WEEKLY with 100 bars, both with compression 1.
                For i = 1 To 2
                    oP = New CPeriod
                    If i = 1 Then
                        oP.Description = "DAILY"
                        oP.Periodicity = enuPeriodicity.Dailys
                        oP.MinRecs = LIMITBARSDAILYDEFAULT
                        goGlobals.LimitBarsDaily = LIMITBARSDAILYDEFAULT
                    Else
                        oP.Description = "WEEKLY"
                        oP.Periodicity = enuPeriodicity.weeklys
                        oP.MinRecs = 100
                    End If
                    oP.Compression = 1
                    oP.Analyze = True

                    goVote.AddPeriod(oP)
                Next i

                rs.Close()
                rs = Nothing

                DetermineMinimumPC(mnMinPeriodicity, mnMinCompression)

                ' Saving the defaults means the next LoadPeriods finds rows and takes the first
                ' branch.
                SavePeriods()
                ValidateNumberOfBarsLoaded()

                ChangedData = Now
                ' A freshly created period list marks data, backtest and signals as changed.
                ChangedBackTest = Now
                ChangedSignals = Now
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces every PeriodSettings row with the current goVote periods; the voting and
    ''' good-system columns are written as 0. It has no catch of its own, so errors reach the
    ''' caller's handler.
    ''' </summary>
    Private Sub SavePeriods()

        goGlobals.gdbProfile.Execute("DELETE * FROM PeriodSettings")

        Dim rs As Recordset
        Dim oP As CPeriod

        rs = goGlobals.gdbProfile.OpenRecordset(PERIODSETTINGS_TABLE, RecordsetTypeEnum.dbOpenDynaset)
        Dim i As Integer
        For i = 0 To goVote.NumPeriods - 1
            oP = goVote.Period(i)
            With rs
                .AddNew()
                .Fields("Periodicity").Value = oP.Periodicity
                .Fields("Compression").Value = oP.Compression
                .Fields("AdvisorThresholdPct").Value = 0
                .Fields("votingTolerance").Value = 0
                .Fields("enableGoodSys").Value = 0
                .Fields("maxGoodSys").Value = 0
                .Fields("MinSigForGoodSys").Value = 0
                ' Analyze is stored as 1 or 0, which matches the "Use = 1" test in LoadPeriods.
                .Fields("Use").Value = CInt(IIf(oP.Analyze, 1, 0))
                .Fields("Bars").Value = oP.MinRecs
                .Fields("LastBars").Value = oP.LastBars
                .Fields("Description").Value = oP.Description
                .Update(UpdateTypeEnum.dbUpdateRegular, False)
            End With
        Next
        rs.Close()
    End Sub

    ''' <summary>
    ''' Returns, through its ByRef arguments, the lowest analyzed periodicity and the smallest
    ''' compression within it. Example: analyzed periods (P,5) and (P,1), with P the lowest
    ''' periodicity, give (P,1); periods that are not analyzed are ignored.
    ''' </summary>
    Public Sub DetermineMinimumPC(ByRef nMinPeriodicity As enuPeriodicity, ByRef nMinCompression As Short)
        Dim sNativeInfo As String = String.Empty
        Dim oP As CPeriod
        Dim i As Integer

        Try
            ' Sentinels that any real analyzed period replaces; they are returned unchanged when
            ' no period is analyzed.
            nMinPeriodicity = 99
            nMinCompression = 999
            For i = 0 To goVote.NumPeriods - 1
                oP = goVote.Period(i)
                If oP.Analyze AndAlso (oP.Periodicity < nMinPeriodicity Or (oP.Periodicity = nMinPeriodicity And oP.Compression <= nMinCompression)) Then
                    nMinPeriodicity = oP.Periodicity
                    nMinCompression = oP.Compression
                End If
            Next

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes a profile file and its results file by name. The active profile is refused, with the
    ''' name compared case-insensitively.
    ''' </summary>
    Public Shared Sub DeleteProfile(ByVal sProfileName As String)
        Dim sNativeInfo As String = String.Empty
        Try

            If Not goProfile Is Nothing Then
                If goProfile.Name.ToLower = sProfileName.ToLower Then
                    'Something went wrong and we should not be deleting our own profile.
                    Exit Sub
                End If
            End If

            ' The profile is removed from gcolProfiles only when its profile file existed; the
            ' results file is deleted on its own check.
            If System.IO.File.Exists(AppPath() & "\Profiles\" & sProfileName & PROFILE_EXT) Then
                'Delete the file
                System.IO.File.Delete(AppPath() & "\Profiles\" & sProfileName & PROFILE_EXT)
                goGlobals.gcolProfiles.Remove(sProfileName)
            End If
            If System.IO.File.Exists(AppPath() & "\Results\" & sProfileName & RESULTS_EXT) Then
                'Delete the file
                System.IO.File.Delete(AppPath() & "\Results\" & sProfileName & RESULTS_EXT)
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Drops the FocusList_&lt;strategy&gt; tables of strategies that the active profile no longer
    ''' enables, keeping the all-strategies table.
    ''' </summary>
    Public Sub DeleteFocusListTables()
        Dim sNativeInfo As String = String.Empty
        Try

            ' The table names are copied first, because deleting from TableDefs while indexing
            ' into it would shift the later entries.
            Dim sCurrentTableDefs() As String
            ReDim sCurrentTableDefs(goGlobals.gdbProfile.TableDefs.Count - 1)
            Dim i As Integer
            For i = 0 To goGlobals.gdbProfile.TableDefs.Count - 1
                sCurrentTableDefs(i) = goGlobals.gdbProfile.TableDefs(i).Name
            Next i
            For i = 0 To UBound(sCurrentTableDefs)
                ' The "FocusList_" prefix is matched case-insensitively, and the rest of the name
                ' is taken as the strategy name.
                If StrComp(Left(sCurrentTableDefs(i), Len("FocusList_")), "FocusList_", CompareMethod.Text) = 0 Then
                    Dim sStrategyName As String = Mid(sCurrentTableDefs(i), Len("FocusList_") + 1)
                    If StrComp(sStrategyName, ALLSTRATEGIES, CompareMethod.Text) <> 0 Then
                        ' A strategy missing from the "Strategies" section counts as disabled, so
                        ' its table is deleted.
                        If goProfileIni.LoadData("Strategies", sStrategyName, False) = False Then
                            goGlobals.gdbProfile.TableDefs.Delete(sCurrentTableDefs(i))
                        End If
                    End If
                End If
            Next i

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Returns a cached or newly created parameterized UPDATE on FocusList that writes one value
    ''' per child signal for the given period. The SQL has the form "PARAMETERS [parX] LONG, ...;
    ''' UPDATE [FocusList] SET [&lt;prefix&gt;X]=[parX], ... WHERE Symbol = [parSymbol] ...".
    ''' </summary>
    <CLSCompliant(False)>
    Public Function Get_MasterStrategyQuery(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oSignals As INSVotingSignals) As QueryDef
        Dim sNativeInfo As String = String.Empty
        Try

            Dim oQueryDef As QueryDef
            Dim sPrefix As String
            Dim i As Integer
            Dim oQD As QueryDef
            Dim sParamStr As String
            Dim sParam As String
            Dim sParameters As String
            Dim sSetStr As String
            Dim sSQL As String
            Dim sQueryName As String

            sPrefix = CPeriod.FieldPrefix(nPeriodicity, nCompression)

            ' The LAB infix keeps the lab-mode query separate from the normal one for the same
            ' period.
            sQueryName = sPrefix & IIf(goGlobals.LabModeBegin, "LAB", "") & "MasterStrategySignals"

            ' An existing query with this name is reused as it is, so a change to the child
            ' signals does not reach an already stored query.
            For i = 0 To goGlobals.gdbProfile.QueryDefs.Count - 1
                If goGlobals.gdbProfile.QueryDefs(i).Name = sQueryName Then
                    oQueryDef = goGlobals.gdbProfile.QueryDefs(sQueryName)
                    Return oQueryDef
                End If
            Next i

            sParamStr = "[par"
            sParameters = "PARAMETERS "

            ' Every child signal gets a parameter declaration, but only the columns that exist in
            ' FocusList get an assignment, so callers can set any child's parameter without
            ' errors.
            For i = 0 To oSignals.NumChildSignals - 1
                sParam = sParamStr & oSignals.ChildSignals(i).UniqueId & "]"
                sParameters = sParameters & sParam & " LONG, "

                If DAOFieldExists(goGlobals.gdbProfile.TableDefs("FocusList"), sPrefix & oSignals.ChildSignals(i).UniqueId) Then
                    sSetStr = sSetStr & "[" & sPrefix & oSignals.ChildSignals(i).UniqueId & "]=" & sParam & ", "
                End If
            Next

            ' Removes the final ", " from the parameter list before the ";" separator.
            If Right(sParameters, 2) = ", " Then
                sParameters = Left(sParameters, Len(sParameters) - 2)
            End If

            sSQL = sParameters & "; " & "UPDATE [FocusList] SET " & sSetStr

            ' The SQL ends with ", " only when at least one assignment was added. Otherwise
            ' nothing is created and Nothing is returned, so the next call tries to build the
            ' query again.
            If Right(sSQL, 2) = ", " Then
                sSQL = Left(sSQL, Len(sSQL) - 2)

                sSQL = sSQL & " " & "WHERE Symbol = [parSymbol] AND Country=[parCountry] AND ExchangeName=[parExchange] and Type=[parSymbolType]"

                oQD = goGlobals.gdbProfile.CreateQueryDef(sQueryName, sSQL)
                oQueryDef = oQD
            Else
                oQueryDef = Nothing
            End If

            Return oQueryDef

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns a cached or newly created parameterized UPDATE that writes the per-period statistics
    ''' fields, for one strategy's FocusList_&lt;name&gt; table or, when the strategy is empty, for
    ''' the plain FocusList table.
    ''' </summary>
    <CLSCompliant(False)>
    Public Function Get_SignalStatQuery(ByVal sStrategy As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As QueryDef
        Dim sNativeInfo As String = String.Empty
        Try

            Dim oQD As QueryDef
            Dim bAllStrategies As Boolean

            ' A named strategy becomes the suffix "_name", which targets table FocusList_name. An
            ' empty name targets FocusList and also includes the signal-percentage expression.
            If Len(sStrategy) > 0 Then
                sStrategy = "_" & sStrategy
            Else
                bAllStrategies = True
            End If

            Dim i As Integer
            Dim oQueryDef As QueryDef
            Dim sQueryName As String
            sQueryName = CPeriod.FieldPrefix(nPeriodicity, nCompression) & IIf(goGlobals.LabModeBegin, "LAB", "") & "SignalStats" & sStrategy

            ' Refreshing the collection ensures that queries created since the last read are seen,
            ' so the same name is not created twice.
            goGlobals.gdbProfile.QueryDefs.Refresh()
            For i = 0 To goGlobals.gdbProfile.QueryDefs.Count - 1
                If goGlobals.gdbProfile.QueryDefs(i).Name = sQueryName Then
                    oQueryDef = goGlobals.gdbProfile.QueryDefs(sQueryName)
                    Return oQueryDef
                End If
            Next i

            Dim sSQL As String
            sSQL = "UPDATE [FocusList" & sStrategy & "] SET "

            ' The SET list uses bare suffix names as parameters, for example FocusList.<prefix>Sig
            ' = [parSig].
            sSQL = sSQL & GetUpdateStatsSQL(nPeriodicity, nCompression, "", False, True, bAllStrategies)

            ' Prepends the "PARAMETERS ...;" clause whose names match the [par...] references
            ' above.
            sSQL = CreateDefaultParameters(nPeriodicity, nCompression) & sSQL

            ' Both ways the SQL refers to the table are redirected to the strategy table:
            ' "[FocusList]." comes from the signal-percentage target and "FocusList." from the SET
            ' targets and the signal columns. The bracketed form is replaced first.
            sSQL = Replace(sSQL, "[FocusList].", "[FocusList" & sStrategy & "].", 1, -1, CompareMethod.Text)
            sSQL = Replace(sSQL, "FocusList.", "[FocusList" & sStrategy & "].", 1, -1, CompareMethod.Text)

            ' A trailing ", " shows that at least one field was assigned; with none, no query is
            ' created and the function returns Nothing.
            If Right(sSQL, 2) = ", " Then
                sSQL = Left(sSQL, Len(sSQL) - 2)

                sSQL = sSQL & " " & "WHERE Symbol = [parSymbol] AND Country=[parCountry] AND ExchangeName=[parExchange] and Type=[parSymbolType]"

                oQD = goGlobals.gdbProfile.CreateQueryDef(sQueryName, sSQL)
                oQueryDef = oQD
                Return oQueryDef
            Else
                oQueryDef = Nothing  'don't do anything
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Builds the comma-terminated SET list that copies statistics into FocusList fields for one
    ''' period. sPrefixTable qualifies the source, bQueryParameter adds "par" to the source names,
    ''' bPCFields uses full field names instead of suffixes, and bSignalPercent adds the
    ''' master-signal agreement expression.
    ''' </summary>
    Public Function GetUpdateStatsSQL(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sPrefixTable As String, ByVal bPCFields As Boolean, ByVal bQueryParameter As Boolean, ByVal bSignalPercent As Boolean) As String
        Dim sNativeInfo As String = String.Empty
        Dim oDb As Database
        Dim nFocusListPeriodicity As enuPeriodicity
        Dim nFocusListCompression As Short
        Dim i As Integer
        Dim rs As Recordset
        Dim sSuffix As String, sFld As String, sListOfSystemFields As String, sSetStr As String
        Try
            ' Suffixes written between pipes so that InStr matches only whole names.
            sListOfSystemFields = "|SIG|ADV|BARS|SIGTYPE|ADVISORCUTOFF|STRATEGY|BTHR|BTAPR|BTPROFPCT|BTNL|BTNS|BTNT|BTPL|BTPS|BTPT|BTZS|BTTDAYS|FTHR|FTAPR|FTPROFPCT|FTNL|FTNS|FTNT|FTPL|FTPS|FTPT|FTZS|FTTDAYS|ATR|BPY|GSIG|GSIGCOUNT|"

            ' Pattern fields are included only for EOD profiles, matching the extra parameters
            ' that CreateDefaultParameters declares in that mode.
            If IsEODProfile Then
                sListOfSystemFields = sListOfSystemFields & "|PAT|PNAME|STR|PD|"
            End If
            For i = 0 To goGlobals.gdbProfile.TableDefs("FocusList").Fields.Count - 1
                sFld = goGlobals.gdbProfile.TableDefs("FocusList").Fields(i).Name

                ' For a field without a period prefix, the suffix comes back equal to the field
                ' name; the test below uses that to recognise unprefixed fields.
                CPeriod.DeductPrefix(sFld, nFocusListPeriodicity, nFocusListCompression, sSuffix)

                ' A field qualifies when its prefix matches the requested period and compression,
                ' or when it has no prefix at all.
                If (sSuffix <> sFld And nFocusListPeriodicity = nPeriodicity And nFocusListCompression = nCompression) Or (sSuffix = sFld) Then
                    If InStr(sListOfSystemFields, "|" & UCase(sSuffix) & "|") > 0 Then
                        ' Example with bQueryParameter True, bPCFields False and an empty table
                        ' prefix: "FocusList.<prefix>BTHR = [parBTHR], ".
                        sSetStr = sSetStr & "FocusList." & sFld & " = " & sPrefixTable & "[" & IIf(bQueryParameter, "par", "") & IIf(bPCFields, sFld, sSuffix) & "], "
                    End If

                    ' Only an unprefixed SigRunDate field matches, because the whole field name is
                    ' compared.
                    If UCase(sFld) = "SIGRUNDATE" Then
                        sSetStr = sSetStr & "FocusList.SigRunDate = " & sPrefixTable & "[" & IIf(bQueryParameter, "par", "") & "SigRunDate], "
                    End If

                    If bSignalPercent And UCase(sSuffix) = "SIGNALPERCENTAGE" Then
                        ' The signal columns of this symbol type (Class 'S' with a positive
                        ' <type>FL) are read from the configuration database chosen by the active
                        ' profile's scope.
                        oDb = goDBEngine().OpenDatabase(goProfile.ConfigurationDatabase(), True)
                        rs = oDb.OpenRecordset("SELECT * FROM columns WHERE " & SymbolType & "FL > 0 and Class = 'S' ", RecordsetTypeEnum.dbOpenDynaset)
                        sSetStr = sSetStr & GetMasterSignalCount_SQL(nPeriodicity, nCompression, sPrefixTable, rs, bQueryParameter) & ", "
                        rs.Close()
                        oDb.Close()
                    End If
                End If
            Next i
            GetUpdateStatsSQL = sSetStr

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Runs a direct update that fills each period's SignalPercentage column in FocusList from the
    ''' table's own signal columns. Periods without that column are skipped.
    ''' </summary>
    Private Sub SetMasterSignalCount(ByVal rsSignals As Recordset)

        Dim oP As CPeriod
        Dim sFld As String
        Dim sSQL As String
        Dim tdFL As TableDef
        Dim i As Integer

        tdFL = goGlobals.gdbProfile.TableDefs("focuslist")
        rsSignals.MoveFirst()

        For i = 0 To goVote.NumPeriods - 1
            oP = goVote.Period(i)
            sFld = oP.FieldPrefix & "SignalPercentage"

            If DAOFieldExists(tdFL, sFld) Then
                sSQL = "UPDATE FocusList SET "
                sSQL = sSQL & GetMasterSignalCount_SQL(oP.Periodicity, oP.Compression, "FocusList.", rsSignals, False)
                goGlobals.gdbProfile.Execute(sSQL)
            End If
        Next i

    End Sub

    ''' <summary>
    ''' Returns the assignment
    ''' "[FocusList].&lt;prefix&gt;SignalPercentage=Fix(100.0*(votes)/(1+N))", where N is the number
    ''' of signal rows. The master signal adds one vote when its code is in the first list, and each
    ''' child signal adds one when its code falls in the same group as the master's.
    ''' </summary>
    <CLSCompliant(False)>
    Public Function GetMasterSignalCount_SQL(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sPrefixTable As String, ByVal rsSignals As Recordset, ByVal bQueryParameter As Boolean) As String
        Dim sNativeInfo As String = String.Empty
        Try

            Dim oP As New CPeriod
            Dim sSig As String
            Dim sSQL As String

            oP.Periodicity = nPeriodicity
            oP.Compression = nCompression

            Dim sSigSignalText As String
            ' In parameter mode the master value is [parSIG]; otherwise it is the table's own
            ' <prefix>Sig column.
            sSigSignalText = IIf(bQueryParameter, "parSIG", sPrefixTable & "[" & oP.FieldPrefix & "Sig]")

            sSQL = "[FocusList]." & oP.FieldPrefix & "SignalPercentage=Fix(100.0*(IIf(" & sSigSignalText & " IN (-1, -2, -3, -4, -5, -6, -8, -9), 1, 0) + "

            If rsSignals.RecordCount > 0 Then
                rsSignals.MoveFirst()
                While Not rsSignals.EOF
                    sSig = oP.FieldPrefix & Trim(rsSignals.Fields("field").Value)

                    ' A child agrees when it and the master are both in the group {-1,-3,-5,-8},
                    ' or both in the group {-2,-4,-6,-9}.
                    sSQL = sSQL & "IIF(( (FocusList.[" & sSig & "] IN (-1, -3, -5, -8)) AND (" & sSigSignalText & _
                                    " IN (-1, -3, -5, -8)) ) OR  ( (FocusList.[" & sSig & "] IN (-2, -4, -6, -9)) AND (" & sSigSignalText & "" & _
                                    " IN (-2, -4, -6, -9)) ), 1, 0) + "

                    rsSignals.MoveNext()
                End While
            End If

            ' Removes the final "+ " and divides by 1 plus the number of child signals. Example:
            ' two children with one agreeing and the master in its list give Fix(100*(1+1)/3) =
            ' 66.
            sSQL = Left(sSQL, Len(sSQL) - 2) & ")/(1+" & rsSignals.RecordCount & "))"
            Return sSQL

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Builds the "PARAMETERS ...;" header with one typed parameter per statistics suffix, matching
    ''' the [par&lt;suffix&gt;] names that GetUpdateStatsSQL produces in parameter mode; the text
    ''' ends with "; ".
    ''' </summary>
    Private Function CreateDefaultParameters(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As String
        Dim sSQL As String
        Dim sParamStr As String

        sParamStr = "[par"

        sSQL = "PARAMETERS "
        sSQL = sSQL & sParamStr & "SIG] LONG, "
        sSQL = sSQL & sParamStr & "ADV] LONG, "
        sSQL = sSQL & sParamStr & "BARS] LONG, "
        sSQL = sSQL & sParamStr & "ATR] FLOAT, "
        sSQL = sSQL & sParamStr & "BPY] LONG, "
        sSQL = sSQL & sParamStr & "SIGTYPE] LONG, "
        sSQL = sSQL & sParamStr & "ADVISORCUTOFF] LONG, "
        sSQL = sSQL & sParamStr & "STRATEGY] TEXT, "
        sSQL = sSQL & sParamStr & "SIGRUNDATE] DATETIME, "

        sSQL = sSQL & sParamStr & "BTHR] LONG, "
        sSQL = sSQL & sParamStr & "BTAPR] LONG, "
        sSQL = sSQL & sParamStr & "BTPROFPCT] LONG, "
        sSQL = sSQL & sParamStr & "BTTDAYS] LONG, "
        sSQL = sSQL & sParamStr & "BTNL] LONG, "
        sSQL = sSQL & sParamStr & "BTNS] LONG, "
        sSQL = sSQL & sParamStr & "BTNT] LONG, "
        sSQL = sSQL & sParamStr & "BTPL] LONG, "
        sSQL = sSQL & sParamStr & "BTPS] LONG, "
        sSQL = sSQL & sParamStr & "BTPT] LONG, "
        sSQL = sSQL & sParamStr & "BTZS] LONG, "

        sSQL = sSQL & sParamStr & "FTHR] LONG, "
        sSQL = sSQL & sParamStr & "FTAPR] LONG, "
        sSQL = sSQL & sParamStr & "FTPROFPCT] LONG, "
        sSQL = sSQL & sParamStr & "FTTDAYS] LONG, "
        sSQL = sSQL & sParamStr & "FTNL] LONG, "
        sSQL = sSQL & sParamStr & "FTNS] LONG, "
        sSQL = sSQL & sParamStr & "FTNT] LONG, "
        sSQL = sSQL & sParamStr & "FTPL] LONG, "
        sSQL = sSQL & sParamStr & "FTPS] LONG, "
        sSQL = sSQL & sParamStr & "FTPT] LONG, "
        sSQL = sSQL & sParamStr & "FTZS] LONG, "

        ' The pattern parameters are declared only for EOD profiles, the same condition under
        ' which GetUpdateStatsSQL includes the pattern fields.
        If IsEODProfile Then
            sSQL = sSQL & sParamStr & "PAT] TEXT, "
            sSQL = sSQL & sParamStr & "PNAME] TEXT, "

            sSQL = sSQL & sParamStr & "PD] LONG, "
            sSQL = sSQL & sParamStr & "STR] LONG, "
        End If

        sSQL = sSQL & sParamStr & "GSIG] LONG, "
        sSQL = sSQL & sParamStr & "GSIGCOUNT] FLOAT; "

        Return sSQL

    End Function

    ''' <summary>
    ''' Disposes the current settings store and takes ownership of the one passed in; Dispose will
    ''' later release that one.
    ''' </summary>
    Public Sub SetProfileIni(ByVal oProfileIni As CIni)
        Dim sNativeInfo As String = String.Empty
        Try

            If moIni IsNot Nothing Then
                moIni.Dispose()
            End If
            moIni = oProfileIni

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Works out the backtest end date. When forward testing is on, it steps back over the
    ''' forward-test bars of the minimum period, and then it snaps the date to a trade date of the
    ''' update period.
    ''' </summary>
    Public Function CalculateBTEndDate(ByVal dMarketDate As Date, ByVal nUpdatePeriodicity As enuPeriodicity, ByVal nUpdateCompression As Short, ByVal nLenFT As Integer) As Date
        Dim sNativeInfo As String = String.Empty
        Try

            Dim dStartDateAdjusted As Date
            Dim oTPMinPC As INSTradePeriodPC

            ' Any nonzero nLenFT enables the step back; the number of bars stepped comes from
            ' mtSettings.nLenFT, not from the argument.
            If nLenFT Then
                oTPMinPC = goTradePeriodMgr(mnMinPeriodicity, mnMinCompression)
                ' A date that is not valid for the minimum period is used without stepping back.
                If oTPMinPC.IsValidDate(dMarketDate) Then
                    dStartDateAdjusted = oTPMinPC.DateBarsAfter(dMarketDate, -mtSettings.nLenFT)
                Else
                    dStartDateAdjusted = dMarketDate
                End If
            Else
                dStartDateAdjusted = dMarketDate
            End If

            Dim oTP As INSTradePeriodPC

            oTP = goTradePeriodMgr(nUpdatePeriodicity, nUpdateCompression)

            ' The result always lies on a trade date of the update periodicity and compression.
            dStartDateAdjusted = oTP.MakeTradeDate(dStartDateAdjusted)

            CalculateBTEndDate = dStartDateAdjusted

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the date one update bar after the given one; the update period's trade calendar
    ''' decides that step.
    ''' </summary>
    Public Function NextBTDate(ByVal dPrevBTDate As Date) As Date
        Dim sNativeInfo As String = String.Empty
        Dim dNext As Date
        Dim dEnd As Date
        Try

            Dim oTP As INSTradePeriodPC

            oTP = goTradePeriodMgr(mnUpdatePeriodicity, mnUpdateCompression)

            If Not oTP.IsValidDate(dPrevBTDate) Then
                oTP.GetDateBounds(dPrevBTDate, dEnd)
            End If

            dNext = oTP.DateBarsAfter(dPrevBTDate, 1)

            NextBTDate = dNext

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Any date up to 1/1/1970 is returned as 1/1/1970; later dates go through CalculateBTEndDate
    ''' with the stored update period and forward-test length.
    ''' </summary>
    Public Function MakeBTDate(ByVal dDate As Date) As Date
        Dim sNativeInfo As String = String.Empty
        Try

            If dDate <= #1/1/1970# Then
                MakeBTDate = #1/1/1970#
                Exit Function
            End If

            MakeBTDate = CalculateBTEndDate(dDate, mnUpdatePeriodicity, mnUpdateCompression, mtSettings.nLenFT)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Reads the test settings from the "Time Periods" and "Profit Calculation" sections into
    ''' mtSettings and the update fields; it needs moIni to exist.
    ''' </summary>
    Public Sub LoadTestSettings()
        Dim sNativeInfo As String = String.Empty
        Try

            ' Search pass, optimization state and analyzed-strategy choice are reset to fixed
            ' values and are not read from the store.
            mtSettings.nPass = enuNeuralNetworkPass.PASS_SEARCH
            mtSettings.bOptimized = False
            mtSettings.dLastOptimized = DEF_DATE
            mtSettings.nAnalyzedStrategies = enuAnalyzedStrategies.STRATSB_ACTIVEONLY

            mtSettings.bFixedMarketDate = moIni.LoadData("Time Periods", "FixedMarketDate", False)
            ' The stored market date is used only when it is fixed; otherwise DEF_DATE stands in,
            ' and the statistics date follows whichever value is chosen.
            If mtSettings.bFixedMarketDate Then
                mtSettings.dMarketDate = moIni.LoadData("Time Periods", "MarketDate", DEF_DATE)
            Else
                mtSettings.dMarketDate = DEF_DATE
            End If
            mtSettings.dStatsDate = mtSettings.dMarketDate

            mtSettings.nLenBT = moIni.LoadData("Time Periods", "LenBT", 250)

            ' Lab mode always disables forward testing, whatever is stored.
            If goGlobals.LabModeBegin Then
                mtSettings.nLenFT = 0
            Else
                mtSettings.nLenFT = moIni.LoadData("Time Periods", "LenFT", 0)
            End If
            mtSettings.bFloatingBacktest = moIni.LoadData("Time Periods", "FloatingBacktest", True)
            mtSettings.dBTFixedStartDate = moIni.LoadData("Time Periods", "FixedStartDate", DEF_DATE)
            mtSettings.dBTFixedEndDate = moIni.LoadData("Time Periods", "FixedEndDate", DEF_DATE)
            ' A start date later than the end date is swapped, so, for example, start 2/1 and end
            ' 1/1 become start 1/1 and end 2/1; the forward dates below get the same treatment.
            If mtSettings.dBTFixedStartDate > mtSettings.dBTFixedEndDate Then
                Dim dTemp As Date
                dTemp = mtSettings.dBTFixedStartDate
                mtSettings.dBTFixedStartDate = mtSettings.dBTFixedEndDate
                mtSettings.dBTFixedEndDate = dTemp
            End If
            mtSettings.bFloatingForwadTest = moIni.LoadData("Time Periods", "FloatingForwardTest", True)
            mtSettings.dFTFixedStartDate = moIni.LoadData("Time Periods", "ForwardStartDate", DEF_DATE)
            mtSettings.dFTFixedEndDate = moIni.LoadData("Time Periods", "ForwardEndDate", DEF_DATE)
            If mtSettings.dFTFixedStartDate > mtSettings.dFTFixedEndDate Then
                Dim dTemp As Date
                dTemp = mtSettings.dFTFixedStartDate
                mtSettings.dFTFixedStartDate = mtSettings.dFTFixedEndDate
                mtSettings.dFTFixedEndDate = dTemp
            End If

            mnUpdatePeriodicity = moIni.LoadData("Time Periods", "UpdatePeriodicity", 4)
            mnUpdateCompression = moIni.LoadData("Time Periods", "UpdateCompression", CShort(1))
            mtSettings.dBTEndDate = moIni.LoadData("Time Periods", "BTEndDate", DEF_DATE)

            ' Defaults: calculation method 0, slippage 0.02, entry and exit commission 0.01 each.
            mtSettings.tCommissions.nCalculationMethod = moIni.LoadData("Profit Calculation", "CalculationMethod", 0)

            mtSettings.tCommissions.fSlippage = moIni.LoadData("Profit Calculation", "Slippage", 0.02F)
            mtSettings.tCommissions.fEntryCommission = moIni.LoadData("Profit Calculation", "EntryCommission", 0.01F)
            mtSettings.tCommissions.fExitCommission = moIni.LoadData("Profit Calculation", "ExitCommission", 0.01F)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the "Analysis" flags; it must run after the mode is known, because the default for
    ''' EnableDataForReports depends on it.
    ''' </summary>
    Public Sub LoadAnalysisSettings()
        Dim sNativeInfo As String = String.Empty
        Try

            mbAnalyzeFormingBars = moIni.LoadData("Analysis", "AnalyzeFormingBars", False)

            mbAnalyzePriorBarCompletion = moIni.LoadData("Analysis", "AnalyzePriorBarCompletion", False)
            mnSecondsPriorBarCompletion = moIni.LoadData("Analysis", "SecondsPriorBarCompletion", MAX_PROFILE_LEN)
            ' With no stored value, reports data is on for TEST profiles, on for EOD profiles when
            ' RunPortfolioSimulation is true (which defaults to true), and off for RT profiles.
            mbEnableDataForReports = moIni.LoadData("Analysis", "EnableDataForReports", ((mnProfileMode = enuProfileMode.PROFMODE_TEST) Or (mnProfileMode = enuProfileMode.PROFMODE_EOD And RunPortfolioSimulation)))

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the group-trader settings into tSettings, using defaults "GCorr", top 10 charts,
    ''' loop-back 15, 0.4 percent, and group charts plotted quickly.
    ''' </summary>
    Public Sub LoadGroupTraderSettings(ByRef tSettings As TypeGroupTraderSettings)
        Dim sNativeInfo As String = String.Empty
        Try

            tSettings.sSortField = moIni.LoadData(PROFILE_SECT_GROUPTRADER, PROFILE_VOTING_ITEM_SORTFIELD, "GCorr")
            tSettings.nTopCharts = moIni.LoadData(PROFILE_SECT_GROUPTRADER, PROFILE_VOTING_ITEM_TOPCHARTS, 10)
            tSettings.nLoopBack = moIni.LoadData(PROFILE_SECT_GROUPTRADER, PROFILE_VOTING_ITEM_LOOPBACK, 15)
            tSettings.nVotingMethod = moIni.LoadData(PROFILE_SECT_GROUPTRADER, PROFILE_VOTING_ITEM_METHOD, enuGroupVotingMethod.METHOD_CORR_OVER_PERCENT)
            tSettings.fPercentage = moIni.LoadData(PROFILE_SECT_GROUPTRADER, PROFILE_VOTING_ITEM_PERCENT, 0.4F)
            tSettings.bAnalyzeAll = moIni.LoadData(PROFILE_SECT_GROUPTRADER, PROFILE_VOTING_ITEM_ANALYZEALL, False)
            tSettings.bPlotGroupChart = moIni.LoadData(PROFILE_SECT_GROUPTRADER, PROFILE_ITEM_PLOTGROUPCHART, True)
            tSettings.bFastPlotting = moIni.LoadData(PROFILE_SECT_GROUPTRADER, PROFILE_ITEM_FASTPLOT, True)
            tSettings.bRunStrategiesOnGroupSymbols = moIni.LoadData(PROFILE_SECT_GROUPTRADER, PROFILE_ITEM_RUNSTRATEGIESONGROUPS, False)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the same keys that LoadGroupTraderSettings reads, so a save followed by a load
    ''' returns the same values.
    ''' </summary>
    Public Sub SaveGroupTraderSettings(ByRef tSettings As TypeGroupTraderSettings)
        Dim sNativeInfo As String = String.Empty
        Try

            moIni.SaveData(PROFILE_SECT_GROUPTRADER, PROFILE_VOTING_ITEM_SORTFIELD, tSettings.sSortField)
            moIni.SaveData(PROFILE_SECT_GROUPTRADER, PROFILE_VOTING_ITEM_TOPCHARTS, tSettings.nTopCharts)
            moIni.SaveData(PROFILE_SECT_GROUPTRADER, PROFILE_VOTING_ITEM_LOOPBACK, tSettings.nLoopBack)
            moIni.SaveData(PROFILE_SECT_GROUPTRADER, PROFILE_VOTING_ITEM_METHOD, tSettings.nVotingMethod)
            moIni.SaveData(PROFILE_SECT_GROUPTRADER, PROFILE_VOTING_ITEM_PERCENT, tSettings.fPercentage)
            moIni.SaveData(PROFILE_SECT_GROUPTRADER, PROFILE_VOTING_ITEM_ANALYZEALL, tSettings.bAnalyzeAll)
            moIni.SaveData(PROFILE_SECT_GROUPTRADER, PROFILE_ITEM_PLOTGROUPCHART, tSettings.bPlotGroupChart)
            moIni.SaveData(PROFILE_SECT_GROUPTRADER, PROFILE_ITEM_FASTPLOT, tSettings.bFastPlotting)
            moIni.SaveData(PROFILE_SECT_GROUPTRADER, PROFILE_ITEM_RUNSTRATEGIESONGROUPS, tSettings.bRunStrategiesOnGroupSymbols)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Fills tSettings with the profile settings adjusted to the current time. It returns True only
    ''' when a floating backtest end date had to change and was saved.
    ''' </summary>
    Public Function GetAnalyzeSettings(ByVal nMinPeriodicity As enuPeriodicity, ByVal nMinCompression As Short, ByRef tSettings As TypeAnalyzeSettings) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try

            GetAnalyzeSettings = False

            ' A periodicity of -1 means: use the profile's own minimum period and compression.
            If nMinPeriodicity = -1 Then
                nMinPeriodicity = mnMinPeriodicity
                nMinCompression = mnMinCompression
            End If

            Dim dEndDateAdjusted As Date
            Dim oTPMinPC As INSTradePeriodPC
            oTPMinPC = goTradePeriodMgr(nMinPeriodicity, nMinCompression)
            Dim dNow As Date
            tSettings = mtSettings
            dNow = goGlobals.OT_Now
            ' The market date is always the current time snapped to the minimum period's trade
            ' date, replacing any fixed market date held in mtSettings; the statistics date
            ' follows it.
            tSettings.dMarketDate = oTPMinPC.MakeTradeDate(dNow)
            tSettings.dStatsDate = tSettings.dMarketDate
            ' Per-symbol backtest dates are cleared, leaving callers to fill them for each symbol.
            tSettings.dSymBTStartDate = Nothing
            tSettings.dSymBTEndDate = Nothing
            tSettings.bOptimizeAsNeeded = False

            ' A floating backtest moves its end date with the market date. A changed value is
            ' stored in both mtSettings and the settings store, and is reported by returning True.
            If mtSettings.bFloatingBacktest Then
                dEndDateAdjusted = CalculateBTEndDate(tSettings.dMarketDate, mnUpdatePeriodicity, mnUpdateCompression, mtSettings.nLenFT)
                If tSettings.dBTEndDate <> dEndDateAdjusted Then
                    tSettings.dBTEndDate = dEndDateAdjusted
                    mtSettings.dBTEndDate = dEndDateAdjusted
                    moIni.SaveData("Time Periods", "BTEndDate", dEndDateAdjusted)
                    GetAnalyzeSettings = True
                End If
                If tSettings.dBTEndDate <= #1/2/1970# Then
                    'LabMode start at 1/1/1970, so BTEndDate or FTEndDate below this value may give problems with backtest object
                    tSettings.dBTEndDate = tSettings.dMarketDate
                End If

            Else
                ' A fixed backtest always ends on its configured end date, and the function
                ' returns False.
                tSettings.dBTEndDate = tSettings.dBTFixedEndDate
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Lists the strategy files in AppPath()\Strategies that the settings store enables, and whose
    ''' names are no longer than MAX_STRATEGY_LEN. It returns Nothing when none qualify.
    ''' </summary>
    Public Function GetEnabledStrategies() As String()
        Dim sNativeInfo As String = String.Empty
        Dim sStrategies() As String
        Dim nUbound As Integer
        Try

            Dim sStrategyName As String
            Dim sTemp As String
            sTemp = Dir(AppPath() & "\Strategies\*.ots")
            While Len(sTemp) > 0
                ' The extension is compared again against STRATEGY_EXT, case-insensitively, before
                ' the file is accepted.
                If StrComp(Path.GetExtension(sTemp), STRATEGY_EXT, CompareMethod.Text) = 0 Then
                    sStrategyName = Path.GetFileNameWithoutExtension(sTemp)
                    If (Len(sStrategyName) <= MAX_STRATEGY_LEN) Then
                        If moIni.LoadData("Strategies", sStrategyName, False) Then
                            ' The array grows by one slot for each accepted strategy; nUbound is
                            ' the next free index.
                            ReDim Preserve sStrategies(nUbound)
                            sStrategies(UBound(sStrategies)) = sStrategyName
                            nUbound = nUbound + 1
                        End If
                    End If
                End If
                ' Dir() with no argument continues the search started above, so no other Dir call
                ' may run inside this loop.
                sTemp = Dir()
            End While

            GetEnabledStrategies = sStrategies

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Changes only the value held in memory; the stored LenFT stays as it is, and the next
    ''' LoadTestSettings reads it again (outside lab mode).
    ''' </summary>
    Public Sub DisableFTInLabMode()
        Dim sNativeInfo As String = String.Empty
        Try

            mtSettings.nLenFT = 0

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the bar count of the matching PeriodSettings row. For daily compression 1 it also
    ''' updates the global daily limit, for example "UPDATE PeriodSettings SET Bars=350 WHERE
    ''' Periodicity=&lt;p&gt; AND Compression=1".
    ''' </summary>
    Public Sub SetDataLoadLimit(ByVal nNumRec As Integer, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        Dim sNativeInfo As String = String.Empty
        Try

            If nPeriodicity = enuPeriodicity.Dailys AndAlso nCompression = 1 Then
                goGlobals.LimitBarsDaily = nNumRec
            End If

            Dim sSQL As String
            sSQL = "UPDATE PeriodSettings SET Bars=" & nNumRec & " WHERE Periodicity=" & nPeriodicity & " AND Compression=" & nCompression
            goGlobals.gdbProfile.Execute(sSQL)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the number of bars to load so that the test period fits, and sets dStartDateAdjusted
    ''' to the first date of that load. The count passed in is returned unchanged when no adjustment
    ''' applies.
    ''' </summary>
    Public Function AdjustNumRecForTestPeriod(ByVal oTP As INSTradePeriodPC, ByVal nNumRec As Integer, ByVal dNow As Date, ByRef dStartDateAdjusted As Date) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            AdjustNumRecForTestPeriod = nNumRec

            Dim dBTStartDate As Date
            Dim dStartDateAdjusted2 As Date
            Dim dBTEndDate As Date
            Dim dFTStartDate As Date

            'need two or more trade period objects
            'oTP: symbol trade period
            'oTP2: trade period of backtest period

            If mtSettings.bFloatingBacktest Then
                Dim oTP2 As INSTradePeriodPC
                oTP2 = goTradePeriodMgr.GetReference(oTP.Symbol, oTP.Country, oTP.Exchange, mnUpdatePeriodicity, mnUpdateCompression, enuNSTimeZone.NST_DEFAULT, Nothing)
                ' Without a trade-period reference for the update period, the original count is
                ' returned and dStartDateAdjusted is left untouched.
                If oTP2 Is Nothing Then Exit Function
                dBTStartDate = oTP2.MakeTradeDate(dNow)
                ' Steps back nNumRec bars of the symbol's own period, starting from the
                ' update-period trade date of dNow.
                dFTStartDate = oTP.DateBarsAfter(dBTStartDate, -nNumRec)
                dStartDateAdjusted2 = oTP2.MakeTradeDate(dFTStartDate)
                ' When snapping to the update period moves the start earlier, the bars are counted
                ' again from that earlier date to dNow, so the load covers the full update period.
                If dStartDateAdjusted2 < dFTStartDate Then
                    AdjustNumRecForTestPeriod = oTP.NumTradeBarsBetween(dStartDateAdjusted2, dNow)
                End If
                dStartDateAdjusted = dStartDateAdjusted2
                Exit Function
            End If

            ' For a fixed backtest whose start date is not valid for this period, the original
            ' count is returned and dStartDateAdjusted is left untouched.
            If Not oTP.IsValidDate(mtSettings.dBTFixedStartDate) Then Exit Function
            dBTEndDate = oTP.MakeTradeDate(mtSettings.dBTFixedStartDate)
            dFTStartDate = oTP.DateBarsAfter(dNow, -nNumRec)

            ' When the fixed backtest start falls on or before the start of the load window, the
            ' window is widened to 50 bars before that start and recounted up to dNow.
            If dBTEndDate <= dFTStartDate Then
                dFTStartDate = oTP.DateBarsAfter(dBTEndDate, -50)
                AdjustNumRecForTestPeriod = oTP.NumTradeBarsBetween(dFTStartDate, dNow)
            End If

            dStartDateAdjusted = dFTStartDate

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Grows the stored bar limits where the test period needs more bars than are set to load, and
    ''' tells the user when it did. In EOD mode only the minimum period is checked against
    ''' LimitBarsDaily.
    ''' </summary>
    Public Sub ValidateNumberOfBarsLoaded()
        Dim sNativeInfo As String = String.Empty
        Dim bNotEnoughRecs As Boolean
        Dim nFLCompression As Short
        Dim nFLNumRec As Integer
        Dim nFLPeriodicity As enuPeriodicity
        Dim nFLNumTBO As Integer

        Try
            Dim rs As Recordset
            Dim sSql As String

            If ProfileMode = enuProfileMode.PROFMODE_EOD Then
                If ValidateNumberOfBarsLoadedEx(mnMinPeriodicity, mnMinCompression, goGlobals.LimitBarsDaily, nFLNumTBO) Then
                    Dim sMsg As String
                    sMsg = "The total test period is longer than the amount of bars loaded." & vbCrLf & _
                    "The number of bars loaded has been adjusted to %1 in order to match the test period."
                    ' The message shows the new bar count that ValidateNumberOfBarsLoadedEx
                    ' returned through nFLNumTBO.
                    MsgBox(TL(sMsg, Format(nFLNumTBO, "")), MsgBoxStyle.Exclamation, TL("Not enough data"))
                    Exit Sub
                End If
            Else
                ' Every period whose Use value is nonzero is checked, not only those with Use = 1.
                sSql = "SELECT * FROM PeriodSettings WHERE [Use]<>0"
                rs = goGlobals.gdbProfile.OpenRecordset(sSql)
                While Not rs.EOF
                    nFLPeriodicity = rs.Fields("Periodicity").Value
                    nFLCompression = rs.Fields("Compression").Value
                    nFLNumRec = rs.Fields("Bars").Value
                    ' Or rather than OrElse, so every row is validated and has its limit raised,
                    ' even after an earlier row already needed more bars.
                    bNotEnoughRecs = bNotEnoughRecs Or ValidateNumberOfBarsLoadedEx(nFLPeriodicity, nFLCompression, nFLNumRec, nFLNumTBO)
                    rs.MoveNext()
                End While
                rs.Close()
                If bNotEnoughRecs Then MsgBox(TL("The total test period is longer than the amount of bars loaded." & vbCrLf & "The number of bars loaded has been adjusted to match the test period."), MsgBoxStyle.Exclamation, TL("Not enough data"))
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Computes the bars the test period needs for one period and, when that exceeds nOldbars,
    ''' stores the new count through SetDataLoadLimit and returns True.
    ''' </summary>
    Private Function ValidateNumberOfBarsLoadedEx(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nOldbars As Integer, ByRef nTotalBars As Integer) As Boolean

        ' Before initialization, or when the update periodicity is 0, nothing is checked and False
        ' is returned.
        If Not mbInitialized Or mnUpdatePeriodicity = 0 Then Return False

        Dim oTP As INSTradePeriodPC
        Dim dStartDate As Date          'absolute start date

        Dim dStartDateAdjusted As Date
        Dim dEndDateAdjusted As Date
        Dim nNewBarCount As Integer

        Dim dNow As Date

        oTP = goTradePeriodMgr(nPeriodicity, nCompression)

        If mtSettings.bFloatingBacktest Then
            dNow = goGlobals.OT_Now
            ' Floating backtest: the bars needed are the backtest length, plus the bars in one
            ' update step, plus the forward-test length, plus 50.
            dStartDateAdjusted = CalculateBTEndDate(oTP.MakeTradeDate(dNow), mnUpdatePeriodicity, mnUpdateCompression, mtSettings.nLenFT)
            dEndDateAdjusted = NextBTDate(dStartDateAdjusted)
            nNewBarCount = oTP.NumTradeBarsBetween(dStartDateAdjusted, dEndDateAdjusted)
            nTotalBars = mtSettings.nLenBT + nNewBarCount
            nTotalBars = nTotalBars + mtSettings.nLenFT + 50
        Else
            dStartDate = mtSettings.dBTFixedStartDate
            ' Fixed backtest: the bars needed are the bars from the fixed start date to the
            ' machine's current time, plus 50.
            nTotalBars = oTP.NumTradeBarsBetween(dStartDate, Now) + 50
        End If

        ' round up
        nTotalBars = (nTotalBars \ 50 + 1) * 50

        ' The limit only grows; a smaller requirement leaves the stored count unchanged.
        If nTotalBars > nOldbars Then
            SetDataLoadLimit(nTotalBars, nPeriodicity, nCompression)
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Makes sure that each pattern-strength table, from PAT_NONE to PAT_5POINT, has a row for this
    ''' symbol and period, inserting one with no pattern and no direction where it is missing.
    ''' </summary>
    Public Sub CheckPatternStatsSymbol(ByVal oDP As INSDP)
        Dim sNativeInfo As String = String.Empty
        Dim sSql As String
        Dim rs As Recordset
        Dim nStrength As enuPatternPower

        Try

            For nStrength = enuPatternPower.PAT_NONE To enuPatternPower.PAT_5POINT
                ' Text values go through SQLFixup before being placed between the quotes; numeric
                ' keys are inserted directly.
                sSql = "Select * From [" & SQLFixup(PAT_STATS_TABLE & CInt(nStrength)) & "] Where [Symbol] = '" & _
                        SQLFixup(oDP.Symbol) & "' AND       [Country] = '" & SQLFixup(oDP.Country) & "' AND       [Exchange] = '" & _
                        SQLFixup(oDP.Exchange) & "' AND       [SymbolType] = " & oDP.SymbolType & " AND       [Periodicity] = " & _
                        oDP.Periodicity & " AND       [Compression] = " & oDP.Compression
                rs = goGlobals.gdbProfile.OpenRecordset(sSql)
                ' A row is added only where none exists, so repeated calls do not create
                ' duplicates.
                If rs.EOF Then
                    rs.AddNew()
                    rs.Fields("Symbol").Value = oDP.Symbol
                    rs.Fields("Country").Value = oDP.Country
                    rs.Fields("Exchange").Value = oDP.Exchange
                    rs.Fields("SymbolType").Value = oDP.SymbolType
                    rs.Fields("Periodicity").Value = oDP.Periodicity
                    rs.Fields("Compression").Value = oDP.Compression
                    rs.Fields("STR").Value = enuPatternPower.PAT_NONE
                    rs.Fields("PD").Value = enuPatternDirection.PATDIR_NONE
                    rs.Update(, False)
                End If
                rs.Close()
            Next

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Function GetPatStatTableName(ByVal nStr As Integer) As String
        Dim sNativeInfo As String = String.Empty
        Try

            ' Builds the table name the same way as the strength loops in this class, by appending
            ' the number to PAT_STATS_TABLE.
            GetPatStatTableName = PAT_STATS_TABLE & nStr

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Removes this symbol's rows from every pattern-strength table, for all periodicities and
    ''' compressions.
    ''' </summary>
    Public Sub DeletePatternStats(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
        Dim sNativeInfo As String = String.Empty
        Dim sSql As String
        Dim nStrength As enuPatternPower

        Try

            For nStrength = enuPatternPower.PAT_NONE To enuPatternPower.PAT_5POINT
                sSql = "Delete From [" & SQLFixup(PAT_STATS_TABLE & CInt(nStrength)) & "] Where [Symbol] = '" & _
                        SQLFixup(sSymbol) & "' AND       [Country] = '" & SQLFixup(sCountry) & "' AND       [Exchange] = '" & _
                        SQLFixup(sExchange) & "' AND       [SymbolType] = " & nSymbolType
                goGlobals.gdbProfile.Execute(sSql)
            Next

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the final pattern into the row for this symbol and period in one strength table. The
    ''' row must already exist, for example from CheckPatternStatsSymbol, because the query only
    ''' updates rows.
    ''' </summary>
    Public Sub UpdatePatternStats(ByVal oDP As INSDP, ByVal nStrength As enuPatternPower, ByVal sFinalPattern As String, ByVal nFinalStrength As enuPatternPower, ByVal sFinalShortName As String, ByVal nFinalDirection As enuPatternDirection)
        Dim sNativeInfo As String = String.Empty
        Dim oQDF As QueryDef

        Try

            oQDF = GetPatternStatsQuery(PAT_STATS_TABLE & CInt(nStrength))

            oQDF.Parameters("parSymbol").Value = oDP.Symbol
            oQDF.Parameters("parCountry").Value = oDP.Country
            oQDF.Parameters("parExchange").Value = oDP.Exchange
            oQDF.Parameters("parSymbolType").Value = oDP.SymbolType
            oQDF.Parameters("parPeriodicity").Value = oDP.Periodicity
            oQDF.Parameters("parCompression").Value = oDP.Compression
            oQDF.Parameters("parPatternName").Value = sFinalPattern
            oQDF.Parameters("parPatternShortName").Value = sFinalShortName
            oQDF.Parameters("parPatternStrength").Value = nFinalStrength
            oQDF.Parameters("parPatternDirection").Value = nFinalDirection

            ' dbFailOnError makes a failed update raise an error instead of being skipped
            ' silently.
            oQDF.Execute(RecordsetOptionEnum.dbFailOnError)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the cached update query for one pattern-statistics table, creating it the first
    ''' time; the name lookup ignores case.
    ''' </summary>
    Private Function GetPatternStatsQuery(ByVal sTableName As String) As QueryDef

        Dim oQDF As QueryDef
        Dim sSQL As String
        Dim nIndex As Integer

        Dim sQueryDef As String = "UpdatePatternStats_" & sTableName

        For nIndex = 0 To goGlobals.gdbProfile.QueryDefs.Count - 1
            If StrComp(goGlobals.gdbProfile.QueryDefs(nIndex).Name, sQueryDef, CompareMethod.Text) = 0 Then
                GetPatternStatsQuery = goGlobals.gdbProfile.QueryDefs.Item(sQueryDef)
                Exit Function
            End If
        Next

        sSQL = "Parameters [parSymbol] Text, [parCountry] Text, [parExchange] Text, " & _
           "           [parSymbolType] Int, [parPeriodicity] Int, [parCompression] Int, " & _
           "           [parPatternName] Text, [parPatternShortName] Text, " & _
           "           [parPatternStrength] Int, [parPatternDirection] Int; " & _
           "Update [" & SQLFixup(sTableName) & "] Set [PName] = [parPatternName], [PAT] = [parPatternShortName], " & _
           "    [STR] = [parPatternStrength], [PD] = [parPatternDirection] Where [Symbol] = [parSymbol] AND " & _
           "[Country] = [parCountry] AND [Exchange] = [parExchange] AND [SymbolType] = [parSymbolType] And " & _
           "[Periodicity] = [parPeriodicity] AND [Compression] = [parCompression];"

        oQDF = goGlobals.gdbProfile.CreateQueryDef(sQueryDef, sSQL)
        GetPatternStatsQuery = oQDF

    End Function

    ''' <summary>
    ''' Inserts or updates an indicator column (Class 'I') in the Columns table of the profile
    ''' database, the configuration database, or both. It returns True when the work finished
    ''' without a caught exception.
    ''' </summary>
    Public Function AddIndicatorColumnToConfigDatabase(ByVal sDatabaseField As String _
                                                        , ByVal sColumnName As String _
                                                        , ByVal sDescription As String _
                                                        , ByVal nPosition As Integer _
                                                        , ByVal sSettings As String _
                                                        , ByVal bProfile As Boolean _
                                                        , ByVal bGlobal As Boolean) As Boolean Implements IWorld.AddIndicatorColumnToConfigDatabase
        Dim sNativeInfo As String = String.Empty
        Dim rsProfile As Recordset
        Dim rsConfig As Recordset

        Try
            Dim sSQL As String
            Dim sUSQL As String

            sSQL = "SELECT * From [Columns] WHERE [Class]='I'"

            ' Only the databases that were asked for are opened and written.
            If bProfile Then
                rsProfile = goGlobals.gdbProfile.OpenRecordset(sSQL)
            End If
            If bGlobal Then
                rsConfig = goGlobals.gdbConfig.OpenRecordset(sSQL)
            End If

            ' New rows get the given position in the <type>FL column and -1 in the <type> column.
            ' GetIndicatorColumns later lists only rows where <type>FL is greater than 0, so a
            ' position of 0 or less leaves the column unlisted.
            sSQL = "INSERT INTO [Columns] ([Class],[ProfileMode],[Period],[Field],[Description]," & _
                    "[Column],[Memo],[Width],[DataType],[DataWidth],[" & msSymbolType & "]," & _
                    "[" & msSymbolType & "FL],[RequiredFL],[FenveLio]) VALUES('I','A','P','" & SQLFixup(sDatabaseField) & "','" & SQLFixup(sDescription) & _
                    "','" & SQLFixup(sColumnName) & "','" & SQLFixup(sSettings) & "',750," & _
                    enuDataType.dtUser & "," & LIMITBARSDAILYDEFAULT & ",-1," & _
                    nPosition & ",0,-1)"

            ' An existing row gets its description, column name, settings and data width updated,
            ' while its position and the flag columns are kept.
            sUSQL = "UPDATE [Columns] SET [Description]='" & SQLFixup(sDescription) & _
                    "',[Column]='" & SQLFixup(sColumnName) & _
                    "',[Memo]='" & SQLFixup(sSettings) & _
                    "',[DataWidth]=" & LIMITBARSDAILYDEFAULT & _
                    " WHERE [Field]='" & SQLFixup(sDatabaseField) & "' AND [Class]='I'"

            If bProfile Then
                ' FindFirst on the open recordset decides between the insert and the update,
                ' separately for each database.
                rsProfile.FindFirst("[Field]='" & SQLFixup(sDatabaseField) & "'")
                If rsProfile.NoMatch Then
                    goGlobals.gdbProfile.Execute(sSQL)
                Else
                    goGlobals.gdbProfile.Execute(sUSQL)
                End If
                rsProfile.Close()
            End If
            If bGlobal Then
                rsConfig.FindFirst("[Field]='" & SQLFixup(sDatabaseField) & "'")
                If rsConfig.NoMatch Then
                    goGlobals.gdbConfig.Execute(sSQL)
                Else
                    goGlobals.gdbConfig.Execute(sUSQL)
                End If
                rsConfig.Close()
            End If

            AddIndicatorColumnToConfigDatabase = True

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Hides a column by setting &lt;type&gt;FL to 0 for the rows with this column name; the rows
    ''' stay in the table, and GetIndicatorColumns stops listing them.
    ''' </summary>
    Public Function RemoveColumnFromConfigDatabase(ByVal sColumnName As String, ByVal bProfile As Boolean, ByVal bGlobal As Boolean) As Boolean Implements IWorld.RemoveColumnFromConfigDatabase
        Dim sNativeInfo As String = String.Empty
        Try
            Dim sSQL As String

            sSQL = "UPDATE [Columns] SET [" & msSymbolType & "FL] = 0 WHERE [Column]='" & SQLFixup(sColumnName) & "'"

            If bProfile Then goGlobals.gdbProfile.Execute(sSQL)
            If bGlobal Then goGlobals.gdbConfig.Execute(sSQL)

            RemoveColumnFromConfigDatabase = True

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Fills the two arrays with the field name and settings text of every indicator column shown
    ''' for this symbol type, and returns how many there are.
    ''' </summary>
    Public Function GetIndicatorColumns(ByRef asFields() As String, ByRef asSettings() As String) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            Dim nCount As Integer
            Dim sSQL As String
            Dim rs As Recordset

            nCount = 0

            ' The arrays start empty, so a query with no rows returns 0 and two zero-length
            ' arrays.
            ReDim asFields(-1)
            ReDim asSettings(-1)

            sSQL = "SELECT * From [Columns] WHERE [Class]='I' AND [" & msSymbolType & "FL] IS NOT NULL AND [" & msSymbolType & "FL] > 0"
            rs = goGlobals.gdbProfile.OpenRecordset(sSQL)

            Do Until rs.EOF

                ' Always pre-allocate
                If (UBound(asFields) < nCount) Then
                    ReDim Preserve asFields(asFields.Length + 8)
                    ReDim Preserve asSettings(asFields.Length + 8)
                End If

                asFields(nCount) = rs.Fields("Field").Value
                asSettings(nCount) = rs.Fields("Memo").Value
                nCount = nCount + 1

                rs.MoveNext()
            Loop
            rs.Close()

            ' Trim down to exact size at the end
            If (asFields.Length <> nCount) Then
                ReDim Preserve asFields(nCount - 1)
                ReDim Preserve asSettings(nCount - 1)
            End If

            GetIndicatorColumns = nCount

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Serialises indicator settings as XML of the form &lt;Settings progid stdlib
    ''' formula&gt;&lt;Parameters&gt;&lt;Parameter name type
    ''' value/&gt;&lt;/Parameters&gt;&lt;/Settings&gt;; ReadIndicatorColumnSettings parses this
    ''' shape back.
    ''' </summary>
    Public Shared Function BuildIndicatorColumnSettings(ByVal bStandardLibrary As Boolean, ByVal sProgId As String, ByVal sFormula As String, ByVal nNumParameters As Integer, ByVal asParameterName() As String, ByVal anParameterType() As enuParamType, ByVal afParameterSingle() As Single, ByVal asParameterString() As String) As String
        Dim sNativeInfo As String = String.Empty
        Try

            Dim xmlStream As MemoryStream
            Dim xmlText As StreamReader
            Dim sSettings As String
            Dim xmlOmniScript As XmlTextWriter

            xmlStream = New System.IO.MemoryStream()
            xmlOmniScript = New System.Xml.XmlTextWriter(xmlStream, Encoding.UTF8)

            With xmlOmniScript
                .WriteStartElement("Settings")
                .WriteAttributeString("progid", sProgId)
                .WriteAttributeString("stdlib", bStandardLibrary.ToString)
                .WriteAttributeString("formula", sFormula)

                AddIndicatorParameters(xmlOmniScript, nNumParameters, asParameterName, anParameterType, afParameterSingle, asParameterString)

                .WriteEndElement()
            End With

            ' Flushing pushes the writer's buffered XML into the memory stream before that stream
            ' is read back.
            xmlOmniScript.Flush()

            'Store the XML data for storage in the database
            xmlText = New System.IO.StreamReader(xmlStream)
            ' The stream is rewound because writing left its position at the end.
            xmlStream.Seek(0, System.IO.SeekOrigin.Begin)

            sSettings = xmlText.ReadToEnd()

            xmlOmniScript.Close()
            xmlText.Dispose()

            BuildIndicatorColumnSettings = sSettings

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Parses the XML written by BuildIndicatorColumnSettings back into its parts. It returns True
    ''' on success and False for empty XML or when a caught exception occurs.
    ''' </summary>
    Public Shared Function ReadIndicatorColumnSettings(ByVal sSettings As String, ByRef bStandardLibrary As Boolean, ByRef sProgId As String, ByRef sFormula As String, ByRef nNumParameters As Integer, ByRef asParameterName() As String, ByRef anParameterType() As enuParamType, ByRef afParameterSingle() As Single, ByRef asParameterString() As String) As Boolean
        Dim sNativeInfo As String = String.Empty
        Dim oXMLSettings As XmlDocument
        Dim xmlSettings As XmlNode
        Dim xmlParameterNodes As XmlNodeList

        Dim i As Integer

        Try

            oXMLSettings = New XmlDocument
            ' With no resolver, external resources named in the XML are not fetched while loading.
            oXMLSettings.XmlResolver = Nothing
            oXMLSettings.LoadXml(sSettings)

            If Len(oXMLSettings.InnerXml) <= 0 Then
                Return False
            End If

            xmlSettings = oXMLSettings.SelectSingleNode("/Settings")

            ' The progid attribute must be present; when it is missing, Item(0) is Nothing and
            ' reading its Value throws, which goes to the catch below.
            sProgId = xmlSettings.SelectNodes("@progid").Item(0).Value
            bStandardLibrary = Boolean.Parse(GetXMLValue(xmlSettings, "@stdlib"))
            sFormula = GetXMLValue(xmlSettings, "@formula")

            xmlParameterNodes = xmlSettings.SelectNodes("/Settings/Parameters/Parameter")
            nNumParameters = xmlParameterNodes.Count
            ' The arrays are sized to the number of Parameter nodes; with none, all four arrays
            ' are empty and nNumParameters is 0.
            ReDim asParameterName(nNumParameters - 1)
            ReDim anParameterType(nNumParameters - 1)
            ReDim afParameterSingle(nNumParameters - 1)
            ReDim asParameterString(nNumParameters - 1)

            For i = 0 To xmlParameterNodes.Count - 1

                asParameterName(i) = GetXMLValue(xmlParameterNodes(i), "@name")
                anParameterType(i) = CInt(GetXMLValue(xmlParameterNodes(i), "@type"))

                ' String parameters fill asParameterString, and all other types fill
                ' afParameterSingle; the other array keeps its default value at that index.
                If anParameterType(i) = enuParamType.dtString Then
                    asParameterString(i) = GetXMLValue(xmlParameterNodes(i), "@value")
                Else
                    afParameterSingle(i) = Single.Parse(GetXMLValue(xmlParameterNodes(i), "@value"))
                End If

            Next

            ReadIndicatorColumnSettings = True

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Writes the &lt;Parameters&gt; element with one &lt;Parameter&gt; per entry; the element is
    ''' written even when nNumParameters is 0. The type is stored as its integer value, and the
    ''' value comes from the string or the Single array depending on that type.
    ''' </summary>
    Private Shared Sub AddIndicatorParameters(ByRef xmlOmniScript As XmlTextWriter, ByVal nNumParameters As Integer, ByVal asParameterName() As String, ByVal anParameterType() As enuParamType, ByVal afParameterSingle() As Single, ByVal asParameterString() As String)
        Dim n As Integer

        With xmlOmniScript

            .WriteStartElement("Parameters")

            For n = 0 To nNumParameters - 1

                .WriteStartElement("Parameter")
                .WriteAttributeString("name", asParameterName(n))
                .WriteAttributeString("type", CInt(anParameterType(n)).ToString)
                If anParameterType(n) = enuParamType.dtString Then
                    .WriteAttributeString("value", asParameterString(n))
                Else
                    .WriteAttributeString("value", afParameterSingle(n).ToString)
                End If
                .WriteEndElement()

            Next

            .WriteEndElement()

        End With

    End Sub
End Class
