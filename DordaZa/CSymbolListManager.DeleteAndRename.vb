' Deletes, renames, exports and imports symbol lists and their folders, and keeps the manager's
' in-memory Folders and Lists collections in step with the database. Most changes follow one
' pattern: build an SQL statement, run it through UpdateDBWithListInfo, and change the in-memory
' objects only if that call reports success. The analyzed-list methods instead write to the
' profile database and then call UpdateAllAnalyzedList. Start-list and criteria-rule methods edit
' a CSymbolList object and, for start lists, push the change out through UpdateOmniScript. Every
' public method wraps its body in a Try whose filtered catch logs through LogError with the native
' info, so a caught exception makes the function return its default value, False or Nothing.
Option Strict Off
Option Explicit On

Imports OTUtility2008
Imports AlbeTix
Imports OTVBA2008
Imports dao
Imports System.Runtime.InteropServices

Partial Public Class CSymbolListManager

    ''' <summary>
    ''' Asks for confirmation unless bSilent is set, and the wording depends on how many lists the
    ''' folder holds: 1 list gives "1 list that is", and 3 lists give "3 lists that are". Once
    ''' deletion goes ahead it returns True whether or not the folder row delete succeeds. Only the
    ''' removal from Folders depends on that result.
    ''' </summary>
    Public Function DeleteFolder(ByVal oFolder As CSymbolListFolder, ByVal bSilent As Boolean) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            Dim iResponse As MsgBoxResult
            Dim strSQL As String = ""
            Dim sListIDs As String = ""
            Dim oSymbolList As CSymbolList

            ' When bSilent is True no dialog runs and iResponse keeps its default value. The check
            ' below tests bSilent first, so that unset response is never what decides the outcome.
            If bSilent = False Then
                If oFolder.Lists.Count > 0 Then
                    iResponse = NSMsgBox(String.Format("Deleting the folder '{0}' will delete the" & vbCrLf & "{1} list{2} that {3} contained in it.  Continue?", oFolder.FolderName, oFolder.Lists.Count.ToString, IIf(oFolder.Lists.Count > 1, "s", ""), IIf(oFolder.Lists.Count > 1, "are", "is")), MsgBoxStyle.Question + MsgBoxStyle.YesNo, "OmniScan Editor")
                Else
                    iResponse = NSMsgBox("Are you sure you want to delete the folder '" & oFolder.FolderName & "'?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "OmniScan Editor")
                End If
            End If

            If bSilent = True OrElse iResponse = MsgBoxResult.Yes Then

                ' Remove all the lists in the folder
                strSQL = String.Format("DELETE FROM {0} WHERE [FolderID]={1}", msSQLSymbolListTable, oFolder.FolderID)
                ' List rows are removed in bulk by FolderID before the folder row itself is
                ' deleted. The result of this call is not checked, so the steps below run even if
                ' it fails.
                UpdateDBWithListInfo(strSQL, enuListType.enuSystemList)

                If oFolder.Lists.Count > 0 Then
                    ' No per-list SQL is run here because the rows were already deleted above.
                    ' Each list is only dropped from goTechnicalScans, and then the folder's
                    ' in-memory collection is emptied.
                    For Each oSymbolList In oFolder.Lists
                        If sListIDs.Length > 0 Then sListIDs &= ","
                        sListIDs &= String.Format("'{0}'", oSymbolList.ListID)
                        goTechnicalScans.DeleteList(oSymbolList)
                    Next
                    oFolder.Lists.Clear()
                End If

                strSQL = String.Format("DELETE FROM {0} WHERE [FolderID] = {1}", msSQLSymbolFolderTable, oFolder.FolderID)

                ' The folder leaves the in-memory Folders collection only when its database row
                ' was deleted.
                If UpdateDBWithListInfo(strSQL, enuListType.enuSystemList) Then
                    Folders.Remove(oFolder)
                End If

                Return True
            Else
                Return False
            End If
        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' A folder counts as custom here when its FolderID converts to a negative integer. Only lists
    ''' of type enuCustomList inside such folders go through DeleteList. After that, every
    ''' negative-ID folder row is deleted in one statement, whatever DeleteList returned. Folders
    ''' itself is not changed by this method.
    ''' </summary>
    Public Function DeleteCustomFolders() As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oFolder As CSymbolListFolder
            Dim oSymbolList As CSymbolList
            Dim strSQL As String

            For Each oFolder In Folders
                If CInt(oFolder.FolderID) < 0 Then
                    ' The matching lists are copied into a separate list first because DeleteList
                    ' removes each one from oFolder.Lists. Removing them while enumerating that
                    ' same collection would break the For Each.
                    Dim oCustomLists As New System.Collections.Generic.List(Of CSymbolList)
                    For Each oSymbolList In oFolder.Lists
                        If oSymbolList.ListType = enuListType.enuCustomList Then
                            oCustomLists.Add(oSymbolList)
                        End If
                    Next
                    For Each oSymbolList In oCustomLists
                        ' This is the one-argument overload, which is not silent, so the user is
                        ' asked to confirm each custom list in turn.
                        DeleteList(oSymbolList)
                    Next
                End If
            Next

            strSQL = ""
            strSQL = String.Format("DELETE FROM {0} WHERE [FolderID] < 0", msSQLSymbolFolderTable)

            Return UpdateDBWithListInfo(strSQL, enuListType.enuSystemList)
        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Delegates with bSilent set to False, so the user is always prompted before the list is
    ''' deleted.
    ''' </summary>
    Public Function DeleteList(ByVal oSymbolList As CSymbolList) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            Return DeleteList(oSymbolList, False)
        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function DeleteList(ByVal oSymbolList As CSymbolList, ByVal bSilent As Boolean) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            Dim iResponse As MsgBoxResult
            Dim oFolder As CSymbolListFolder
            Dim strSQL As String
            ' The list's folder must be found in Folders. If it is not, the method returns False
            ' without prompting and without touching the database.
            oFolder = FindFolderByID(oSymbolList.FolderID)
            If Not oFolder Is Nothing Then

                If bSilent = False Then
                    iResponse = NSMsgBox("Are you sure you want to delete the list named" & vbCrLf & _
                                   "'" & oSymbolList.ListName & "'?", _
                                   MsgBoxStyle.YesNo + MsgBoxStyle.Question, _
                                   "OmniScan List Manager")
                End If


                If bSilent OrElse iResponse = MsgBoxResult.Yes Then
                    ' Custom groups are handled entirely by goGroupsManager plus the in-memory
                    ' removal, and no SQL runs for them.
                    If oSymbolList.IsCustomGroup Then
                        goGroupsManager.RemoveGroup(oSymbolList.ListID)
                        oFolder.Lists.Remove(oSymbolList)
                        Return True
                    Else

                        If oSymbolList.IsOmniScan Then
                            ' This UPDATE has no WHERE clause, so it zeroes the column named after
                            ' the list's short name on every row of the symbols table. For a short
                            ' name ABC it produces UPDATE [table] SET [ABC] = 0. It runs directly
                            ' on moDBSystemLists before the list row is deleted, and it is not
                            ' reversed if that delete fails.
                            strSQL = String.Format("UPDATE [{0}] SET [{1}] = 0", msSQLSymbolsTable, oSymbolList.ListShortName)
                            moDBSystemLists.ExecuteNonQuery(strSQL)
                        End If

                        strSQL = String.Format("DELETE FROM [{0}] WHERE [ListID]={1}", msSQLSymbolListTable, oSymbolList.ListID)

                        ' Unlike the folder operations, which pass enuSystemList, this call is
                        ' given the list's own type. Removal from goTechnicalScans and from the
                        ' folder happens only after the database delete succeeds.
                        If UpdateDBWithListInfo(strSQL, oSymbolList.ListType) Then
                            goTechnicalScans.DeleteList(oSymbolList)
                            oFolder.Lists.Remove(oSymbolList)
                            Return True
                        End If
                    End If
                End If
            End If

            Return False
        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Deletes every list row with a negative ListID in one statement. No folder or list object in
    ''' memory is changed, and the return value is set through the function name.
    ''' </summary>
    Public Function DeleteCustomLists() As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            Dim strSQL As String = ""
            Dim strListIDs As String = ""
            strSQL = String.Format("DELETE FROM {0} WHERE [ListID] < 0", msSQLSymbolListTable)
            DeleteCustomLists = UpdateDBWithListInfo(strSQL, enuListType.enuSystemList)
        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Does nothing and returns False when no user database name is set. Otherwise the flag is
    ''' written to the profile first and then mirrored on the object, and only after both does
    ''' UpdateAllAnalyzedList run, so it sees the new value.
    ''' </summary>
    Public Function UpdateAnalyzed(ByVal oSymbolList As CSymbolList, ByVal bIsAnalyzed As Boolean) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            If Me.msUserDatabase.Length = 0 Then
                Return False
            End If

            SetProfileListAnalyzed(oSymbolList.ListID, bIsAnalyzed)

            oSymbolList.IsAnalyzed = bIsAnalyzed

            UpdateAllAnalyzedList()
            Return True

        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Public Sub SaveAnalyzedLists()
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oSymbolLists As CSymbolListCollection
            Dim oSymbolList As CSymbolList
            Dim strSQL As String = ""

            If Me.msUserDatabase.Length = 0 Then
                Exit Sub
            End If

            ' Clears the analyzed flag for every profile row before the current set is written
            ' back, so a list that is no longer analyzed stays at 0.
            goGlobals.gdbProfile.Execute("UPDATE " & Me.msProfileListTable & " SET [IsAnalyzed] = 0")
            Me.mrsProfileLists.Close()
            ' The recordset is closed and reopened as a table-type recordset after the bulk
            ' update, with ListIdIndex chosen as its current index. DAO needs a current index set
            ' on a table-type recordset before Seek can be used on it.
            Me.mrsProfileLists = goGlobals.gdbProfile.OpenRecordset(Me.msProfileListTable, RecordsetTypeEnum.dbOpenTable)
            Me.mrsProfileLists.Index = "ListIdIndex"

            ' Set all of the previously analyzed lists to analyze here

            oSymbolLists = goSymbolListManager.GetLists(True, "")

            For Each oSymbolList In oSymbolLists
                ' ListID is compared as the string "1". Lists marked IsAlwaysAnalyzed are also
                ' left out of the profile table.
                If oSymbolList.ListID <> "1" Then
                    ' do not insert the Master List (ID = 1)
                    ' as it is always analyzed.
                    If oSymbolList.IsAlwaysAnalyzed = False Then
                        SetProfileListAnalyzed(oSymbolList.ListID, True)
                    End If
                End If
            Next oSymbolList

            UpdateAllAnalyzedList()
        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Function RenameFolder(ByVal oFolder As CSymbolListFolder, ByVal sNewName As String) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try

            Dim bRename As Boolean
            Dim strSQL As String

            ' bRename is True when the new name differs from the current one only in letter case,
            ' for example "Tech" to "TECH". That lets the rename skip FolderNameExists, which
            ' would otherwise match the folder's own name.
            bRename = (String.Compare(sNewName, oFolder.FolderName, True) = 0)

            ' A name made only of whitespace is rejected. The name stored otherwise is sNewName
            ' exactly as given, untrimmed.
            If sNewName.Trim.Length = 0 Then
                NSMsgBox("The OmniScan Folder name must contain one or more alphanumeric characters.", MsgBoxStyle.OkOnly, "OmniScan Folder Edit")
                Return False
            End If

            If bRename OrElse FolderNameExists(sNewName) = False Then

                ' The name goes through SQLFixup before it is placed inside the quoted literal.
                ' The in-memory FolderName changes only if the database update succeeds.
                strSQL = String.Format("UPDATE [{0}] SET [FolderName]='{1}' WHERE [FolderID]={2}", msSQLSymbolFolderTable, SQLFixup(sNewName), oFolder.FolderID)
                If UpdateDBWithListInfo(strSQL, enuListType.enuSystemList) Then
                    oFolder.FolderName = sNewName
                    Return True
                End If
            Else
                ' The {1}{1} puts a blank line between the two sentences of the message.
                NSMsgBox(TL(String.Format("The folder name '{0}' has already been used.{1}{1}Please select a unique name.", sNewName, ControlChars.NewLine)), MsgBoxStyle.Exclamation, "OmniScan")

            End If

            Return False

        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Public Function RenameList(ByVal oSymbolList As CSymbolList, ByVal sNewName As String) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try

            Dim bRename As Boolean
            Dim strSQL As String

            ' Same case-only exemption as RenameFolder, but it applies only to ordinary lists, not
            ' to custom groups.
            bRename = (String.Compare(sNewName, oSymbolList.ListName, True) = 0)

            If sNewName.Trim.Length = 0 Then
                NSMsgBox("The new name must contain one or more alphanumeric characters.", MsgBoxStyle.OkOnly, "OmniScan List Edit")
                Return False
            End If

            If oSymbolList.IsCustomGroup Then
                ' A custom group name must not clash with any existing group name or with any list
                ' name, and the case-only exemption is not applied here.
                If goGroupsManager.GroupNameExists(sNewName) OrElse ListNameExists(sNewName) Then
                    NSMsgBox(TL(String.Format("The Custom Group name '{0}' has already been used.{1}{1}Please select a unique name.", sNewName, ControlChars.NewLine)), MsgBoxStyle.Exclamation, "Custom Group Edit")
                    Return False
                Else
                    goGroupsManager.Groups(oSymbolList.ListID).Rename(sNewName)
                    ' The in-memory ListName is taken from the group's DisplayName after the
                    ' rename, not copied from sNewName.
                    oSymbolList.ListName = goGroupsManager.Groups(oSymbolList.ListID).DisplayName
                    Return True
                End If
            Else
                If bRename OrElse ListNameExists(sNewName) = False Then
                    ' The placeholders appear out of order: {3} is the current time, formatted by
                    ' DateFormatToUS and wrapped in # as an Access date literal, and {2} is the
                    ' ListID. So the rename also stamps LastEdited, and the in-memory name changes
                    ' only after the update succeeds.
                    strSQL = String.Format("UPDATE [{0}] SET [ListName]='{1}', [LastEdited]=#{3}#WHERE [ListID]={2}", msSQLSymbolListTable, SQLFixup(sNewName), oSymbolList.ListID, DateFormatToUS(Now))
                    If UpdateDBWithListInfo(strSQL, oSymbolList.ListType) Then
                        oSymbolList.ListName = sNewName
                        Return True
                    End If
                Else
                    NSMsgBox(TL(String.Format("The list name '{0}' has already been used.{1}{1}Please select a unique name.", sNewName, ControlChars.NewLine)), MsgBoxStyle.Exclamation, "OmniScan")
                End If
            End If

            Return False

        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Wraps the single list in a new one-item collection so that it can use the collection-based
    ''' ExportSymbolLists, passing False, and returns that call's result.
    ''' </summary>
    Public Function ExportList(ByVal oSymbolList As CSymbolList) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oSymbolLists As CSymbolListCollection

            oSymbolLists = New CSymbolListCollection
            Dim bSuccess As Boolean = False
            oSymbolLists.AddList(oSymbolList)
            bSuccess = ExportSymbolLists(oSymbolLists, False)

            oSymbolLists = Nothing

            Return bSuccess
        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function ExportAllCustomLists() As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oFolder As CSymbolListFolder
            Dim oFolders As CSymbolListFolderCollection

            oFolders = New CSymbolListFolderCollection
            Dim bSuccess As Boolean = False

            For Each oFolder In Me.Folders
                ' A folder is exported only if it has a negative ID and is neither a custom-group
                ' folder nor a static folder.
                If oFolder.IsCustomGroupFolder = False AndAlso oFolder.IsStaticFolder = False AndAlso CInt(oFolder.FolderID) < 0 Then
                    ' custom folder
                    oFolders.AddFolder(oFolder)
                End If
            Next

            ' With no qualifying folders, BackupSymbolLists is never called and the method returns
            ' False.
            If oFolders.Count > 0 Then
                bSuccess = BackupSymbolLists(oFolders, True)
            End If

            oFolders = Nothing
            oFolder = Nothing

            Return bSuccess
        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function ImportList(ByVal oFolder As CSymbolListFolder) As CSymbolList
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oSymbolList As CSymbolList
            ' Returns whatever ImportSymbolList returns for the target folder, or Nothing if a
            ' filtered exception is caught.
            oSymbolList = ImportSymbolList(oFolder)

            Return oSymbolList
        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' An empty sBasedOn or a False bAnalyzedOnly turns that filter off. Otherwise BasedOn must
    ''' match case-insensitively, so with bAnalyzedOnly True and sBasedOn "" every list with
    ''' IsAnalyzed set is returned.
    ''' </summary>
    Public Function GetLists(ByVal bAnalyzedOnly As Boolean, ByVal sBasedOn As String) As CSymbolListCollection
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oSymbolLists As CSymbolListCollection
            Dim oSymbolListFolder As CSymbolListFolder
            Dim oSymbolList As CSymbolList

            oSymbolLists = New CSymbolListCollection


            For Each oSymbolListFolder In Me.Folders
                For Each oSymbolList In oSymbolListFolder.Lists
                    If bAnalyzedOnly = False OrElse oSymbolList.IsAnalyzed Then
                        If sBasedOn = "" OrElse String.Compare(oSymbolList.BasedOn, sBasedOn, True) = 0 Then
                            oSymbolLists.AddList(oSymbolList)
                        End If
                    End If
                    ' Each list's own GetLists receives the same collection and filters, so it can
                    ' add lists whether or not this list itself matched.
                    oSymbolList.GetLists(oSymbolLists, bAnalyzedOnly, sBasedOn)
                Next oSymbolList
            Next oSymbolListFolder
            Return oSymbolLists
        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function AddStartList(ByVal oSymbolList As CSymbolList, ByVal sSymbolListID As String) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oStartList As CSymbolList

            ' An ID that FindListByID cannot resolve gives False, and the list is left unchanged.
            oStartList = FindListByID(sSymbolListID)

            If Not oStartList Is Nothing Then
                AddStartList = AddStartList(oSymbolList, oStartList)
            Else
                AddStartList = False
            End If
        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function AddStartList(ByVal oSymbolList As CSymbolList, ByVal oStartList As CSymbolList) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            ' The start list is added in memory first and the result of UpdateOmniScript is
            ' returned. A failed update does not undo the in-memory add.
            oSymbolList.AddStartList(oStartList)

            AddStartList = UpdateOmniScript(oSymbolList)
        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function DeleteStartList(ByVal oSymbolList As CSymbolList, ByVal sSymbolListID As String) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oStartList As CSymbolList

            oStartList = FindListByID(sSymbolListID)

            ' Resolves the start list by ID the same way as AddStartList, and an unknown ID gives
            ' False.
            If Not oStartList Is Nothing Then
                DeleteStartList = DeleteStartList(oSymbolList, oStartList)
            Else
                DeleteStartList = False
            End If
        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function DeleteStartList(ByVal oSymbolList As CSymbolList, ByVal oStartList As CSymbolList) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            ' UpdateOmniScript runs only when the list actually removed the start list. If nothing
            ' was removed, the result is False and no script update is made.
            If oSymbolList.DeleteStartList(oStartList) = True Then
                DeleteStartList = UpdateOmniScript(oSymbolList)
            Else
                DeleteStartList = False
            End If

        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function AddBlankRule(ByVal oSymbolList As CSymbolList) As CCriteriaRule
        Dim sNativeInfo As String = String.Empty
        Try
            ' Returns the rule created by the list's own AddRule_Blank, or Nothing if a filtered
            ' exception is caught.
            AddBlankRule = oSymbolList.CriteriaRules.AddRule_Blank
        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function AddRule(ByVal oSymbolList As CSymbolList, ByRef oCriteriaRule As CCriteriaRule) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            ' The rule is added straight to the list's CriteriaRules. No return value is ever
            ' assigned, so callers always receive False, and the ByRef argument is not reassigned.
            oSymbolList.CriteriaRules.Add(oCriteriaRule)

        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

End Class
