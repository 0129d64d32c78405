Option Strict Off
Option Explicit On

Imports C1.Win.C1TrueDBGrid

''' <summary>
''' The FOLIOfn manager window: the user's folios, their holdings and target allocations, kept on the
''' FOLIOfn site (CFOLIOfn). Settings in the program's INI, section "FOLIOfn": SiteURL, UserID,
''' Password, DefaultTarget, FolioSymbolLimit.
''' </summary>
Friend Class frmFolioView
    Inherits AlbeTix.frmBase

    ''' <summary>
    ''' Shows the folios of one FOLIOfn sign-in in a drop-down list, the selected folio's holdings
    ''' in a grid and its allocation in a label, all read from one CFOLIOfn object that Initialize
    ''' creates from the INI section named here and Shutdown disposes. UpdateData is the one refresh
    ''' path: it rebuilds the list, the filtered holdings view and the label from that object's
    ''' Folios and Holdings tables, and choosing another folio refilters the holdings. The position
    ''' queries read the whole Holdings table, not just the folio on show. Initialize must run
    ''' first, as the other members read the CFOLIOfn object it creates.
    ''' </summary>
    Private Const INI_SECTION As String = "FOLIOfn"

    Private moFolioFN As CFOLIOfn
    Private cboFolios As New ComboBox
    Private WithEvents grdHoldings As New C1TrueDBGrid
    Private lblAllocated As New Label
    Private WithEvents cmdNewFolio As New Button
    Private WithEvents cmdAddSecurity As New Button
    Private WithEvents cmdSave As New Button
    Private mdvHoldings As DataView

    ''' <summary>
    ''' Lays out the controls at fixed pixel positions in a 560 by 400 window; the list is not
    ''' declared WithEvents, so its selection handler is attached here by hand.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.Size = New Size(560, 400)
        cboFolios.SetBounds(8, 8, 260, 21)
        cboFolios.DropDownStyle = ComboBoxStyle.DropDownList
        lblAllocated.SetBounds(280, 8, 260, 21)
        grdHoldings.SetBounds(8, 36, 530, 280)
        cmdNewFolio.SetBounds(8, 324, 100, 25)
        cmdAddSecurity.SetBounds(116, 324, 100, 25)
        cmdSave.SetBounds(224, 324, 100, 25)
        Me.Controls.AddRange(New Control() {cboFolios, lblAllocated, grdHoldings, cmdNewFolio, cmdAddSecurity, cmdSave})
        AddHandler cboFolios.SelectedIndexChanged, AddressOf cboFolios_SelectedIndexChanged
    End Sub

    Protected Overrides Sub TranslateForm()
        Me.Text = TL("FOLIOfn Manager")
        cmdNewFolio.Text = TL("&New Folio")
        cmdAddSecurity.Text = TL("&Add Security")
        cmdSave.Text = TL("&Save")
    End Sub

    ''' <summary>Signs in to the site and shows the folios. False when the site cannot be read.</summary>
    Public Function Initialize(ByVal nParentFormHandle As Integer, ByVal bShow As Boolean) As Boolean
        Dim oIni As New CIni(gsINIPath, "INI")

        moFolioFN = New CFOLIOfn(oIni.LoadData(INI_SECTION, "SiteURL", "http://localhost:8765/folio"), _
            oIni.LoadData(INI_SECTION, "DefaultTarget", 0.0!), oIni.LoadData(INI_SECTION, "FolioSymbolLimit", 0))
        ' A failed sign-in or read returns False before anything is filled or shown; the object
        ' stays assigned, so Shutdown still disposes it.
        If Not moFolioFN.Load(oIni.LoadData(INI_SECTION, "UserID", ""), oIni.LoadData(INI_SECTION, "Password", "")) Then Return False

        UpdateData(True, True, True)
        If bShow Then Me.Show()
        Return True
    End Function

    Public Sub Shutdown()
        If moFolioFN IsNot Nothing Then moFolioFN.Dispose()
        moFolioFN = Nothing
        Me.Close()
    End Sub

    ''' <summary>
    ''' Nothing while no folio is chosen; otherwise the row behind the list entry, since the list is
    ''' bound to a DataView of Folios.
    ''' </summary>
    Private ReadOnly Property SelectedFolio() As DataRowView
        Get
            Return TryCast(cboFolios.SelectedItem, DataRowView)
        End Get
    End Property

    ''' <summary>Refills the folio list, the holdings grid and the allocation label as asked.</summary>
    Public Sub UpdateData(ByVal bFolios As Boolean, ByVal bHoldings As Boolean, ByVal bAllocation As Boolean)
        ' Folios are bound first so that SelectedFolio already refers to the new list when the
        ' holdings filter and the label are built below.
        If bFolios Then
            cboFolios.DataSource = New DataView(moFolioFN.Folios)
            cboFolios.DisplayMember = "FolioName"
        End If
        If bHoldings Then
            mdvHoldings = New DataView(moFolioFN.Holdings)
            If SelectedFolio IsNot Nothing Then
                ' Single quotes are doubled for the filter expression, so a folio number O'1
                ' becomes 'O''1'. Without a selected folio the view stays unfiltered and shows
                ' every holding.
                mdvHoldings.RowFilter = "AccountNumber = '" & Replace(SelectedFolio("AccountNumber"), "'", "''") & "' AND FolioNumber = '" & Replace(SelectedFolio("FolioNumber"), "'", "''") & "'"
            End If
            grdHoldings.DataSource = mdvHoldings
        End If
        If bAllocation AndAlso SelectedFolio IsNot Nothing Then UpdateAllocation(SelectedFolio("AccountNumber"), SelectedFolio("FolioNumber"))
    End Sub

    Public Sub UpdateAllocation(ByVal sAccountNumber As String, ByVal sFolioNumber As String)
        ' The percentage covers the whole account across its folios and shows two decimals (37.5
        ' becomes 37.50); the security count is for this folio alone, set against the configured
        ' symbol limit.
        lblAllocated.Text = TL("Allocated: %1 %", FormatNumber(moFolioFN.PercentageAllocated(sAccountNumber), 2)) & "  " & _
            TL("Securities: %1 of %2", moFolioFN.ActiveSecurities(sAccountNumber, sFolioNumber), moFolioFN.FolioSymbolLimit)
    End Sub

    ''' <summary>The position the folios hold in the symbol (buy, sell, held long), else NoPosition.</summary>
    Public Function SetSecurityPosition(ByVal sSymbol As String, ByVal nOldPosition As enuOrderTransactions) As enuOrderTransactions
        ' Searches every folio's holdings in table order, ignoring case, and answers from the
        ' first matching row.
        For Each oRow As DataRow In moFolioFN.Holdings.Rows
            If String.Compare(CStr(oRow("Symbol")), sSymbol, True) = 0 Then Return PositionOf(oRow)
        Next
        Return enuOrderTransactions.NoPosition
    End Function

    ''' <summary>
    ''' Fills both arrays in step, one entry per holdings row of every folio, and returns the count;
    ''' with no holdings both become empty arrays and 0 is returned.
    ''' </summary>
    Public Function GetCurrentPositions(ByRef asSymbols() As String, ByRef anPositions() As enuOrderTransactions) As Integer
        Dim nCount As Integer = moFolioFN.Holdings.Rows.Count
        ReDim asSymbols(nCount - 1)
        ReDim anPositions(nCount - 1)
        For i As Integer = 0 To nCount - 1
            asSymbols(i) = CStr(moFolioFN.Holdings.Rows(i)("Symbol"))
            anPositions(i) = PositionOf(moFolioFN.Holdings.Rows(i))
        Next
        Return nCount
    End Function

    ''' <summary>
    ''' Any action other than buy or sell counts as a long holding.
    ''' </summary>
    Private Function PositionOf(ByVal oRow As DataRow) As enuOrderTransactions
        Select Case CType(oRow("Action"), CFOLIOfn.enuFolioActions)
            Case CFOLIOfn.enuFolioActions.enuBuy : Return enuOrderTransactions.enuOrderTransactionsBuy
            Case CFOLIOfn.enuFolioActions.enuSell : Return enuOrderTransactions.enuOrderTransactionsSell
            Case Else : Return enuOrderTransactions.enuOrderTransactionsInLong
        End Select
    End Function

    Private Sub cboFolios_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Changes raised before Initialize or after Shutdown are ignored; otherwise only the
        ' holdings and the label follow the new folio.
        If moFolioFN IsNot Nothing Then UpdateData(False, True, True)
    End Sub

    Private Sub grdHoldings_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles grdHoldings.DoubleClick
        Dim oSymbol As AlbeTix.INSSymbol
        ' The grid row indexes the filtered view, so it is checked against that view's count
        ' rather than the whole table.
        If mdvHoldings Is Nothing OrElse grdHoldings.Row < 0 OrElse grdHoldings.Row >= mdvHoldings.Count Then Exit Sub
        oSymbol = goSymbol
        oSymbol.Initialize(CStr(mdvHoldings(grdHoldings.Row)("Symbol")), "", "", enuSymbolType.SingleSecurity)
        goBrokerComm.PlotSecurity(oSymbol)
    End Sub

    Private Sub cmdNewFolio_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdNewFolio.Click
        Dim ofrm As New frmEditNewFolio
        Dim sFolioName As String = ""
        Dim sAccountNumber As String
        If SelectedFolio Is Nothing Then Exit Sub
        sAccountNumber = SelectedFolio("AccountNumber")
        ofrm.Initialize(moFolioFN.PercentageAllocated(sAccountNumber))
        If ofrm.ShowDialog(Me) = DialogResult.OK Then
            ofrm.GetValues(sFolioName)
            ' Values fill the table's columns in order; the folio number is the row count plus
            ' one, so with three folios listed the new one is numbered "4". This handler adds the
            ' row to the local table and does not call SaveFolio.
            moFolioFN.Folios.Rows.Add(sAccountNumber, CStr(moFolioFN.Folios.Rows.Count + 1), sFolioName)
            UpdateData(True, True, True)
        End If
    End Sub

    Private Sub cmdAddSecurity_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdAddSecurity.Click
        Dim ofrm As New frmEditNewSecurity
        If SelectedFolio Is Nothing Then Exit Sub
        ' The dialog gets the window, the site object, the holdings table and the grid; this
        ' handler itself refreshes nothing after the dialog closes.
        ofrm.Initialize(SelectedFolio("AccountNumber"), SelectedFolio("FolioNumber"), SelectedFolio("FolioName"), Me, moFolioFN, moFolioFN.Holdings, grdHoldings)
        ofrm.ShowDialog(Me)
    End Sub

    Private Sub cmdSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdSave.Click
        If SelectedFolio Is Nothing Then Exit Sub
        ' Only the selected folio is sent to the site; a refusal is reported in a message box.
        If Not moFolioFN.SaveFolio(SelectedFolio("AccountNumber"), SelectedFolio("FolioNumber")) Then
            MsgBox(TL("The folio could not be saved on the FOLIOfn site."), MsgBoxStyle.Exclamation, Me.Text)
        End If
    End Sub

End Class
