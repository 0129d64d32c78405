' Serves line color, style and width display settings by passing each section, item and caller
' default to LoadData on the INI object given to the constructor.
Imports AlbeTix
Imports OTUtility2008
Friend Class CNSDisplaySettings
    Implements INSDisplaySettings

    Private moIni As CIni

    Public Sub New(ByVal oIni As CIni)
        MyBase.New()
        moIni = oIni
    End Sub

    Public Sub Dispose()
        ' The lookups below need moIni, so call them only before Dispose.
        moIni = Nothing
    End Sub

    ''' <summary>
    ''' Private, so callers reach these lookups only through INSDisplaySettings.
    ''' </summary>
    Private Function LineColor(ByVal sSection As String, ByVal sItem As String, ByVal nDefaultColor As Integer) As Integer Implements INSDisplaySettings.LineColor
        Return moIni.LoadData(sSection, sItem, nDefaultColor)
    End Function

    Private Function LineStyle(ByVal sSection As String, ByVal sItem As String, ByVal nDefaultLineStyle As enuLineStyle) As enuLineStyle Implements INSDisplaySettings.LineStyle
        ' The style is sent as an Integer default and the result cast back to enuLineStyle.
        Return CType(moIni.LoadData(sSection, sItem, CInt(nDefaultLineStyle)), enuLineStyle)
    End Function

    Private Function LineWidth(ByVal sSection As String, ByVal sItem As String, ByVal nDefaultLineWidth As Short) As Short Implements INSDisplaySettings.LineWidth
        Return moIni.LoadData(sSection, sItem, nDefaultLineWidth)
    End Function

End Class
