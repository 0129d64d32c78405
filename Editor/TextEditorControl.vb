Imports System.IO
Imports System.Reflection

''' <summary>
''' The script editor: a text box with line numbers, undo/redo, clipboard, comment and indent of
''' the selected lines. Its Shared members are the catalogue of the script language, built by
''' reflection over the [COTLanguageFunctions]/[CProperty] members of the language dlls.
''' </summary>
Public Class TextEditorControl
    Inherits UserControl

    ''' <summary>
    ''' Raised from mtxtText_TextChanged on every change to the text box, after the undo lists have
    ''' been updated. That includes typing, Undo, Redo, LoadFile and NewFile. It carries the one
    ''' DefaultDocument this control owns.
    ''' </summary>
    Public Event DocumentChanged(ByVal sender As Object, ByVal e As Global.Editor.Document.DocumentEventArgs)
    ''' <summary>
    ''' Raised right after DocumentChanged for the same change, with EventArgs.Empty.
    ''' </summary>
    Public Event Changed(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' Holds all of the editor's text. Every edit, the undo snapshots and the caret and selection
    ''' helpers read or write through this box.
    ''' </summary>
    Private WithEvents mtxtText As TextBox
    ''' <summary>
    ''' Docked on the left. It is repainted by mpnlLineNumbers_Paint, which mtxtText_TextChanged
    ''' triggers by invalidating it on each change.
    ''' </summary>
    Private WithEvents mpnlLineNumbers As Panel
    Private mbShowLineNumbers As Boolean
    Private mbShowVRuler As Boolean
    Private mbIsIconBarVisible As Boolean
    Private mbShowHRuler As Boolean
    ''' <summary>
    ''' Set to True only by Intellisense(). The KeyPress handler returns at once while it is False.
    ''' </summary>
    Private mbIntellisense As Boolean
    ''' <summary>
    ''' Created by Intellisense() before mbIntellisense becomes True, so the KeyPress handler never
    ''' reaches it while it is Nothing.
    ''' </summary>
    Private moToolTip As ToolTip
    Private mbAdvanced As Boolean
    ''' <summary>
    ''' The text as it stood after the last change, Undo, Redo, load or NewFile.
    ''' mtxtText_TextChanged pushes this value as the undo snapshot of the state before an edit. It
    ''' starts as "" to match the empty box.
    ''' </summary>
    Private msLastText As String = ""
    ''' <summary>
    ''' True only while Undo or Redo assign the text. The TextChanged event that the assignment
    ''' raises then neither adds a snapshot nor clears the redo list.
    ''' </summary>
    Private mbInUndo As Boolean
    Private moDocument As Global.Editor.Document.DefaultDocument
    ''' <summary>
    ''' Friend so that DefaultDocument.UndoStack can hand it out. This control changes its two lists
    ''' directly.
    ''' </summary>
    Friend moUndoStack As New Global.Editor.Document.UndoStack
    Private moProperties As New CTextEditorProperties
    Private moTextArea As CTextAreaControl

    ''' <summary>
    ''' Not advanced and no language dlls, with line numbers and the vertical ruler on.
    ''' </summary>
    Public Sub New()
        Me.New(False, "", Nothing, True, True)
    End Sub

    Public Sub New(ByVal bAdvanced As Boolean, ByVal sAppPath As String, ByVal asLanguageDlls() As String, _
            ByVal bShowLineNumbers As Boolean, ByVal bShowVRuler As Boolean)
        mbAdvanced = bAdvanced
        mbShowLineNumbers = bShowLineNumbers
        mbShowVRuler = bShowVRuler
        moDocument = New Global.Editor.Document.DefaultDocument
        ' The document reads its text and line count through this owner, so it must be set before
        ' anything uses Document.
        moDocument.moOwner = Me
        ' Created before the text box exists. Its caret and selection helpers reach mtxtText only
        ' later, through the TextBox property.
        moTextArea = New CTextAreaControl(Me)

        mpnlLineNumbers = New Panel
        mpnlLineNumbers.Dock = DockStyle.Left
        mpnlLineNumbers.Width = 40
        mpnlLineNumbers.BackColor = SystemColors.Control
        mpnlLineNumbers.Visible = bShowLineNumbers

        mtxtText = New TextBox
        mtxtText.Multiline = True
        mtxtText.AcceptsTab = True
        mtxtText.AcceptsReturn = True
        ' With wrapping off, GetLineFromCharIndex counts logical lines. ChangeSelectedLines and
        ' CCaret.Line rely on that to match their split on vbCrLf.
        mtxtText.WordWrap = False
        mtxtText.ScrollBars = ScrollBars.Both
        mtxtText.Font = New Font(FontFamily.GenericMonospace, 10)
        mtxtText.Dock = DockStyle.Fill
        mtxtText.HideSelection = False

        ' The Fill text box is added before the Left panel, which puts it in front in z-order.
        ' Docking then gives the panel its 40-pixel strip first and lets the text box fill the
        ' rest.
        Me.Controls.Add(mtxtText)
        Me.Controls.Add(mpnlLineNumbers)

        ' sAppPath and each dll name are joined with no separator, so one of them must supply it.
        ' Files that do not exist are skipped without error. The catalogue is Shared, so dlls
        ' added here serve every editor instance.
        If asLanguageDlls IsNot Nothing Then
            For Each sDll As String In asLanguageDlls
                Dim sPath As String = sAppPath & sDll
                If File.Exists(sPath) Then AddLanguageDll(sPath)
            Next
        End If
    End Sub

