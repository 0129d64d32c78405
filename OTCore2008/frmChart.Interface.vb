Option Strict Off
Option Explicit On

' frmChart's members ShowVB6, PeriodicityCompression, PrintChart and ReLoad implement _frmChart.
Partial Public Class frmChart
    Implements _frmChart
End Class
