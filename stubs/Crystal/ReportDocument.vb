' Stand-in for the Crystal Reports engine (CrystalDecisions.CrystalReports.Engine.ReportDocument and
' ReportClass, the base of the report classes made from .rpt files) and its logon types
' (CrystalDecisions.Shared). A report here is its data: the DataSet or tables handed in through
' SetDataSource, which CrystalReportViewer shows and PrintToPrinter prints as tables. The .rpt
' layout itself (groups, formulas, charts) is not rendered.
Imports System.Drawing
Imports System.Drawing.Printing

Namespace CrystalDecisions.Shared

    ''' <summary>Where a report table's data live and how to sign in.</summary>
    Public Class ConnectionInfo
        Public Property ServerName() As String = String.Empty
        Public Property DatabaseName() As String = String.Empty
        Public Property UserID() As String = String.Empty
        Public Property Password() As String = String.Empty
    End Class

    Public Class TableLogOnInfo
        Public Property ConnectionInfo() As New ConnectionInfo
        Public Property TableName() As String = String.Empty
    End Class

End Namespace

Namespace CrystalDecisions.CrystalReports.Engine

    ''' <summary>One table of a report: its name, its logon and its rows once handed in.</summary>
    Public Class Table
        Private moLogOnInfo As New CrystalDecisions.Shared.TableLogOnInfo

        Friend Sub New(ByVal sName As String)
            Name = sName
            Location = sName
        End Sub

        Public ReadOnly Property Name() As String
        Public Property Location() As String
        Friend Property Data() As DataTable

        Public ReadOnly Property LogOnInfo() As CrystalDecisions.Shared.TableLogOnInfo
            Get
                Return moLogOnInfo
            End Get
        End Property

        ''' <summary>
        ''' The logon is only stored and nothing here connects to a database, whereas the real
        ''' ApplyLogOnInfo points the table at that server and database.
        ''' </summary>
        Public Sub ApplyLogOnInfo(ByVal oLogOnInfo As CrystalDecisions.Shared.TableLogOnInfo)
            moLogOnInfo = oLogOnInfo
        End Sub

        ''' <summary>Gives this table its rows (a DataTable, DataView or DataSet's table of the same name).</summary>
        Public Sub SetDataSource(ByVal oSource As Object)
            Data = ReportDocument.ToTable(oSource, Name)
        End Sub
    End Class

    Public Class Tables
        Implements IEnumerable

        Friend ReadOnly List As New List(Of Table)

        Default Public ReadOnly Property Item(ByVal nIndex As Integer) As Table
            Get
                Return List(nIndex)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal sName As String) As Table
            Get
                For Each oTable As Table In List
                    If String.Equals(oTable.Name, sName, StringComparison.OrdinalIgnoreCase) Then Return oTable
                Next
                Throw New ArgumentException("No such table in the report: " & sName)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return List.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.GetEnumerator()
        End Function
    End Class

    Public Class Database
        Public ReadOnly Property Tables() As New Tables
    End Class

    ''' <summary>A report: a title and the tables of data it shows.</summary>
    Public Class ReportDocument
        Implements IDisposable

        ''' <summary>
        ''' Tables start empty and are made only by SetDataSource, whereas a real report made from
        ''' an .rpt file already holds the tables of its layout.
        ''' </summary>
        Public ReadOnly Property Database() As New Database

        ''' <summary>The report's name, shown above its data.</summary>
        Public Property Title() As String = String.Empty

        ''' <summary>Hands the report its data: a DataSet (one report table per DataTable), a
        ''' DataTable or a DataView.</summary>
        Public Sub SetDataSource(ByVal oSource As Object)
            Dim oSet As DataSet = TryCast(oSource, DataSet)
            If oSet IsNot Nothing Then
                For Each oData As DataTable In oSet.Tables
                    TableFor(oData.TableName).Data = oData
                Next
                Exit Sub
            End If
            Dim oTable As DataTable = ToTable(oSource, Nothing)
            ' The real engine also accepts an IDataReader or a collection of objects as data; here
            ' those throw.
            If oTable Is Nothing Then Throw New ArgumentException("A report's data must be a DataSet, DataTable or DataView.")
            If Database.Tables.Count > 0 Then
                Database.Tables(0).Data = oTable
            Else
                TableFor(oTable.TableName).Data = oTable
            End If
        End Sub

        Private Function TableFor(ByVal sName As String) As Table
            For Each oTable As Table In Database.Tables.List
                If String.Equals(oTable.Name, sName, StringComparison.OrdinalIgnoreCase) Then Return oTable
            Next
            Dim oNew As New Table(sName)
            Database.Tables.List.Add(oNew)
            Return oNew
        End Function

        ''' <summary>The tables that hold data, in report order.</summary>
        Friend Function DataTables() As List(Of DataTable)
            Dim oList As New List(Of DataTable)
            For Each oTable As Table In Database.Tables.List
                If oTable.Data IsNot Nothing Then oList.Add(oTable.Data)
            Next
            Return oList
        End Function

        Friend Shared Function ToTable(ByVal oSource As Object, ByVal sName As String) As DataTable
            If TypeOf oSource Is DataTable Then Return DirectCast(oSource, DataTable)
            If TypeOf oSource Is DataView Then Return DirectCast(oSource, DataView).ToTable()
            Dim oSet As DataSet = TryCast(oSource, DataSet)
            If oSet IsNot Nothing AndAlso oSet.Tables.Count > 0 Then
                If sName IsNot Nothing AndAlso oSet.Tables.Contains(sName) Then Return oSet.Tables(sName)
                Return oSet.Tables(0)
            End If
            Return Nothing
        End Function

        ''' <summary>Prints the report's tables: the title, then each table as columns of text.</summary>
        Public Sub PrintToPrinter(ByVal nCopies As Integer, ByVal bCollated As Boolean, ByVal nStartPage As Integer, ByVal nEndPage As Integer)
            Using oPrint As New PrintDocument
                oPrint.PrinterSettings.Copies = CShort(Math.Max(nCopies, 1))
                oPrint.PrinterSettings.Collate = bCollated
                If nStartPage > 0 Then
                    oPrint.PrinterSettings.PrintRange = PrintRange.SomePages
                    oPrint.PrinterSettings.FromPage = nStartPage
                    oPrint.PrinterSettings.ToPage = If(nEndPage > 0, nEndPage, 9999)
                End If
                Dim oLines As List(Of String) = TextLines()
                Dim nLine As Integer = 0
                Dim nPage As Integer = 0
                AddHandler oPrint.PrintPage,
                    Sub(sender As Object, e As PrintPageEventArgs)
                        nPage += 1
                        Using oFont As New Font(FontFamily.GenericMonospace, 8)
                            Dim fY As Single = e.MarginBounds.Top
                            Dim fHeight As Single = oFont.GetHeight(e.Graphics)
                            Dim bShow As Boolean = nStartPage <= 0 OrElse (nPage >= nStartPage AndAlso (nEndPage <= 0 OrElse nPage <= nEndPage))
                            Do While nLine < oLines.Count AndAlso fY + fHeight <= e.MarginBounds.Bottom
                                If bShow Then e.Graphics.DrawString(oLines(nLine), oFont, Brushes.Black, e.MarginBounds.Left, fY)
                                fY += fHeight
                                nLine += 1
                            Loop
                        End Using
                        e.HasMorePages = nLine < oLines.Count AndAlso (nEndPage <= 0 OrElse nPage < nEndPage)
                    End Sub
                oPrint.Print()
            End Using
        End Sub

        ''' <summary>The report as lines of text, columns padded to their widest value.</summary>
        Friend Function TextLines() As List(Of String)
            Dim oLines As New List(Of String)
            If Title.Length > 0 Then
                oLines.Add(Title)
                oLines.Add(String.Empty)
            End If
            For Each oTable As DataTable In DataTables()
                If DataTables.Count > 1 Then oLines.Add(oTable.TableName)
                Dim anWidth(oTable.Columns.Count - 1) As Integer
                For nCol As Integer = 0 To oTable.Columns.Count - 1
                    anWidth(nCol) = oTable.Columns(nCol).ColumnName.Length
                    For Each oRow As DataRow In oTable.Rows
                        anWidth(nCol) = Math.Max(anWidth(nCol), Convert.ToString(oRow(nCol)).Length)
                    Next
                Next
                Dim oText As New System.Text.StringBuilder
                For nCol As Integer = 0 To oTable.Columns.Count - 1
                    oText.Append(oTable.Columns(nCol).ColumnName.PadRight(anWidth(nCol) + 2))
                Next
                oLines.Add(oText.ToString().TrimEnd())
                For Each oRow As DataRow In oTable.Rows
                    oText.Clear()
                    For nCol As Integer = 0 To oTable.Columns.Count - 1
                        oText.Append(Convert.ToString(oRow(nCol)).PadRight(anWidth(nCol) + 2))
                    Next
                    oLines.Add(oText.ToString().TrimEnd())
                Next
                oLines.Add(String.Empty)
            Next
            Return oLines
        End Function

        Public Sub Close()
            ' Only forgets the tables, so the object stays usable and can take new data through
            ' SetDataSource, unlike the real Close, which unloads the report.
            Database.Tables.List.Clear()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    ''' <summary>The base of the report classes made from .rpt files.</summary>
    Public Class ReportClass
        Inherits ReportDocument
    End Class

End Namespace
