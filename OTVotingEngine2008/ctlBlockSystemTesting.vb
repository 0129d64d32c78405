Imports System.Windows.Forms

''' <summary>The systems of a Systems block (one row each) and their parameter values.</summary>
Public Class ctlBlockSystemTesting
    Inherits System.Windows.Forms.UserControl

    Friend grdSystems As New DataGridView
    Friend grdParameters As New DataGridView

    Public Sub New()
        grdSystems.Dock = DockStyle.Top
        grdSystems.Height = 120
        grdParameters.Dock = DockStyle.Fill
        ' The Fill grid is added first and the Top grid second. The Top grid is therefore laid out
        ' first, and grdParameters takes only the space below its 120 pixels.
        Me.Controls.Add(grdParameters)
        Me.Controls.Add(grdSystems)
        Me.Size = New Drawing.Size(360, 260)
    End Sub

    Friend Sub Initialize(ByVal oTSystems As DataTable, ByVal oTParam As DataTable)
        ' Both grids bind directly to the caller's tables, so edits go straight into them.
        grdSystems.DataSource = oTSystems
        grdParameters.DataSource = oTParam
    End Sub

End Class
