Option Strict Off
Option Explicit On

Imports AlbeTix

''' <summary>Examples of the pattern found on a chart: charts of earlier occurrences of it, one at a time.</summary>
Public Class frmPatternExamples
    Inherits System.Windows.Forms.Form

    Public Sub Initialize(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nNumRec As Integer, ByVal oTemplate As CChartTemplate, ByVal oActivePattern As Object)
        Throw New NotImplementedException()
    End Sub

    Public Sub ShowCurrentExample(ByVal nExample As Integer)
        Throw New NotImplementedException()
    End Sub

End Class