#Region " Text and file"
    Public Overrides Property Text() As String
        Get
            ' The base constructor reads Text before the text box exists.
            If mtxtText Is Nothing Then Return MyBase.Text
            Return mtxtText.Text
        End Get
        Set(ByVal value As String)
            If mtxtText Is Nothing Then
                MyBase.Text = value
                Return
            End If
            ' Nothing is stored as "".
            mtxtText.Text = If(value, "")
        End Set
    End Property

    ''' <summary>
    ''' Used by DefaultDocument.TextContent.
    ''' </summary>
    Public Function GetCurrentText() As String
        Return mtxtText.Text
    End Function

    Public ReadOnly Property Document() As Global.Editor.Document.DefaultDocument
        Get
            Return moDocument
        End Get
    End Property

    Public ReadOnly Property TextEditorProperties() As CTextEditorProperties
        Get
            Return moProperties
        End Get
    End Property

    Public ReadOnly Property ActiveTextAreaControl() As CTextAreaControl
        Get
            Return moTextArea
        End Get
    End Property

    Friend Function LineCount() As Integer
        ' An empty box has zero Lines, so this reports 1. The line-number panel therefore still
        ' draws "1".
        Return Math.Max(1, mtxtText.Lines.Length)
    End Function

    ''' <summary>Empties the editor and its undo history.</summary>
    Public Sub NewFile()
        ' Clearing the text fires TextChanged, which pushes the old text as an undo step. ClearAll
        ' must come after this assignment, or that step would survive.
        mtxtText.Text = ""
        moUndoStack.ClearAll()
        msLastText = ""
    End Sub

    ''' <summary>Reads the file into the editor (undo history cleared) and returns its text.</summary>
    Public Function LoadFile(ByVal sFileName As String, ByVal nEncoding As Integer, ByVal bClearUndo As Boolean) As String
        Dim sText As String = File.ReadAllText(sFileName)
        ' This assignment fires TextChanged, which pushes the previous text. When bClearUndo is
        ' False, Undo can therefore go back to the text that was there before the load.
        mtxtText.Text = sText
        If bClearUndo Then moUndoStack.ClearAll()
        msLastText = mtxtText.Text
        Return mtxtText.Text
    End Function

    Public Sub SaveFile(ByVal sFileName As String)
        ' WriteAllText writes UTF-8 without a byte order mark and replaces any existing file.
        File.WriteAllText(sFileName, mtxtText.Text)
    End Sub

    Public Sub InsertText(ByVal sText As String)
        ' Replaces the selection, or inserts at the caret when nothing is selected. The resulting
        ' TextChanged makes it a single undo step.
        mtxtText.SelectedText = If(sText, "")
    End Sub
#End Region

#Region " Edit"
    ''' <summary>
    ''' Swaps the current text onto the redo list and restores the newest undo snapshot. For
    ''' example, typing "a" then "b" leaves undo ["", "a"] with text "ab". Undo then gives text "a",
    ''' undo [""] and redo ["ab"].
    ''' </summary>
    Public Sub Undo()
        If Not moUndoStack.CanUndo Then Return
        mbInUndo = True
        moUndoStack.molRedo.Add(mtxtText.Text)
        Dim sText As String = moUndoStack.molUndo(moUndoStack.molUndo.Count - 1)
        moUndoStack.molUndo.RemoveAt(moUndoStack.molUndo.Count - 1)
        mtxtText.Text = sText
        ' The restored text becomes the base, so the next real edit pushes it as its undo
        ' snapshot.
        msLastText = sText
        mbInUndo = False
    End Sub

    ''' <summary>
    ''' The mirror of Undo: the current text goes onto the undo list and the newest redo snapshot is
    ''' restored.
    ''' </summary>
    Public Sub Redo()
        If Not moUndoStack.CanRedo Then Return
        mbInUndo = True
        moUndoStack.molUndo.Add(mtxtText.Text)
        Dim sText As String = moUndoStack.molRedo(moUndoStack.molRedo.Count - 1)
        moUndoStack.molRedo.RemoveAt(moUndoStack.molRedo.Count - 1)
        mtxtText.Text = sText
        msLastText = sText
        mbInUndo = False
    End Sub

    Public Sub CutText()
        ' Cut and Paste change the text through the box's own methods, so TextChanged records them
        ' like typing.
        mtxtText.Cut()
    End Sub

    Public Sub CopyText()
        mtxtText.Copy()
    End Sub

    Public Sub PasteText()
        mtxtText.Paste()
    End Sub

    ''' <summary>
    ''' Removes the selection when there is one. Otherwise it removes the single character after the
    ''' caret, and at the end of the text it does nothing.
    ''' </summary>
    Public Sub Delete()
        If mtxtText.SelectionLength > 0 Then
            mtxtText.SelectedText = ""
        ElseIf mtxtText.SelectionStart < mtxtText.TextLength Then
            mtxtText.Select(mtxtText.SelectionStart, 1)
            mtxtText.SelectedText = ""
        End If
    End Sub

    Public Sub SelectAll()
        mtxtText.SelectAll()
    End Sub

    Public Sub AddCommentBlock()
        ' The apostrophe goes at column 0, before any indentation.
        ChangeSelectedLines(Function(s) "'" & s)
    End Sub

    Public Sub RemoveCommentBlock()
        ' Removes only the first apostrophe after the leading whitespace and keeps that
        ' whitespace. For example, "  'x" gives n = 2 and the result is "  x". Lines with no
        ' apostrophe there are left as they are.
        ChangeSelectedLines(Function(s)
                                Dim n As Integer = s.Length - s.TrimStart().Length
                                If s.TrimStart().StartsWith("'") Then Return s.Substring(0, n) & s.Substring(n + 1)
                                Return s
                            End Function)
    End Sub

    Public Sub IncreaseLineIndent()
        ' Adds one tab to each line.
        ChangeSelectedLines(Function(s) vbTab & s)
    End Sub

    Public Sub DecreaseLineIndent()
        ' A leading tab is removed first. Otherwise up to four leading spaces are removed, so six
        ' spaces before "x" leave two.
        ChangeSelectedLines(Function(s)
                                If s.StartsWith(vbTab) Then Return s.Substring(1)
                                Dim n As Integer = 0
                                While n < 4 AndAlso n < s.Length AndAlso s(n) = " "c
                                    n += 1
                                End While
                                Return s.Substring(n)
                            End Function)
    End Sub

    ''' <summary>Applies fnLine to each line touched by the selection (or the caret's line).</summary>
    Private Sub ChangeSelectedLines(ByVal fnLine As Func(Of String, String))
        ' The offsets below count every line break as two characters, matching this vbCrLf split.
        Dim asLines() As String = Split(mtxtText.Text, vbCrLf)
        Dim nFirst As Integer = mtxtText.GetLineFromCharIndex(mtxtText.SelectionStart)
        Dim nEnd As Integer = mtxtText.SelectionStart + Math.Max(0, mtxtText.SelectionLength - 1)
        Dim nLast As Integer = mtxtText.GetLineFromCharIndex(nEnd)
        For nIndex As Integer = nFirst To Math.Min(nLast, asLines.Length - 1)
            asLines(nIndex) = fnLine(asLines(nIndex))
        Next
        ' One assignment of the whole text fires TextChanged once, so the block change is undone
        ' in a single step.
        mtxtText.Text = Join(asLines, vbCrLf)
        Dim nStart As Integer = 0
        For nIndex As Integer = 0 To nFirst - 1
            nStart += asLines(nIndex).Length + 2
        Next
        Dim nLength As Integer = 0
        For nIndex As Integer = nFirst To Math.Min(nLast, asLines.Length - 1)
            nLength += asLines(nIndex).Length + 2
        Next
        mtxtText.Select(Math.Min(nStart, mtxtText.TextLength), Math.Max(0, Math.Min(nLength - 2, mtxtText.TextLength - nStart)))
    End Sub

    ''' <summary>
    ''' CTextAreaControl, CCaret and CSelectionManager reach the text box through this property.
    ''' </summary>
    Friend ReadOnly Property TextBox() As TextBox
        Get
            Return mtxtText
        End Get
    End Property
