' Stand-in for the Crystal Reports viewer control (CrystalDecisions.Windows.Forms.CrystalReportViewer).
' It shows the report's data: the title of a ReportDocument and each of its tables in a read-only
' grid (one tab a table when there are several). A DataSet, DataTable or DataView given as
' ReportSource is shown the same way.
Imports System.Drawing
Imports System.Windows.Forms
Imports CrystalDecisions.CrystalReports.Engine

Namespace CrystalDecisions.Windows.Forms

    Public Class CrystalReportViewer
        Inherits UserControl

        Private moReportSource As Object
        Private ReadOnly moTitle As New Label
        Private ReadOnly moBody As New Panel

        Public Sub New()
            moTitle.Dock = DockStyle.Top
            moTitle.AutoSize = False
            moTitle.Height = 24
            moTitle.TextAlign = ContentAlignment.MiddleLeft
            moTitle.Font = New Font(Font, FontStyle.Bold)
            moBody.Dock = DockStyle.Fill
            Controls.Add(moBody)
            Controls.Add(moTitle)
            BackColor = SystemColors.ControlDark
        End Sub

        ''' <summary>
        ''' These settings are only stored and change nothing shown here, whereas in the real viewer
        ''' they control the group tree, background edge, toolbar buttons and drill-down.
        ''' </summary>
        Public Property ActiveViewIndex() As Integer = -1
        Public Property DisplayBackgroundEdge() As Boolean = True
        Public Property DisplayGroupTree() As Boolean = True
        Public Property ShowGroupTreeButton() As Boolean = True
        Public Property ShowRefreshButton() As Boolean = True
        Public Property EnableDrillDown() As Boolean = True

        ''' <summary>The report shown: a ReportDocument, DataSet, DataTable or DataView; Nothing clears the view.</summary>
        Public Property ReportSource() As Object
            Get
                Return moReportSource
            End Get
            Set(ByVal value As Object)
                moReportSource = value
                ShowReport()
            End Set
        End Property

        Private Sub ShowReport()
            moBody.Controls.Clear()
            moTitle.Text = String.Empty
            Dim oTables As New List(Of DataTable)
            Dim oReport As ReportDocument = TryCast(moReportSource, ReportDocument)
            If oReport IsNot Nothing Then
                moTitle.Text = oReport.Title
                oTables = oReport.DataTables()
            ElseIf TypeOf moReportSource Is DataSet Then
                For Each oTable As DataTable In DirectCast(moReportSource, DataSet).Tables
                    oTables.Add(oTable)
                Next
            ElseIf TypeOf moReportSource Is DataTable Then
                oTables.Add(DirectCast(moReportSource, DataTable))
            ElseIf TypeOf moReportSource Is DataView Then
                oTables.Add(DirectCast(moReportSource, DataView).ToTable())
            ElseIf moReportSource IsNot Nothing Then
                ' A string throws here, while the real viewer also accepts the path of an .rpt
                ' file as its report source.
                Throw New ArgumentException("A report source must be a ReportDocument, DataSet, DataTable or DataView.")
            End If
            ActiveViewIndex = If(oTables.Count > 0, 0, -1)
            If oTables.Count = 1 Then
                moBody.Controls.Add(NewGrid(oTables(0)))
            ElseIf oTables.Count > 1 Then
                Dim oTabs As New TabControl With {.Dock = DockStyle.Fill}
                For Each oTable As DataTable In oTables
                    Dim oPage As New TabPage(oTable.TableName)
                    oPage.Controls.Add(NewGrid(oTable))
                    oTabs.TabPages.Add(oPage)
                Next
                moBody.Controls.Add(oTabs)
            End If
        End Sub

        Private Shared Function NewGrid(ByVal oTable As DataTable) As DataGridView
            Dim oGrid As New DataGridView
            With oGrid
                .Dock = DockStyle.Fill
                .ReadOnly = True
                .AllowUserToAddRows = False
                .AllowUserToDeleteRows = False
                .RowHeadersVisible = False
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
                .BackgroundColor = SystemColors.Window
                .DataSource = oTable
            End With
            Return oGrid
        End Function

        ''' <summary>Prints the report shown.</summary>
        Public Sub PrintReport()
            Dim oReport As ReportDocument = TryCast(moReportSource, ReportDocument)
            If oReport Is Nothing Then
                oReport = New ReportDocument
                oReport.SetDataSource(moReportSource)
            End If
            ' Prints one copy straight to the default printer, where the real viewer first shows a
            ' print dialog.
            oReport.PrintToPrinter(1, False, 0, 0)
        End Sub

        Public Sub RefreshReport()
            ShowReport()
        End Sub
    End Class

End Namespace
