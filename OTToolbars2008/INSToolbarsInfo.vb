' Declares what the toolbar library reads from and asks of its host. This covers the MDI frame's
' position, size, border and title metrics, its enabled and window state, the status bar's
' geometry and visibility, the floating toolbar's position and visibility, and the current mode.
' modMain holds the implementation in goOTCallBack.
Option Explicit On

Imports System.Runtime.InteropServices

Imports AlbeTix

''' <summary>
''' Fixed COM identity, so keep the Guid and member order stable for existing clients.
''' </summary>
<Guid("98A482C1-A826-41B3-9650-DCDE8A0713CA")> _
Public Interface INSToolbarsInfo

#Region "Floating Toolbar"
    '------------------------------------------------------------------------------
    Sub FLMove(ByVal fLeft As Single, ByVal fTop As Single)
    ''' <summary>
    ''' Settable visibility, paired with FLMove, for the floating toolbar.
    ''' </summary>
    Property FLVisible() As Boolean
#End Region

    ' MDI Properties
    ReadOnly Property MDILeft() As Single
    ReadOnly Property MDITop() As Single
    ReadOnly Property MDIWidth() As Single
    ReadOnly Property MDIHeight() As Single

    ReadOnly Property MDITitleHeight() As Single
    ReadOnly Property MDIBorderWidth() As Single
    ReadOnly Property MDIEnabled() As Boolean
    ReadOnly Property MDIMenuEnabled() As Boolean
    ReadOnly Property MDIWindowState() As Integer
    ReadOnly Property MDIWindowHandle() As Integer

    ' MDI Methods
    Sub MDIRetile()
    Sub MDISetModeBarStatus(ByVal bModeBarVisible As Boolean)


    '------------------------------------------------------------------------------ 
    ReadOnly Property MDISTBStatusBarTop() As Single
    ReadOnly Property MDISTBStatusBarHeight() As Single

    ''' <summary>
    ''' Unlike the other status bar members, this one is read-write, so the caller can show or hide
    ''' the host's status bar.
    ''' </summary>
    Property MDISTBStatusBarVisible() As Boolean


    '------------------------------------------------------------------------------ 
    Sub ShowChartBookCharts(ByVal bVisible As Boolean)

    ReadOnly Property Mode() As enuMode

End Interface
