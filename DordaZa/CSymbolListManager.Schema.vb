Imports AlbeTix
Imports OTUtility2008
Imports dao

''' <summary>
''' The OmniScan lists tables in their plainest working form: the system lists database (the US
''' stocks symbols database, whose tables Initialize requires) is made on a first start, and a
''' profile gets its OmniScanLists table (the analyzed flags) when it is opened the first time.
''' </summary>
Partial Public Class CSymbolListManager

    ''' <summary>
    ''' Creates the tables of the system lists database that are missing (the file too), with the
    ''' OmniScan Lists folder and its All Analyzed and Positions lists (their reserved IDs), and a folder for the user's own scans.
    ''' </summary>
    Public Shared Sub CreateSystemListsDatabase(ByVal sDatabase As String)
        Dim oDB As Database
        Dim asTables()() As String = { _
            New String() {"Symbols", "CREATE TABLE [Symbols] ([Symbol] TEXT(20), [Name] TEXT(50), [Country] TEXT(10), [Exchange] TEXT(10), [Type] LONG, [Status] TEXT(1), " & _
                "[Sector] TEXT(10), [Group] TEXT(10), [SubGroup] TEXT(10), [File] TEXT(255), [NumBars] LONG, [StartDate] DATETIME, [EndDate] DATETIME, [LastOpen] SINGLE, " & _
                "[LastHigh] SINGLE, [LastLow] SINGLE, [LastClose] SINGLE, [LastVolume] SINGLE, [PrevClose] SINGLE, [MGSECT] LONG, [MG_IG2] LONG, [MG_IG3] LONG)"}, _
            New String() {"Folders", "CREATE TABLE [Folders] ([FolderID] LONG, [FolderName] TEXT(100), [Description] TEXT(255), [IsEditable] BIT, [IsViewable] BIT, [IsDeletable] BIT)"}, _
            New String() {"Lists", "CREATE TABLE [Lists] ([ListID] LONG, [FolderID] LONG, [FolderLookupID] LONG, [ParentListID] LONG, [ListName] TEXT(100), [Description] TEXT(255), " & _
                "[IsEditable] BIT, [IsViewable] BIT, [IsDeletable] BIT, [IsAnalyzed] BIT, [IsAlwaysAnalyzed] BIT, [IsQueryBased] BIT, [BasedOn] TEXT(255), [TotalCount] LONG, " & _
                "[Periodicity] LONG, [Compression] LONG, [LastEdited] DATETIME, [LastCalculated] DATETIME, [SQLText] MEMO, [Script] MEMO)"}, _
            New String() {"IndustryGroups", "CREATE TABLE [IndustryGroups] ([GroupID] LONG, [GroupName] TEXT(100))"}, _
            New String() {"FundamentalCriteria", "CREATE TABLE [FundamentalCriteria] ([ShortName] TEXT(20), [Name] TEXT(100))"}, _
            New String() {"CriteriaLibrary", "CREATE TABLE [CriteriaLibrary] ([Name] TEXT(50), [RuleText] MEMO, [Description] TEXT(255), [SQLText] MEMO, [RuleType] LONG, " & _
                "[FieldShortName] TEXT(20), [FieldDisplayName] TEXT(100), [LowerValue] DOUBLE, [UpperValue] DOUBLE, [IsUsingPercentage] BIT)"}, _
            New String() {"Version", "CREATE TABLE [Version] ([Number] TEXT(20))"}}

        System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(sDatabase.Replace("\"c, System.IO.Path.DirectorySeparatorChar)))
        If System.IO.File.Exists(sDatabase.Replace("\"c, System.IO.Path.DirectorySeparatorChar)) Then
            oDB = goDBEngine.OpenDatabase(sDatabase, False)
        Else
            oDB = goDBEngine.CreateDatabase(sDatabase, ";LANGID=0x0409;CP=1252;COUNTRY=0")
        End If
        Try
            For Each asTable As String() In asTables
                ' A criteria library of an older start holds only Name and RuleText, which no saved rule could fill: it is made again.
                If asTable(0) = "CriteriaLibrary" AndAlso DAOTableExists(oDB, asTable(0)) AndAlso Not DAOFieldExists(oDB, asTable(0), "Description") Then oDB.Execute("DROP TABLE [CriteriaLibrary]")
                If DAOTableExists(oDB, asTable(0)) Then Continue For
                oDB.Execute(asTable(1))
                Select Case asTable(0)
                    Case "Version"
                        oDB.Execute("INSERT INTO [Version] ([Number]) VALUES ('" & OMNISCAN_VERSION.ToString() & "')")
                    Case "Folders"
                        oDB.Execute("INSERT INTO [Folders] VALUES (-1, 'OmniScan Lists', 'OmniScan Lists', 0, -1, 0)")
                        oDB.Execute("INSERT INTO [Folders] VALUES (1, 'My Scans', 'My Scans', -1, -1, -1)")
                    Case "Lists"
                        oDB.Execute("INSERT INTO [Lists] ([ListID],[FolderID],[ParentListID],[ListName],[IsEditable],[IsViewable],[IsDeletable],[IsAnalyzed],[IsAlwaysAnalyzed],[IsQueryBased]) " & _
                            "VALUES (" & ALL_ANALYZED_LIST_ID & ", -1, " & ALL_ANALYZED_LIST_ID & ", 'All Analyzed', 0, -1, 0, -1, -1, -1)")
                        oDB.Execute("INSERT INTO [Lists] ([ListID],[FolderID],[ParentListID],[ListName],[IsEditable],[IsViewable],[IsDeletable],[IsAnalyzed],[IsAlwaysAnalyzed],[IsQueryBased]) " & _
                            "VALUES (" & POSITIONS_LIST_ID & ", -1, " & POSITIONS_LIST_ID & ", 'Positions', 0, -1, 0, 0, 0, -1)")
                End Select
            Next asTable
        Finally
            oDB.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The profile's table of analyzed flags (OmniScanLists, keyed by ListId), made when missing.
    ''' </summary>
    Private Shared Sub AddProfileAnalyzedTable(ByVal oProfile As Database)
        If DAOTableExists(oProfile, "OmniScanLists") Then Exit Sub
        oProfile.Execute("CREATE TABLE [OmniScanLists] ([ListId] TEXT(20), [IsAnalyzed] BIT)")
        oProfile.Execute("CREATE INDEX [ListIdIndex] ON [OmniScanLists] ([ListId])")
        oProfile.TableDefs.Refresh()
    End Sub

End Class