#End Region

#Region " View"
    Public Property ShowLineNumbers() As Boolean
        Get
            Return mbShowLineNumbers
        End Get
        Set(ByVal value As Boolean)
            mbShowLineNumbers = value
            ' When the panel is hidden, the Fill text box takes over its strip.
            mpnlLineNumbers.Visible = value
        End Set
    End Property

    Public Property ShowVRuler() As Boolean
        Get
            Return mbShowVRuler
        End Get
        Set(ByVal value As Boolean)
            mbShowVRuler = value
        End Set
    End Property

    Public Property ShowHRuler() As Boolean
        Get
            Return mbShowHRuler
        End Get
        Set(ByVal value As Boolean)
            mbShowHRuler = value
        End Set
    End Property

    ''' <summary>
    ''' Turns on the prototype tips: typing "(" after a function of the language shows its
    ''' declaration(s) under the caret.
    ''' </summary>
    Public Sub Intellisense()
        ' The ToolTip is created once. Calling this again reuses it.
        If moToolTip Is Nothing Then moToolTip = New ToolTip
        mbIntellisense = True
    End Sub

    Private Sub mtxtText_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles mtxtText.KeyPress
        ' KeyPress runs before the "(" is inserted, so SelectionStart sits just after the name
        ' being typed.
        If Not mbIntellisense OrElse e.KeyChar <> "("c Then Return
        Dim nEnd As Integer = mtxtText.SelectionStart
        Dim nStart As Integer = nEnd
        ' Walks back over letters, digits and underscores. For "x = RSI" with the caret at 7,
        ' nStart stops at 4 and the name is "RSI".
        While nStart > 0 AndAlso (Char.IsLetterOrDigit(mtxtText.Text(nStart - 1)) OrElse mtxtText.Text(nStart - 1) = "_"c)
            nStart -= 1
        End While
        Dim sName As String = mtxtText.Text.Substring(nStart, nEnd - nStart)
        If sName.Length = 0 OrElse Not IsValidKeyWord(sName) Then Return
        ' The tip is placed at the name's last character, one font height plus 2 pixels below it,
        ' and shown for 5000 ms.
        Dim oPoint As Point = mtxtText.GetPositionFromCharIndex(Math.Max(0, nEnd - 1))
        ' Prototypes are joined with vbLf, so each line feed is widened to CRLF to break the
        ' tooltip text into lines.
        moToolTip.Show(GetOriginalPrototype(sName).Replace(vbLf, vbCrLf), mtxtText, oPoint.X, oPoint.Y + mtxtText.Font.Height + 2, 5000)
    End Sub

    Public Property IsIconBarVisible() As Boolean
        Get
            Return mbIsIconBarVisible
        End Get
        Set(ByVal value As Boolean)
            mbIsIconBarVisible = value
        End Set
    End Property

    Private Sub mpnlLineNumbers_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles mpnlLineNumbers.Paint
        ' Each text line is taken to be one font height tall.
        Dim nHeight As Integer = mtxtText.Font.Height
        ' The first visible line, from how far the first character has scrolled up (Mono answers the position lookup one line late).
        Dim nFirst As Integer = Math.Max(0, -mtxtText.GetPositionFromCharIndex(0).Y \ nHeight)
        Dim nLines As Integer = LineCount()
        For nIndex As Integer = nFirst To nLines - 1
            ' Numbers are drawn from the panel's top for the first visible line. For example, with
            ' a height of 15 and character 0 at Y = -45, nFirst is 3 and line "4" is drawn at y =
            ' 1.
            Dim nY As Integer = (nIndex - nFirst) * nHeight + 1
            If nY > mpnlLineNumbers.Height Then Exit For
            e.Graphics.DrawString((nIndex + 1).ToString(), mtxtText.Font, Brushes.Gray, 2, nY)
        Next
    End Sub
