' Declares lookups of line width, color and style keyed by section and item, each taking a caller
' default of the result's own type.
Option Strict On
Imports System.Runtime.InteropServices
<Guid("6BEE0067-35C8-4396-937A-4CEAD5EA432C")> _
Public Interface INSDisplaySettings
    Function LineWidth(ByVal sSection As String, ByVal sItem As String, ByVal nDefaultLineWidth As Short) As Short
    Function LineColor(ByVal sSection As String, ByVal sItem As String, ByVal lDefaultColor As Integer) As Integer
    Function LineStyle(ByVal sSection As String, ByVal sItem As String, ByVal nDefaultLineStyle As enuLineStyle) As enuLineStyle
End Interface
