Option Explicit On

Imports AlbeTix

''' <summary>
''' The fulcrum list (CFulcrumManager.ShowFulcrumList): one row a fulcrum of the broker. Edit,
''' Delete, Delete All Expired and a double click (open the symbol's chart) go back to the manager
''' as events. Built in code.
''' </summary>
Friend Class frmFulcrumList
    Inherits System.Windows.Forms.Form

    Friend Class GridClickEventArgs
        Inherits EventArgs
        Public sSymbol As String
        Public sCountry As String
        Public sExchange As String
        Public nSymbolType As enuSymbolType
        Public nPeriodicity As enuPeriodicity
        Public nCompression As Short
    End Class

    Friend Event OnDeleteFulcrum(ByVal nFulcrumID As Integer)
    Friend Event OnDeleteAllFulcrums(ByVal bExpired As Boolean)
    Friend Event OnEditFulcrum(ByVal nFulcrumID As Integer)
    Friend Event OnGridDoubleClick(ByVal sender As Object, ByVal e As GridClickEventArgs)

    ''' <summary>
    ''' Only the Edit and Delete buttons read the selection, and MultiSelect is off below, so at
    ''' most one row is ever acted on.
    ''' </summary>
    Private WithEvents lvwFulcrums As New ListView
    Private WithEvents cmdEdit As New Button
    Private WithEvents cmdDelete As New Button
    Private WithEvents cmdDeleteAll As New Button
    Private WithEvents cmdClose As New Button
    ''' <summary>
    ''' The collection handed to Initialize, kept by reference. The double click looks a fulcrum up
    ''' in it by the row's Integer ID, so a fulcrum is found only when its key equals that ID.
    ''' </summary>
    Private mcolFulcrums As SortedList
    ''' <summary>
    ''' Set by Shutdown so that FormClosing lets the close go through instead of turning it into a
    ''' hide.
    ''' </summary>
    Private mbShutdown As Boolean

    Public Sub New()
        Me.Text = TL("Fulcrums")
        Me.ClientSize = New Size(640, 300)
        Me.ShowInTaskbar = False
        Dim oButtons As New FlowLayoutPanel
        oButtons.Dock = DockStyle.Bottom
        oButtons.Height = 34
        cmdEdit.Text = TL("Edit")
        cmdDelete.Text = TL("Delete")
        cmdDeleteAll.Text = TL("Delete Expired")
        cmdDeleteAll.Width = 100
        cmdClose.Text = TL("Close")
        oButtons.Controls.AddRange(New Control() {cmdEdit, cmdDelete, cmdDeleteAll, cmdClose})
        With lvwFulcrums
            .Dock = DockStyle.Fill
            .View = View.Details
            .FullRowSelect = True
            .MultiSelect = False
            .HideSelection = False
            ' Eight columns. They are filled in order by the item text and the seven subitems that
            ' FillItem adds.
            For Each sColumn As String In New String() {"ID", "Symbol", "Account", "State", "Level", "Trade Plan", "Activated", "Expired"}
                .Columns.Add(TL(sColumn), 75)
            Next
        End With
        ' The list is added before the button panel, so the panel is docked first and the filled
        ' list takes only the space left above it.
        Me.Controls.Add(lvwFulcrums)
        Me.Controls.Add(oButtons)
    End Sub

    ''' <summary>
    ''' Rebuilds every row from the collection's values, in the SortedList's key order. Nothing
    ''' leaves the list empty, and the later double clicks then do nothing.
    ''' </summary>
    Friend Sub Initialize(ByVal colFulcrums As SortedList, ByVal nParentHandle As Integer)
        mcolFulcrums = colFulcrums
        lvwFulcrums.Items.Clear()
        If colFulcrums Is Nothing Then Exit Sub
        For Each oFulcrum As IFulcrum In colFulcrums.Values
            AddFulcrum(oFulcrum)
        Next
    End Sub

    ''' <summary>
    ''' The only path that really closes the form; without the flag, FormClosing would hide it
    ''' instead.
    ''' </summary>
    Friend Sub Shutdown()
        mbShutdown = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Compares each row's Tag with the ID in a linear scan. It returns Nothing when no row
    ''' matches, which UpdateFulcrum treats as a new fulcrum and RemoveFulcrum as nothing to remove.
    ''' </summary>
    Private Function FindItem(ByVal nFulcrumID As Integer) As ListViewItem
        For Each oItem As ListViewItem In lvwFulcrums.Items
            If CInt(oItem.Tag) = nFulcrumID Then Return oItem
        Next
        Return Nothing
    End Function

    Private Shared Sub FillItem(ByVal oItem As ListViewItem, ByVal oFulcrum As IFulcrum)
        ' Clearing first lets UpdateFulcrum refill an existing row without the new cells piling up
        ' behind the old ones.
        oItem.SubItems.Clear()
        oItem.Text = CStr(oFulcrum.FulcrumID)
        ' The ID is kept as an Integer in the Tag; FindItem and SelectedID read it back with CInt.
        oItem.Tag = oFulcrum.FulcrumID
        oItem.SubItems.Add(oFulcrum.Symbol)
        oItem.SubItems.Add(oFulcrum.AccountName)
        oItem.SubItems.Add(oFulcrum.State.ToString)
        oItem.SubItems.Add(CStr(oFulcrum.FulcrumLevel))
        oItem.SubItems.Add(oFulcrum.TradePlan)
        oItem.SubItems.Add(oFulcrum.DateActivated.ToString)
        ' A DateExpired equal to Nothing, the type's default value, shows as an empty cell.
        oItem.SubItems.Add(If(oFulcrum.DateExpired = Nothing, "", oFulcrum.DateExpired.ToString))
    End Sub

    Friend Sub AddFulcrum(ByVal oFulcrum As IFulcrum)
        Dim oItem As New ListViewItem
        FillItem(oItem, oFulcrum)
        lvwFulcrums.Items.Add(oItem)
    End Sub

    Friend Sub UpdateFulcrum(ByVal oFulcrum As IFulcrum)
        Dim oItem As ListViewItem = FindItem(oFulcrum.FulcrumID)
        If oItem Is Nothing Then
            AddFulcrum(oFulcrum)
        Else
            FillItem(oItem, oFulcrum)
        End If
    End Sub

    Friend Sub RemoveFulcrum(ByVal nFulcrumID As Integer)
        Dim oItem As ListViewItem = FindItem(nFulcrumID)
        If oItem IsNot Nothing Then lvwFulcrums.Items.Remove(oItem)
    End Sub

    Friend Sub ClearFulcrums()
        lvwFulcrums.Items.Clear()
    End Sub

    ''' <summary>
    ''' Returns -1 when no row is selected. The callers act only on a result of zero or more.
    ''' </summary>
    Private Function SelectedID() As Integer
        If lvwFulcrums.SelectedItems.Count = 0 Then Return -1
        Return CInt(lvwFulcrums.SelectedItems(0).Tag)
    End Function

    Private Sub cmdEdit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdEdit.Click
        If SelectedID() >= 0 Then RaiseEvent OnEditFulcrum(SelectedID())
    End Sub

    Private Sub cmdDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdDelete.Click
        If SelectedID() >= 0 Then RaiseEvent OnDeleteFulcrum(SelectedID())
    End Sub

    Private Sub cmdDeleteAll_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdDeleteAll.Click
        ' Needs no selection. The argument is always True, so only expired fulcrums are asked for.
        RaiseEvent OnDeleteAllFulcrums(True)
    End Sub

    Private Sub cmdClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdClose.Click
        ' Hiding keeps the form and its rows for the next time it is shown.
        Me.Hide()
    End Sub

    Private Sub lvwFulcrums_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles lvwFulcrums.DoubleClick
        Dim nID As Integer = SelectedID()
        ' Exits when there is no selection, no collection, or the row's ID is no longer a key,
        ' since rows and collection are updated separately.
        If nID < 0 OrElse mcolFulcrums Is Nothing OrElse Not mcolFulcrums.Contains(nID) Then Exit Sub
        Dim oFulcrum As IFulcrum = CType(mcolFulcrums(nID), IFulcrum)
        Dim oArgs As New GridClickEventArgs
        With oArgs
            .sSymbol = oFulcrum.Symbol
            .sCountry = oFulcrum.Country
            .sExchange = oFulcrum.Exchange
            .nSymbolType = oFulcrum.SymbolType
            .nPeriodicity = oFulcrum.Periodicity
            .nCompression = oFulcrum.Compression
        End With
        RaiseEvent OnGridDoubleClick(Me, oArgs)
    End Sub

    ''' <summary>The list lives as long as the manager: closing it by the user only hides it.</summary>
    Private Sub frmFulcrumList_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' Only a close by the user becomes a hide; closes for other reasons, and any close after
        ' Shutdown, proceed.
        If Not mbShutdown AndAlso e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Me.Hide()
        End If
    End Sub

End Class
