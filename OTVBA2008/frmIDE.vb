' Declares the IDE form's part that holds its designer controls, the Compile and Delete events it
' exposes, two output-length caps and the fields that carry editor state between the form's
' handlers. Dispose releases the designer's component container first and then hands off to the
' AlbeTix.frmBase cleanup.
Imports System.ComponentModel
Imports Microsoft.Win32
Imports System.Resources.ResXResourceWriter
Imports System.Resources.ResXResourceReader
Imports System.Windows.Forms
Imports System.Text

Partial Public Class frmIDE
    Inherits AlbeTix.frmBase

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Disposing is True only on an explicit Dispose call, so managed components are released
        ' then and not during finalization.
        If disposing Then
            ' The container stays Nothing when the designer created no non-visual components, so
            ' it is checked before use.
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        ' The base call runs whether or not disposing is True, so frmBase always gets its own
        ' cleanup.
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets handler methods bind to these controls' events through Handles clauses.
    ''' </summary>
    Friend WithEvents tabControl As System.Windows.Forms.TabControl
    Friend WithEvents tabBuild As System.Windows.Forms.TabPage
    Friend WithEvents tabRuntime As System.Windows.Forms.TabPage
    Friend WithEvents tabDebug As System.Windows.Forms.TabPage
    Friend WithEvents txtRuntimeErrors As System.Windows.Forms.TextBox
    Friend WithEvents txtDebug As System.Windows.Forms.TextBox
    Friend WithEvents txtBuild As System.Windows.Forms.TextBox
    Friend WithEvents TreeView1 As System.Windows.Forms.TreeView
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents mnuMainMenu As System.Windows.Forms.MainMenu
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents cmdCompile As System.Windows.Forms.Button
    Friend WithEvents mnuFileNew As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFileSave As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFileClose As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFile As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPopup As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuPopupNew As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPopupSave As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPopupDelete As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPopupCompile As System.Windows.Forms.MenuItem
    Friend WithEvents pnlTop As System.Windows.Forms.Panel
    Friend WithEvents pnlBottom As System.Windows.Forms.Panel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents pnlTopLeft As System.Windows.Forms.Panel
    Friend WithEvents SplitterBottom As System.Windows.Forms.Splitter
    Friend WithEvents pnlTopRight As System.Windows.Forms.Panel
    Friend WithEvents pnlTopFill As System.Windows.Forms.Panel
    Friend WithEvents SplitterTopLeft As System.Windows.Forms.Splitter
    Friend WithEvents SplitterTopRight As System.Windows.Forms.Splitter
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents chkInsertParams As System.Windows.Forms.CheckBox
    Friend WithEvents cmdInsert As System.Windows.Forms.Button
    Friend WithEvents mnuPopupNewMeasurement As System.Windows.Forms.MenuItem

    ''' <summary>
    ''' The runtime and debug caps share the same value, 250000.
    ''' </summary>
    Private Const MAX_RUNTIME_OUTPUT_LENGTH As Integer = 250000
    Private Const MAX_DEBUG_OUTPUT_LENGTH As Integer = 250000

    ''' <summary>
    ''' Callers subscribe with AddHandler or Handles, and the delegate types set each handler's
    ''' signature.
    ''' </summary>
    Public Event Compile As CompileEventHandler
    Public Event Delete As DeleteEventHandler

    ''' <summary>
    ''' Friend access lets code elsewhere in the assembly reach the editor control directly.
    ''' </summary>
    Friend moTextEditorControl As Editor.TextEditorControl
    Private mbADVANCDEDMODE As Boolean
    Private moFilePathTable As SortedList
    Private msSelectedNode As String
    Private mbDirty As Boolean
    ''' <summary>
    ''' Only msFileName starts as an empty string, while msCode and the other strings start as
    ''' Nothing until assigned.
    ''' </summary>
    Private msFileName As String = ""
    Private msCode As String

    ''' <summary>
    ''' This field is declared without New, so it stays Nothing until a StringBuilder is assigned to
    ''' it.
    ''' </summary>
    Private msDebugMsg As StringBuilder

End Class
