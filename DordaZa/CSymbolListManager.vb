' Manages the folders and lists of symbols that are stored in a Jet database shared with the US
' stock symbol data, plus an optional per-profile database. Initialize resolves the system
' database path, opens an ADO and a DAO handle on it, checks the required tables, reads the
' version, loads the lists and the criteria library, and can rewrite list fields and compact the
' file. It then lets the batch downloader close and reopen those handles. InitializeProfile only
' runs after a successful Initialize and adds the profile's static lists on top. The connection
' properties create their objects lazily. ReleaseDatabaseObjects and OpenDatabaseObjects are used
' as a pair around anything that needs the file closed. When FilterNativeException accepts an
' exception, it is logged and the member returns its default (False or Nothing).
Imports OTUtility2008.modUtility

Imports AlbeTix
Imports OTEditor2008
Imports OTUtility2008
Imports dao

Imports System.Windows.Forms
Imports System.IO

<ComClass("C2BB88CC-D4C3-4C1C-8076-1A77DADE72A4", "2B5A0258-3CD9-4A63-9109-B7A2F1170C8A", "45FF1EB7-5A36-473B-AB6F-33676C6E4438")> _
Partial Public Class CSymbolListManager

#Region "Public Constants"

    ''' <summary>
    ''' Fixed IDs and names for the built-in My Symbols list and its folder, used by
    ''' CreateMySymbolsFolderAndList.
    ''' </summary>
    Public Const MYSYMBOLS_LIST_ID As String = "0"
    Public Const MYSYMBOLS_LIST_NAME As String = "My Symbols"
    Public Const MYSYMBOLS_FOLDER_ID As String = "0"
    Public Const MYSYMBOLS_FOLDER_NAME As String = "My Symbols"
    ''' <summary>
    ''' The custom groups folder ID is text rather than a number string; CreateMyCustomGroupsFolder
    ''' assigns it.
    ''' </summary>
    Public Const MYGROUPS_FOLDER_ID As String = "MYGROUPS"
    Public Const MYGROUPS_FOLDER_NAME As String = "My Custom Groups"

    Public Const ALL_ANALYZED_LIST_ID As String = "1"
    Public Const POSITIONS_LIST_ID As String = "2"

#End Region

