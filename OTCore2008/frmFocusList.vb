Option Strict Off
Option Explicit On

Imports System.Windows.Forms
Imports AlbeTix
Imports AlbeTix.modOTError
Imports AlbeTix.modLocalize
Imports OTUtility2008
Imports OTUtility2008.modMain
Imports DordaZa

''' <summary>
''' The focus list: the open profile's symbol lists (DordaZa's symbol list manager) and the symbols of the chosen list
''' with their signals and the date of the signals, and the OmniScan control (the scans control) on its own tab.
''' A double-click or Enter on a symbol asks for its chart through the command queue.
''' </summary>
Friend Class frmFocusList
    Inherits Form

    Private Const COL_SIGNALS As Integer = 3
    Private Const COL_SIGNALS_DATE As Integer = 4

    Private ReadOnly tabMain As New TabControl
    Private WithEvents cboLists As New ComboBox
    Private WithEvents lvSymbols As New ListView
    Private WithEvents cmdAddSymbol As New Button
    Private ReadOnly lblSignals As New Label
    Private WithEvents ctlScans As ctlOmniScans
    Private mbLoading As Boolean
    Private mbReloadingScans As Boolean
    Private mbScansChanged As Boolean

    Public Sub New()
        Dim pgList As New TabPage(TL("Focus List"))
        Dim pgScans As New TabPage(TL("OmniScan"))
        Dim pnlTop As New Panel

        Me.Text = TL("Focus List")
        Me.FormBorderStyle = FormBorderStyle.SizableToolWindow
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.Manual
        Me.Size = New System.Drawing.Size(640, 560)

        cboLists.DropDownStyle = ComboBoxStyle.DropDownList
        cboLists.DisplayMember = "ListName"
        cboLists.SetBounds(4, 4, 240, 21)
        cmdAddSymbol.Text = TL("Add Symbol...")
        cmdAddSymbol.SetBounds(250, 3, 100, 23)
        pnlTop.Height = 30
        pnlTop.Dock = DockStyle.Top
        pnlTop.Controls.AddRange(New Control() {cboLists, cmdAddSymbol})
        lblSignals.Dock = DockStyle.Bottom
        lblSignals.Height = 18
        lvSymbols.Dock = DockStyle.Fill
        lvSymbols.View = View.Details
        lvSymbols.FullRowSelect = True
        lvSymbols.HideSelection = False
        lvSymbols.MultiSelect = False
        For Each sColumn As String In New String() {"Symbol", "Country", "Exchange", "Signals", "Date of Signals"}
            lvSymbols.Columns.Add(TL(sColumn), 75)
        Next sColumn
        pgList.Controls.AddRange(New Control() {lvSymbols, pnlTop, lblSignals})

        ' The scans control: made here and handed to the data library, whose lists and scans report to it. It keeps
        ' its designed size (its panels hold minimum widths), the page scrolls.
        ctlScans = New ctlOmniScans
        pgScans.AutoScroll = True
        pgScans.Controls.Add(ctlScans)
        If Not goNSDataLib Is Nothing Then goNSDataLib.OmniScansControl = ctlScans

        tabMain.Dock = DockStyle.Fill
        tabMain.TabPages.AddRange(New TabPage() {pgList, pgScans})
        Me.Controls.Add(tabMain)
    End Sub

    ''' <summary>The scans control shows the manager's folders and lists once the manager is running.</summary>
    Private Sub frmFocusList_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Dim sStack As String = String.Empty
        Try
            If Not DordaZa.modMain.goSymbolListManager Is Nothing AndAlso DordaZa.modMain.goSymbolListManager.IsInitialized Then ctlScans.Initialize(ctlScans.Parent.Handle)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
        Call LoadLists()
    End Sub

    ''' <summary>The window is hidden, not closed, by its close box (View > Focus List shows it again).</summary>
    Private Sub frmFocusList_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        If e.CloseReason <> CloseReason.UserClosing Then Exit Sub
        e.Cancel = True
        goOTProcessCallback.FLVisible = False
        If Not gmdiMain Is Nothing Then gmdiMain.mnuViewFLChecked = False
    End Sub

    ''' <summary>The list shown, or Nothing.</summary>
    Public ReadOnly Property SelectedList() As CSymbolList
        Get
            Return TryCast(cboLists.SelectedItem, CSymbolList)
        End Get
    End Property

    ''' <summary>The lists and the scans control's tree read again (a profile opened, lists imported).</summary>
    Public Sub ReloadLists()
        If ctlScans.IsInitialized Then Call ReloadScans()
        Call LoadLists()
    End Sub

    ''' <summary>
    ''' The scans tree built again. Its build lets clicks run (DoEvents once a list, also inside an analysis): a rebuild
    ''' they ask for (Add Symbol) follows the one under way instead of clearing the tree it is building.
    ''' </summary>
    Private Sub ReloadScans()
        mbScansChanged = True
        If mbReloadingScans Then Exit Sub
        mbReloadingScans = True
        Try
            Do While mbScansChanged
                mbScansChanged = False
                ctlScans.Reload()
            Loop
        Finally
            mbReloadingScans = False
        End Try
    End Sub

    ''' <summary>Lists every list of the manager (the profile's static lists and the scan lists) and keeps the one shown.</summary>
    Private Sub LoadLists()
        Dim sListID As String = ""
        If Not SelectedList Is Nothing Then sListID = SelectedList.ListID
        mbLoading = True
        cboLists.Items.Clear()
        If Not DordaZa.modMain.goSymbolListManager Is Nothing AndAlso DordaZa.modMain.goSymbolListManager.IsInitialized Then
            For Each oList As CSymbolList In DordaZa.modMain.goSymbolListManager.GetLists(False, "")
                cboLists.Items.Add(oList)
                If oList.ListID = sListID Then cboLists.SelectedItem = oList
            Next oList
        End If
        ' At first the profile's own (static) lists are shown.
        For Each oList As CSymbolList In cboLists.Items
            If cboLists.SelectedIndex < 0 AndAlso oList.IsStatic Then cboLists.SelectedItem = oList
        Next oList
        If cboLists.SelectedIndex < 0 AndAlso cboLists.Items.Count > 0 Then cboLists.SelectedIndex = 0
        mbLoading = False
        Call ReloadSymbols()
    End Sub

    ''' <summary>Shows the list with that ID (when it is listed).</summary>
    Public Sub ShowList(ByVal sListID As String)
        For Each oList As CSymbolList In cboLists.Items
            If oList.ListID = sListID Then cboLists.SelectedItem = oList
        Next oList
    End Sub

    Private Sub cboLists_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboLists.SelectedIndexChanged
        If Not mbLoading Then Call ReloadSymbols()
    End Sub

    ''' <summary>The symbols of the list shown, each with its signals.</summary>
    Public Sub ReloadSymbols()
        Dim atSymbols() As modNSDataStorage.TypeSymbol = Nothing
        Dim nNumSymbols As Integer
        Dim oItem As ListViewItem
        lvSymbols.BeginUpdate()
        lvSymbols.Items.Clear()
        If Not SelectedList Is Nothing AndAlso SelectedList.GetSymbols(atSymbols, nNumSymbols) Then
            For nIndex As Integer = 0 To nNumSymbols - 1
                oItem = lvSymbols.Items.Add(atSymbols(nIndex).sSymbol)
                oItem.SubItems.AddRange(New String() {atSymbols(nIndex).sCountry, atSymbols(nIndex).sExchange, "", ""})
                Call ShowSignals(oItem)
            Next nIndex
        End If
        lvSymbols.EndUpdate()
        ' The analysis adds its symbols to the FocusList table, which All Analyzed lists: the scans tree shows its new count.
        Dim oAllAnalyzed As CSymbolList = If(ctlScans.IsInitialized, DordaZa.modMain.goSymbolListManager.FindListByID(CSymbolListManager.ALL_ANALYZED_LIST_ID), Nothing)
        If oAllAnalyzed Is Nothing Then Exit Sub
        nNumSymbols = oAllAnalyzed.Count
        DordaZa.modMain.goSymbolListManager.UpdateAllAnalyzedList()
        If oAllAnalyzed.Count <> nNumSymbols Then Call ReloadScans()
    End Sub

    ''' <summary>The row of sSymbol, or Nothing.</summary>
    Private Function FindRow(ByVal sSymbol As String) As ListViewItem
        For Each oItem As ListViewItem In lvSymbols.Items
            If StrComp(oItem.Text, sSymbol, CompareMethod.Text) = 0 Then Return oItem
        Next oItem
        Return Nothing
    End Function

    Public Function HasSymbol(ByVal sSymbol As String) As Boolean
        Return Not FindRow(sSymbol) Is Nothing
    End Function

    Public Sub RefreshRow(ByVal sSymbol As String)
        Dim oItem As ListViewItem = FindRow(sSymbol)
        If Not oItem Is Nothing Then Call ShowSignals(oItem)
    End Sub

    ''' <summary>The row's signal and its date, as the analysis stores them in the profile's FocusList table (main period's fields).</summary>
    Private Sub ShowSignals(ByVal oItem As ListViewItem)
        Dim oDB As dao.Database = goGlobals.gdbProfile
        Dim oQuery As dao.QueryDef
        Dim oRS As dao.Recordset
        Dim sField As String
        If oDB Is Nothing OrElse Not DAOTableExists(oDB, "FocusList") Then Exit Sub
        sField = CPeriod.FieldPrefix(goGlobals.MainPeriodicity, goGlobals.MainCompression) & "SIG"
        oQuery = oDB.CreateQueryDef("", "PARAMETERS [parSymbol] Text; SELECT * FROM [FocusList] WHERE [Symbol] = [parSymbol]")
        oQuery.Parameters("parSymbol").Value = oItem.Text
        oRS = oQuery.OpenRecordset(dao.RecordsetTypeEnum.dbOpenSnapshot)
        If Not oRS.EOF Then
            If DAOFieldExists(oDB.TableDefs("FocusList"), sField) Then oItem.SubItems(COL_SIGNALS).Text = SignalText(ScreenForNull(oRS.Fields(sField).Value, ""))
            If DAOFieldExists(oDB.TableDefs("FocusList"), "SigRunDate") Then oItem.SubItems(COL_SIGNALS_DATE).Text = CStr(ScreenForNull(oRS.Fields("SigRunDate").Value, ""))
        End If
        oRS.Close()
    End Sub

    ''' <summary>
    ''' A stored signal (MaskSignal's id, modSignals' ID_ constants) by the name modSignals gives it: the entry and exit
    ''' orders by SigOrderName, the others by their constant's name; no signal (ID_NOSIG) and an empty field show empty.
    ''' </summary>
    Private Shared Function SignalText(ByVal vSig As Object) As String
        If Not IsNumeric(vSig) Then Return ""
        Select Case CInt(vSig)
            Case ID_LONG : Return TL("Long")
            Case ID_SHORT : Return TL("Short")
            Case ID_XLONG : Return SigOrderName(SIG_ORDER_EXIT_LONG)
            Case ID_XSHORT : Return SigOrderName(SIG_ORDER_EXIT_SHORT)
            Case ID_ENTER_LONG : Return SigOrderName(SIG_ORDER_ENTER_LONG)
            Case ID_ENTER_SHORT : Return SigOrderName(SIG_ORDER_ENTER_SHORT)
            Case ID_EXIT : Return TL("Exit")
            Case ID_IN_LONG : Return TL("In Long")
            Case ID_IN_SHORT : Return TL("In Short")
            Case ID_DASH : Return "-"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>The time of the signals shown; none (Nothing) when a profile opens.</summary>
    Public Sub SetDateOfSignals(ByVal dDate As Date)
        lblSignals.Text = If(dDate = Nothing, "", TL("Signals of %1", CStr(dDate)))
    End Sub

    ''' <summary>The selected symbol, or "".</summary>
    Public ReadOnly Property SelectedSymbol() As String
        Get
            If lvSymbols.SelectedItems.Count = 0 Then Return ""
            Return lvSymbols.SelectedItems(0).Text
        End Get
    End Property

    ''' <summary>Selects the symbol nStep rows away from the selected one and asks for its chart.</summary>
    Public Sub MoveSelection(ByVal nStep As Integer)
        Dim nIndex As Integer
        If lvSymbols.Items.Count = 0 Then Exit Sub
        If lvSymbols.SelectedIndices.Count > 0 Then nIndex = lvSymbols.SelectedIndices(0) + nStep
        nIndex = Math.Max(0, Math.Min(lvSymbols.Items.Count - 1, nIndex))
        lvSymbols.Items(nIndex).Selected = True
        lvSymbols.Items(nIndex).EnsureVisible()
        Call QueueChart()
    End Sub

    ''' <summary>Asks for the selected symbol's chart (the chart window opens it from the command queue).</summary>
    Private Sub QueueChart()
        If Len(SelectedSymbol) = 0 Then Exit Sub
        goOTProcessCallback.CmdRequest(enuCommandId.enuFL_SetQuickChart, SelectedSymbol, enuProcessRequire.PROCESS_APPMESSAGE)
    End Sub

    Private Sub lvSymbols_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles lvSymbols.DoubleClick
        Call QueueChart()
    End Sub

    Private Sub lvSymbols_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles lvSymbols.KeyDown
        If e.KeyCode = Keys.Enter Then
            Call QueueChart()
            e.Handled = True
        End If
    End Sub

    Private Sub cmdAddSymbol_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdAddSymbol.Click
        Dim sStack As String = String.Empty
        Try
            goOTProcessCallback.AddNewSymbol(enuSymbolType.enuStock, "", "US", "")
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try
    End Sub

    ''' <summary>A list added, renamed, deleted or recalculated in the scans control shows here too.</summary>
    Private Sub ctlScans_ListsChanged(ByVal sListID As String) Handles ctlScans.ListAdded, ctlScans.ListDeleted, ctlScans.ListRenamed, ctlScans.ListRecalculated
        Call LoadLists()
    End Sub

    Private Sub ctlScans_ListSelected(ByVal sListID As String) Handles ctlScans.ListSelected
        Call ShowList(sListID)
    End Sub

    ''' <summary>A static list's count, which the scans control asks for as it shows the list: the symbols the list holds.</summary>
    Private Sub ctlScans_UpdateSymbolCount(ByVal sListID As String) Handles ctlScans.UpdateSymbolCount
        Dim atSymbols() As modNSDataStorage.TypeSymbol = Nothing
        Dim nNumSymbols As Integer
        Dim oList As CSymbolList = DordaZa.modMain.goSymbolListManager.FindListByID(sListID)
        If Not oList Is Nothing AndAlso oList.GetSymbols(atSymbols, nNumSymbols) Then ctlScans.UpdateListCount(sListID, nNumSymbols)
    End Sub

    ''' <summary>The scans control's messages (Delete List's question, compile errors, refusals) show here; the user's answer goes back in nResult.</summary>
    Private Sub ctlScans_MessageBox(ByVal sMessage As String, ByVal nButtons As Integer, ByVal sTitle As String, ByRef nResult As Integer) Handles ctlScans.MessageBox
        nResult = MsgBox(sMessage, CType(nButtons, MsgBoxStyle), sTitle)
    End Sub

End Class
