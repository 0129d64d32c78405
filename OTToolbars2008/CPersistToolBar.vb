Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

''' <summary>
''' Keeps each toolbar's place between sessions (goPersist): pad or floating, floating position,
''' order on its pad and whether the user shows it, in section "Toolbars" of the application INI,
''' items "&lt;toolbar&gt; Align/Left/Top/Order/Visible"; plus the button size and the mode bar.
''' </summary>
Public Class CPersistToolBar

    Friend Const INI_SECT_TOOLBARS As String = "Toolbars"

    Private moIni As CIni

    Public Sub New(ByVal oIni As CIni)
        moIni = oIni
    End Sub

    Public Sub Save(ByVal sName As String, ByVal oToolBar As CToolBar)
        If moIni Is Nothing Then Exit Sub
        moIni.SaveData(INI_SECT_TOOLBARS, sName & " Align", CInt(oToolBar.Align))
        moIni.SaveData(INI_SECT_TOOLBARS, sName & " Left", oToolBar.Left)
        moIni.SaveData(INI_SECT_TOOLBARS, sName & " Top", oToolBar.Top)
        moIni.SaveData(INI_SECT_TOOLBARS, sName & " Order", oToolBar.Order)
        moIni.SaveData(INI_SECT_TOOLBARS, sName & " Visible", oToolBar.Visible)
    End Sub

    ''' <summary>Missing items keep the toolbar's current values.</summary>
    Public Sub Load(ByVal sName As String, ByVal oToolBar As CToolBar)
        If moIni Is Nothing Then Exit Sub
        oToolBar.Align = CType(moIni.LoadData(INI_SECT_TOOLBARS, sName & " Align", CInt(oToolBar.Align)), enuTB_Align)
        oToolBar.Left = moIni.LoadData(INI_SECT_TOOLBARS, sName & " Left", oToolBar.Left)
        oToolBar.Top = moIni.LoadData(INI_SECT_TOOLBARS, sName & " Top", oToolBar.Top)
        oToolBar.Order = moIni.LoadData(INI_SECT_TOOLBARS, sName & " Order", oToolBar.Order)
        oToolBar.Visible = moIni.LoadData(INI_SECT_TOOLBARS, sName & " Visible", oToolBar.Visible)
    End Sub

    Public Property ButtonSize() As enuTB_Size
        Get
            If moIni Is Nothing Then Return enuTB_Size.TB_ICON_ONLY
            Return CType(moIni.LoadData(INI_SECT_TOOLBARS, "ButtonSize", CInt(enuTB_Size.TB_ICON_ONLY)), enuTB_Size)
        End Get
        Set(ByVal nSize As enuTB_Size)
            If moIni IsNot Nothing Then moIni.SaveData(INI_SECT_TOOLBARS, "ButtonSize", CInt(nSize))
        End Set
    End Property

    Public Property ModeBarVisible() As Boolean
        Get
            If moIni Is Nothing Then Return True
            Return moIni.LoadData(INI_SECT_TOOLBARS, "ModeBar", True)
        End Get
        Set(ByVal bVisible As Boolean)
            If moIni IsNot Nothing Then moIni.SaveData(INI_SECT_TOOLBARS, "ModeBar", bVisible)
        End Set
    End Property

End Class
