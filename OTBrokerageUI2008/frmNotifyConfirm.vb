Option Strict Off
Option Explicit On

''' <summary>
''' The order notifications of a broker: open ones wait for the user's acknowledgement
''' (OnNotificationAcknowledged), acknowledged ones are listed as history.
''' </summary>
Public Class frmNotifyConfirm
    Inherits frmBase

    ''' <summary>
    ''' Raised once for each selected open notification. The form does not move the item itself; the
    ''' lists change only through AddNotification and RemoveNotification.
    ''' </summary>
    Public Event OnNotificationAcknowledged(ByVal oNotification As IOrderNotification)
    ''' <summary>A notification was double-clicked: show its symbol's chart.</summary>
    Public Event OnReplaceChart(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)

    Friend WithEvents lvwOpen As New ListView
    Friend WithEvents lvwHistory As New ListView
    Friend WithEvents cmdAcknowledge As New Button
    Friend WithEvents cmdClose As New Button

    Public Sub New()
        MyBase.New()
        Text = TL("Notifications")
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Drawing.Size(560, 380)
        Dim lblOpen As New Label With {.Text = TL("Open notifications:")}
        Dim lblHistory As New Label With {.Text = TL("Acknowledged notifications:")}
        lblOpen.SetBounds(12, 8, 300, 18)
        lvwOpen.SetBounds(12, 28, 536, 140)
        lblHistory.SetBounds(12, 176, 300, 18)
        lvwHistory.SetBounds(12, 196, 536, 140)
        ' Both lists get the same five columns, so the row AddNotification builds fits either
        ' list.
        For Each lvw As ListView In New ListView() {lvwOpen, lvwHistory}
            lvw.View = View.Details
            lvw.FullRowSelect = True
            lvw.HideSelection = False
            lvw.Columns.Add(TL("Account"), 90)
            lvw.Columns.Add(TL("Symbol"), 70)
            lvw.Columns.Add(TL("Date"), 120)
            lvw.Columns.Add(TL("Profit Stop"), 90)
            lvw.Columns.Add(TL("Loss Stop"), 90)
        Next
        cmdAcknowledge.Text = TL("Acknowledge")
        cmdAcknowledge.SetBounds(380, 344, 80, 26)
        cmdClose.Text = TL("Close")
        cmdClose.SetBounds(468, 344, 80, 26)
        ' No Accept or Cancel button is set; the window is put away only through cmdClose.
        Controls.AddRange(New Control() {lblOpen, lvwOpen, lblHistory, lvwHistory, cmdAcknowledge, cmdClose})
    End Sub

    ''' <summary>Lists oNotification under the open (bOpen) or the acknowledged ones.</summary>
    Public Sub AddNotification(ByVal oNotification As IOrderNotification, ByVal bOpen As Boolean)
        ' The five texts follow the column order set in the constructor. Date and stop levels are
        ' turned into text with CStr.
        Dim oItem As New ListViewItem(New String() {oNotification.AccountName, oNotification.Symbol, CStr(oNotification.Date), _
                                                    CStr(oNotification.ProfitStopLevel), CStr(oNotification.LossStopLevel)})
        ' The notification is kept in Tag so acknowledgement, double-click and removal can reach
        ' it from the row.
        oItem.Tag = oNotification
        ' IIf returns Object, so the chosen list is cast back to ListView before adding.
        CType(IIf(bOpen, lvwOpen, lvwHistory), ListView).Items.Add(oItem)
    End Sub

    ''' <summary>Takes oNotification off the open (bOpen) or the acknowledged list.</summary>
    Public Sub RemoveNotification(ByVal oNotification As IOrderNotification, ByVal bOpen As Boolean)
        Dim lvw As ListView = CType(IIf(bOpen, lvwOpen, lvwHistory), ListView)
        ' Walking backwards keeps RemoveAt from shifting rows not yet visited. Every matching row
        ' is removed, duplicates included.
        For i As Integer = lvw.Items.Count - 1 To 0 Step -1
            If SameNotification(CType(lvw.Items(i).Tag, IOrderNotification), oNotification) Then lvw.Items.RemoveAt(i)
        Next
    End Sub

    ''' <summary>
    ''' The same object matches, and so does a different object with equal account, symbol, country,
    ''' exchange, symbol type and date. Stop levels, periodicity and compression are not compared.
    ''' </summary>
    Private Shared Function SameNotification(ByVal oA As IOrderNotification, ByVal oB As IOrderNotification) As Boolean
        Return oA Is oB OrElse (oA.AccountName = oB.AccountName AndAlso oA.Symbol = oB.Symbol AndAlso oA.Country = oB.Country AndAlso _
                                oA.Exchange = oB.Exchange AndAlso oA.SymbolType = oB.SymbolType AndAlso oA.Date = oB.Date)
    End Function

    Private Sub cmdAcknowledge_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdAcknowledge.Click
        ' The selection is copied first because event handlers may change lvwOpen, for example
        ' through RemoveNotification, while its SelectedItems is still being walked.
        Dim aoSelected As New List(Of IOrderNotification)
        For Each oItem As ListViewItem In lvwOpen.SelectedItems
            aoSelected.Add(CType(oItem.Tag, IOrderNotification))
        Next
        For Each oNotification As IOrderNotification In aoSelected
            RaiseEvent OnNotificationAcknowledged(oNotification)
        Next
    End Sub

    Private Sub lvw_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles lvwOpen.DoubleClick, lvwHistory.DoubleClick
        Dim lvw As ListView = CType(sender, ListView)
        ' A double-click with nothing selected does nothing; otherwise only the first selected row
        ' is used.
        If lvw.SelectedItems.Count = 0 Then Exit Sub
        With CType(lvw.SelectedItems(0).Tag, IOrderNotification)
            RaiseEvent OnReplaceChart(.Symbol, .Country, .Exchange, .SymbolType, .Periodicity, .Compression)
        End With
    End Sub

    Private Sub cmdClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdClose.Click
        ' Hide rather than Close leaves the form and both lists in place for later use.
        Hide()
    End Sub

End Class
