' Defines part of a user control that COM clients can host, with the ComClass attribute supplying
' its class, interface and event GUIDs. It declares the events the control raises to its host, a
' PostMessage import with two private window message IDs, and fields for the current tree nodes,
' layout sizing and state flags. The constructor builds the designer-created child controls.
Option Strict Off
Option Explicit On

Imports AlbeTix
Imports AlbeTix.modMessages
Imports AlbeTix.ctlVB6UserControlBase
Imports AlbeTix.cVB6FontPicture
Imports AlbeTix.cException

Imports OTUtility2008
Imports OTUtility2008.modMethods

Imports OTVBA2008
Imports System.ComponentModel

<ComClass("8FF00D7B-9087-48A3-8848-ACB8B9D35680", "807392F7-AD73-4388-9269-BF5AB8D0B6DD", "B07B1010-62B1-43E2-9C3C-D27AF943453B")> _
Partial Public Class ctlOmniScans
    Inherits AlbeTix.ctlVB6UserControlBase

    ''' <summary>
    ''' Because ComClass is given an event GUID, these events are also exposed to COM clients
    ''' through an event interface.
    ''' </summary>
    Public Event CopySymbolsToList As CopySymbolsToListEventHandler
    Public Event UpdateSymbolCount As UpdateSymbolCountEventHandler
    Public Event StaticSymbolAdded As StaticSymbolAddedEventHandler
    Public Event StaticSymbolDeleted As StaticSymbolDeletedEventHandler
    Public Event MessageBox As MessageBoxEventHandler
    Public Event ReleaseDatabaseObjects As ReleaseDatabaseObjectsEventHandler
    Public Event ReOpenDatabaseObjects As ReOpenDatabaseObjectsEventHandler

    'API Calls
    Private Declare Function PostMessage Lib "user32" Alias "PostMessageA" (ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal Int32 As Integer) As Integer
    ''' <summary>
    ''' Messages from WM_APP upward are reserved for application use, so OS_RENAME_LIST is
    ''' &amp;H8001 and OS_ADDNEW_LIST is &amp;H8002.
    ''' </summary>
    Private Const WM_APP As Integer = &H8000
    Private Const OS_RENAME_LIST As Integer = WM_APP + 1
    Private Const OS_ADDNEW_LIST As Integer = WM_APP + 2

    Private mnodCurrentFolderNode As System.Windows.Forms.TreeNode
    Private mnodCurrentListNode As System.Windows.Forms.TreeNode
    Private masFundamentalFields As ArrayList
    Private mnTreeViewMinWidth As Integer
    Private mdblTreeViewWidthProportion As Double
    Private mnTabListDefinitionMinWidth As Integer
    Private mdblTabCriteriaWidthProportion As Double
    Private mbCriteriaRuleUpdating As Boolean
    Private mbIsInitialized As Boolean
    Private mbIsProcessing As Boolean
    Private mbPositionInitialized As Boolean

#Region "Windows Form Designer generated code "
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' The base constructor runs first, so the inherited control exists before InitializeComponent
    ''' adds child controls.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub
#End Region

End Class
