Option Strict Off
Option Explicit On

Imports AlbeTix

''' <summary>
''' The toolbars' questions to the main window (goOTCallBack, INSToolbarsInfo), answered with the
''' start-up values while no main window has registered.
''' </summary>
Public Module modCallbackToolbar

    Public Function CallbackMode() As enuMode
        If goOTCallBack Is Nothing Then Return enuMode.STARTUP_MODE
        Return goOTCallBack.Mode
    End Function

    Public Function CallbackMenuEnabled() As Boolean
        If goOTCallBack Is Nothing Then Return True
        Return goOTCallBack.MDIMenuEnabled
    End Function

    ''' <summary>The main window as a form, or Nothing.</summary>
    Public Function CallbackMDIForm() As System.Windows.Forms.Form
        If goOTCallBack Is Nothing Then Return Nothing
        Return TryCast(System.Windows.Forms.Control.FromHandle(New IntPtr(goOTCallBack.MDIWindowHandle)), System.Windows.Forms.Form)
    End Function

End Module
