Partial Class ctlOmniScans
    Inherits AlbeTix.ctlVB6UserControlBase

#Region " Windows Form Designer generated code "

    Friend WithEvents mnuMoveCriteriaRuleUp As System.Windows.Forms.MenuItem
    Friend WithEvents mnuMoveCriteriaRuleDown As System.Windows.Forms.MenuItem
    Friend WithEvents mnuAddStartList As System.Windows.Forms.MenuItem
    Friend WithEvents mnuDeleteStartList As System.Windows.Forms.MenuItem
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents pnlTreeViewControls As System.Windows.Forms.Panel
    Friend WithEvents cmdDeleteList As System.Windows.Forms.Button
    Friend WithEvents cmdNewList As System.Windows.Forms.Button
    Friend WithEvents ctlNSTreeview As DordaZa.ctlNSTreeview
    Friend WithEvents mnuAddFundamentalRangeRule As System.Windows.Forms.MenuItem
    Friend WithEvents mnuAddTechFormulaRule As System.Windows.Forms.MenuItem
    Friend WithEvents cmdCloneList As System.Windows.Forms.Button
    Friend WithEvents mnuLibrary As System.Windows.Forms.ContextMenu
    Friend WithEvents cmdAddTechRule As System.Windows.Forms.Button
    Friend WithEvents cmdAddFundRule As System.Windows.Forms.Button
    Friend WithEvents cmdDeleteRule As System.Windows.Forms.Button
    Friend WithEvents cmdMoveCriteriaUp As System.Windows.Forms.Button
    Friend WithEvents cmdMoveCriteriaDown As System.Windows.Forms.Button
    Friend WithEvents lvCriteriaRules As System.Windows.Forms.ListView
    Friend WithEvents grpCriteriaRules As System.Windows.Forms.GroupBox
    Friend WithEvents Splitter1 As System.Windows.Forms.Splitter
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents cmdBackupLists As System.Windows.Forms.Button
    Friend WithEvents cmdEditRule As System.Windows.Forms.Button
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents lblCountHeader As System.Windows.Forms.Label
    Friend WithEvents lblSymbolListsHeader As System.Windows.Forms.Label
    Friend WithEvents lblNewRule As System.Windows.Forms.Label
    Friend WithEvents mnuFolderMenu As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuFolder_NewFolder As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFolder_DeleteFolder As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFolder_RenameFolder As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem8 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuListMenu As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuSeparator2 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditCriteriaRule As System.Windows.Forms.MenuItem
    Friend WithEvents ctlLibrary As OTUtility2008.ctlDropDownButton
    Friend WithEvents colRuleText As System.Windows.Forms.ColumnHeader
    Friend WithEvents colSymbol As System.Windows.Forms.ColumnHeader
    Friend WithEvents colCount As System.Windows.Forms.ColumnHeader
    Friend WithEvents colListName As System.Windows.Forms.ColumnHeader
    Friend WithEvents colStartCount As System.Windows.Forms.ColumnHeader
    Friend WithEvents cmdRestore As System.Windows.Forms.Button
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuList_ListMaintenance As System.Windows.Forms.MenuItem
    Friend WithEvents mnuList_BackupLists As System.Windows.Forms.MenuItem
    Friend WithEvents mnuList_RestoreLists As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFolder_ListMaintenance As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFolder_BackupLists As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFolder_RestoreLists As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem7 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuList_AddScanList As System.Windows.Forms.MenuItem
    Friend WithEvents mnuList_AddStaticList As System.Windows.Forms.MenuItem

#End Region


End Class
