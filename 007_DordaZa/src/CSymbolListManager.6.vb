Imports AlbeTix
Imports OTUtility2008
Imports dao

''' <summary>
''' The private helpers of CSymbolListManager that the other pieces call: list and folder rows in
''' the Lists and Folders tables of the system lists database (through DAOSystemLists), the
''' analyzed flags of the profile's OmniScanLists table, the list columns of Symbols, and the
''' analyzed-list filters.
''' </summary>
Partial Public Class CSymbolListManager

    Private Const SYSTEM_LIST_ID_LIMIT As Integer = 0

#Region " Database rows "

    ''' <summary>
    ''' Runs one statement on the system lists database; False (logged) when it fails.
    ''' </summary>
    Private Function UpdateDBWithListInfo(ByVal sSQL As String, ByVal nListType As enuListType) As Boolean
        Dim sCallStack As String = String.Empty
        Try
            DAOSystemLists.Execute(sSQL)
            Return True
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The next free list ID (bList) or folder ID: one above the highest stored and in memory.
    ''' </summary>
    Private Function GetNewID(ByVal bList As Boolean, ByVal nListType As enuListType) As Integer
        Dim nMax As Integer = SYSTEM_LIST_ID_LIMIT
        Dim nID As Integer
        Dim oRS As Recordset = DAOSystemLists.OpenRecordset( _
            CStr(IIf(bList, "SELECT Max([ListID]) AS [MaxID] FROM [" & msSQLSymbolListTable & "]", "SELECT Max([FolderID]) AS [MaxID] FROM [" & msSQLSymbolFolderTable & "]")), _
            RecordsetTypeEnum.dbOpenForwardOnly)
        If Not oRS.EOF AndAlso Not IsDBNull(oRS.Fields("MaxID").Value) AndAlso oRS.Fields("MaxID").Value IsNot Nothing Then nMax = Math.Max(nMax, CInt(oRS.Fields("MaxID").Value))
        oRS.Close()
        For Each oFolder As CSymbolListFolder In Folders
            If Not bList AndAlso Integer.TryParse(oFolder.FolderID, nID) Then nMax = Math.Max(nMax, nID)
            If bList Then
                For Each oList As CSymbolList In oFolder.Lists
                    If Integer.TryParse(oList.ListID, nID) Then nMax = Math.Max(nMax, nID)
                Next
            End If
        Next
        Return nMax + 1
    End Function

    ''' <summary>
    ''' Stores the list's analyzed flag in the profile (OmniScanLists, keyed by ListId).
    ''' </summary>
    Private Function SetProfileListAnalyzed(ByVal sListID As String, ByVal bIsAnalyzed As Boolean) As Boolean
        Dim sCallStack As String = String.Empty
        Try
            If mrsProfileLists Is Nothing Then Return False
            mrsProfileLists.Seek("=", sListID)
            If mrsProfileLists.NoMatch Then
                mrsProfileLists.AddNew()
                mrsProfileLists.Fields("ListId").Value = sListID
            Else
                mrsProfileLists.Edit()
            End If
            mrsProfileLists.Fields("IsAnalyzed").Value = bIsAnalyzed
            mrsProfileLists.Update()
            Return True
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
            Return False
        End Try
    End Function

    Private Sub OpenProfileDatabase()
        CloseProfileDatabase()
        If OTUtility2008.modMain.goGlobals.gdbProfile Is Nothing Then Exit Sub
        mrsProfileLists = OTUtility2008.modMain.goGlobals.gdbProfile.OpenRecordset(msProfileListTable, RecordsetTypeEnum.dbOpenTable)
        mrsProfileLists.Index = "ListIdIndex"
    End Sub

    Private Sub CloseProfileDatabase()
        If mrsProfileLists IsNot Nothing Then
            mrsProfileLists.Close()
            mrsProfileLists = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Symbols can take another list column while it is under Access's field limit.
    ''' </summary>
    Private Function IsDBFieldAvailable(ByVal oSymbolList As CSymbolList) As Boolean
        Dim oTable As TableDef = DAOSystemLists.TableDefs(msSQLSymbolsTable)
        For i As Integer = 0 To oTable.Fields.Count - 1
            If String.Compare(oTable.Fields(i).Name, oSymbolList.ListShortName, True) = 0 Then Return True
        Next
        Return oTable.Fields.Count < MAX_ACCESS_FIELDS
    End Function

    ''' <summary>
    ''' Adds the list's result column to Symbols (0 = not in the list); with bClear an existing
    ''' column is reset to 0.
    ''' </summary>
    Private Sub AddListDBField(ByVal oSymbolList As CSymbolList, ByVal bClear As Boolean)
        Dim oTable As TableDef = DAOSystemLists.TableDefs(msSQLSymbolsTable)
        Dim bExists As Boolean
        For i As Integer = 0 To oTable.Fields.Count - 1
            If String.Compare(oTable.Fields(i).Name, oSymbolList.ListShortName, True) = 0 Then bExists = True
        Next
        If Not bExists Then
            DAOSystemLists.Execute("ALTER TABLE [" & msSQLSymbolsTable & "] ADD COLUMN [" & oSymbolList.ListShortName & "] SHORT")
            DAOSystemLists.TableDefs.Refresh()
        End If
        If bClear OrElse Not bExists Then DAOSystemLists.Execute("UPDATE [" & msSQLSymbolsTable & "] SET [" & oSymbolList.ListShortName & "] = 0")
    End Sub

    ''' <summary>
    ''' Reads the folders and their lists (lists built on another list go under it).
    ''' </summary>
    Private Function LoadAllLists() As Boolean
        Dim oRS As Recordset
        Dim oFolder As CSymbolListFolder
        Dim colLists As New Dictionary(Of String, CSymbolList)
        Dim colParents As New Dictionary(Of String, String)

        Folders = New CSymbolListFolderCollection
        oRS = DAOSystemLists.OpenRecordset("SELECT * FROM [" & msSQLSymbolFolderTable & "] ORDER BY [FolderID]", RecordsetTypeEnum.dbOpenForwardOnly)
        Do While Not oRS.EOF
            oFolder = New CSymbolListFolder(CStr(oRS.Fields("FolderName").Value))
            oFolder.FolderID = CStr(oRS.Fields("FolderID").Value)
            oFolder.IsEditable = CBool(oRS.Fields("IsEditable").Value)
            oFolder.IsViewable = CBool(oRS.Fields("IsViewable").Value)
            oFolder.IsDeletable = CBool(oRS.Fields("IsDeletable").Value)
            Folders.AddFolder(oFolder)
            oRS.MoveNext()
        Loop
        oRS.Close()

        oRS = DAOSystemLists.OpenRecordset("SELECT * FROM [" & msSQLSymbolListTable & "] ORDER BY [ListID]", RecordsetTypeEnum.dbOpenForwardOnly)
        Do While Not oRS.EOF
            Dim oList As New CSymbolList(CStr(oRS.Fields("ListName").Value), CStr(oRS.Fields("FolderID").Value))
            With oList
                .ListID = CStr(oRS.Fields("ListID").Value)
                .Description = CStr(ScreenForNull(oRS.Fields("Description").Value, .ListName))
                .ParentListID = CStr(ScreenForNull(oRS.Fields("ParentListID").Value, .ListID))
                .IsEditable = CBool(oRS.Fields("IsEditable").Value)
                .ListType = CType(IIf(.IsEditable, enuListType.enuCustomList, enuListType.enuSystemList), enuListType)
                .IsViewable = CBool(oRS.Fields("IsViewable").Value)
                .IsDeletable = CBool(oRS.Fields("IsDeletable").Value)
                .IsAnalyzed = CBool(oRS.Fields("IsAnalyzed").Value)
                .IsAlwaysAnalyzed = CBool(oRS.Fields("IsAlwaysAnalyzed").Value)
                .IsQueryBased = CBool(oRS.Fields("IsQueryBased").Value)
                .BasedOn = CStr(ScreenForNull(oRS.Fields("BasedOn").Value, ""))
                .Count = CInt(ScreenForNull(oRS.Fields("TotalCount").Value, 0))
                .Periodicity = CType(CInt(ScreenForNull(oRS.Fields("Periodicity").Value, CInt(enuPeriodicity.enuPeriodDaily))), enuPeriodicity)
                .Compression = CShort(ScreenForNull(oRS.Fields("Compression").Value, 1))
                .SQLText = CStr(ScreenForNull(oRS.Fields("SQLText").Value, ""))
                .Script = CStr(ScreenForNull(oRS.Fields("Script").Value, ""))
            End With
            colLists(oList.ListID) = oList
            colParents(oList.ListID) = oList.ParentListID
            oRS.MoveNext()
        Loop
        oRS.Close()

        For Each oList As CSymbolList In colLists.Values
            If colParents(oList.ListID) <> oList.ListID AndAlso colLists.ContainsKey(colParents(oList.ListID)) Then
                colLists(colParents(oList.ListID)).Lists.AddList(oList)
            Else
                oFolder = FindFolderByID(oList.FolderID)
                If oFolder IsNot Nothing Then oFolder.Lists.AddList(oList)
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Stores a list's new symbol count.
    ''' </summary>
    Public Sub UpdateListCount(ByVal sListId As String, ByVal nNewCount As Integer)
        Dim oList As CSymbolList = FindListByID(sListId)
        If oList Is Nothing Then Exit Sub
        oList.Count = nNewCount
        If oList.IsOmniScan Then
            Dim oQD As QueryDef = DAOSystemLists.CreateQueryDef("", "PARAMETERS [parCount] Long, [parListID] Long; " & _
                "UPDATE [" & msSQLSymbolListTable & "] SET [TotalCount] = [parCount] WHERE [ListID] = [parListID]")
            oQD.Parameters("parCount").Value = nNewCount
            oQD.Parameters("parListID").Value = CInt(sListId)
            oQD.Execute()
        End If
    End Sub

