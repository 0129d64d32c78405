Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008.modMain
Imports OTUtility2008.modAppUtils

''' <summary>
''' The chart templates (goChartTemplateMgr): the named templates, one file each under AppPath\ChartTemplates (table INI
''' of a .otd store, in folders), the default one (INI [Options] DefaultTemplate), the custom templates of single charts,
''' and the options form that edits them.
''' </summary>
Public Class CChartTemplateMgr

    Public Enum enuTemplateCategory
        enuDefault = 0
        enuChart
        enuColors
        enuIndicators
        enuSystems
        enuTrades
        enuStatistics
        enuPatterns
        enuColorCharts
    End Enum

    ''' <summary>What a change on a chart does to its template: ask, update the template, or make the chart's own copy.</summary>
    Public Enum enuEditChart
        EditChartAsk = 0
        EditChartUpdateTemplate
        EditChartCreateCustomTemplate
    End Enum

    Private Const TEMPLATE_TABLE As String = "INI"
    Private Const DEFAULT_TEMPLATE As String = "Default"
    Private Const INI_ITEM_DEFAULTTEMPLATE As String = "DefaultTemplate"
    Private Const INI_ITEM_EDITCHARTBEHAVIOUR As String = "EditChartBehaviour"

    Private ReadOnly msFolder As String
    Private moTree As CDirectoryTree
    Private ReadOnly mcolTemplates As New Dictionary(Of String, CChartTemplate)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly mcolCustom As New List(Of CChartTemplate)

    Public Sub New()
        msFolder = AppPath() & CHARTTEMPLATE_DIR
        System.IO.Directory.CreateDirectory(msFolder)
        moTree = New CDirectoryTree(msFolder, TEMPLATEEXTENSION)
    End Sub

    ''' <summary>The folders and templates (read again after a template was added).</summary>
    Public ReadOnly Property TemplateTree() As CDirectoryTree
        Get
            Return moTree
        End Get
    End Property

    Public Property DefaultTemplate() As String
        Get
            Return goGlobals.goIni.LoadData(INI_SECT_OPTIONS, INI_ITEM_DEFAULTTEMPLATE, DEFAULT_TEMPLATE)
        End Get
        Set(ByVal sName As String)
            goGlobals.goIni.SaveData(INI_SECT_OPTIONS, INI_ITEM_DEFAULTTEMPLATE, sName)
        End Set
    End Property

    ''' <summary>The default template; on first start, when there is none yet, it is made with the settings of a new template.</summary>
    Public ReadOnly Property DefaultTemplateObj() As CChartTemplate
        Get
            Dim oTemplate As CChartTemplate = GetTemplate(DefaultTemplate, False)
            If oTemplate Is Nothing Then
                oTemplate = New CChartTemplate
                oTemplate.SaveAs(TemplatePath(DefaultTemplate), TEMPLATE_TABLE)
                moTree = New CDirectoryTree(msFolder, TEMPLATEEXTENSION)
                mcolTemplates(DefaultTemplate) = oTemplate
            End If
            Return oTemplate
        End Get
    End Property

    Public Property EditChartBehaviour() As enuEditChart
        Get
            Return CType(goGlobals.goIni.LoadData(INI_SECT_OPTIONS, INI_ITEM_EDITCHARTBEHAVIOUR, CInt(enuEditChart.EditChartAsk)), enuEditChart)
        End Get
        Set(ByVal nBehaviour As enuEditChart)
            goGlobals.goIni.SaveData(INI_SECT_OPTIONS, INI_ITEM_EDITCHARTBEHAVIOUR, CInt(nBehaviour))
        End Set
    End Property

    Private Function TemplatePath(ByVal sName As String) As String
        Dim oItem As CDirectoryTree = moTree.Find(sName)
        If Not oItem Is Nothing Then Return oItem.Path
        Return msFolder & "\" & sName & TEMPLATEEXTENSION
    End Function

    ''' <summary>The template named sName (loaded once; bReload loads it again), or Nothing when there is none.</summary>
    Public Function GetTemplate(ByVal sName As String, ByVal bReload As Boolean) As CChartTemplate
        Dim oTemplate As CChartTemplate = Nothing
        Dim oItem As CDirectoryTree
        If Len(sName) = 0 Then Return Nothing
        If Not bReload AndAlso mcolTemplates.TryGetValue(sName, oTemplate) Then Return oTemplate
        oItem = moTree.Find(sName)
        If oItem Is Nothing Then Return Nothing
        oTemplate = New CChartTemplate
        oTemplate.Initialize(oItem.Path, oItem.Name, TEMPLATE_TABLE, True)
        mcolTemplates(sName) = oTemplate
        Return oTemplate
    End Function

    ''' <summary>The template a new chart takes: the one the globals name, else the default one.</summary>
    Public Shared Function GetChartTemplate() As CChartTemplate
        Dim oMgr As CChartTemplateMgr = CType(goChartTemplateMgr, CChartTemplateMgr)
        Dim oTemplate As CChartTemplate = Nothing
        If Len(goGlobals.ChartTemplate) > 0 Then oTemplate = oMgr.GetTemplate(goGlobals.ChartTemplate, False)
        If oTemplate Is Nothing Then oTemplate = oMgr.DefaultTemplateObj
        Return oTemplate
    End Function

    ''' <summary>A name a new template may have: not empty, a file name, at most MAX_STRATEGY_LEN characters; else sMsg says why.</summary>
    Public Function ValidTemplateName(ByVal sName As String, ByRef sMsg As String) As Boolean
        sMsg = ""
        If Len(Trim(sName)) = 0 Then
            sMsg = TL("Please enter a name for the template.")
        ElseIf Len(sName) > MAX_STRATEGY_LEN Then
            sMsg = TL("The name may have at most %1 characters.", MAX_STRATEGY_LEN)
        ElseIf sName.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) >= 0 OrElse sName.IndexOfAny(New Char() {"\"c, "/"c, ":"c, "*"c, "?"c, """"c, "<"c, ">"c, "|"c}) >= 0 Then
            sMsg = TL("The name %1 holds characters a file name cannot have.", sName)
        End If
        Return (Len(sMsg) = 0)
    End Function

    ''' <summary>A name a new template may take now: a valid name (ValidTemplateName) of no template yet; else sMsg says why.</summary>
    Public Function ValidNewTemplateName(ByVal sName As String, ByRef sMsg As String) As Boolean
        If Not ValidTemplateName(sName, sMsg) Then Return False
        If Not GetTemplate(sName, False) Is Nothing Then sMsg = TL("The template '%1' already exists!", sName)
        Return (Len(sMsg) = 0)
    End Function

    ''' <summary>Saves a copy of oTemplate as the template sNewName.</summary>
    Public Sub Duplicate(ByVal oTemplate As CChartTemplate, ByVal sNewName As String)
        Dim oCopy As CChartTemplate = oTemplate.Clone()
        oCopy.SaveAs(msFolder & "\" & sNewName & TEMPLATEEXTENSION, TEMPLATE_TABLE)
        moTree = New CDirectoryTree(msFolder, TEMPLATEEXTENSION)
        mcolTemplates(sNewName) = oCopy
    End Sub

    ''' <summary>A chart's own template: a copy of the default one, kept with the chart (in the profile) rather than as a file.</summary>
    Public Function CreateCustomTemplate(ByVal sDatabasePath As String, ByVal sName As String) As CChartTemplate
        Dim oTemplate As CChartTemplate = DefaultTemplateObj.Clone()
        oTemplate.SetToCustom()
        mcolCustom.Add(oTemplate)
        Return oTemplate
    End Function

    Public Sub RemoveCustomTemplate(ByVal oTemplate As CChartTemplate)
        mcolCustom.Remove(oTemplate)
    End Sub

    ''' <summary>The options form on oTemplate, at the tab of nCategory; sSettingsPath keeps the form's own settings.</summary>
    Public Sub EditTemplate(ByVal oTemplate As CChartTemplate, ByVal sSettingsPath As String, ByVal nCategory As enuTemplateCategory, ByVal nMode As enuMode)
        Using frmOptions As New frmChartOptions
            frmOptions.Init(Me, oTemplate, sSettingsPath, nCategory, nMode)
            frmOptions.ShowDialog()
        End Using
        moTree = New CDirectoryTree(msFolder, TEMPLATEEXTENSION)
    End Sub

    ''' <summary>Fills oMenu with one item per template (checked: sCurrent), each calling oHandler.</summary>
    Public Sub InitContextMenu(ByVal oMenu As System.Windows.Forms.ContextMenu, ByVal sCurrent As String, ByVal oHandler As EventHandler)
        oMenu.MenuItems.Clear()
        Call AddMenuItems(oMenu.MenuItems, moTree, sCurrent, oHandler)
    End Sub

    Private Sub AddMenuItems(ByVal colItems As System.Windows.Forms.Menu.MenuItemCollection, ByVal oTree As CDirectoryTree, ByVal sCurrent As String, ByVal oHandler As EventHandler)
        Dim oItem As System.Windows.Forms.MenuItem
        For nIndex As Integer = 0 To oTree.NumItems - 1
            If oTree.Item(nIndex).IsDirectory Then
                If oTree.Item(nIndex).NumItems > 0 Then
                    oItem = New System.Windows.Forms.MenuItem(oTree.Item(nIndex).Name)
                    colItems.Add(oItem)
                    Call AddMenuItems(oItem.MenuItems, oTree.Item(nIndex), sCurrent, oHandler)
                End If
            Else
                oItem = New System.Windows.Forms.MenuItem(oTree.Item(nIndex).Name, oHandler)
                oItem.Checked = (StrComp(oTree.Item(nIndex).Name, sCurrent, CompareMethod.Text) = 0)
                colItems.Add(oItem)
            End If
        Next nIndex
    End Sub

End Class