#Region "Class-Level Member Variables"

    'List Management
    Private moSymbolListFolders As CSymbolListFolderCollection
    Private moCriteriaLibrary As CCriteriaRuleLibrary

    'Database Management
    Private moDBSystemLists As CADOConnection
    ''' <summary>
    ''' ADO connection to the profile database in msUserDatabase, created lazily by DBProfileLists.
    ''' </summary>
    Private goDBProfileLists As CADOConnection
    ''' <summary>
    ''' DAO handle on the same file as moDBSystemLists; both are closed and set to Nothing by
    ''' ReleaseDatabaseObjects.
    ''' </summary>
    Private moDAOSystemLists As Database

    'Database Constants
    Private Const BACKUP_LISTS_FILENAME As String = "OmniScanListBackup.osb"
    ''' <summary>
    ''' 255 is the Jet limit on columns per table.
    ''' </summary>
    Private Const MAX_ACCESS_FIELDS As Integer = 255
    Private Const TABLE_LOCKED_ERROR As Integer = -534447384
    Private Const TOO_MANY_FIELDS_ERROR As Integer = -68092944

    'Database Access
    Private msSQLSymbolListTable As String = "Lists"
    Private msSQLSymbolFolderTable As String = "Folders"
    Private msSQLSymbolsTable As String = "Symbols"

    Private msSQLSymbolListTableBackup As String = "ListsBackup"
    Private msSQLSymbolFolderTableBackup As String = "FoldersBackup"
    ''' <summary>
    ''' Name of the lists table held in the profile database.
    ''' </summary>
    Private msProfileListTable As String = "OmniScanLists"

    ''' <summary>
    ''' Set by Initialize before any connection exists, because the lazy properties copy it into the
    ''' connection at creation; a later change takes effect only after the handles are released.
    ''' </summary>
    Private msSystemDatabase As String
    ''' <summary>
    ''' Empty means no profile is loaded; Initialize clears it, InitializeProfile sets it, and
    ''' OpenDatabaseObjects reopens the profile only when it is non-empty.
    ''' </summary>
    Private msUserDatabase As String
    Private msVersion As String

    ''' <summary>
    ''' Becomes True only at the end of a fully successful Initialize; InitializeProfile returns
    ''' False until then.
    ''' </summary>
    Private mbIsInitialized As Boolean
    Private mrsProfileLists As Recordset

#End Region


    ''' <summary>
    ''' The getter creates an empty collection on first read, so callers get a usable collection
    ''' even before any lists are loaded; the setter replaces it as a whole.
    ''' </summary>
    Public Property Folders() As CSymbolListFolderCollection
        Get
            Dim sCallStack As String = String.Empty
            Try

                If moSymbolListFolders Is Nothing Then
                    moSymbolListFolders = New CSymbolListFolderCollection
                End If

                Return moSymbolListFolders
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                  "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
            End Try

        End Get
        Set(ByVal value As CSymbolListFolderCollection)
            moSymbolListFolders = value
        End Set
    End Property

    Public ReadOnly Property IsInitialized() As Boolean
        Get
            Dim sCallStack As String = String.Empty
            Try

                Return mbIsInitialized

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                  "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Builds the connection with a fixed Jet 4.0 string in Share Deny None mode, so the DAO handle
    ''' on the same file can stay open beside it. The object is only constructed here;
    ''' OpenDatabaseObjects calls Open on it.
    ''' </summary>
    Public ReadOnly Property DBSystemLists() As CADOConnection
        Get
            Dim sCallStack As String = String.Empty
            Try

                If moDBSystemLists Is Nothing Then
                    moDBSystemLists = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msSystemDatabase)
                End If

                Return moDBSystemLists

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                  "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Same connection string as DBSystemLists, pointed at msUserDatabase as it stands when the
    ''' object is first created.
    ''' </summary>
    Public ReadOnly Property DBProfileLists() As CADOConnection
        Get
            Dim sCallStack As String = String.Empty
            Try

                If goDBProfileLists Is Nothing Then
                    goDBProfileLists = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msUserDatabase)
                End If

                Return goDBProfileLists

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                  "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
            End Try

        End Get
    End Property

    <CLSCompliant(False)> _
    Public ReadOnly Property DAOSystemLists() As Database
        Get
            Dim sCallStack As String = String.Empty
            Try

                If moDAOSystemLists Is Nothing Then
                    ' The False argument opens the database in shared rather than exclusive mode.
                    moDAOSystemLists = goDBEngine.OpenDatabase(msSystemDatabase, False)
                End If

                Return moDAOSystemLists

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                  "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
            End Try

        End Get
    End Property


