Partial Public Class ctlOmniScans
    Inherits AlbeTix.ctlVB6UserControlBase

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(ctlOmniScans))
        Me.pnlListDefinition = New System.Windows.Forms.Panel
        Me.grpCriteriaRules = New System.Windows.Forms.GroupBox
        Me.ctlLibrary = New OTUtility2008.ctlDropDownButton
        Me.mnuLibrary = New System.Windows.Forms.ContextMenu
        Me.cmdAddTechRule = New System.Windows.Forms.Button
        Me.cmdAddFundRule = New System.Windows.Forms.Button
        Me.lblNewRule = New System.Windows.Forms.Label
        Me.cmdDeleteRule = New System.Windows.Forms.Button
        Me.cmdMoveCriteriaUp = New System.Windows.Forms.Button
        Me.cmdMoveCriteriaDown = New System.Windows.Forms.Button
        Me.lvCriteriaRules = New System.Windows.Forms.ListView
        Me.colRuleText = New System.Windows.Forms.ColumnHeader
        Me.colSymbol = New System.Windows.Forms.ColumnHeader
        Me.colCount = New System.Windows.Forms.ColumnHeader
        Me.mnuCriteriaRules = New System.Windows.Forms.ContextMenu
        Me.mnuAddCriteriaRule = New System.Windows.Forms.MenuItem
        Me.mnuAddFundamentalRangeRule = New System.Windows.Forms.MenuItem
        Me.mnuAddTechFormulaRule = New System.Windows.Forms.MenuItem
        Me.mnuEditCriteriaRule = New System.Windows.Forms.MenuItem
        Me.mnuDeleteCriteriaRule = New System.Windows.Forms.MenuItem
        Me.MenuItem5 = New System.Windows.Forms.MenuItem
        Me.mnuMoveCriteriaRuleUp = New System.Windows.Forms.MenuItem
        Me.mnuMoveCriteriaRuleDown = New System.Windows.Forms.MenuItem
        Me.cmdEditRule = New System.Windows.Forms.Button
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.Splitter1 = New System.Windows.Forms.Splitter
        Me.grpStartLists = New System.Windows.Forms.GroupBox
        Me.lvStartLists = New System.Windows.Forms.ListView
        Me.colListName = New System.Windows.Forms.ColumnHeader
        Me.colStartCount = New System.Windows.Forms.ColumnHeader
        Me.mnuStartLists = New System.Windows.Forms.ContextMenu
        Me.mnuAddStartList = New System.Windows.Forms.MenuItem
        Me.mnuDeleteStartList = New System.Windows.Forms.MenuItem
        Me.cmdAddStartList = New System.Windows.Forms.Button
        Me.cmdDeleteStartList = New System.Windows.Forms.Button
        Me.Panel2 = New System.Windows.Forms.Panel
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.splListSplitter = New System.Windows.Forms.Splitter
        Me.pnlTreeViewControls = New System.Windows.Forms.Panel
        Me.cmdRestore = New System.Windows.Forms.Button
        Me.cmdBackupLists = New System.Windows.Forms.Button
        Me.cmdCloneList = New System.Windows.Forms.Button
        Me.lblCountHeader = New System.Windows.Forms.Label
        Me.cmdDeleteList = New System.Windows.Forms.Button
        Me.lblSymbolListsHeader = New System.Windows.Forms.Label
        Me.cmdNewList = New System.Windows.Forms.Button
        Me.ctlNSTreeview = New DordaZa.ctlNSTreeview
        Me.mnuFolderMenu = New System.Windows.Forms.ContextMenu
        Me.mnuFolder_AddScanList = New System.Windows.Forms.MenuItem
        Me.mnuFolder_AddStaticList = New System.Windows.Forms.MenuItem
        Me.mnuFolder_AddGroupList = New System.Windows.Forms.MenuItem
        Me.MenuItem8 = New System.Windows.Forms.MenuItem
        Me.mnuFolder_NewFolder = New System.Windows.Forms.MenuItem
        Me.mnuFolder_DeleteFolder = New System.Windows.Forms.MenuItem
        Me.mnuFolder_RenameFolder = New System.Windows.Forms.MenuItem
        Me.MenuItem2 = New System.Windows.Forms.MenuItem
        Me.mnuFolder_ListMaintenance = New System.Windows.Forms.MenuItem
        Me.mnuFolder_BackupLists = New System.Windows.Forms.MenuItem
        Me.mnuFolder_RestoreLists = New System.Windows.Forms.MenuItem
        Me.mnuListMenu = New System.Windows.Forms.ContextMenu
        Me.mnuList_AddScanList = New System.Windows.Forms.MenuItem
        Me.mnuList_AddStaticList = New System.Windows.Forms.MenuItem
        Me.mnuList_AddGroup = New System.Windows.Forms.MenuItem
        Me.mnuList_DeleteList = New System.Windows.Forms.MenuItem
        Me.mnuList_CloneList = New System.Windows.Forms.MenuItem
        Me.mnuList_SaveAsSeparator = New System.Windows.Forms.MenuItem
        Me.mnuList_SaveSymbolsAs = New System.Windows.Forms.MenuItem
        Me.mnuList_ConvertToStatic = New System.Windows.Forms.MenuItem
        Me.mnuList_ConvertToGroup = New System.Windows.Forms.MenuItem
        Me.mnuSeparator2 = New System.Windows.Forms.MenuItem
        Me.mnuList_RenameList = New System.Windows.Forms.MenuItem
        Me.mnuList_MoveSeparator = New System.Windows.Forms.MenuItem
        Me.mnuList_MoveList = New System.Windows.Forms.MenuItem
        Me.MenuItem7 = New System.Windows.Forms.MenuItem
        Me.mnuList_MoveToNew = New System.Windows.Forms.MenuItem
        Me.mnuList_ImportSeparator = New System.Windows.Forms.MenuItem
        Me.mnuList_Import = New System.Windows.Forms.MenuItem
        Me.mnuList_Export = New System.Windows.Forms.MenuItem
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.mnuList_ListMaintenance = New System.Windows.Forms.MenuItem
        Me.mnuList_BackupLists = New System.Windows.Forms.MenuItem
        Me.mnuList_RestoreLists = New System.Windows.Forms.MenuItem
        Me.pnlListDefinition.SuspendLayout()
        Me.grpCriteriaRules.SuspendLayout()
        Me.grpStartLists.SuspendLayout()
        Me.pnlTreeViewControls.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlListDefinition
        '
        Me.pnlListDefinition.Controls.Add(Me.grpCriteriaRules)
        Me.pnlListDefinition.Controls.Add(Me.Panel1)
        Me.pnlListDefinition.Controls.Add(Me.Splitter1)
        Me.pnlListDefinition.Controls.Add(Me.grpStartLists)
        Me.pnlListDefinition.Controls.Add(Me.Panel2)
        Me.pnlListDefinition.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlListDefinition.Enabled = False
        Me.pnlListDefinition.Location = New System.Drawing.Point(576, 0)
        Me.pnlListDefinition.Name = "pnlListDefinition"
        Me.pnlListDefinition.Size = New System.Drawing.Size(312, 504)
        Me.pnlListDefinition.TabIndex = 32
        '
        'grpCriteriaRules
        '
        Me.grpCriteriaRules.Controls.Add(Me.ctlLibrary)
        Me.grpCriteriaRules.Controls.Add(Me.cmdAddTechRule)
        Me.grpCriteriaRules.Controls.Add(Me.cmdAddFundRule)
        Me.grpCriteriaRules.Controls.Add(Me.lblNewRule)
        Me.grpCriteriaRules.Controls.Add(Me.cmdDeleteRule)
        Me.grpCriteriaRules.Controls.Add(Me.cmdMoveCriteriaUp)
        Me.grpCriteriaRules.Controls.Add(Me.cmdMoveCriteriaDown)
        Me.grpCriteriaRules.Controls.Add(Me.lvCriteriaRules)
        Me.grpCriteriaRules.Controls.Add(Me.cmdEditRule)
        Me.grpCriteriaRules.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grpCriteriaRules.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grpCriteriaRules.Location = New System.Drawing.Point(0, 184)
        Me.grpCriteriaRules.Name = "grpCriteriaRules"
        Me.grpCriteriaRules.Size = New System.Drawing.Size(312, 320)
        Me.grpCriteriaRules.TabIndex = 35
        Me.grpCriteriaRules.TabStop = False
        Me.grpCriteriaRules.Text = "Criteria Rules"
        '
        'ctlLibrary
        '
        Me.ctlLibrary.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ctlLibrary.ButtonText = "&Library"
        Me.ctlLibrary.ContextMenu = Me.mnuLibrary
        Me.ctlLibrary.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!)
        Me.ctlLibrary.Location = New System.Drawing.Point(64, 292)
        Me.ctlLibrary.Name = "ctlLibrary"
        Me.ctlLibrary.Size = New System.Drawing.Size(80, 24)
        Me.ctlLibrary.TabIndex = 28
        Me.ctlLibrary.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'cmdAddTechRule
        '
        Me.cmdAddTechRule.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdAddTechRule.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAddTechRule.Location = New System.Drawing.Point(228, 292)
        Me.cmdAddTechRule.Name = "cmdAddTechRule"
        Me.cmdAddTechRule.Size = New System.Drawing.Size(78, 24)
        Me.cmdAddTechRule.TabIndex = 25
        Me.cmdAddTechRule.Text = "&Technical"
        '
        'cmdAddFundRule
        '
        Me.cmdAddFundRule.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdAddFundRule.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAddFundRule.ImageAlign = System.Drawing.ContentAlignment.BottomRight
        Me.cmdAddFundRule.Location = New System.Drawing.Point(148, 292)
        Me.cmdAddFundRule.Name = "cmdAddFundRule"
        Me.cmdAddFundRule.Size = New System.Drawing.Size(76, 24)
        Me.cmdAddFundRule.TabIndex = 24
        Me.cmdAddFundRule.Text = "&Fundamental"
        Me.cmdAddFundRule.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblNewRule
        '
        Me.lblNewRule.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblNewRule.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNewRule.Location = New System.Drawing.Point(4, 296)
        Me.lblNewRule.Name = "lblNewRule"
        Me.lblNewRule.Size = New System.Drawing.Size(60, 16)
        Me.lblNewRule.TabIndex = 22
        Me.lblNewRule.Text = "Add Rule:"
        '
        'cmdDeleteRule
        '
        Me.cmdDeleteRule.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdDeleteRule.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdDeleteRule.Location = New System.Drawing.Point(259, 64)
        Me.cmdDeleteRule.Name = "cmdDeleteRule"
        Me.cmdDeleteRule.Size = New System.Drawing.Size(48, 20)
        Me.cmdDeleteRule.TabIndex = 20
        Me.cmdDeleteRule.Text = "&Delete"
        '
        'cmdMoveCriteriaUp
        '
        Me.cmdMoveCriteriaUp.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdMoveCriteriaUp.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdMoveCriteriaUp.Location = New System.Drawing.Point(259, 100)
        Me.cmdMoveCriteriaUp.Name = "cmdMoveCriteriaUp"
        Me.cmdMoveCriteriaUp.Size = New System.Drawing.Size(48, 20)
        Me.cmdMoveCriteriaUp.TabIndex = 19
        Me.cmdMoveCriteriaUp.Text = "&Up"
        '
        'cmdMoveCriteriaDown
        '
        Me.cmdMoveCriteriaDown.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdMoveCriteriaDown.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdMoveCriteriaDown.Location = New System.Drawing.Point(259, 124)
        Me.cmdMoveCriteriaDown.Name = "cmdMoveCriteriaDown"
        Me.cmdMoveCriteriaDown.Size = New System.Drawing.Size(48, 20)
        Me.cmdMoveCriteriaDown.TabIndex = 18
        Me.cmdMoveCriteriaDown.Text = "Do&wn"
        '
        'lvCriteriaRules
        '
        Me.lvCriteriaRules.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvCriteriaRules.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colRuleText, Me.colSymbol, Me.colCount})
        Me.lvCriteriaRules.ContextMenu = Me.mnuCriteriaRules
        Me.lvCriteriaRules.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lvCriteriaRules.FullRowSelect = True
        Me.lvCriteriaRules.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lvCriteriaRules.HideSelection = False
        Me.lvCriteriaRules.Location = New System.Drawing.Point(8, 20)
        Me.lvCriteriaRules.Name = "lvCriteriaRules"
        Me.lvCriteriaRules.Size = New System.Drawing.Size(244, 268)
        Me.lvCriteriaRules.TabIndex = 2
        Me.lvCriteriaRules.View = System.Windows.Forms.View.Details
        '
        'colRuleText
        '
        Me.colRuleText.Text = "Rules"
        Me.colRuleText.Width = 156
        '
        'colSymbol
        '
        Me.colSymbol.Text = "Symbol"
        '
        'colCount
        '
        Me.colCount.Text = "Count"
        Me.colCount.Width = 56
        '
        'mnuCriteriaRules
        '
        Me.mnuCriteriaRules.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuAddCriteriaRule, Me.mnuEditCriteriaRule, Me.mnuDeleteCriteriaRule, Me.MenuItem5, Me.mnuMoveCriteriaRuleUp, Me.mnuMoveCriteriaRuleDown})
        '
        'mnuAddCriteriaRule
        '
        Me.mnuAddCriteriaRule.Index = 0
        Me.mnuAddCriteriaRule.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuAddFundamentalRangeRule, Me.mnuAddTechFormulaRule})
        Me.mnuAddCriteriaRule.Text = "&Add Rule"
        '
        'mnuAddFundamentalRangeRule
        '
        Me.mnuAddFundamentalRangeRule.Index = 0
        Me.mnuAddFundamentalRangeRule.Text = "Fundamental Range"
        '
        'mnuAddTechFormulaRule
        '
        Me.mnuAddTechFormulaRule.Index = 1
        Me.mnuAddTechFormulaRule.Text = "Technical Formula"
        '
        'mnuEditCriteriaRule
        '
        Me.mnuEditCriteriaRule.Index = 1
        Me.mnuEditCriteriaRule.Text = "&Edit Rule"
        '
        'mnuDeleteCriteriaRule
        '
        Me.mnuDeleteCriteriaRule.Index = 2
        Me.mnuDeleteCriteriaRule.Text = "&Delete Rule"
        '
        'MenuItem5
        '
        Me.MenuItem5.Index = 3
        Me.MenuItem5.Text = "-"
        '
        'mnuMoveCriteriaRuleUp
        '
        Me.mnuMoveCriteriaRuleUp.Index = 4
        Me.mnuMoveCriteriaRuleUp.Text = "Move Rule &Up"
        '
        'mnuMoveCriteriaRuleDown
        '
        Me.mnuMoveCriteriaRuleDown.Index = 5
        Me.mnuMoveCriteriaRuleDown.Text = "&Move Rule Down"
        '
        'cmdEditRule
        '
        Me.cmdEditRule.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdEditRule.Enabled = False
        Me.cmdEditRule.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdEditRule.Location = New System.Drawing.Point(259, 40)
        Me.cmdEditRule.Name = "cmdEditRule"
        Me.cmdEditRule.Size = New System.Drawing.Size(48, 20)
        Me.cmdEditRule.TabIndex = 21
        Me.cmdEditRule.Text = "&Edit"
        '
        'Panel1
        '
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 180)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(312, 4)
        Me.Panel1.TabIndex = 24
        '
        'Splitter1
        '
        Me.Splitter1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Splitter1.Location = New System.Drawing.Point(0, 172)
        Me.Splitter1.MinExtra = 150
        Me.Splitter1.MinSize = 100
        Me.Splitter1.Name = "Splitter1"
        Me.Splitter1.Size = New System.Drawing.Size(312, 8)
        Me.Splitter1.TabIndex = 36
        Me.Splitter1.TabStop = False
        '
        'grpStartLists
        '
        Me.grpStartLists.Controls.Add(Me.lvStartLists)
        Me.grpStartLists.Controls.Add(Me.cmdAddStartList)
        Me.grpStartLists.Controls.Add(Me.cmdDeleteStartList)
        Me.grpStartLists.Dock = System.Windows.Forms.DockStyle.Top
        Me.grpStartLists.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grpStartLists.Location = New System.Drawing.Point(0, 8)
        Me.grpStartLists.Name = "grpStartLists"
        Me.grpStartLists.Size = New System.Drawing.Size(312, 164)
        Me.grpStartLists.TabIndex = 33
        Me.grpStartLists.TabStop = False
        Me.grpStartLists.Text = "Starting Population"
        '
        'lvStartLists
        '
        Me.lvStartLists.AllowDrop = True
        Me.lvStartLists.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvStartLists.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colListName, Me.colStartCount})
        Me.lvStartLists.ContextMenu = Me.mnuStartLists
        Me.lvStartLists.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lvStartLists.FullRowSelect = True
        Me.lvStartLists.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lvStartLists.HideSelection = False
        Me.lvStartLists.Location = New System.Drawing.Point(8, 20)
        Me.lvStartLists.Name = "lvStartLists"
        Me.lvStartLists.Size = New System.Drawing.Size(244, 135)
        Me.lvStartLists.TabIndex = 1
        Me.lvStartLists.View = System.Windows.Forms.View.Details
        '
        'colListName
        '
        Me.colListName.Text = "List Names"
        Me.colListName.Width = 215
        '
        'colStartCount
        '
        Me.colStartCount.Text = "Count"
        Me.colStartCount.Width = 56
        '
        'mnuStartLists
        '
        Me.mnuStartLists.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuAddStartList, Me.mnuDeleteStartList})
        '
        'mnuAddStartList
        '
        Me.mnuAddStartList.Index = 0
        Me.mnuAddStartList.Text = "&Add List"
        '
        'mnuDeleteStartList
        '
        Me.mnuDeleteStartList.Index = 1
        Me.mnuDeleteStartList.Text = "&Delete List"
        '
        'cmdAddStartList
        '
        Me.cmdAddStartList.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right
        Me.cmdAddStartList.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAddStartList.Location = New System.Drawing.Point(256, 40)
        Me.cmdAddStartList.Name = "cmdAddStartList"
        Me.cmdAddStartList.Size = New System.Drawing.Size(48, 20)
        Me.cmdAddStartList.TabIndex = 23
        Me.cmdAddStartList.Text = "&Add"
        '
        'cmdDeleteStartList
        '
        Me.cmdDeleteStartList.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right
        Me.cmdDeleteStartList.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdDeleteStartList.Location = New System.Drawing.Point(256, 64)
        Me.cmdDeleteStartList.Name = "cmdDeleteStartList"
        Me.cmdDeleteStartList.Size = New System.Drawing.Size(48, 20)
        Me.cmdDeleteStartList.TabIndex = 22
        Me.cmdDeleteStartList.Text = "&Delete"
        '
        'Panel2
        '
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel2.Location = New System.Drawing.Point(0, 0)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(312, 8)
        Me.Panel2.TabIndex = 37
        '
        'ImageList1
        '
        Me.ImageList1.ImageSize = New System.Drawing.Size(16, 16)
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        '
        'splListSplitter
        '
        Me.splListSplitter.Location = New System.Drawing.Point(568, 0)
        Me.splListSplitter.MinExtra = 312
        Me.splListSplitter.MinSize = 288
        Me.splListSplitter.Name = "splListSplitter"
        Me.splListSplitter.Size = New System.Drawing.Size(8, 504)
        Me.splListSplitter.TabIndex = 33
        Me.splListSplitter.TabStop = False
        '
        'pnlTreeViewControls
        '
        Me.pnlTreeViewControls.BackColor = System.Drawing.SystemColors.Control
        Me.pnlTreeViewControls.Controls.Add(Me.cmdRestore)
        Me.pnlTreeViewControls.Controls.Add(Me.cmdBackupLists)
        Me.pnlTreeViewControls.Controls.Add(Me.cmdCloneList)
        Me.pnlTreeViewControls.Controls.Add(Me.lblCountHeader)
        Me.pnlTreeViewControls.Controls.Add(Me.cmdDeleteList)
        Me.pnlTreeViewControls.Controls.Add(Me.lblSymbolListsHeader)
        Me.pnlTreeViewControls.Controls.Add(Me.cmdNewList)
        Me.pnlTreeViewControls.Controls.Add(Me.ctlNSTreeview)
        Me.pnlTreeViewControls.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlTreeViewControls.DockPadding.Right = 1
        Me.pnlTreeViewControls.Location = New System.Drawing.Point(0, 0)
        Me.pnlTreeViewControls.Name = "pnlTreeViewControls"
        Me.pnlTreeViewControls.Size = New System.Drawing.Size(568, 504)
        Me.pnlTreeViewControls.TabIndex = 34
        '
        'cmdRestore
        '
        Me.cmdRestore.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdRestore.Location = New System.Drawing.Point(8, 476)
        Me.cmdRestore.Name = "cmdRestore"
        Me.cmdRestore.TabIndex = 30
        Me.cmdRestore.Text = "Restore"
        Me.cmdRestore.Visible = False
        '
        'cmdBackupLists
        '
        Me.cmdBackupLists.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdBackupLists.Location = New System.Drawing.Point(92, 476)
        Me.cmdBackupLists.Name = "cmdBackupLists"
        Me.cmdBackupLists.TabIndex = 29
        Me.cmdBackupLists.Text = "Backup"
        Me.cmdBackupLists.Visible = False
        '
        'cmdCloneList
        '
        Me.cmdCloneList.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCloneList.Enabled = False
        Me.cmdCloneList.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCloneList.Location = New System.Drawing.Point(481, 476)
        Me.cmdCloneList.Name = "cmdCloneList"
        Me.cmdCloneList.Size = New System.Drawing.Size(76, 24)
        Me.cmdCloneList.TabIndex = 28
        Me.cmdCloneList.Text = "Duplicate"
        '
        'lblCountHeader
        '
        Me.lblCountHeader.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCountHeader.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCountHeader.Location = New System.Drawing.Point(491, 8)
        Me.lblCountHeader.Name = "lblCountHeader"
        Me.lblCountHeader.Size = New System.Drawing.Size(53, 16)
        Me.lblCountHeader.TabIndex = 26
        Me.lblCountHeader.Text = "Count:"
        '
        'cmdDeleteList
        '
        Me.cmdDeleteList.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdDeleteList.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdDeleteList.Location = New System.Drawing.Point(397, 476)
        Me.cmdDeleteList.Name = "cmdDeleteList"
        Me.cmdDeleteList.Size = New System.Drawing.Size(76, 24)
        Me.cmdDeleteList.TabIndex = 23
        Me.cmdDeleteList.Text = "Delete List"
        '
        'lblSymbolListsHeader
        '
        Me.lblSymbolListsHeader.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSymbolListsHeader.Location = New System.Drawing.Point(20, 8)
        Me.lblSymbolListsHeader.Name = "lblSymbolListsHeader"
        Me.lblSymbolListsHeader.Size = New System.Drawing.Size(76, 16)
        Me.lblSymbolListsHeader.TabIndex = 22
        Me.lblSymbolListsHeader.Text = "Symbol Lists:"
        '
        'cmdNewList
        '
        Me.cmdNewList.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdNewList.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdNewList.Location = New System.Drawing.Point(313, 476)
        Me.cmdNewList.Name = "cmdNewList"
        Me.cmdNewList.Size = New System.Drawing.Size(76, 24)
        Me.cmdNewList.TabIndex = 24
        Me.cmdNewList.Text = "New List"
        '
        'ctlNSTreeview
        '
        Me.ctlNSTreeview.AllowDrop = True
        Me.ctlNSTreeview.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ctlNSTreeview.LoadingTreeview = False
        Me.ctlNSTreeview.Location = New System.Drawing.Point(8, 24)
        Me.ctlNSTreeview.Name = "ctlNSTreeview"
        Me.ctlNSTreeview.Size = New System.Drawing.Size(551, 448)
        Me.ctlNSTreeview.TabIndex = 27
        Me.ctlNSTreeview.TriStateEnabled = False
        '
        'mnuFolderMenu
        '
        Me.mnuFolderMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuFolder_AddGroupList, Me.mnuFolder_AddStaticList, Me.mnuFolder_AddScanList, Me.MenuItem8, Me.mnuFolder_NewFolder, Me.mnuFolder_DeleteFolder, Me.mnuFolder_RenameFolder, Me.MenuItem2, Me.mnuFolder_ListMaintenance})
        '
        'mnuFolder_AddScanList
        '
        Me.mnuFolder_AddScanList.Index = 2
        Me.mnuFolder_AddScanList.Text = "&New OmniScan List"
        '
        'mnuFolder_AddStaticList
        '
        Me.mnuFolder_AddStaticList.Index = 1
        Me.mnuFolder_AddStaticList.Text = "&New ""My Symbols"" List"
        '
        'mnuFolder_AddGroupList
        '
        Me.mnuFolder_AddGroupList.Index = 0
        Me.mnuFolder_AddGroupList.Text = "&New Custom Group"
        '
        'MenuItem8
        '
        Me.MenuItem8.Index = 3
        Me.MenuItem8.Text = "-"
        '
        'mnuFolder_NewFolder
        '
        Me.mnuFolder_NewFolder.Index = 4
        Me.mnuFolder_NewFolder.Text = "New Folder"
        '
        'mnuFolder_DeleteFolder
        '
        Me.mnuFolder_DeleteFolder.Index = 5
        Me.mnuFolder_DeleteFolder.Text = "Delete Folder"
        '
        'mnuFolder_RenameFolder
        '
        Me.mnuFolder_RenameFolder.Index = 6
        Me.mnuFolder_RenameFolder.Text = "Rename Folder"
        '
        'MenuItem2
        '
        Me.MenuItem2.Index = 7
        Me.MenuItem2.Text = "-"
        '
        'mnuFolder_ListMaintenance
        '
        Me.mnuFolder_ListMaintenance.Index = 8
        Me.mnuFolder_ListMaintenance.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuFolder_BackupLists, Me.mnuFolder_RestoreLists})
        Me.mnuFolder_ListMaintenance.Text = "List Maintenance"
        '
        'mnuFolder_BackupLists
        '
        Me.mnuFolder_BackupLists.Index = 0
        Me.mnuFolder_BackupLists.Text = "Backup Custom Lists"
        '
        'mnuFolder_RestoreLists
        '
        Me.mnuFolder_RestoreLists.Index = 1
        Me.mnuFolder_RestoreLists.Text = "Restore Custom Lists"
        '
        'mnuListMenu
        '
        Me.mnuListMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuList_AddStaticList, Me.mnuList_AddGroup, Me.mnuList_AddScanList, Me.mnuList_DeleteList, Me.mnuList_CloneList, Me.mnuList_SaveAsSeparator, Me.mnuList_SaveSymbolsAs, Me.mnuSeparator2, Me.mnuList_RenameList, Me.mnuList_MoveSeparator, Me.mnuList_MoveList, Me.mnuList_ImportSeparator, Me.mnuList_Import, Me.mnuList_Export, Me.MenuItem1, Me.mnuList_ListMaintenance})
        '
        'mnuList_AddScanList
        '
        Me.mnuList_AddScanList.Index = 2
        Me.mnuList_AddScanList.Text = "&New OmniScan List"
        '
        'mnuList_AddStaticList
        '
        Me.mnuList_AddStaticList.Index = 0
        Me.mnuList_AddStaticList.Text = "&New ""My Symbols"" List"
        '
        'mnuList_AddGroup
        '
        Me.mnuList_AddGroup.Index = 1
        Me.mnuList_AddGroup.Text = "&New Custom Group"
        '
        'mnuList_DeleteList
        '
        Me.mnuList_DeleteList.Index = 3
        Me.mnuList_DeleteList.Text = "&Delete List"
        '
        'mnuList_CloneList
        '
        Me.mnuList_CloneList.Index = 4
        Me.mnuList_CloneList.Text = "D&uplicate List"
        '
        'mnuList_SaveAsSeparator
        '
        Me.mnuList_SaveAsSeparator.Index = 5
        Me.mnuList_SaveAsSeparator.Text = "-"
        '
        'mnuList_SaveSymbolsAs
        '
        Me.mnuList_SaveSymbolsAs.Index = 6
        Me.mnuList_SaveSymbolsAs.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuList_ConvertToStatic, Me.mnuList_ConvertToGroup})
        Me.mnuList_SaveSymbolsAs.Text = "Save Symbols As..."
        '
        'mnuList_ConvertToStatic
        '
        Me.mnuList_ConvertToStatic.Index = 0
        Me.mnuList_ConvertToStatic.Text = "New ""My Symbols"" List"
        '
        'mnuList_ConvertToGroup
        '
        Me.mnuList_ConvertToGroup.Index = 1
        Me.mnuList_ConvertToGroup.Text = "New Custom Group"
        '
        'mnuSeparator2
        '
        Me.mnuSeparator2.Index = 7
        Me.mnuSeparator2.Text = "-"
        '
        'mnuList_RenameList
        '
        Me.mnuList_RenameList.Index = 8
        Me.mnuList_RenameList.Text = "&Rename"
        '
        'mnuList_MoveSeparator
        '
        Me.mnuList_MoveSeparator.Index = 9
        Me.mnuList_MoveSeparator.Text = "-"
        '
        'mnuList_MoveList
        '
        Me.mnuList_MoveList.Index = 10
        Me.mnuList_MoveList.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem7, Me.mnuList_MoveToNew})
        Me.mnuList_MoveList.Text = "Move To Folder"
        '
        'MenuItem7
        '
        Me.MenuItem7.Index = 0
        Me.MenuItem7.Text = "-"
        '
        'mnuList_MoveToNew
        '
        Me.mnuList_MoveToNew.Index = 1
        Me.mnuList_MoveToNew.Text = "[New Folder]"
        '
        'mnuList_ImportSeparator
        '
        Me.mnuList_ImportSeparator.Index = 11
        Me.mnuList_ImportSeparator.Text = "-"
        '
        'mnuList_Import
        '
        Me.mnuList_Import.Index = 12
        Me.mnuList_Import.Text = "&Import List"
        '
        'mnuList_Export
        '
        Me.mnuList_Export.Index = 13
        Me.mnuList_Export.Text = "&Export List"
        '
        'MenuItem1
        '
        Me.MenuItem1.Index = 14
        Me.MenuItem1.Text = "-"
        '
        'mnuList_ListMaintenance
        '
        Me.mnuList_ListMaintenance.Index = 15
        Me.mnuList_ListMaintenance.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuList_BackupLists, Me.mnuList_RestoreLists})
        Me.mnuList_ListMaintenance.Text = "List Maintenance"
        '
        'mnuList_BackupLists
        '
        Me.mnuList_BackupLists.Index = 0
        Me.mnuList_BackupLists.Text = "Backup OmniScan Lists"
        '
        'mnuList_RestoreLists
        '
        Me.mnuList_RestoreLists.Index = 1
        Me.mnuList_RestoreLists.Text = "Restore OmniScan Lists"
        '
        'ctlOmniScans
        '
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.Controls.Add(Me.pnlListDefinition)
        Me.Controls.Add(Me.splListSplitter)
        Me.Controls.Add(Me.pnlTreeViewControls)
        Me.Name = "ctlOmniScans"
        Me.Size = New System.Drawing.Size(888, 504)
        Me.pnlListDefinition.ResumeLayout(False)
        Me.grpCriteriaRules.ResumeLayout(False)
        Me.grpStartLists.ResumeLayout(False)
        Me.pnlTreeViewControls.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
