Option Strict Off
Option Explicit On

''' <summary>
''' Defines a public class with no members, so its instances carry no state.
''' </summary>
Public Class CChartCrosshair
End Class
