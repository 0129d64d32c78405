Imports System.Windows.Forms
Imports OTUtility2008.modSignals

''' <summary>Vote probe: each line's vote on the probed bar and the voted result.</summary>
Public Class ctlBlockVotingProbe
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Two columns, Line and Vote. AddLine adds one row per line.
    ''' </summary>
    Friend lstLines As New ListView
    Friend lblResult As New Label

    Public Sub New()
        lstLines.View = View.Details
        lstLines.Columns.Add(AlbeTix.modLocalize.TL("Line"), 160)
        lstLines.Columns.Add(AlbeTix.modLocalize.TL("Vote"), 70)
        lstLines.Dock = DockStyle.Fill
        lblResult.Dock = DockStyle.Bottom
        Me.Controls.Add(lstLines)
        Me.Controls.Add(lblResult)
        Me.Size = New Drawing.Size(250, 200)
    End Sub

    ''' <summary>
    ''' Clears both the per-line rows and the result text, ready for another bar.
    ''' </summary>
    Friend Sub Clear()
        lstLines.Items.Clear()
        lblResult.Text = ""
    End Sub

    Friend Sub AddLine(ByVal sName As String, ByVal nVote As Integer)
        lstLines.Items.Add(New ListViewItem(New String() {sName, VoteText(nVote)}))
    End Sub

    Friend Sub SetResult(ByVal eVote As enuSigSign)
        ' The enum is passed as an Integer, so only the sign of its value decides the text.
        lblResult.Text = AlbeTix.modLocalize.TL("Vote") & ": " & VoteText(CInt(eVote))
    End Sub

    ''' <summary>
    ''' Only the sign matters: 3 gives Long, -1 gives Short and 0 gives "-".
    ''' </summary>
    Private Shared Function VoteText(ByVal nVote As Integer) As String
        If nVote > 0 Then Return AlbeTix.modLocalize.TL("Long")
        If nVote < 0 Then Return AlbeTix.modLocalize.TL("Short")
        Return "-"
    End Function

End Class
