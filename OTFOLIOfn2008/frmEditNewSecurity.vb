' A dialog for adding securities one at a time to a folio's holdings, with a target allocation
' percent for each. The caller must call Initialize before showing it, since every other method
' relies on the fields it sets. Pressing Enter in either text box runs the same path as the Save
' button: load the typed symbol into the shared goSymbol, check it with ValidateInput, then
' SaveSecurity. Save then closes the dialog, while Enter leaves it open. SaveSecurity writes
' through moFolioFN, refreshes the owning frmFolioView and grid, and resets the inputs for the
' next entry.
Imports System.Data
Imports VB = Microsoft.VisualBasic
Imports C1.Win.C1TrueDBGrid
Imports AlbeTix

Friend Class frmEditNewSecurity
    Inherits frmBase

    ''' <summary>
    ''' Supplies the limits, current allocation, duplicate check and holding insert that validation
    ''' and saving use.
    ''' </summary>
    Private moFolioFN As CFOLIOfn
    Private msAccountNumber As String
    Private msFolioNumber As String
    Private msFolioName As String
    Private mdtFolioHoldings As DataTable
    Private moManager As frmFolioView
    ''' <summary>
    ''' This is 100 minus the account's allocated percent, recomputed by UpdateAllocationStats after
    ''' Initialize and after each save.
    ''' </summary>
    Private mfAvailableAlloc As Single 'available allocation percent
    ''' <summary>
    ''' The caller's grid, refreshed after each added holding so it shows the new row.
    ''' </summary>
    Private moGrid As C1.Win.C1TrueDBGrid.C1TrueDBGrid

    ''' <summary>
    ''' Every visible caption and tooltip goes through TL, so new controls need an entry here to be
    ''' translated.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Add Security")
        fraAssetInfo.Text = TL("Asset Information")
        fraSecurityInfo.Text = TL("Security Information")
        lblCurrentAssets.Text = TL("Assets Available (%):")
        lblSymbol.Text = TL("Symbol:")
        lblTargetAllocation.Text = TL("Target Allocation (%):")
        cmdClose.Text = TL("&Close")
        cmdSave.Text = TL("&Save")
        Me.ttMain.SetToolTip(lblCurrentAssets, TL("Current percentage of assets available."))
        Me.ttMain.SetToolTip(lblAssetsAvail, TL("Current percentage of assets available."))
        Me.ttMain.SetToolTip(lblSymbol, TL("Symbol to add."))
        Me.ttMain.SetToolTip(txtSymbol, TL("Symbol to add."))
        Me.ttMain.SetToolTip(lblTargetAllocation, TL("Target allocation for security."))
        Me.ttMain.SetToolTip(txtTargetPercent, TL("Target allocation for security."))
        Me.ttMain.SetToolTip(cmdClose, TL("Close the form."))
        Me.ttMain.SetToolTip(cmdSave, TL("Save entered security then close the form."))
    End Sub

    Private Sub frmEditNewSecurity_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim sNativeInfo As String = String.Empty

        Try
            ' Puts the caret in the symbol box so the user can type straight away.
            txtSymbol.Select()

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            ' The filter runs before this handler, so sNativeInfo holds whatever
            ' FilterNativeException left in it. Exceptions the filter rejects are not caught here.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)

        End Try
    End Sub

    Private Sub txtSymbol_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles txtSymbol.KeyDown
        Dim sNativeInfo As String = String.Empty
        Dim sSymbol As String

        Try
            sSymbol = Trim(txtSymbol.Text.ToUpper)
            ' Pressing Enter saves and keeps the dialog open for the next symbol. Only cmdSave
            ' closes it. The text is upper-cased and trimmed here.
            If eventArgs.KeyCode = System.Windows.Forms.Keys.Enter And Len(sSymbol) > 0 Then
                ' ValidateInput checks goSymbol.FieldExists("Symbol", ...), so goSymbol must be
                ' loaded with the typed symbol before that call.
                goSymbol.Initialize(sSymbol, "", "", enuSymbolType.SingleSecurity)
                If ValidateInput(goSymbol) Then
                    SaveSecurity(sSymbol)
                End If
            End If

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)

        End Try
    End Sub

    Private Sub txtTargetPercent_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles txtTargetPercent.KeyDown
        Dim sNativeInfo As String = String.Empty
        Dim sSymbol As String

        Try
            ' The symbol is read from txtSymbol, not from this box, so Enter here saves the symbol
            ' and target currently shown.
            sSymbol = Trim(txtSymbol.Text.ToUpper)
            If eventArgs.KeyCode = System.Windows.Forms.Keys.Enter And Len(sSymbol) > 0 Then
                goSymbol.Initialize(sSymbol, "", "", enuSymbolType.SingleSecurity)
                If ValidateInput(goSymbol) Then
                    SaveSecurity(sSymbol)
                End If
            End If

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)

        End Try
    End Sub

    Private Sub cmdSave_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSave.Click
        Dim sNativeInfo As String = String.Empty
        Dim sSymbol As String
        Dim dvFolioHoldings As DataView

        Try
            dvFolioHoldings = New DataView(mdtFolioHoldings)

            sSymbol = Trim(txtSymbol.Text.ToUpper)
            ' An empty symbol on Save is not an error. The dialog just closes with OK, so the user
            ' can finish after adding symbols with Enter.
            If Len(sSymbol) > 0 Then
                goSymbol.Initialize(sSymbol, "", "", enuSymbolType.SingleSecurity)
                If ValidateInput(goSymbol) Then
                    SaveSecurity(sSymbol)
                    ' The dialog closes only when validation passed. On failure the message box
                    ' has been shown and the form stays open for correction.
                    Me.DialogResult = System.Windows.Forms.DialogResult.OK
                    Me.Close()
                End If
            Else
                Me.DialogResult = System.Windows.Forms.DialogResult.OK
                Me.Close()
            End If

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)

        End Try
    End Sub

    Private Sub cmdClose_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdClose.Click
        Dim sNativeInfo As String = String.Empty

        Try
            Me.Close()

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)

        End Try
    End Sub

    ''' <summary>
    ''' Stores the context first, because UpdateAllocationStats and DefaultTarget both go through
    ''' moFolioFN.
    ''' </summary>
    Public Sub Initialize(ByVal sAccountNumber As String, ByVal sFolioNumber As String, ByVal sFolioName As String, ByVal oManager As frmFolioView, ByVal oFolioFN As CFOLIOfn, ByVal dtFolioHoldings As DataTable, ByVal oGrid As C1TrueDBGrid)
        moFolioFN = oFolioFN
        moManager = oManager
        msAccountNumber = sAccountNumber
        msFolioNumber = sFolioNumber
        msFolioName = sFolioName
        mdtFolioHoldings = dtFolioHoldings
        moGrid = oGrid

        UpdateAllocationStats(msAccountNumber)
        txtTargetPercent.Text = FormatNumber(moFolioFN.DefaultTarget, 2)

    End Sub

    Private Sub UpdateAllocationStats(ByVal sAccountNumber As String)
        ' For example, PercentageAllocated returning 72.5 gives 27.5, shown as "27.50 %".
        mfAvailableAlloc = 100 - moFolioFN.PercentageAllocated(sAccountNumber)
        lblAssetsAvail.Text = FormatNumber(mfAvailableAlloc, 2) & " %"
    End Sub

    ''' <summary>
    ''' Checks run in order and only the first failure is reported. Any failing branch shows a
    ''' message and falls through to the default return value of False.
    ''' </summary>
    Private Function ValidateInput(ByVal oSymbol As INSSymbol) As Boolean
        Dim sSymbol As String
        Dim nMsgAns As MsgBoxResult

        sSymbol = Trim(txtSymbol.Text)
        ' Uses >=, so with a limit of 50 and 50 active securities the new one is refused before
        ' any other check.
        If moFolioFN.ActiveSecurities(msAccountNumber, msFolioNumber) >= moFolioFN.FolioSymbolLimit Then
            MsgBox(TL("Adding this new position for '%1' would take you over the symbol limit of %2.", sSymbol, moFolioFN.FolioSymbolLimit) & vbNewLine & _
                                        TL("Please remove some holdings before adding new ones."), MsgBoxStyle.Information, TL("Security Limit Reached"))
        ElseIf Len(sSymbol) = 0 Then
            MsgBox(TL("There is no symbol.  Please enter a symbol."), MsgBoxStyle.Information, TL("Missing Symbol"))
        ElseIf Not oSymbol.FieldExists("Symbol", enuFieldType.StringType) Then
            MsgBox(TL("The symbol you are trying to enter is not in the symbols database.") & vbNewLine & _
                                TL("Please enter a symbol that can be found in the symbols database."), MsgBoxStyle.Information, TL("Missing Symbol"))
        ElseIf moFolioFN.HoldingExists(msAccountNumber, msFolioNumber, sSymbol) Then
            MsgBox(TL("You already have this symbol in your holdings. It cannot be re-added."), MsgBoxStyle.Information, TL("Duplicate Symbol"))
        ElseIf Not IsNumeric(txtTargetPercent.Text) Then
            MsgBox(TL("The Target Percent is not valid.  Please re-enter."), MsgBoxStyle.Information, TL("Invalid Target Percent"))
        ElseIf CSng(txtTargetPercent.Text) = 0 Then
            MsgBox(TL("The Target Percent has not been set.  Please enter."), MsgBoxStyle.Information, TL("Invalid Target Percent"))
        ElseIf CSng(txtTargetPercent.Text) > 100 Then
            MsgBox(TL("The Target Percent is greater then %1%.  Please re-enter.", 100), MsgBoxStyle.Information, TL("Invalid Target Percent"))
        ElseIf moFolioFN.PercentageAllocated(msAccountNumber) + CSng(txtTargetPercent.Text) > 100 Then
            nMsgAns = MsgBox(TL("With this new position for '%1' it would take your Total Allocation for all folios over %2%.", sSymbol, 100) & vbNewLine & _
                    TL("You cannot place an order when Total Allocation exceeds %1%.", 100) & vbNewLine & _
                     TL("Are you sure you wish to add this security?"), MsgBoxStyle.YesNo + MsgBoxStyle.Information, "Over Total Allocation")
            ' Answering Yes accepts the over-allocation, and No rejects the entry like any other
            ' failure.
            Return (nMsgAns = MsgBoxResult.Yes)
        Else
            Return True
        End If

    End Function

    Private Sub SaveSecurity(ByVal sSymbol As String)
        Dim sTarget As String
        Dim fTargetPercent As Single

        sTarget = txtTargetPercent.Text
        ' Conversion is safe here only because ValidateInput already confirmed the text is
        ' numeric.
        fTargetPercent = CSng(sTarget)

        'add symbol
        moFolioFN.AddFolioHolding(msAccountNumber, msFolioNumber, sSymbol, goSymbol.GetString("Name"), CFOLIOfn.enuFolioActions.enuBuy, fTargetPercent, #1/1/1970#)

        ' Refreshes the manager's data before the allocation stats are recomputed, so the label
        ' reflects the holding just added.
        moManager.UpdateData(False, False, True)
        ' Lowers the "assets available" figure by the target just saved, ready for the next entry.
        UpdateAllocationStats(msAccountNumber)
        txtSymbol.Text = ""
        ' Resets to the default target, not the last value entered, so each new symbol starts from
        ' the same default.
        txtTargetPercent.Text = FormatNumber(moFolioFN.DefaultTarget, 2)
        txtSymbol.Focus()
        moGrid.Refresh()
        ' Runs last, after the grid refresh, to update the manager's allocation for this account
        ' and folio.
        moManager.UpdateAllocation(msAccountNumber, msFolioNumber)

    End Sub

End Class
