' A typed ADO.NET DataSet holding two tables, Accounts keyed by AccountName and Transactions
' pointing at it through AccountName, linked by the TransactionLink relation and a cascading
' foreign-key constraint. Typed row classes read and write columns through column fields cached on
' their tables, and typed tables re-raise the base row events as typed events, routing failures
' through modOTError. Every way of obtaining an instance (new, clone, binary or XML
' deserialization) ends by calling InitVars, which rebinds the cached table, column and relation
' fields by name. Tables must exist before InitVars runs, and the constraint and relation need
' both tables' columns.
Option Strict Off
Option Explicit On

Imports AlbeTix

<System.Serializable(), _
 System.ComponentModel.DesignerCategory("code"), _
 System.ComponentModel.ToolboxItem(True), _
 System.Xml.Serialization.XmlSchemaProviderAttribute("GetTypedDataSetSchema"), _
 System.Xml.Serialization.XmlRootAttribute("AccountData"), _
 System.ComponentModel.Design.HelpKeywordAttribute("vs.data.DataSet"), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0")> _
Public Class AccountData
    Inherits System.Data.DataSet

    ''' <summary>
    ''' Cached reference to the Accounts table, set by InitClass and re-read by name in InitVars; it
    ''' is Nothing when a loaded schema has no table of that name.
    ''' </summary>
    Private tableAccounts As AccountsDataTable

    ''' <summary>
    ''' Cached reference to the Transactions table, kept in step with MyBase.Tables by InitVars in
    ''' the same way as tableAccounts.
    ''' </summary>
    Private tableTransactions As TransactionsDataTable

    ''' <summary>
    ''' Cached TransactionLink relation, looked up by name in InitVars, so it is Nothing when the
    ''' current Relations collection has no relation of that name.
    ''' </summary>
    Private relationTransactionLink As System.Data.DataRelation

    ''' <summary>
    ''' Starts as IncludeSchema; InitClass sets the same value again, and Clone copies whatever
    ''' value the source holds onto the copy.
    ''' </summary>
    Private _schemaSerializationMode As System.Data.SchemaSerializationMode = System.Data.SchemaSerializationMode.IncludeSchema

    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Sub New()
        MyBase.New()
        Me.BeginInit()
        Me.InitClass()
        Dim schemaChangedHandler As System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
        AddHandler MyBase.Tables.CollectionChanged, schemaChangedHandler
        AddHandler MyBase.Relations.CollectionChanged, schemaChangedHandler
        Me.EndInit()
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context, False)
        ' Binary path: the tables arrive through their own serialization constructors, which
        ' already call their InitVars, so InitVars(False) only rebinds the DataSet-level fields
        ' and skips the per-table rebinding.
        If (Me.IsBinarySerialized(info, context) = True) Then
            Me.InitVars(False)
            Dim schemaChangedHandler1 As System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
            AddHandler Me.Tables.CollectionChanged, schemaChangedHandler1
            AddHandler Me.Relations.CollectionChanged, schemaChangedHandler1
            Return
        End If
        ' The schema text is read before the mode check because both branches below parse it.
        Dim strSchema As String = CType(info.GetValue("XmlSchema", GetType(String)), String)
        ' IncludeSchema path: the schema is parsed into a plain DataSet first, then only its
        ' Accounts and Transactions tables are wrapped in typed tables, so unknown tables come in
        ' untyped through the Merge below.
        If (Me.DetermineSchemaSerializationMode(info, context) = System.Data.SchemaSerializationMode.IncludeSchema) Then
            Dim ds As System.Data.DataSet = New System.Data.DataSet()
            ds.ReadXmlSchema(New System.Xml.XmlTextReader(New System.IO.StringReader(strSchema)))
            ' A table missing from the schema is skipped, which leaves the matching typed field
            ' Nothing after InitVars.
            If (Not (ds.Tables("Accounts")) Is Nothing) Then
                ' The Friend typed-table constructor copies only table-level settings; the columns
                ' come from the Merge a few lines down.
                MyBase.Tables.Add(New AccountsDataTable(ds.Tables("Accounts")))
            End If
            If (Not (ds.Tables("Transactions")) Is Nothing) Then
                MyBase.Tables.Add(New TransactionsDataTable(ds.Tables("Transactions")))
            End If
            ' DataSet-level settings are copied from the parsed schema before merging, so the
            ' merged tables see the same case sensitivity and locale.
            Me.DataSetName = ds.DataSetName
            Me.Prefix = ds.Prefix
            Me.Namespace = ds.Namespace
            Me.Locale = ds.Locale
            Me.CaseSensitive = ds.CaseSensitive
            Me.EnforceConstraints = ds.EnforceConstraints
            ' Merge with preserveChanges False and MissingSchemaAction.Add copies the columns,
            ' constraints and relations of the parsed schema into the empty typed tables added
            ' above.
            Me.Merge(ds, False, System.Data.MissingSchemaAction.Add)
            ' Rebinds the cached fields now that the merged columns and the TransactionLink
            ' relation exist; before this they point at nothing.
            Me.InitVars()
        Else
            ' ExcludeSchema path: the schema text is read straight into this instance.
            Me.ReadXmlSchema(New System.Xml.XmlTextReader(New System.IO.StringReader(strSchema)))
        End If
        ' Row data is loaded only after the schema is in place, since the rows need the columns to
        ' exist.
        Me.GetSerializationData(info, context)
        ' Handlers are attached last, so rebuilding the tables above never triggers SchemaChanged.
        Dim schemaChangedHandler As System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
        AddHandler MyBase.Tables.CollectionChanged, schemaChangedHandler
        AddHandler Me.Relations.CollectionChanged, schemaChangedHandler
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property Accounts() As AccountsDataTable
        Get
            ' Returns the cached field, not a fresh lookup, so it is only as current as the last
            ' InitVars call.
            Return Me.tableAccounts
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property Transactions() As TransactionsDataTable
        Get
            Return Me.tableTransactions
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), System.ComponentModel.BrowsableAttribute(True), System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    Public Overrides Property SchemaSerializationMode() As System.Data.SchemaSerializationMode
        Get
            ' Backed by its own field instead of the base property; Clone relies on this to carry
            ' the mode over to the copy.
            Return Me._schemaSerializationMode
        End Get
        Set(ByVal value As System.Data.SchemaSerializationMode)
            Me._schemaSerializationMode = value
        End Set
    End Property

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Shadows ReadOnly Property Tables() As System.Data.DataTableCollection
        Get
            Return MyBase.Tables
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Shadows ReadOnly Property Relations() As System.Data.DataRelationCollection
        Get
            Return MyBase.Relations
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Protected Overrides Sub InitializeDerivedDataSet()
        Me.BeginInit()
        Me.InitClass()
        Me.EndInit()
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Overrides Function Clone() As System.Data.DataSet
        Dim cln As AccountData = CType(MyBase.Clone, AccountData)
        cln.InitVars()
        cln.SchemaSerializationMode = Me.SchemaSerializationMode
        Return cln
    End Function

    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Protected Overrides Function ShouldSerializeTables() As Boolean
        Return False
    End Function

    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Protected Overrides Function ShouldSerializeRelations() As Boolean
        Return False
    End Function

    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Protected Overrides Sub ReadXmlSerializable(ByVal reader As System.Xml.XmlReader)
        If (Me.DetermineSchemaSerializationMode(reader) = System.Data.SchemaSerializationMode.IncludeSchema) Then
            ' Reset empties the instance so the typed tables below can be added under their names
            ' without clashing with the ones InitClass created.
            Me.Reset()
            Dim ds As System.Data.DataSet = New System.Data.DataSet()
            ' Unlike the constructor, which reads schema only, this reads schema and rows
            ' together, so the Merge below brings the data in as well.
            ds.ReadXml(reader)
            If (Not (ds.Tables("Accounts")) Is Nothing) Then
                MyBase.Tables.Add(New AccountsDataTable(ds.Tables("Accounts")))
            End If
            If (Not (ds.Tables("Transactions")) Is Nothing) Then
                MyBase.Tables.Add(New TransactionsDataTable(ds.Tables("Transactions")))
            End If
            Me.DataSetName = ds.DataSetName
            Me.Prefix = ds.Prefix
            Me.Namespace = ds.Namespace
            Me.Locale = ds.Locale
            Me.CaseSensitive = ds.CaseSensitive
            Me.EnforceConstraints = ds.EnforceConstraints
            Me.Merge(ds, False, System.Data.MissingSchemaAction.Add)
            Me.InitVars()
        Else
            ' Without an inline schema the existing typed tables receive the data directly, and
            ' InitVars refreshes the cached fields afterwards.
            Me.ReadXml(reader)
            Me.InitVars()
        End If
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Protected Overrides Function GetSchemaSerializable() As System.Xml.Schema.XmlSchema
        Dim stream As System.IO.MemoryStream = New System.IO.MemoryStream()
        Me.WriteXmlSchema(New System.Xml.XmlTextWriter(stream, Nothing))
        stream.Position = 0
        Return System.Xml.Schema.XmlSchema.Read(New System.Xml.XmlTextReader(stream), Nothing)
    End Function

    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Overloads Sub InitVars()
        Me.InitVars(True)
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Overloads Sub InitVars(ByVal initTable As Boolean)
        Me.tableAccounts = CType(MyBase.Tables("Accounts"), AccountsDataTable)
        If (initTable = True) Then
            If (Not (Me.tableAccounts) Is Nothing) Then
                Me.tableAccounts.InitVars()
            End If
        End If
        Me.tableTransactions = CType(MyBase.Tables("Transactions"), TransactionsDataTable)
        If (initTable = True) Then
            If (Not (Me.tableTransactions) Is Nothing) Then
                Me.tableTransactions.InitVars()
            End If
        End If
        ' Looked up after both tables so that it follows any relation brought in by Merge or
        ' ReadXml.
        Me.relationTransactionLink = Me.Relations("TransactionLink")
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Sub InitClass()
        Me.DataSetName = "AccountData"
        Me.Prefix = ""
        ' This namespace is reused as the xs:any namespace in GetTypedDataSetSchema and as the
        ' fixed namespace attribute in both GetTypedTableSchema methods.
        Me.Namespace = "http://tempuri.org/Brokerage_Accounts.xsd"
        Me.EnforceConstraints = True
        Me.SchemaSerializationMode = System.Data.SchemaSerializationMode.IncludeSchema
        ' Accounts is added first because it is the parent side of the constraint built below.
        Me.tableAccounts = New AccountsDataTable()
        MyBase.Tables.Add(Me.tableAccounts)
        Me.tableTransactions = New TransactionsDataTable()
        MyBase.Tables.Add(Me.tableTransactions)
        Dim fkc As System.Data.ForeignKeyConstraint
        ' The constraint ties each Transactions.AccountName to an Accounts.AccountName. With
        ' EnforceConstraints True, a transaction naming an account that is not present is
        ' rejected.
        fkc = New System.Data.ForeignKeyConstraint("TransactionLink", New System.Data.DataColumn() {Me.tableAccounts.AccountNameColumn}, New System.Data.DataColumn() {Me.tableTransactions.AccountNameColumn})
        Me.tableTransactions.Constraints.Add(fkc)
        ' AcceptRejectRule None means AcceptChanges or RejectChanges on an account row does not
        ' cascade to its transactions.
        fkc.AcceptRejectRule = System.Data.AcceptRejectRule.None
        ' Cascade: deleting account "A" that has three transactions deletes those three
        ' transactions too.
        fkc.DeleteRule = System.Data.Rule.Cascade
        ' Cascade on update: renaming account "A" to "B" rewrites AccountName to "B" in each of
        ' its transactions, keeping the link intact.
        fkc.UpdateRule = System.Data.Rule.Cascade
        ' The final False stops the relation from creating constraints of its own, because the
        ' foreign key above already exists; without it the child table would receive a second
        ' constraint.
        Me.relationTransactionLink = New System.Data.DataRelation("TransactionLink", New System.Data.DataColumn() {Me.tableAccounts.AccountNameColumn}, New System.Data.DataColumn() {Me.tableTransactions.AccountNameColumn}, False)
        Me.Relations.Add(Me.relationTransactionLink)
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Function ShouldSerializeAccounts() As Boolean
        Return False
    End Function

    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Function ShouldSerializeTransactions() As Boolean
        Return False
    End Function

    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Sub SchemaChanged(ByVal sender As Object, ByVal e As System.ComponentModel.CollectionChangeEventArgs)
        Dim lstrError As String = String.Empty

        Try
            If (e.Action = System.ComponentModel.CollectionChangeAction.Remove) Then
                Me.InitVars()
            End If

        Catch ex As Exception When (AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, lstrError) = True)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & lstrError, True)
        End Try

    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Shared Function GetTypedDataSetSchema(ByVal xs As System.Xml.Schema.XmlSchemaSet) As System.Xml.Schema.XmlSchemaComplexType
        Dim ds As AccountData = New AccountData()
        Dim type As System.Xml.Schema.XmlSchemaComplexType = New System.Xml.Schema.XmlSchemaComplexType()
        Dim sequence As System.Xml.Schema.XmlSchemaSequence = New System.Xml.Schema.XmlSchemaSequence()
        ' The xs:any particle stands in for the DataSet content, whose real shape lives in the
        ' schema added to xs.
        Dim any As System.Xml.Schema.XmlSchemaAny = New System.Xml.Schema.XmlSchemaAny()
        any.Namespace = ds.Namespace
        sequence.Items.Add(any)
        type.Particle = sequence
        Dim dsSchema As System.Xml.Schema.XmlSchema = ds.GetSchemaSerializable
        ' A namespace match alone is not enough: each schema already registered under that
        ' namespace is compared byte for byte before deciding to skip the add.
        If xs.Contains(dsSchema.TargetNamespace) Then
            Dim s1 As System.IO.MemoryStream = New System.IO.MemoryStream()
            Dim s2 As System.IO.MemoryStream = New System.IO.MemoryStream()
            Try
                Dim schema As System.Xml.Schema.XmlSchema = Nothing
                dsSchema.Write(s1)
                Dim schemas As System.Collections.IEnumerator = xs.Schemas(dsSchema.TargetNamespace).GetEnumerator
                Do While schemas.MoveNext
                    schema = CType(schemas.Current, System.Xml.Schema.XmlSchema)
                    ' s2 is emptied before each candidate is written, so it never carries bytes
                    ' left over from a previous schema.
                    s2.SetLength(0)
                    schema.Write(s2)
                    ' Schemas of different length cannot match, so the byte loop runs only on
                    ' equal lengths, for example 500 and 500 bytes.
                    If (s1.Length = s2.Length) Then
                        s1.Position = 0
                        s2.Position = 0

                        ' Both streams advance one byte per pass; the loop ends at the end of s1
                        ' or on the first differing byte, for example at byte 120 of 500.
                        Do While ((s1.Position <> s1.Length) _
                                    AndAlso (s1.ReadByte = s2.ReadByte))


                        Loop
                        ' Reaching the end of s1 counts as a match, so the existing schema is
                        ' reused and dsSchema is not added a second time.
                        If (s1.Position = s1.Length) Then
                            Return type
                        End If
                    End If

                Loop
            Finally
                ' The Finally closes both streams, including on the early Return above.
                If (Not (s1) Is Nothing) Then
                    s1.Close()
                End If
                If (Not (s2) Is Nothing) Then
                    s2.Close()
                End If
            End Try
        End If

        ' Reached when xs has no schema for the namespace or none of them compared equal.
        xs.Add(dsSchema)
        Return type
    End Function

    ''' <summary>
    ''' Delegate for the four typed Accounts row events; the argument carries the typed row and the
    ''' base DataRowAction.
    ''' </summary>
    Public Delegate Sub AccountsRowChangeEventHandler(ByVal sender As Object, ByVal e As AccountsRowChangeEvent)

    ''' <summary>
    ''' Delegate for the four typed Transactions row events, shaped like the Accounts one.
    ''' </summary>
    Public Delegate Sub TransactionsRowChangeEventHandler(ByVal sender As Object, ByVal e As TransactionsRowChangeEvent)

    '''<summary>
    '''Represents the strongly named DataTable class.
    '''</summary>
    <System.Serializable(), _
     System.Xml.Serialization.XmlSchemaProviderAttribute("GetTypedTableSchema"), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0")> _
    Public Class AccountsDataTable
        Inherits System.Data.DataTable
        Implements System.Collections.IEnumerable

        ''' <summary>
        ''' Column fields are set in InitClass and reset by name in InitVars; AccountsRow reads
        ''' every value through them.
        ''' </summary>
        Private columnAccountName As System.Data.DataColumn

        Private columnAccountNumber As System.Data.DataColumn

        Private columnMargin As System.Data.DataColumn

        Private columnCash As System.Data.DataColumn

        Private columnEquity As System.Data.DataColumn

        Private columnBuyingPower As System.Data.DataColumn

        Private columnRealizedPL As System.Data.DataColumn

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Sub New()
            MyBase.New()
            Me.TableName = "Accounts"
            Me.BeginInit()
            Me.InitClass()
            Me.EndInit()
        End Sub

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Friend Sub New(ByVal table As System.Data.DataTable)
            MyBase.New()
            Me.TableName = table.TableName
            If (table.CaseSensitive <> table.DataSet.CaseSensitive) Then
                Me.CaseSensitive = table.CaseSensitive
            End If
            If (table.Locale.ToString <> table.DataSet.Locale.ToString) Then
                Me.Locale = table.Locale
            End If
            If (table.Namespace <> table.DataSet.Namespace) Then
                Me.Namespace = table.Namespace
            End If
            Me.Prefix = table.Prefix
            Me.MinimumCapacity = table.MinimumCapacity
        End Sub

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
            Me.InitVars()
        End Sub

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public ReadOnly Property AccountNameColumn() As System.Data.DataColumn
            Get
                Return Me.columnAccountName
            End Get
        End Property

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public ReadOnly Property AccountNumberColumn() As System.Data.DataColumn
            Get
                Return Me.columnAccountNumber
            End Get
        End Property

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public ReadOnly Property MarginColumn() As System.Data.DataColumn
            Get
                Return Me.columnMargin
            End Get
        End Property

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public ReadOnly Property CashColumn() As System.Data.DataColumn
            Get
                Return Me.columnCash
            End Get
        End Property

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public ReadOnly Property EquityColumn() As System.Data.DataColumn
            Get
                Return Me.columnEquity
            End Get
        End Property

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public ReadOnly Property BuyingPowerColumn() As System.Data.DataColumn
            Get
                Return Me.columnBuyingPower
            End Get
        End Property

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public ReadOnly Property RealizedPLColumn() As System.Data.DataColumn
            Get
                Return Me.columnRealizedPL
            End Get
        End Property

        <System.Diagnostics.DebuggerNonUserCodeAttribute(), System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property Count() As Integer
            Get
                ' Counts every row in Rows, including rows marked Deleted that have not yet been
                ' accepted.
                Return Me.Rows.Count
            End Get
        End Property

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Default ReadOnly Property Item(ByVal index As Integer) As AccountsRow
            Get
                ' The cast holds because NewRowFromBuilder makes every row an AccountsRow; an
                ' index outside 0 to Count - 1 throws.
                Return CType(Me.Rows(index), AccountsRow)
            End Get
        End Property

        ''' <summary>
        ''' Changing and Deleting fire before the base applies the change, Changed and Deleted
        ''' after, each from the matching On... override below.
        ''' </summary>
        Public Event AccountsRowChanging As AccountsRowChangeEventHandler

        Public Event AccountsRowChanged As AccountsRowChangeEventHandler

        Public Event AccountsRowDeleting As AccountsRowChangeEventHandler

        Public Event AccountsRowDeleted As AccountsRowChangeEventHandler

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Overloads Sub AddAccountsRow(ByVal row As AccountsRow)
            ' The row must come from this table's NewAccountsRow; a duplicate or missing
            ' AccountName is rejected by the key constraint.
            Me.Rows.Add(row)
        End Sub

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Overloads Function AddAccountsRow(ByVal AccountName As String, ByVal AccountNumber As String, ByVal Margin As Double, ByVal Cash As Double, ByVal Equity As Double, ByVal BuyingPower As Double, ByVal RealizedPL As Double) As AccountsRow
            Dim rowAccountsRow As AccountsRow = CType(Me.NewRow, AccountsRow)
            Dim columnValuesArray() As Object = New Object() {AccountName, AccountNumber, Margin, Cash, Equity, BuyingPower, RealizedPL}
            rowAccountsRow.ItemArray = columnValuesArray
            Me.Rows.Add(rowAccountsRow)
            Return rowAccountsRow
        End Function

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Function FindByAccountName(ByVal AccountName As String) As AccountsRow
            ' Uses the primary key set up in InitClass; returns Nothing when no row has that
            ' AccountName.
            Return CType(Me.Rows.Find(New Object() {AccountName}), AccountsRow)
        End Function

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Overridable Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            ' Lets the table be used directly in a For Each; the items are the rows in Rows, typed
            ' as AccountsRow.
            Return Me.Rows.GetEnumerator
        End Function

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Overrides Function Clone() As System.Data.DataTable
            ' The base Clone builds the copy through CreateInstance; InitVars then binds the
            ' copy's column fields to its own columns.
            Dim cln As AccountsDataTable = CType(MyBase.Clone, AccountsDataTable)
            cln.InitVars()
            Return cln
        End Function

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Protected Overrides Function CreateInstance() As System.Data.DataTable
            ' Overridden so base operations that create a new table, such as Clone, produce this
            ' typed class rather than a plain DataTable.
            Return New AccountsDataTable()
        End Function

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Friend Sub InitVars()
            Me.columnAccountName = Me.Columns("AccountName")
            Me.columnAccountNumber = Me.Columns("AccountNumber")
            Me.columnMargin = Me.Columns("Margin")
            Me.columnCash = Me.Columns("Cash")
            Me.columnEquity = Me.Columns("Equity")
            Me.columnBuyingPower = Me.Columns("BuyingPower")
            Me.columnRealizedPL = Me.Columns("RealizedPL")
        End Sub

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Private Sub InitClass()
            ' Columns are added in this order, and AddAccountsRow relies on it.
            Me.columnAccountName = New System.Data.DataColumn("AccountName", GetType(String), Nothing, System.Data.MappingType.Element)
            Me.Columns.Add(Me.columnAccountName)
            Me.columnAccountNumber = New System.Data.DataColumn("AccountNumber", GetType(String), Nothing, System.Data.MappingType.Element)
            Me.Columns.Add(Me.columnAccountNumber)
            Me.columnMargin = New System.Data.DataColumn("Margin", GetType(Double), Nothing, System.Data.MappingType.Element)
            Me.Columns.Add(Me.columnMargin)
            Me.columnCash = New System.Data.DataColumn("Cash", GetType(Double), Nothing, System.Data.MappingType.Element)
            Me.Columns.Add(Me.columnCash)
            Me.columnEquity = New System.Data.DataColumn("Equity", GetType(Double), Nothing, System.Data.MappingType.Element)
            Me.Columns.Add(Me.columnEquity)
            Me.columnBuyingPower = New System.Data.DataColumn("BuyingPower", GetType(Double), Nothing, System.Data.MappingType.Element)
            Me.Columns.Add(Me.columnBuyingPower)
            Me.columnRealizedPL = New System.Data.DataColumn("RealizedPL", GetType(Double), Nothing, System.Data.MappingType.Element)
            Me.Columns.Add(Me.columnRealizedPL)
            ' The True argument makes this unique constraint the primary key, which
            ' FindByAccountName uses and which the TransactionLink foreign key needs as its parent
            ' key.
            Me.Constraints.Add(New System.Data.UniqueConstraint("AccountsKey", New System.Data.DataColumn() {Me.columnAccountName}, True))
            Me.columnAccountName.AllowDBNull = False
            Me.columnAccountName.Unique = True
        End Sub

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Function NewAccountsRow() As AccountsRow
            ' The cast holds because NewRowFromBuilder makes every new row an AccountsRow.
            Return CType(Me.NewRow, AccountsRow)
        End Function

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Protected Overrides Function NewRowFromBuilder(ByVal builder As System.Data.DataRowBuilder) As System.Data.DataRow
            ' Called by the base whenever it creates a row for this table, so that every row is an
            ' AccountsRow.
            Return New AccountsRow(builder)
        End Function

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Protected Overrides Function GetRowType() As System.Type
            ' Tells the base which row type to use for row arrays; this is why GetChildRows
            ' results can be cast to typed arrays elsewhere in this class.
            Return GetType(AccountsRow)
        End Function

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Protected Overrides Sub OnRowChanged(ByVal e As System.Data.DataRowChangeEventArgs)
            Dim lstrError As String = String.Empty

            Try
                MyBase.OnRowChanged(e)
                If (Not (Me.AccountsRowChangedEvent) Is Nothing) Then
                    RaiseEvent AccountsRowChanged(Me, New AccountsRowChangeEvent(CType(e.Row, AccountsRow), e.Action))
                End If

            Catch ex As Exception When (AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, lstrError) = True)
                AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & lstrError, True)
            End Try

        End Sub

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Protected Overrides Sub OnRowChanging(ByVal e As System.Data.DataRowChangeEventArgs)
            Dim lstrError As String = String.Empty

            Try
                MyBase.OnRowChanging(e)
                If (Not (Me.AccountsRowChangingEvent) Is Nothing) Then
                    RaiseEvent AccountsRowChanging(Me, New AccountsRowChangeEvent(CType(e.Row, AccountsRow), e.Action))
                End If

            Catch ex As Exception When (AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, lstrError) = True)
                AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & lstrError, True)
            End Try

        End Sub

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Protected Overrides Sub OnRowDeleted(ByVal e As System.Data.DataRowChangeEventArgs)
            Dim lstrError As String = String.Empty

            Try
                MyBase.OnRowDeleted(e)
                If (Not (Me.AccountsRowDeletedEvent) Is Nothing) Then
                    RaiseEvent AccountsRowDeleted(Me, New AccountsRowChangeEvent(CType(e.Row, AccountsRow), e.Action))
                End If

            Catch ex As Exception When (AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, lstrError) = True)
                AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & lstrError, True)
            End Try

        End Sub

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Protected Overrides Sub OnRowDeleting(ByVal e As System.Data.DataRowChangeEventArgs)
            Dim lstrError As String = String.Empty

            Try
                MyBase.OnRowDeleting(e)
                If (Not (Me.AccountsRowDeletingEvent) Is Nothing) Then
                    RaiseEvent AccountsRowDeleting(Me, New AccountsRowChangeEvent(CType(e.Row, AccountsRow), e.Action))
                End If

            Catch ex As Exception When (AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, lstrError) = True)
                AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & lstrError, True)
            End Try

        End Sub

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Sub RemoveAccountsRow(ByVal row As AccountsRow)
            ' Rows.Remove deletes the row and accepts that change at once, so no Deleted row
            ' remains; the cascade rule also removes the account's transactions.
            Me.Rows.Remove(row)
        End Sub

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Shared Function GetTypedTableSchema(ByVal xs As System.Xml.Schema.XmlSchemaSet) As System.Xml.Schema.XmlSchemaComplexType
            Dim type As System.Xml.Schema.XmlSchemaComplexType = New System.Xml.Schema.XmlSchemaComplexType()
            Dim sequence As System.Xml.Schema.XmlSchemaSequence = New System.Xml.Schema.XmlSchemaSequence()
            ' A throwaway DataSet supplies both the namespace and the full schema, because this
            ' table's schema is part of the DataSet's.
            Dim ds As AccountData = New AccountData()
            Dim any1 As System.Xml.Schema.XmlSchemaAny = New System.Xml.Schema.XmlSchemaAny()
            any1.Namespace = "http://www.w3.org/2001/XMLSchema"
            any1.MinOccurs = New Decimal(0)
            any1.MaxOccurs = Decimal.MaxValue
            any1.ProcessContents = System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any1)
            Dim any2 As System.Xml.Schema.XmlSchemaAny = New System.Xml.Schema.XmlSchemaAny()
            any2.Namespace = "urn:schemas-microsoft-com:xml-diffgram-v1"
            any2.MinOccurs = New Decimal(1)
            any2.ProcessContents = System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any2)
            Dim attribute1 As System.Xml.Schema.XmlSchemaAttribute = New System.Xml.Schema.XmlSchemaAttribute()
            attribute1.Name = "namespace"
            attribute1.FixedValue = ds.Namespace
            type.Attributes.Add(attribute1)
            Dim attribute2 As System.Xml.Schema.XmlSchemaAttribute = New System.Xml.Schema.XmlSchemaAttribute()
            attribute2.Name = "tableTypeName"
            ' The fixed tableTypeName tells readers of the schema which typed table class the
            ' element maps to.
            attribute2.FixedValue = "AccountsDataTable"
            type.Attributes.Add(attribute2)
            type.Particle = sequence
            Dim dsSchema As System.Xml.Schema.XmlSchema = ds.GetSchemaSerializable
            ' Same dedup as the DataSet-level provider: compare each registered schema for the
            ' namespace byte for byte and skip the add on an exact match.
            If xs.Contains(dsSchema.TargetNamespace) Then
                Dim s1 As System.IO.MemoryStream = New System.IO.MemoryStream()
                Dim s2 As System.IO.MemoryStream = New System.IO.MemoryStream()
                Try
                    Dim schema As System.Xml.Schema.XmlSchema = Nothing
                    dsSchema.Write(s1)
                    Dim schemas As System.Collections.IEnumerator = xs.Schemas(dsSchema.TargetNamespace).GetEnumerator
                    Do While schemas.MoveNext
                        schema = CType(schemas.Current, System.Xml.Schema.XmlSchema)
                        s2.SetLength(0)
                        schema.Write(s2)
                        If (s1.Length = s2.Length) Then
                            s1.Position = 0
                            s2.Position = 0

                            ' The loop ends at the end of s1 or on the first differing byte; only
                            ' the end of s1 is treated as a match.
                            Do While ((s1.Position <> s1.Length) _
                                        AndAlso (s1.ReadByte = s2.ReadByte))


                            Loop
                            If (s1.Position = s1.Length) Then
                                Return type
                            End If
                        End If

                    Loop
                Finally
                    If (Not (s1) Is Nothing) Then
                        s1.Close()
                    End If
                    If (Not (s2) Is Nothing) Then
                        s2.Close()
                    End If
                End Try
            End If

            ' Reached only when no registered schema for the namespace matched byte for byte.
            xs.Add(dsSchema)
            Return type
        End Function
    End Class

    '''<summary>
    '''Represents the strongly named DataTable class.
    '''</summary>
    <System.Serializable(), _
     System.Xml.Serialization.XmlSchemaProviderAttribute("GetTypedTableSchema"), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0")> _
    Public Class TransactionsDataTable
        Inherits System.Data.DataTable
        Implements System.Collections.IEnumerable

        ''' <summary>
        ''' Column fields for Transactions, set in InitClass and re-read by name in InitVars;
        ''' TransactionsRow goes through them.
        ''' </summary>
        Private columnAccountName As System.Data.DataColumn

        Private columnTransactionDate As System.Data.DataColumn

        Private columnTransactionType As System.Data.DataColumn

        Private columnTransactionAmount As System.Data.DataColumn

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Sub New()
            ' Builds a fresh Transactions table with its four columns; the link to Accounts is
            ' added at DataSet level by AccountData.InitClass.
            MyBase.New()
            Me.TableName = "Transactions"
            Me.BeginInit()
            Me.InitClass()
            Me.EndInit()
        End Sub

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Friend Sub New(ByVal table As System.Data.DataTable)
            MyBase.New()
            Me.TableName = table.TableName
            If (table.CaseSensitive <> table.DataSet.CaseSensitive) Then
                Me.CaseSensitive = table.CaseSensitive
            End If
            If (table.Locale.ToString <> table.DataSet.Locale.ToString) Then
                Me.Locale = table.Locale
            End If
            If (table.Namespace <> table.DataSet.Namespace) Then
                Me.Namespace = table.Namespace
            End If
            Me.Prefix = table.Prefix
            Me.MinimumCapacity = table.MinimumCapacity
        End Sub

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            ' Columns come from the serialized data, and InitVars binds the fields to them.
            MyBase.New(info, context)
            Me.InitVars()
        End Sub

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public ReadOnly Property AccountNameColumn() As System.Data.DataColumn
            Get
                Return Me.columnAccountName
            End Get
        End Property

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public ReadOnly Property TransactionDateColumn() As System.Data.DataColumn
            Get
                Return Me.columnTransactionDate
            End Get
        End Property

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public ReadOnly Property TransactionTypeColumn() As System.Data.DataColumn
            Get
                Return Me.columnTransactionType
            End Get
        End Property

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public ReadOnly Property TransactionAmountColumn() As System.Data.DataColumn
            Get
                Return Me.columnTransactionAmount
            End Get
        End Property

        <System.Diagnostics.DebuggerNonUserCodeAttribute(), System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property Count() As Integer
            Get
                ' Includes rows in the Deleted state that are not yet accepted.
                Return Me.Rows.Count
            End Get
        End Property

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Default ReadOnly Property Item(ByVal index As Integer) As TransactionsRow
            Get
                ' Cast holds because NewRowFromBuilder creates TransactionsRow instances.
                Return CType(Me.Rows(index), TransactionsRow)
            End Get
        End Property

        Public Event TransactionsRowChanging As TransactionsRowChangeEventHandler

        Public Event TransactionsRowChanged As TransactionsRowChangeEventHandler

        Public Event TransactionsRowDeleting As TransactionsRowChangeEventHandler

        Public Event TransactionsRowDeleted As TransactionsRowChangeEventHandler

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Overloads Sub AddTransactionsRow(ByVal row As TransactionsRow)
            ' A row added this way must name an existing account, since the TransactionLink
            ' constraint checks AccountName against Accounts.
            Me.Rows.Add(row)
        End Sub

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Overloads Function AddTransactionsRow(ByVal parentAccountsRowByTransactionLink As AccountsRow, ByVal TransactionDate As Date, ByVal TransactionType As Long, ByVal TransactionAmount As Double) As TransactionsRow
            Dim rowTransactionsRow As TransactionsRow = CType(Me.NewRow, TransactionsRow)
            Dim columnValuesArray() As Object = New Object() {Nothing, TransactionDate, TransactionType, TransactionAmount}
            If (Not (parentAccountsRowByTransactionLink) Is Nothing) Then
                columnValuesArray(0) = parentAccountsRowByTransactionLink(0)
            End If
            rowTransactionsRow.ItemArray = columnValuesArray
            Me.Rows.Add(rowTransactionsRow)
            Return rowTransactionsRow
        End Function

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Overridable Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            ' Enumerates Rows, so For Each works directly on the table.
            Return Me.Rows.GetEnumerator
        End Function

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Overrides Function Clone() As System.Data.DataTable
            ' The copy is built through CreateInstance, then its column fields are rebound to its
            ' own columns.
            Dim cln As TransactionsDataTable = CType(MyBase.Clone, TransactionsDataTable)
            cln.InitVars()
            Return cln
        End Function

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Protected Overrides Function CreateInstance() As System.Data.DataTable
            ' Ensures base operations that create a table produce the typed class.
            Return New TransactionsDataTable()
        End Function

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Friend Sub InitVars()
            Me.columnAccountName = Me.Columns("AccountName")
            Me.columnTransactionDate = Me.Columns("TransactionDate")
            Me.columnTransactionType = Me.Columns("TransactionType")
            Me.columnTransactionAmount = Me.Columns("TransactionAmount")
        End Sub

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Private Sub InitClass()
            ' Column order here fixes the ItemArray order used by AddTransactionsRow.
            Me.columnAccountName = New System.Data.DataColumn("AccountName", GetType(String), Nothing, System.Data.MappingType.Element)
            Me.Columns.Add(Me.columnAccountName)
            Me.columnTransactionDate = New System.Data.DataColumn("TransactionDate", GetType(Date), Nothing, System.Data.MappingType.Element)
            Me.Columns.Add(Me.columnTransactionDate)
            Me.columnTransactionType = New System.Data.DataColumn("TransactionType", GetType(Long), Nothing, System.Data.MappingType.Element)
            Me.Columns.Add(Me.columnTransactionType)
            Me.columnTransactionAmount = New System.Data.DataColumn("TransactionAmount", GetType(Double), Nothing, System.Data.MappingType.Element)
            Me.Columns.Add(Me.columnTransactionAmount)
            ' Only AccountName is required; it is not unique, so an account may have any number of
            ' transactions, and this table has no primary key or FindBy method.
            Me.columnAccountName.AllowDBNull = False
        End Sub

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Function NewTransactionsRow() As TransactionsRow
            ' The cast holds because NewRowFromBuilder returns TransactionsRow.
            Return CType(Me.NewRow, TransactionsRow)
        End Function

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Protected Overrides Function NewRowFromBuilder(ByVal builder As System.Data.DataRowBuilder) As System.Data.DataRow
            ' Makes every row created for this table a TransactionsRow.
            Return New TransactionsRow(builder)
        End Function

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Protected Overrides Function GetRowType() As System.Type
            ' Used by the base for row arrays, which is what lets AccountsRow.GetTransactionsRows
            ' cast GetChildRows to TransactionsRow().
            Return GetType(TransactionsRow)
        End Function

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Protected Overrides Sub OnRowChanged(ByVal e As System.Data.DataRowChangeEventArgs)
            Dim lstrError As String = String.Empty

            Try
                MyBase.OnRowChanged(e)
                If (Not (Me.TransactionsRowChangedEvent) Is Nothing) Then
                    RaiseEvent TransactionsRowChanged(Me, New TransactionsRowChangeEvent(CType(e.Row, TransactionsRow), e.Action))
                End If

            Catch ex As Exception When (AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, lstrError) = True)
                AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & lstrError, True)
            End Try

        End Sub

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Protected Overrides Sub OnRowChanging(ByVal e As System.Data.DataRowChangeEventArgs)
            Dim lstrError As String = String.Empty

            Try
                MyBase.OnRowChanging(e)
                If (Not (Me.TransactionsRowChangingEvent) Is Nothing) Then
                    RaiseEvent TransactionsRowChanging(Me, New TransactionsRowChangeEvent(CType(e.Row, TransactionsRow), e.Action))
                End If

            Catch ex As Exception When (AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, lstrError) = True)
                AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & lstrError, True)
            End Try

        End Sub

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Protected Overrides Sub OnRowDeleted(ByVal e As System.Data.DataRowChangeEventArgs)
            Dim lstrError As String = String.Empty

            Try
                MyBase.OnRowDeleted(e)
                If (Not (Me.TransactionsRowDeletedEvent) Is Nothing) Then
                    RaiseEvent TransactionsRowDeleted(Me, New TransactionsRowChangeEvent(CType(e.Row, TransactionsRow), e.Action))
                End If

            Catch ex As Exception When (AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, lstrError) = True)
                AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & lstrError, True)
            End Try

        End Sub

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Protected Overrides Sub OnRowDeleting(ByVal e As System.Data.DataRowChangeEventArgs)
            Dim lstrError As String = String.Empty

            Try
                MyBase.OnRowDeleting(e)
                If (Not (Me.TransactionsRowDeletingEvent) Is Nothing) Then
                    RaiseEvent TransactionsRowDeleting(Me, New TransactionsRowChangeEvent(CType(e.Row, TransactionsRow), e.Action))
                End If

            Catch ex As Exception When (AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, lstrError) = True)
                AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & lstrError, True)
            End Try

        End Sub

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Sub RemoveTransactionsRow(ByVal row As TransactionsRow)
            ' Removes the row at once instead of leaving a Deleted row; the parent account is not
            ' affected.
            Me.Rows.Remove(row)
        End Sub

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Shared Function GetTypedTableSchema(ByVal xs As System.Xml.Schema.XmlSchemaSet) As System.Xml.Schema.XmlSchemaComplexType
            Dim type As System.Xml.Schema.XmlSchemaComplexType = New System.Xml.Schema.XmlSchemaComplexType()
            Dim sequence As System.Xml.Schema.XmlSchemaSequence = New System.Xml.Schema.XmlSchemaSequence()
            Dim ds As AccountData = New AccountData()
            Dim any1 As System.Xml.Schema.XmlSchemaAny = New System.Xml.Schema.XmlSchemaAny()
            any1.Namespace = "http://www.w3.org/2001/XMLSchema"
            any1.MinOccurs = New Decimal(0)
            any1.MaxOccurs = Decimal.MaxValue
            any1.ProcessContents = System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any1)
            Dim any2 As System.Xml.Schema.XmlSchemaAny = New System.Xml.Schema.XmlSchemaAny()
            any2.Namespace = "urn:schemas-microsoft-com:xml-diffgram-v1"
            any2.MinOccurs = New Decimal(1)
            any2.ProcessContents = System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any2)
            Dim attribute1 As System.Xml.Schema.XmlSchemaAttribute = New System.Xml.Schema.XmlSchemaAttribute()
            attribute1.Name = "namespace"
            attribute1.FixedValue = ds.Namespace
            type.Attributes.Add(attribute1)
            Dim attribute2 As System.Xml.Schema.XmlSchemaAttribute = New System.Xml.Schema.XmlSchemaAttribute()
            attribute2.Name = "tableTypeName"
            attribute2.FixedValue = "TransactionsDataTable"
            type.Attributes.Add(attribute2)
            type.Particle = sequence
            Dim dsSchema As System.Xml.Schema.XmlSchema = ds.GetSchemaSerializable
            ' Skips the add only when a schema with identical bytes is already registered for the
            ' namespace.
            If xs.Contains(dsSchema.TargetNamespace) Then
                Dim s1 As System.IO.MemoryStream = New System.IO.MemoryStream()
                Dim s2 As System.IO.MemoryStream = New System.IO.MemoryStream()
                Try
                    Dim schema As System.Xml.Schema.XmlSchema = Nothing
                    dsSchema.Write(s1)
                    Dim schemas As System.Collections.IEnumerator = xs.Schemas(dsSchema.TargetNamespace).GetEnumerator
                    Do While schemas.MoveNext
                        schema = CType(schemas.Current, System.Xml.Schema.XmlSchema)
                        s2.SetLength(0)
                        schema.Write(s2)
                        If (s1.Length = s2.Length) Then
                            s1.Position = 0
                            s2.Position = 0

                            Do While ((s1.Position <> s1.Length) _
                                        AndAlso (s1.ReadByte = s2.ReadByte))


                            Loop
                            If (s1.Position = s1.Length) Then
                                Return type
                            End If
                        End If

                    Loop
                Finally
                    If (Not (s1) Is Nothing) Then
                        s1.Close()
                    End If
                    If (Not (s2) Is Nothing) Then
                        s2.Close()
                    End If
                End Try
            End If

            ' Reached when nothing in xs matched.
            xs.Add(dsSchema)
            Return type
        End Function
    End Class

    '''<summary>
    '''Represents strongly named DataRow class.
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0")> _
    Public Class AccountsRow
        Inherits System.Data.DataRow

        ''' <summary>
        ''' Owning table, captured once at construction so every property can reach the typed column
        ''' fields without casting Table again.
        ''' </summary>
        Private tableAccounts As AccountsDataTable

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Friend Sub New(ByVal rb As System.Data.DataRowBuilder)
            ' Only a table's NewRowFromBuilder calls this, so Table is always an AccountsDataTable
            ' here.
            MyBase.New(rb)
            Me.tableAccounts = CType(Me.Table, AccountsDataTable)
        End Sub

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Property AccountName() As String
            Get
                ' No StrongTypingException wrapper, because this key column disallows nulls; a row
                ' whose AccountName has not been set still fails the String cast.
                Return CType(Me(Me.tableAccounts.AccountNameColumn), String)
            End Get
            Set(ByVal value As String)
                Me(Me.tableAccounts.AccountNameColumn) = value
            End Set
        End Property

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Property AccountNumber() As String
            Get
                Try
                    ' Casting DBNull to String throws InvalidCastException, which is rethrown as
                    ' StrongTypingException naming the column. Call IsAccountNumberNull first to
                    ' avoid it.
                    Return CType(Me(Me.tableAccounts.AccountNumberColumn), String)
                Catch e As System.InvalidCastException
                    Throw New System.Data.StrongTypingException("The value for column 'AccountNumber' in table 'Accounts' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As String)
                Me(Me.tableAccounts.AccountNumberColumn) = value
            End Set
        End Property

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Property Margin() As Double
            Get
                Try
                    ' A DBNull Margin fails the Double cast and becomes a StrongTypingException;
                    ' IsMarginNull tests for this first.
                    Return CType(Me(Me.tableAccounts.MarginColumn), Double)
                Catch e As System.InvalidCastException
                    Throw New System.Data.StrongTypingException("The value for column 'Margin' in table 'Accounts' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Double)
                Me(Me.tableAccounts.MarginColumn) = value
            End Set
        End Property

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Property Cash() As Double
            Get
                Try
                    ' Same DBNull rule as Margin; use IsCashNull before reading.
                    Return CType(Me(Me.tableAccounts.CashColumn), Double)
                Catch e As System.InvalidCastException
                    Throw New System.Data.StrongTypingException("The value for column 'Cash' in table 'Accounts' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Double)
                Me(Me.tableAccounts.CashColumn) = value
            End Set
        End Property

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Property Equity() As Double
            Get
                Try
                    ' Same DBNull rule; IsEquityNull guards the read.
                    Return CType(Me(Me.tableAccounts.EquityColumn), Double)
                Catch e As System.InvalidCastException
                    Throw New System.Data.StrongTypingException("The value for column 'Equity' in table 'Accounts' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Double)
                Me(Me.tableAccounts.EquityColumn) = value
            End Set
        End Property

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Property BuyingPower() As Double
            Get
                Try
                    ' Same DBNull rule; IsBuyingPowerNull guards the read.
                    Return CType(Me(Me.tableAccounts.BuyingPowerColumn), Double)
                Catch e As System.InvalidCastException
                    Throw New System.Data.StrongTypingException("The value for column 'BuyingPower' in table 'Accounts' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Double)
                Me(Me.tableAccounts.BuyingPowerColumn) = value
            End Set
        End Property

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Property RealizedPL() As Double
            Get
                Try
                    ' Same DBNull rule; IsRealizedPLNull guards the read.
                    Return CType(Me(Me.tableAccounts.RealizedPLColumn), Double)
                Catch e As System.InvalidCastException
                    Throw New System.Data.StrongTypingException("The value for column 'RealizedPL' in table 'Accounts' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Double)
                Me(Me.tableAccounts.RealizedPLColumn) = value
            End Set
        End Property

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Function IsAccountNumberNull() As Boolean
            ' Each Is...Null / Set...Null pair lets callers test for or store DBNull, which the
            ' typed getters and setters cannot express.
            Return Me.IsNull(Me.tableAccounts.AccountNumberColumn)
        End Function

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Sub SetAccountNumberNull()
            ' Stores DBNull, after which the AccountNumber getter throws until a value is set
            ' again.
            Me(Me.tableAccounts.AccountNumberColumn) = System.Convert.DBNull
        End Sub

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Function IsMarginNull() As Boolean
            Return Me.IsNull(Me.tableAccounts.MarginColumn)
        End Function

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Sub SetMarginNull()
            ' After this the Margin getter throws StrongTypingException.
            Me(Me.tableAccounts.MarginColumn) = System.Convert.DBNull
        End Sub

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Function IsCashNull() As Boolean
            Return Me.IsNull(Me.tableAccounts.CashColumn)
        End Function

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Sub SetCashNull()
            ' After this the Cash getter throws StrongTypingException.
            Me(Me.tableAccounts.CashColumn) = System.Convert.DBNull
        End Sub

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Function IsEquityNull() As Boolean
            Return Me.IsNull(Me.tableAccounts.EquityColumn)
        End Function

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Sub SetEquityNull()
            ' After this the Equity getter throws StrongTypingException.
            Me(Me.tableAccounts.EquityColumn) = System.Convert.DBNull
        End Sub

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Function IsBuyingPowerNull() As Boolean
            Return Me.IsNull(Me.tableAccounts.BuyingPowerColumn)
        End Function

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Sub SetBuyingPowerNull()
            ' After this the BuyingPower getter throws StrongTypingException.
            Me(Me.tableAccounts.BuyingPowerColumn) = System.Convert.DBNull
        End Sub

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Function IsRealizedPLNull() As Boolean
            Return Me.IsNull(Me.tableAccounts.RealizedPLColumn)
        End Function

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Sub SetRealizedPLNull()
            ' After this the RealizedPL getter throws StrongTypingException.
            Me(Me.tableAccounts.RealizedPLColumn) = System.Convert.DBNull
        End Sub

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Function GetTransactionsRows() As TransactionsRow()
            If (Me.Table.ChildRelations("TransactionLink") Is Nothing) Then
                ' An upper bound of -1 gives an array of length 0.
                Return New TransactionsRow(-1) {}
            Else
                ' The cast to TransactionsRow() works because the Transactions table's GetRowType
                ' makes GetChildRows build an array of that type.
                Return CType(MyBase.GetChildRows(Me.Table.ChildRelations("TransactionLink")), TransactionsRow())
            End If
        End Function
    End Class

    '''<summary>
    '''Represents strongly named DataRow class.
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0")> _
    Public Class TransactionsRow
        Inherits System.Data.DataRow

        ''' <summary>
        ''' Owning table, captured at construction for fast access to the typed column fields.
        ''' </summary>
        Private tableTransactions As TransactionsDataTable

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Friend Sub New(ByVal rb As System.Data.DataRowBuilder)
            MyBase.New(rb)
            ' Set once; only TransactionsDataTable.NewRowFromBuilder constructs these rows.
            Me.tableTransactions = CType(Me.Table, TransactionsDataTable)
        End Sub

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Property AccountName() As String
            Get
                ' No DBNull wrapper: AccountName disallows nulls, so it has a value once the row
                ' is added.
                Return CType(Me(Me.tableTransactions.AccountNameColumn), String)
            End Get
            Set(ByVal value As String)
                Me(Me.tableTransactions.AccountNameColumn) = value
            End Set
        End Property

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Property TransactionDate() As Date
            Get
                Try
                    ' DBNull fails the Date cast and is rethrown as StrongTypingException;
                    ' IsTransactionDateNull checks first.
                    Return CType(Me(Me.tableTransactions.TransactionDateColumn), Date)
                Catch e As System.InvalidCastException
                    Throw New System.Data.StrongTypingException("The value for column 'TransactionDate' in table 'Transactions' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Date)
                Me(Me.tableTransactions.TransactionDateColumn) = value
            End Set
        End Property

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Property TransactionType() As Long
            Get
                Try
                    ' Same DBNull rule for the Long column; IsTransactionTypeNull checks first.
                    Return CType(Me(Me.tableTransactions.TransactionTypeColumn), Long)
                Catch e As System.InvalidCastException
                    Throw New System.Data.StrongTypingException("The value for column 'TransactionType' in table 'Transactions' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Long)
                Me(Me.tableTransactions.TransactionTypeColumn) = value
            End Set
        End Property

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Property TransactionAmount() As Double
            Get
                Try
                    ' Same DBNull rule for the Double column; IsTransactionAmountNull checks
                    ' first.
                    Return CType(Me(Me.tableTransactions.TransactionAmountColumn), Double)
                Catch e As System.InvalidCastException
                    Throw New System.Data.StrongTypingException("The value for column 'TransactionAmount' in table 'Transactions' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Double)
                Me(Me.tableTransactions.TransactionAmountColumn) = value
            End Set
        End Property

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Property AccountsRow() As AccountsRow
            Get
                ' Finds the Accounts row whose AccountName matches this row's via TransactionLink;
                ' Nothing when no account matches.
                Return CType(Me.GetParentRow(Me.Table.ParentRelations("TransactionLink")), AccountsRow)
            End Get
            Set(ByVal value As AccountsRow)
                ' Setting a parent copies that account's AccountName into this row through the
                ' relation's key columns.
                Me.SetParentRow(value, Me.Table.ParentRelations("TransactionLink"))
            End Set
        End Property

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Function IsTransactionDateNull() As Boolean
            ' Lets callers check for DBNull before the TransactionDate getter would throw.
            Return Me.IsNull(Me.tableTransactions.TransactionDateColumn)
        End Function

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Sub SetTransactionDateNull()
            ' Stores DBNull; reading TransactionDate then throws until a value is set.
            Me(Me.tableTransactions.TransactionDateColumn) = System.Convert.DBNull
        End Sub

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Function IsTransactionTypeNull() As Boolean
            ' Guards the TransactionType getter against DBNull.
            Return Me.IsNull(Me.tableTransactions.TransactionTypeColumn)
        End Function

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Sub SetTransactionTypeNull()
            ' Stores DBNull; reading TransactionType then throws.
            Me(Me.tableTransactions.TransactionTypeColumn) = System.Convert.DBNull
        End Sub

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Function IsTransactionAmountNull() As Boolean
            ' Guards the TransactionAmount getter against DBNull.
            Return Me.IsNull(Me.tableTransactions.TransactionAmountColumn)
        End Function

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Sub SetTransactionAmountNull()
            ' Stores DBNull; reading TransactionAmount then throws.
            Me(Me.tableTransactions.TransactionAmountColumn) = System.Convert.DBNull
        End Sub
    End Class

    '''<summary>
    '''Row event argument class
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0")> _
    Public Class AccountsRowChangeEvent
        Inherits System.EventArgs

        ''' <summary>
        ''' Row the event is about, fixed at construction.
        ''' </summary>
        Private eventRow As AccountsRow

        ''' <summary>
        ''' DataRowAction passed on unchanged from the base event arguments.
        ''' </summary>
        Private eventAction As System.Data.DataRowAction

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Sub New(ByVal row As AccountsRow, ByVal action As System.Data.DataRowAction)
            MyBase.New()
            Me.eventRow = row
            Me.eventAction = action
        End Sub

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public ReadOnly Property Row() As AccountsRow
            Get
                ' The getter returns the stored row; if the modOTError filter ever lets the Catch
                ' run, the getter ends without a Return and yields Nothing.
                Dim lstrError As String = String.Empty

                Try
                    Return Me.eventRow

                Catch ex As Exception When (AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, lstrError) = True)
                    AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & lstrError, False)
                End Try

            End Get
        End Property

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public ReadOnly Property Action() As System.Data.DataRowAction
            Get
                ' Same wrapper as Row; on the Catch path the getter yields the default
                ' DataRowAction value.
                Dim lstrError As String = String.Empty

                Try
                    Return Me.eventAction

                Catch ex As Exception When (AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, lstrError) = True)
                    AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & lstrError, False)
                End Try

            End Get
        End Property
    End Class

    '''<summary>
    '''Row event argument class
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0")> _
    Public Class TransactionsRowChangeEvent
        Inherits System.EventArgs

        ''' <summary>
        ''' Row the Transactions event is about, fixed at construction.
        ''' </summary>
        Private eventRow As TransactionsRow

        ''' <summary>
        ''' Action passed on unchanged from the base event arguments.
        ''' </summary>
        Private eventAction As System.Data.DataRowAction

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Sub New(ByVal row As TransactionsRow, ByVal action As System.Data.DataRowAction)
            MyBase.New()
            Me.eventRow = row
            Me.eventAction = action
        End Sub

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public ReadOnly Property Row() As TransactionsRow
            Get
                ' Returns the stored row; on the Catch path the getter yields Nothing.
                Dim lstrError As String = String.Empty

                Try
                    Return Me.eventRow

                Catch ex As Exception When (AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, lstrError) = True)
                    AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & lstrError, False)
                End Try

            End Get
        End Property

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public ReadOnly Property Action() As System.Data.DataRowAction
            Get
                ' Returns the stored action; on the Catch path it yields the default DataRowAction
                ' value.
                Dim lstrError As String = String.Empty

                Try
                    Return Me.eventAction

                Catch ex As Exception When (AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, lstrError) = True)
                    AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & lstrError, False)
                End Try

            End Get
        End Property
    End Class
End Class
