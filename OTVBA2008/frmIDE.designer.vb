Partial Class frmIDE
    Inherits AlbeTix.frmBase
#Region " Windows Form Designer generated code "

    Friend WithEvents ctlFormulaBuildingBlocks1 As ctlFormulaBuildingBlocks
    Friend WithEvents chkInsertLongNames As System.Windows.Forms.CheckBox
    Friend WithEvents chkInsertCodeOnly As System.Windows.Forms.CheckBox
    Friend WithEvents mnuEdit As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditCut As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditCopy As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditPaste As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditDelete As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditSelectAll As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditGoTo As System.Windows.Forms.MenuItem
    Friend WithEvents mnuBuild As System.Windows.Forms.MenuItem
    Friend WithEvents mnuBuildCompile As System.Windows.Forms.MenuItem
    Friend WithEvents mnuBuildCompileAll As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFileDelete As System.Windows.Forms.MenuItem
    Friend WithEvents mnuHelp As System.Windows.Forms.MenuItem
    Friend WithEvents mnuHelpContents As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditUndo As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditRedo As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditComment As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditUncomment As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditIncreaseIndent As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditDecreaseIndent As System.Windows.Forms.MenuItem
    Friend WithEvents mnuHelpIndex As System.Windows.Forms.MenuItem
    Friend WithEvents mnuHelpSearch As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFilePrint As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFileSaveAs As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPopupSaveAs As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPopupPrint As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFileNewIndicator As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFileNewSystem As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFileNewStop As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFileNewProject As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFileNewSeparator1 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFileSeparator1 As System.Windows.Forms.MenuItem
    Friend WithEvents menuFileSeperator2 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditSeparator1 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditSeparator2 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditSeparator3 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditSeparator4 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPopupSeparator1 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPopupSeparator2 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPopupNewIndicator As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPopupNewStop As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem4 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPopupNewProject As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPopupNewSystem As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFileNewMeasurement As System.Windows.Forms.MenuItem

#End Region
End Class
