' Reads and writes the strategy manager's settings in the profile INI (goProfileIni) and combines
' per-strategy attributes into single values. Time-frame enablement is stored per strategy in a
' section named "TimeFrameEnabled_" plus the strategy name. IsTimeFrameEnabledForStrategy picks
' the default for that lookup from the periods in mcolPeriods, and GetTimeFrameDescription
' summarises what LoadStrategyTimeFrames returns. LoadTestSettings and SaveTestSettings use the
' same sections and keys, so the two must be changed together. Every member runs inside a Try
' whose filter FilterNativeException fills sNativeInfo; an exception it accepts is logged with
' that native stack, and the member then returns its type's default value.
Imports System.Diagnostics.Debug
Imports System.Runtime.InteropServices
Imports dao
Imports AlbeTix
Imports OTUtility2008

Partial Public Class CStrategyManager
    Inherits CStrategyBlockBase
    Implements OTUtility2008.IStrategyManager

    ' Strategy mgmt

    ' When backtest updated

    Public Function GetTimeFrameEnabled(sStrategy As String, sDescription As String, bDefault As Boolean) As Boolean
        ' Starts empty because the filter writes native stack details into it before LogError
        ' appends it to the managed stack trace.
        Dim sNativeInfo As String = String.Empty

        Try

            ' LoadData takes (section, item, default): the section is per strategy, the item is
            ' the period description, and bDefault is used when the item is absent.
            GetTimeFrameEnabled = goProfileIni.LoadData("TimeFrameEnabled_" & sStrategy, sDescription, bDefault)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try

    End Function

    Public Function GetTimeFrameDescription(sStrategy As String) As String
        Dim sNativeInfo As String = String.Empty

        Try
            Dim iTF As Integer
            Dim nCnt As Integer
            Dim nCompression() As Short
            Dim nPeriodicity() As enuPeriodicity
            Dim oPeriod As CPeriod
            Dim sDescription As String = Nothing
            Dim bAll As Boolean

            ' LoadStrategyTimeFrames fills bAll and the two parallel arrays through ByRef and
            ' returns how many entries are valid; index iTF in nPeriodicity matches index iTF in
            ' nCompression.
            nCnt = LoadStrategyTimeFrames(sStrategy, bAll, nPeriodicity, nCompression)

            ' "ALL" wins over any listed time frames, so the arrays are not read when bAll is set.
            If bAll = True Then
                sDescription = "ALL"
            ElseIf nCnt > 0 Then
                For iTF = 0 To nCnt - 1
                    oPeriod = New CPeriod(nPeriodicity(iTF), nCompression(iTF))

                    ' Builds a comma-separated list: with three frames the text grows from the
                    ' first short description, to "first, second", to "first, second, third"; the
                    ' separator is added only from the second item on.
                    sDescription = CStr(IIf(iTF > 0, sDescription & ", ", "")) & oPeriod.XShortDescriptionTL
                Next
            Else
                ' Reached when nothing is enabled and the count is zero, so callers always get
                ' non-empty text unless an exception is logged.
                sDescription = "NONE"
            End If

            GetTimeFrameDescription = sDescription

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try

    End Function

    Public Function IsTimeFrameEnabledForStrategy(sStrategy As String, nPeriodicity As AlbeTix.enuPeriodicity, nCompression As Short) As Boolean Implements OTUtility2008.IStrategyManager.IsTimeFrameEnabledForStrategy
        ' ---------------------------------------------------------------------------
        ' Purpose   : Determine if the passed timeframe is enabled
        ' Inputs    : Periodicity and Compression
        ' Outputs   : Boolean
        ' Created   : 9/24/00
        ' ---------------------------------------------------------------------------

        Dim oPeriodCurrent As CPeriod
        ' Stays False whenever a daily or weekly period is loaded, so in that case no time frame
        ' is enabled without an explicit INI entry.
        Dim bDefault As Boolean
        Dim bEndOfDay As Boolean
        Dim oPeriod As CPeriod
        Dim bEnabled As Boolean
        Dim sNativeInfo As String = String.Empty

        Try

            ' Only one end-of-day or end-of-week period is needed to mark the whole setup as
            ' daily-based, so the scan stops at the first match.
            For Each oPeriod In mcolPeriods.Values
                If (oPeriod.Periodicity = enuPeriodicity.nEndOfDay) Or (oPeriod.Periodicity = enuPeriodicity.nEndOfWeek) Then
                    bEndOfDay = True
                    Exit For
                End If
            Next

            ' Defaults
            oPeriodCurrent = New CPeriod(nPeriodicity, nCompression)
            ' Chooses the default: a minute period with no daily or weekly period loaded defaults
            ' to enabled, while a daily period, or a minute period in a setup that has a weekly
            ' period, defaults to disabled.
            If bEndOfDay = False Then
                bDefault = (oPeriodCurrent.Periodicity = enuPeriodicity.nMinute)
            End If

            ' Return
            bEnabled = GetTimeFrameEnabled(sStrategy, oPeriodCurrent.Description, bDefault) OrElse GetTimeFrameEnabled(sStrategy, "ALL", False)

            ' The result is true when the period's own item is set (or falls back to True), or
            ' when the strategy's "ALL" item is True; OrElse skips the second INI read once the
            ' first is true.
            IsTimeFrameEnabledForStrategy = bEnabled

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try

    End Function

    ''' <summary>
    ''' Deletes every saved DAO QueryDef in the profile database whose name contains "SignalStats"
    ''' or "MasterStrategySignals".
    ''' </summary>
    Public Sub KillSignalQueries()
        Dim sNativeInfo As String = String.Empty

        Try
            Dim iCounter As Integer

            ' Without an open profile database there are no query definitions to delete.
            If goGlobals.gdbProfile Is Nothing Then Exit Sub

            ' Walks backwards because each Delete shrinks QueryDefs and shifts later items down; a
            ' forward loop would skip the item after each deletion.
            For iCounter = goGlobals.gdbProfile.QueryDefs.Count - 1 To 0 Step -1
                ' InStr with CompareMethod.Text matches case-insensitively and returns 0 when the
                ' text is absent, so any position above 0 means the name contains it.
                If InStr(1, goGlobals.gdbProfile.QueryDefs.Item(iCounter).Name, "SignalStats", CompareMethod.Text) > 0 Then
                    goGlobals.gdbProfile.QueryDefs.Delete(goGlobals.gdbProfile.QueryDefs.Item(iCounter).Name)
                ElseIf InStr(1, goGlobals.gdbProfile.QueryDefs.Item(iCounter).Name, "MasterStrategySignals", CompareMethod.Text) > 0 Then
                    goGlobals.gdbProfile.QueryDefs.Delete(goGlobals.gdbProfile.QueryDefs.Item(iCounter).Name)
                End If
            Next

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try

    End Sub

    ''' <summary>
    ''' Returns Date.MinValue when no training date has been saved.
    ''' </summary>
    Public Function TrainingDate() As Date
        ' ---------------------------------------------------------------------------
        ' Created   : 27/12/01
        ' ---------------------------------------------------------------------------

        Dim sNativeInfo As String = String.Empty

        Try

            TrainingDate = goProfileIni.LoadData(INI_SECT_TODO, INI_ITEM_DATE_TRAINING, Date.MinValue)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try

    End Function

    ''' <summary>
    ''' All results come back through ByRef parameters; each key has a default, so a fresh profile
    ''' still yields a complete set of values.
    ''' </summary>
    Public Sub LoadTestSettings(ByRef bFloatingTestPeriod As Boolean, ByRef nBackTestPeriod As Integer, ByRef nForwardTestPeriod As Integer, ByRef oFixedPeriod As CPeriod, ByRef dFixedStartDate As Date, ByRef dFixedEndDate As Date, ByRef nProfitPerShare As enuCalculationMethod, ByRef fSlippage As Single, ByRef fEntryCommission As Single, ByRef fExitCommission As Single, ByRef bDontOptimize As Boolean)
        ' ---------------------------------------------------------------------------
        ' Created   : 6/24/99
        ' ---------------------------------------------------------------------------

        Dim sNativeInfo As String = String.Empty

        Try

            ' Get periods
            bFloatingTestPeriod = CBool(goProfileIni.LoadData("Time Periods", "FloatingBacktest", True))
            ' Without saved values the backtest length is 250 and the forward-test length is 0.
            nBackTestPeriod = CInt(goProfileIni.LoadData("Time Periods", "LenBT", 250))
            nForwardTestPeriod = CInt(goProfileIni.LoadData("Time Periods", "LenFT", 0))

            Dim nPeriodicity As enuPeriodicity
            Dim nCompression As Short

            ' The stored integers convert implicitly to enuPeriodicity and Short; 4 and 1 apply
            ' when the keys are absent.
            nPeriodicity = goProfileIni.LoadData("Time Periods", "UpdatePeriodicity", 4)
            nCompression = goProfileIni.LoadData("Time Periods", "UpdateCompression", 1)

            oFixedPeriod = New CPeriod(nPeriodicity, nCompression)

            ' Both fixed dates default to the current moment, so on a fresh profile start and end
            ' are the same instant.
            dFixedStartDate = goProfileIni.LoadData("Time Periods", "FixedStartDate", Now)
            dFixedEndDate = goProfileIni.LoadData("Time Periods", "FixedEndDate", Now)

            ' Get total profit calculation method
            nProfitPerShare = CType(goProfileIni.LoadData("Profit Calculation", "CalculationMethod", CInt(enuCalculationMethod.nCMClosedGross)), enuCalculationMethod)
            ' The ! suffix makes these Single literals: 0.02 slippage and 0.01 for each side's
            ' commission when nothing is saved.
            fSlippage = goProfileIni.LoadData("Profit Calculation", "Slippage", 0.02!)
            fEntryCommission = goProfileIni.LoadData("Profit Calculation", "EntryCommission", 0.01!)
            fExitCommission = goProfileIni.LoadData("Profit Calculation", "ExitCommission", 0.01!)

            ' Load skip test open positions flag
            bDontOptimize = goProfileIni.LoadData("Time Periods", "DontTestOpenPositions", False)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try

    End Sub

    ''' <summary>
    ''' Writes the same sections and keys that LoadTestSettings reads; oFixedPeriod is dereferenced,
    ''' so it must not be Nothing.
    ''' </summary>
    Public Sub SaveTestSettings(bFloatingTestPeriod As Boolean, nBackTestPeriod As Integer, nForwardTestPeriod As Integer, oFixedPeriod As CPeriod, dFixedStartDate As Date, dFixedEndDate As Date, nProfitPerShare As enuCalculationMethod, fSlippage As Single, fEntryCommission As Single, fExitCommission As Single, bDontOptimize As Boolean)
        ' ---------------------------------------------------------------------------
        ' Created   : 6/24/99
        ' ---------------------------------------------------------------------------

        Dim sNativeInfo As String = String.Empty

        Try

            ' Save periods
            goProfileIni.SaveData("Time Periods", "FloatingBacktest", bFloatingTestPeriod)
            goProfileIni.SaveData("Time Periods", "LenBT", nBackTestPeriod)
            goProfileIni.SaveData("Time Periods", "LenFT", nForwardTestPeriod)

            ' Save interval
            goProfileIni.SaveData("Time Periods", "UpdatePeriodicity", CInt(oFixedPeriod.Periodicity))
            ' Periodicity and Compression are stored as Integers so LoadTestSettings can read them
            ' back through its integer defaults.
            goProfileIni.SaveData("Time Periods", "UpdateCompression", CInt(oFixedPeriod.Compression))

            ' Save fixed start/end dates
            goProfileIni.SaveData("Time Periods", "FixedStartDate", dFixedStartDate)
            goProfileIni.SaveData("Time Periods", "FixedEndDate", dFixedEndDate)

            ' Save total profit calculation method
            goProfileIni.SaveData("Profit Calculation", "CalculationMethod", CInt(nProfitPerShare))
            goProfileIni.SaveData("Profit Calculation", "Slippage", fSlippage)
            goProfileIni.SaveData("Profit Calculation", "EntryCommission", fEntryCommission)
            goProfileIni.SaveData("Profit Calculation", "ExitCommission", fExitCommission)

            ' Save skip test open positions flag
            goProfileIni.SaveData("Time Periods", "DontTestOpenPositions", bDontOptimize)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try

    End Sub

    ''' <summary>
    ''' The getter clamps a future value to Now and also writes the clamp back to mdChangedBackTest;
    ''' for example, a value set one hour ahead reads back as the current time.
    ''' </summary>
    Public Property ChangedBackTest() As Date
        Get
            Dim sNativeInfo As String = String.Empty

            Try

                If mdChangedBackTest > Now Then mdChangedBackTest = Now

                ChangedBackTest = mdChangedBackTest

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

            End Try

        End Get
        Set(dValue As Date)
            mdChangedBackTest = dValue
        End Set
    End Property

    ''' <summary>
    ''' Reads straight from the INI on every Get with no caching; the setter saves immediately and,
    ''' unlike the getter, has no Try around it.
    ''' </summary>
    Public Property DateTestPeriod() As Date
        Get
            Dim sNativeInfo As String = String.Empty

            Try

                DateTestPeriod = goProfileIni.LoadData(INI_SECT_TODO, INI_ITEM_DATE_TEST_PERIOD, Date.MinValue)

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

            End Try

        End Get
        Set(dValue As Date)
            goProfileIni.SaveData(INI_SECT_TODO, INI_ITEM_DATE_TEST_PERIOD, dValue)

        End Set
    End Property

    ''' <summary>
    ''' Reload re-reads the INI so later LoadData calls see changes made outside this object; it is
    ''' skipped if the profile object was never created.
    ''' </summary>
    Public Sub RefreshProfile()
        Dim sNativeInfo As String = String.Empty

        Try

            If goProfileIni Is Nothing = False Then
                goProfileIni.Reload()
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try

    End Sub

    Public Overrides Function Name() As String
        Dim sNativeInfo As String = String.Empty

        Try

            ' GetType().ToString gives the full namespace-qualified name of the runtime type, so a
            ' derived class reports its own name.
            Name = Me.GetType().ToString

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try

    End Function

    Public Overrides Function Description() As String
        Dim sNativeInfo As String = String.Empty

        Try

            Description = "Manages multiple strategies."

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try

    End Function

    Public Overrides Function LongDescription() As String
        Dim sNativeInfo As String = String.Empty

        Try

            LongDescription = "Manages multiple strategies, able to determine the best strategy."

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try

    End Function

    Public Overrides ReadOnly Property Symbol() As String
        Get
            Dim sNativeInfo As String = String.Empty

            Try

                ' The manager is not tied to a single symbol, so it reports an empty symbol and a
                ' time frame of 0.
                Symbol = ""

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property Timeframe() As Integer
        Get
            Dim sNativeInfo As String = String.Empty

            Try

                Timeframe = 0

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

            End Try

        End Get
    End Property

    ''' <summary>
    ''' Fixed capability flags: the manager accepts one connection and reports no tracks, vote or
    ''' filters of its own.
    ''' </summary>
    Public Overrides ReadOnly Property AcceptsMultipleConnections() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try

                AcceptsMultipleConnections = False

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property HasTracks() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try

                HasTracks = False

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property HasVote() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try

                HasVote = False

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property HasFilters() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try

                HasFilters = False

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

            End Try

        End Get
    End Property

    ''' <summary>
    ''' CanTrain from any strategy returns at once; otherwise DontTrain is kept if any strategy
    ''' reports it, and with no strategies the result is the enum's zero value.
    ''' </summary>
    Public Overrides ReadOnly Property Trainable() As enuAITrain
        Get
            Dim nTrainable As enuAITrain
            Dim oStrategy As CStrategyMain
            Dim sNativeInfo As String = String.Empty

            Try

                For Each oStrategy In mcolStrategies.Values
                    If oStrategy.Trainable = enuAITrain.CanTrain Then
                        Trainable = enuAITrain.CanTrain
                        Exit Property
                    ElseIf oStrategy.Trainable = enuAITrain.DontTrain Then
                        nTrainable = enuAITrain.DontTrain
                    End If
                Next

                Trainable = nTrainable

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property Dirty() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try

                ' Or evaluates both operands, so moVote and moRanking must both exist; either one
                ' being dirty makes the manager dirty.
                Dirty = moVote.Dirty Or moRanking.Dirty

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

            End Try

        End Get
    End Property

    ''' <summary>
    ''' Returns the latest date among the manager's own mdSettingsDate and each strategy's
    ''' SettingsDate; if one strategy was changed after the manager, that strategy's date is
    ''' returned.
    ''' </summary>
    Public Overrides ReadOnly Property SettingsDate() As Date Implements IStrategyManager.SettingsDate
        Get
            Dim oStrategy As CStrategyMain
            Dim dDate As Date
            Dim sNativeInfo As String = String.Empty

            Try

                dDate = mdSettingsDate

                For Each oStrategy In mcolStrategies.Values
                    If oStrategy.SettingsDate > dDate Then dDate = oStrategy.SettingsDate
                Next

                SettingsDate = dDate

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

            End Try

        End Get
    End Property

    ''' <summary>
    ''' True only when every strategy reports mechanical exits; the first strategy that does not
    ''' stops the scan, and an empty strategy collection gives True.
    ''' </summary>
    Public Overrides Function MechanicalExits() As Boolean
        Dim oStrategy As CStrategyMain
        Dim bMechanicalExits As Boolean
        Dim sNativeInfo As String = String.Empty

        Try

            bMechanicalExits = True

            For Each oStrategy In mcolStrategies.Values
                If Not oStrategy.MechanicalExits Then
                    bMechanicalExits = False
                    Exit For
                End If
            Next

            MechanicalExits = bMechanicalExits

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try

    End Function

End Class
