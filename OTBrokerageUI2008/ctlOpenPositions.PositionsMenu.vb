Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTBrokerageUtility2008

''' <summary>
''' The positions menu's "Close All Positions" and "Remove Position", which raise OnCloseAllPositions
''' and OnPositionRemoved for the host (the broker) to act on.
''' </summary>
Partial Friend Class ctlOpenPositions

    ''' <summary>
    ''' These two items are created with the control, but nothing is placed in mnuPositions until
    ''' OnLoad runs.
    ''' </summary>
    Private WithEvents mnuPositionsCloseAll As New MenuItem
    Private WithEvents mnuPositionsRemove As New MenuItem

    ''' <summary>
    ''' OnLoad adds both items each time it runs, after the base load. Their captions pass through
    ''' TL.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        mnuPositionsCloseAll.Text = TL("Close All Positions")
        mnuPositionsRemove.Text = TL("Remove Position")
        mnuPositions.MenuItems.Add(mnuPositionsCloseAll)
        mnuPositions.MenuItems.Add(mnuPositionsRemove)
    End Sub

    Private Sub mnuPositionsCloseAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPositionsCloseAll.Click
        RaiseEvent OnCloseAllPositions()
    End Sub

    ''' <summary>
    ''' Rebuilds the selected position from its row as a new CPosition that holds only the
    ''' identifying fields. It raises OnPositionRemoved with bHistorical False and bConfirm True, so
    ''' the host makes the removal.
    ''' </summary>
    Private Sub mnuPositionsRemove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPositionsRemove.Click
        Dim nIndex As Integer
        Dim oPosition As IPosition

        ' With no row selected, the user gets a message and no event is raised.
        If Not HasSelectedPosition() Then
            MsgBox(TL("Select a position to remove."), MsgBoxStyle.Information, TL("Remove Position"))
            Exit Sub
        End If
        ' The first selected grid row's number is used directly as the index into mdvPositions, so
        ' the grid must list rows in the same order as that view.
        nIndex = tdbOpenPositions.SelectedRows(0)
        oPosition = New CPosition
        oPosition.Symbol = CStr(mdvPositions(nIndex).Item("Symbol"))
        oPosition.Country = CStr(mdvPositions(nIndex).Item("Country"))
        oPosition.Exchange = CStr(mdvPositions(nIndex).Item("Exchange"))
        oPosition.SymbolType = CInt(mdvPositions(nIndex).Item("SymbolType"))
        oPosition.AccountName = CStr(mdvPositions(nIndex).Item("Account Name"))
        oPosition.EntryDate = CDate(mdvPositions(nIndex).Item("Entry Date"))
        oPosition.EntryPrice = CDbl(mdvPositions(nIndex).Item("Entry Price"))
        RaiseEvent OnPositionRemoved(oPosition, False, True)
    End Sub

End Class
