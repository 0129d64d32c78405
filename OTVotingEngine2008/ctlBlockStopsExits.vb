Imports System.Windows.Forms
Imports AlbeTix

''' <summary>
''' The exits of an Orders block or a signal with stops: when exits are executed, what exit
''' optimization aims at, the stops (one row each) and their parameters.
''' </summary>
Public Class ctlBlockStopsExits
    Inherits AlbeTix.ctlBase

    ''' <summary>
    ''' The list position is the exit execution value: 0 means exit on close and 1 means exit on
    ''' next open. Initialize and GetValues convert by index.
    ''' </summary>
    Friend cboExitExecution As New ComboBox
    ''' <summary>
    ''' The items are the enuCalculationType values themselves, so SelectedItem casts straight back
    ''' to the enum.
    ''' </summary>
    Friend cboOptimizeBy As New ComboBox
    Friend grdStops As New DataGridView
    Friend grdParameters As New DataGridView

    Private mdtStops As DataTable
    Private mdtParameters As DataTable
    ''' <summary>
    ''' Set by any of the four change handlers and cleared at the end of Initialize.
    ''' </summary>
    Private mbDataChanged As Boolean

    Public Sub New()
        cboExitExecution.DropDownStyle = ComboBoxStyle.DropDownList
        cboExitExecution.Items.AddRange(New Object() {TL("Exit on close"), TL("Exit on next open")})
        cboExitExecution.SetBounds(8, 8, 150, 21)
        cboOptimizeBy.DropDownStyle = ComboBoxStyle.DropDownList
        For Each nType As enuCalculationType In New enuCalculationType() {enuCalculationType.enuCalculationTypeHitRate, enuCalculationType.enuCalculationTypeAPR, enuCalculationType.enuCalculationTypeNetProfit, enuCalculationType.enuCalculationTypeAvgPerTrade}
            cboOptimizeBy.Items.Add(nType)
        Next
        cboOptimizeBy.SetBounds(166, 8, 150, 21)
        grdStops.SetBounds(8, 36, 320, 110)
        grdParameters.SetBounds(8, 152, 320, 110)
        ' Every edit in either combo box or either grid marks the data as changed.
        AddHandler cboExitExecution.SelectedIndexChanged, AddressOf OnDataChanged
        AddHandler cboOptimizeBy.SelectedIndexChanged, AddressOf OnDataChanged
        AddHandler grdStops.CellValueChanged, AddressOf OnDataChanged
        AddHandler grdParameters.CellValueChanged, AddressOf OnDataChanged
        Me.Controls.AddRange(New Control() {cboExitExecution, cboOptimizeBy, grdStops, grdParameters})
        Me.Size = New Drawing.Size(336, 270)
    End Sub

    Private Sub OnDataChanged(ByVal sender As Object, ByVal e As EventArgs)
        mbDataChanged = True
    End Sub

    Friend Sub Initialize(ByVal nExitExecution As CBlockStops.enumExitExecution, ByVal nOptimizeExitsBy As enuCalculationType, ByVal dtStops As DataTable, ByVal dtParameters As DataTable, ByVal bReadOnly As Boolean, ByVal bHideOptimization As Boolean, ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter)
        ' The value is clamped to the two list entries: 5 selects index 1 and -1 selects index 0.
        cboExitExecution.SelectedIndex = Math.Max(0, Math.Min(1, CInt(nExitExecution)))
        ' A selection is made only when the value is one of the four types added in the
        ' constructor.
        cboOptimizeBy.SelectedItem = nOptimizeExitsBy
        cboOptimizeBy.Visible = Not bHideOptimization
        mdtStops = dtStops
        mdtParameters = dtParameters
        ' The grids edit the caller's own tables. Stops and Parameters later return those same
        ' table objects with the edits in them.
        grdStops.DataSource = mdtStops
        grdParameters.DataSource = mdtParameters
        grdStops.ReadOnly = bReadOnly
        grdParameters.ReadOnly = bReadOnly
        ' Cleared last because setting the selections above raises SelectedIndexChanged, and that
        ' would otherwise mark fresh data as changed.
        mbDataChanged = False
    End Sub

    Friend Sub GetValues(ByRef nExitExecution As CBlockStops.enumExitExecution, ByRef nOptimizeExitsBy As enuCalculationType)
        ' An index of -1 (nothing selected) is read as 0, exit on close.
        nExitExecution = CType(Math.Max(0, cboExitExecution.SelectedIndex), CBlockStops.enumExitExecution)
        ' With nothing selected, the ByRef argument keeps the value the caller passed in.
        If cboOptimizeBy.SelectedItem IsNot Nothing Then nOptimizeExitsBy = CType(cboOptimizeBy.SelectedItem, enuCalculationType)
    End Sub

    Friend ReadOnly Property DataChanged() As Boolean
        Get
            Return mbDataChanged
        End Get
    End Property

    ''' <summary>
    ''' This is the same table passed to Initialize, including any edits made in grdStops.
    ''' </summary>
    Friend ReadOnly Property Stops() As DataTable
        Get
            Return mdtStops
        End Get
    End Property

    Friend ReadOnly Property Parameters() As DataTable
        Get
            Return mdtParameters
        End Get
    End Property

End Class
