' Manages symbol lists and their folders, keeping the in-memory folder and list collections and
' the list database tables in step. Analysis runs through AnalyzeAllLists, which calls AnalyzeList
' for each chosen list. AnalyzeList compiles and evaluates a list, stamps its calculation date and
' refreshes the summary list with ID "1" through UpdateAllAnalyzedList. The Add, Clone and Move
' methods build SQL with String.Format and pass it to UpdateDBWithListInfo. A caught exception is
' logged, and the function then returns its default value: False or Nothing.
Option Strict Off
Option Explicit On

Imports AlbeTix.modOTError
Imports OTUtility2008.modDBUtils
Imports dao
Imports System.Runtime.InteropServices

Partial Public Class CSymbolListManager


#Region "Member Variables"

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Analyzes every list in every folder, with no filtering. It forces recalculation because the
    ''' two-argument overload calls AnalyzeList with bForce True.
    ''' </summary>
    Public Function AnalyzeAllLists() As Boolean
        Dim sNativeInfo As String = String.Empty
        Try

            AnalyzeAllLists = AnalyzeAllLists(False, False)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            ' Only exceptions for which FilterNativeException returns True reach this handler; any
            ' others propagate to the caller. The text the filter leaves in sNativeInfo is
            ' appended to the logged stack trace.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Walks every folder and its lists, skipping lists that fail the filters. Each list that
    ''' passes is force-analyzed; its error text and result are discarded.
    ''' </summary>
    Public Function AnalyzeAllLists(ByVal bMarkedAnalyzeOnly As Boolean, ByVal bCustomOnly As Boolean) As Boolean
        Dim sNativeInfo As String = String.Empty
        Dim oList As CSymbolList
        Dim oFolder As CSymbolListFolder

        Try
            For Each oFolder In moSymbolListFolders

                For Each oList In oFolder.Lists

                    ' With bMarkedAnalyzeOnly set, only lists whose IsAnalyzed is already True are
                    ' processed.
                    If bMarkedAnalyzeOnly AndAlso Not oList.IsAnalyzed Then GoTo NEXT_LIST
                    If bCustomOnly Then
                        ' VB evaluates the comparisons left to right, so this reads as (ListType =
                        ' enuCustomList) = False. With bCustomOnly set, every non-custom list is
                        ' skipped.
                        If oList.ListType = enuListType.enuCustomList = False Then GoTo NEXT_LIST
                    End If

                    Call AnalyzeList(oList, True, "")

