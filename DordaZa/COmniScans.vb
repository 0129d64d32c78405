' Exposes the OmniScan list and scan features to COM clients through the IOmniScans interface. It
' acts as a thin layer over shared module objects such as goDBCD, goSymbolListManager,
' goFundamentalScans, goTechnicalScans and goOneHistoryFile. Initialize must run first: it closes
' any earlier session, sets the shared profile, country and symbol type globals, decides
' installation and entitlement, and starts the scan engine. UpdateLists runs a batch re-analysis
' of symbol lists under a progress form; the form, its callbacks and the cancel flag live in
' instance fields. Each public member wraps its work in a filtered Catch; when
' FilterNativeException accepts the exception, the member logs it and then returns its result
' type's default.
Option Strict On
Option Explicit On

Imports AlbeTix
Imports OTUtility2008
Imports AlbeTix.modLocalize
Imports AlbeTix.enuSymbolType

''' <summary>
''' The ComClass attribute takes its class, interface and events identities from the three constants
''' below, so COM registration of this class depends on those values staying fixed.
''' </summary>
<ComClass(COmniScans.ClassId, COmniScans.InterfaceId, COmniScans.EventsId)> _
Public Class COmniScans
    Implements AlbeTix.IOmniScans

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "ADCA93A1-8E6B-4BD8-87BB-69BB563A9A0E"
    Public Const InterfaceId As String = "30170CD8-E9F9-4210-8FD2-236C19E1E7AE"
    Public Const EventsId As String = "27FF48E3-FC1F-48C9-BA13-EEA2205F02FD"
#End Region

#Region "Initialization / Termination"
    ''' <summary>
    ''' Builds a fresh session. Terminate runs first, so a second call releases the earlier scan
    ''' engine before the globals are overwritten. gsCountry and gnSymbolType must be set before
    ''' Me.IsInstalled, because that property reads them to pick the symbols database. A
    ''' just-installed database counts as entitled without any check; otherwise pending INI
    ''' entitlement overrides are applied and then the database is asked. mbInitialized becomes True
    ''' even when OmniScan is missing or its start fails; it stays False only when an exception is
    ''' caught.
    ''' </summary>
    Public Sub Initialize(ByVal sProfileDatabase As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByVal bMaintenance As Boolean) Implements AlbeTix.IOmniScans.Initialize
        Dim sEnvironmentInfo As String = ""

        Try
            ' Terminate exits at once when nothing was initialized, so this call is harmless on
            ' first use.
            Terminate()

            gsProfileDatabase = sProfileDatabase
            gsCountry = "US"
            gnSymbolType = nSymbolType

            ' Runs before any use of goDBCD below.
            InitializeDataGlobals(bMaintenance)

            gbOmniScanInstalled = Me.IsInstalled
            If gbOmniScanInstalled Then
                Dim oDB As CClientDatabase

                ' The database is looked up with the literal "US" rather than gsCountry. Both are
                ' "US" at this point and the symbol type is the same, so oDB is the database
                ' Me.IsInstalled just examined.
                oDB = goDBCD.GetSymbolsDatabase("US", nSymbolType)
                If JustInstalled(oDB) Then
                    gbOmniScanEntitled = True
                Else
                    ' Runs before the entitlement query, so an override stored in the INI file is
                    ' written into the database and then read back on the next line.
                    ChangeEntitlementsSettings()
                    gbOmniScanEntitled = oDB.IsEntitledForOmniScan(GetOmniScanProductName())
                End If
                ' Set to True before the engine starts, so a throw from InitializeOmniScans still
                ' leaves IsCorrupted reporting the failed start; only a True result clears it.
                mbIsCorrupted = True
                If InitializeOmniScans(nSymbolType, True, True, bMaintenance) Then
                    mbIsCorrupted = False
                Else
                    'unplug
                    gbOmniScanInstalled = False
                    gbOmniScanEntitled = False
                    ' Resetting the stock fundamentals date to the sentinel makes the first
                    ' condition of JustInstalled true again for that database. A later Initialize
                    ' can then treat the database as freshly installed if its history dates also
                    ' match.
                    goDBCD.FundamentalsDate("US", enuSymbolType.enuStock) = #1/1/1900#
                End If
            Else
                gbOmniScanEntitled = False
            End If

            mbInitialized = True

        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            ' The text FilterNativeException leaves in sEnvironmentInfo is appended to the stack
            ' trace before logging. If the filter rejects the exception, it propagates to the
            ' caller instead.
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Releases the engine only when a session is active. mbInitialized is cleared only after
    ''' TerminateOmniScans returns, so a throw there leaves the flag set and a later call tries
    ''' again.
    ''' </summary>
    Public Sub Terminate() Implements AlbeTix.IOmniScans.Terminate
        Dim sEnvironmentInfo As String = ""

        Try
            If Not mbInitialized Then Exit Sub

            TerminateOmniScans()
            mbInitialized = False

        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Sub
#End Region

