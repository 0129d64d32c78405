Option Strict Off
Option Explicit On

Imports AlbeTix

''' <summary>The main window's place and handle (OTUtility2008's goMainWindow), which the libraries' windows open over.</summary>
Partial Public Class mdiMain
    Implements IWindowInfo

    ''' <summary>
    ''' Private members are reachable only through an IWindowInfo reference, so other code sees the
    ''' main window's handle and bounds without depending on the form class.
    ''' </summary>
    Private ReadOnly Property IWindowInfo_Handle() As Integer Implements IWindowInfo.Handle
        Get
            ' The form's window handle, narrowed to the Integer the interface declares.
            Return Me.Handle.ToInt32()
        End Get
    End Property

    Private ReadOnly Property IWindowInfo_Height() As Integer Implements IWindowInfo.Height
        Get
            ' Outer size in pixels, including the border and title bar.
            Return Me.Height
        End Get
    End Property

    Private ReadOnly Property IWindowInfo_Left() As Integer Implements IWindowInfo.Left
        Get
            ' Screen coordinates, because the main window is a top-level form.
            Return Me.Left
        End Get
    End Property

    Private ReadOnly Property IWindowInfo_Top() As Integer Implements IWindowInfo.Top
        Get
            Return Me.Top
        End Get
    End Property

    Private ReadOnly Property IWindowInfo_Width() As Integer Implements IWindowInfo.Width
        Get
            Return Me.Width
        End Get
    End Property

End Class
