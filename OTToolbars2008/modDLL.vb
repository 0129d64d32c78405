Option Strict Off
Option Explicit On

''' <summary>
''' The user32 calls the toolbars and the main window use, in managed form (user32 is not to be had):
''' PostMessage queues the message to the window's own WndProc on its UI thread; GetSystemMetrics.
''' </summary>
Public Module modDLL

    ''' <summary>
    ''' Queues wMsg for the window hWnd and returns at once (non-zero when queued, 0 when hWnd is no
    ''' window of this program). The window handles it in its WndProc, after the messages before it.
    ''' </summary>
    Public Function PostMessage(ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
        Dim oCtrl As System.Windows.Forms.Control
        Dim oMsg As System.Windows.Forms.Message

        oCtrl = System.Windows.Forms.Control.FromHandle(New IntPtr(hWnd))
        If oCtrl Is Nothing OrElse oCtrl.IsDisposed OrElse Not oCtrl.IsHandleCreated Then Return 0

        oMsg = System.Windows.Forms.Message.Create(New IntPtr(hWnd), wMsg, New IntPtr(wParam), New IntPtr(lParam))
        oCtrl.BeginInvoke(New Action(Of System.Windows.Forms.Control, System.Windows.Forms.Message)(AddressOf DeliverMessage), oCtrl, oMsg)
        Return 1
    End Function

    ''' <summary>
    ''' The system metric nIndex (the Win32 SM_ numbers the program uses) from SystemInformation; 0 for an index not
    ''' kept here, as the API answers an unknown index.
    ''' </summary>
    Public Function GetSystemMetrics(ByVal nIndex As Integer) As Integer
        Select Case nIndex
            Case 0 : Return System.Windows.Forms.SystemInformation.PrimaryMonitorSize.Width      ' SM_CXSCREEN
            Case 1 : Return System.Windows.Forms.SystemInformation.PrimaryMonitorSize.Height     ' SM_CYSCREEN
            Case 2 : Return System.Windows.Forms.SystemInformation.VerticalScrollBarWidth        ' SM_CXVSCROLL
            Case 3 : Return System.Windows.Forms.SystemInformation.HorizontalScrollBarHeight     ' SM_CYHSCROLL
            Case 4 : Return System.Windows.Forms.SystemInformation.CaptionHeight                 ' SM_CYCAPTION
            Case 5 : Return System.Windows.Forms.SystemInformation.BorderSize.Width              ' SM_CXBORDER
            Case 6 : Return System.Windows.Forms.SystemInformation.BorderSize.Height             ' SM_CYBORDER
            Case 7 : Return System.Windows.Forms.SystemInformation.FixedFrameBorderSize.Width    ' SM_CXFIXEDFRAME
            Case 8 : Return System.Windows.Forms.SystemInformation.FixedFrameBorderSize.Height   ' SM_CYFIXEDFRAME
            Case 15 : Return System.Windows.Forms.SystemInformation.MenuHeight                   ' SM_CYMENU
            Case 32 : Return System.Windows.Forms.SystemInformation.FrameBorderSize.Width        ' SM_CXFRAME
            Case 33 : Return System.Windows.Forms.SystemInformation.FrameBorderSize.Height       ' SM_CYFRAME
            Case Else : Return 0
        End Select
    End Function

    Private Sub DeliverMessage(ByVal oCtrl As System.Windows.Forms.Control, ByVal oMsg As System.Windows.Forms.Message)
        Dim oWndProc As System.Reflection.MethodInfo

        If oCtrl.IsDisposed Then Exit Sub
        oWndProc = GetType(System.Windows.Forms.Control).GetMethod("WndProc", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
        oWndProc.Invoke(oCtrl, New Object() {oMsg})
    End Sub

End Module
