Option Strict Off
Option Explicit On

Imports AlbeTix

''' <summary>
''' The chart book (goChartBook): the chart windows of the open profile on pages (CPage), one tab each, and the keys
''' that tell a chart from the others.
''' </summary>
Public Class CBook

    Private mbGroupPageSelected As Boolean

    ''' <summary>Whether the page shown is a group page (the charts of a group's members).</summary>
    Public ReadOnly Property IsGroupPageSelected() As Boolean
        Get
            Return mbGroupPageSelected
        End Get
    End Property

    ''' <summary>A chart's key: its symbol, exchange and period (the same chart opened twice gets the same key).</summary>
    Public Function Key(ByVal oChart As CChart, ByVal sSymbol As String, ByVal sExchange As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As String
        Return UCase(sSymbol) & ";" & UCase(sExchange) & ";" & CInt(nPeriodicity) & ";" & nCompression
    End Function

    ''' <summary>Records that the chart window shows sSymbol (the page's list of symbols).</summary>
    Public Sub SetChartSymbol(ByVal fChart As frmChart, ByVal sSymbol As String)
        Throw New NotImplementedException()
    End Sub

End Class
