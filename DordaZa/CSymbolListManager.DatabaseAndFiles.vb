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

    ''' <summary>
    ''' GetNewID starts its maximum here, so empty tables with no lists in memory give nMax 0 and a
    ''' first ID of 1.
    ''' </summary>
    Private Const SYSTEM_LIST_ID_LIMIT As Integer = 0

#Region " Database rows "

    ''' <summary>
    ''' Runs one statement on the system lists database; False (logged) when it fails.
    ''' </summary>
    Private Function UpdateDBWithListInfo(ByVal sSQL As String, ByVal nListType As enuListType) As Boolean
        ' sCallStack is handed to FilterNativeException in the When clause, and whatever it holds
        ' then is appended to the logged stack after the native marker.
        Dim sCallStack As String = String.Empty
        Try
            ' The same statement may run on the profile database or on the system lists database,
            ' depending on what ListsDatabase picks for nListType.
            ListsDatabase(nListType).Execute(sSQL)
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
        ' The query below sees only the system lists database; the in-memory loop afterwards also
        ' covers lists that came from the profile.
        Dim nMax As Integer = SYSTEM_LIST_ID_LIMIT
        Dim nID As Integer
        ' Max over an empty table still returns one row whose MaxID is Null. IIf returns Object,
        ' so CStr is needed, and both SQL strings are built whichever one is chosen.
        Dim oRS As Recordset = DAOSystemLists.OpenRecordset( _
            CStr(IIf(bList, "SELECT Max([ListID]) AS [MaxID] FROM [" & msSQLSymbolListTable & "]", "SELECT Max([FolderID]) AS [MaxID] FROM [" & msSQLSymbolFolderTable & "]")), _
            RecordsetTypeEnum.dbOpenForwardOnly)
        ' The EOF and IsDBNull checks keep CInt from failing on an empty table; nMax then stays at
        ' SYSTEM_LIST_ID_LIMIT.
        If Not oRS.EOF AndAlso Not IsDBNull(oRS.Fields("MaxID").Value) AndAlso oRS.Fields("MaxID").Value IsNot Nothing Then nMax = Math.Max(nMax, CInt(oRS.Fields("MaxID").Value))
        oRS.Close()
        ' IDs already handed out in memory are counted too, so they are not reused. Non-numeric
        ' IDs fail TryParse and are skipped. Example: stored Max ListID 12, a list "15" in a
        ' folder and a group list "ABC" give 16.
        For Each oFolder As CSymbolListFolder In Folders
            If Not bList AndAlso Integer.TryParse(oFolder.FolderID, nID) Then nMax = Math.Max(nMax, nID)
            If bList Then
                ' Only the lists held directly in each folder are walked here; lists nested under
                ' another list are covered by the stored maximum.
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
            ' mrsProfileLists is Nothing until OpenProfileDatabase has opened it, and stays so
            ' without a profile; nothing is written then.
            If mrsProfileLists Is Nothing Then Return False
            ' Seek only works on the table-type recordset with the ListIdIndex that
            ' OpenProfileDatabase sets.
            mrsProfileLists.Seek("=", sListID)
            ' A missing ID gets a new row; an existing one is edited in place, so repeated calls
            ' keep one row per list here.
            If mrsProfileLists.NoMatch Then
                mrsProfileLists.AddNew()
                mrsProfileLists.Fields("ListId").Value = sListID
            Else
                mrsProfileLists.Edit()
            End If
            mrsProfileLists.Fields("IsAnalyzed").Value = bIsAnalyzed
            ' Update commits either the AddNew or the Edit begun above. Without it the change is
            ' lost.
            mrsProfileLists.Update()
            Return True
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Closing first keeps a second call from leaving the earlier recordset open. Without a profile
    ''' database, mrsProfileLists stays Nothing and its users treat that as nothing to do.
    ''' </summary>
    Private Sub OpenProfileDatabase()
        CloseProfileDatabase()
        If OTUtility2008.modMain.goGlobals.gdbProfile Is Nothing Then Exit Sub
        AddProfileAnalyzedTable(OTUtility2008.modMain.goGlobals.gdbProfile)
        ' dbOpenTable gives the table-type recordset that Seek in SetProfileListAnalyzed needs.
        mrsProfileLists = OTUtility2008.modMain.goGlobals.gdbProfile.OpenRecordset(msProfileListTable, RecordsetTypeEnum.dbOpenTable)
        ' This index makes Seek compare against ListId.
        mrsProfileLists.Index = "ListIdIndex"
    End Sub

    ''' <summary>
    ''' Setting the field to Nothing after Close lets SetProfileListAnalyzed and CleanupProfileLists
    ''' see that no recordset is open.
    ''' </summary>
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
        ' Field names are compared without case. A list whose column already exists is available
        ' whatever the field count; only a new column is limited.
        Dim oTable As TableDef = DAOSystemLists.TableDefs(msSQLSymbolsTable)
        For i As Integer = 0 To oTable.Fields.Count - 1
            If String.Compare(oTable.Fields(i).Name, oSymbolList.ListShortName, True) = 0 Then Return True
        Next
        ' Example: with Fields.Count at MAX_ACCESS_FIELDS - 1 one more column fits; at
        ' MAX_ACCESS_FIELDS it does not.
        Return oTable.Fields.Count < MAX_ACCESS_FIELDS
    End Function

    ''' <summary>
    ''' Adds the list's result column to Symbols (0 = not in the list); with bClear an existing
    ''' column is reset to 0.
    ''' </summary>
    Private Sub AddListDBField(ByVal oSymbolList As CSymbolList, ByVal bClear As Boolean)
        Dim oTable As TableDef = DAOSystemLists.TableDefs(msSQLSymbolsTable)
        Dim bExists As Boolean
        ' The loop does not stop at a match; bExists only records whether any field name matches
        ' without regard to case.
        For i As Integer = 0 To oTable.Fields.Count - 1
            If String.Compare(oTable.Fields(i).Name, oSymbolList.ListShortName, True) = 0 Then bExists = True
        Next
        If Not bExists Then
            ' The column type is SHORT, and it is named by the list's short name.
            DAOSystemLists.Execute("ALTER TABLE [" & msSQLSymbolsTable & "] ADD COLUMN [" & oSymbolList.ListShortName & "] SHORT")
            ' Refresh makes the new column show in TableDefs for later checks such as
            ' IsDBFieldAvailable and CleanupListFields.
            DAOSystemLists.TableDefs.Refresh()
        End If
        ' A newly added column holds Null in existing rows, so it is always set to 0 here. An
        ' existing column keeps its values unless bClear is set.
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

        ' Folders is replaced outright, so any folder added earlier (My Symbols, custom groups) is
        ' gone; LoadProfileStaticLists and LoadCustomGroups add theirs back only when called after
        ' this.
        Folders = New CSymbolListFolderCollection
        ' Folders are added in FolderID order.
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

        ' Rows come in ListID order, and so do the lists' places in colLists.
        oRS = DAOSystemLists.OpenRecordset("SELECT * FROM [" & msSQLSymbolListTable & "] ORDER BY [ListID]", RecordsetTypeEnum.dbOpenForwardOnly)
        Do While Not oRS.EOF
            Dim oList As New CSymbolList(CStr(oRS.Fields("ListName").Value), CStr(oRS.Fields("FolderID").Value))
            With oList
                .ListID = CStr(oRS.Fields("ListID").Value)
                ' A Null Description falls back to the list name, and a Null ParentListID to the
                ' list's own ID, which marks a list with no parent.
                .Description = CStr(ScreenForNull(oRS.Fields("Description").Value, .ListName))
                .ParentListID = CStr(ScreenForNull(oRS.Fields("ParentListID").Value, .ListID))
                .IsEditable = CBool(oRS.Fields("IsEditable").Value)
                ' The type is derived only from IsEditable: editable rows become custom lists, the
                ' rest system lists. Static lists come from the profile in LoadProfileStaticLists
                ' instead.
                .ListType = CType(IIf(.IsEditable, enuListType.enuCustomList, enuListType.enuSystemList), enuListType)
                .IsViewable = CBool(oRS.Fields("IsViewable").Value)
                .IsDeletable = CBool(oRS.Fields("IsDeletable").Value)
                .IsAnalyzed = CBool(oRS.Fields("IsAnalyzed").Value)
                .IsAlwaysAnalyzed = CBool(oRS.Fields("IsAlwaysAnalyzed").Value)
                .IsQueryBased = CBool(oRS.Fields("IsQueryBased").Value)
                .BasedOn = CStr(ScreenForNull(oRS.Fields("BasedOn").Value, ""))
                .Count = CInt(ScreenForNull(oRS.Fields("TotalCount").Value, 0))
                ' A Null Periodicity becomes daily and a Null Compression becomes 1, the same
                ' defaults ReadListFields uses.
                .Periodicity = CType(CInt(ScreenForNull(oRS.Fields("Periodicity").Value, CInt(enuPeriodicity.enuPeriodDaily))), enuPeriodicity)
                .Compression = CShort(ScreenForNull(oRS.Fields("Compression").Value, 1))
                .SQLText = CStr(ScreenForNull(oRS.Fields("SQLText").Value, ""))
                .Script = CStr(ScreenForNull(oRS.Fields("Script").Value, ""))
            End With
            ' Keyed by ListID; a repeated ID replaces the earlier list in both dictionaries.
            colLists(oList.ListID) = oList
            colParents(oList.ListID) = oList.ParentListID
            oRS.MoveNext()
        Loop
        oRS.Close()

        ' Parents are resolved only after every row is read, so a list can nest under a parent
        ' with a higher ID. Example: list 7 with ParentListID 3 goes into list 3's Lists; list 9
        ' whose ParentListID is 9, or an ID not loaded, goes into its folder.
        For Each oList As CSymbolList In colLists.Values
            If colParents(oList.ListID) <> oList.ListID AndAlso colLists.ContainsKey(colParents(oList.ListID)) Then
                colLists(colParents(oList.ListID)).Lists.AddList(oList)
            Else
                oFolder = FindFolderByID(oList.FolderID)
                ' A list whose folder is not found is attached nowhere, but its script is still
                ' loaded below.
                If oFolder IsNot Nothing Then oFolder.Lists.AddList(oList)
            End If
        Next
        ' LoadOmniScript resolves StartList IDs through FindListByID, so scripts are read only
        ' after every list has been placed. With bCompile False nothing is compiled here.
        For Each oList As CSymbolList In colLists.Values
            LoadOmniScript(oList.Script, oList, False)
        Next
        ' Errors are not caught here, so a failing read reaches the caller instead of returning
        ' False.
        Return True
    End Function

    ''' <summary>
    ''' Stores a list's new symbol count.
    ''' </summary>
    Public Sub UpdateListCount(ByVal sListId As String, ByVal nNewCount As Integer)
        Dim oList As CSymbolList = FindListByID(sListId)
        ' Unknown IDs are ignored.
        If oList Is Nothing Then Exit Sub
        ' The in-memory count changes for every list found, but only OmniScan lists have their
        ' stored TotalCount updated.
        oList.Count = nNewCount
        If oList.IsOmniScan Then
            ' The empty name makes a temporary QueryDef that is not saved in the database. The
            ' parameters carry the values without building them into the SQL.
            Dim oQD As QueryDef = DAOSystemLists.CreateQueryDef("", "PARAMETERS [parCount] Long, [parListID] Long; " & _
                "UPDATE [" & msSQLSymbolListTable & "] SET [TotalCount] = [parCount] WHERE [ListID] = [parListID]")
            oQD.Parameters("parCount").Value = nNewCount
            ' CInt needs a numeric ListID here, as the parameter is declared Long.
            oQD.Parameters("parListID").Value = CInt(sListId)
            oQD.Execute()
        End If
    End Sub

