Option Explicit On

Imports AlbeTix

Partial Public Class ctlTradePlanEditor

    ''' <summary>Raised when a change of the plan should be seen on the chart (.7 raises it).</summary>
    Friend Event OnRefreshChart As OnRefreshChartEventHandler

    ' Per condition (key "step_condition", see .7): the stop parameters, stop options and order
    ' parameters tables of the grids.
    Private mcolStopParams As New Hashtable
    Private mcolStopOptions As New Hashtable
    Private mcolOrderParams As New Hashtable
    Private mdtStopOptions As DataTable
    Private mdtOrderParams As DataTable

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        InitializeScriptEditor()
    End Sub

    ''' <summary>The OmniScript box of a script condition, between the frame's label and its buttons.</summary>
    Private Sub InitializeScriptEditor()
        moTextEditorControl = New Editor.TextEditorControl()
        moTextEditorControl.Name = "moTextEditorControl"
        moTextEditorControl.Location = New Point(7, lblVBAEditor.Bottom + 4)
        moTextEditorControl.Size = New Size(fraVBAEditor.Width - 14, Math.Max(40, cmdApply.Top - lblVBAEditor.Bottom - 10))
        moTextEditorControl.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Bottom Or AnchorStyles.Right
        fraVBAEditor.Controls.Add(moTextEditorControl)
        AddHandler moTextEditorControl.DocumentChanged, AddressOf moTextEditorControl_DocumentChanged
    End Sub

End Class
