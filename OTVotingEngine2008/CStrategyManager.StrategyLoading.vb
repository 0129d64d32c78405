' Scans the Strategies folder, opens each enabled strategy database through both DAO and OLE DB,
' validates its systems, then adds and compiles it, and disables or cleans the scripts of the
' rest. LoadStrategies drives the whole reload: it remembers the previously loaded paths, resets
' state, runs LoadVerifyCompileStrategies, restores the best strategy, and optionally resolves
' each strategy's symbol into matSymbols. Per-timeframe enablement lives in
' "TimeFrameEnabled_<strategy>" sections kept in two places, the profile ini (goProfileIni) and
' the strategy file itself. UpdateTimeFrameEnabledData copies file values into the profile,
' LoadStrategyTimeFrames/GetAllTimeFrames read them back into arrays, and SaveStrategyTimeFrames
' writes a strategy's current choice back. mbLoadingStrategies is shared state that stops
' strategy-file writes while a load is in progress.
Option Strict Off
Option Explicit On

Imports System.IO
Imports JetOleDb
Imports System.Runtime.InteropServices
Imports AlbeTix
Imports OTUtility2008
Imports OTVBA2008
Imports OTLanguage2008
Imports System.Windows.Forms
Imports OTReportingEngine2008
Imports OTIndicators2008
Imports System.Runtime.Remoting