NEXT_LIST:
                Next oList
            Next oFolder

            ' The summary list is rebuilt once after the loop, even when AnalyzeList has already
            ' rebuilt it for individual analyzed lists.
            Call UpdateAllAnalyzedList()

            AnalyzeAllLists = True

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload: passes rule index -1 and a fresh False failure flag, so the caller
    ''' never sees the flag.
    ''' </summary>
    Public Function AnalyzeList(ByVal oSymbolList As CSymbolList, ByVal bForce As Boolean, ByRef sErrors As String) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try

            AnalyzeList = AnalyzeList(oSymbolList, bForce, sErrors, -1, False)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the Compile result, not whether evaluation ran. A list that fails to compile is
    ''' still evaluated and stamped.
    ''' </summary>
    Public Function AnalyzeList(ByVal oSymbolList As CSymbolList, ByVal bForce As Boolean, ByRef sErrors As String, _
                                ByVal nCurrentRuleIndex As Integer, ByRef bCurrentRuleFailed As Boolean) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try

            Dim dToday As Date
            Dim bCompileResult As Boolean

            ' The "US" last-updated date is the reference: a list stamped with it counts as
            ' current.
            dToday = goDBCD.LastUpdatedDate("US")
            If bForce = False Then
                ' When not forced, a list is skipped and True returned if CompareDates gives 0 or
                ' more for its stored date against today. Compile is not run in that case.
                ' Example: LastCalculated equal to dToday gives 0, so the list is skipped.
                If CompareDates(oSymbolList.LastCalculated, dToday) >= 0 Then
                    AnalyzeList = True
                    Exit Function
                End If
            End If

            bCompileResult = oSymbolList.Compile(sErrors, nCurrentRuleIndex, bCurrentRuleFailed)
            ' List "1" is the summary list that UpdateAllAnalyzedList rebuilds from SQL, so it is
            ' compiled here but never evaluated, stamped or scripted.
            If oSymbolList.ListID <> "1" Then
                Call oSymbolList.Evaluate()
                Call SetListLastCalculated(oSymbolList, dToday)
                Call UpdateOmniScript(oSymbolList)
                ' Only analyzed lists affect the summary list, so only they trigger its rebuild.
                If oSymbolList.IsAnalyzed = True Then
                    Call UpdateAllAnalyzedList()
                End If
            End If

            AnalyzeList = bCompileResult

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds list "1" by replacing its SQLText with the analyzed-lists query. It then stores the
    ''' symbol count GetSymbols returns. The count is written only when GetSymbols returns True.
    ''' </summary>
    Public Sub UpdateAllAnalyzedList()
        Dim sNativeInfo As String = String.Empty
        Try

            Dim oList As CSymbolList

            ' If list "1" does not exist, oList is Nothing and the next line throws. The Catch
            ' filter then decides whether it is logged.
            oList = FindListByID("1")
            oList.SQLText = GetScanListsAnalyzedSQL()
            Dim atSymbols() As modNSDataStorage.TypeSymbol = Nothing
            Dim nNumSymbols As Integer
            If oList.GetSymbols(atSymbols, nNumSymbols) Then UpdateListCount(oList.ListID, nNumSymbols)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Recomputes the IsAnalyzed flag of every list from the profile lists recordset. Lists whose
    ''' IsAlwaysAnalyzed is set and list "1" keep their current flag.
    ''' </summary>
    Public Sub SetListsAnalyzedFlag()
        Dim sNativeInfo As String = String.Empty
        Dim oList As CSymbolList
        Dim oLists As CSymbolListCollection
        Dim bAnalyzed As Boolean

        Try
            oLists = GetLists(True, "")

            ' First pass resets the flag, so a list with no True row in the recordset ends up not
            ' analyzed.
            For Each oList In oLists
                If oList.ListID <> "1" Then
                    If Not oList.IsAlwaysAnalyzed Then
                        oList.IsAnalyzed = False
                    End If
                End If
            Next

            ' BOF and EOF both True means the recordset is empty. In that case the reset from the
            ' first pass stands and MoveFirst, which would fail on an empty recordset, is skipped.
            If mrsProfileLists.BOF And mrsProfileLists.EOF Then GoTo CLEANUP

            mrsProfileLists.MoveFirst()
            Do While Not mrsProfileLists.EOF
                bAnalyzed = mrsProfileLists.Fields("IsAnalyzed").Value
                ' Only True rows are applied; False rows leave the reset value in place. Rows
                ' whose ListId matches no loaded list are ignored.
                If bAnalyzed Then
                    oList = FindListByID(mrsProfileLists.Fields("ListId").Value)
                    If Not oList Is Nothing Then
                        oList.IsAnalyzed = bAnalyzed
                    End If
                End If
                mrsProfileLists.MoveNext()
            Loop