#End Region

#Region " Analyzed-list filters "

    ''' <summary>
    ''' Each list of the given type that has SQL is wrapped in parentheses, so its own AND/OR
    ''' grouping survives the join. Example: "[A] &lt;&gt; 0" and "[B] &gt; 1" give "([A] &lt;&gt;
    ''' 0) OR ([B] &gt; 1)". With no match the result is "".
    ''' </summary>
    Private Function JoinAnalyzedSQL(ByVal nListType As enuListType) As String
        Dim asSQL As New List(Of String)
        ' Only the lists GetLists(True, "") returns are looked at.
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
            ' All Analyzed and Positions are left out here, as they keep no column and are filters
            ' over the other lists; lists with empty SQLText add nothing.
            If oList.IsOmniScan AndAlso oList.ListID <> ALL_ANALYZED_LIST_ID AndAlso oList.ListID <> POSITIONS_LIST_ID AndAlso oList.SQLText.Length > 0 Then asSQL.Add("(" & oList.SQLText & ")")
        Next
        ' An empty string is returned when no list qualifies, the same as in JoinAnalyzedSQL.
        Return String.Join(" OR ", asSQL.ToArray())
    End Function

    ''' <summary>
    ''' Static lists are matched by ListType, which LoadProfileStaticLists sets for every profile
    ''' row.
    ''' </summary>
    Public Function GetStaticListsAnalyzedSQL() As String
        Return JoinAnalyzedSQL(enuListType.enuStaticSymbolList)
    End Function

    ''' <summary>
    ''' Custom group lists get their type from SetDefaultProperties in LoadCustomGroups.
    ''' </summary>
    Public Function GetCustomGroupsAnalyzedSQL() As String
        Return JoinAnalyzedSQL(enuListType.enuCustomGroup)
    End Function

    Public Function GetPositionsListsAnalyzedSQL() As String
        Dim oList As CSymbolList = FindListByID(POSITIONS_LIST_ID)
        ' A missing Positions list and one that is not analyzed both give "".
        If oList Is Nothing OrElse Not oList.IsAnalyzed Then Return ""
        ' The single list's SQL is returned as it stands, without the parentheses the joined
        ' filters get.
        Return oList.SQLText
    End Function

