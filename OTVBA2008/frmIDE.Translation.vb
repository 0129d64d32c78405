' Sets the IDE window's visible text through TL: its title, tab captions, buttons, insert options,
' the File/Edit/Build/Help menus and the matching popup menu, plus tooltips. It also declares a
' three-value tab enum and two delegate signatures for compile and delete notifications.
' TranslateForm overrides the base form's method and holds no state, so running it again simply
' reassigns the same translated strings.
Imports AlbeTix

Partial Public Class frmIDE
	Inherits AlbeTix.frmBase

    ''' <summary>
    ''' Numbers the IDE's three output tabs (build, debug, runtime) from 0 in declared order,
    ''' matching the tabs captioned in TranslateForm.
    ''' </summary>
    Friend Enum enuSwitchToTab
        enuBuild
        enuDebug
        enuRuntime
    End Enum

    ''' <summary>
    ''' Signature for compile notifications: the compile type comes from enuVBACompileProject,
    ''' sProject names the project and bForce is passed through as a flag.
    ''' </summary>
    Public Delegate Sub CompileEventHandler(ByVal sender As Object, ByVal nCompileType As enuVBACompileProject, ByVal sProject As String, ByVal bForce As Boolean)
    ''' <summary>
    ''' Delete notifications carry only the file name, with no sender argument.
    ''' </summary>
    Public Delegate Sub DeleteEventHandler(ByVal sFileName As String)

    ''' <summary>
    ''' Every caption goes through TL, so translations must keep their own "&amp;" marker if the
    ''' control is to keep a keyboard access key.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        Me.Text = TL("OmniLanguage IDE")
        tabBuild.Text = TL("Build")
        tabRuntime.Text = TL("Runtime Errors")
        tabDebug.Text = TL("Debug")
        cmdOK.Text = TL("&OK")
        cmdCompile.Text = TL("&Compile")
        cmdInsert.Text = TL("&Insert")
        chkInsertParams.Text = TL("Insert &Parameters")
        chkInsertLongNames.Text = TL("Insert &Long Names")
        chkInsertCodeOnly.Text = TL("Insert &Code Only")
        mnuFile.Text = TL("&File")
        mnuFileNew.Text = TL("&New...")
        mnuFileNewIndicator.Text = TL("&Indicator...")
        mnuFileNewSystem.Text = TL("&System...")
        mnuFileNewStop.Text = TL("S&top...")
        mnuFileNewProject.Text = TL("&Project...")
        mnuFileSave.Text = TL("&Save")
        mnuFileSaveAs.Text = TL("&Save As...")
        mnuFileDelete.Text = TL("&Delete...")
        mnuFilePrint.Text = TL("&Print...")
        mnuFileClose.Text = TL("&Close")
        ' The popup menu repeats the File menu's New/Save/Delete/Print items and adds Compile, so
        ' both sets are translated separately.
        mnuPopupNew.Text = TL("&New...")
        mnuPopupNewIndicator.Text = TL("&Indicator...")
        mnuPopupNewSystem.Text = TL("&System...")
        mnuPopupNewStop.Text = TL("S&top...")
        mnuPopupNewProject.Text = TL("&Project...")
        mnuPopupSave.Text = TL("&Save")
        mnuPopupSaveAs.Text = TL("&Save As...")
        mnuPopupDelete.Text = TL("&Delete...")
        mnuPopupPrint.Text = TL("&Print...")
        mnuPopupCompile.Text = TL("&Compile")
        mnuEdit.Text = TL("&Edit")
        mnuEditUndo.Text = TL("&Undo")
        mnuEditRedo.Text = TL("&Redo")
        mnuEditCut.Text = TL("Cu&t")
        mnuEditCopy.Text = TL("&Copy")
        mnuEditPaste.Text = TL("&Paste")
        mnuEditDelete.Text = TL("&Delete")
        mnuEditSelectAll.Text = TL("Select &All")
        mnuEditGoTo.Text = TL("&Go To...")
        mnuEditComment.Text = TL("Co&mment Selection")
        mnuEditUncomment.Text = TL("Unc&omment Selection")
        mnuEditIncreaseIndent.Text = TL("&Increase Line Indent")
        mnuEditDecreaseIndent.Text = TL("Decrea&se Line Indent")
        mnuBuild.Text = TL("&Build")
        mnuBuildCompileAll.Text = TL("&Compile All Projects")
        mnuBuildCompile.Text = TL("Compile Current &Project")
        mnuHelp.Text = TL("&Help")
        mnuHelpContents.Text = TL("&Contents")
        mnuHelpIndex.Text = TL("&Index")
        mnuHelpSearch.Text = TL("&Search")
        ' Plain controls get tooltips through the ToolTip1 component, while the tab pages below
        ' use their own ToolTipText property.
        ToolTip1.SetToolTip(TreeView1, TL("List of projects and files."))
        ToolTip1.SetToolTip(cmdCompile, TL("Compile all projects."))
        ToolTip1.SetToolTip(cmdOK, TL("Close, and Compile if necessary."))
        ToolTip1.SetToolTip(cmdInsert, TL("Insert the selected code"))
        ToolTip1.SetToolTip(chkInsertParams, TL("When inserting code, also insert parameters."))
        ToolTip1.SetToolTip(chkInsertLongNames, TL("Insert long name, or short name."))
        ToolTip1.SetToolTip(chkInsertCodeOnly, TL("Insert code contained inside the formula, or the formula name."))
        tabBuild.ToolTipText = TL("Displays build errors.")
        tabDebug.ToolTipText = TL("Displays debugging information.")
        tabRuntime.ToolTipText = TL("Displays runtime errors.")
    End Sub
End Class
