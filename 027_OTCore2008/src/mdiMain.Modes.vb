Option Strict Off
Option Explicit On

''' <summary>
''' The main window as the libraries see it: the program's window (OTUtility2008.modMain.goMainWindow, which the
''' signal-watch control's MainWindowDetails hands to the brokerage's fulcrum lists) and the portfolio simulation's
''' owner (CPortfolioSimulation.Initialize's omdiMain).
''' </summary>
Partial Public Class mdiMain
    Implements AlbeTix.IWindowInfo
    Implements AlbeTix.INSGenericCallback

    ''' <summary>The simulation reports new results (nID 1): it is laid out again over the client area.</summary>
    Public Sub MyCallback(ByVal nID As Integer) Implements AlbeTix.INSGenericCallback.MyCallback
        Call SimulationModeResize()
        If goSimulation IsNot Nothing Then goSimulation.Invalidate()
    End Sub

    Private ReadOnly Property IWindowInfo_Handle() As Integer Implements AlbeTix.IWindowInfo.Handle
        Get
            Return Me.Handle.ToInt32()
        End Get
    End Property

    Private ReadOnly Property IWindowInfo_Left() As Integer Implements AlbeTix.IWindowInfo.Left
        Get
            Return Me.Left
        End Get
    End Property

    Private ReadOnly Property IWindowInfo_Top() As Integer Implements AlbeTix.IWindowInfo.Top
        Get
            Return Me.Top
        End Get
    End Property

    Private ReadOnly Property IWindowInfo_Width() As Integer Implements AlbeTix.IWindowInfo.Width
        Get
            Return Me.Width
        End Get
    End Property

    Private ReadOnly Property IWindowInfo_Height() As Integer Implements AlbeTix.IWindowInfo.Height
        Get
            Return Me.Height
        End Get
    End Property

End Class
