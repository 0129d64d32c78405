Partial Friend Class ctlOpenPositions
    Inherits AlbeTix.ctlBase

    'UserControl overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents tdbOpenPositions As C1.Win.C1TrueDBGrid.C1TrueDBGrid
    Friend WithEvents mnuPositions As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuPositionsOpen As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPositionsEdit As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPositionsClose As System.Windows.Forms.MenuItem
    Friend WithEvents cmdClosePosition As System.Windows.Forms.Button
    Friend WithEvents cmdEditPosition As System.Windows.Forms.Button
    Friend WithEvents cmdOpenPosition As System.Windows.Forms.Button
    Friend WithEvents tdbOPTransactions As C1.Win.C1TrueDBGrid.C1TrueDBGrid
    Friend WithEvents mnuPositionsCloseAllByAcct As System.Windows.Forms.MenuItem
    Friend WithEvents ttMain As System.Windows.Forms.ToolTip
    Friend WithEvents mnuSeparator As System.Windows.Forms.MenuItem
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ctlOpenPositions))
        Me.tdbOpenPositions = New C1.Win.C1TrueDBGrid.C1TrueDBGrid
        Me.mnuPositions = New System.Windows.Forms.ContextMenu
        Me.mnuPositionsOpen = New System.Windows.Forms.MenuItem
        Me.mnuPositionsEdit = New System.Windows.Forms.MenuItem
        Me.mnuPositionsClose = New System.Windows.Forms.MenuItem
        Me.mnuSeparator = New System.Windows.Forms.MenuItem
        Me.mnuPositionsCloseAllByAcct = New System.Windows.Forms.MenuItem
        Me.cmdClosePosition = New System.Windows.Forms.Button
        Me.cmdEditPosition = New System.Windows.Forms.Button
        Me.cmdOpenPosition = New System.Windows.Forms.Button
        Me.tdbOPTransactions = New C1.Win.C1TrueDBGrid.C1TrueDBGrid
        Me.ttMain = New System.Windows.Forms.ToolTip(Me.components)
        CType(Me.tdbOpenPositions, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tdbOPTransactions, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'tdbOpenPositions
        '
        Me.tdbOpenPositions.AllowColMove = False
        Me.tdbOpenPositions.AllowColSelect = False
        Me.tdbOpenPositions.AllowFilter = False
        Me.tdbOpenPositions.AllowRowSelect = False
        Me.tdbOpenPositions.AllowUpdate = False
        Me.tdbOpenPositions.AllowUpdateOnBlur = False
        Me.tdbOpenPositions.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.tdbOpenPositions.ExtendRightColumn = True
        Me.tdbOpenPositions.GroupByCaption = "Drag a column header here to group by that column"
        Me.tdbOpenPositions.Images.Add(CType(resources.GetObject("tdbOpenPositions.Images"), System.Drawing.Image))
        Me.tdbOpenPositions.Location = New System.Drawing.Point(0, 0)
        Me.tdbOpenPositions.Name = "tdbOpenPositions"
        Me.tdbOpenPositions.PreviewInfo.Location = New System.Drawing.Point(0, 0)
        Me.tdbOpenPositions.PreviewInfo.Size = New System.Drawing.Size(0, 0)
        Me.tdbOpenPositions.PreviewInfo.ZoomFactor = 75
        Me.tdbOpenPositions.PrintInfo.PageSettings = CType(resources.GetObject("tdbOpenPositions.PrintInfo.PageSettings"), System.Drawing.Printing.PageSettings)
        Me.tdbOpenPositions.RecordSelectors = False
        Me.tdbOpenPositions.Size = New System.Drawing.Size(624, 288)
        Me.tdbOpenPositions.TabIndex = 3
        Me.tdbOpenPositions.Text = "Pending Alerts"
        Me.tdbOpenPositions.PropBag = resources.GetString("tdbOpenPositions.PropBag")
        '
        'mnuPositions
        '
        Me.mnuPositions.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuPositionsOpen, Me.mnuPositionsEdit, Me.mnuPositionsClose, Me.mnuSeparator, Me.mnuPositionsCloseAllByAcct})
        '
        'mnuPositionsOpen
        '
        Me.mnuPositionsOpen.Index = 0
        Me.mnuPositionsOpen.Text = "Open Position"
        '
        'mnuPositionsEdit
        '
        Me.mnuPositionsEdit.Index = 1
        Me.mnuPositionsEdit.Text = "Edit Position"
        '
        'mnuPositionsClose
        '
        Me.mnuPositionsClose.Index = 2
        Me.mnuPositionsClose.Text = "Close Position"
        '
        'mnuSeparator
        '
        Me.mnuSeparator.Index = 3
        Me.mnuSeparator.Text = "-"
        '
        'mnuPositionsCloseAllByAcct
        '
        Me.mnuPositionsCloseAllByAcct.Index = 4
        Me.mnuPositionsCloseAllByAcct.Text = "Close All Positions"
        '
        'cmdClosePosition
        '
        Me.cmdClosePosition.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdClosePosition.Location = New System.Drawing.Point(628, 72)
        Me.cmdClosePosition.Name = "cmdClosePosition"
        Me.cmdClosePosition.Size = New System.Drawing.Size(96, 24)
        Me.cmdClosePosition.TabIndex = 13
        Me.cmdClosePosition.Text = "&Close Position"
        '
        'cmdEditPosition
        '
        Me.cmdEditPosition.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdEditPosition.Location = New System.Drawing.Point(628, 40)
        Me.cmdEditPosition.Name = "cmdEditPosition"
        Me.cmdEditPosition.Size = New System.Drawing.Size(96, 24)
        Me.cmdEditPosition.TabIndex = 12
        Me.cmdEditPosition.Text = "&Edit Position"
        '
        'cmdOpenPosition
        '
        Me.cmdOpenPosition.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOpenPosition.Location = New System.Drawing.Point(628, 8)
        Me.cmdOpenPosition.Name = "cmdOpenPosition"
        Me.cmdOpenPosition.Size = New System.Drawing.Size(96, 24)
        Me.cmdOpenPosition.TabIndex = 11
        Me.cmdOpenPosition.Text = "&Open Position"
        '
        'tdbOPTransactions
        '
        Me.tdbOPTransactions.AllowArrows = False
        Me.tdbOPTransactions.AllowColMove = False
        Me.tdbOPTransactions.AllowColSelect = False
        Me.tdbOPTransactions.AllowFilter = False
        Me.tdbOPTransactions.AllowRowSelect = False
        Me.tdbOPTransactions.AllowSort = False
        Me.tdbOPTransactions.AllowUpdate = False
        Me.tdbOPTransactions.AllowUpdateOnBlur = False
        Me.tdbOPTransactions.ExtendRightColumn = True
        Me.tdbOPTransactions.GroupByCaption = "Drag a column header here to group by that column"
        Me.tdbOPTransactions.Images.Add(CType(resources.GetObject("tdbOPTransactions.Images"), System.Drawing.Image))
        Me.tdbOPTransactions.Location = New System.Drawing.Point(14, 110)
        Me.tdbOPTransactions.Name = "tdbOPTransactions"
        Me.tdbOPTransactions.PreviewInfo.Location = New System.Drawing.Point(0, 0)
        Me.tdbOPTransactions.PreviewInfo.Size = New System.Drawing.Size(0, 0)
        Me.tdbOPTransactions.PreviewInfo.ZoomFactor = 75
        Me.tdbOPTransactions.PrintInfo.PageSettings = CType(resources.GetObject("tdbOPTransactions.PrintInfo.PageSettings"), System.Drawing.Printing.PageSettings)
        Me.tdbOPTransactions.RecordSelectors = False
        Me.tdbOPTransactions.Size = New System.Drawing.Size(606, 68)
        Me.tdbOPTransactions.TabIndex = 14
        Me.tdbOPTransactions.PropBag = resources.GetString("tdbOPTransactions.PropBag")
        '
        'ctlOpenPositions
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96, 96)
        Me.Controls.Add(Me.tdbOPTransactions)
        Me.Controls.Add(Me.cmdClosePosition)
        Me.Controls.Add(Me.cmdEditPosition)
        Me.Controls.Add(Me.cmdOpenPosition)
        Me.Controls.Add(Me.tdbOpenPositions)
        Me.Name = "ctlOpenPositions"
        Me.Size = New System.Drawing.Size(728, 288)
        CType(Me.tdbOpenPositions, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.tdbOPTransactions, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