#End Region

#Region " Scripts, files and cleanup "

    ''' <summary>
    ''' This is the root element name CreateOmniScript writes. LoadOmniScript reads the root's
    ''' children whatever the root is called.
    ''' </summary>
    Private Const SCRIPT_ROOT As String = "OmniScript"
    ''' <summary>
    ''' The filter text alternates a label and a pattern, separated by "|", for the file dialogs in
    ''' PickListsFile.
    ''' </summary>
    Private Const EXPORT_FILTER As String = "OmniScan Lists (*.osl)|*.osl|All Files (*.*)|*.*"

    ''' <summary>
    ''' The database that holds the list rows of a type: static lists live in the profile's Lists
    ''' table (AddProfileListsTable), every other list in the system lists database.
    ''' </summary>
    Private Function ListsDatabase(ByVal nListType As enuListType) As Database
        ' Static lists use the profile only when a profile database is open and already has a
        ' Lists table; otherwise they fall back to the system lists database like every other
        ' type.
        If nListType = enuListType.enuStaticSymbolList AndAlso OTUtility2008.modMain.goGlobals.gdbProfile IsNot Nothing AndAlso _
            DAOTableExists(OTUtility2008.modMain.goGlobals.gdbProfile, msSQLSymbolListTable) Then
            Return OTUtility2008.modMain.goGlobals.gdbProfile
        End If
        Return DAOSystemLists
    End Function

    ''' <summary>
    ''' Reads the list (its start lists, static symbols and criteria rules) from its script, the
    ''' XML CreateOmniScript writes; an empty script gives none. With
    ''' bCompile the list is compiled afterwards. False when the script cannot be read.
    ''' </summary>
    Public Function LoadOmniScript(ByVal sScript As String, ByVal oSymbolList As CSymbolList, ByVal bCompile As Boolean) As Boolean
        Dim sCallStack As String = String.Empty
        Dim oDoc As New System.Xml.XmlDocument
        Dim oStart As CSymbolList
        Dim oRule As CCriteriaRule
        Dim sErrors As String = ""
        Try
            ' The three collections are cleared before parsing, so a blank script leaves the list
            ' with no start lists, static symbols or rules.
            oSymbolList.StartLists.Clear()
            oSymbolList.StaticSymbols.Clear()
            oSymbolList.CriteriaRules.Clear()
            If sScript IsNot Nothing AndAlso sScript.Trim.Length > 0 Then
                oDoc.LoadXml(sScript)
                ' Only direct children of the root element are read; element names not matched
                ' below are ignored.
                For Each oNode As System.Xml.XmlElement In oDoc.DocumentElement.ChildNodes
                    Select Case oNode.Name
                        Case "StartList"
                            ' Start lists are looked up by ID among the loaded lists; an ID not
                            ' found is dropped and a repeated one is skipped. Lists loaded later
                            ' are picked up when the script is read again.
                            oStart = FindListByID(oNode.GetAttribute("ID"))
                            If oStart IsNot Nothing AndAlso Not oSymbolList.StartLists.Contains(oStart) Then oSymbolList.StartLists.AddList(oStart)
                        Case "Symbol"
                            ' Each symbol is both item and key, so a repeated symbol is added
                            ' once.
                            If Not oSymbolList.StaticSymbols.Contains(oNode.InnerText) Then oSymbolList.StaticSymbols.Add(oNode.InnerText, oNode.InnerText)
                        Case "Rule"
                            oRule = New CCriteriaRule
                            oRule.Name = oNode.GetAttribute("Name")
                            oRule.RuleText = oNode.GetAttribute("Text")
                            oRule.Description = oNode.GetAttribute("Description")
                            oRule.SQLText = oNode.GetAttribute("SQL")
                            ' Val reads the leading number, so a missing Type attribute ("") gives
                            ' rule type 0.
                            oRule.CriteriaRuleType = CType(CInt(Val(oNode.GetAttribute("Type"))), enuCriteriaRuleType)
                            oRule.FieldShortName = oNode.GetAttribute("Field")
                            oRule.FieldDisplayName = oNode.GetAttribute("FieldName")
                            ' GetAttribute returns "" for a missing attribute, so the "0" prefix
                            ' makes that parse as 0. Example: "12.5" becomes "012.5", which is
                            ' 12.5. The invariant culture matches how CreateOmniScript writes the
                            ' values.
                            oRule.LowerValue = Decimal.Parse("0" & oNode.GetAttribute("Lower"), Globalization.CultureInfo.InvariantCulture)
                            oRule.UpperValue = Decimal.Parse("0" & oNode.GetAttribute("Upper"), Globalization.CultureInfo.InvariantCulture)
                            ' Only the exact text "1" turns percentage on; a missing attribute
                            ' gives False.
                            oRule.IsUsingPercentage = (oNode.GetAttribute("Percent") = "1")
                            oRule.Symbol = oNode.GetAttribute("Symbol")
                            oSymbolList.CriteriaRules.Add(oRule)
                    End Select
                Next
            End If
            ' Script is set only after the whole script has been read; when reading throws, the
            ' list keeps its old Script.
            oSymbolList.Script = sScript
            ' With bCompile the result of Compile is returned in place of True.
            If bCompile Then Return oSymbolList.Compile(sErrors, -1, False)
            Return True
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the list's start lists, static symbols and criteria rules into its Script (XML);
    ''' with bSave the script is stored in the list's row too.
    ''' </summary>
    Private Sub CreateOmniScript(ByVal oSymbolList As CSymbolList, ByVal bSave As Boolean)
        Dim oDoc As New System.Xml.XmlDocument
        Dim oRoot As System.Xml.XmlElement = oDoc.CreateElement(SCRIPT_ROOT)
        Dim oNode As System.Xml.XmlElement
        Dim oQD As QueryDef

        oDoc.AppendChild(oRoot)
        ' The Version attribute is written but LoadOmniScript does not read it.
        oRoot.SetAttribute("Version", "1")
        For Each oStart As CSymbolList In oSymbolList.StartLists
            oNode = oDoc.CreateElement("StartList")
            oNode.SetAttribute("ID", oStart.ListID)
            oRoot.AppendChild(oNode)
        Next
        ' Symbols are written as element text, which LoadOmniScript reads back through InnerText.
        For Each sSymbol As String In oSymbolList.StaticSymbols
            oNode = oDoc.CreateElement("Symbol")
            oNode.InnerText = sSymbol
            oRoot.AppendChild(oNode)
        Next
        For Each oRule As CCriteriaRule In oSymbolList.CriteriaRules
            oNode = oDoc.CreateElement("Rule")
            oNode.SetAttribute("Type", CStr(CInt(oRule.CriteriaRuleType)))
            oNode.SetAttribute("Name", oRule.Name)
            oNode.SetAttribute("Text", oRule.RuleText)
            oNode.SetAttribute("Description", oRule.Description)
            oNode.SetAttribute("SQL", oRule.SQLText)
            oNode.SetAttribute("Field", oRule.FieldShortName)
            oNode.SetAttribute("FieldName", oRule.FieldDisplayName)
            ' The invariant culture always uses "." as the decimal separator, so the value reads
            ' back on any locale. Example: 1.5 is written "1.5" and parsed back from "01.5" as
            ' 1.5.
            oNode.SetAttribute("Lower", oRule.LowerValue.ToString(Globalization.CultureInfo.InvariantCulture))
            oNode.SetAttribute("Upper", oRule.UpperValue.ToString(Globalization.CultureInfo.InvariantCulture))
            ' Percentage is stored as "1" or "0", the only forms LoadOmniScript tells apart.
            oNode.SetAttribute("Percent", CStr(IIf(oRule.IsUsingPercentage, "1", "0")))
            oNode.SetAttribute("Symbol", oRule.Symbol)
            oRoot.AppendChild(oNode)
        Next
        ' Script is replaced even when bSave is False; only the stored row depends on bSave.
        oSymbolList.Script = oDoc.OuterXml

        ' Custom groups have no row in any Lists table, so they are never saved. ListsDatabase
        ' sends static lists to the profile's table.
        If bSave AndAlso Not oSymbolList.IsCustomGroup Then
            oQD = ListsDatabase(oSymbolList.ListType).CreateQueryDef("", "PARAMETERS [parScript] Memo, [parListID] Long; " & _
                "UPDATE [" & msSQLSymbolListTable & "] SET [Script] = [parScript] WHERE [ListID] = [parListID]")
            oQD.Parameters("parScript").Value = oSymbolList.Script
            ' The ListID must be numeric, as CInt converts it for the Long parameter.
            oQD.Parameters("parListID").Value = CInt(oSymbolList.ListID)
            oQD.Execute()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the list's script and stores it with its start lists (BasedOn) and edit time.
    ''' Custom groups have no row and always succeed.
    ''' </summary>
    Public Function UpdateOmniScript(ByVal oSymbolList As CSymbolList) As Boolean
        Dim sCallStack As String = String.Empty
        Dim oQD As QueryDef
        Try
            ' bSave is False because the UPDATE below writes Script together with BasedOn and
            ' LastEdited in one statement.
            CreateOmniScript(oSymbolList, False)
            ' Custom groups return True before the numeric ListID conversion below.
            If oSymbolList.IsCustomGroup Then Return True
            oQD = ListsDatabase(oSymbolList.ListType).CreateQueryDef("", "PARAMETERS [parScript] Memo, [parBasedOn] Text, [parEdited] DateTime, [parListID] Long; " & _
                "UPDATE [" & msSQLSymbolListTable & "] SET [Script] = [parScript], [BasedOn] = [parBasedOn], [LastEdited] = [parEdited] WHERE [ListID] = [parListID]")
            oQD.Parameters("parScript").Value = oSymbolList.Script
            oQD.Parameters("parBasedOn").Value = oSymbolList.BasedOn
            ' LastEdited gets the local time of this call.
            oQD.Parameters("parEdited").Value = Now
            oQD.Parameters("parListID").Value = CInt(oSymbolList.ListID)
            oQD.Execute()
            Return True
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A list as a row of the Lists table (or a list element of an export file) describes it.
    ''' </summary>
    Private Shared Sub ReadListFields(ByVal oList As CSymbolList, ByVal oGet As Func(Of String, Object))
        ' oGet hides where values come from: a recordset field in LoadProfileStaticLists, or an
        ' attribute (DBNull when missing) in ReadListElement. Either way ScreenForNull's defaults
        ' apply.
        With oList
            .ListID = CStr(ScreenForNull(oGet("ListID"), ""))
            .ListName = CStr(ScreenForNull(oGet("ListName"), ""))
            .FolderID = CStr(ScreenForNull(oGet("FolderID"), ""))
            ' This has to follow ListName, as a missing Description falls back to the name just
            ' read.
            .Description = CStr(ScreenForNull(oGet("Description"), .ListName))
            ' Likewise a missing ParentListID falls back to the ListID set above, which marks a
            ' list with no parent.
            .ParentListID = CStr(ScreenForNull(oGet("ParentListID"), .ListID))
            ' Missing flags default to editable, viewable and deletable. Missing analyzed flags
            ' default to False.
            .IsEditable = CBool(ScreenForNull(oGet("IsEditable"), True))
            .IsViewable = CBool(ScreenForNull(oGet("IsViewable"), True))
            .IsDeletable = CBool(ScreenForNull(oGet("IsDeletable"), True))
            .IsAnalyzed = CBool(ScreenForNull(oGet("IsAnalyzed"), False))
            .IsAlwaysAnalyzed = CBool(ScreenForNull(oGet("IsAlwaysAnalyzed"), False))
            .IsQueryBased = CBool(ScreenForNull(oGet("IsQueryBased"), False))
            .BasedOn = CStr(ScreenForNull(oGet("BasedOn"), ""))
            .Count = CInt(ScreenForNull(oGet("TotalCount"), 0))
            .Periodicity = CType(CInt(ScreenForNull(oGet("Periodicity"), CInt(enuPeriodicity.enuPeriodDaily))), enuPeriodicity)
            .Compression = CShort(ScreenForNull(oGet("Compression"), 1))
            .SQLText = CStr(ScreenForNull(oGet("SQLText"), ""))
            .Script = CStr(ScreenForNull(oGet("Script"), ""))
        End With
    End Sub

    ''' <summary>
    ''' Puts the profile's static lists (its Lists table, made on first use) into the My Symbols
    ''' folder; the row of list "0" gives My Symbols' own script, and a profile without that row
    ''' has no symbols in My Symbols.
    ''' </summary>
    Private Sub LoadProfileStaticLists()
        Dim oDB As Database = OTUtility2008.modMain.goGlobals.gdbProfile
        Dim oFolder As CSymbolListFolder
        Dim oList As CSymbolList
        Dim oRS As Recordset

        ' Nothing happens without a profile database.
        If oDB Is Nothing Then Exit Sub
        ' The Lists table is made on first use; when it cannot be made, no static lists are
        ' loaded.
        If Not DAOTableExists(oDB, msSQLSymbolListTable) AndAlso Not AddProfileListsTable() Then Exit Sub

        oFolder = GetMySymbolsFolder()
        ' The folder is added only when no folder with its ID is there yet, so repeated calls do
        ' not add it twice.
        If FindFolderByID(MYSYMBOLS_FOLDER_ID) Is Nothing Then Folders.AddFolder(oFolder)
        ClearMySymbolsFolder()
        oList = FindListByID(MYSYMBOLS_LIST_ID)
        ' After the folder is cleared, a My Symbols list that is still found has its script reset
        ' to nothing before the rows are read.
        If oList IsNot Nothing Then LoadOmniScript("", oList, False)

        oRS = oDB.OpenRecordset("SELECT * FROM [" & msSQLSymbolListTable & "] ORDER BY [ListID]", RecordsetTypeEnum.dbOpenForwardOnly)
        Do While Not oRS.EOF
            oList = Nothing
            ' The row with the My Symbols ID reuses the existing list, so only its script comes
            ' from the profile.
            If CStr(oRS.Fields("ListID").Value) = MYSYMBOLS_LIST_ID Then oList = FindListByID(MYSYMBOLS_LIST_ID)
            If oList Is Nothing Then
                oList = New CSymbolList
                ' The lambda reads from oRS's current row, so it is used only while the recordset
                ' sits on that row.
                ReadListFields(oList, Function(sField As String) oRS.Fields(sField).Value)
                oList.ListType = enuListType.enuStaticSymbolList
                ' Every profile row goes into the My Symbols folder, whatever FolderID it has
                ' stored.
                oList.FolderID = oFolder.FolderID
                oFolder.Lists.AddList(oList)
            End If
            ' Scripts are read in ListID order, so a start list with a higher ID is not found yet;
            ' the pass below reads those again.
            LoadOmniScript(CStr(ScreenForNull(oRS.Fields("Script").Value, "")), oList, False)
            oRS.MoveNext()
        Loop
        oRS.Close()
        ' A scan's start lists that are lists of the profile (My Symbols) are found only now that these are loaded.
        For Each oList In GetLists(False, "")
            ' bCompile is False, so this rebuilds only the start lists, symbols and rules.
            If oList.IsOmniScan AndAlso Not String.IsNullOrEmpty(oList.Script) Then LoadOmniScript(oList.Script, oList, False)
        Next oList
    End Sub

    ''' <summary>
    ''' Drops the profile's analyzed flags of lists that no longer exist.
    ''' </summary>
    Private Sub CleanupProfileLists()
        Dim asGone As New List(Of String)
        Dim oQD As QueryDef

        ' BOF and EOF both True means the recordset has no rows, so MoveFirst is skipped.
        If mrsProfileLists Is Nothing OrElse (mrsProfileLists.BOF AndAlso mrsProfileLists.EOF) Then Exit Sub
        mrsProfileLists.MoveFirst()
        Do While Not mrsProfileLists.EOF
            ' IDs are only gathered during the walk; the deletes come after it, so the recordset
            ' is not changed while being read.
            If FindListByID(CStr(mrsProfileLists.Fields("ListId").Value)) Is Nothing Then asGone.Add(CStr(mrsProfileLists.Fields("ListId").Value))
            mrsProfileLists.MoveNext()
        Loop
        For Each sListID As String In asGone
            ' The rows are deleted through a separate query on the profile database, not through
            ' mrsProfileLists.
            oQD = OTUtility2008.modMain.goGlobals.gdbProfile.CreateQueryDef("", "PARAMETERS [parListID] Text; DELETE FROM [" & msProfileListTable & "] WHERE [ListId] = [parListID]")
            oQD.Parameters("parListID").Value = sListID
            oQD.Execute()
        Next
        ' The recordset is opened again only when rows were deleted, so it no longer holds the
        ' deleted rows.
        If asGone.Count > 0 Then OpenProfileDatabase()
    End Sub

    Private Shared Function IsListField(ByVal sField As String) As Boolean
        Dim nID As Integer
        ' An "L" or "l" followed by text that Integer.TryParse accepts. Example: "L12" and "l7"
        ' pass, "L" (too short) and "Last" do not.
        Return sField.Length > 1 AndAlso (sField.Chars(0) = "L"c OrElse sField.Chars(0) = "l"c) AndAlso Integer.TryParse(sField.Substring(1), nID)
    End Function

    ''' <summary>
    ''' Compares the list columns (L&lt;ID&gt;) of Symbols with the OmniScan lists: the columns a
    ''' list lacks go into scAddFields, those of lists that are gone into scRemoveFields. True when
    ''' either has any.
    ''' </summary>
    Private Function CleanupListFields(ByRef scAddFields As System.Collections.Specialized.StringCollection, ByRef scRemoveFields As System.Collections.Specialized.StringCollection) As Boolean
        Dim colFields As New List(Of String)
        Dim colLists As New List(Of String)
        Dim oTable As TableDef = DAOSystemLists.TableDefs(msSQLSymbolsTable)

        ' Both ByRef collections are always replaced, even when the method finds nothing.
        scAddFields = New System.Collections.Specialized.StringCollection
        scRemoveFields = New System.Collections.Specialized.StringCollection
        For i As Integer = 0 To oTable.Fields.Count - 1
            ' Names are upper-cased so the comparisons below ignore case. Only names that
            ' IsListField accepts count as list columns.
            If IsListField(oTable.Fields(i).Name) Then colFields.Add(oTable.Fields(i).Name.ToUpper)
        Next
        For Each oList As CSymbolList In GetLists(False, "")
            ' All Analyzed and Positions are filters over the other lists and keep no column.
            If oList.IsOmniScan AndAlso oList.ListID <> ALL_ANALYZED_LIST_ID AndAlso oList.ListID <> POSITIONS_LIST_ID Then
                colLists.Add(oList.ListShortName.ToUpper)
                ' A column to add keeps the list's own spelling; columns to remove are stored
                ' upper-cased. Example: columns "L3", "L5" and scan lists "L3", "L8" give add
                ' "L8", remove "L5", and True.
                If Not colFields.Contains(oList.ListShortName.ToUpper) Then scAddFields.Add(oList.ListShortName)
            End If
        Next
        For Each sField As String In colFields
            If Not colLists.Contains(sField) Then scRemoveFields.Add(sField)
        Next
        Return scAddFields.Count > 0 OrElse scRemoveFields.Count > 0
    End Function

    Private Sub AddRemoveFields(ByVal scAddFields As System.Collections.Specialized.StringCollection, ByVal scRemoveFields As System.Collections.Specialized.StringCollection)
        ' Columns are dropped before any are added, so the table never holds the old and the new
        ' columns at once.
        For Each sField As String In scRemoveFields
            DAOSystemLists.Execute("ALTER TABLE [" & msSQLSymbolsTable & "] DROP COLUMN [" & sField & "]")
        Next
        For Each sField As String In scAddFields
            DAOSystemLists.Execute("ALTER TABLE [" & msSQLSymbolsTable & "] ADD COLUMN [" & sField & "] SHORT")
            ' A new column is Null in existing rows, so each is set to 0 right away.
            DAOSystemLists.Execute("UPDATE [" & msSQLSymbolsTable & "] SET [" & sField & "] = 0")
        Next
        ' One Refresh after every change makes TableDefs show the new field set.
        DAOSystemLists.TableDefs.Refresh()
    End Sub

    ''' <summary>
    ''' The file of an export or backup: the backup file beside the lists database with bBackup,
    ''' else the one the user picks (empty when cancelled).
    ''' </summary>
    Private Function PickListsFile(ByVal bBackup As Boolean, ByVal bSave As Boolean, ByVal sDefaultName As String) As String
        ' With bBackup the path is fixed beside the system database, with no dialog; bSave and
        ' sDefaultName are then not used.
        If bBackup Then Return IO.Path.Combine(IO.Path.GetDirectoryName(msSystemDatabase), BACKUP_LISTS_FILENAME)
        Dim oDialog As System.Windows.Forms.FileDialog
        ' Both dialogs derive from FileDialog, so the code below serves save and open alike.
        If bSave Then oDialog = New System.Windows.Forms.SaveFileDialog Else oDialog = New System.Windows.Forms.OpenFileDialog
        ' Using disposes the dialog even when a Return inside leaves the block.
        Using oDialog
            oDialog.Filter = EXPORT_FILTER
            oDialog.FileName = sDefaultName
            ' Any result other than OK gives "", which the callers read as cancelled.
            If oDialog.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return ""
            Return oDialog.FileName
        End Using
    End Function

    ''' <summary>
    ''' Attribute names match the fields ReadListFields asks for, so a written list reads back.
    ''' IsEditable, IsViewable, IsDeletable, IsAlwaysAnalyzed and TotalCount are not written and
    ''' take its defaults.
    ''' </summary>
    Private Shared Sub WriteListElement(ByVal oWriter As System.Xml.XmlWriter, ByVal oList As CSymbolList)
        oWriter.WriteStartElement("List")
        With oList
            oWriter.WriteAttributeString("ListID", .ListID)
            oWriter.WriteAttributeString("ListName", .ListName)
            oWriter.WriteAttributeString("FolderID", .FolderID)
            oWriter.WriteAttributeString("Description", .Description)
            oWriter.WriteAttributeString("ParentListID", .ParentListID)
            oWriter.WriteAttributeString("ListType", CStr(CInt(.ListType)))
            ' CStr writes a Boolean as "True" or "False", which CBool in ReadListFields reads
            ' back.
            oWriter.WriteAttributeString("IsAnalyzed", CStr(.IsAnalyzed))
            oWriter.WriteAttributeString("IsQueryBased", CStr(.IsQueryBased))
            oWriter.WriteAttributeString("BasedOn", .BasedOn)
            oWriter.WriteAttributeString("Periodicity", CStr(CInt(.Periodicity)))
            oWriter.WriteAttributeString("Compression", CStr(.Compression))
            oWriter.WriteAttributeString("SQLText", .SQLText)
            oWriter.WriteAttributeString("Script", .Script)
        End With
        oWriter.WriteEndElement()
    End Sub

    Private Shared Function ReadListElement(ByVal oNode As System.Xml.XmlElement) As CSymbolList
        Dim oList As New CSymbolList
        ' A missing attribute becomes DBNull, so ReadListFields' default for that field is used
        ' rather than "".
        ReadListFields(oList, Function(sField As String) IIf(oNode.HasAttribute(sField), oNode.GetAttribute(sField), DBNull.Value))
        ' ListType is read apart from ReadListFields; a missing attribute gives 0 through Val.
        oList.ListType = CType(CInt(Val(oNode.GetAttribute("ListType"))), enuListType)
        Return oList
    End Function

    ''' <summary>
    ''' Adds a list read from a file to oFolder under a new ID and a free name (a scan selects its
    ''' own column again).
    ''' </summary>
    Private Function AddImportedList(ByVal oList As CSymbolList, ByVal oFolder As CSymbolListFolder) As CSymbolList
        ' A free name and a new ID keep the import from clashing with lists already loaded.
        oList.ListName = FindNewListName(oList.ListName, False)
        oList.ListID = Convert.ToString(GetNewID(True, oList.ListType))
        ' Setting ParentListID to the new ID makes the import a list with no parent, since the
        ' parent ID from the file refers to other IDs.
        oList.ParentListID = oList.ListID
        oList.FolderID = oFolder.FolderID
        oList.IsEditable = True
        oList.IsDeletable = True
        oList.IsViewable = True
        ' Imported lists are made editable, so a system list comes in as a custom list.
        If oList.ListType = enuListType.enuSystemList Then oList.ListType = enuListType.enuCustomList
        If oList.IsOmniScan Then oList.SQLText = String.Format("[{0}] <> 0", oList.ListShortName)
        ' Start list IDs in the script are resolved against the lists loaded now; those not found
        ' are dropped.
        LoadOmniScript(oList.Script, oList, False)
        ' The list joins oFolder only after AddListToDB succeeds; on failure Nothing is returned
        ' and the list is not added.
        If Not AddListToDB(oList) Then Return Nothing
        oFolder.Lists.AddList(oList)
        Return oList
    End Function

    ''' <summary>
    ''' Adds the lists of an export file (the user picks it) to oFolder; the last one added, or
    ''' Nothing when none.
    ''' </summary>
    Private Function ImportSymbolList(ByVal oFolder As CSymbolListFolder) As CSymbolList
        Dim sFile As String = PickListsFile(False, False, "")
        Dim oDoc As New System.Xml.XmlDocument
        Dim oList As CSymbolList = Nothing

        ' An empty file name (dialog cancelled) or no folder returns Nothing before the file is
        ' read.
        If sFile.Length = 0 OrElse oFolder Is Nothing Then Return Nothing
        oDoc.Load(sFile)
        ' GetElementsByTagName finds List elements at any depth, so export files and backup files
        ' (lists inside Folder elements) both import into this single folder.
        For Each oNode As System.Xml.XmlElement In oDoc.GetElementsByTagName("List")
            ' oList holds only the last import's result, which is Nothing when that one failed.
            oList = AddImportedList(ReadListElement(oNode), oFolder)
        Next
        Return oList
    End Function

    ''' <summary>
    ''' Writes the lists to an export file (the backup file with bBackup).
    ''' </summary>
    Private Function ExportSymbolLists(ByVal oSymbolLists As CSymbolListCollection, ByVal bBackup As Boolean) As Boolean
        Dim sFile As String
        ' An empty collection returns False before any dialog is shown.
        If oSymbolLists.Count = 0 Then Return False
        ' The first list's ListFileName gives the suggested name.
        sFile = PickListsFile(bBackup, True, oSymbolLists(0).ListFileName & ".osl")
        If sFile.Length = 0 Then Return False
        ' Using closes the writer, which finishes the file, even when writing throws.
        Using oWriter As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(sFile, New System.Xml.XmlWriterSettings With {.Indent = True})
            ' Lists are written straight under the root, with no Folder elements.
            oWriter.WriteStartElement("OmniScanLists")
            For Each oList As CSymbolList In oSymbolLists
                WriteListElement(oWriter, oList)
            Next
            oWriter.WriteEndElement()
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Writes the folders and their lists to an export file (the backup file with bBackup).
    ''' </summary>
    Private Function BackupSymbolLists(ByVal oFolders As CSymbolListFolderCollection, ByVal bBackup As Boolean) As Boolean
        ' The file holds Folder elements wrapping List elements, the shape RestoreFromBackup
        ' reads.
        Dim sFile As String = PickListsFile(bBackup, True, "OmniScanLists.osl")
        If sFile.Length = 0 Then Return False
        Using oWriter As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(sFile, New System.Xml.XmlWriterSettings With {.Indent = True})
            oWriter.WriteStartElement("OmniScanLists")
            For Each oFolder As CSymbolListFolder In oFolders
                oWriter.WriteStartElement("Folder")
                ' FolderID is kept so RestoreFromBackup can match folders that still exist.
                oWriter.WriteAttributeString("FolderID", oFolder.FolderID)
                oWriter.WriteAttributeString("FolderName", oFolder.FolderName)
                For Each oList As CSymbolList In oFolder.Lists
                    WriteListElement(oWriter, oList)
                Next
                oWriter.WriteEndElement()
            Next
            oWriter.WriteEndElement()
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Puts back the folders and lists of the backup file that are missing (by ID and name),
    ''' then reloads the lists.
    ''' </summary>
    Public Function RestoreFromBackup() As Boolean
        Dim sCallStack As String = String.Empty
        ' With bBackup the fixed backup path is used, so no dialog is shown.
        Dim sFile As String = PickListsFile(True, False, "")
        Dim oDoc As New System.Xml.XmlDocument
        Dim oFolder As CSymbolListFolder
        Dim oList As CSymbolList
        Try
            ' When no backup file exists the user is told and nothing is changed.
            If Not IO.File.Exists(sFile) Then
                NSMsgBox("No OmniScan backup was found.", MsgBoxStyle.Exclamation, "OmniScan Restore")
                Return False
            End If
            oDoc.Load(sFile)
            For Each oFolderNode As System.Xml.XmlElement In oDoc.GetElementsByTagName("Folder")
                ' Folders are matched by the stored ID; a folder that is gone is made again with a
                ' new ID and a free form of its name, all three flags True.
                oFolder = FindFolderByID(oFolderNode.GetAttribute("FolderID"))
                If oFolder Is Nothing Then
                    oFolder = AddFolder(FindNewFolderName(oFolderNode.GetAttribute("FolderName")), Convert.ToString(GetNewID(False, enuListType.enuCustomList)), True, True, True)
                    ' Only a failed AddFolder stops the restore with False; lists already restored
                    ' stay.
                    If oFolder Is Nothing Then Return False
                End If
                ' Only the List elements of this Folder element are read.
                For Each oNode As System.Xml.XmlElement In oFolderNode.GetElementsByTagName("List")
                    oList = ReadListElement(oNode)
                    ' Lists that FindListByIDForImport finds are skipped. The rest get new IDs
                    ' through AddImportedList, and a failure there does not change the True
                    ' result.
                    If FindListByIDForImport(oList.ListID, oList.ListName) Is Nothing Then AddImportedList(oList, oFolder)
                Next
            Next
            Return True
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Backs up the user's folders and lists (all but the system ones and the custom groups).
    ''' </summary>
    Public Function BackupOmniScan() As Boolean
        Dim sCallStack As String = String.Empty
        Dim oFolders As New CSymbolListFolderCollection
        Dim oCopy As CSymbolListFolder
        Try
            ' The custom groups folder is skipped.
            For Each oFolder As CSymbolListFolder In Folders
                If Not oFolder.IsCustomGroupFolder Then
                    ' Copies keep the folder's ID and name but hold the same list objects, so the
                    ' folders in Folders are not changed.
                    oCopy = New CSymbolListFolder(oFolder.FolderName)
                    oCopy.FolderID = oFolder.FolderID
                    For Each oList As CSymbolList In oFolder.Lists
                        If oList.IsUserList Then oCopy.Lists.AddList(oList)
                    Next
                    ' Folders with no user lists are left out of the backup.
                    If oCopy.Lists.Count > 0 Then oFolders.AddFolder(oCopy)
                End If
            Next
            Return BackupSymbolLists(oFolders, True)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the custom groups folder from the groups manager: one group list per group.
    ''' </summary>
    Public Sub LoadCustomGroups()
        Dim oFolder As CSymbolListFolder = GetMyGroupsFolder()
        Dim oList As CSymbolList

        ' Without a groups folder nothing is rebuilt.
        If oFolder Is Nothing Then Exit Sub
        If FindFolderByID(MYGROUPS_FOLDER_ID) Is Nothing Then Folders.AddFolder(oFolder)
        ' The folder is emptied on every call, so groups that are gone disappear; without a groups
        ' manager it stays empty.
        oFolder.Lists.Clear()
        If modMain.goGroupsManager Is Nothing Then Exit Sub
        For Each oGroup As CCustomGroup In modMain.goGroupsManager.Groups.Values
            oList = New CSymbolList(oGroup.DisplayName, oFolder.FolderID)
            ' The ListID is the group's Symbol, not a number; such a list has no row in any Lists
            ' table.
            oList.ListID = oGroup.Symbol
            oList.SetDefaultProperties(enuListType.enuCustomGroup)
            oFolder.Lists.AddList(oList)
        Next
    End Sub

#End Region

End Class