#Region "Initialization/Termination Methods"

    ''' <summary>
    ''' Returns True only when every step succeeds; a missing table or a failed list load calls
    ''' Terminate and returns False. Passing bAllowCleanUp as False skips the field rewrite and
    ''' compaction.
    ''' </summary>
    Public Function Initialize(ByVal bAllowCleanUp As Boolean) As Boolean
        Dim bTableMissing As Boolean
        Dim scAddFields As System.Collections.Specialized.StringCollection = Nothing
        Dim scRemoveFields As System.Collections.Specialized.StringCollection = Nothing
        Dim sCallStack As String = String.Empty
        Try
            ' Each missing table is logged before giving up, so one run reports every absent
            ' table, not just the first.
            Dim asTables() As String = {"Folders", "Lists", "IndustryGroups", "FundamentalCriteria", "CriteriaLibrary"}
            Dim i As Integer

            ' Cleared first so OpenDatabaseObjects below does not reopen a profile left over from
            ' an earlier session.
            msUserDatabase = ""
            ' The lists live in the US stock symbols database file, which is why the cleanup below
            ' also has goDBCD release and compact that same database.
            msSystemDatabase = CFileDatabase.GetSymbolsDatabaseName(modMain.gsRootPath, "US", enuSymbolType.enuStock, False)

            ' This must run before the table loop, which reads moDBSystemLists directly;
            ' DBSystemLists creates that field inside OpenDatabaseObjects.
            OpenDatabaseObjects()

            For i = 0 To asTables.Length - 1
                If Not moDBSystemLists.TableExists(asTables(i)) Then
                    Log("{0}: Table does not exists. Upgrade to OmniScan with dbu files.", asTables(i))
                    bTableMissing = True
                End If
            Next

            If bTableMissing Then
                Log("OmniScan not installed or database is corrupted.")
                Terminate()
                Return False
            End If

            msVersion = CStr(DBSystemLists.ExecuteScalar("SELECT Number FROM Version"))

            If Not LoadAllLists() Then
                Terminate()
                Log("Initialize", "OmniScan: Load lists failed.")
                Return False
            End If

            moCriteriaLibrary = CCriteriaRuleLibrary.GetInstance()
            CCriteriaRuleLibrary.LoadCriteriaLibrary(DBSystemLists)

            ' CleanupListFields fills both collections ByRef, and the rewrite runs only when it
            ' returns True. The order matters: every handle on the file, goDBCD's and this
            ' class's, is closed before compacting, then reopened in reverse order.
            If bAllowCleanUp AndAlso CleanupListFields(scAddFields, scRemoveFields) Then
                goDBCD.GetSymbolsDatabase("US", enuSymbolType.enuStock).ReleaseObjects()
                AddRemoveFields(scAddFields, scRemoveFields)
                ReleaseDatabaseObjects()
                goDBCD.CompactDatabase("US", enuSymbolType.enuStock)
                OpenDatabaseObjects()
                goDBCD.GetSymbolsDatabase("US", enuSymbolType.enuStock).OpenObjects()
            End If

            ' Runs after any cleanup, so it works on the reopened connections.
            UpdateAllAnalyzedList()

            ' Registered only on success, so the batch downloader can close and reopen this
            ' class's handles around its own work on the shared file; Terminate removes the same
            ' handlers.
            If goBatchDownload IsNot Nothing Then
                AddHandler goBatchDownload.ReleaseDatabaseObjects, AddressOf ReleaseDatabaseObjects
                AddHandler goBatchDownload.ReOpenDatabaseObjects, AddressOf OpenDatabaseObjects
            End If

            mbIsInitialized = True
            Return True

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
              "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Closes all handles, including the profile, and detaches the batch download handlers;
    ''' mbIsInitialized is left unchanged.
    ''' </summary>
    Public Sub Terminate()
        Dim sCallStack As String = String.Empty
        Try

            ReleaseDatabaseObjects()

            If goBatchDownload IsNot Nothing Then
                RemoveHandler goBatchDownload.ReleaseDatabaseObjects, AddressOf ReleaseDatabaseObjects
                RemoveHandler goBatchDownload.ReOpenDatabaseObjects, AddressOf OpenDatabaseObjects
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
              "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Any previous profile is closed first. An empty path therefore returns False with no profile
    ''' open. The later steps run in order: static lists are loaded and cleaned before the analyzed
    ''' flags are set, and the all-analyzed list is rebuilt last from those flags.
    ''' </summary>
    Public Function InitializeProfile(ByVal sProfileDatabase As String) As Boolean
        Dim sCallStack As String = String.Empty
        Try

            If Not mbIsInitialized Then
                Return False
            End If

            TerminateProfile()

            msUserDatabase = sProfileDatabase
            If msUserDatabase.Length = 0 Then
                Return False
            End If

            OpenProfileDatabase()
            LoadProfileStaticLists()
            CleanupProfileLists()
            SetListsAnalyzedFlag()
            UpdateAllAnalyzedList()

            Return True

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
              "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
        End Try

    End Function

    Public Sub TerminateProfile()
        Dim sCallStack As String = String.Empty
        Try

            CloseProfileDatabase()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
              "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Null checks make repeated calls do nothing for handles that are already closed. Setting the
    ''' fields to Nothing makes the lazy properties build fresh objects on their next read.
    ''' </summary>
    Public Sub ReleaseDatabaseObjects()
        Dim sCallStack As String = String.Empty
        Try

            If moDAOSystemLists IsNot Nothing Then
                moDAOSystemLists.Close()
                moDAOSystemLists = Nothing
            End If

            If moDBSystemLists IsNot Nothing Then
                moDBSystemLists.Close()
                moDBSystemLists = Nothing
            End If

            CloseProfileDatabase()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
              "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reading DBSystemLists recreates the ADO connection if it was released. The DAO handle is
    ''' opened without checking the field, so this is expected to follow ReleaseDatabaseObjects or
    ''' to run before any handle exists, as in Initialize.
    ''' </summary>
    Public Sub OpenDatabaseObjects()
        Dim sCallStack As String = String.Empty
        Try

            DBSystemLists.Open()
            moDAOSystemLists = goDBEngine.OpenDatabase(msSystemDatabase, False)

            If msUserDatabase.Length <> 0 Then
                OpenProfileDatabase()
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
              "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Gives the profile database an empty Lists table with the same columns as the system one.
    ''' Returns True at once if the table already exists, and False when no profile database is open
    ''' or the system connection is not open.
    ''' </summary>
    Public Function AddProfileListsTable() As Boolean
        Dim sCallStack As String = String.Empty
        Try

            If OTUtility2008.modMain.goGlobals.gdbProfile Is Nothing OrElse moDBSystemLists Is Nothing Then
                Return False
            End If

            If DAOTableExists(OTUtility2008.modMain.goGlobals.gdbProfile, "Lists") Then
                Return True
            End If

            ' A temporary link named _OSLists lets the profile database read the system Lists
            ' table's structure.
            DAOCreateLinkedTable(OTUtility2008.modMain.goGlobals.gdbProfile, "_OSLists", "Lists", msSystemDatabase)

            ' WHERE 0=1 matches no rows, so SELECT INTO copies only the column layout into a new
            ' Lists table.
            Dim sSQL As String = "SELECT _OSLists.* INTO [Lists] FROM [_OSLists] WHERE 0=1"
            OTUtility2008.modMain.goGlobals.gdbProfile.Execute(sSQL)
            ' Refreshes TableDefs so the final DAOTableExists check can see the newly created
            ' table.
            OTUtility2008.modMain.goGlobals.gdbProfile.TableDefs.Refresh()

            ' Only the temporary link is dropped; the system Lists table is left unchanged.
            DAODeleteTable(OTUtility2008.modMain.goGlobals.gdbProfile, "_OSLists")

            ' The result reflects whether the copy actually produced the table.
            Return DAOTableExists(OTUtility2008.modMain.goGlobals.gdbProfile, "Lists")

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
              "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Builds the fixed My Symbols folder and its single static list in memory only; nothing is
    ''' written to the database here.
    ''' </summary>
    Public Function CreateMySymbolsFolderAndList() As CSymbolListFolder
        Dim sCallStack As String = String.Empty
        Try
            Dim oFolder As CSymbolListFolder
            Dim oList As New CSymbolList(MYSYMBOLS_LIST_NAME, MYSYMBOLS_LIST_ID)

            With oList
                .ListID = MYSYMBOLS_LIST_ID
                .SetDefaultProperties(enuListType.enuStaticSymbolList)
                ' The built-in list is always analyzed, whatever its other default properties say.
                .IsAlwaysAnalyzed = True
            End With

            oFolder = New CSymbolListFolder(MYSYMBOLS_FOLDER_NAME)
            With oFolder
                .FolderID = MYSYMBOLS_FOLDER_ID
                ' The folder is locked against delete, edit and view so users cannot remove or
                ' rename the built-in entry.
                .IsDeletable = False
                .IsEditable = False
                .IsViewable = False
                .Lists.AddList(oList)
            End With

            Return oFolder

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
              "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Returns the locked, empty folder that holds the user's custom groups.
    ''' </summary>
    Public Function CreateMyCustomGroupsFolder() As CSymbolListFolder
        Dim sCallStack As String = String.Empty
        Try
            Dim oFolder As New CSymbolListFolder(MYGROUPS_FOLDER_NAME)

            With oFolder
                .FolderID = MYGROUPS_FOLDER_ID
                .IsDeletable = False
                .IsEditable = False
                .IsViewable = False
            End With

            Return oFolder

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
              "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Static list membership is kept in FocusList.StaticLists as IDs wrapped in pipes. For
    ''' example, adding list 5 to "|0|" gives "|0||5|". The match pattern '*|5|*' then finds it,
    ''' while a value "|15|" does not match, since the 5 there is not preceded by a pipe.
    ''' </summary>
    Public Function CopySymbolsToStaticList(ByVal oSourceList As CSymbolList, ByVal oDestList As CSymbolList) As Boolean
        Dim atSymbols() As modNSDataStorage.TypeSymbol = Nothing
        Dim nNumSymbols As Integer
        Dim sCallStack As String = String.Empty
        Try
            Dim oGroup As CCustomGroup = Nothing

            ' When the destination is a custom group, the matching group object is also updated in
            ' goGroupsManager, found by the list ID.
            If oDestList.IsCustomGroup Then
                oGroup = modMain.goGroupsManager.Groups(oDestList.ListID)
            End If

            ' Requires a profile database containing FocusList; otherwise returns False without
            ' changing anything.
            If OTUtility2008.modMain.goGlobals.gdbProfile Is Nothing OrElse Not DAOTableExists(OTUtility2008.modMain.goGlobals.gdbProfile, "FocusList") Then
                Return False
            End If

            Dim sSQL As String

            ' The group is filled before the UPDATE below. Once the tags are appended, the NOT
            ' LIKE filter would exclude every symbol, and the group would get nothing.
            If oGroup IsNot Nothing Then
                ' The source SQL is wrapped in parentheses so any OR inside it cannot bind with
                ' the AND that follows. Single quotes in the ID are doubled to keep the SQL
                ' literal intact.
                sSQL = "(" & oSourceList.SQLText & ") AND NOT ([FocusList].[StaticLists] LIKE '*|" & Replace(oDestList.ListID, "'", "''") & "|*')"
                GetSymbolsDAO(OTUtility2008.modMain.goGlobals.gdbProfile, enuSymbolType.enuStock, sSQL, atSymbols, nNumSymbols)

                For Each tSymbol As modNSDataStorage.TypeSymbol In atSymbols
                    oGroup.AddSymbol(New CNSSymbol(tSymbol.sSymbol, tSymbol.sCountry, tSymbol.sExchange, enuSymbolType.enuStock))
                Next
            End If

            ' The join on Symbol lets the source list's criteria refer to Symbols columns. The NOT
            ' LIKE test skips rows that already carry the tag, so running it twice does not append
            ' the ID a second time.
            sSQL = "UPDATE [FocusList] INNER JOIN [Symbols] ON [FocusList].[Symbol] = [Symbols].[Symbol] SET [FocusList].[StaticLists] = [FocusList].[StaticLists] & '|" & _
                Replace(oDestList.ListID, "'", "''") & "|' WHERE (" & oSourceList.SQLText & ") AND NOT ([FocusList].[StaticLists] LIKE '*|" & _
                Replace(oDestList.ListID, "'", "''") & "|*')"
            OTUtility2008.modMain.goGlobals.gdbProfile.Execute(sSQL)

            Return True

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
              "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Fills atSymbols with active symbols (Status='A') that match sFilter and sets nNumSymbols to
    ''' their count. For stocks it also reads sector, group and subgroup, each given an "MG" prefix
    ''' only when not empty: an MGSECT value of 3 gives "MG3", and a null gives "".
    ''' </summary>
    <CLSCompliant(False)> _
    Public Sub GetSymbolsDAO(ByVal oDBDAO As Database, ByVal nType As enuSymbolType, ByVal sFilter As String, ByRef atSymbols() As modNSDataStorage.TypeSymbol, ByRef nNumSymbols As Integer)
        Dim sCallStack As String = String.Empty
        Try
            nNumSymbols = 0
            ' Starts from a zero-length array, so callers get an empty array rather than Nothing
            ' if the query fails before any row is read.
            ReDim atSymbols(-1)

            Dim rs As Recordset
            Dim sSQL As String

            If nType = enuSymbolType.enuStock Then
                sSQL = "SELECT Symbol, Country, Type, Exchange, MGSECT, MG_IG2, MG_IG3"
            Else
                sSQL = "SELECT Symbol, Country, Type, Exchange"
            End If
            sSQL = sSQL & " FROM [Symbols] WHERE (" & sFilter & ") AND (Status='A')"

            rs = oDBDAO.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenForwardOnly, RecordsetOptionEnum.dbReadOnly)

            ' The first size comes from RecordCount. If more rows arrive, the array grows by 2048
            ' at a time: with a count of 0 and 3 rows, it grows to 2049 slots, then is cut to 3 at
            ' the end.
            ReDim atSymbols(rs.RecordCount - 1)

            Do While Not rs.EOF
                If nNumSymbols >= atSymbols.Length Then
                    ReDim Preserve atSymbols(nNumSymbols + 2048)
                End If

                atSymbols(nNumSymbols).sSymbol = CStr(rs.Fields("Symbol").Value)
                atSymbols(nNumSymbols).sCountry = CStr(rs.Fields("Country").Value)
                atSymbols(nNumSymbols).nType = CType(rs.Fields("Type").Value, enuSymbolType)
                atSymbols(nNumSymbols).sExchange = CStr(ScreenForNull(rs.Fields("Exchange").Value, ""))
                ' The name is not selected in the query, so it is always left empty.
                atSymbols(nNumSymbols).sName = ""

                If nType = enuSymbolType.enuStock Then
                    atSymbols(nNumSymbols).sSector = CStr(ScreenForNull(rs.Fields("MGSECT").Value, ""))
                    If atSymbols(nNumSymbols).sSector.Length > 0 Then
                        atSymbols(nNumSymbols).sSector = "MG" & atSymbols(nNumSymbols).sSector
                    End If

                    atSymbols(nNumSymbols).sGroup = CStr(ScreenForNull(rs.Fields("MG_IG2").Value, ""))
                    If atSymbols(nNumSymbols).sGroup.Length > 0 Then
                        atSymbols(nNumSymbols).sGroup = "MG" & atSymbols(nNumSymbols).sGroup
                    End If

                    atSymbols(nNumSymbols).sSubGroup = CStr(ScreenForNull(rs.Fields("MG_IG3").Value, ""))
                    If atSymbols(nNumSymbols).sSubGroup.Length > 0 Then
                        atSymbols(nNumSymbols).sSubGroup = "MG" & atSymbols(nNumSymbols).sSubGroup
                    End If
                End If

                nNumSymbols += 1
                rs.MoveNext()
            Loop

            rs.Close()

            ' Cuts off the unused grown slots; with no rows read, ReDim to -1 leaves an empty
            ' array.
            If atSymbols.Length <> nNumSymbols Then
                ReDim Preserve atSymbols(nNumSymbols - 1)
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
              "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
        End Try
    End Sub

#End Region

End Class
