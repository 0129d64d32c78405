Imports System.Runtime.InteropServices
Imports VB = Microsoft.VisualBasic
Imports AlbeTix

''' <summary>
''' COM-visible holder for run modes, lab and game dates, database handles, loaders, timing counters
''' and version constants. The two GUIDs are the COM class and interface IDs; COM clients bind to
''' them, so changing either breaks existing registrations. Every getter follows one pattern: if
''' FilterNativeException accepts an exception, it is logged and the getter returns its type's
''' default (Nothing, 0, False or Date.MinValue) rather than throwing. Setters store the value as
''' given, with no checks and no logging.
''' </summary>
<ComClass("72C8CCE8-756B-4439-BBCF-E1A7E0006396", "32F48E81-A288-484f-A8D8-AC88DB1E928A")> _
Public Class CGlobals

	''' <summary>
	''' Fixed list IDs returned as strings: STATIC_SYMBOLS_LIST_ID is "0", ALL_ANALYZED_LIST_ID is
	''' "1" and POSITIONS_LIST_ID is "2". They must stay distinct.
	''' </summary>
	Public ReadOnly Property ALL_ANALYZED_LIST_ID() As String
		Get
			Const sPROC As String = "ALL_ANALYZED_LIST_ID(get)"
			' sNATIVE starts empty, so if the filter adds nothing the logged text simply ends
			' after the NATIVE EXCEPTION INFO/STACK heading.
			Dim sNATIVE As String = String.Empty

			' The When clause runs FilterNativeException while the exception is still in flight.
			' If it returns False the Catch is skipped and the exception passes on to whoever read
			' the property.
			Try

				' The ID is text, so code that stores or compares it as a key must use the string
				' "1", not the number.
				ALL_ANALYZED_LIST_ID = "1"

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				' Inside a VB Catch block the Err object is loaded from the caught exception, so
				' Err.Number and Err.Description describe ex here. The log text is the managed
				' stack trace, a blank line, the heading, then the native text. Every handler in
				' this class passes False as the last argument.
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
	End Property

	Public ReadOnly Property STATIC_SYMBOLS_LIST_ID() As String
		Get
			Const sPROC As String = "STATIC_SYMBOLS_LIST_ID(get)"
			Dim sNATIVE As String = String.Empty

			Try

				' Each read builds the same literal and nothing stores it, so no caller can change
				' this ID at run time.
				STATIC_SYMBOLS_LIST_ID = "0"

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
	End Property

	Public ReadOnly Property POSITIONS_LIST_ID() As String
		Get
			Const sPROC As String = "POSITIONS_LIST_ID(get)"
			Dim sNATIVE As String = String.Empty

			Try

				' There is no setter. "2" can only change by editing this literal, and it must not
				' equal "0" or "1".
				POSITIONS_LIST_ID = "2"

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
	End Property

	''' <summary>
	''' Mode decides between game, test-profile and default handling in GetTestingEnvironment, but
	''' only when LabModeBegin is False.
	''' </summary>
	Private mnMode As enuMode
	''' <summary>
	''' Setting Mode on goGlobals changes what OT_Now and UseLastBarOfData return. Setting it on any
	''' other instance changes neither, because both read goGlobals.Mode.
	''' </summary>
	Public Property Mode() As enuMode
		Get
			Const sPROC As String = "Mode(get)"
			Dim sNATIVE As String = String.Empty

			Try

				' Until it is set, this returns the enuMode member whose value is 0, since the
				' field starts at its default.
				Mode = mnMode

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As enuMode)
			' There is no validation. An integer outside enuMode's declared members is stored too,
			' and GetTestingEnvironment then treats it through its Case Else as the default
			' environment.
			mnMode = Value
		End Set
	End Property

	Private mnLimitBarsDaily As Integer
	''' <summary>
	''' Nothing in this class reads this limit. It starts at 0, and the setter accepts negatives as
	''' given.
	''' </summary>
	Public Property LimitBarsDaily() As Integer
		Get
			Const sPROC As String = "LimitBarsDaily(get)"
			Dim sNATIVE As String = String.Empty

			Try

				LimitBarsDaily = mnLimitBarsDaily

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As Integer)
			mnLimitBarsDaily = Value
		End Set
	End Property

	''' <summary>
	''' The backing field mnChartSpeed is declared further down, with the other private fields.
	''' </summary>
	Public Property ChartSpeed() As enuChartSpeed
		Get
			Const sPROC As String = "ChartSpeed(get)"
			Dim sNATIVE As String = String.Empty

			Try

				' mnChartSpeed holds its enum's zero value until a caller sets it.
				ChartSpeed = mnChartSpeed

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As enuChartSpeed)
			mnChartSpeed = Value
		End Set
	End Property


	''' <summary>
	''' Checked first in GetTestingEnvironment. While this is True, OT_Now returns LabMarketDate
	''' whatever Mode is set to.
	''' </summary>
	Private mbLabModeBegin As Boolean
	''' <summary>
	''' Switching this on goGlobals moves OT_Now to LabMarketDate and UseLastBarOfData to False at
	''' once. No other state is reset.
	''' </summary>
	Public Property LabModeBegin() As Boolean
		Get
			Const sPROC As String = "LabModeBegin(get)"
			Dim sNATIVE As String = String.Empty

			Try

				LabModeBegin = mbLabModeBegin

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As Boolean)
			' Setting it back to False hands control back to Mode. LabMarketDate keeps its value
			' for the next lab run.
			mbLabModeBegin = Value
		End Set
	End Property

	''' <summary>
	''' Returned by OT_Now when Mode is enuModeGame and lab mode has not begun.
	''' </summary>
	Private mdGameMarketDate As Date
	''' <summary>
	''' If game mode is entered before this is set, OT_Now returns Date.MinValue.
	''' </summary>
	Public Property GameMarketDate() As Date
		Get
			Const sPROC As String = "GameMarketDate(get)"
			Dim sNATIVE As String = String.Empty

			Try

				GameMarketDate = mdGameMarketDate

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As Date)
			' The value is stored with its time of day. Unlike a fixed profile date, OT_Now
			' neither moves it to the end of the day nor snaps it to a trade date.
			mdGameMarketDate = Value
		End Set
	End Property

	''' <summary>
	''' Returned by OT_Now whenever LabModeBegin is True.
	''' </summary>
	Private mdLabMarketDate As Date
	''' <summary>
	''' OT_Now reads this only through goGlobals, so a lab date set on another instance is never
	''' returned as "now".
	''' </summary>
	Public Property LabMarketDate() As Date
		Get
			Const sPROC As String = "LabMarketDate(get)"
			Dim sNATIVE As String = String.Empty

			Try

				LabMarketDate = mdLabMarketDate

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As Date)
			' The value is not compared with LabModeStartDate or LabModeEndDataDate, so any date
			' is accepted.
			mdLabMarketDate = Value
		End Set
	End Property


	Private msConfigDatabase As String
	''' <summary>
	''' Only the path text is kept. gdbConfig is a separate slot, so changing this path does not
	''' reopen or replace the config database handle.
	''' </summary>
	Public Property ConfigDatabasePath() As String
		Get
			Const sPROC As String = "ConfigDatabase(get)"
			Dim sNATIVE As String = String.Empty

			Try

				' This returns Nothing, not an empty string, until it is set, because String
				' fields start as Nothing.
				ConfigDatabasePath = msConfigDatabase

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As String)
			msConfigDatabase = Value
		End Set
	End Property

	''' <summary>
	''' DAO handles are only held here. This class never opens, closes or checks them.
	''' </summary>
	Private mdbProfile As dao.Database
	''' <summary>
	''' The getter hands out the shared reference itself. A caller that closes it leaves every other
	''' holder of gdbProfile with a closed database.
	''' </summary>
	<CLSCompliant(False)> _
	Public Property gdbProfile() As dao.Database
		Get
			Const sPROC As String = "gdbProfile(get)"
			Dim sNATIVE As String = String.Empty

			Try

				gdbProfile = mdbProfile

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As dao.Database)
			' Replacing the handle only drops this class's reference. The old Database stays open
			' or closed as its owner left it.
			mdbProfile = Value
		End Set
	End Property

	''' <summary>
	''' Each database handle has its own field, so setting gdbConfig never changes gdbProfile or
	''' gdbSymbols.
	''' </summary>
	Private mdbConfig As dao.Database
	<CLSCompliant(False)> _
	Public Property gdbConfig() As dao.Database
		Get
			Const sPROC As String = "gdbConfig(get)"
			Dim sNATIVE As String = String.Empty

			Try

				gdbConfig = mdbConfig

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As dao.Database)
			mdbConfig = Value
		End Set
	End Property


	Private mbGroupTrader As Boolean
	''' <summary>
	''' A plain flag with no effect inside this class. It starts False.
	''' </summary>
	Public Property GroupTrader() As Boolean
		Get
			Const sPROC As String = "GroupTrader(get)"
			Dim sNATIVE As String = String.Empty

			Try

				GroupTrader = mbGroupTrader

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As Boolean)
			mbGroupTrader = Value
		End Set
	End Property


	''' <summary>
	''' One field backs both goIni and goIniVB6, so a value set through either property is read back
	''' by both.
	''' </summary>
	Private moIni As CIni

	''' <summary>
	''' Exposed as gdbSymbols. It is separate from msSymbolDir, which is only a path string and is
	''' never used to open it.
	''' </summary>
	Private mdbSymbols As dao.Database
	Private msSymbolDir As String
	''' <summary>
	''' Exposed as gbExit. Nothing in this class reads it.
	''' </summary>
	Private mbExit As Boolean
	Private mnGraphMode As enuPCDGraphMode
	Private msChartTemplate As String
	''' <summary>
	''' The profile collection is a SortedList, so the order it is listed in follows its keys, not
	''' the order items were added.
	''' </summary>
	Private mcolProfiles As SortedList
	Private mbLabShowPatterns As Boolean
	Private mbLabmodeDump As Boolean
	Private mdLabModeStartDate As Date
	Private mdLabModeEndDataDate As Date
	Private mbLabModePatternStats As Boolean
	Private mbOmniScans As Boolean
	Private mbOnDemand As Boolean
	''' <summary>
	''' OT_Now reads MainPeriodicity and MainCompression through goGlobals to pick the trade-period
	''' manager. These two therefore decide how a fixed profile date is snapped.
	''' </summary>
	Private mnMainPeriodicity As enuPeriodicity
	Private mnMainCompression As Short
	Private mbGeometryServer As Boolean
	Private mbBatchDownload As Boolean
	''' <summary>
	''' The three loaders are independent slots. Setting one does not change the others.
	''' </summary>
	Private moLoadSave As INSLoadSave
	Private moLSNSData As INSLoadSave 'data loader for the native service if turned on in TEST options
	Private moLSCSVData As INSLoadSave  'data loader for the generic CSV

	Private mbTraceData As Boolean
	Private mbBypassDataFilter As Boolean
	Private mnChartSpeed As enuChartSpeed

	Private mbDebugStats As Boolean
	''' <summary>
	''' Each count is paired with a total time. This class only stores them; nothing here resets,
	''' increments or averages them, so callers must keep each pair in step.
	''' </summary>
	Private mnNumRunsSignals As Integer
	Private mdTotalTimeSignals As Double
	Private mnNumRunsPatterns As Integer
	Private mdTotalTimePatterns As Double
	Private mnNumUpdatesFL As Integer
	Private mdTotalTimeUpdateFL As Double
	Private mnNumUpdatesPS As Integer
	Private mdTotalTimeUpdatePS As Double
	Private mnNumAnalysis As Integer
	Private mdTotalTimeAnalysis As Double

	Private moUtility As CUtility


	''' <summary>
	''' Setting True triggers nothing here. Only code that reads gbExit reacts to it.
	''' </summary>
	Public Property gbExit() As Boolean
		Get
			Const sPROC As String = "gbExit(get)"
			Dim sNATIVE As String = String.Empty

			Try

				gbExit = mbExit

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As Boolean)
			mbExit = Value
		End Set
	End Property

    ''' <summary>
    ''' This is one of several lab flags. OT_Now and GetTestingEnvironment consult none of them;
    ''' they look only at LabModeBegin.
    ''' </summary>
    Public Property LabShowPatterns() As Boolean
        Get
			Const sPROC As String = "LabShowPatterns(get)"
			Dim sNATIVE As String = String.Empty

			Try

				LabShowPatterns = mbLabShowPatterns

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
        Set(ByVal Value As Boolean)
            mbLabShowPatterns = Value
        End Set
    End Property


	''' <summary>
	''' Stored only. It starts False and nothing here acts on it.
	''' </summary>
	Public Property LabmodeDump() As Boolean
		Get
			Const sPROC As String = "LabmodeDump(get)"
			Dim sNATIVE As String = String.Empty

			Try

				LabmodeDump = mbLabmodeDump

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As Boolean)
			mbLabmodeDump = Value
		End Set
	End Property

	''' <summary>
	''' The start date is Date.MinValue until set. It is not checked against LabModeEndDataDate, so
	''' a start later than the end is stored as given.
	''' </summary>
	Public Property LabModeStartDate() As Date
		Get
			Const sPROC As String = "LabModeStartDate(get)"
			Dim sNATIVE As String = String.Empty

			Try

				LabModeStartDate = mdLabModeStartDate

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As Date)
			mdLabModeStartDate = Value
		End Set
	End Property

	''' <summary>
	''' Only stored. OT_Now returns LabMarketDate during lab runs, never this end date.
	''' </summary>
	Public Property LabModeEndDataDate() As Date
		Get
			Const sPROC As String = "LabModeEndDataDate(get)"
			Dim sNATIVE As String = String.Empty

			Try

				LabModeEndDataDate = mdLabModeEndDataDate

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As Date)
			mdLabModeEndDataDate = Value
		End Set
	End Property

	''' <summary>
	''' A plain flag, False until set, with no effect inside this class.
	''' </summary>
	Public Property LabModePatternStats() As Boolean
		Get
			Const sPROC As String = "LabModePatternStats(get)"
			Dim sNATIVE As String = String.Empty

			Try

				LabModePatternStats = mbLabModePatternStats

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As Boolean)
			mbLabModePatternStats = Value
		End Set
	End Property

	''' <summary>
	''' A plain flag, False until set.
	''' </summary>
	Public Property OmniScans() As Boolean
		Get
			Const sPROC As String = "OmniScans(get)"
			Dim sNATIVE As String = String.Empty

			Try

				OmniScans = mbOmniScans

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As Boolean)
			mbOmniScans = Value
		End Set
	End Property

	''' <summary>
	''' A plain flag, False until set. Nothing here reads it.
	''' </summary>
	Public Property OnDemand() As Boolean
		Get
			Const sPROC As String = "OnDemand(get)"
			Dim sNATIVE As String = String.Empty

			Try

				OnDemand = mbOnDemand

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As Boolean)
			mbOnDemand = Value
		End Set
	End Property

	''' <summary>
	''' OT_Now reads this only on the fixed-market-date path of the default environment, and only
	''' from goGlobals.
	''' </summary>
	Public Property MainPeriodicity() As enuPeriodicity
		Get
			Const sPROC As String = "MainPeriodicity(get)"
			Dim sNATIVE As String = String.Empty

			Try

				MainPeriodicity = mnMainPeriodicity

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As enuPeriodicity)
			mnMainPeriodicity = Value
		End Set
	End Property

	''' <summary>
	''' A Short, so values above 32767 cannot be held. Zero and negatives are stored without a
	''' check.
	''' </summary>
	Public Property MainCompression() As Short
		Get
			Const sPROC As String = "MainCompression(get)"
			Dim sNATIVE As String = String.Empty

			Try

				MainCompression = mnMainCompression

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As Short)
			mnMainCompression = Value
		End Set
	End Property

	''' <summary>
	''' The string is stored exactly as given. No separator is added or removed, and the folder is
	''' not checked for existence.
	''' </summary>
	Public Property SymbolDir() As String
		Get
			Const sPROC As String = "SymbolDir(get)"
			Dim sNATIVE As String = String.Empty

			Try

				SymbolDir = msSymbolDir

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As String)
			msSymbolDir = Value
		End Set
	End Property

	''' <summary>
	''' Same pattern as the other DAO handles. Replacing it neither closes the old database nor
	''' opens the new one.
	''' </summary>
	<CLSCompliant(False)> _
	Public Property gdbSymbols() As dao.Database
		Get
			Const sPROC As String = "gdbSymbols(get)"
			Dim sNATIVE As String = String.Empty

			Try

				gdbSymbols = mdbSymbols

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As dao.Database)
			mdbSymbols = Value
		End Set
	End Property


	''' <summary>
	''' This returns the live SortedList, not a copy. Adding or removing profiles through the
	''' returned list changes what every later reader sees. It is Nothing until set.
	''' </summary>
	Public Property gcolProfiles() As SortedList
		Get
			Const sPROC As String = "gcolProfiles(get)"
			Dim sNATIVE As String = String.Empty

			Try

				gcolProfiles = mcolProfiles

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As SortedList)
			mcolProfiles = Value
		End Set
	End Property

	''' <summary>
	''' Obsolete wrapper. Reading or writing it goes straight to goMouse, so the setter replaces the
	''' shared CBusy for every user at once.
	''' </summary>
	<Obsolete("Use goMouse directly!")> _
	Public Property goMouseVB6() As CBusy
		Get
			Const sPROC As String = "goMouseVB6(get)"
			Dim sNATIVE As String = String.Empty

			Try

				' goMouse is not a field of this class. This property reads and writes it
				' directly, so the value is shared by every instance.
				goMouseVB6 = goMouse
				
			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As CBusy)
			goMouse = Value
		End Set
	End Property

	''' <summary>
	''' Nothing until set. It is the typed view of the same object that goIniVB6 exposes.
	''' </summary>
	Public Property goIni() As CIni
		Get
			Const sPROC As String = "goIni(get)"
			Dim sNATIVE As String = String.Empty

			Try

				goIni = moIni

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As CIni)
			' Also the backing field for goIniVB6.
			moIni = Value
		End Set
	End Property

	'NOTE:  do not remove as this is used by the VS MOVE function as a stand-in
	<Obsolete("Please use goIni / CIni")> _
	Public Property goIniVB6() As INSINI
		Get
			Const sPROC As String = "goIni(get)"
			Dim sNATIVE As String = String.Empty

			Try

				' Returns the same object as goIni, typed as INSINI, so both views see identical
				' settings.
				goIniVB6 = moIni

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As INSINI)
			' The value lands in the CIni-typed field, so it must convert to CIni. The setter has
			' no Try, so a failed conversion goes straight to the caller.
			moIni = Value
		End Set
	End Property

	''' <summary>
	''' Only stored. Any tracing it turns on happens in code that reads this flag.
	''' </summary>
	Public Property TraceData() As Boolean
		Get
			Const sPROC As String = "TraceData(get)"
			Dim sNATIVE As String = String.Empty

			Try

				TraceData = mbTraceData

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As Boolean)
			mbTraceData = Value
		End Set
	End Property

	''' <summary>
	''' Only stored. The filtering it bypasses lives in code that reads this flag, not here.
	''' </summary>
	Public Property BypassDataFilter() As Boolean
		Get
			Const sPROC As String = "BypassDataFilter(get)"
			Dim sNATIVE As String = String.Empty

			Try

				BypassDataFilter = mbBypassDataFilter

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As Boolean)
			mbBypassDataFilter = Value
		End Set
	End Property

	''' <summary>
	''' This flag does not gate the counters below. They can be set whether it is True or False.
	''' </summary>
	Public Property DebugStats() As Boolean
		Get
			Const sPROC As String = "DebugStats(get)"
			Dim sNATIVE As String = String.Empty

			Try

				DebugStats = mbDebugStats

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As Boolean)
			mbDebugStats = Value
		End Set
	End Property

	''' <summary>
	''' Worked example: after 4 runs whose times add up to 2.0, a caller gets an average of 0.5 from
	''' TotalTimeSignals / NumRunsSignals. With 0 runs, the Double division 0/0 gives NaN.
	''' </summary>
	Public Property NumRunsSignals() As Integer
		Get
			Const sPROC As String = "NumRunsSignals(get)"
			Dim sNATIVE As String = String.Empty

			Try

				NumRunsSignals = mnNumRunsSignals

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As Integer)
			mnNumRunsSignals = Value
		End Set
	End Property

	''' <summary>
	''' Starts at 0.0. The setter stores negative or NaN values unchanged, and no unit is fixed
	''' here.
	''' </summary>
	Public Property TotalTimeSignals() As Double
		Get
			Const sPROC As String = "TotalTimeSignals(get)"
			Dim sNATIVE As String = String.Empty

			Try

				TotalTimeSignals = mdTotalTimeSignals

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As Double)
			mdTotalTimeSignals = Value
		End Set
	End Property

	''' <summary>
	''' Paired with TotalTimePatterns under the same manual bookkeeping as the signal counters.
	''' </summary>
	Public Property NumRunsPatterns() As Integer
		Get
			Const sPROC As String = "NumRunsPatterns(get)"
			Dim sNATIVE As String = String.Empty

			Try

				NumRunsPatterns = mnNumRunsPatterns

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As Integer)
			mnNumRunsPatterns = Value
		End Set
	End Property

	''' <summary>
	''' Zeroing this without zeroing NumRunsPatterns gives a falsely low average on the next
	''' division.
	''' </summary>
	Public Property TotalTimePatterns() As Double
		Get
			Const sPROC As String = "TotalTimePatterns(get)"
			Dim sNATIVE As String = String.Empty

			Try

				TotalTimePatterns = mdTotalTimePatterns

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As Double)
			mdTotalTimePatterns = Value
		End Set
	End Property

	''' <summary>
	''' Paired with TotalTimeUpdateFL. Both start at zero, and only callers change them.
	''' </summary>
	Public Property NumUpdatesFL() As Integer
		Get
			Const sPROC As String = "NumUpdatesFL(get)"
			Dim sNATIVE As String = String.Empty

			Try

				NumUpdatesFL = mnNumUpdatesFL

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As Integer)
			mnNumUpdatesFL = Value
		End Set
	End Property

	''' <summary>
	''' Stores any Double, including negatives. Nothing here adds to it.
	''' </summary>
	Public Property TotalTimeUpdateFL() As Double
		Get
			Const sPROC As String = "TotalTimeUpdateFL(get)"
			Dim sNATIVE As String = String.Empty

			Try

				TotalTimeUpdateFL = mdTotalTimeUpdateFL

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As Double)
			mdTotalTimeUpdateFL = Value
		End Set
	End Property

	''' <summary>
	''' Paired with TotalTimeUpdatePS. Neither value is changed by this class.
	''' </summary>
	Public Property NumUpdatesPS() As Integer
		Get
			Const sPROC As String = "NumUpdatesPS(get)"
			Dim sNATIVE As String = String.Empty

			Try

				NumUpdatesPS = mnNumUpdatesPS

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As Integer)
			mnNumUpdatesPS = Value
		End Set
	End Property

	''' <summary>
	''' Stored as given. It is reset only if a caller sets it back to 0.
	''' </summary>
	Public Property TotalTimeUpdatePS() As Double
		Get
			Const sPROC As String = "TotalTimeUpdatePS(get)"
			Dim sNATIVE As String = String.Empty

			Try

				TotalTimeUpdatePS = mdTotalTimeUpdatePS

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As Double)
			mdTotalTimeUpdatePS = Value
		End Set
	End Property

	''' <summary>
	''' Paired with TotalTimeAnalysis. An Integer count wraps or fails past 2147483647, depending on
	''' how the caller adds to it.
	''' </summary>
	Public Property NumAnalysis() As Integer
		Get
			Const sPROC As String = "NumAnalysis(get)"
			Dim sNATIVE As String = String.Empty

			Try

				NumAnalysis = mnNumAnalysis

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As Integer)
			mnNumAnalysis = Value
		End Set
	End Property

	''' <summary>
	''' Starts at 0.0 and is written only by callers.
	''' </summary>
	Public Property TotalTimeAnalysis() As Double
		Get
			Const sPROC As String = "TotalTimeAnalysis(get)"
			Dim sNATIVE As String = String.Empty

			Try

				TotalTimeAnalysis = mdTotalTimeAnalysis

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As Double)
			mdTotalTimeAnalysis = Value
		End Set
	End Property

	''' <summary>
	''' A plain flag, False until set.
	''' </summary>
	Public Property BatchDownload() As Boolean
		Get
			Const sPROC As String = "BatchDownload(get)"
			Dim sNATIVE As String = String.Empty

			Try

				BatchDownload = mbBatchDownload

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As Boolean)
			mbBatchDownload = Value
		End Set
	End Property

	''' <summary>
	''' A plain flag, False until set. Nothing here reads it.
	''' </summary>
	Public Property GeometryServer() As Boolean
		Get
			Const sPROC As String = "GeometryServer(get)"
			Dim sNATIVE As String = String.Empty

			Try

				GeometryServer = mbGeometryServer

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As Boolean)
			mbGeometryServer = Value
		End Set
	End Property

	''' <summary>
	''' Nothing until set. Any object implementing INSLoadSave is accepted.
	''' </summary>
	Public Property goLoadSave() As INSLoadSave
		Get
			Const sPROC As String = "goLoadSave(get)"
			Dim sNATIVE As String = String.Empty

			Try

				goLoadSave = moLoadSave

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As INSLoadSave)
			moLoadSave = Value
		End Set
	End Property

	''' <summary>
	''' Separate from goLoadSave. This class never chooses between the loaders, so the caller must
	''' pick the slot.
	''' </summary>
	Public Property goLSNSData() As INSLoadSave
		Get
			Const sPROC As String = "goLoadSaveNS(get)"
			Dim sNATIVE As String = String.Empty

			Try

				goLSNSData = moLSNSData

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As INSLoadSave)
			moLSNSData = Value
		End Set
	End Property

	''' <summary>
	''' Nothing until set. Filling this slot does not fill goLoadSave or goLSNSData.
	''' </summary>
	Public Property goLSCSVData() As INSLoadSave
		Get
			Const sPROC As String = "goLSCSVData(get)"
			Dim sNATIVE As String = String.Empty

			Try

				goLSCSVData = moLSCSVData

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As INSLoadSave)
			moLSCSVData = Value
		End Set
	End Property

	''' <summary>
	''' Version parts are returned as literal strings. REVISION derives from
	''' PRODUCT_VERSION_RELEASE, so that value must stay numeric.
	''' </summary>
	Public ReadOnly Property DISPLAY_VER() As String
		Get
			Const sPROC As String = "DISPLAY_VER(get)"
			Dim sNATIVE As String = String.Empty

			Try

				' Text, not a number. It is not used by REVISION or any other member here.
				DISPLAY_VER = "2008"

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
	End Property

	Public ReadOnly Property PRODUCT_MAJOR() As String
		Get
			Const sPROC As String = "PRODUCT_MAJOR(get)"
			Dim sNATIVE As String = String.Empty

			Try

				' Returned as the text "13". No member here joins it with the other parts into one
				' version string.
				PRODUCT_MAJOR = "13"

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
	End Property

	Public ReadOnly Property PRODUCT_DRIVE() As String
		Get
			Const sPROC As String = "PRODUCT_DRIVE(get)"
			Dim sNATIVE As String = String.Empty

			Try

				' A fixed two-character drive string. Nothing in this class builds a path from it.
				PRODUCT_DRIVE = "X:"

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
	End Property

	Public ReadOnly Property PRODUCT_VERSION_RELEASE() As String
		Get
			Const sPROC As String = "PRODUCT_VERSION_RELEASE(get)"
			Dim sNATIVE As String = String.Empty

			Try

				' This literal feeds REVISION: changing it to "5" makes REVISION return 5044.
				PRODUCT_VERSION_RELEASE = "4"

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
	End Property

	Public ReadOnly Property REVISION_LETTER() As String
		Get
			Const sPROC As String = "REVISION_LETTER(get)"
			Dim sNATIVE As String = String.Empty

			Try

				' Independent of REVISION, which is built from digits only.
				REVISION_LETTER = "E"

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
	End Property

	Public ReadOnly Property BUILD_NUMBER() As String
		Get
			Const sPROC As String = "BUILD_NUMBER(get)"
			Dim sNATIVE As String = String.Empty

			Try

				' Its "44" matches the tail of REVISION's "044" only because both are typed in.
				' Editing one leaves the other as it was.
				BUILD_NUMBER = "44"

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
	End Property

	''' <summary>
	''' If PRODUCT_VERSION_RELEASE ever holds non-digits, CInt fails. Whether that exception is
	''' caught depends on FilterNativeException; if it is, the result is 0.
	''' </summary>
	Public ReadOnly Property REVISION() As Integer
		Get
			Const sPROC As String = "REVISION(get)"
			Dim sNATIVE As String = String.Empty

			' CInt also fails on overflow. A release of "3000000" would give "3000000044", which
			' is above Integer's 2147483647.
			Try

				' REVISION is built from PRODUCT_VERSION_RELEASE plus its own "044" literal: "4" &
				' "044" gives "4044", which becomes 4044. It does not read BUILD_NUMBER, so
				' changing BUILD_NUMBER alone leaves REVISION unchanged.
				REVISION = CInt(PRODUCT_VERSION_RELEASE & "044")

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
	End Property

	''' <summary>
	''' Always returns enuBeta, whatever the build.
	''' </summary>
	Public ReadOnly Property RELEASE_TYPE() As enuReleaseType
		Get
			Const sPROC As String = "RELEASE_TYPE(get)"
			Dim sNATIVE As String = String.Empty

			Try

				' The release type is fixed in code. No setter or setting can change it at run
				' time.
				RELEASE_TYPE = enuReleaseType.enuBeta

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
	End Property

	Public Property GraphMode() As enuPCDGraphMode
		Get
			Const sPROC As String = "GraphMode(get)"
			Dim sNATIVE As String = String.Empty

			Try

				' Stored only. It starts at the enum's zero value.
				GraphMode = mnGraphMode

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As enuPCDGraphMode)
			mnGraphMode = Value
		End Set
	End Property

	Public Property ChartTemplate() As String
		Get
			Const sPROC As String = "ChartTemplate(get)"
			Dim sNATIVE As String = String.Empty

			Try

				' Nothing until set. The string is not checked against any file.
				ChartTemplate = msChartTemplate

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As String)
			msChartTemplate = Value
		End Set
	End Property

	Public Property AutoTesting() As Boolean
		Get
			Const sPROC As String = "AutoTesting(Get)"
			Dim sNATIVE As String = String.Empty

			Try

				' gbAutoTesting is not a field of this class. Every instance reads and writes the
				' same value.
				AutoTesting = gbAutoTesting

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As Boolean)
			' The shared flag is written at once, so every CGlobals instance and any other reader
			' of gbAutoTesting sees the change.
			gbAutoTesting = Value
		End Set
	End Property

	''' <summary>
	''' No unit or range is enforced here. Zero and negatives pass straight through to
	''' gnInternetTimeOut.
	''' </summary>
	Public Property InternetTimeOut() As Integer
		Get
			Const sPROC As String = "InternetTimeOut(Get)"
			Dim sNATIVE As String = String.Empty

			Try

				' gnInternetTimeOut is not a field of this class. Every instance reads and writes
				' the same value.
				InternetTimeOut = gnInternetTimeOut

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As Integer)
			gnInternetTimeOut = Value
		End Set
	End Property

	''' <summary>
	''' There is no setter, and nothing in this class assigns moUtility, so this returns whatever
	''' moUtility currently holds, which may be Nothing.
	''' </summary>
	Public ReadOnly Property Utility() As CUtility
		Get
			Const sPROC As String = "gobjUtility(Get)"
			Dim sNATIVE As String = String.Empty

			Try

				' Returns the reference held in moUtility, so callers share one CUtility object
				' rather than getting copies.
				Utility = moUtility

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
	End Property

	''' <summary>
	''' Obsolete wrapper. Its Obsolete message points .NET code to read modMain.goBrokerManager
	''' directly.
	''' </summary>
	<Obsolete(".Net should use goBrokerManager directly!")> _
 Public Property goBrokerManager() As AlbeTix.IBrokerManager
		Get
			Const PROCEDURE As String = "goBrokerManager(get)"
			Dim sNATIVE As String = String.Empty

			Try

				' Forwards to modMain.goBrokerManager, so the value is shared by every instance
				' and is not stored here.
				goBrokerManager = modMain.goBrokerManager

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As AlbeTix.IBrokerManager)
			' Writes the module variable, so the broker manager is replaced for all callers at
			' once, not only for this instance.
			modMain.goBrokerManager = Value
		End Set
	End Property

	<Obsolete(".Net should use goAlertManager directly!")> _
 Public Property goAlertManager() As AlbeTix.IAlertManager
		Get
			Const PROCEDURE As String = "goAlertManager(get)"
			Dim sNATIVE As String = String.Empty

			Try

				' Forwards to modMain.goAlertManager, so the value is shared by every instance and
				' is not stored here.
				goAlertManager = modMain.goAlertManager

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As AlbeTix.IAlertManager)
			' As with the broker manager, this replaces the module-wide alert manager for every
			' caller.
			modMain.goAlertManager = Value
		End Set
	End Property

	<Obsolete(".Net should use goMainWindow directly!")> _
	Public Property goMainWindow() As AlbeTix.IWindowInfo
		Get
			Const PROCEDURE As String = "goMainWindow(get)"
			Dim sNATIVE As String = String.Empty

			Try

				' Forwards to modMain.goMainWindow, so the value is shared by every instance and
				' is not stored here.
				goMainWindow = modMain.goMainWindow

			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
			End Try
		End Get
		Set(ByVal Value As AlbeTix.IWindowInfo)
			' Replaces the module-wide main-window object for every caller.
			modMain.goMainWindow = Value
		End Set
	End Property

	''' <summary>
	''' Returns the date and time the rest of the suite should treat as "now". In lab, game and
	''' test-profile runs this is a stored market date, not the clock. If an accepted exception is
	''' caught, the result is Date's default (midnight, 1 January 0001).
	''' </summary>
	Public Function OT_Now() As Date
		Const PROCEDURE As String = "OT_Now"
		Dim sNATIVE As String = String.Empty

		Try
			' The dates are read from goGlobals, not from this instance, so calling OT_Now on any
			' other CGlobals instance still follows the global settings.
			Select Case GetTestingEnvironment()
				' Lab wins over everything, including a loaded profile with a fixed market date.
				Case enuTestingEnvironment.enuTestingEnvironmentLab
					OT_Now = goGlobals.LabMarketDate
				' Game mode ignores the profile entirely. GameMarketDate is returned without
				' moving it to the end of the day or snapping it.
				Case enuTestingEnvironment.enuTestingEnvironmentGame
					OT_Now = goGlobals.GameMarketDate
				Case enuTestingEnvironment.enuTestingEnvironmentTestProfile
					' goProfile is not checked for Nothing here. GetTestingEnvironment only
					' returns TestProfile when goProfile is set, so the two must change together.
					OT_Now = goProfile.MarketDate
				' The default environment does not always mean the clock. A loaded profile with
				' FixedMarketDate still pins "now" on this path.
				Case enuTestingEnvironment.enuTestingEnvironmentDefault
					' With no profile loaded there is nothing to pin, so the clock is used.
					If Not goProfile Is Nothing Then
						If goProfile.FixedMarketDate Then
							'reset date to the end of the trading day of the market date.  This allows you to test patterns on a daily chart.
							Dim dMarketDate As Date = goProfile.MarketDate
							' Only a market date at exactly midnight is moved. Any other time of
							' day is passed on as it is.
							If dMarketDate.TimeOfDay.Ticks = 0 Then
								'only time when set timeofday is allowed is if it is midnight
								dMarketDate = dMarketDate.AddMinutes(1439) 'end of the trading day
							End If
							' The date is snapped to a trade date using the trade-period manager
							' for the main periodicity and compression. Changing MainPeriodicity
							' or MainCompression therefore changes what OT_Now returns for the
							' same stored date.
							OT_Now = goTradePeriodMgr(goGlobals.MainPeriodicity, goGlobals.MainCompression).MakeTradeDate(dMarketDate)
						Else
							' A profile is loaded but not pinned, so this is the local system time
							' from Now.
							OT_Now = Now
						End If
					Else
						OT_Now = Now
					End If
				Case Else
					' Any environment value other than the four listed members also falls back to
					' the clock.
					OT_Now = Now
			End Select
		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
		End Try
	End Function

    ''' <summary>
    ''' True only for the default (live) environment. Lab, game and test-profile runs return False.
    ''' If an accepted exception is caught, the result is False.
    ''' </summary>
    Public Function UseLastBarOfData() As Boolean
        Const PROCEDURE As String = "OT_Now"
        Dim sNATIVE As String = String.Empty

        ' Unlike OT_Now, this never looks at FixedMarketDate. A default-environment run returns
        ' True even while OT_Now is pinned to a profile's market date.
        Try
            Select Case GetTestingEnvironment
                Case enuTestingEnvironment.enuTestingEnvironmentLab
                    ' These three are the environments in which OT_Now always returns a stored
                    ' date instead of the clock.
                    Return False
                Case enuTestingEnvironment.enuTestingEnvironmentGame
                    Return False
                Case enuTestingEnvironment.enuTestingEnvironmentTestProfile
                    Return False
                Case enuTestingEnvironment.enuTestingEnvironmentDefault
                    Return True
                Case Else
                    ' An unknown environment value is treated like the default and returns True,
                    ' matching OT_Now's clock fallback.
                    Return True
            End Select
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNATIVE)
            ' After logging, the function ends without a Return, so VB yields False.
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNATIVE, False)
        End Try
    End Function

	''' <summary>
	''' Order matters: LabModeBegin is checked first and overrides every Mode. Game mode comes next.
	''' Config and Analyze modes count as a test profile only when a profile is loaded and its
	''' ProfileMode is Work. Every other case is the default environment.
	''' </summary>
	Private Function GetTestingEnvironment() As enuTestingEnvironment
		' Reads goGlobals rather than Me, so the result depends on the global instance's
		' LabModeBegin and Mode even when called through another instance.
		If goGlobals.LabModeBegin Then
			' Returned before Mode is read, so a Game mode left set during a lab run has no effect
			' until LabModeBegin is cleared.
			Return enuTestingEnvironment.enuTestingEnvironmentLab
		End If
		' There is no Try here. An exception, for example from reading goProfile.ProfileMode,
		' passes to the Try in OT_Now or UseLastBarOfData, whose filter decides whether it is
		' logged.
		Select Case goGlobals.Mode
			Case enuMode.enuModeGame
				Return enuTestingEnvironment.enuTestingEnvironmentGame
			' Example: Mode Analyze with a profile whose ProfileMode is Work gives TestProfile.
			' The same mode with no profile, or with any other ProfileMode, gives Default.
			Case enuMode.enuModeConfig, enuMode.enuModeAnalyze
				If Not goProfile Is Nothing Then
					If goProfile.ProfileMode = enuProfileMode.enuProfileModeWork Then
						Return enuTestingEnvironment.enuTestingEnvironmentTestProfile
					Else
						Return enuTestingEnvironment.enuTestingEnvironmentDefault
					End If
				Else
					Return enuTestingEnvironment.enuTestingEnvironmentDefault
				End If
			Case Else
				' Every other Mode, including values outside enuMode's declared members, is the
				' default environment.
				Return enuTestingEnvironment.enuTestingEnvironmentDefault
		End Select
	End Function

    ''' <summary>
    ''' Private to this class. Default is the first member, so its underlying value is 0.
    ''' </summary>
    Private Enum enuTestingEnvironment
        ''' <summary>
        ''' By declaration order, Lab is 1, Game 2 and TestProfile 3. Inserting a member above any
        ''' of them shifts those values.
        ''' </summary>
        enuTestingEnvironmentDefault
        enuTestingEnvironmentLab
        enuTestingEnvironmentGame
        enuTestingEnvironmentTestProfile
    End Enum

End Class