Partial Public Class CStrategyManager
    Inherits CStrategyBlockBase
    Implements IStrategyManager

    ''' <summary>
    ''' Collects every *.otp file in the Profiles folder as a full path and returns the count. The
    ''' array grows one slot per match through ReDim Preserve. With no match it is left as the
    ''' caller passed it and 0 is returned, so callers must loop on the returned count, not on the
    ''' array bounds.
    ''' </summary>
    Private Function GetAllProfileFilePaths(ByRef asPaths() As String) As Integer
        Dim sPath As String
        Dim nIndex As Integer

        sPath = Dir(AppPath & "\Profiles\*.otp", FileAttribute.Normal)
        nIndex = 0
        Do While Len(sPath) > 0
            ReDim Preserve asPaths(nIndex)
            asPaths(nIndex) = AppPath & "\Profiles\" & sPath
            nIndex = nIndex + 1
            sPath = Dir()
        Loop

        GetAllProfileFilePaths = nIndex
    End Function

    ''' <summary>
    ''' Returns False when the block's "&lt;id&gt;_Systems" table lists an enabled system that is
    ''' not in gcolAllSystems, and builds msBadSystemNames as "id: A, B" plus a line break. A
    ''' missing table counts as valid. Disabled or known systems never fail the check.
    ''' </summary>
    Private Function ValidateStrategy(ByVal sUniqueID As String, ByVal oConnection As CADOConnection, Optional ByVal bSilent As Boolean = False) As Boolean
        Dim sSystemName As String
        Dim sStrategy As String
        Dim oReader As OleDbDataReader
        Dim sSQL As String
        Dim nEnabled As Boolean
        Dim sSystem As String

        Try
            ' Cleared first, so the text only ever describes the block checked in this call.
            msBadSystemNames = ""

            ValidateStrategy = True

            If Not oConnection.TableExists(sUniqueID & "_Systems") Then
                Exit Function
            End If

            ' Doubling any "]" keeps an ID that contains a bracket from closing the quoted table
            ' name early.
            sSQL = "SELECT [Name], System, Enabled FROM [" & Replace(sUniqueID, "]", "]]") & "_Systems] ORDER BY Name ASC"

            oReader = oConnection.GetDataReaderEx(sSQL)
            Do While oReader.Read
                sSystemName = CStr(oReader.GetString(0))
                sSystem = oReader.GetString(1)
                If Not gcolAllSystems.ContainsKey(sSystem) Then
                    nEnabled = CBool(oReader.GetBoolean(2))
                    If nEnabled = True Then
                        ValidateStrategy = False
                        sStrategy = oConnection.Connection.DataSource.ToString
                        msBadSystemNames = msBadSystemNames & sSystemName & ", "
                        Log("[Info] System Missing: " & sSystemName & " is enabled in block(" & sUniqueID & ") of Strategy(" & sStrategy & ") can not be located.")
                    End If
                End If
            Loop

            If Not ValidateStrategy Then
                ' Removes the trailing ", " added after the last name. This only runs when at
                ' least one name was appended, so the length is at least 2.
                msBadSystemNames = Left(msBadSystemNames, msBadSystemNames.Length - 2)
                msBadSystemNames = sUniqueID & ": " & msBadSystemNames & vbCrLf
            End If

            oReader.Close()
            oReader = Nothing

            Exit Function
        Catch ex As Exception
            Log("ValidateStrategy failure: sUniqueID = " & sUniqueID & "  Message: " & ex.Message)
            ' The reader is closed before rethrowing so the connection is not left with an open
            ' reader.
            If oReader IsNot Nothing Then oReader.Close()
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Like GetAllProfileFilePaths, but skips strategies whose file name, without extension,
    ''' exceeds 34 characters and logs them. The slot is reserved before the length check, so a
    ''' skipped file can leave an unused trailing entry; only the first returned-count entries are
    ''' valid. Example: a.ots and a 40-character name give an array of length 2 and a count of 1.
    ''' </summary>
    Private Function GetAllStrategyFilePaths(ByRef asPaths() As String) As Integer
        Dim sPath As String
        Dim nIndex As Integer
        Dim sFileName As String

        sPath = Dir(AppPath & "\Strategies\*.ots", FileAttribute.Normal)
        nIndex = 0
        Do While Len(sPath) > 0
            ReDim Preserve asPaths(nIndex)

            sFileName = System.IO.Path.GetFileNameWithoutExtension(sPath)

            If Len(sFileName) > 34 Then
                Log(TL("Strategy name is too long. Limit to %1 characters. Ignoring strategy %2", 34, sFileName))
            Else
                asPaths(nIndex) = AppPath & "\Strategies\" & sPath
                nIndex = nIndex + 1
            End If
            sPath = Dir()
        Loop

        GetAllStrategyFilePaths = nIndex
    End Function

    ''' <summary>
    ''' Copies each key of the strategy file's "TimeFrameEnabled_&lt;strategy&gt;" section into the
    ''' profile ini, writing only values that differ. Keys present only in the profile are left
    ''' untouched. If the file has no such section, nothing is copied.
    ''' </summary>
    Private Sub UpdateTimeFrameEnabledData(ByVal sStrategy As String, ByVal oDB As dao.Database)
        Dim bTimeFrameEnabled As Boolean
        Dim oFile As CIni
        Dim col1 As SortedList
        Dim i As Integer
        Dim bExistTimeFrameSection As Boolean

        ' The ini wrapper is built over the already open DAO database, so it reads the strategy
        ' file's own ini data.
        oFile = New CIni(oDB.Name, "INI", "", oDB)
        bExistTimeFrameSection = IsExistTimeFrameSectionStrategy(oFile, sStrategy)
        If bExistTimeFrameSection Then
            Call oFile.GetItemListInSection("TimeFrameEnabled_" & sStrategy, col1)

            For i = 0 To col1.Count - 1
                bTimeFrameEnabled = oFile.LoadData("TimeFrameEnabled_" & sStrategy, CStr(col1.GetKey(i)), False)
                If bTimeFrameEnabled <> goProfileIni.LoadData("TimeFrameEnabled_" & sStrategy, CStr(col1.GetKey(i)), False) Then
                    Call goProfileIni.SaveData("TimeFrameEnabled_" & sStrategy, CStr(col1.GetKey(i)), bTimeFrameEnabled)
                End If
            Next i
        End If
        Call oFile.Dispose()
        oFile = Nothing
    End Sub

    ''' <summary>
    ''' Renames a file by appending ".ContainSystemNotFound". If that target already exists, the
    ''' method first calls itself on the target, so older copies are pushed down a chain. Example:
    ''' with x.ots and x.ots.ContainSystemNotFound both present, the second becomes
    ''' x.ots.ContainSystemNotFound.ContainSystemNotFound before x.ots is moved.
    ''' </summary>
    Private Sub FileAddExtension_ContainSystemNotFound(ByVal sOrigFile As String)
        Dim sNewFile As String
        Dim sPath As String

        sNewFile = sOrigFile & ".ContainSystemNotFound"
        sPath = Dir(sOrigFile, FileAttribute.Normal)
        If Len(sPath) > 0 Then
            FileAddExtension_ContainSystemNotFound(sNewFile)
            File.Move(sOrigFile, sNewFile)
        End If
    End Sub

    ''' <summary>
    ''' Core of a reload. For each strategy file it either validates, adds and compiles it into
    ''' colStrategies (keyed by file name), or disables it and cleans its scripts.
    ''' colValidStrategies holds paths already known to be valid, so those skip the system check.
    ''' nStep records progress so the catch log shows which step failed.
    ''' </summary>
    Private Sub LoadVerifyCompileStrategies(ByVal sBestStrategy As String, ByRef colValidStrategies As ArrayList, ByRef colStrategies As SortedList)
        Dim sBestStrategyName As String
        Dim asPaths() As String
        Dim nIndex As Integer
        Dim nCount As Integer

        Dim sName As String
        Dim sPath As String
        Dim nStep As Integer

        Dim bValid As Boolean

        Dim oADO As OleDbConnection
        Dim oDB As dao.Database

        Dim bAdded As Boolean
        Dim oStrategy As CStrategyMain

        sName = ""

        Try
            nStep = 1
            nCount = GetAllStrategyFilePaths(asPaths)
            For nIndex = 0 To nCount - 1
                sPath = asPaths(nIndex)

                nStep = 2
                sName = Path.GetFileNameWithoutExtension(sPath)

                ' Without a DAO engine no file can be opened, so the rest of the scan is abandoned
                ' silently.
                If goDBEngine Is Nothing Then Exit Sub

                nStep = 3
                If IsStrategyEnabled(sName) Then

                    nStep = 4
                    oDB = goDBEngine.OpenDatabase(sPath, False, False)

                    ' A second, OLE DB connection to the same file is opened alongside DAO because
                    ' validation, AddStrategy and settings loading take both. Share Deny None lets
                    ' the two coexist on one file.
                    oADO = New OleDbConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";" & _
                    "Jet OLEDB:Engine Type=5;" & _
                    "Jet OLEDB:Compact Without Replica Repair=False;" & _
                    "Jet OLEDB:Create System Database=False;" & _
                    "Jet OLEDB:Database Locking Mode=1;" & _
                    "Jet OLEDB:Don't Copy Locale on Compact=False;" & _
                    "Jet OLEDB:Encrypt Database=False;" & _
                    "Jet OLEDB:Global Bulk Transactions=1;" & _
                    "Jet OLEDB:Global Partial Bulk Ops=2;" & _
                    "Jet OLEDB:Registry Path=;" & _
                    "Jet OLEDB:SFP=False;" & _
                    "Jet OLEDB:System database=;" & _
                    "Extended Properties=;" & _
                    "Mode=Share Deny None;" & _
                    "Persist Security Info=False;" & _
                    "Data Source=" & oDB.Name)

                    oADO.Open()

                    If Not colValidStrategies.Contains(sPath) Then
                        nStep = 5
                        bValid = ValidateStrategySystems(sPath, "", False, oDB, oADO)
                    Else
                        bValid = True
                    End If

                    If bValid Then
                        nStep = 6
                        ' Profile timeframe flags are refreshed from the file before AddStrategy,
                        ' so the new strategy sees the file's values.
                        Call UpdateTimeFrameEnabledData(sName, oDB)

                        nStep = 7
                        oStrategy = AddStrategy(sPath, oDB, oADO)

                        Call colStrategies.Add(sName, oStrategy)

                        If StrComp(sName, sBestStrategy, vbTextCompare) = 0 Then
                            sBestStrategyName = sBestStrategy
                        End If

                        nStep = 8
                        Call oStrategy.CompileStrategy(sName)
                    End If

                    ' Both connections are closed on every path through the loop, valid or not,
                    ' before the disable step touches the strategy.
                    oADO.Close()
                    oADO.Dispose()
                    oADO = Nothing

                    oDB.Close()
                    oDB = Nothing

                    If Not bValid Then
                        nStep = 9
                        CleanStrategyScripts(sName)

                        nStep = 10
                        DisableStrategy(sName)
                        Log("[Info] Disabled strategy: " & sName)
                    End If

                Else
                    ' Disabled strategies are not loaded, but their compiled scripts are still
                    ' removed.
                    nStep = 11
                    CleanStrategyScripts(sName)
                End If
            Next nIndex

        Catch ex As Exception
            Log("LoadVerifyCompileStrategies failure. Step=" & CStr(nStep) & vbCrLf & vbTab & "Strategy=" & sName & _
                ", BestStrategy Saved=" & sBestStrategy & ", BestStrategy Current=" & BestStrategy & vbCrLf & _
                vbTab & "oDB-" & If(oDB Is Nothing, "", oDB.Name) & vbTab & "ADO-" & If(oADO Is Nothing, "", oADO.ConnectionString))
            ' Connections are closed here too because an exception skips the in-loop close; the
            ' exception is then rethrown to LoadStrategies.
            If oADO IsNot Nothing Then
                oADO.Close()
                oADO.Dispose()
            End If
            If oDB IsNot Nothing Then oDB.Close()
            Throw ex

        End Try
    End Sub