CLEANUP:
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the calculation date on the list and in the Lists table. When the date already
    ''' matches, it returns early with no database write.
    ''' </summary>
    Public Sub SetListLastCalculated(ByVal oList As CSymbolList, ByVal dLastCalculated As Date)
        Dim sNativeInfo As String = String.Empty
        Try

            Dim sSQL As String

            If oList.LastCalculated = dLastCalculated Then Exit Sub

            oList.LastCalculated = dLastCalculated

            ' The date is written as a quoted US-format string. ListId goes in unquoted, as a
            ' number.
            sSQL = String.Format("UPDATE [Lists] SET [LastCalculated]='{0}' WHERE [ListId]={1}", DateFormatToUS(dLastCalculated), oList.ListID)
            DAOSystemLists.Execute(sSQL)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a new editable, deletable, viewable folder with a generated unique name and a new
    ''' custom-list ID. It returns Nothing if the database insert fails.
    ''' </summary>
    Public Function AddFolder() As CSymbolListFolder
        Dim sNativeInfo As String = String.Empty
        Try

            AddFolder = AddFolder(FindNewFolderName(""), Convert.ToString(GetNewID(False, enuListType.enuCustomList)), True, True, True)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Has no handler of its own, so exceptions reach the public AddFolder's Catch. The folder
    ''' enters the Folders collection only after the database insert succeeds.
    ''' </summary>
    Private Function AddFolder(ByVal sFolderName As String, _
                               ByVal sFolderID As String, _
                               ByVal bIsEditable As Boolean, _
                               ByVal bIsDeletable As Boolean, _
                               ByVal bIsViewable As Boolean) As CSymbolListFolder

        Dim oFolder As CSymbolListFolder

        oFolder = New CSymbolListFolder(sFolderName)

        oFolder.FolderID = sFolderID
        oFolder.IsEditable = bIsEditable
        oFolder.IsDeletable = bIsDeletable
        oFolder.IsViewable = bIsViewable

        If AddFolderToDB(oFolder) Then
            ' The object returned by Folders.AddFolder replaces the local one and is what callers
            ' receive.
            oFolder = Folders.AddFolder(oFolder)
            AddFolder = oFolder
        Else
            AddFolder = Nothing
        End If

    End Function

    ''' <summary>
    ''' Inserts one folder row. The folder name is written to both FolderName and Description, since
    ''' placeholder {2} appears twice.
    ''' </summary>
    Public Function AddFolderToDB(ByVal oFolder As CSymbolListFolder) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try

            Dim sSQL As String

            ' Booleans here format as the text True or False. The list inserts instead pass CInt
            ' values, -1 for True and 0 for False.
            sSQL = String.Format("INSERT INTO {0} ([FolderID],[FolderName],[IsEditable],[IsViewable],[IsDeletable],[Description]) VALUES ({1},'{2}',{3},{4},{5},'{2}')", _
                                 msSQLSymbolFolderTable, _
                                 oFolder.FolderID, _
                                 SQLFixup(oFolder.FolderName), _
                                 oFolder.IsEditable, _
                                 oFolder.IsViewable, _
                                 oFolder.IsDeletable)

            If UpdateDBWithListInfo(sSQL, enuListType.enuSystemList) Then
                AddFolderToDB = True
            Else
                AddFolderToDB = False
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Inserts a list row and its profile analyzed flag. It returns the same list object on success
    ''' and Nothing on any failed step. Steps run in order, and a later failure does not undo the
    ''' row already inserted.
    ''' </summary>
    Public Function AddNewSymbolListToDB(ByVal oSymbolList As CSymbolList) As CSymbolList
        Dim sNativeInfo As String = String.Empty
        Try

            Dim sSQL As String

            sSQL = ""
            ' Checks IsDBFieldAvailable before anything is written; if it fails, nothing is
            ' inserted.
            If Not IsDBFieldAvailable(oSymbolList) Then GoTo FAILED

            ' ListID fills both ListID and ParentListID, and ListName fills both ListName and
            ' Description. FolderLookupID and TotalCount start at 0, and LastEdited is the current
            ' time in a #...# date literal.
            sSQL = String.Format("INSERT INTO [{0}] ([ListID],[FolderID],[FolderLookupID],[ParentListID],[ListName],[Description],[IsEditable],[IsViewable],[IsDeletable],[IsAnalyzed],[IsAlwaysAnalyzed],[IsQueryBased],[BasedOn],[TotalCount],[Periodicity],[Compression],[LastEdited],[SQLText]) VALUES ({1},{2},0,{1},'{3}','{3}',{4},{5},{6},{7},{8},{9},'{10}',0,{11},{12},#{13}#,'{14}')", _
                                 msSQLSymbolListTable, _
                                 oSymbolList.ListID, _
                                 oSymbolList.FolderID, _
                                 SQLFixup(oSymbolList.ListName), _
                                 CInt(oSymbolList.IsEditable), _
                                 CInt(oSymbolList.IsViewable), _
                                 CInt(oSymbolList.IsDeletable), _
                                 CInt(oSymbolList.IsAnalyzed), _
                                 CInt(oSymbolList.IsAlwaysAnalyzed), _
                                 oSymbolList.IsQueryBased, _
                                 oSymbolList.BasedOn, _
                                 CInt(oSymbolList.Periodicity), _
                                 oSymbolList.Compression, _
                                 DateFormatToUS(Now()), _
                                 SQLFixup(oSymbolList.SQLText))

            If UpdateDBWithListInfo(sSQL, oSymbolList.ListType) = False Then GoTo FAILED
            ' msUserDatabase is checked after the list insert, so an empty value returns Nothing
            ' while the list row stays.
            If msUserDatabase.Length = 0 Then GoTo FAILED
            If SetProfileListAnalyzed(oSymbolList.ListID, oSymbolList.IsAnalyzed) = False Then GoTo FAILED

            ' Only lists whose IsOmniScan is True get a database field added here. AddListToDB
            ' adds one unconditionally.
            If oSymbolList.IsOmniScan Then
                AddListDBField(oSymbolList, True)
            End If

            AddNewSymbolListToDB = oSymbolList

            Exit Function
FAILED:
            AddNewSymbolListToDB = Nothing

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Creates a list with the default name for its type in the given folder. It returns Nothing
    ''' when oFolder is Nothing.
    ''' </summary>
    Public Function AddSymbolList(ByVal oFolder As CSymbolListFolder, ByVal nListType As enuListType, ByVal sListId As String) As CSymbolList
        Dim sNativeInfo As String = String.Empty
        Try

            Dim sDefaultListName As String
            Dim oList As CSymbolList

            sDefaultListName = GetDefaultListName(nListType)

            If oFolder Is Nothing Then
                AddSymbolList = Nothing
                Exit Function
            End If

            ' The list is added to the folder collection before any database write. A later
            ' database failure returns Nothing without removing it.
            oList = oFolder.Lists.AddList(New CSymbolList(FindNewListName(sDefaultListName, False), oFolder.FolderID))

            ' Custom groups take the caller's sListId and are never written by this method. Every
            ' other type gets a new ID from GetNewID and goes through AddNewSymbolListToDB.
            If nListType = enuListType.enuCustomGroup Then
                oList.ListID = sListId
            Else
                oList.ListID = Convert.ToString(GetNewID(True, nListType))
            End If

            oList.SetDefaultProperties(nListType)

            If nListType <> enuListType.enuCustomGroup Then
                AddSymbolList = AddNewSymbolListToDB(oList)
            Else
                AddSymbolList = oList
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Types other than custom list, static symbol list and custom group get an empty default name.
    ''' </summary>
    Private Function GetDefaultListName(ByVal nListType As enuListType) As String

        Select Case nListType
            Case enuListType.enuCustomList
                GetDefaultListName = "New List"
            Case enuListType.enuStaticSymbolList
                GetDefaultListName = "My Symbols"
            Case enuListType.enuCustomGroup
                GetDefaultListName = "My Group"
            Case Else
                GetDefaultListName = ""
        End Select

    End Function

    ''' <summary>
    ''' Returns the folder with ID "0", creating it with its list when it is missing.
    ''' </summary>
    Public Function GetMySymbolsFolder() As CSymbolListFolder
        Dim sNativeInfo As String = String.Empty
        Try

            Dim oFolder As CSymbolListFolder

            oFolder = FindFolderByID("0")

            If oFolder Is Nothing Then
                ' An existing folder that already uses the name "My Symbols" but has another ID is
                ' renamed to a free name. This keeps the recreated folder's name from colliding.
                oFolder = FindFolderByName("My Symbols")
                If oFolder IsNot Nothing Then
                    Call RenameFolder(oFolder, FindNewFolderName("My Symbols"))
                End If

                oFolder = CreateMySymbolsFolderAndList()
            End If

            GetMySymbolsFolder = oFolder

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Same lookup, rename and create sequence as GetMySymbolsFolder, but for the groups folder ID
    ''' and name constants.
    ''' </summary>
    Public Function GetMyGroupsFolder() As CSymbolListFolder
        Dim sNativeInfo As String = String.Empty
        Try

            Dim oFolder As CSymbolListFolder

            oFolder = FindFolderByID(MYGROUPS_FOLDER_ID)

            If oFolder Is Nothing Then
                oFolder = FindFolderByName(MYGROUPS_FOLDER_NAME)
                If oFolder IsNot Nothing Then
                    Call RenameFolder(oFolder, FindNewFolderName(MYGROUPS_FOLDER_NAME))
                End If

                oFolder = CreateMyCustomGroupsFolder()
            End If

            GetMyGroupsFolder = oFolder

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Removes every list except ID "0" from the My Symbols folder's collection. It may first
    ''' create that folder through GetMySymbolsFolder.
    ''' </summary>
    Public Sub ClearMySymbolsFolder()
        Dim sNativeInfo As String = String.Empty
        Dim oFolder As CSymbolListFolder
        Dim oSLs As ArrayList
        Dim oList As CSymbolList

        Try
            oFolder = GetMySymbolsFolder()
            If oFolder Is Nothing Then Exit Sub

            ' Removals are collected first and done in a second loop, so the collection being
            ' enumerated is not changed mid-loop.
            oSLs = New ArrayList

            For Each oList In oFolder.Lists
                If String.Compare(oList.ListID, "0") <> 0 Then
                    oSLs.Add(oList)
                End If
            Next

            For Each oList In oSLs
                oFolder.Lists.Remove(oList)
            Next

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Like AddNewSymbolListToDB, but with these differences: it also writes Script, forces
    ''' IsAlwaysAnalyzed to 0, skips the IsDBFieldAvailable check, always adds the list's database
    ''' field, and returns True or False.
    ''' </summary>
    Public Function AddListToDB(ByVal oSymbolList As CSymbolList) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try

            Dim sSQL As String

            sSQL = ""

            With oSymbolList
                ' Placeholders are numbered out of order: {10} to {13} are the four flags and {14}
                ' is the script. Any column change must keep the indexes matched to the argument
                ' positions below.
                sSQL = String.Format("INSERT INTO [{0}] ([ListID],[FolderID],[FolderLookupID],[ParentListID],[ListName],[Description],[IsEditable],[IsViewable],[IsDeletable],[IsAnalyzed],[IsAlwaysAnalyzed],[IsQueryBased],[BasedOn],[TotalCount],[Periodicity],[Compression],[LastEdited],[SQLText],[Script]) VALUES ({1},{2},0,{1},'{3}','{3}',{10},{11},{12},{13},0,{4},'{5}',0,{6},{7},#{8}#,'{9}','{14}')", _
                                     msSQLSymbolListTable, _
                                     .ListID, _
                                     .FolderID, _
                                     SQLFixup(.ListName), _
                                     .IsQueryBased, _
                                     .BasedOn, _
                                     CInt(.Periodicity), _
                                     .Compression, _
                                     DateFormatToUS(Now()), _
                                     SQLFixup(.SQLText), _
                                     .IsEditable, _
                                     .IsViewable, _
                                     .IsDeletable, _
                                     .IsAnalyzed, _
                                     SQLFixup(.Script))

                If UpdateDBWithListInfo(sSQL, .ListType) = False Then GoTo FAILED
                If msUserDatabase.Length = 0 Then GoTo FAILED
                If SetProfileListAnalyzed(.ListID, .IsAnalyzed) = False Then GoTo FAILED
            End With

            AddListDBField(oSymbolList, True)

            AddListToDB = True

            Exit Function
