' The reporting engine's Crystal helpers that CVoteline and CEquity call: CCrystalUtils (point a report's
' tables at a database, show or print a report) and the vote-line report class CReportVoteline, which
' was made from an .rpt file that is not in the tree.
Imports System.Windows.Forms
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Public Class CCrystalUtils

    ''' <summary>Gives every table of the report the database file and the sign-in to read it with.</summary>
    Public Shared Sub ApplyConnectionInfo(ByVal oReport As ReportDocument, ByVal sUserID As String, ByVal sPassword As String, ByVal sDBPath As String)
        For Each oTable As Table In oReport.Database.Tables
            Dim oLogOn As TableLogOnInfo = oTable.LogOnInfo
            oLogOn.ConnectionInfo.ServerName = sDBPath
            oLogOn.ConnectionInfo.DatabaseName = sDBPath
            oLogOn.ConnectionInfo.UserID = sUserID
            oLogOn.ConnectionInfo.Password = sPassword
            oTable.ApplyLogOnInfo(oLogOn)
        Next
    End Sub

    ''' <summary>Prints the report, or shows it in a viewer window (modal when bModal) titled sTitle.
    ''' oOwner, when a window, owns the viewer window.</summary>
    Public Shared Sub ShowReport(ByVal oReport As ReportDocument, ByVal nReportType As Integer, ByVal sTitle As String,
                                 ByVal oOwner As Object, ByVal bPrint As Boolean, ByVal bModal As Boolean)
        oReport.Title = sTitle
        If bPrint Then
            oReport.PrintToPrinter(1, False, 0, 0)
            Exit Sub
        End If
        Dim frmReport As New Form
        frmReport.Text = sTitle
        frmReport.Tag = nReportType
        frmReport.Size = New System.Drawing.Size(640, 480)
        frmReport.StartPosition = FormStartPosition.CenterParent
        Dim crvReport As New CrystalDecisions.Windows.Forms.CrystalReportViewer
        crvReport.Dock = DockStyle.Fill
        crvReport.ReportSource = oReport
        frmReport.Controls.Add(crvReport)
        Dim oWindow As IWin32Window = TryCast(oOwner, IWin32Window)
        If bModal Then
            frmReport.ShowDialog(oWindow)
            frmReport.Dispose()
        Else
            frmReport.Show(oWindow)
        End If
    End Sub

End Class

''' <summary>The vote-line report (from CReportVoteline.rpt, which is not in the tree): its data are
''' the tables handed to it through SetDataSource.</summary>
Public Class CReportVoteline
    Inherits ReportClass
End Class
