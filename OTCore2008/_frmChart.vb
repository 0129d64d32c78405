Option Strict Off
Option Explicit On

''' <summary>What a chart window offers the chart book and the menus (frmChart implements it).</summary>
Public Interface _frmChart
    Sub ShowVB6()
    Sub PeriodicityCompression(ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short)
    Sub PrintChart()
    Sub ReLoad()
End Interface
