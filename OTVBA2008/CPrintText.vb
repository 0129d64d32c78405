Imports System.Drawing.Printing

''' <summary>Prints a text (a script) with a header line and a footer line on each page.</summary>
Friend Class CPrintText

    Private msHeader As String
    Private msFooter As String
    Private masLines() As String
    ''' <summary>
    ''' mnLine is the next line to print and survives between PrintPage calls, so each page resumes
    ''' where the last stopped; mnPage numbers the footer.
    ''' </summary>
    Private mnLine As Integer
    Private mnPage As Integer
    Private moFont As Font

    Public Sub Print(ByVal sHeader As String, ByVal sFooter As String, ByVal sText As String)
        msHeader = If(sHeader, "")
        msFooter = If(sFooter, "")
        ' Tabs become four spaces; a Nothing text yields one empty line.
        masLines = Split(If(sText, "").Replace(vbTab, "    "), vbCrLf)
        ' Reset so a repeated Print starts again at line one, page one.
        mnLine = 0
        mnPage = 0
        Using oFont As New Font(FontFamily.GenericMonospace, 9)
            moFont = oFont
            Using oDocument As New PrintDocument
                AddHandler oDocument.PrintPage, AddressOf PrintPage
                Using oDialog As New PrintDialog
                    oDialog.Document = oDocument
                    ' Print raises PrintPage inside these Using blocks, so moFont stays undisposed
                    ' throughout.
                    If oDialog.ShowDialog() = DialogResult.OK Then oDocument.Print()
                End Using
            End Using
        End Using
    End Sub

    Private Sub PrintPage(ByVal sender As Object, ByVal e As PrintPageEventArgs)
        Dim fLineHeight As Single = moFont.GetHeight(e.Graphics)
        Dim fTop As Single = e.MarginBounds.Top
        mnPage += 1
        e.Graphics.DrawString(msHeader, moFont, Brushes.Black, e.MarginBounds.Left, fTop - 2 * fLineHeight)
        Dim fY As Single = fTop
        ' A line is drawn only if it fits fully above the bottom margin: top 100, bottom 1000,
        ' height 15 gives 60 lines.
        While mnLine < masLines.Length AndAlso fY + fLineHeight <= e.MarginBounds.Bottom
            e.Graphics.DrawString(masLines(mnLine), moFont, Brushes.Black, e.MarginBounds.Left, fY)
            fY += fLineHeight
            mnLine += 1
        End While
        ' The footer sits one line below the margin; Trim leaves just the number when the footer
        ' is empty.
        e.Graphics.DrawString((msFooter & "  " & mnPage).Trim(), moFont, Brushes.Black, e.MarginBounds.Left, e.MarginBounds.Bottom + fLineHeight)
        e.HasMorePages = mnLine < masLines.Length
    End Sub

End Class
