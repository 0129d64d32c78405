Option Strict Off
Option Explicit On

''' <summary>
''' Declares a public class with no fields, methods or behaviour of its own.
''' </summary>
Public Class CChartAnalyzeTemplate
End Class