#Region " OTUtilty Interfaces "

    ''' <summary>
    ''' Reloads all strategies for a profile and returns the text for unresolved symbols, or an
    ''' empty value when none is found or symbol checking is off. An inner handler logs the step and
    ''' rethrows. The outer handler catches only what FilterNativeException accepts, and after
    ''' logging that, the function returns Nothing.
    ''' </summary>
    Public Function LoadStrategies(ByVal sProfilePath As String, ByVal nProfileMode As enuProfileMode, ByVal oSymbol As INSSymbol, ByVal bValidateStrategySymbols As Boolean) As String Implements IStrategyManager.LoadStrategies
        Dim sbError As String = String.Empty
        Try
            Dim colValidStrategies As New SortedList
            Dim colValidStrategieNames As ArrayList
            Dim nIndex As Integer
            Dim oStrategy As CStrategyBlockBase
            Dim sName As String
            Dim oTmpSymbol As INSSymbol
            Dim tConfirmSymbol As tSymbol
            Dim sSymbol As String
            Dim sInvalidSymbols As String
            Dim sTemp As String
            Dim trRecords() As TypeStrategyRecord  ' Original loading of strategies.
            Dim oGoldLinkInfo As CGoldLinkInfo
            Dim sBestStrategyName As String = ""
            Dim sSaveBestStrategy As String = ""
            Dim sBadSystemNames As String
            Dim nStep As Integer
            Dim sCurStrategy As String
            Dim sCurDemo As String
            Dim sCurReal As String
            Dim bContinue As Boolean

            ' Init
            bContinue = True

            Try
                gbCacheExits = False
                nStep = 1
                mbLoadingStrategies = True

                ' Keys of the current collection are copied before Reset so the earlier valid
                ' strategies can bypass revalidation later. They are used as file paths in the
                ' next steps.
                colValidStrategieNames = New ArrayList

                For nIndex = 0 To mcolStrategies.Count - 1
                    colValidStrategieNames.Add(mcolStrategies.GetKey(nIndex))
                Next nIndex

                ' Shared flags are set first: mbLoadingStrategies makes SaveStrategyTimeFrames
                ' skip strategy-file writes during the load.
                Call Reset()

                nStep = 2
                msProfilePath = sProfilePath
                msProfileName = Path.GetFileNameWithoutExtension(sProfilePath)

                nStep = 3
                sBestStrategyName = goProfileIni.LoadData("General", "BestStrategy", "")
                sSaveBestStrategy = ""

                mdChangedBackTest = DateTestPeriod


                nStep = 4
                ' Walks backwards so RemoveAt does not shift entries still to be visited;
                ' remembered files no longer on disk are dropped.
                For nIndex = colValidStrategieNames.Count - 1 To 0 Step -1
                    Dim sTestName As String = Dir(CStr(colValidStrategieNames.Item(nIndex)), FileAttribute.Normal)
                    If sTestName.Length = 0 Then
                        colValidStrategieNames.RemoveAt(nIndex)
                    End If
                Next

                nStep = 5
                Call GetStrategiesInfo(trRecords)

                Call LoadVerifyCompileStrategies(sBestStrategyName, colValidStrategieNames, colValidStrategies)
                ' The saved best strategy is kept only if it actually loaded; otherwise
                ' BestStrategy is set to an empty string.
                For nIndex = 0 To colValidStrategies.Count - 1
                    If StrComp(CStr(colValidStrategies.GetKey(nIndex)), sBestStrategyName, vbTextCompare) = 0 Then
                        sSaveBestStrategy = sBestStrategyName
                    End If
                Next nIndex
                Call colValidStrategieNames.Clear()

                nStep = 6
                ' Applies profile settings to the manager itself. With an empty path, timeframe
                ' enablement is not loaded for it.
                Call InitStrategy(Me, "")

                mbLoadingStrategies = False

                nStep = 7
                BestStrategy = sSaveBestStrategy

                ' Do we need to validate Strategy Symbols
                If bValidateStrategySymbols Then
                    nStep = 8

                    For nIndex = 0 To colValidStrategies.Count - 1
                        nStep = 9
                        oStrategy = colValidStrategies.GetByIndex(nIndex)

                        nStep = 10
                        sName = DirectCast(colValidStrategies.GetKey(nIndex), String)

                        sSymbol = oStrategy.Symbol
                        nStep = 11
                        If Len(sSymbol) > 0 Then
                            ' Symbols found inside this list text, such as "$SECTOR", are treated
                            ' as generic and are not resolved.
                            If InStr("|$INDEX|$SECTOR|$GROUP|$SUBGROUP|", sSymbol, vbTextCompare) <= 0 Then
                                nStep = 12
                                ' matSymbols gains one entry per checked strategy symbol, with
                                ' mnNumSymbols as the next free index.
                                ReDim Preserve matSymbols(mnNumSymbols)
                                tConfirmSymbol.sSymbol = ""
                                tConfirmSymbol.nSymbolType = -1
                                oTmpSymbol = oSymbol.GetConfirmSymbol(sSymbol, "", "", -1, tConfirmSymbol, True)

                                ' An unresolved symbol is still recorded, with blank country and
                                ' exchange and type -1, and a message line is added.
                                If oTmpSymbol Is Nothing Then
                                    sInvalidSymbols = sInvalidSymbols & TL("The strategy '%1' uses symbol '%2' which is not in your profile!\n", sName, sSymbol)
                                    matSymbols(mnNumSymbols).sSymbol = sSymbol
                                    matSymbols(mnNumSymbols).sCountry = ""
                                    matSymbols(mnNumSymbols).sExchange = ""
                                    matSymbols(mnNumSymbols).nSymbolType = -1
                                Else
                                    matSymbols(mnNumSymbols).sSymbol = oTmpSymbol.Symbol
                                    matSymbols(mnNumSymbols).sCountry = oTmpSymbol.Country
                                    matSymbols(mnNumSymbols).sExchange = oTmpSymbol.Exchange
                                    matSymbols(mnNumSymbols).nSymbolType = oTmpSymbol.SymbolType
                                End If

                                mnNumSymbols = mnNumSymbols + 1
                            End If
                        End If
                        nStep = 13
                    Next nIndex

                    nStep = 14
                    ' The advice text is added once, after all strategy lines, and only if at
                    ' least one symbol failed.
                    If Len(sInvalidSymbols) > 0 Then
                        sInvalidSymbols = sInvalidSymbols & TL("Add this symbol to your profile. Make also sure this (index) symbol is supported by your data vendor. \nIf you use a different index symbol, you will need to modify the symbol inside the strategy.")
                    End If


                End If

                Return sInvalidSymbols

            Catch ex As Exception
                Log("LoadStrategies failure. Step=" & CStr(nStep) & vbCrLf & vbTab & "Strategy=" & sName & _
                    ", BestStrategy Saved=" & sBestStrategyName & ", BestStrategy Current=" & BestStrategy & _
                    "Error: " & ex.Message)
                Throw ex

            End Try
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sbError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sbError, False)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Deletes the strategy's VBA project scripts. Returns True on success. After a filtered native
    ''' exception it logs it and returns False.
    ''' </summary>
    Public Function CleanStrategyScripts(ByVal sStrategy As String) As Boolean
        Dim sbError As String = String.Empty
        Try
            Call CIDE.DeleteProjectScripts(enuVBACompileProject.vbcpStrategy, sStrategy)
            Return True
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sbError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sbError, False)
        End Try
    End Function

    ' Init strategy's parameters.
    Public Sub InitStrategy(ByVal oStrategy As CStrategyBlockBase, sStrategyPath As String)
        ' Convenience overload with no open databases; LoadSettings receives Nothing for both.
        Dim sbError As String = String.Empty
        Try
            InitStrategy(oStrategy, sStrategyPath, Nothing, Nothing)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sbError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sbError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the UniqueID from the database or path file name, loads settings against the profile
    ''' and its results file, then gives the strategy every manager period. Only when a path is
    ''' given does it also apply the stored enabled subset. Example: LoadStrategies passes Me and an
    ''' empty path, so only the settings and the full period list are set.
    ''' </summary>
    Public Sub InitStrategy(ByVal oStrategy As CStrategyBlockBase, sStrategyPath As String, ByVal oDB As dao.Database, ByVal oADOConn As OleDbConnection)
        Dim sbError As String = String.Empty

        Dim anCompression() As Short
        Dim anPeriodicity() As enuPeriodicity
        Dim nTimeFrames As Integer


        Dim bAll As Boolean
        Dim anEnabledPeriodicity() As enuPeriodicity
        Dim anEnabledCompression() As Short
        Dim sDBName As String
        Dim nCount As Integer
        Dim oPeriod As CPeriod

        Try

            If oDB Is Nothing Then
                sDBName = sStrategyPath
            Else
                sDBName = oDB.Name
            End If
            ' With no database and an empty path, the existing UniqueID is kept.
            If sDBName.Length > 0 Then
                oStrategy.UniqueID = Path.GetFileNameWithoutExtension(sDBName)
            End If

            Call oStrategy.LoadSettings(sStrategyPath, msProfilePath,
                AppPath & "\Results\" & msProfileName & ".otr",
                "", oDB, oADOConn)

            Call CVotingEngineLib.ForceGCShared()


            ' Arrays follow the order of mcolPeriods.Values. With no periods they stay Nothing and
            ' a count of 0 is passed on.
            If mcolPeriods.Count > 0 Then
                ReDim anPeriodicity(mcolPeriods.Count - 1)
                ReDim anCompression(mcolPeriods.Count - 1)
                For Each oPeriod In mcolPeriods.Values
                    With oPeriod
                        anPeriodicity(nCount) = .Periodicity
                        anCompression(nCount) = .Compression
                        nCount += 1
                    End With
                Next
            End If

            oStrategy.SetTimeFrames(mcolPeriods.Count, anPeriodicity, anCompression)

            If Not sStrategyPath = "" Then
                nTimeFrames = LoadStrategyTimeFrames(oStrategy.UniqueID, bAll, anEnabledPeriodicity, anEnabledCompression)
                Call EnableStrategyTimeframes(oStrategy, bAll, nTimeFrames, anEnabledPeriodicity, anEnabledCompression)
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sbError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sbError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Sizes the output arrays to the period count and returns how many periods are enabled,
    ''' filling only that many leading entries. bRT becomes True when any period is real-time or
    ''' daily, and it serves as the default for the "ALL" flag.
    ''' </summary>
    Public Function LoadStrategyTimeFrames(ByVal sStrategy As String,
        ByRef bAll As Boolean,
        ByRef anPeriodicity() As enuPeriodicity,
        ByRef anCompression() As Short) As Integer

        Dim sbError As String = String.Empty
        Dim oPeriod As CPeriod
        Dim bRT As Boolean

        Try
            ' Set periodicities to be calculated
            If mcolPeriods.Count > 0 Then
                oPeriod = New CPeriod
                ReDim anPeriodicity(mcolPeriods.Count - 1)
                ReDim anCompression(mcolPeriods.Count - 1)
            End If

            ' Only the first matching period is needed to decide the default, hence the early
            ' exit.
            For Each oPeriod In mcolPeriods.Values
                If (oPeriod.Periodicity = enuPeriodicity.RealTime Or oPeriod.Periodicity = enuPeriodicity.Daily) Then
                    bRT = True
                    Exit For
                End If
            Next oPeriod

            Return GetAllTimeFrames(sStrategy, bRT, bAll, anPeriodicity, anCompression)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sbError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sbError, False)
        End Try
    End Function

    ''' <summary>
    ''' Reads the "ALL" flag, then one flag per period keyed by its Description. Intraday periods
    ''' default to enabled and all others to disabled when no value is stored. Example: three
    ''' periods with flags true, false, true return 2, with entries 0 and 1 filled and entry 2 left
    ''' at its default.
    ''' </summary>
    Private Function GetAllTimeFrames(ByVal sStrategy As String, ByVal bRT As Boolean, ByRef bALL As Boolean, ByRef anPeriodicity() As enuPeriodicity, ByRef anCompression() As Short) As Integer
        Dim oPeriod As CPeriod
        Dim bEnabled As Boolean
        Dim bIni As Boolean
        Dim nCount As Integer

        bALL = GetTimeFrameEnabled(sStrategy, "ALL", bRT)

        For Each oPeriod In mcolPeriods.Values
            With oPeriod
                Dim bValue As Boolean = (.Periodicity = enuPeriodicity.Intraday)
                bIni = GetTimeFrameEnabled(sStrategy, .Description, bValue)
                If (bIni = True) Then
                    anPeriodicity(nCount) = .Periodicity
                    anCompression(nCount) = .Compression
                    nCount += 1
                End If
            End With
        Next

        Return nCount
    End Function

    ''' <summary>
    ''' Synchronises stored flags with the strategy's current choice. The "ALL" flag and each period
    ''' are written only when the stored value differs. A period is written True when it is in the
    ''' enabled list, and False when it is not but was stored as enabled. The profile is always
    ''' updated. The strategy file is updated only outside a load, and the ini object exists only
    ''' then.
    ''' </summary>
    Public Sub SaveStrategyTimeFrames(ByVal oStrategy As CStrategyMain)
        Dim sbError As String = String.Empty
        Dim bEnable As Boolean
        Dim bFound As Boolean
        Dim nIndex As Integer
        Dim oPeriod As CPeriod
        Dim sStrategy As String
        Dim sIniPath As String
        Dim oIni As CIni
        Dim oPeriod2 As CPeriod
        Dim bEnabledIni As Boolean

        Try

            sStrategy = oStrategy.UniqueID
            sIniPath = AppPath & "\Strategies\" & sStrategy & ".ots"
            If Not mbLoadingStrategies Then
                oIni = New CIni(sIniPath, "INI", "")
            End If

            bEnabledIni = GetTimeFrameEnabled(sStrategy, "ALL", False)
            If (oStrategy.AllTimeframes <> bEnabledIni) Then
                Call SetTimeFrameEnabledProfile(sStrategy, "ALL", oStrategy.AllTimeframes)
                If Not mbLoadingStrategies Then
                    Call SetTimeFrameEnabledStrategy(oIni, sStrategy, "ALL", oStrategy.AllTimeframes)
                End If
            End If

            For Each oPeriod In mcolPeriods.Values
                With oPeriod
                    bFound = False
                    ' Periods match on both periodicity and compression; the description is used
                    ' only as the storage key.
                    For nIndex = 0 To oStrategy.NumEnabledTimeframes - 1
                        oPeriod2 = oStrategy.GetEnabledTimeframe(nIndex)
                        If (.Periodicity = oPeriod2.Periodicity And .Compression = oPeriod2.Compression) Then
                            bEnabledIni = GetTimeFrameEnabled(sStrategy, .Description, False)
                            If Not bEnabledIni Then
                                Call SetTimeFrameEnabledProfile(sStrategy, .Description, True)
                                If Not mbLoadingStrategies Then
                                    Call SetTimeFrameEnabledStrategy(oIni, sStrategy, .Description, True)
                                End If
                            End If
                            bFound = True
                            Exit For
                        End If
                    Next
                    If (bFound = False) Then
                        bEnabledIni = GetTimeFrameEnabled(sStrategy, .Description, False)
                        If (bEnabledIni = True) Then
                            Call SetTimeFrameEnabledProfile(sStrategy, .Description, False)
                            If Not mbLoadingStrategies Then
                                Call SetTimeFrameEnabledStrategy(oIni, sStrategy, .Description, False)
                            End If
                        End If
                    End If
                End With
            Next

            ' The disposal mirrors the creation condition above, since oIni is only created
            ' outside a load.
            If Not mbLoadingStrategies Then
                oIni.Dispose()
                oIni = Nothing
            End If

            Exit Sub
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sbError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sbError, False)
        End Try

    End Sub

    ''' <summary>
    ''' Writes one flag to the profile ini's "TimeFrameEnabled_&lt;strategy&gt;" section.
    ''' </summary>
    Public Sub SetTimeFrameEnabledProfile(ByVal sStrategy As String, ByVal sDescription As String, ByVal bEnable As Boolean)
        Dim sbError As String = String.Empty
        Try
            Call goProfileIni.SaveData("TimeFrameEnabled_" & sStrategy, sDescription, bEnable)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sbError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sbError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one flag to the given strategy-file ini. The caller owns and disposes that object.
    ''' </summary>
    Public Sub SetTimeFrameEnabledStrategy(ByVal oIni As CIni, ByVal sStrategy As String, ByVal sDescription As String, ByVal bEnable As Boolean)
        Dim sbError As String = String.Empty
        Try
            Call oIni.SaveData("TimeFrameEnabled_" & sStrategy, sDescription, bEnable)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sbError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sbError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the strategy file by its name under the Strategies folder only to test for one key,
    ''' then disposes it.
    ''' </summary>
    Private Function IsExistTimeFrameItem(ByVal sStrategy As String, ByVal sItem As String) As Boolean
        Dim sIniPath As String
        Dim oIni As CIni
        Dim blnResult As Boolean
        sIniPath = AppPath & "\Strategies\" & sStrategy & ".ots"
        oIni = New CIni(sIniPath, "INI", "")
        blnResult = oIni.IsExistData("TimeFrameEnabled_" & sStrategy, sItem)
        oIni.Dispose()
        Return (blnResult)
    End Function

    Private Function IsExistTimeFrameSectionStrategy(ByVal oIni As CIni, ByVal sStrategy As String) As Boolean
        IsExistTimeFrameSectionStrategy = (oIni.IsExistSection("TimeFrameEnabled_" & sStrategy))
    End Function

    Private Function IsExistTimeFrameSectionProfile(ByVal sStrategy As String) As Boolean
        IsExistTimeFrameSectionProfile = (goProfileIni.IsExistSection("TimeFrameEnabled_" & sStrategy))
    End Function

End Class