#End Region

#Region " Analyzed-list filters "

    Private Function JoinAnalyzedSQL(ByVal nListType As enuListType) As String
        Dim asSQL As New List(Of String)
        For Each oList As CSymbolList In GetLists(True, "")
            If oList.ListType = nListType AndAlso oList.SQLText.Length > 0 Then asSQL.Add("(" & oList.SQLText & ")")
        Next
        Return String.Join(" OR ", asSQL.ToArray())
    End Function

    ''' <summary>
    ''' The filter of every analyzed scan list (a symbol in any of them).
    ''' </summary>
    Public Function GetScanListsAnalyzedSQL(Optional ByVal dbProfile As Database = Nothing) As String
        Dim asSQL As New List(Of String)
        For Each oList As CSymbolList In GetLists(True, "")
            If oList.IsOmniScan AndAlso oList.ListID <> ALL_ANALYZED_LIST_ID AndAlso oList.ListID <> POSITIONS_LIST_ID AndAlso oList.SQLText.Length > 0 Then asSQL.Add("(" & oList.SQLText & ")")
        Next
        Return String.Join(" OR ", asSQL.ToArray())
    End Function

    Public Function GetStaticListsAnalyzedSQL() As String
        Return JoinAnalyzedSQL(enuListType.enuStaticSymbolList)
    End Function

    Public Function GetCustomGroupsAnalyzedSQL() As String
        Return JoinAnalyzedSQL(enuListType.enuCustomGroup)
    End Function

    Public Function GetPositionsListsAnalyzedSQL() As String
        Dim oList As CSymbolList = FindListByID(POSITIONS_LIST_ID)
        If oList Is Nothing OrElse Not oList.IsAnalyzed Then Return ""
        Return oList.SQLText
    End Function

#End Region

#Region " Scripts, files and cleanup "

    Public Function LoadOmniScript(ByVal sScript As String, ByVal oSymbolList As CSymbolList, ByVal bCompile As Boolean) As Boolean
        Throw New NotImplementedException()
    End Function

    Private Sub CreateOmniScript(ByVal oSymbolList As CSymbolList, ByVal bSave As Boolean)
        Throw New NotImplementedException()
    End Sub

    Public Function UpdateOmniScript(ByVal oSymbolList As CSymbolList) As Boolean
        Throw New NotImplementedException()
    End Function

    Private Sub LoadProfileStaticLists()
        Throw New NotImplementedException()
    End Sub

    Private Sub CleanupProfileLists()
        Throw New NotImplementedException()
    End Sub

    Private Function CleanupListFields(ByRef scAddFields As System.Collections.Specialized.StringCollection, ByRef scRemoveFields As System.Collections.Specialized.StringCollection) As Boolean
        Throw New NotImplementedException()
    End Function

    Private Sub AddRemoveFields(ByVal scAddFields As System.Collections.Specialized.StringCollection, ByVal scRemoveFields As System.Collections.Specialized.StringCollection)
        Throw New NotImplementedException()
    End Sub

    Private Function ImportSymbolList(ByVal oFolder As CSymbolListFolder) As CSymbolList
        Throw New NotImplementedException()
    End Function

    Private Function ExportSymbolLists(ByVal oSymbolLists As CSymbolListCollection, ByVal bBackup As Boolean) As Boolean
        Throw New NotImplementedException()
    End Function

    Private Function BackupSymbolLists(ByVal oFolders As CSymbolListFolderCollection, ByVal bBackup As Boolean) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Function RestoreFromBackup() As Boolean
        Throw New NotImplementedException()
    End Function

    Public Function BackupOmniScan() As Boolean
        Throw New NotImplementedException()
    End Function

    Public Sub LoadCustomGroups()
        Throw New NotImplementedException()
    End Sub

#End Region

End Class
