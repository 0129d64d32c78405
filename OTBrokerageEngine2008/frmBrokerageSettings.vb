Option Strict Off
Option Explicit On

Imports System.Collections

''' <summary>
''' Brokerage settings: the broker accounts (Brokers table: Name, Broker, UserID, Password, Default, Host, Port,
''' ClientID, Timeout, MaxLeverage, ForexSpotCode, ForexContributor) and the global options.
''' </summary>
Friend Class frmBrokerageSettings
    Inherits AlbeTix.frmBase

    ''' <summary>
    ''' Starts with no columns; Initialize adds them all, so the grid shows nothing until Initialize
    ''' has run.
    ''' </summary>
    Private WithEvents grdBrokers As New DataGridView
    Private chkStopMarketConvert As New CheckBox
    Private chkAutoEnter As New CheckBox
    Private chkAutoConnect As New CheckBox
    Private chkIgnorePaperWarnings As New CheckBox
    Private WithEvents cmdOK As New Button
    Private WithEvents cmdCancel As New Button
    Private WithEvents cmdAccounts As New Button
    ''' <summary>
    ''' The same table object the caller passes to Initialize. The grid edits it in place,
    ''' cmdOK_Click deletes its blank rows, and GetValues hands the same object back.
    ''' </summary>
    Private mdtBrokers As DataTable
    ''' <summary>
    ''' Kept from Initialize so that cmdAccounts_Click can look up a client by the broker name in
    ''' the current row.
    ''' </summary>
    Private mcolBrokers As AlbeTix.IBrokerClientCollection

    ''' <summary>
    ''' Sets only the layout. Captions come from TranslateForm, and the grid's columns and data come
    ''' from Initialize.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.ClientSize = New Size(640, 360)
        Me.StartPosition = FormStartPosition.CenterParent
        grdBrokers.SetBounds(8, 8, 624, 220)
        ' With this off, binding the table in Initialize shows only the twelve columns added there
        ' and generates none of its own.
        grdBrokers.AutoGenerateColumns = False
        chkStopMarketConvert.SetBounds(8, 236, 300, 20)
        chkAutoEnter.SetBounds(8, 258, 300, 20)
        chkAutoConnect.SetBounds(320, 236, 300, 20)
        chkIgnorePaperWarnings.SetBounds(320, 258, 300, 20)
        cmdOK.SetBounds(472, 324, 76, 26)
        cmdCancel.SetBounds(556, 324, 76, 26)
        cmdAccounts.SetBounds(8, 324, 96, 26)
        Me.Controls.AddRange(New Control() {grdBrokers, chkStopMarketConvert, chkAutoEnter, chkAutoConnect, chkIgnorePaperWarnings, cmdOK, cmdCancel, cmdAccounts})
        ' Enter runs cmdOK_Click, which validates before it sets DialogResult. Escape cancels.
        Me.AcceptButton = cmdOK
        Me.CancelButton = cmdCancel
    End Sub

    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Brokerage Settings")
        chkStopMarketConvert.Text = TL("Convert stops to stop market orders")
        chkAutoEnter.Text = TL("Enter trades automatically")
        chkAutoConnect.Text = TL("Connect to the default broker on startup")
        chkIgnorePaperWarnings.Text = TL("Ignore paper broker warnings")
        cmdOK.Text = TL("&OK")
        cmdCancel.Text = TL("&Cancel")
        cmdAccounts.Text = TL("&Accounts...")
    End Sub

    ''' <summary>
    ''' Binds the column to the table field and names the column after that field, so a column can
    ''' be found by field name.
    ''' </summary>
    Private Sub AddColumn(ByVal oColumn As DataGridViewColumn, ByVal sField As String, ByVal sCaption As String)
        oColumn.DataPropertyName = sField
        oColumn.Name = sField
        oColumn.HeaderText = TL(sCaption)
        grdBrokers.Columns.Add(oColumn)
    End Sub

    ''' <summary>
    ''' Fills a combo column with each item's string form, in enumeration order. An empty collection
    ''' gives a column with no choices.
    ''' </summary>
    Private Function ChoiceColumn(ByVal colItems As IEnumerable) As DataGridViewComboBoxColumn
        Dim oColumn As New DataGridViewComboBoxColumn
        For Each vItem As Object In colItems
            oColumn.Items.Add(CStr(vItem))
        Next
        Return oColumn
    End Function

    ''' <summary>Shows the brokers of dtBrokers (the broker kinds from colBrokers, forex codes and contributors as choices) and the options.</summary>
    Public Sub Initialize(ByVal colBrokers As AlbeTix.IBrokerClientCollection, ByVal colForexSpotCodes As SortedList, ByVal colForexContributors As SortedList, ByVal dtBrokers As DataTable, ByVal bStopMarketConvert As Boolean, ByVal bAutoEnter As Boolean, ByVal bAutoConnect As Boolean, ByVal bIgnorePaperWarnings As Boolean)
        ' Collects the distinct broker kinds: first those the clients offer, then any value
        ' already stored in the table. A combo cell whose bound value is not in its Items raises a
        ' DataError. For example, clients A and B plus a stored row holding C give the list A, B,
        ' C. The Contains checks are case-sensitive.
        Dim lstBrokers As New List(Of String)
        For Each oClient As AlbeTix.IBrokerClient In colBrokers.Clients
            If Not lstBrokers.Contains(oClient.Broker) Then lstBrokers.Add(oClient.Broker)
        Next
        For Each oRow As DataRow In dtBrokers.Rows
            If Not IsDBNull(oRow("Broker")) AndAlso Not lstBrokers.Contains(CStr(oRow("Broker"))) Then lstBrokers.Add(CStr(oRow("Broker")))
        Next

        AddColumn(New DataGridViewTextBoxColumn, "Name", "Name")
        AddColumn(ChoiceColumn(lstBrokers), "Broker", "Broker")
        AddColumn(New DataGridViewTextBoxColumn, "UserID", "User ID")
        AddColumn(New DataGridViewTextBoxColumn, "Password", "Password")
        AddColumn(New DataGridViewCheckBoxColumn, "Default", "Default")
        AddColumn(New DataGridViewTextBoxColumn, "Host", "Host")
        AddColumn(New DataGridViewTextBoxColumn, "Port", "Port")
        AddColumn(New DataGridViewTextBoxColumn, "ClientID", "Client ID")
        AddColumn(New DataGridViewTextBoxColumn, "Timeout", "Timeout")
        AddColumn(New DataGridViewTextBoxColumn, "MaxLeverage", "Max Leverage")
        ' A SortedList yields its keys in sorted order. A Nothing list gives an empty column.
        AddColumn(ChoiceColumn(If(colForexSpotCodes IsNot Nothing, colForexSpotCodes.Keys, New ArrayList)), "ForexSpotCode", "Forex Spot Code")
        AddColumn(ChoiceColumn(If(colForexContributors IsNot Nothing, colForexContributors.Keys, New ArrayList)), "ForexContributor", "Forex Contributor")

        mcolBrokers = colBrokers
        mdtBrokers = dtBrokers
        ' Binding is by reference, so every grid edit is written straight into dtBrokers.
        grdBrokers.DataSource = mdtBrokers
        chkStopMarketConvert.Checked = bStopMarketConvert
        chkAutoEnter.Checked = bAutoEnter
        chkAutoConnect.Checked = bAutoConnect
        chkIgnorePaperWarnings.Checked = bIgnorePaperWarnings
    End Sub

    ''' <summary>
    ''' EndEdit commits the cell still being typed in. A deleted row that was newly added is gone
    ''' from the returned table; any other deleted row stays in it in the Deleted state.
    ''' </summary>
    Public Sub GetValues(ByRef dtBrokers As DataTable, ByRef bStopMarketConvert As Boolean, ByRef bAutoEnter As Boolean, ByRef bAutoConnect As Boolean, ByRef bIgnorePaperWarnings As Boolean)
        grdBrokers.EndEdit()
        dtBrokers = mdtBrokers
        bStopMarketConvert = chkStopMarketConvert.Checked
        bAutoEnter = chkAutoEnter.Checked
        bAutoConnect = chkAutoConnect.Checked
        bIgnorePaperWarnings = chkIgnorePaperWarnings.Checked
    End Sub

    ''' <summary>A broker needs a unique name and a broker kind; one default at most. A row left blank (the grid's new row once entered) is dropped.</summary>
    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        ' Names are compared upper-cased, so "Main" and "MAIN" count as duplicates.
        Dim colNames As New List(Of String)
        Dim nDefaults As Integer
        grdBrokers.EndEdit()
        ' Select() returns a snapshot array. Deleting a newly added row inside the loop removes it
        ' from Rows, which would upset an enumeration over Rows itself.
        For Each oRow As DataRow In mdtBrokers.Select()
            If oRow.RowState = DataRowState.Deleted Then Continue For
            Dim sName As String = Trim(CStr(If(IsDBNull(oRow("Name")), "", oRow("Name"))))
            ' A row whose name and broker are both blank is dropped, for example a new row where
            ' only a password was typed.
            If Len(sName) = 0 AndAlso Len(Trim(CStr(If(IsDBNull(oRow("Broker")), "", oRow("Broker"))))) = 0 Then
                oRow.Delete()
                Continue For
            End If
            ' The first bad row shows the message and leaves the dialog open. Rows already dropped
            ' earlier in this loop stay deleted.
            If Len(sName) = 0 OrElse IsDBNull(oRow("Broker")) OrElse colNames.Contains(UCase(sName)) Then
                MsgBox(TL("Every broker needs a unique name and a broker."), MsgBoxStyle.Exclamation, Me.Text)
                Exit Sub
            End If
            colNames.Add(UCase(sName))
            ' A null Default counts as not default. Having no default at all passes.
            If Not IsDBNull(oRow("Default")) AndAlso CBool(oRow("Default")) Then nDefaults += 1
        Next
        ' For example, two checked rows make nDefaults 2, so the dialog stays open.
        If nDefaults > 1 Then
            MsgBox(TL("Only one broker can be the default."), MsgBoxStyle.Exclamation, Me.Text)
            Exit Sub
        End If
        ' Setting DialogResult closes the modal dialog with OK.
        Me.DialogResult = DialogResult.OK
    End Sub

    ''' <summary>The accounts of the chosen broker (the paper broker when none is chosen): its broker manager window, where they are added and edited.</summary>
    Private Sub cmdAccounts_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdAccounts.Click
        ' Falls back to "Paper" when there is no current row, its Broker is null, or no client has
        ' that name (for example a kind known only from the table).
        Dim sBroker As String = "Paper"
        Dim oRow As DataRowView = If(grdBrokers.CurrentRow Is Nothing, Nothing, TryCast(grdBrokers.CurrentRow.DataBoundItem, DataRowView))
        If oRow IsNot Nothing AndAlso Not IsDBNull(oRow("Broker")) AndAlso mcolBrokers.ContainsClient(CStr(oRow("Broker"))) Then sBroker = CStr(oRow("Broker"))
        mcolBrokers.Client(sBroker).ShowAccountInfo()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub

End Class
