Option Strict Off
Option Explicit On

''' <summary>The main window as the portfolio simulation's owner (CPortfolioSimulation.Initialize's omdiMain).</summary>
Partial Public Class mdiMain
    Implements AlbeTix.INSGenericCallback

    ''' <summary>The simulation reports new results (nID 1): it is laid out again over the client area.</summary>
    Public Sub MyCallback(ByVal nID As Integer) Implements AlbeTix.INSGenericCallback.MyCallback
        Call SimulationModeResize()
        If goSimulation IsNot Nothing Then goSimulation.Invalidate()
    End Sub

End Class
