Imports AlbeTix
Imports OTUtility2008

''' <summary>
''' One criteria rule of a scan: a fundamental or technical formula, or a range on a fundamental
''' field (its SQL and its display text built as CSymbolListManager.UpdateRule_Range builds them).
''' A named rule comes from the criteria library.
''' </summary>
<ComClass(COS_CriteriaRuleClassId, COS_CriteriaRuleInterfaceId, COS_CriteriaRuleEventID)> Public Class CCriteriaRule

    Private msName As String = ""
    Private msRuleText As String = ""
    Private msDescription As String = ""
    Private msSQLText As String = ""
    ''' <summary>
    ''' Decides which branch of BuildRange runs and what IsBlankRule and IsTechnicalRule report.
    ''' Only the range constructors and the typed named constructor set it; the other two
    ''' constructors leave it enuBlank.
    ''' </summary>
    Private mnCriteriaRuleType As enuCriteriaRuleType = enuCriteriaRuleType.enuBlank
    ''' <summary>
    ''' Carried across by CopyTo, but AddSavedRule does not write it to the library table, so a rule
    ''' loaded from the library starts with enuBlank here.
    ''' </summary>
    Private mnCriteriaRuleTypeTemp As enuCriteriaRuleType = enuCriteriaRuleType.enuBlank
    Private msFieldShortName As String = ""
    Private msFieldDisplayName As String = ""
    ''' <summary>
    ''' For a one-sided range only one of the two bounds is set; the other keeps the Decimal default
    ''' of 0 and is not used by BuildRange for that type.
    ''' </summary>
    Private mdecLowerValue As Decimal
    Private mdecUpperValue As Decimal
    ''' <summary>
    ''' Only adds a "%" suffix to the display text in BuildRange; it never enters the SQL. No
    ''' constructor takes it, so the text BuildRange makes at construction has no suffix.
    ''' </summary>
    Private mbIsUsingPercentage As Boolean
    Private msSymbol As String = ""
    ''' <summary>
    ''' -1 marks a rule that has not been evaluated. SymbolCountText turns any negative value into
    ''' an empty string rather than showing the number.
    ''' </summary>
    Private mnSymbolCount As Integer = -1

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Leaves the type as enuBlank and SQLText empty, so the rule reports IsBlankRule until a type
    ''' is assigned.
    ''' </summary>
    Public Sub New(ByVal sRuleText As String)
        msRuleText = sRuleText
    End Sub

    ''' <summary>
    ''' A named formula rule (the name shows in place of the text).
    ''' </summary>
    Public Sub New(ByVal sName As String, ByVal sRuleText As String, ByVal nRuleType As enuCriteriaRuleType)
        msName = sName
        msRuleText = sRuleText
        mnCriteriaRuleType = nRuleType
    End Sub

    ''' <summary>
    ''' A one-sided range: the upper bound with bUpper, else the lower bound.
    ''' </summary>
    Public Sub New(ByVal sFieldShortName As String, ByVal sFieldDisplayName As String, ByVal decValue As Decimal, ByVal bUpper As Boolean)
        msFieldShortName = sFieldShortName
        msFieldDisplayName = sFieldDisplayName
        ' bUpper picks which bound receives decValue and which one-sided type is set, so
        ' BuildRange produces a single comparison.
        If bUpper Then
            mnCriteriaRuleType = enuCriteriaRuleType.enuFundamentalRangeUpperOnly
            mdecUpperValue = decValue
        Else
            mnCriteriaRuleType = enuCriteriaRuleType.enuFundamentalRangeLowerOnly
            mdecLowerValue = decValue
        End If
        BuildRange()
    End Sub

    ''' <summary>
    ''' Upper comes before lower here, unlike the order in the built text. Calls with a Boolean
    ''' fourth argument resolve to the one-sided overload, and calls with a Decimal resolve to this
    ''' one. There is no check that lower is not above upper; with lower 10 and upper 5 the SQL
    ''' matches no row.
    ''' </summary>
    Public Sub New(ByVal sFieldShortName As String, ByVal sFieldDisplayName As String, ByVal decUpperValue As Decimal, ByVal decLowerValue As Decimal)
        msFieldShortName = sFieldShortName
        msFieldDisplayName = sFieldDisplayName
        mnCriteriaRuleType = enuCriteriaRuleType.enuFundamentalRangeBoth
        mdecUpperValue = decUpperValue
        mdecLowerValue = decLowerValue
        BuildRange()
    End Sub

    ''' <summary>
    ''' Regenerates SQLText and RuleText from the field names, bounds and type. Any other type falls
    ''' through the Select unchanged. Only the constructors call it, so later changes to the bounds
    ''' or fields through the properties leave both strings stale. Example: short name PE, display
    ''' name "P/E", lower 5, upper 20 gives "[PE] &gt;= 5 AND [PE] &lt;= 20 AND [PE] IS NOT NULL"
    ''' and "P/E 5 To 20".
    ''' </summary>
    Private Sub BuildRange()
        ' IIf returns Object and evaluates both branches, so CStr is needed to get the string
        ' suffix.
        Dim sPct As String = CStr(IIf(mbIsUsingPercentage, "%", ""))
        Select Case mnCriteriaRuleType
            Case enuCriteriaRuleType.enuFundamentalRangeBoth
                ' Invariant culture keeps "." as the decimal separator in the SQL whatever the
                ' user's locale. The IS NOT NULL term makes rows lacking the field fail the rule
                ' explicitly.
                msSQLText = String.Format("[{0}] >= {1} AND [{0}] <= {2} AND [{0}] IS NOT NULL", msFieldShortName, mdecLowerValue.ToString(System.Globalization.CultureInfo.InvariantCulture), mdecUpperValue.ToString(System.Globalization.CultureInfo.InvariantCulture))
                ' Uses the current culture's number format because the text is for display only.
                ' {3} repeats the suffix after both bounds, e.g. "Yield 2% To 5%".
                msRuleText = String.Format("{0} {1}{3} To {2}{3}", msFieldDisplayName, mdecLowerValue.ToString, mdecUpperValue.ToString, sPct)
            Case enuCriteriaRuleType.enuFundamentalRangeLowerOnly
                msSQLText = String.Format("[{0}] >= {1} AND [{0}] IS NOT NULL", msFieldShortName, mdecLowerValue.ToString(System.Globalization.CultureInfo.InvariantCulture))
                msRuleText = String.Format("{0} >= {1}{2}", msFieldDisplayName, mdecLowerValue.ToString, sPct)
            Case enuCriteriaRuleType.enuFundamentalRangeUpperOnly
                msSQLText = String.Format("[{0}] <= {1} AND [{0}] IS NOT NULL", msFieldShortName, mdecUpperValue.ToString(System.Globalization.CultureInfo.InvariantCulture))
                msRuleText = String.Format("{0} <= {1}{2}", msFieldDisplayName, mdecUpperValue.ToString, sPct)
        End Select
    End Sub

    Public Property Name() As String
        Get
            Return msName
        End Get
        Set(ByVal Value As String)
            msName = Value
        End Set
    End Property

    Public Property RuleText() As String
        Get
            Return msRuleText
        End Get
        Set(ByVal Value As String)
            msRuleText = Value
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

    ''' <summary>
    ''' Setting this stores the SQL as given; nothing checks that it agrees with the range fields.
    ''' LoadCriteriaLibrary relies on this to restore the saved SQL without calling BuildRange.
    ''' </summary>
    Public Property SQLText() As String
        Get
            Return msSQLText
        End Get
        Set(ByVal Value As String)
            msSQLText = Value
        End Set
    End Property

    Public Property CriteriaRuleType() As enuCriteriaRuleType
        Get
            Return mnCriteriaRuleType
        End Get
        Set(ByVal Value As enuCriteriaRuleType)
            mnCriteriaRuleType = Value
        End Set
    End Property

    ''' <summary>
    ''' The type chosen in the editor before it is applied.
    ''' </summary>
    Public Property CriteriaRuleTypeTemp() As enuCriteriaRuleType
        Get
            Return mnCriteriaRuleTypeTemp
        End Get
        Set(ByVal Value As enuCriteriaRuleType)
            mnCriteriaRuleTypeTemp = Value
        End Set
    End Property

    Public Property FieldShortName() As String
        Get
            Return msFieldShortName
        End Get
        Set(ByVal Value As String)
            msFieldShortName = Value
        End Set
    End Property

    Public Property FieldDisplayName() As String
        Get
            Return msFieldDisplayName
        End Get
        Set(ByVal Value As String)
            msFieldDisplayName = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting this does not re-run BuildRange, so SQLText and RuleText keep the values built at
    ''' construction.
    ''' </summary>
    Public Property LowerValue() As Decimal
        Get
            Return mdecLowerValue
        End Get
        Set(ByVal Value As Decimal)
            mdecLowerValue = Value
        End Set
    End Property

    Public Property UpperValue() As Decimal
        Get
            Return mdecUpperValue
        End Get
        Set(ByVal Value As Decimal)
            mdecUpperValue = Value
        End Set
    End Property

    Public Property IsUsingPercentage() As Boolean
        Get
            Return mbIsUsingPercentage
        End Get
        Set(ByVal Value As Boolean)
            mbIsUsingPercentage = Value
        End Set
    End Property

    ''' <summary>
    ''' The symbol the rule was tried on in the editor.
    ''' </summary>
    Public Property Symbol() As String
        Get
            Return msSymbol
        End Get
        Set(ByVal Value As String)
            msSymbol = Value
        End Set
    End Property

    ''' <summary>
    ''' Symbols passing the rule at the last evaluation; -1 when not evaluated.
    ''' </summary>
    Public Property SymbolCount() As Integer
        Get
            Return mnSymbolCount
        End Get
        Set(ByVal Value As Integer)
            mnSymbolCount = Value
        End Set
    End Property

    ''' <summary>
    ''' Formats with grouping, e.g. 1234567 shows as "1,234,567" using the current culture's group
    ''' separator. 0 shows as "0", while -1 shows nothing.
    ''' </summary>
    Public ReadOnly Property SymbolCountText() As String
        Get
            If mnSymbolCount < 0 Then Return ""
            Return Format(mnSymbolCount, "#,##0")
        End Get
    End Property

    Public ReadOnly Property SymbolDisplay() As String
        Get
            ' Reads Length directly, so Symbol must not have been set to Nothing.
            If msSymbol.Length = 0 Then Return ""
            Return msSymbol
        End Get
    End Property

    Public ReadOnly Property IsNamed() As Boolean
        Get
            ' A rule counts as named only when the name is non-empty; it must not be Nothing, as
            ' Length is read directly. Rules loaded by LoadCriteriaLibrary always have a string
            ' here, since RowText never returns Nothing.
            Return msName.Length > 0
        End Get
    End Property

    Public ReadOnly Property FormulaName() As String
        Get
            ' Same value as Name, exposed read-only.
            Return msName
        End Get
    End Property

    Public ReadOnly Property RuleDisplayText() As String
        Get
            ' Named rules display their name, unnamed ones their text, so two library rules with
            ' the same formula can show different captions.
            If IsNamed Then Return msName
            Return msRuleText
        End Get
    End Property

    Public ReadOnly Property IsBlankRule() As Boolean
        Get
            Return mnCriteriaRuleType = enuCriteriaRuleType.enuBlank
        End Get
    End Property

    Public ReadOnly Property IsTechnicalRule() As Boolean
        Get
            Return mnCriteriaRuleType = enuCriteriaRuleType.enuTechnicalFormula
        End Get
    End Property

    ''' <summary>
    ''' Copies the rule into oDest; bKeepCount keeps oDest's symbol count.
    ''' </summary>
    Public Sub CopyTo(ByVal oDest As CCriteriaRule, ByVal bKeepCount As Boolean)
        ' Copies every field one by one. All of them are strings or values, so the copy shares
        ' nothing that can be changed later. oDest must already exist.
        oDest.Name = msName
        oDest.RuleText = msRuleText
        oDest.Description = msDescription
        oDest.SQLText = msSQLText
        oDest.CriteriaRuleType = mnCriteriaRuleType
        oDest.CriteriaRuleTypeTemp = mnCriteriaRuleTypeTemp
        oDest.FieldShortName = msFieldShortName
        oDest.FieldDisplayName = msFieldDisplayName
        oDest.LowerValue = mdecLowerValue
        oDest.UpperValue = mdecUpperValue
        oDest.IsUsingPercentage = mbIsUsingPercentage
        oDest.Symbol = msSymbol
        ' With bKeepCount False the source's count, possibly -1, overwrites the destination's
        ' count.
        If Not bKeepCount Then oDest.SymbolCount = mnSymbolCount
    End Sub

End Class

''' <summary>
''' The library of saved (named) criteria rules of the CriteriaLibrary table, one per program.
''' </summary>
Public Class CCriteriaRuleLibrary
    Inherits System.Collections.CollectionBase

    ''' <summary>
    ''' Raised by the Insert button of ShowCriteriaLibrary with the rule looked up by the selected
    ''' name; listeners receive the library's own object, not a copy.
    ''' </summary>
    Public Event InsertRule(ByVal oCriteriaRule As CCriteriaRule)
    ''' <summary>
    ''' Raised after each AddSavedRule and each DeleteRule that finds its rule, so open lists can
    ''' reload.
    ''' </summary>
    Public Event RefreshCurrentList()

    Private Shared moInstance As CCriteriaRuleLibrary

    ''' <summary>
    ''' Creates the single library lazily on first call. The Shared loader and every caller then
    ''' work on this same instance.
    ''' </summary>
    Public Shared Function GetInstance() As CCriteriaRuleLibrary
        If moInstance Is Nothing Then moInstance = New CCriteriaRuleLibrary
        Return moInstance
    End Function

    Private Const LIBRARY_TABLE As String = "CriteriaLibrary"
    ''' <summary>
    ''' Set only by LoadCriteriaLibrary. AddSavedRule and DeleteRule touch the table only when it is
    ''' set, but they execute on the system lists connection rather than on this object.
    ''' </summary>
    Private Shared moConnection As CADOConnection

    ''' <summary>
    ''' Fills the library from the CriteriaLibrary table (one row per named rule; the columns of
    ''' a rule as AddSavedRule writes them, those the table lacks read as empty).
    ''' </summary>
    Public Shared Sub LoadCriteriaLibrary(ByVal oConnection As CADOConnection)
        Dim oLibrary As CCriteriaRuleLibrary = GetInstance()
        Dim oTable As DataTable
        Dim oRule As CCriteriaRule

        moConnection = oConnection
        ' Clearing first makes a reload replace the library rather than append duplicates.
        oLibrary.Clear()
        oTable = oConnection.GetDataTable("SELECT * FROM [" & LIBRARY_TABLE & "]", LIBRARY_TABLE)
        For Each oRow As DataRow In oTable.Rows
            oRule = New CCriteriaRule
            oRule.Name = RowText(oRow, "Name")
            oRule.RuleText = RowText(oRow, "RuleText")
            oRule.Description = RowText(oRow, "Description")
            oRule.SQLText = RowText(oRow, "SQLText")
            ' Val reads the leading number of the text, so an empty or missing column gives 0,
            ' which is then cast to the enum unchecked.
            oRule.CriteriaRuleType = CType(CInt(Val(RowText(oRow, "RuleType"))), enuCriteriaRuleType)
            oRule.FieldShortName = RowText(oRow, "FieldShortName")
            oRule.FieldDisplayName = RowText(oRow, "FieldDisplayName")
            ' RowText gives invariant text and Val always reads "." as the decimal point, so a
            ' stored 12.5 comes back as 12.5 in any locale.
            oRule.LowerValue = CDec(Val(RowText(oRow, "LowerValue")))
            oRule.UpperValue = CDec(Val(RowText(oRow, "UpperValue")))
            oRule.IsUsingPercentage = (Val(RowText(oRow, "IsUsingPercentage")) <> 0)
            ' Loaded rules keep the default symbol "", count -1 and temporary type enuBlank, since
            ' those are not stored in the table.
            oLibrary.List.Add(oRule)
        Next oRow
    End Sub

    Private Shared Function RowText(ByVal oRow As DataRow, ByVal sColumn As String) As String
        ' A column the table lacks and a DBNull value both read as an empty string, so older
        ' tables with fewer columns still load.
        If Not oRow.Table.Columns.Contains(sColumn) OrElse IsDBNull(oRow(sColumn)) Then Return ""
        Return Convert.ToString(oRow(sColumn), Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Function GetRuleByName(ByVal sName As String) As CCriteriaRule
        For Each oRule As CCriteriaRule In List
            ' The match ignores case and the first match wins, so with duplicate names the earlier
            ' rule is always returned. Nothing is returned when no rule matches.
            If String.Compare(oRule.Name, sName, True) = 0 Then Return oRule
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Stores a copy of the rule under sName (a technical rule's formula also as a named formula)
    ''' and tells the lists to refresh.
    ''' </summary>
    Public Sub AddSavedRule(ByVal sName As String, ByVal oCriteriaRule As CCriteriaRule, ByVal sFormulaText As String)
        ' A fresh object is stored so later edits to the caller's rule do not change the library
        ' entry.
        Dim oRule As New CCriteriaRule

        ' False copies the source's symbol count as well.
        oCriteriaRule.CopyTo(oRule, False)
        oRule.Name = sName
        ' Only technical rules with formula text are also registered as named formulas. Range and
        ' fundamental rules go only to the table and the list.
        If oRule.IsTechnicalRule AndAlso Not String.IsNullOrEmpty(sFormulaText) Then
            OTVBA2008.CNamedFormulaMgr.GetInstance.AddNamedFormula(sName, sFormulaText, oRule.Description, "OmniScan")
        End If
        If moConnection IsNot Nothing Then
            ' OleDb binds "?" markers by position, not by name, so the AddWithValue calls must
            ' stay in the same order as the column list. There is no duplicate-name check; a
            ' second save under an existing name adds another row.
            Using oCommand As New JetOleDb.OleDbCommand("INSERT INTO [" & LIBRARY_TABLE & "] ([Name],[RuleText],[Description],[SQLText],[RuleType],[FieldShortName],[FieldDisplayName],[LowerValue],[UpperValue],[IsUsingPercentage]) VALUES (?,?,?,?,?,?,?,?,?,?)", modMain.goSymbolListManager.DBSystemLists.Connection)
                oCommand.Parameters.AddWithValue("Name", oRule.Name)
                oCommand.Parameters.AddWithValue("RuleText", oRule.RuleText)
                oCommand.Parameters.AddWithValue("Description", oRule.Description)
                oCommand.Parameters.AddWithValue("SQLText", oRule.SQLText)
                oCommand.Parameters.AddWithValue("RuleType", CInt(oRule.CriteriaRuleType))
                oCommand.Parameters.AddWithValue("FieldShortName", oRule.FieldShortName)
                oCommand.Parameters.AddWithValue("FieldDisplayName", oRule.FieldDisplayName)
                ' Decimals are written as Double and read back through Val on load.
                oCommand.Parameters.AddWithValue("LowerValue", CDbl(oRule.LowerValue))
                oCommand.Parameters.AddWithValue("UpperValue", CDbl(oRule.UpperValue))
                oCommand.Parameters.AddWithValue("IsUsingPercentage", oRule.IsUsingPercentage)
                ' If this throws, the rule is neither added to the list nor announced, since both
                ' steps come after it.
                oCommand.ExecuteNonQuery()
            End Using
        End If
        List.Add(oRule)
        RaiseEvent RefreshCurrentList()
    End Sub

    Public Sub DeleteRule(ByVal sName As String)
        Dim oRule As CCriteriaRule = GetRuleByName(sName)

        ' An unknown name does nothing and raises no event.
        If oRule Is Nothing Then Exit Sub
        If moConnection IsNot Nothing Then
            Using oCommand As New JetOleDb.OleDbCommand("DELETE FROM [" & LIBRARY_TABLE & "] WHERE [Name] = ?", modMain.goSymbolListManager.DBSystemLists.Connection)
                ' Uses the stored name found by the case-insensitive lookup rather than sName, so
                ' the parameter carries the rule's exact spelling.
                oCommand.Parameters.AddWithValue("Name", oRule.Name)
                oCommand.ExecuteNonQuery()
            End Using
        End If
        List.Remove(oRule)
        RaiseEvent RefreshCurrentList()
    End Sub

    ''' <summary>
    ''' Shows the library's rules: Insert hands the chosen rule to the selected list (InsertRule),
    ''' Delete removes it from the library.
    ''' </summary>
    Public Sub ShowCriteriaLibrary()
        Dim frm As New System.Windows.Forms.Form
        Dim lstRules As New System.Windows.Forms.ListBox
        Dim pnlButtons As New System.Windows.Forms.FlowLayoutPanel
        Dim cmdInsert As New System.Windows.Forms.Button
        Dim cmdDelete As New System.Windows.Forms.Button
        Dim cmdClose As New System.Windows.Forms.Button
        ' The lambda reads List each time it runs, so calling it after a delete shows the
        ' library's current contents.
        Dim oFill As Action = Sub()
                                  lstRules.Items.Clear()
                                  For Each oRule As CCriteriaRule In List
                                      lstRules.Items.Add(oRule.Name)
                                  Next
                              End Sub

        Using frm
            frm.Text = "Criteria Library"
            frm.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
            frm.Size = New System.Drawing.Size(360, 320)
            lstRules.Dock = System.Windows.Forms.DockStyle.Fill
            pnlButtons.Dock = System.Windows.Forms.DockStyle.Bottom
            pnlButtons.Height = 36
            cmdInsert.Text = "&Insert"
            cmdDelete.Text = "&Delete"
            cmdClose.Text = "&Close"
            cmdClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
            ' Makes Esc close the dialog as well as the Close button. Insert does not close it, so
            ' several rules can be inserted in one visit.
            frm.CancelButton = cmdClose
            AddHandler cmdInsert.Click, Sub()
                                            ' The rule is found again by its shown name, so among
                                            ' duplicate names Insert always hands over the first.
                                            If lstRules.SelectedItem IsNot Nothing Then RaiseEvent InsertRule(GetRuleByName(CStr(lstRules.SelectedItem)))
                                        End Sub
            AddHandler cmdDelete.Click, Sub()
                                            If lstRules.SelectedItem IsNot Nothing Then
                                                DeleteRule(CStr(lstRules.SelectedItem))
                                                oFill()
                                            End If
                                        End Sub
            pnlButtons.Controls.AddRange(New System.Windows.Forms.Control() {cmdInsert, cmdDelete, cmdClose})
            ' The fill list is added before the bottom panel because docking lays out later-added
            ' controls first. The panel then claims its strip and the list fills the rest.
            frm.Controls.Add(lstRules)
            frm.Controls.Add(pnlButtons)
            oFill()
            ' The dialog is modal, and the Using block disposes the form and its controls once it
            ' closes.
            frm.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' The library's technical rules as formula-builder blocks (name -> formula).
    ''' </summary>
    Public Function GetTechnicalBlocks() As SortedList
        ' SortedList keeps the blocks ordered by name with a case-sensitive key comparer.
        Dim colBlocks As New SortedList
        For Each oRule As CCriteriaRule In List
            ' The ContainsKey check skips repeated names, which SortedList.Add would otherwise
            ' reject with an exception. The first technical rule under a name wins, and unnamed
            ' rules are left out.
            If oRule.IsTechnicalRule AndAlso oRule.IsNamed AndAlso Not colBlocks.ContainsKey(oRule.Name) Then colBlocks.Add(oRule.Name, oRule.RuleText)
        Next
        Return colBlocks
    End Function

End Class