FAILED:

            AddListToDB = False

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Copies a list into oFolder as a new custom list with a fresh ID and unique name. The copy is
    ''' forced editable, deletable, viewable and analyzed, and it is added to the folder before the
    ''' insert. It returns Nothing if the insert fails.
    ''' </summary>
    Public Function CloneList(oSymbolList As CSymbolList, oFolder As CSymbolListFolder) As CSymbolList
        Dim sNativeInfo As String = String.Empty
        Try

            Dim sSQL As String
            Dim newList As CSymbolList

            newList = New CSymbolList(FindNewListName(oSymbolList.ListName, True))

            With newList
                .IsAnalyzed = True
                .IsAlwaysAnalyzed = False
                .IsEditable = True
                .IsDeletable = True
                .IsViewable = True
                .IsQueryBased = oSymbolList.IsQueryBased
                .BasedOn = oSymbolList.BasedOn
                .ListType = enuListType.enuCustomList
                .Count = oSymbolList.Count
                .Description = oSymbolList.Description
                .FolderID = oFolder.FolderID
                .Script = oSymbolList.Script
                .ListID = Convert.ToString(GetNewID(True, enuListType.enuCustomList))
                ' The clone's SQL selects rows where the column named by its own short name is
                ' non-zero. Example: a short name X gives [X] <> 0.
                .SQLText = String.Format("[{0}] <> 0", .ListShortName)
                ' A clone is its own parent: ParentListID equals its new ListID.
                .ParentListID = .ListID

                LoadOmniScript(.Script, newList, False)

                oFolder.Lists.AddList(newList)

                ' The four flags are hard-coded as -1, matching the True values set above.
                ' TotalCount carries over the source list's Count.
                sSQL = String.Format("INSERT INTO {0} ([ListID],[FolderID],[FolderLookupID],[ParentListID],[ListName],[Description],[IsEditable],[IsViewable],[IsDeletable],[IsAnalyzed],[IsAlwaysAnalyzed],[IsQueryBased],[BasedOn],[TotalCount],[Periodicity],[Compression],[LastEdited],[SQLText],[Script]) VALUES ({1},{2},0,{1},'{3}','{3}',-1,-1,-1,-1,0,{4},'{5}',{6},{7},{8},#{9}#,'{10}','{11}')", _
                                     msSQLSymbolListTable, _
                                     .ListID, _
                                     .FolderID, _
                                     SQLFixup(.ListName), _
                                     .IsQueryBased, _
                                     .BasedOn, _
                                     .Count, _
                                     CInt(.Periodicity), _
                                     .Compression, _
                                     DateFormatToUS(Now()), _
                                     .SQLText, _
                                     SQLFixup(.Script))
            End With

            If UpdateDBWithListInfo(sSQL, enuListType.enuCustomList) Then

                ' The list's database field is added and its profile analyzed flag set only after
                ' the row insert succeeds. The SetProfileListAnalyzed result is not checked.
                AddListDBField(newList, True)
                SetProfileListAnalyzed(newList.ListID, True)
                CloneList = newList
            Else
                CloneList = Nothing
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Moves a list to another folder, in memory and in the database. It returns False without
    ''' changes when either folder cannot be found.
    ''' </summary>
    Public Function MoveList(ByVal oSymbolList As CSymbolList, ByVal sNewFolderID As String) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try

            Dim sSQL As String
            Dim oOldFolder As CSymbolListFolder
            Dim oNewFolder As CSymbolListFolder

            sSQL = String.Format("UPDATE [{0}] SET [FolderID]={1}, [LastEdited]=#{2}# WHERE [ListID]={3}", _
                                 msSQLSymbolListTable, _
                                 SQLFixup(sNewFolderID), _
                                 DateFormatToUS(Now()), _
                                 oSymbolList.ListID)
            oOldFolder = FindFolderByID(oSymbolList.FolderID)
            oNewFolder = FindFolderByID(sNewFolderID)
            If oOldFolder Is Nothing OrElse oNewFolder Is Nothing Then
                MoveList = False
                Exit Function
            End If

            ' The Contains checks let repeated or partly done moves run without double-adding the
            ' list to the new folder.
            If oOldFolder.Lists.Contains(oSymbolList) Then
                oOldFolder.Lists.Remove(oSymbolList)
            End If
            If Not (oNewFolder.Lists.Contains(oSymbolList)) Then
                oNewFolder.Lists.AddList(oSymbolList)
            End If
            ' The collections have already changed by this point. The list's own FolderID is
            ' updated only when the database update succeeds.
            If UpdateDBWithListInfo(sSQL, oSymbolList.ListType) = True Then
                'success
                oSymbolList.FolderID = sNewFolderID
                MoveList = True
            Else
                MoveList = False
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Delegates to the two-argument overload, passing False as its second argument.
    ''' </summary>
    Public Function DeleteFolder(ByVal oFolder As CSymbolListFolder) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            DeleteFolder = DeleteFolder(oFolder, False)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

#End Region

End Class