#Region "Implementation Of IOmniScans"
    ''' <summary>
    ''' Re-analyzes symbol lists under a modeless progress form and returns whether at least one
    ''' list analyzed successfully. The overall bar moves to 5 once the callbacks are hooked and to
    ''' 10 once the technical scans are ready. AnalyzeSymbolLists then adds up to 90 more, ending at
    ''' 100. When not entitled, the method returns False without showing any UI.
    ''' </summary>
    Public Function UpdateLists(ByVal nSymbolType As AlbeTix.enuSymbolType, ByVal bTechnical As Boolean, ByVal bFundamental As Boolean, ByVal bSelectedOnly As Boolean) As Boolean Implements AlbeTix.IOmniScans.UpdateLists
        Dim sEnvironmentInfo As String = ""
        Dim bSuccess As Boolean

        Try
            'if omni-scan is not active return
            If Not gbOmniScanEntitled Then Return False

            mbUserAbort = False
            ' mfrmStatus must be assigned before the history file callbacks are registered,
            ' because OnFileStatus, OnFileProgress and EnableCancel do nothing while it is
            ' Nothing.
            mfrmStatus = New frmBatchDownload

            Try
                With mfrmStatus
                    SetParent(.Handle, gnAppWindow)
                    ' Pressing cancel calls AbortListsUpdate, which sets mbUserAbort;
                    ' ProcessIsCancelled reports that flag to goOneHistoryFile.
                    .Initialize(TL("OmniScan Update"), New frmBatchDownload.DelegateCancel(AddressOf AbortListsUpdate))
                    CenterWindow(.Handle, gnAppWindow, True)
                    MoveToLeftOfFL(gnFLAppWindow, .Handle)
                    .Show()
                    .Refresh()
                End With

                mfrmStatus.SetStatusMessage(TL("Updating OmniScan Lists..."))
                mfrmStatus.SetProgressFile(0)

                'initialize file status/progress event handlers
                goOneHistoryFile.InitializeStatus(AddressOf OnFileStatus, AddressOf OnFileProgress, AddressOf ProcessIsCancelled, AddressOf EnableCancel)
                ' From here on, goOneHistoryFile sends its status text, progress, cancel checks
                ' and cancel-button state through the four private handlers near the end of this
                ' class.
                mfrmStatus.SetProgressOverall(5)

                ' Technical scans are started on demand here, so technical list analysis finds
                ' them ready.
                If Not goTechnicalScans.IsInitialized Then goTechnicalScans.Initialize()
                mfrmStatus.SetProgressOverall(10)
                ' The list analysis checks frmStatus.Cancelled between lists, while the history
                ' file polls mbUserAbort through ProcessIsCancelled.
                bSuccess = AnalyzeSymbolLists(nSymbolType, bSelectedOnly, bTechnical, bFundamental, True, Nothing, 90, mfrmStatus)
                ' Reloads the OmniScans control, when one exists, so it shows the new results.
                If gctlOmniScans IsNot Nothing Then gctlOmniScans.Reload()

                Return bSuccess
            Finally
                ' Runs on success, on early Return and on exceptions. Clearing mfrmStatus turns
                ' the file callbacks into no-ops for any later history-file activity.
                mfrmStatus.Terminate()
                mfrmStatus = Nothing
            End Try
        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the current clock time on each call rather than a stored update time.
    ''' </summary>
    Public Function FieldsLastUpdated() As DateTime Implements AlbeTix.IOmniScans.FieldsLastUpdated
        Dim sEnvironmentInfo As String = ""

        Try
            Return DateTime.Now

        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Passes straight through to goFundamentalScans, which fills atFields; the count it returns is
    ''' forwarded unchanged.
    ''' </summary>
    Public Function GetFields(ByRef atFields() As TypeOmniField) As Integer
        Dim sEnvironmentInfo As String = ""

        Try
            Return goFundamentalScans.GetFields(atFields)

        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' The four SQL getters return an empty string until Initialize has completed. Of them, only
    ''' this one hands the DAO database on to the list manager.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Function GetScanListsAnalyzedSQL(ByVal dbProfile As DAO.Database) As String Implements AlbeTix.IOmniScans.GetScanListsAnalyzedSQL
        Dim sEnvironmentInfo As String = ""

        Try
            If Not mbInitialized Then Return ""
            Return goSymbolListManager.GetScanListsAnalyzedSQL(dbProfile)

        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Function

    <CLSCompliant(False)> _
    Public Function GetStaticListsAnalyzedSQL(ByVal dbProfile As DAO.Database) As String Implements AlbeTix.IOmniScans.GetStaticListsAnalyzedSQL
        Dim sEnvironmentInfo As String = ""

        Try
            If Not mbInitialized Then Return ""
            Return goSymbolListManager.GetStaticListsAnalyzedSQL()

        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Function

    <CLSCompliant(False)> _
    Public Function GetCustomGroupsAnalyzedSQL(ByVal dbProfile As DAO.Database) As String
        Dim sEnvironmentInfo As String = ""

        Try
            If Not mbInitialized Then Return ""
            Return goSymbolListManager.GetCustomGroupsAnalyzedSQL()

        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Function

    Public Function GetPositionsAnalyzedSQL() As String Implements AlbeTix.IOmniScans.GetPositionsAnalyzedSQL
        Dim sEnvironmentInfo As String = ""

        Try
            If Not mbInitialized Then Return ""
            Return goSymbolListManager.GetPositionsListsAnalyzedSQL()

        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' With bAnalyzedOnly False, the manager's own folder collection is returned, so changes made
    ''' through it reach goSymbolListManager. With True, a new collection is built that holds copies
    ''' of the analyzed folders only. Returns Nothing when no list manager exists.
    ''' </summary>
    Public Function GetLists(ByVal bAnalyzedOnly As Boolean) As CSymbolListFolderCollection
        Dim sEnvironmentInfo As String = ""

        Try
            If goSymbolListManager Is Nothing Then Return Nothing

            If bAnalyzedOnly Then
                Dim oFolder As CSymbolListFolder
                Dim oAnalyzedFolder As CSymbolListFolder
                Dim colAnalyzedFolders As CSymbolListFolderCollection

                colAnalyzedFolders = New CSymbolListFolderCollection

                For Each oFolder In goSymbolListManager.Folders
                    If oFolder.IsAnalyzed Then
                        ' The copy starts empty with the same folder name; CopyTo then fills it,
                        ' passing the filter flag, which is always True on this path.
                        oAnalyzedFolder = New CSymbolListFolder(oFolder.FolderName)
                        oFolder.CopyTo(oAnalyzedFolder, bAnalyzedOnly)
                        colAnalyzedFolders.AddFolder(oAnalyzedFolder)
                    End If
                Next

                Return colAnalyzedFolders
            Else
                Return goSymbolListManager.Folders
            End If

        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the collection goSymbolListManager.GetLists yields without copying it, so its
    ''' entries are the manager's live list objects.
    ''' </summary>
    Public Function GetListsReferences(ByVal bAnalyzeOnly As Boolean, ByVal sBasedOn As String) As CSymbolListCollection
        Dim sEnvironmentInfo As String = ""

        Try
            Return goSymbolListManager.GetLists(bAnalyzeOnly, sBasedOn)

        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns a new folder holding a copy of the stored one, filtered by bAnalyzedOnly, so caller
    ''' edits do not reach the manager. Returns Nothing when the id is unknown.
    ''' </summary>
    Public Function GetFolder(ByVal sFolderId As String, ByVal bAnalyzedOnly As Boolean) As CSymbolListFolder
        Dim sEnvironmentInfo As String = ""

        Try
            Dim oFolder As CSymbolListFolder
            Dim oAnalyzedFolder As CSymbolListFolder

            oFolder = goSymbolListManager.FindFolderByID(sFolderId)
            If oFolder Is Nothing Then Return Nothing

            oAnalyzedFolder = New CSymbolListFolder(oFolder.FolderName)
            oFolder.CopyTo(oAnalyzedFolder, bAnalyzedOnly)

            Return oAnalyzedFolder
        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Works like GetFolder but for a list: the copy keeps the list name and folder id, then CopyTo
    ''' fills it under the bAnalyzedOnly filter. Returns Nothing when the id is unknown.
    ''' </summary>
    Public Function GetList(ByVal sListId As String, ByVal bAnalyzedOnly As Boolean) As CSymbolList
        Dim sEnvironmentInfo As String = ""

        Try
            Dim oList As CSymbolList
            Dim oAnalyzedList As CSymbolList

            oList = goSymbolListManager.FindListByID(sListId)
            If oList Is Nothing Then Return Nothing

            oAnalyzedList = New CSymbolList(oList.ListName, oList.FolderID)
            oList.CopyTo(oAnalyzedList, bAnalyzedOnly)

            Return oAnalyzedList
        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Unlike GetList, returns the manager's own list object, so any change the caller makes is
    ''' seen by every later lookup.
    ''' </summary>
    Public Function GetListReference(ByVal sListId As String, ByVal bAnalyzedOnly As Boolean) As CSymbolList
        Dim sEnvironmentInfo As String = ""

        Try
            Dim oList As CSymbolList

            oList = goSymbolListManager.FindListByID(sListId)
            If oList Is Nothing Then Return Nothing

            Return oList
        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns False when the list id is unknown. Otherwise the list fills atSymbols and
    ''' nNumSymbols, and its result is returned.
    ''' </summary>
    Public Function GetListSymbols(ByVal sListId As String, ByRef atSymbols() As modNSDataStorage.TypeSymbol, ByRef nNumSymbols As Integer) As Boolean
        Dim sEnvironmentInfo As String = ""

        Try
            Dim oList As CSymbolList

            oList = goSymbolListManager.FindListByID(sListId)
            If oList Is Nothing Then Return False

            Return oList.GetSymbols(atSymbols, nNumSymbols)
        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' This and the next two lookups return 0 with their arrays untouched when goFundamentalScans
    ''' is Nothing. Otherwise they return the count from the fundamental scans object.
    ''' </summary>
    Public Function GetSubGroups(ByRef anSubGroupIDs() As Integer, ByRef anSubGroupNames() As String) As Integer Implements AlbeTix.IOmniScans.GetSubGroups
        Dim sEnvironmentInfo As String = ""

        Try
            If goFundamentalScans Is Nothing Then Return 0

            Return goFundamentalScans.GetSubGroups(anSubGroupIDs, anSubGroupNames)
        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Function

    Public Function GetGroups(ByRef anGroupIDs() As Integer, ByRef anGroupNames() As String) As Integer Implements AlbeTix.IOmniScans.GetGroups
        Dim sEnvironmentInfo As String = ""

        Try
            If goFundamentalScans Is Nothing Then Return 0

            Return goFundamentalScans.GetGroups(anGroupIDs, anGroupNames)
        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Function

    Public Function GetSectors(ByRef anSectorIDs() As Integer, ByRef anSectorNames() As String) As Integer Implements AlbeTix.IOmniScans.GetSectors
        Dim sEnvironmentInfo As String = ""

        Try
            If goFundamentalScans Is Nothing Then Return 0

            Return goFundamentalScans.GetSectors(anSectorIDs, anSectorNames)
        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns False both for an unknown folder id and for a folder that is not analyzed, so
    ''' callers cannot tell these cases apart.
    ''' </summary>
    Public Function IsFolderAnalyzed(ByVal sFolderId As String) As Boolean Implements AlbeTix.IOmniScans.IsFolderAnalyzed
        Dim sEnvironmentInfo As String = ""

        Try
            Dim oFolder As CSymbolListFolder

            oFolder = goSymbolListManager.FindFolderByID(sFolderId)
            If oFolder Is Nothing Then Return False

            Return oFolder.IsAnalyzed
        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Function

    Public Function IsListAnalyzed(ByVal sListId As String) As Boolean Implements AlbeTix.IOmniScans.IsListAnalyzed
        Dim sEnvironmentInfo As String = ""

        Try
            Dim oList As CSymbolList

            oList = goSymbolListManager.FindListByID(sListId)
            If oList Is Nothing Then Return False

            ' VB Or evaluates both sides, so IsAnyChildAnalyzed is queried even when the list
            ' itself is analyzed. A list counts as analyzed if it or any child is.
            Return oList.IsAnalyzed Or oList.IsAnyChildAnalyzed
        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Function

    Public ReadOnly Property IsInitialized() As Boolean Implements AlbeTix.IOmniScans.IsInitialized
        Get
            Dim sEnvironmentInfo As String = ""

            Try
                Return mbInitialized
            Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
                LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property IsEntitledForOmniScans() As Boolean Implements AlbeTix.IOmniScans.IsEntitledForOmniScans
        Get
            Dim sEnvironmentInfo As String = ""

            Try
                Return gbOmniScanEntitled
            Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
                LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Falls back to the sentinel date when goDBCD does not exist. Otherwise it reads the date for
    ''' the country and symbol type saved by Initialize, which ChangeEntitlementsSettings may have
    ''' updated.
    ''' </summary>
    Public ReadOnly Property LastEntitledDate() As DateTime Implements AlbeTix.IOmniScans.LastEntitledDate
        Get
            Dim sEnvironmentInfo As String = ""

            Try
                If goDBCD Is Nothing Then Return New DateTime(1900, 1, 1)
                Return goDBCD.LastOmniScanEntitledDate(gsCountry, gnSymbolType)
            Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
                LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Uses the same sentinel fallback as LastEntitledDate, but takes the country and symbol type
    ''' from the caller instead of the globals.
    ''' </summary>
    Public Function QuotesLastUpdated(ByVal sCountry As String, ByVal nSymbolType As AlbeTix.enuSymbolType) As DateTime Implements AlbeTix.IOmniScans.QuotesLastUpdated
        Dim sEnvironmentInfo As String = ""

        Try
            If goDBCD Is Nothing Then Return New DateTime(1900, 1, 1)
            Return goDBCD.LastUpdatedDate(sCountry, nSymbolType)
        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Uses the globals set by Initialize to choose the symbols database and defers to the shared
    ''' overload. Returns False when goDBCD or that database is missing.
    ''' </summary>
    Public ReadOnly Property IsInstalled() As Boolean Implements AlbeTix.IOmniScans.IsInstalled
        Get
            Dim sEnvironmentInfo As String = ""
            Dim oDB As CClientDatabase

            Try
                If goDBCD Is Nothing Then Return False

                oDB = goDBCD.GetSymbolsDatabase(gsCountry, gnSymbolType)
                If oDB Is Nothing Then Return False

                Return IsInstalled(oDB)
            Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
                LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Installed means the database settings hold an OmniScan version equal to OMNISCAN_VERSION; an
    ''' empty value means not installed. A string System.Version cannot parse throws here. Because
    ''' this property has no handler, that exception reaches the caller's Catch.
    ''' </summary>
    Friend Shared ReadOnly Property IsInstalled(ByVal oDB As CClientDatabase) As Boolean
        Get
            Dim sVersion As String
            Dim oVersion As System.Version

            sVersion = oDB.Settings.LoadData("OmniScan", "Version", "")
            If sVersion.Length = 0 Then Return False

            oVersion = New System.Version(sVersion)
            ' CompareTo returns 0 only for equal versions, so both an older and a newer stored
            ' version count as not installed.
            Return oVersion.CompareTo(OMNISCAN_VERSION) = 0
        End Get
    End Property

    ''' <summary>
    ''' The checks run in order: not installed, then just installed, then entitlement. A freshly
    ''' installed database therefore reports enuJustInstalled without its entitlement being read,
    ''' which matches Initialize treating that case as entitled.
    ''' </summary>
    Public Shared Function GetOmniScanStatus(ByVal oDB As CClientDatabase) As enuOmniScanStatus
        Dim sEnvironmentInfo As String = ""

        Try
            'Check for installed OmniScan
            If Not IsInstalled(oDB) Then Return enuOmniScanStatus.enuNotInstalled

            If JustInstalled(oDB) Then Return enuOmniScanStatus.enuJustInstalled

            'If no entitlement, suspend OmniScan
            If Not oDB.IsEntitledForOmniScan(modGeneral.GetOmniScanProductName()) Then Return enuOmniScanStatus.enuNotEntitled

            Return enuOmniScanStatus.enuOK
        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Function

    Friend Shared Function JustInstalled(ByVal oDB As CClientDatabase) As Boolean
        ' Both conditions must hold: no fundamentals date has been recorded yet (the sentinel),
        ' and the last complete date falls on the same calendar day as the last history date.
        ' .Date drops the time of day, and And evaluates both sides.
        Return (oDB.FundamentalsDate = #1/1/1900#) And (oDB.LastCompleteDate.Date = oDB.LastHistDate.Date)
    End Function

    ''' <summary>
    ''' Applies an entitlement override read from the INI file, under section OmniScan and keyed by
    ''' the product name. A missing key loads Integer.MinValue and nothing changes; any nonzero
    ''' value means entitled, and zero means not. The entitled date is the fundamentals date, or the
    ''' last history date while fundamentals still hold the sentinel. Once applied, the key is saved
    ''' with Nothing.
    ''' </summary>
    Friend Shared Sub ChangeEntitlementsSettings()
        Dim nEntitled As Integer
        Dim oDB As CClientDatabase
        Dim sProduct As String
        Dim dtFundamentals As DateTime

        sProduct = GetOmniScanProductName()

        nEntitled = modGeneral.LoadIntFromIni(gsNirvanaINI, "OmniScan", sProduct, Integer.MinValue)
        If nEntitled = Integer.MinValue Then Exit Sub

        oDB = goDBCD.GetSymbolsDatabase(gsCountry, gnSymbolType)
        If oDB Is Nothing Then Exit Sub

        oDB.IsEntitledForOmniScan(sProduct) = (nEntitled <> 0)

        dtFundamentals = oDB.FundamentalsDate
        If dtFundamentals = #1/1/1900# Then dtFundamentals = oDB.LastHistDate

        oDB.LastOmniScanEntitledDate = dtFundamentals

        modGeneral.SaveStringToIni(gsNirvanaINI, "OmniScan", sProduct, Nothing)
    End Sub

    ''' <summary>
    ''' Reports whether the last Initialize failed to start the engine. The flag is set before the
    ''' start and cleared only on success.
    ''' </summary>
    Public ReadOnly Property IsCorrupted() As Boolean Implements AlbeTix.IOmniScans.IsCorrupted
        Get
            Dim sEnvironmentInfo As String = ""

            Try
                Return mbIsCorrupted
            Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
                LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the name of the symbols database that goDBCD holds for the given country and type.
    ''' </summary>
    Public Function DatabasePath(ByVal sCountry As String, ByVal nSymbolType As AlbeTix.enuSymbolType) As String Implements AlbeTix.IOmniScans.DatabasePath
        Dim sEnvironmentInfo As String = ""

        Try
            Return goDBCD.GetSymbolsDatabaseName(sCountry, nSymbolType)
        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Fills aoSymbols with the active members of a group symbol and returns how many were read.
    ''' sFilter is passed ByRef, so the caller also receives the WHERE clause used. Returns 0 when
    ''' the database or symbol is missing, or when the symbol yields an empty filter.
    ''' </summary>
    Public Function GetComponentSymbols(ByVal oComponentSymbol As CNSSymbol, ByRef aoSymbols() As CNSSymbol, ByRef sFilter As String) As Integer
        Dim sEnvironmentInfo As String = ""
        Dim oDB As CClientDatabase
        Dim tInfo As modNSDataStorage.TypeHistoryInfo
        Dim sSQL As String
        Dim oDR As System.Data.IDataReader
        Dim nSymbolCol As Integer
        Dim nCountryCol As Integer
        Dim nExchangeCol As Integer
        Dim nTypeCol As Integer
        Dim nIndex As Integer

        Try
            InitializeDataGlobals(False)

            'Get filter first, see if symbol is an idex group
            oDB = goDBCD.GetSymbolsDatabase(oComponentSymbol.Country, oComponentSymbol.SymbolType)
            If oDB Is Nothing Then Return 0
            If Not oDB.GetSymbolInfo(oComponentSymbol.Symbol, tInfo) Then Return 0

            sFilter = GetComponentFilter(tInfo.tSymbol)
            If sFilter.Length = 0 Then Return 0

            'Get component symbol information
            'Note that we select symbols only from 'A' status
            'Inactive member symbol should have been dropped when previously downloading data
            sSQL = String.Format("SELECT [Symbol], [Country], [Exchange], [Type] FROM [Symbols] WHERE {0}", sFilter)
            ' The filter is inserted verbatim; GetComponentFilter has already wrapped it in
            ' parentheses together with the active-status condition.
            oDR = oDB.GetDataReaderEx(sSQL)

            ' Starts from an empty array, so Length is 0 and the first row triggers a grow.
            ReDim aoSymbols(-1)
            Try
                nSymbolCol = oDR.GetOrdinal("Symbol")
                nCountryCol = oDR.GetOrdinal("Country")
                nExchangeCol = oDR.GetOrdinal("Exchange")
                nTypeCol = oDR.GetOrdinal("Type")

                While oDR.Read()
                    ' The array grows in steps: at nIndex 0 the upper bound becomes 32 (33 slots),
                    ' and at nIndex 33 it becomes 65. It usually ends longer than the row count,
                    ' so callers must use the return value, not aoSymbols.Length.
                    If nIndex >= aoSymbols.Length Then ReDim Preserve aoSymbols(nIndex + 32)
                    aoSymbols(nIndex) = New CNSSymbol()
                    ' Type is read with GetInt16, so the column must hold a 16-bit integer or the
                    ' read throws.
                    aoSymbols(nIndex).Initialize(oDR.GetString(nSymbolCol), oDR.GetString(nCountryCol), oDR.GetString(nExchangeCol), CType(oDR.GetInt16(nTypeCol), AlbeTix.enuSymbolType))
                    nIndex += 1
                End While
            Finally
                ' Closes the reader even when reading a row fails, before the outer handler sees
                ' the exception.
                oDR.Close()
            End Try

            Return nIndex

        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Looks the symbol up in the symbols database for its country and type, then builds its member
    ''' filter. Returns an empty string when the database or symbol is missing.
    ''' </summary>
    Public Function GetComponentFilter(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType) As String Implements AlbeTix.IOmniScans.GetComponentFilter
        Dim sEnvironmentInfo As String = ""
        Dim oDB As CClientDatabase
        Dim tInfo As modNSDataStorage.TypeHistoryInfo

        Try
            InitializeDataGlobals(False)

            'Get filter first, see if symbol is an idex group
            oDB = goDBCD.GetSymbolsDatabase(sCountry, nSymbolType)
            If oDB Is Nothing Then Return ""
            If Not oDB.GetSymbolInfo(sSymbol, tInfo) Then Return ""

            Return GetComponentFilter(tInfo.tSymbol)
        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Converts a class string to the enum through TypeSymbol.SymbolClassEnum.
    ''' </summary>
    Public Function SymbolClass(ByVal sClass As String) As AlbeTix.enuSymbolClass Implements AlbeTix.IOmniScans.SymbolClass
        Dim sEnvironmentInfo As String = ""

        Try
            Return modNSDataStorage.TypeSymbol.SymbolClassEnum(sClass)
        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Function

    Public Function IsGroupSymbolClass(ByVal sClass As String) As Boolean Implements AlbeTix.IOmniScans.IsGroupSymbolClass
        Dim sEnvironmentInfo As String = ""

        Try
            ' Treats the class enum as bit flags: the class is a group when the enuGroup bit is
            ' set, whatever other bits come with it.
            Return (modNSDataStorage.TypeSymbol.SymbolClassEnum(sClass) And enuSymbolClass.enuGroup) <> 0
        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Looks the symbol up through goDBCD by country and symbol only, not through the per-type
    ''' symbols database that the filter functions use. Returns False when the symbol is not found.
    ''' </summary>
    Public Function IsGroupSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType) As Boolean Implements AlbeTix.IOmniScans.IsGroupSymbol
        Dim sEnvironmentInfo As String = ""
        Dim tInfo As modNSDataStorage.TypeHistoryInfo

        Try
            InitializeDataGlobals(False)
            'Get filter first, see if symbol is an idex group
            If Not goDBCD.GetSymbolInfo(sCountry, sSymbol, tInfo) Then Return False

            Return (tInfo.tSymbol.nClass And enuSymbolClass.enuGroup) <> 0
        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Builds a WHERE fragment that selects the members of a group symbol, or an empty string when
    ''' the symbol has none. Sector/group-type symbols map to a code column by their length; other
    ''' symbols with the group class bit match on their membership list.
    ''' </summary>
    Private Function GetComponentFilter(ByVal tSymbol As modNSDataStorage.TypeSymbol) As String
        Dim sFilter As String = ""

        'Generate filter
        If tSymbol.nType = enuSymbolType.enuSectorGroup Then
            'Special cases of old sector/group symbols
            Select Case tSymbol.sSymbol.Length
                ' Example: a 5-character symbol XY123 yields [MG_IG3]=123, taking 3 characters
                ' from index 2. The value is not quoted.
                Case 5
                    'Group
                    sFilter = "[MG_IG3]=" & tSymbol.sSymbol.Substring(2, 3)
                ' Example: a 4-character symbol XY12 yields [MG_IG2]=12.
                Case 4
                    'Sub-Group
                    sFilter = "[MG_IG2]=" & tSymbol.sSymbol.Substring(2, 2)
                ' Example: a 3-character symbol XY1 yields [MGSECT]=1. Any other length leaves the
                ' filter empty, so such a symbol has no components.
                Case 3
                    'Sector
                    sFilter = "[MGSECT]=" & tSymbol.sSymbol.Substring(2, 1)
            End Select
        Else
            'Generic sQL based filter provided by the server
            If (tSymbol.nClass And enuSymbolClass.enuGroup) <> 0 Then sFilter = "[MemberOf] LIKE '*~" & OTUtility2008.SQLFixup(tSymbol.sSymbol) & "~*'"
        End If

        ' For a group symbol ABC that SQLFixup leaves unchanged, the membership branch gives
        ' [MemberOf] LIKE '*~ABC~*', with '*' as the wildcard. That matches any MemberOf value
        ' containing ~ABC~. Only a non-empty filter gets the status condition, so the final result
        ' is ([MemberOf] LIKE '*~ABC~*' AND [Status] = 'A').
        If sFilter.Length <> 0 Then
            'Active member symbols only
            sFilter = "(" & sFilter & " AND [Status] = 'A')"
        End If

        Return sFilter
    End Function

    ''' <summary>
    ''' Returns the sentinel date when no history cache object exists.
    ''' </summary>
    Public Function CacheFileEndDate() As DateTime Implements AlbeTix.IOmniScans.CacheFileEndDate
        Dim sEnvironmentInfo As String = ""

        Try
            If goOneHistoryFile Is Nothing Then Return #1/1/1900#

            Return goOneHistoryFile.EndDate()
        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' The INI value is written first, so the bar count is kept even when no history file is loaded
    ''' yet.
    ''' </summary>
    Public Sub SetCacheFileNumBars(ByVal nNumBars As Integer) Implements AlbeTix.IOmniScans.SetCacheFileNumBars
        Dim sEnvironmentInfo As String = ""

        Try

            'Save settings
            modGeneral.SaveStringToIni(gsNirvanaINI, "OmniScan", "NumBarsCached", CStr(nNumBars))

            If goOneHistoryFile Is Nothing Then Exit Sub
            goOneHistoryFile.MaxNumBars = nNumBars
        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Unloads the history cache, then forces a garbage collection so the released memory is
    ''' reclaimed at once.
    ''' </summary>
    Public Sub ReleaseCacheFileMemory(ByVal sCountry As String, ByVal nSymbolType As AlbeTix.enuSymbolType) Implements AlbeTix.IOmniScans.ReleaseCacheFileMemory
        Dim sEnvironmentInfo As String = ""

        Try
            If goOneHistoryFile Is Nothing Then Exit Sub
            goOneHistoryFile.Unload()
            ForceGC()
        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Uses GetList, so it works on a filtered copy rather than the stored list. An unknown id
    ''' returns Nothing with bListExists False and leaves bStaticList unchanged; callers then treat
    ''' the id as a plain symbol. Custom groups and static lists return SQLText with bStaticList
    ''' True; other lists return SQLTextActive.
    ''' </summary>
    Public Function GetListFilter(ByVal sListID As String, ByVal bAnalyzedOnly As Boolean, ByRef bStaticList As Boolean, ByRef bListExists As Boolean) As String Implements AlbeTix.IOmniScans.GetListFilter
        Dim sEnvironmentInfo As String = ""
        Dim oList As CSymbolList

        Try
            'Check for parametric list
            oList = GetList(sListID, bAnalyzedOnly)
            'If we do not find the specified OmniScan  list, assume that this is a Symbol
            If oList Is Nothing Then
                bListExists = False
                Return Nothing
            End If
            bListExists = True
            ' Or evaluates both properties before the test.
            If oList.IsCustomGroup Or oList.IsStatic Then
                'Static list
                bStaticList = True
                Return oList.SQLText
            End If
            'Dynamic parametric list
            bStaticList = False
            Return oList.SQLTextActive
        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Shows a modal symbol entry dialog seeded with sStartSymbol. sInputSymbol is assigned
    ''' whenever the dialog closes with OK, even when the text is blank. True is returned only for
    ''' text that is not blank after trimming; on any other result, sInputSymbol keeps its value.
    ''' </summary>
    Public Function GetInputSymbol(ByVal sStartSymbol As String, ByRef sInputSymbol As String) As Boolean Implements AlbeTix.IOmniScans.GetInputSymbol
        Dim sEnvironmentInfo As String = ""
        Dim oForm As OTVBA2008.frmSymbolsInput
        Dim eDialogResult As System.Windows.Forms.DialogResult

        Try
            oForm = New OTVBA2008.frmSymbolsInput(sStartSymbol)
            Try

                eDialogResult = oForm.ShowDialog()
                If eDialogResult = System.Windows.Forms.DialogResult.OK Then
                    sInputSymbol = oForm.Symbol
                    Return sInputSymbol.Trim.Length <> 0
                Else
                    Return False
                End If
            Finally
                ' Close and Dispose run in Finally, so the dialog is released on every path,
                ' including exceptions from ShowDialog.
                oForm.Close()
                oForm.Dispose()
            End Try
        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' This and the next two statistics share one shape: align both price histories and pass the
    ''' close arrays to a Group calculator. They return 0 when either history is empty or alignment
    ''' fails.
    ''' </summary>
    Public Function Correlation(ByVal oChildDP As AlbeTix.INSDP, ByVal oParentDP As AlbeTix.INSDP) As Single Implements AlbeTix.IOmniScans.Correlation
        Dim sEnvironmentInfo As String = ""
        Dim afParentClose() As Single
        Dim afChildClose() As Single

        Try
            If Not GetAlignedArrays(oChildDP, oParentDP, afChildClose, afParentClose) Then Return 0
            Return GroupCorrelation(afChildClose, afParentClose)
        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Function

    Public Function Beta(ByVal oChildDP As AlbeTix.INSDP, ByVal oParentDP As AlbeTix.INSDP) As Single Implements AlbeTix.IOmniScans.Beta
        Dim sEnvironmentInfo As String = ""
        Dim afParentClose() As Single
        Dim afChildClose() As Single

        Try
            If Not GetAlignedArrays(oChildDP, oParentDP, afChildClose, afParentClose) Then Return 0
            Return GroupBeta(afChildClose, afParentClose)
        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Function

    Public Function RelativeStrength(ByVal oChildDP As AlbeTix.INSDP, ByVal oParentDP As AlbeTix.INSDP) As Single Implements AlbeTix.IOmniScans.RelativeStrength
        Dim sEnvironmentInfo As String = ""
        Dim afParentClose() As Single
        Dim afChildClose() As Single

        Try
            If Not GetAlignedArrays(oChildDP, oParentDP, afChildClose, afParentClose) Then Return 0
            Return GroupRelativeStrength(afChildClose, afParentClose)
        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Converts the caller's symbol to the internal TypeSymbol before asking goDBCD for the named
    ''' field; dValue receives the value.
    ''' </summary>
    Public Function GetFieldDouble(ByRef tSymbol As AlbeTix.tSymbol, ByVal sField As String, ByRef dValue As Double) As Boolean Implements AlbeTix.IOmniScans.GetFieldDouble
        Dim sEnvironmentInfo As String = ""
        Dim tNSSymbol As modNSDataStorage.TypeSymbol

        Try
            InitializeDataGlobals(False)
            tNSSymbol.FromOTSymbol(tSymbol)
            Return goDBCD.GetFieldDouble(tNSSymbol, sField, dValue)
        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Copies every bar of both data providers into TypeBar arrays (date plus open, high, low,
    ''' close and volume). GetClose then pairs them into matching close arrays. Returns False
    ''' without calling GetClose when either side has no records.
    ''' </summary>
    Private Function GetAlignedArrays(ByVal oChildDP As AlbeTix.INSDP, ByVal oParentDP As AlbeTix.INSDP, ByRef afChildClose() As Single, ByRef afParentClose() As Single) As Boolean
        Dim oChildBars() As TypeBar
        Dim nIdx As Integer
        Dim oParentBars() As TypeBar

        'No history available
        If oChildDP.NumRec = 0 Or oParentDP.NumRec = 0 Then Return False

        'Copy history to struct array
        ReDim oChildBars(oChildDP.NumRec - 1)
        ' The ReDim above gives exactly NumRec slots, indexed 0 to NumRec - 1, which this loop
        ' fills completely.
        For nIdx = 0 To oChildDP.NumRec - 1
            oChildBars(nIdx).dDate = oChildDP.Date(nIdx)
            oChildBars(nIdx).tQuote.SetQuote(oChildDP.Open(nIdx), oChildDP.High(nIdx), oChildDP.Low(nIdx), oChildDP.Close(nIdx), oChildDP.Volume(nIdx))
        Next
        ReDim oParentBars(oParentDP.NumRec - 1)
        For nIdx = 0 To oParentDP.NumRec - 1
            oParentBars(nIdx).dDate = oParentDP.Date(nIdx)
            oParentBars(nIdx).tQuote.SetQuote(oParentDP.Open(nIdx), oParentDP.High(nIdx), oParentDP.Low(nIdx), oParentDP.Close(nIdx), oParentDP.Volume(nIdx))
        Next

        Return GetClose(oChildBars, oParentBars, afChildClose, afParentClose)
    End Function

    ''' <summary>
    ''' Shared engine behind UpdateLists. It first collects the lists to analyze, then analyzes them
    ''' one by one, updating progress and polling frmStatus.Cancelled. The result is True when at
    ''' least one list analyzed successfully, even if the run is cancelled after that success. When
    ''' colFieldsUpdated is Nothing or empty, every eligible list is taken; otherwise only lists
    ''' that use one of those fields are taken.
    ''' </summary>
    Friend Shared Function AnalyzeSymbolLists(ByVal nSymbolType As enuSymbolType, ByVal bSelectedOnly As Boolean, ByVal bTechnical As Boolean, ByVal bFundamental As Boolean, ByVal bForce As Boolean, ByVal colFieldsUpdated As System.Collections.Specialized.StringCollection, ByVal dOverallPercent As Double, ByVal frmStatus As frmBatchDownload) As Boolean
        Dim arrLists As System.Collections.ArrayList
        Dim oLists As CSymbolListCollection
        Dim dtStart As Long
        Dim nIdx As Integer
        Dim nOverallStart As Integer
        Dim oList As CSymbolList
        Dim bAnalyze As Boolean
        Dim bOneSuccess As Boolean
        Dim sErrors As String
        Dim sSymbolType As String

        arrLists = New System.Collections.ArrayList()
        ' Technical analysis needs the history cache, so it is created here when absent.
        If bTechnical And Not goOneHistoryFile.Exists Then goOneHistoryFile.Create()

        sSymbolType = SymbolTypeToList(nSymbolType)
        frmStatus.SetStatusMessage(TL("%1: Updating lists...", sSymbolType))
        frmStatus.SetProgressFile(0)

        'Time operation
        dtStart = DateTime.Now.Ticks
        ' Captures the caller's progress so this routine adds at most dOverallPercent on top of
        ' it.
        nOverallStart = frmStatus.ProgressOverall
        'Load list of symbol lists to be updated
        oLists = goSymbolListManager.GetLists(bSelectedOnly, "")
        For nIdx = 0 To oLists.Count - 1
            'Check if list should be analyzed
            bAnalyze = ((oLists(nIdx).BasedOn = "F") And bFundamental) Or _
                ((oLists(nIdx).BasedOn = "D") Or (oLists(nIdx).BasedOn = "M")) And bTechnical
            'If list needs to be analyzed, check if it needs to be analyzed based on fields updated
            If bAnalyze Then
                If colFieldsUpdated Is Nothing OrElse colFieldsUpdated.Count = 0 OrElse oLists(nIdx).ContainsAnyField(colFieldsUpdated) Then arrLists.Add(oLists(nIdx))
            End If
        Next

        For nIdx = 0 To arrLists.Count - 1
            ' DoEvents lets the progress form process a cancel click before Cancelled is read.
            System.Windows.Forms.Application.DoEvents()
            If frmStatus.Cancelled Then
                'Caller initiated
                Log("{0}: Updating lists cancelled.", sSymbolType)
                ' Cancelling keeps any success already recorded, and skips the final progress
                ' update and the completion message.
                Return bOneSuccess
            End If

            oList = CType(arrLists(nIdx), CSymbolList)
            Log("{0}: Updating list {1}...", sSymbolType, oList.ListName)
            frmStatus.SetStatusMessageMinor(TL("Updating %1...", oList.ListName))
            ' A failed list is logged with its error text and does not stop the run.
            If Not goSymbolListManager.AnalyzeList(oList, bForce, sErrors) Then
                Log("{0}, {1}: {2}", sSymbolType, oList.ListName, sErrors)
            Else
                bOneSuccess = True
            End If
            ' Progress is computed from the index before it advances, so it lags one list behind.
            ' With 4 lists, a start of 10 and dOverallPercent 90: after list 0, file is 0 and
            ' overall 10; after list 3, file is 75 and overall 78, since CInt(67.5) rounds to
            ' even, 68. The line after the loop then sets overall to 100.
            frmStatus.SetProgressFile(CInt(100 * nIdx / arrLists.Count))
            frmStatus.SetProgressOverall(nOverallStart + CInt(dOverallPercent * nIdx / arrLists.Count))
            System.Threading.Thread.Sleep(1)
        Next

        ' The timing message counts all candidate lists, not only the ones analyzed.
        TraceTiming(dtStart, String.Format("Updating {0} lists took ", oLists.Count))
        frmStatus.SetProgressOverall(nOverallStart + CInt(dOverallPercent))
        frmStatus.SetStatusMessage(TL("%1: Updating lists completed.", sSymbolType))

        Return bOneSuccess
    End Function

    ''' <summary>
    ''' Handler passed to the progress form's cancel delegate. It only sets the flag
    ''' ProcessIsCancelled reads, whether or not the form was closed.
    ''' </summary>
    Friend Sub AbortListsUpdate(ByVal bFormClosed As Boolean)
        mbUserAbort = True
    End Sub

    ''' <summary>
    ''' Delegates to the list manager. Returns False when no manager exists, leaving sErrors as it
    ''' was passed.
    ''' </summary>
    Public Function AnalyzeList(ByVal oSymbolList As CSymbolList, ByVal bForce As Boolean, ByRef sErrors As String) As Boolean
        Dim sEnvironmentInfo As String = ""

        Try
            If goSymbolListManager Is Nothing Then Return False
            Return goSymbolListManager.AnalyzeList(oSymbolList, bForce, sErrors)

        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' This handler and the next three are registered with goOneHistoryFile in UpdateLists, and
    ''' forward to the progress form only while it exists.
    ''' </summary>
    Private Sub OnFileStatus(ByVal sMessage As String)
        'Check if UI disabled (silent)
        If mfrmStatus Is Nothing Then Exit Sub
        mfrmStatus.SetStatusMessageMinor(sMessage)
    End Sub

    Private Sub OnFileProgress(ByVal nProgress As Integer)
        'Check if UI disabled (silent)
        If mfrmStatus Is Nothing Then Exit Sub
        mfrmStatus.SetProgressFile(nProgress)
    End Sub

    ''' <summary>
    ''' Returns the flag AbortListsUpdate sets; UpdateLists clears it at the start of each run.
    ''' </summary>
    Private Function ProcessIsCancelled() As Boolean
        Return mbUserAbort
    End Function

    Private Sub EnableCancel(ByVal bEnable As Boolean)
        If mfrmStatus Is Nothing Then Exit Sub
        mfrmStatus.SetCancelable(bEnable)
    End Sub

    ''' <summary>
    ''' In modal mode the dialog is shown and disposed here, and tSettings is overwritten only on
    ''' OK. In modeless mode the form is kept in mfrmGTSettings and shown, and True is returned at
    ''' once; CloseGroupTraderSettings reads the settings later.
    ''' </summary>
    Public Function DoGroupTraderSettings(ByVal bModal As Boolean, ByRef asField() As String, ByRef asCaption() As String, ByVal nNumFields As Integer, ByRef tSettings As AlbeTix.TypeGroupTraderSettings) As Boolean Implements AlbeTix.IOmniScans.DoGroupTraderSettings
        Dim sEnvironmentInfo As String = ""
        Dim eResult As System.Windows.Forms.DialogResult
        Dim frm As frmGroupTraderSettings

        Try
            frm = New frmGroupTraderSettings
            frm.Initialize(asField, asCaption, nNumFields, tSettings)

            If bModal Then
                Try
                    ' Clearing the field means a modeless form opened earlier can no longer be
                    ' reached through CloseGroupTraderSettings.
                    mfrmGTSettings = Nothing
                    eResult = frm.ShowDialog()
                    If eResult = Windows.Forms.DialogResult.OK Then frm.GetSettings(tSettings)
                Finally
                    frm.Dispose()
                End Try
            Else
                mfrmGTSettings = frm
                frm.Show()
                eResult = Windows.Forms.DialogResult.OK
            End If
            Return eResult = Windows.Forms.DialogResult.OK
        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Acts only on the modeless form kept by DoGroupTraderSettings and does nothing when none is
    ''' open. Settings are copied before closing, while the form still holds them.
    ''' </summary>
    Public Sub CloseGroupTraderSettings(ByVal bSaveSettings As Boolean, ByRef tSettings As AlbeTix.TypeGroupTraderSettings) Implements AlbeTix.IOmniScans.CloseGroupTraderSettings
        Dim sEnvironmentInfo As String = ""

        Try
            If mfrmGTSettings Is Nothing Then Exit Sub
            If bSaveSettings Then mfrmGTSettings.GetSettings(tSettings)
            mfrmGTSettings.Close()
            mfrmGTSettings.Dispose()
            mfrmGTSettings = Nothing
        Catch exception As System.Exception When FilterNativeException(IntPtr.Zero, sEnvironmentInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEnvironmentInfo, False)
        End Try
    End Sub


#End Region


#Region "Data Members"
    ''' <summary>
    ''' True between a completed Initialize and Terminate; gates the SQL getters and Terminate.
    ''' </summary>
    Private mbInitialized As Boolean
    ''' <summary>
    ''' Whether the last Initialize failed to start the scan engine.
    ''' </summary>
    Private mbIsCorrupted As Boolean
    ''' <summary>
    ''' Cancel request from the progress form, reset at the start of each UpdateLists run.
    ''' </summary>
    Private mbUserAbort As Boolean
    ''' <summary>
    ''' Progress form of the running UpdateLists, Nothing otherwise; while it is Nothing, the
    ''' history-file callbacks do nothing.
    ''' </summary>
    Private mfrmStatus As frmBatchDownload
    ''' <summary>
    ''' Modeless group trader settings form, kept until CloseGroupTraderSettings closes it.
    ''' </summary>
    Private mfrmGTSettings As frmGroupTraderSettings
#End Region

End Class
