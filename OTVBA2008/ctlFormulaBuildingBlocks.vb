Imports OTUtility2008
''' <summary>
''' The building blocks beside a formula editor: a category list and the blocks of the chosen
''' category (language functions, library formulas...); InsertText is the text of the selected
''' block in the form the options ask for (long or short name, with or without parameters).
''' </summary>
Public Class ctlFormulaBuildingBlocks
    Inherits UserControl

    Public Event InsertSelectedBlock(ByVal sender As Object, ByVal e As EventArgs)
    Public Event CategoryChanged(ByVal sNewCategory As String)

    Private Const INI_SECTION As String = "FormulaBuildingBlocks"
    Private Const ALL_CATEGORY As String = "All"

    ''' <summary>One block: its names, its parameters (e.g. "14, 100") and the category it is shown in.</summary>
    Public Class CBuildingBlock
        Public sShortName As String
        Public sLongName As String
        Public sParams As String
        Public sCategory As String
        Public sCode As String
    End Class

    Private WithEvents mcboCategory As ComboBox
    Private WithEvents mlstBlocks As ListBox
    Private mcolBlocks As New List(Of CBuildingBlock)
    Private msCategory As String = ALL_CATEGORY
    Private mbInsertCodeOnly As Boolean
    Private mbInsertLongNames As Boolean
    Private mbInsertParameters As Boolean
    Private menuUserType As Editor.Enums.UserType = Editor.Enums.UserType.RegularUser
    Private msIniPath As String = ""

    Public Sub New()
        mcboCategory = New ComboBox
        mcboCategory.DropDownStyle = ComboBoxStyle.DropDownList
        mcboCategory.Dock = DockStyle.Top
        mlstBlocks = New ListBox
        mlstBlocks.Dock = DockStyle.Fill
        mlstBlocks.IntegralHeight = False
        Me.Controls.Add(mlstBlocks)
        Me.Controls.Add(mcboCategory)
        mcboCategory.Items.Add(ALL_CATEGORY)
        mcboCategory.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Sets the category and options, and reads the last category from the ini file. The four
    ''' Booleans say which kinds of blocks are offered; the user type which blocks are shown.
    ''' </summary>
    Public Sub Initialize(ByVal sCategory As String, ByVal bLongNames As Boolean, ByVal bParams As Boolean, _
            ByVal sIniPath As String, ByVal bShowFunctions As Boolean, ByVal bShowCriteria As Boolean, _
            ByVal bShowFormulas As Boolean, ByVal bShowOperators As Boolean, ByVal enuUserType As Editor.Enums.UserType)
        msIniPath = If(sIniPath, "")
        mbInsertLongNames = bLongNames
        mbInsertParameters = bParams
        menuUserType = enuUserType
        mcolBlocks.Clear()
        If String.IsNullOrEmpty(sCategory) AndAlso msIniPath.Length > 0 AndAlso IO.File.Exists(msIniPath) Then
            Dim oIni As New CIni(msIniPath, "INI")
            sCategory = oIni.LoadData(INI_SECTION, "Category", ALL_CATEGORY)
            oIni.Dispose()
        End If
        SetCategory(If(String.IsNullOrEmpty(sCategory), ALL_CATEGORY, sCategory))
    End Sub

    Public Sub SaveSettings(ByVal sIniPath As String)
        If String.IsNullOrEmpty(sIniPath) Then Return
        ' The settings database's INI table, as the IDE keeps its own settings (never INI text over the database).
        Dim oIni As New CIni(sIniPath, "INI")
        oIni.SaveData(INI_SECTION, "Category", msCategory)
        oIni.Dispose()
    End Sub

    ''' <summary>Adds blocks: key = block name, value = its code (a String) or a CBuildingBlock.</summary>
    Public Sub AddBuildingBlocks(ByVal colBlocks As SortedList)
        If colBlocks Is Nothing Then Return
        For Each oEntry As DictionaryEntry In colBlocks
            Dim oBlock As CBuildingBlock = TryCast(oEntry.Value, CBuildingBlock)
            If oBlock Is Nothing Then
                oBlock = New CBuildingBlock
                oBlock.sShortName = CStr(oEntry.Key)
                oBlock.sLongName = CStr(oEntry.Key)
                oBlock.sCode = If(oEntry.Value Is Nothing, CStr(oEntry.Key), oEntry.Value.ToString())
                oBlock.sCategory = "Criteria Library"
                oBlock.sParams = ""
            End If
            mcolBlocks.Add(oBlock)
            If Not mcboCategory.Items.Contains(oBlock.sCategory) Then mcboCategory.Items.Add(oBlock.sCategory)
        Next
        FillBlocks()
    End Sub

    Public ReadOnly Property Category() As String
        Get
            Return msCategory
        End Get
    End Property

    Public Sub SetCategory(ByVal sCategory As String)
        If Not mcboCategory.Items.Contains(sCategory) Then mcboCategory.Items.Add(sCategory)
        mcboCategory.SelectedItem = sCategory
        msCategory = sCategory
        FillBlocks()
    End Sub

    Public Property InsertCodeOnly() As Boolean
        Get
            Return mbInsertCodeOnly
        End Get
        Set(ByVal Value As Boolean)
            mbInsertCodeOnly = Value
        End Set
    End Property

    Public Property InsertLongNames() As Boolean
        Get
            Return mbInsertLongNames
        End Get
        Set(ByVal Value As Boolean)
            mbInsertLongNames = Value
            FillBlocks()
        End Set
    End Property

    Public Property InsertParameters() As Boolean
        Get
            Return mbInsertParameters
        End Get
        Set(ByVal Value As Boolean)
            mbInsertParameters = Value
        End Set
    End Property

    Public Property UserType() As Editor.Enums.UserType
        Get
            Return menuUserType
        End Get
        Set(ByVal Value As Editor.Enums.UserType)
            menuUserType = Value
        End Set
    End Property

    ''' <summary>Shows the blocks list in the column layout the current category needs.</summary>
    Public Sub CheckColumnSettings()
        FillBlocks()
    End Sub

    Private Function BlockName(ByVal oBlock As CBuildingBlock) As String
        Return If(mbInsertLongNames, oBlock.sLongName, oBlock.sShortName)
    End Function

    Private Sub FillBlocks()
        mlstBlocks.BeginUpdate()
        mlstBlocks.Items.Clear()
        For Each oBlock As CBuildingBlock In mcolBlocks
            If msCategory = ALL_CATEGORY OrElse String.Compare(oBlock.sCategory, msCategory, True) = 0 Then
                mlstBlocks.Items.Add(New KeyValuePair(Of String, CBuildingBlock)(BlockName(oBlock), oBlock))
            End If
        Next
        mlstBlocks.DisplayMember = "Key"
        mlstBlocks.EndUpdate()
    End Sub

    ''' <summary>The text of the selected block: its code, or its name with "(params)" when asked for.</summary>
    Public ReadOnly Property InsertText() As String
        Get
            If mlstBlocks.SelectedItem Is Nothing Then Return ""
            Dim oBlock As CBuildingBlock = CType(mlstBlocks.SelectedItem, KeyValuePair(Of String, CBuildingBlock)).Value
            If Not String.IsNullOrEmpty(oBlock.sCode) AndAlso (mbInsertCodeOnly OrElse oBlock.sCode <> oBlock.sShortName) Then Return oBlock.sCode
            Dim sText As String = BlockName(oBlock)
            If mbInsertParameters AndAlso Not String.IsNullOrEmpty(oBlock.sParams) Then sText &= "(" & oBlock.sParams & ")"
            Return sText
        End Get
    End Property

    Private Sub mcboCategory_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles mcboCategory.SelectedIndexChanged
        If mcboCategory.SelectedItem Is Nothing Then Return
        Dim sCategory As String = mcboCategory.SelectedItem.ToString()
        If sCategory = msCategory Then Return
        msCategory = sCategory
        FillBlocks()
        RaiseEvent CategoryChanged(msCategory)
    End Sub

    Private Sub mlstBlocks_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles mlstBlocks.DoubleClick
        If mlstBlocks.SelectedItem IsNot Nothing Then RaiseEvent InsertSelectedBlock(Me, EventArgs.Empty)
    End Sub

End Class

''' <summary>The functions of the script language (the editor's catalogue) as building blocks.</summary>
Public Class CFormulaBuildingBlockOmniLanguage

    Public Shared Sub AddOmniLanguage(ByVal ctlBlocks As ctlFormulaBuildingBlocks)
        Dim colBlocks As New SortedList(StringComparer.OrdinalIgnoreCase)
        For Each oEntry As KeyValuePair(Of String, Editor.CProperty) In Editor.TextEditorControl.GetLanguageFunctions()
            Dim oBlock As New ctlFormulaBuildingBlocks.CBuildingBlock
            oBlock.sLongName = oEntry.Key
            oBlock.sShortName = If(String.IsNullOrEmpty(oEntry.Value.Name), oEntry.Key, oEntry.Value.Name)
            oBlock.sParams = oEntry.Value.Params
            oBlock.sCategory = "OmniLanguage"
            oBlock.sCode = ""
            colBlocks(oEntry.Key) = oBlock
        Next
        ctlBlocks.AddBuildingBlocks(colBlocks)
    End Sub

End Class
