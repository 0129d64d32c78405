' Declares the project constants and the shared module-level fields (window handles, manager
' objects, administrator-message state) that the rest of the assembly reads and assigns. Public
' members are also visible outside the assembly.
Option Strict On
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

Public Module modMain
    'GUIDs are defined in 'modGUIDs

    Friend Const PROJECT_NAME As String = "DataFeed"
    Friend Const PROJECT_NAME_SHORT As String = "NSData"
    Friend Const PROJECT_NAMESPACE As String = "DordaZa"
    Friend Const PROJECT_ASSEMBLY_KEY As String = "X:\VB60\Dlls\NSData.snk"

    ''' <summary>
    ''' These path constants begin with a backslash, so they must be appended to a folder path that
    ''' has no trailing separator.
    ''' </summary>
    Friend Const VENDORSDATABASE As String = "\Dlls\Vendors.otd"
    Friend Const INDEXTRANSLATIONID As String = "NSData"
    Friend Const FUTURESTRANSLATIONID As String = "11"
    Friend Const WEBINI As String = "\Database\OTWeb.INI"

    Friend Const INI_DB As String = "\OT.otd"
    Friend Const INI_TABLE As String = "INI"

    ''' <summary>
    ''' Stays 0 until code assigns a handle.
    ''' </summary>
    Friend mnConnectionHandle As Integer

    Public gsRootPath As String
    Public gsPath As String

    Public goDPMgr As IOTDPMgr
    Public goIndiLib As CIndicatorLibBase

    Public gnAppWindow As IntPtr
    ''' <summary>
    ''' The message strings start as "" rather than Nothing, so string operations on them work
    ''' before any message is loaded.
    ''' </summary>
    Public gsAdminMessageTitle As String = ""
    Public gsAdminMessageText As String = ""
    Public gsComputerId As String = ""
    ''' <summary>
    ''' IntPtr fields default to IntPtr.Zero until a window handle is stored.
    ''' </summary>
    Public gnFLAppWindow As IntPtr
    Public gnAdminMessageId As Integer
    Public goSymbolListManager As CSymbolListManager
    Public goGroupsManager As CCustomGroupManager
    ''' <summary>
    ''' Defaults to False until set.
    ''' </summary>
    Friend gbAdminMsgSaved As Boolean
    Friend moTranslation As OTVendorUtils2008.OTVendorUtils
    Friend mnTranslation As Integer
    Friend gctlOmniScans As ctlOmniScans
    Friend goSecurity As CSecurity
    Friend gsNirvanaINI As String
End Module
