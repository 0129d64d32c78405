Option Strict Off
Option Explicit On

''' <summary>The mouse capture calls of ctlChart (user32 SetCapture/ReleaseCapture) in managed form, and the click command it sends.</summary>
Partial Public Class ctlChart

    ''' <summary>What a click on a strategy's track in the signal tree asks of the strategy (ClickTrack's nButton).</summary>
    Friend Enum enuSigClickCommand As Short
        OSIG_CLICK_DOWN = 1
    End Enum

    ''' <summary>Sends every mouse event to the control whose handle is hWnd; returns the handle that had it (0 if none).</summary>
    Private Function SetCapture(ByVal hWnd As Integer) As Integer
        Dim oControl As System.Windows.Forms.Control = System.Windows.Forms.Control.FromHandle(New IntPtr(hWnd))
        If oControl Is Nothing Then Return 0
        oControl.Capture = True
        Return hWnd
    End Function

    ''' <summary>Ends this control's mouse capture; nonzero on success.</summary>
    Private Function ReleaseCapture() As Integer
        Me.Capture = False
        Return 1
    End Function

End Class
