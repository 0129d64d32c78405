' A read-only view of a plottable's parameter and line settings. Most settings are exposed twice:
' as a whole array and as a single element by index. No setters are declared, so settings cannot
' be changed through this interface.
Option Strict On
Option Explicit On
<System.Runtime.InteropServices.Guid("224F18BE-14B9-4859-9507-944015F3651F")> _
Public Interface INSPlottableSettings
    ' Access to the parameters (if any)
    ReadOnly Property ArrParameterValue() As Single()
    ReadOnly Property ArrParameterValueString() As String()
    ReadOnly Property ParameterValueString(ByVal nIndex As Integer) As String
    ReadOnly Property ArrParameterType() As enuParamType()
    ReadOnly Property ParameterType(ByVal nIndex As Integer) As enuParamType


    ' Array interfaces for items to return
    ReadOnly Property ArrLineColor() As Integer()
    ReadOnly Property LineColor(ByVal nIndex As Integer) As Integer
    ReadOnly Property ArrLineStyle() As enuLineStyle()
    ReadOnly Property LineStyle(ByVal nIndex As Integer) As enuLineStyle
    ''' <summary>
    ''' Line widths are Short, matching LineWidth in INSPlottable.
    ''' </summary>
    ReadOnly Property ArrLineWidth() As Short()
    ReadOnly Property LineWidth(ByVal nIndex As Integer) As Short
End Interface
