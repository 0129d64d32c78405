Imports AlbeTix

''' <summary>
''' One OmniScan symbol list: a scan (criteria rules over start lists, compiled to SQLText on the
''' Symbols table, whose result is kept in the Symbols column ListShortName), a static list of
''' symbols, or a custom group. Held by a CSymbolListFolder and stored by CSymbolListManager in
''' the Lists table.
''' </summary>
<ComClass(COS_SymbolListClassId, COS_SymbolListInterfaceId, COS_SymbolListEventID)> Public Class CSymbolList

    ''' <summary>
    ''' Source of ListShortName ("L" &amp; ID) and of the static-list filter built in
    ''' SetDefaultProperties, so it must be set before that call.
    ''' </summary>
    Private msListID As String = ""
    Private msListName As String = ""
    Private msDescription As String = ""
    Private msFolderID As String = ""
    Private mnListType As enuListType = enuListType.enuCustomList
    Private mbIsEditable As Boolean
    Private mbIsViewable As Boolean = True
    Private mbIsDeletable As Boolean
    Private mbIsAnalyzed As Boolean
    Private mbIsAlwaysAnalyzed As Boolean
    Private mbIsQueryBased As Boolean
    Private msBasedOn As String = ""
    ''' <summary>
    ''' Written back by the manager after Evaluate counts the list's column; CountText formats it.
    ''' </summary>
    Private mnCount As Integer
    Private mnPeriodicity As enuPeriodicity = enuPeriodicity.enuPeriodDaily
    ''' <summary>
    ''' Bars per period, starting at 1 (one daily bar per bar).
    ''' </summary>
    Private mnCompression As Short = 1
    ''' <summary>
    ''' For a scan, "[L&lt;id&gt;] &lt;&gt; 0" selects the symbols Evaluate marked. For other list
    ''' types it matches the ID between pipes in FocusList.StaticLists. GetSymbols and StartFilter
    ''' read it as it stands, whether analyzed or not.
    ''' </summary>
    Private msSQLText As String = ""
    Private msScript As String = ""
    Private mdLastCalculated As Date = #1/1/1900#
    ''' <summary>
    ''' A VB Collection keyed by the symbol text, so adding a symbol that is already present raises
    ''' an error in Collection.Add.
    ''' </summary>
    Private mcolStaticSymbols As New Collection
    ''' <summary>
    ''' Held by reference: CopyTo puts the same list objects into the copy, unlike the child lists
    ''' in mcolLists, which it copies.
    ''' </summary>
    Private mcolStartLists As New CSymbolListCollection
    Private mcolCriteriaRules As New CCriteriaRuleCollection
    ''' <summary>
    ''' Child lists, searched depth-first by the Find functions and GetLists, and copied recursively
    ''' by CopyTo.
    ''' </summary>
    Private mcolLists As New CSymbolListCollection
    Private msParentListID As String = ""
    ' Compile's result: the start lists' and rules' filter on Symbols, and whether technical
    ' rules take part.
    Private msCriteriaSQL As String = ""
    ''' <summary>
    ''' Set only by Compile; tells Evaluate to run the per-symbol formula pass after the SQL pass.
    ''' </summary>
    Private mbHasTechnicalRules As Boolean
    ''' <summary>
    ''' Set only by Compile. Evaluate compiles first while it is False. CopyTo does not carry it or
    ''' msCriteriaSQL, so a copy compiles again on its first Evaluate.
    ''' </summary>
    Private mbCompiled As Boolean

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The description starts out equal to the name.
    ''' </summary>
    Public Sub New(ByVal sListName As String)
        msListName = sListName
        msDescription = sListName
    End Sub

    Public Sub New(ByVal sListName As String, ByVal sFolderID As String)
        msListName = sListName
        msDescription = sListName
        msFolderID = sFolderID
    End Sub

#Region " Stored properties "

    Public Property ListID() As String
        Get
            Return msListID
        End Get
        Set(ByVal Value As String)
            msListID = Value
        End Set
    End Property

    Public Property ListName() As String
        Get
            Return msListName
        End Get
        Set(ByVal Value As String)
            msListName = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return msDescription
        End Get
        Set(ByVal Value As String)
            msDescription = Value
        End Set
    End Property

    Public Property FolderID() As String
        Get
            Return msFolderID
        End Get
        Set(ByVal Value As String)
            msFolderID = Value
        End Set
    End Property

    Public Property ListType() As enuListType
        Get
            Return mnListType
        End Get
        Set(ByVal Value As enuListType)
            mnListType = Value
        End Set
    End Property

    Public Property IsEditable() As Boolean
        Get
            Return mbIsEditable
        End Get
        Set(ByVal Value As Boolean)
            mbIsEditable = Value
        End Set
    End Property

    Public Property IsViewable() As Boolean
        Get
            Return mbIsViewable
        End Get
        Set(ByVal Value As Boolean)
            mbIsViewable = Value
        End Set
    End Property

    Public Property IsDeletable() As Boolean
        Get
            Return mbIsDeletable
        End Get
        Set(ByVal Value As Boolean)
            mbIsDeletable = Value
        End Set
    End Property

    Public Property IsAnalyzed() As Boolean
        Get
            Return mbIsAnalyzed
        End Get
        Set(ByVal Value As Boolean)
            mbIsAnalyzed = Value
        End Set
    End Property

    Public Property IsAlwaysAnalyzed() As Boolean
        Get
            Return mbIsAlwaysAnalyzed
        End Get
        Set(ByVal Value As Boolean)
            mbIsAlwaysAnalyzed = Value
        End Set
    End Property

    Public Property IsQueryBased() As Boolean
        Get
            Return mbIsQueryBased
        End Get
        Set(ByVal Value As Boolean)
            mbIsQueryBased = Value
        End Set
    End Property

    ''' <summary>
    ''' What the list is computed from, as the scans are analyzed (COmniScans.AnalyzeSymbolLists, the tree's check): "D"
    ''' or "M" (bars, for technical rules), "F" (fundamentals). The start lists are kept in the list's script.
    ''' </summary>
    Public Property BasedOn() As String
        Get
            Return msBasedOn
        End Get
        Set(ByVal Value As String)
            msBasedOn = Value
        End Set
    End Property

    Public Property Count() As Integer
        Get
            Return mnCount
        End Get
        Set(ByVal Value As Integer)
            mnCount = Value
        End Set
    End Property

    Public Property Periodicity() As enuPeriodicity
        Get
            Return mnPeriodicity
        End Get
        Set(ByVal Value As enuPeriodicity)
            mnPeriodicity = Value
        End Set
    End Property

    Public Property Compression() As Short
        Get
            Return mnCompression
        End Get
        Set(ByVal Value As Short)
            mnCompression = Value
        End Set
    End Property

    Public Property SQLText() As String
        Get
            Return msSQLText
        End Get
        Set(ByVal Value As String)
            msSQLText = Value
        End Set
    End Property

    Public Property Script() As String
        Get
            Return msScript
        End Get
        Set(ByVal Value As String)
            msScript = Value
        End Set
    End Property

    Public Property LastCalculated() As Date
        Get
            Return mdLastCalculated
        End Get
        Set(ByVal Value As Date)
            mdLastCalculated = Value
        End Set
    End Property

    ''' <summary>
    ''' The symbols of a static list, each keyed by itself.
    ''' </summary>
    Public ReadOnly Property StaticSymbols() As Collection
        Get
            Return mcolStaticSymbols
        End Get
    End Property

    Public ReadOnly Property StartLists() As CSymbolListCollection
        Get
            Return mcolStartLists
        End Get
    End Property

    Public ReadOnly Property CriteriaRules() As CCriteriaRuleCollection
        Get
            Return mcolCriteriaRules
        End Get
    End Property

    ''' <summary>
    ''' The lists built on this one (shown under it in the tree).
    ''' </summary>
    Public ReadOnly Property Lists() As CSymbolListCollection
        Get
            Return mcolLists
        End Get
    End Property

    Public Property ParentListID() As String
        Get
            Return msParentListID
        End Get
        Set(ByVal Value As String)
            msParentListID = Value
        End Set
    End Property

#End Region

#Region " Derived properties "

    Public ReadOnly Property IsStatic() As Boolean
        Get
            Return mnListType = enuListType.enuStaticSymbolList
        End Get
    End Property

    Public ReadOnly Property IsCustomGroup() As Boolean
        Get
            Return mnListType = enuListType.enuCustomGroup
        End Get
    End Property

    ''' <summary>
    ''' Lists computed by OmniScan (system and custom scans), which keep a column in Symbols.
    ''' </summary>
    Public ReadOnly Property IsOmniScan() As Boolean
        Get
            ' Only these two types have a Symbols column that Evaluate fills; StartFilter uses
            ' their SQLText directly.
            Return mnListType = enuListType.enuCustomList OrElse mnListType = enuListType.enuSystemList
        End Get
    End Property

    Public ReadOnly Property IsUserList() As Boolean
        Get
            Return mnListType = enuListType.enuCustomList OrElse mnListType = enuListType.enuStaticSymbolList
        End Get
    End Property

    ''' <summary>
    ''' Custom groups are the one type excluded here and from IsAnalyzable.
    ''' </summary>
    Public ReadOnly Property IsClonable() As Boolean
        Get
            Return Not IsCustomGroup
        End Get
    End Property

    Public ReadOnly Property IsAnalyzable() As Boolean
        Get
            Return Not IsCustomGroup
        End Get
    End Property

    ''' <summary>
    ''' Counts start lists, not the child lists in Lists.
    ''' </summary>
    Public ReadOnly Property HasChildren() As Boolean
        Get
            Return mcolStartLists.Count > 0
        End Get
    End Property

    Public ReadOnly Property IsAnyChildAnalyzed() As Boolean
        Get
            ' Depth-first over the start lists and their own start lists, returning at the first
            ' analyzed one.
            For Each oList As CSymbolList In mcolStartLists
                If oList.IsAnalyzed OrElse oList.IsAnyChildAnalyzed Then Return True
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The list's column in the Symbols table.
    ''' </summary>
    Public ReadOnly Property ListShortName() As String
        Get
            ' For example, ListID "12" gives column "L12".
            Return "L" & msListID
        End Get
    End Property

    ''' <summary>
    ''' The list name made safe as a file name (export/import).
    ''' </summary>
    Public ReadOnly Property ListFileName() As String
        Get
            Return ListFileName(msListName)
        End Get
    End Property

    Public Shared ReadOnly Property ListFileName(ByVal sListName As String) As String
        Get
            ' Its technical formulas are compiled by the script IDE, which takes only names of letters, digits and "_".
            Dim sFile As String = System.Text.RegularExpressions.Regex.Replace(sListName, "[^A-Za-z0-9_]", "_")
            ' "52-week" becomes "52_week" and then "_52_week", because it starts with a digit; an
            ' empty name becomes "_".
            If sFile.Length = 0 OrElse Char.IsDigit(sFile.Chars(0)) Then sFile = "_" & sFile
            Return sFile
        End Get
    End Property

    Public ReadOnly Property CountText() As String
        Get
            ' 12345 becomes "12,345", using the current culture's group separator.
            Return Format(mnCount, "#,##0")
        End Get
    End Property

    ''' <summary>
    ''' The filter that selects the list's symbols once analyzed; empty while it is not.
    ''' </summary>
    Public ReadOnly Property SQLTextActive() As String
        Get
            ' The always-analyzed flag makes the filter active even when the list itself is not
            ' marked analyzed.
            If mbIsAnalyzed OrElse mbIsAlwaysAnalyzed Then Return msSQLText
            Return ""
        End Get
    End Property

    Public ReadOnly Property LastCriteriaRule() As CCriteriaRule
        Get
            ' Nothing when there are no rules; otherwise the rule at the highest index.
            If mcolCriteriaRules.Count = 0 Then Return Nothing
            Return CType(mcolCriteriaRules.Item(mcolCriteriaRules.Count - 1), CCriteriaRule)
        End Get
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' The flags a new list of the type starts with: user lists are editable, viewable and
    ''' deletable and not analyzed; scans are query based.
    ''' </summary>
    Public Sub SetDefaultProperties(ByVal nListType As enuListType)
        ' Every flag is reset, so calling this on an existing list discards its earlier settings.
        mnListType = nListType
        mbIsEditable = True
        mbIsViewable = True
        mbIsDeletable = True
        mbIsAnalyzed = False
        mbIsAlwaysAnalyzed = False
        ' Only enuCustomList counts as query based; every other type, enuSystemList included,
        ' falls to the FocusList branch below.
        mbIsQueryBased = (nListType = enuListType.enuCustomList)
        If nListType = enuListType.enuCustomList Then
            ' A scan's result is its column in Symbols; it is computed from the daily bars.
            msSQLText = String.Format("[{0}] <> 0", ListShortName)
            msBasedOn = "D"
        Else
            ' Static lists and groups tag their members in the profile's FocusList.StaticLists.
            msSQLText = "[FocusList].[StaticLists] LIKE '*|" & Replace(msListID, "'", "''") & "|*'"
        End If
    End Sub

    Public Sub AddStartList(ByVal oStartList As CSymbolList)
        ' Compares by object, so the same list is added only once; two separate objects for one
        ' list would both be added.
        If Not mcolStartLists.Contains(oStartList) Then mcolStartLists.AddList(oStartList)
    End Sub

    ''' <summary>
    ''' False when oStartList is not a start list of this list.
    ''' </summary>
    Public Function DeleteStartList(ByVal oStartList As CSymbolList) As Boolean
        ' Removal relies on the same object check as AddStartList.
        If Not mcolStartLists.Contains(oStartList) Then Return False
        mcolStartLists.Remove(oStartList)
        Return True
    End Function

    ''' <summary>
    ''' Adds this list's child lists (and theirs) that pass the filters, as the manager's GetLists
    ''' does for the folders.
    ''' </summary>
    Public Sub GetLists(ByVal oSymbolLists As CSymbolListCollection, ByVal bAnalyzedOnly As Boolean, ByVal sBasedOn As String)
        For Each oList As CSymbolList In mcolLists
            ' Every child is still searched below even when it fails the filters itself. An empty
            ' sBasedOn matches any BasedOn, and the comparison ignores case.
            If bAnalyzedOnly = False OrElse oList.IsAnalyzed Then
                If sBasedOn = "" OrElse String.Compare(oList.BasedOn, sBasedOn, True) = 0 Then oSymbolLists.AddList(oList)
            End If
            oList.GetLists(oSymbolLists, bAnalyzedOnly, sBasedOn)
        Next
    End Sub

    ''' <summary>
    ''' This list itself is not tested; the first match in depth-first order wins, and Nothing is
    ''' returned when none matches.
    ''' </summary>
    Public Function FindListByID(ByVal sListID As String) As CSymbolList
        For Each oList As CSymbolList In mcolLists
            If oList.ListID = sListID Then Return oList
            Dim oChild As CSymbolList = oList.FindListByID(sListID)
            If oChild IsNot Nothing Then Return oChild
        Next
        Return Nothing
    End Function

    Public Function FindListByIDForImport(ByVal sListID As String, ByVal sListName As String) As CSymbolList
        For Each oList As CSymbolList In mcolLists
            ' Both the ID and the name must match, so a list imported with a reused ID but another
            ' name is not taken for an existing one.
            If oList.ListID = sListID AndAlso oList.ListName = sListName Then Return oList
            Dim oChild As CSymbolList = oList.FindListByIDForImport(sListID, sListName)
            If oChild IsNot Nothing Then Return oChild
        Next
        Return Nothing
    End Function

    Public Function FindListByName(ByVal sListName As String) As CSymbolList
        For Each oList As CSymbolList In mcolLists
            If oList.ListName = sListName Then Return oList
            Dim oChild As CSymbolList = oList.FindListByName(sListName)
            If oChild IsNot Nothing Then Return oChild
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Copies the list into oDest; with bAnalyzedOnly only the analyzed start lists go along.
    ''' </summary>
    Public Sub CopyTo(ByVal oDest As CSymbolList, ByVal bAnalyzedOnly As Boolean)
        ' Scalar values are assigned over oDest's own. Static symbols, start lists, rules and
        ' child lists are appended to what oDest already holds.
        oDest.ListID = msListID
        oDest.ListName = msListName
        oDest.Description = msDescription
        oDest.FolderID = msFolderID
        oDest.ListType = mnListType
        oDest.IsEditable = mbIsEditable
        oDest.IsViewable = mbIsViewable
        oDest.IsDeletable = mbIsDeletable
        oDest.IsAnalyzed = mbIsAnalyzed
        oDest.IsAlwaysAnalyzed = mbIsAlwaysAnalyzed
        oDest.IsQueryBased = mbIsQueryBased
        oDest.BasedOn = msBasedOn
        oDest.Count = mnCount
        oDest.Periodicity = mnPeriodicity
        oDest.Compression = mnCompression
        oDest.SQLText = msSQLText
        oDest.Script = msScript
        oDest.LastCalculated = mdLastCalculated
        For Each sSymbol As String In mcolStaticSymbols
            ' Keyed by the symbol like the source collection, so a symbol oDest already holds
            ' raises an error.
            oDest.StaticSymbols.Add(sSymbol, sSymbol)
        Next
        For Each oList As CSymbolList In mcolStartLists
            ' Start lists are shared, not copied; with bAnalyzedOnly the unanalyzed ones are left
            ' out.
            If Not bAnalyzedOnly OrElse oList.IsAnalyzed Then oDest.StartLists.AddList(oList)
        Next
        For Each oRule As CCriteriaRule In mcolCriteriaRules
            ' Rules are added as the same objects, so editing a rule of the copy also changes the
            ' source.
            oDest.CriteriaRules.Add(oRule)
        Next
        oDest.ParentListID = msParentListID
        For Each oList As CSymbolList In mcolLists
            If Not bAnalyzedOnly OrElse oList.IsAnalyzed Then
                ' Child lists are copied recursively, and the same bAnalyzedOnly filter applies at
                ' every level.
                Dim oCopy As New CSymbolList(oList.ListName, oList.FolderID)
                oList.CopyTo(oCopy, bAnalyzedOnly)
                oDest.Lists.AddList(oCopy)
            End If
        Next
    End Sub

    ''' <summary>
    ''' True when a criteria rule of the list uses one of the fields (by short name).
    ''' </summary>
    Public Function ContainsAnyField(ByVal colFields As System.Collections.Specialized.StringCollection) As Boolean
        For Each oRule As CCriteriaRule In mcolCriteriaRules
            For Each sField As String In colFields
                ' Matches the rule's short field name, or the bracketed name inside its SQL,
                ' ignoring case. "PE" matches "[PE] < 15" but not "[PEG] < 1", because the
                ' brackets are part of the search.
                If String.Compare(oRule.FieldShortName, sField, True) = 0 OrElse _
                   oRule.SQLText.IndexOf("[" & sField & "]", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Compiles the criteria rules into the list's SQL filter and technical script.
    ''' </summary>
    Public Function Compile(ByRef sErrors As String, ByRef nCurrentRuleIndex As Integer, ByRef bCurrentRuleFailed As Boolean) As Boolean
        ' Start list filters are joined with OR, and that group is ANDed with each working rule.
        ' Scan start list "[L3] <> 0", static start list X,Y and rule "[PE] < 15" give "(([L3] <>
        ' 0) OR ([Symbol] IN ('X','Y'))) AND ([PE] < 15)". A rule whose SQL fails is reported and
        ' left out of the filter.
        Dim oDB As dao.Database = modMain.goSymbolListManager.DAOSystemLists
        Dim asStart As New List(Of String)
        Dim asRules As New List(Of String)
        Dim oRule As CCriteriaRule
        Dim oRS As dao.Recordset
        Dim sRule As String
        Dim sCompileErrors As String = ""
        Dim bTechnical As Boolean

        ' sErrors is appended to, never cleared. Any text the caller passes in therefore makes the
        ' function return False.
        If sErrors Is Nothing Then sErrors = ""
        bCurrentRuleFailed = False
        For Each oStart As CSymbolList In mcolStartLists
            asStart.Add("(" & StartFilter(oStart) & ")")
        Next
        For nIdx As Integer = 0 To mcolCriteriaRules.Count - 1
            oRule = mcolCriteriaRules(nIdx)
            Select Case oRule.CriteriaRuleType
                Case enuCriteriaRuleType.enuBlank
                Case enuCriteriaRuleType.enuTechnicalFormula
                    bTechnical = True
                    ' Each formula is named by the rule's position, and Evaluate looks it up by
                    ' the same index, so both must see the rules in the same order.
                    goTechnicalScans.SaveFormulaToVBAPath(ListFileName, ListFileName & "_" & nIdx, oRule.RuleText)
                Case Else
                    ' A range rule carries its SQL; a fundamental formula is itself the condition.
                    sRule = oRule.SQLText
                    If sRule.Length = 0 Then sRule = oRule.RuleText
                    Try
                        ' Counting over active symbols both fills the rule's SymbolCount and
                        ' checks the SQL; Jet raises on bad syntax or unknown fields, which the
                        ' Catch reports.
                        oRS = oDB.OpenRecordset("SELECT Count(*) AS [NumSymbols] FROM [Symbols] WHERE (" & sRule & ") AND ([Status] = 'A')", dao.RecordsetTypeEnum.dbOpenForwardOnly)
                        oRule.SymbolCount = CInt(oRS.Fields("NumSymbols").Value)
                        oRS.Close()
                        asRules.Add("(" & sRule & ")")
                    Catch ex As Exception
                        sErrors &= String.Format("Rule {0} ({1}): {2}", nIdx + 1, oRule.RuleDisplayText, ex.Message) & vbCrLf
                        ' nCurrentRuleIndex picks out the rule being edited, so the caller can
                        ' mark it; -1 flags none.
                        If nIdx = nCurrentRuleIndex Then bCurrentRuleFailed = True
                    End Try
            End Select
        Next nIdx
        If bTechnical Then
            goTechnicalScans.Compile(ListFileName, sCompileErrors)
            If Not String.IsNullOrEmpty(sCompileErrors) Then
                sErrors &= sCompileErrors & vbCrLf
                ' The script compile reports errors for the whole list, not per rule, so the
                ' current rule is marked failed only when it is a technical one.
                If nCurrentRuleIndex >= 0 AndAlso nCurrentRuleIndex < mcolCriteriaRules.Count AndAlso mcolCriteriaRules(nCurrentRuleIndex).IsTechnicalRule Then bCurrentRuleFailed = True
            End If
        End If

        ' With no start lists, the filter is just the rules; with neither start lists nor rules it
        ' is empty, and Evaluate then keeps every active symbol.
        If asStart.Count > 0 Then asRules.Insert(0, "(" & String.Join(" OR ", asStart.ToArray()) & ")")
        msCriteriaSQL = String.Join(" AND ", asRules.ToArray())
        mbHasTechnicalRules = bTechnical
        ' Marked compiled even when rules failed; the failed rules simply take no part in the
        ' filter.
        mbCompiled = True
        Return sErrors.Length = 0
    End Function

    ''' <summary>
    ''' The filter of a start list on the Symbols table: a scan's column, or the members of a
    ''' static list or a custom group.
    ''' </summary>
    Private Shared Function StartFilter(ByVal oStart As CSymbolList) As String
        Dim asSymbols As New List(Of String)
        ' A scan start list uses its own column filter, whether or not that scan has been
        ' analyzed.
        If oStart.IsOmniScan Then Return oStart.SQLText
        Dim atSymbols() As TypeSymbol = Nothing
        Dim nNumSymbols As Integer
        oStart.GetSymbols(atSymbols, nNumSymbols)
        For i As Integer = 0 To nNumSymbols - 1
            ' Each symbol is quoted with inner quotes doubled, so a symbol such as "O'X" stays one
            ' literal.
            asSymbols.Add("'" & atSymbols(i).sSymbol.Replace("'", "''") & "'")
        Next
        ' "0 = 1" selects nothing. It keeps an empty static list or a missing group valid inside
        ' the OR group: alone it empties the result, and beside other start lists it adds nothing.
        If asSymbols.Count = 0 Then Return "0 = 1"
        Return "[Symbol] IN (" & String.Join(",", asSymbols.ToArray()) & ")"
    End Function

    ''' <summary>
    ''' Runs the compiled scan over the start lists and stores the result.
    ''' </summary>
    Public Sub Evaluate()
        Dim oDB As dao.Database
        Dim oRS As dao.Recordset
        Dim sErrors As String = ""

        ' Static lists and groups hold their members; only scans are computed.
        If Not IsOmniScan Then Exit Sub
        ' Errors from this compile are dropped, and -1 marks no rule as current.
        If Not mbCompiled Then Compile(sErrors, -1, False)

        oDB = modMain.goSymbolListManager.DAOSystemLists
        ' Every row is cleared first, so symbols that no longer match, or are no longer active,
        ' leave the list.
        oDB.Execute("UPDATE [Symbols] SET [" & ListShortName & "] = 0")
        ' An empty criteria filter keeps every active symbol.
        oDB.Execute("UPDATE [Symbols] SET [" & ListShortName & "] = 1 WHERE ([Status] = 'A')" & CStr(IIf(msCriteriaSQL.Length > 0, " AND " & msCriteriaSQL, "")))
        If mbHasTechnicalRules Then
            ' A symbol the other rules kept must also pass each compiled technical formula on its last bar.
            Dim aoFormulas As New List(Of OTVBA2008.CVBATechnicalFormula)
            For nIdx As Integer = 0 To mcolCriteriaRules.Count - 1
                If mcolCriteriaRules(nIdx).CriteriaRuleType = enuCriteriaRuleType.enuTechnicalFormula Then
                    ' When the IDE object is missing, Nothing is stored, and the pass below then
                    ' clears every symbol, so the scan ends with no members.
                    aoFormulas.Add(If(OTVBA2008.modGlobals.goIDE Is Nothing, Nothing, OTVBA2008.modGlobals.goIDE.GetTechnicalFormula(ListFileName, ListFileName & "_" & nIdx)))
                End If
            Next nIdx
            Dim atSymbols() As TypeSymbol = Nothing
            Dim nNumSymbols As Integer
            ' Reads back only the symbols the SQL pass kept, as stocks.
            modMain.goSymbolListManager.GetSymbolsDAO(oDB, enuSymbolType.enuStock, "[" & ListShortName & "] <> 0", atSymbols, nNumSymbols)
            ' One parameterised update, built once and reused for each symbol, so DAO handles the
            ' quoting of the symbol value.
            Dim oQD As dao.QueryDef = oDB.CreateQueryDef("", "PARAMETERS [parSymbol] Text; UPDATE [Symbols] SET [" & ListShortName & "] = 0 WHERE [Symbol] = [parSymbol]")
            For nSymbol As Integer = 0 To nNumSymbols - 1
                For Each oFormula As OTVBA2008.CVBATechnicalFormula In aoFormulas
                    ' Formulas act as AND: the first one that fails clears the symbol, and the
                    ' rest are skipped.
                    If oFormula Is Nothing OrElse Not goTechnicalScans.Evaluate(atSymbols(nSymbol), oFormula) Then
                        oQD.Parameters("parSymbol").Value = atSymbols(nSymbol).sSymbol
                        oQD.Execute()
                        Exit For
                    End If
                Next oFormula
            Next nSymbol
        End If
        ' The count is taken from the column after both passes and reported through the manager,
        ' not stored in mnCount here.
        oRS = oDB.OpenRecordset("SELECT Count(*) AS [NumSymbols] FROM [Symbols] WHERE [" & ListShortName & "] <> 0", dao.RecordsetTypeEnum.dbOpenForwardOnly)
        modMain.goSymbolListManager.UpdateListCount(msListID, CInt(oRS.Fields("NumSymbols").Value))
        oRS.Close()
    End Sub

    ''' <summary>
    ''' The list's symbols: a static list's own symbols, a group's members, or the active symbols
    ''' the list's filter selects.
    ''' </summary>
    Public Function GetSymbols(ByRef atSymbols() As TypeSymbol, ByRef nNumSymbols As Integer) As Boolean
        Dim oSymbols As New List(Of TypeSymbol)
        Dim tInfo As TypeHistoryInfo
        Dim oDB As CClientDatabase

        nNumSymbols = 0
        ' Callers get an empty array, not Nothing, even when the function returns False.
        atSymbols = New TypeSymbol(-1) {}
        If IsStatic Then
            oDB = goDBCD.GetSymbolsDatabase("US", enuSymbolType.enuStock)
            For Each sSymbol As String In mcolStaticSymbols
                ' Symbols are looked up in the US stock database; one not found there is still
                ' returned, as a US stock with an empty exchange.
                If oDB IsNot Nothing AndAlso oDB.GetSymbolInfo(sSymbol, tInfo) Then
                    oSymbols.Add(tInfo.tSymbol)
                Else
                    oSymbols.Add(New TypeSymbol(sSymbol, "US", "", enuSymbolType.enuStock))
                End If
            Next
        ElseIf IsCustomGroup Then
            ' False when no groups manager exists or the group is unknown; the output stays empty.
            If modMain.goGroupsManager Is Nothing OrElse Not modMain.goGroupsManager.GroupExists(msListID) Then Return False
            For Each oMember As CNSSymbol In modMain.goGroupsManager.Groups(msListID).Symbols
                oSymbols.Add(New TypeSymbol(oMember.Symbol, oMember.Country, oMember.Exchange, oMember.SymbolType))
            Next
        ElseIf msListID = CSymbolListManager.ALL_ANALYZED_LIST_ID Then
            ' All Analyzed: the symbols the analysis keeps in the profile's FocusList table (which COrders reads for
            ' list "1"), and those of the analyzed scans (its SQLText).
            Dim oProfile As dao.Database = OTUtility2008.modMain.goGlobals.gdbProfile
            If oProfile IsNot Nothing AndAlso DAOTableExists(oProfile, "FocusList") Then
                Dim oRS As dao.Recordset = oProfile.OpenRecordset("SELECT [Symbol], [Country], [ExchangeName], [Type] FROM [FocusList] ORDER BY [Symbol]", dao.RecordsetTypeEnum.dbOpenSnapshot)
                Do While Not oRS.EOF
                    ' Null fields fall back to "US", an empty exchange and type 0.
                    oSymbols.Add(New TypeSymbol(CStr(oRS.Fields("Symbol").Value), CStr(ScreenForNull(oRS.Fields("Country").Value, "US")), CStr(ScreenForNull(oRS.Fields("ExchangeName").Value, "")), CType(CInt(ScreenForNull(oRS.Fields("Type").Value, 0)), enuSymbolType)))
                    oRS.MoveNext()
                Loop
                oRS.Close()
            End If
            ' With an empty SQLText, atSymbols stays empty and nNumSymbols 0, so the merge below
            ' adds nothing.
            If msSQLText.Length > 0 Then modMain.goSymbolListManager.GetSymbolsDAO(modMain.goSymbolListManager.DAOSystemLists, enuSymbolType.enuStock, msSQLText, atSymbols, nNumSymbols)
            For Each tScanned As TypeSymbol In atSymbols.Take(nNumSymbols)
                ' Duplicates are matched by symbol only, ignoring case, and the FocusList entry is
                ' kept.
                If Not oSymbols.Exists(Function(t As TypeSymbol) String.Compare(t.sSymbol, tScanned.sSymbol, True) = 0) Then oSymbols.Add(tScanned)
            Next tScanned
        ElseIf msSQLText.Length > 0 Then
            ' Returns the DAO result directly; when no branch applies (an empty SQLText), the
            ' result is empty but still True.
            modMain.goSymbolListManager.GetSymbolsDAO(modMain.goSymbolListManager.DAOSystemLists, enuSymbolType.enuStock, msSQLText, atSymbols, nNumSymbols)
            Return True
        End If
        atSymbols = oSymbols.ToArray()
        nNumSymbols = oSymbols.Count
        Return True
    End Function

    ''' <summary>GetSymbols in AlbeTix's tSymbol form, which the data-packet manager (OTProcess2008 CDPMgr) reads.</summary>
    Public Function GetSymbolsUsedInVb60(ByRef atSymbols() As tSymbol, ByRef nNumSymbols As Integer) As Boolean
        Dim atList() As TypeSymbol = Nothing
        GetSymbolsUsedInVb60 = GetSymbols(atList, nNumSymbols)
        ' With zero symbols this ReDim gives an empty array (upper bound -1), also when GetSymbols
        ' returned False.
        ReDim atSymbols(nNumSymbols - 1)
        For nIndex As Integer = 0 To nNumSymbols - 1
            atSymbols(nIndex).sSymbol = atList(nIndex).sSymbol
            atSymbols(nIndex).sName = atList(nIndex).sName
            atSymbols(nIndex).sCountry = atList(nIndex).sCountry
            atSymbols(nIndex).sExchange = atList(nIndex).sExchange
            atSymbols(nIndex).nSymbolType = atList(nIndex).nType
        Next
    End Function

#End Region

End Class

''' <summary>
''' The lists of a folder (or the start lists of a list), in order.
''' </summary>
<ComClass(COS_SymbolListCollClassId, COS_SymbolListCollInterfaceId, COS_SymbolListCollEventID)> Public Class CSymbolListCollection
    Inherits System.Collections.CollectionBase

    Public Function AddList(ByVal oList As CSymbolList) As CSymbolList
        ' No duplicate check here; AddStartList is the caller that skips lists already present.
        List.Add(oList)
        Return oList
    End Function

    Public Sub Remove(ByVal oList As CSymbolList)
        ' Removing a list that is not present is ignored.
        If List.Contains(oList) Then List.Remove(oList)
    End Sub

    Public Function Contains(ByVal oList As CSymbolList) As Boolean
        Return List.Contains(oList)
    End Function

    Default Public ReadOnly Property Item(ByVal nIndex As Integer) As CSymbolList
        Get
            ' An index outside 0 to Count - 1 raises ArgumentOutOfRangeException through
            ' CollectionBase.
            Return CType(List.Item(nIndex), CSymbolList)
        End Get
    End Property

    Public Function ToArray() As CSymbolList()
        ' A snapshot: later adds or removals do not change the returned array; an empty collection
        ' gives a zero-length array.
        Dim aoLists(List.Count - 1) As CSymbolList
        List.CopyTo(aoLists, 0)
        Return aoLists
    End Function

End Class

''' <summary>
''' A folder of symbol lists. Its kind follows from its ID: the My Symbols folder, the custom
''' groups folder, the system (OmniScan) folders with negative IDs, and user folders.
''' </summary>
<ComClass(COS_SymbolListFolderClassId, COS_SymbolListFolderInterfaceId, COS_SymbolListFolderEventID)> Public Class CSymbolListFolder

    ''' <summary>
    ''' Compared with the manager's folder ID constants to decide the folder's kind.
    ''' </summary>
    Private msFolderID As String = ""
    Private msFolderName As String = ""
    Private mbIsEditable As Boolean = True
    Private mbIsViewable As Boolean = True
    Private mbIsDeletable As Boolean = True
    Private mbIsAlwaysAnalyzed As Boolean
    Private mcolLists As New CSymbolListCollection

    Public Sub New()
    End Sub

    Public Sub New(ByVal sFolderName As String)
        msFolderName = sFolderName
    End Sub

    Public Property FolderID() As String
        Get
            Return msFolderID
        End Get
        Set(ByVal Value As String)
            msFolderID = Value
        End Set
    End Property

    Public Property FolderName() As String
        Get
            Return msFolderName
        End Get
        Set(ByVal Value As String)
            msFolderName = Value
        End Set
    End Property

    Public Property IsEditable() As Boolean
        Get
            Return mbIsEditable
        End Get
        Set(ByVal Value As Boolean)
            mbIsEditable = Value
        End Set
    End Property

    Public Property IsViewable() As Boolean
        Get
            Return mbIsViewable
        End Get
        Set(ByVal Value As Boolean)
            mbIsViewable = Value
        End Set
    End Property

    Public Property IsDeletable() As Boolean
        Get
            Return mbIsDeletable
        End Get
        Set(ByVal Value As Boolean)
            mbIsDeletable = Value
        End Set
    End Property

    Public Property IsAlwaysAnalyzed() As Boolean
        Get
            Return mbIsAlwaysAnalyzed
        End Get
        Set(ByVal Value As Boolean)
            mbIsAlwaysAnalyzed = Value
        End Set
    End Property

    Public ReadOnly Property Lists() As CSymbolListCollection
        Get
            Return mcolLists
        End Get
    End Property

    ''' <summary>
    ''' A folder counts as analyzed when any of its lists is.
    ''' </summary>
    Public ReadOnly Property IsAnalyzed() As Boolean
        Get
            ' Only the folder's direct lists are checked, not their child lists; with none
            ' analyzed, the folder's own always-analyzed flag decides.
            For Each oList As CSymbolList In mcolLists
                If oList.IsAnalyzed Then Return True
            Next
            Return mbIsAlwaysAnalyzed
        End Get
    End Property

    Public ReadOnly Property IsStaticFolder() As Boolean
        Get
            Return msFolderID = CSymbolListManager.MYSYMBOLS_FOLDER_ID
        End Get
    End Property

    Public ReadOnly Property IsCustomGroupFolder() As Boolean
        Get
            Return msFolderID = CSymbolListManager.MYGROUPS_FOLDER_ID
        End Get
    End Property

    Public ReadOnly Property IsOmniScanFolder() As Boolean
        Get
            ' Every folder other than the two special ones counts, user folders included.
            Return Not IsStaticFolder AndAlso Not IsCustomGroupFolder
        End Get
    End Property

    ''' <summary>
    ''' User folders have positive numeric IDs; system folders negative ones.
    ''' </summary>
    Public ReadOnly Property IsUserFolder() As Boolean
        Get
            Dim nID As Integer
            ' "12" is a user folder; "-3", "0" and non-numeric IDs are not.
            Return IsOmniScanFolder AndAlso Integer.TryParse(msFolderID, nID) AndAlso nID > 0
        End Get
    End Property

    ''' <summary>
    ''' 0 for the same folder (by ID), else the order of the folder names.
    ''' </summary>
    Public Function CompareTo(ByVal oFolder As CSymbolListFolder) As Integer
        ' Nothing sorts before this folder.
        If oFolder Is Nothing Then Return 1
        ' The same ID gives 0 whatever the names. Two different folders with the same name,
        ' ignoring case, also give 0.
        If msFolderID = oFolder.FolderID Then Return 0
        Return String.Compare(msFolderName, oFolder.FolderName, True)
    End Function

    ''' <summary>
    ''' Copies the folder and its lists (only analyzed ones with bAnalyzedOnly) into oDest.
    ''' </summary>
    Public Sub CopyTo(ByVal oDest As CSymbolListFolder, ByVal bAnalyzedOnly As Boolean)
        ' oDest's own lists are kept, and the copies are appended after them.
        oDest.FolderID = msFolderID
        oDest.FolderName = msFolderName
        oDest.IsEditable = mbIsEditable
        oDest.IsViewable = mbIsViewable
        oDest.IsDeletable = mbIsDeletable
        oDest.IsAlwaysAnalyzed = mbIsAlwaysAnalyzed
        For Each oList As CSymbolList In mcolLists
            If Not bAnalyzedOnly OrElse oList.IsAnalyzed Then
                Dim oCopy As New CSymbolList(oList.ListName, oList.FolderID)
                oList.CopyTo(oCopy, bAnalyzedOnly)
                oDest.Lists.AddList(oCopy)
            End If
        Next
    End Sub

End Class

''' <summary>
''' Unlike CSymbolListCollection, it has no Contains, so callers cannot test membership before
''' adding.
''' </summary>
<ComClass(COS_SymbolListFolderCollClassId, COS_SymbolListFolderCollInterfaceId, COS_SymbolListFolderCollEventID)> Public Class CSymbolListFolderCollection
    Inherits System.Collections.CollectionBase

    Public Function AddFolder(ByVal oFolder As CSymbolListFolder) As CSymbolListFolder
        ' No duplicate check: adding the same folder twice lists it twice.
        List.Add(oFolder)
        Return oFolder
    End Function

    Public Sub Remove(ByVal oFolder As CSymbolListFolder)
        If List.Contains(oFolder) Then List.Remove(oFolder)
    End Sub

    Default Public ReadOnly Property Item(ByVal nIndex As Integer) As CSymbolListFolder
        Get
            Return CType(List.Item(nIndex), CSymbolListFolder)
        End Get
    End Property

End Class
