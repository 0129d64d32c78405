Option Strict Off
Option Explicit On

''' <summary>The results of a finished game session: symbol, period, starting and ending balance, P/L and win rate.</summary>
Friend Class frmGameEnd
    Inherits AlbeTix.frmBase

    ''' <summary>
    ''' Holds the whole report as one multi-line text built by ShowResults.
    ''' </summary>
    Private lblResults As New Label
    Private WithEvents cmdClose As New Button

    Public Sub New()
        MyBase.New()
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(320, 170)
        lblResults.SetBounds(12, 12, 296, 110)
        cmdClose.SetBounds(232, 132, 76, 26)
        Me.Controls.AddRange(New Control() {lblResults, cmdClose})
        ' Enter closes the form. No CancelButton is set.
        Me.AcceptButton = cmdClose
    End Sub

    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Game Results")
        cmdClose.Text = TL("&Close")
    End Sub

    ''' <summary>Shows the session's results (non-modal).</summary>
    Public Sub ShowResults(ByVal sSymbol As String, ByVal dStartBalance As Double, ByVal dEndBalance As Double, ByVal dPL As Double, ByVal fWinningPercent As Single)
        ' Amounts use two decimals in the current culture's currency format. The win rate uses one
        ' decimal, so 62.5 shows as "62.5 %".
        lblResults.Text = TL("Symbol: %1", sSymbol) & vbNewLine & _
            TL("Starting balance: %1", FormatCurrency(dStartBalance, 2)) & vbNewLine & _
            TL("Ending balance: %1", FormatCurrency(dEndBalance, 2)) & vbNewLine & _
            TL("Profit/Loss: %1", FormatCurrency(dPL, 2)) & vbNewLine & _
            TL("Winning trades: %1 %", FormatNumber(fWinningPercent, 1))
        ' Show rather than ShowDialog, so the caller carries on while the results stay open.
        Me.Show()
    End Sub

    Private Sub cmdClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdClose.Click
        ' Closing a form shown with Show also disposes it.
        Me.Close()
    End Sub

End Class