#End Region

    ''' <summary>
    ''' The undo mechanism: any change not made by Undo or Redo pushes the previous text and clears
    ''' the redo list. A fresh edit after an undo therefore drops the redo steps. msLastText is
    ''' always updated, including during Undo and Redo.
    ''' </summary>
    Private Sub mtxtText_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles mtxtText.TextChanged
        If Not mbInUndo AndAlso mtxtText.Text <> msLastText Then
            moUndoStack.molUndo.Add(msLastText)
            moUndoStack.molRedo.Clear()
        End If
        msLastText = mtxtText.Text
        mpnlLineNumbers.Invalidate()
        RaiseEvent DocumentChanged(Me, New Global.Editor.Document.DocumentEventArgs(moDocument))
        RaiseEvent Changed(Me, EventArgs.Empty)
    End Sub

    ''' <summary>Adds the functions of the generated SDK wrapper dll to the catalogue.</summary>
    Public Sub AddSDKWrapperIntoCollection(ByVal sDllPath As String)
        ' The wrapper dll goes through the same path check and loading as any language dll.
        AddLanguageDll(sDllPath)
    End Sub

#Region " Language catalogue"
    ''' <summary>
    ''' One script function. sLongName is the member name, and sShortName is the CProperty name when
    ''' one is given. colMembers holds every member found under that member name, across types and
    ''' dlls, and these act as its overloads.
    ''' </summary>
    Private Class CEntry
        Public sLongName As String
        Public sShortName As String
        Public colMembers As New List(Of MemberInfo)
    End Class

    ' Keyed by long (member) name and by short (CProperty) name, case-insensitive.
    Private Shared mcolCatalogue As New Dictionary(Of String, CEntry)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Full paths in lower case. The same dll reached through another relative path or another
    ''' letter case is therefore loaded only once.
    ''' </summary>
    Private Shared mcolLoaded As New List(Of String)
    ''' <summary>
    ''' Built on the first call to IsValidConstant.
    ''' </summary>
    Private Shared mcolConstants As Dictionary(Of String, Type)

    ''' <summary>Adds each [COTLanguageFunctions] method and property of the assembly.</summary>
    Public Shared Sub AddLanguageDll(ByVal sPath As String)
        Dim sFull As String = Path.GetFullPath(sPath)
        ' The check and the add happen under one lock, so two concurrent calls cannot both load
        ' the dll. The path is recorded before loading, so a dll whose load throws is not tried
        ' again later.
        SyncLock mcolCatalogue
            If mcolLoaded.Contains(sFull.ToLowerInvariant()) Then Return
            mcolLoaded.Add(sFull.ToLowerInvariant())
        End SyncLock
        ' The copy the program itself binds to, where it has one, so that scripts and the catalogue share one assembly.
        Dim oAssembly As Assembly
        Try
            ' Loading by name can throw FileNotFoundException, which derives from IOException,
            ' when the dll is outside the program's probing path. The file is then loaded directly
            ' from its path.
            oAssembly = Assembly.Load(AssemblyName.GetAssemblyName(sFull))
        Catch ex As IOException
            oAssembly = Assembly.LoadFrom(sFull)
        End Try
        AddLanguageAssembly(oAssembly)
    End Sub

    Public Shared Sub AddLanguageAssembly(ByVal oAssembly As Assembly)
        Dim aoTypes() As Type
        Try
            ' When some types fail to load, the types that did load are still scanned.
            aoTypes = oAssembly.GetTypes()
        Catch ex As ReflectionTypeLoadException
            aoTypes = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
        End Try
        SyncLock mcolCatalogue
            For Each oType As Type In aoTypes
                ' IsPublic is False for nested types, so only top-level public types are scanned.
                If Not oType.IsPublic Then Continue For
                ' DeclaredOnly keeps inherited members from being added again under each derived
                ' type.
                For Each oMember As MemberInfo In oType.GetMembers(BindingFlags.Public Or BindingFlags.Static Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
                    If oMember.MemberType <> MemberTypes.Method AndAlso oMember.MemberType <> MemberTypes.Property Then Continue For
                    If Not oMember.IsDefined(GetType(COTLanguageFunctionsAttribute), True) Then Continue For
                    Dim oProp As CProperty = CType(Attribute.GetCustomAttribute(oMember, GetType(CProperty), True), CProperty)
                    Dim oEntry As CEntry = Nothing
                    ' Members with the same name merge into one entry, even when they come from
                    ' different types or dlls.
                    If Not mcolCatalogue.TryGetValue(oMember.Name, oEntry) Then
                        oEntry = New CEntry
                        oEntry.sLongName = oMember.Name
                        oEntry.sShortName = oMember.Name
                        mcolCatalogue(oMember.Name) = oEntry
                    End If
                    ' The short name becomes a second key only if that key is still free, so an
                    ' existing long or short name keeps its entry. sShortName ends up as the
                    ' CProperty name of the last member that has one.
                    If oProp IsNot Nothing AndAlso Not String.IsNullOrEmpty(oProp.Name) Then
                        oEntry.sShortName = oProp.Name
                        If Not mcolCatalogue.ContainsKey(oProp.Name) Then mcolCatalogue(oProp.Name) = oEntry
                    End If
                    oEntry.colMembers.Add(oMember)
                Next
            Next
        End SyncLock
    End Sub

    Private Shared Function FindEntry(ByVal sName As String) As CEntry
        Dim oEntry As CEntry = Nothing
        If sName Is Nothing Then Return Nothing
        SyncLock mcolCatalogue
            ' Lookup is case-insensitive, and the name is trimmed first.
            If mcolCatalogue.TryGetValue(sName.Trim(), oEntry) Then Return oEntry
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>Each language function once: long (member) name -> its CProperty (an empty one when it has none).</summary>
    Public Shared Function GetLanguageFunctions() As SortedList(Of String, CProperty)
        Dim colResult As New SortedList(Of String, CProperty)(StringComparer.OrdinalIgnoreCase)
        SyncLock mcolCatalogue
            For Each oEntry As CEntry In mcolCatalogue.Values
                ' An entry can sit under both its long and its short key. Checking the long name
                ' keeps it to one row.
                If colResult.ContainsKey(oEntry.sLongName) Then Continue For
                Dim oProp As CProperty = Nothing
                ' The first member of the entry that carries a CProperty supplies the description.
                For Each oMember As MemberInfo In oEntry.colMembers
                    oProp = CType(Attribute.GetCustomAttribute(oMember, GetType(CProperty), True), CProperty)
                    If oProp IsNot Nothing Then Exit For
                Next
                ' A function with no CProperty gets one whose Name is the long name and whose
                ' other fields are empty.
                colResult.Add(oEntry.sLongName, If(oProp, New CProperty(oEntry.sLongName)))
            Next
        End SyncLock
        Return colResult
    End Function

    ''' <summary>True when sName is a function of the script language (long or short name).</summary>
    Public Shared Function IsValidKeyWord(ByVal sName As String) As Boolean
        Return FindEntry(sName) IsNot Nothing
    End Function

    ''' <summary>The long name of a language function when bLong, else its short name.</summary>
    Public Shared Function GetOtherName(ByVal sName As String, ByVal bLong As Boolean) As String
        Dim oEntry As CEntry = FindEntry(sName)
        ' Unknown names are returned unchanged. A function with no CProperty name has a short name
        ' equal to its long name.
        If oEntry Is Nothing Then Return sName
        If bLong Then Return oEntry.sLongName
        Return oEntry.sShortName
    End Function

    ''' <summary>One line per overload (separated by vbLf), as the member is declared in VB.</summary>
    Public Shared Function GetOriginalPrototype(ByVal sName As String) As String
        Dim oEntry As CEntry = FindEntry(sName)
        If oEntry Is Nothing Then Return ""
        Dim colLines As New List(Of String)
        For Each oMember As MemberInfo In oEntry.colMembers
            If TypeOf oMember Is PropertyInfo Then
                Dim oProperty As PropertyInfo = CType(oMember, PropertyInfo)
                ' Properties always get parentheses, so a plain property reads "Public Property
                ' X() As T".
                colLines.Add("Public Property " & oProperty.Name & "(" & FormatParameters(oProperty.GetIndexParameters()) & ") As " & VBTypeName(oProperty.PropertyType))
            Else
                Dim oMethod As MethodInfo = CType(oMember, MethodInfo)
                ' A method returning Void prints as a Sub, any other as a Function with its return
                ' type.
                If oMethod.ReturnType Is GetType(Void) Then
                    colLines.Add("Public Sub " & oMethod.Name & "(" & FormatParameters(oMethod.GetParameters()) & ")")
                Else
                    colLines.Add("Public Function " & oMethod.Name & "(" & FormatParameters(oMethod.GetParameters()) & ") As " & VBTypeName(oMethod.ReturnType))
                End If
            End If
        Next
        Return Join(colLines.ToArray(), vbLf)
    End Function

    Private Shared Function FormatParameters(ByVal aoParameters() As ParameterInfo) As String
        Dim colParams As New List(Of String)
        For Each oParam As ParameterInfo In aoParameters
            Dim oType As Type = oParam.ParameterType
            Dim sMode As String = "ByVal "
            ' By-reference types are marked with "&". GetElementType strips that so the type
            ' prints as, for example, "Double" and not "Double&".
            If oType.IsByRef Then
                sMode = "ByRef "
                oType = oType.GetElementType()
            End If
            ' The result reads "Optional ByRef x As Double". Default values are not shown.
            If oParam.IsOptional Then sMode = "Optional " & sMode
            colParams.Add(sMode & oParam.Name & " As " & VBTypeName(oType))
        Next
        Return Join(colParams.ToArray(), ", ")
    End Function

    Private Shared Function VBTypeName(ByVal oType As Type) As String
        ' Each array level adds "()", so a jagged array prints "Double()()". A multi-dimensional
        ' array also prints a single "()".
        If oType.IsArray Then Return VBTypeName(oType.GetElementType()) & "()"
        ' GetTypeCode of an enum returns its underlying type's code, so an enum parameter prints
        ' as "Integer".
        Select Case Type.GetTypeCode(oType)
            Case TypeCode.Single : Return "Single"
            Case TypeCode.Double : Return "Double"
            Case TypeCode.Int32 : Return "Integer"
            Case TypeCode.Int16 : Return "Short"
            Case TypeCode.Int64 : Return "Long"
            Case TypeCode.Boolean : Return "Boolean"
            Case TypeCode.String : Return "String"
            Case TypeCode.DateTime : Return "Date"
            Case TypeCode.Byte : Return "Byte"
            Case TypeCode.Decimal : Return "Decimal"
        End Select
        If oType Is GetType(Object) Then Return "Object"
        ' Other types print their short CLR name, for example "Color", or "List`1" for a generic.
        Return oType.Name
    End Function

    ''' <summary>The parameter and return types of each overload of a language function.</summary>
    Public Shared Function GetSignatures(ByVal sName As String, ByRef aoSignatures() As CMethodSignature) As Boolean
        Dim oEntry As CEntry = FindEntry(sName)
        If oEntry Is Nothing Then
            aoSignatures = Nothing
            Return False
        End If
        Dim colSignatures As New List(Of CMethodSignature)
        For Each oMember As MemberInfo In oEntry.colMembers
            If TypeOf oMember Is PropertyInfo Then
                Dim oProperty As PropertyInfo = CType(oMember, PropertyInfo)
                ' Unlike GetOriginalPrototype, by-reference parameter types keep their "&" form
                ' here.
                colSignatures.Add(New CMethodSignature(oProperty.GetIndexParameters().Select(Function(p) p.ParameterType).ToArray(), oProperty.PropertyType))
            Else
                Dim oMethod As MethodInfo = CType(oMember, MethodInfo)
                ' A Sub reports System.Void as its return type.
                colSignatures.Add(New CMethodSignature(oMethod.GetParameters().Select(Function(p) p.ParameterType).ToArray(), oMethod.ReturnType))
            End If
        Next
        aoSignatures = colSignatures.ToArray()
        Return True
    End Function

    ''' <summary>
    ''' Split on single spaces, one word per element.
    ''' </summary>
    Private Shared ReadOnly masDotNetKeywords() As String = Split( _
        "AddHandler AddressOf Alias And AndAlso As Boolean ByRef Byte ByVal Call Case Catch CBool CByte CChar CDate CDbl CDec Char CInt Class CLng CObj Const Continue CSByte CShort CSng CStr CType CUInt CULng CUShort Date Decimal Declare Default Delegate Dim DirectCast Do Double Each Else ElseIf End EndIf Enum Erase Error Event Exit False Finally For Friend Function Get GetType Global GoSub GoTo Handles If Implements Imports In Inherits Integer Interface Is IsNot Let Lib Like Long Loop Me Mod Module MustInherit MustOverride MyBase MyClass Namespace Narrowing New Next Not Nothing NotInheritable NotOverridable Object Of On Operator Option Optional Or OrElse Overloads Overridable Overrides ParamArray Partial Private Property Protected Public RaiseEvent ReadOnly ReDim REM RemoveHandler Resume Return SByte Select Set Shadows Shared Short Single Static Step Stop String Structure Sub SyncLock Then Throw To True Try TryCast TypeOf UInteger ULong UShort Using Variant Wend When While Widening With WithEvents WriteOnly Xor", " ")

    ''' <summary>True for a reserved word of Visual Basic .NET.</summary>
    Public Shared Function IsValidDotNetKeyWord(ByVal sName As String) As Boolean
        If sName Is Nothing Then Return False
        For Each sKeyword As String In masDotNetKeywords
            ' The name is trimmed and matched without regard to case against every word in the
            ' list.
            If String.Compare(sKeyword, sName.Trim(), StringComparison.OrdinalIgnoreCase) = 0 Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' True for a named constant scripts may use: the VB constants (vbCrLf, vbRed...), the named
    ''' colours (Red, Color.Red) and the public constants of the language dlls; oType gets its type.
    ''' </summary>
    Public Shared Function IsValidConstant(ByVal sToken As String, ByRef oType As Type) As Boolean
        oType = Nothing
        If sToken Is Nothing Then Return False
        SyncLock mcolCatalogue
            ' The VB constants and the colours are added only on the first call.
            If mcolConstants Is Nothing Then
                mcolConstants = New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)
                For Each oField As FieldInfo In GetType(Microsoft.VisualBasic.Constants).GetFields(BindingFlags.Public Or BindingFlags.Static)
                    mcolConstants(oField.Name) = oField.FieldType
                Next
                ' Each static Color property is stored under both its bare name and "Color." plus
                ' its name, so "Red" and "Color.Red" both match.
                For Each oProperty As PropertyInfo In GetType(Color).GetProperties(BindingFlags.Public Or BindingFlags.Static)
                    If oProperty.PropertyType Is GetType(Color) Then
                        mcolConstants(oProperty.Name) = GetType(Color)
                        mcolConstants("Color." & oProperty.Name) = GetType(Color)
                    End If
                Next
            End If
            ' This part reruns on every call, so constants from dlls loaded after the first call
            ' are still found. For each entry, only the declaring type of its first member is
            ' scanned, because of the Exit For.
            For Each oEntry As CEntry In mcolCatalogue.Values
                For Each oMember As MemberInfo In oEntry.colMembers
                    For Each oField As FieldInfo In oMember.DeclaringType.GetFields(BindingFlags.Public Or BindingFlags.Static)
                        ' Both Const fields and ReadOnly static fields count. They are written
                        ' after the built-in names, so a dll field with the same name replaces the
                        ' built-in type.
                        If oField.IsLiteral OrElse oField.IsInitOnly Then mcolConstants(oField.Name) = oField.FieldType
                    Next
                    Exit For
                Next
            Next
            ' The token is trimmed, and the lookup ignores case.
            Return mcolConstants.TryGetValue(sToken.Trim(), oType)
        End SyncLock
    End Function
#End Region

    ''' <summary>Settings of the view (the right-margin column).</summary>
    Public Class CTextEditorProperties
        Public VerticalRulerRow As Integer = 80
    End Class

    ''' <summary>The caret and selection of the editor's text area.</summary>
    Public Class CTextAreaControl
        Private moOwner As TextEditorControl
        Private moCaret As CCaret
        Private moSelection As CSelectionManager

        Friend Sub New(ByVal oOwner As TextEditorControl)
            moOwner = oOwner
            moCaret = New CCaret(oOwner)
            moSelection = New CSelectionManager(oOwner)
        End Sub

        Public ReadOnly Property Caret() As CCaret
            Get
                Return moCaret
            End Get
        End Property

        Public ReadOnly Property SelectionManager() As CSelectionManager
            Get
                Return moSelection
            End Get
        End Property

        Public Sub ScrollToCaret()
            moOwner.TextBox.ScrollToCaret()
        End Sub
    End Class

    Public Class CCaret
        Private moOwner As TextEditorControl
        Friend Sub New(ByVal oOwner As TextEditorControl)
            moOwner = oOwner
        End Sub

        ''' <summary>The caret's line, counted from 0.</summary>
        Public Property Line() As Integer
            Get
                ' Zero-based, and counted in logical lines because wrapping is off.
                Return moOwner.TextBox.GetLineFromCharIndex(moOwner.TextBox.SelectionStart)
            End Get
            Set(ByVal value As Integer)
                ' Adds each earlier line's length plus 2 for its CRLF, and leaves the caret at the
                ' start of the target line with nothing selected. With lines "ab" and "c", setting
                ' 1 gives position 4. A negative value gives 0, and a value past the last line is
                ' clamped to the end of the text.
                Dim asLines() As String = Split(moOwner.TextBox.Text, vbCrLf)
                Dim nPos As Integer = 0
                For nIndex As Integer = 0 To Math.Min(value, asLines.Length) - 1
                    nPos += asLines(nIndex).Length + 2
                Next
                moOwner.TextBox.Select(Math.Min(nPos, moOwner.TextBox.TextLength), 0)
            End Set
        End Property
    End Class

    Public Class CSelectionManager
        Private moOwner As TextEditorControl
        Friend Sub New(ByVal oOwner As TextEditorControl)
            moOwner = oOwner
        End Sub

        Public ReadOnly Property HasSomethingSelected() As Boolean
            Get
                Return moOwner.TextBox.SelectionLength > 0
            End Get
        End Property

        Public Sub ClearSelection()
            ' The selection start is kept, so the caret stays where the selection began.
            moOwner.TextBox.SelectionLength = 0
        End Sub
    End Class
End Class
