Imports System.IO
Imports System.Text.RegularExpressions
Imports AlbeTix
Imports OTUtility2008

''' <summary>A named formula (criteria rule) of the library: a Boolean script in VBA\NamedFormulas.</summary>
Public Class CNamedFormula
    Public FormulaName As String
    Public FormulaText As String
    Public Description As String

    Public Sub New(ByVal sName As String, ByVal sText As String, ByVal sDescription As String)
        FormulaName = sName
        FormulaText = If(sText, "")
        Description = If(sDescription, "")
    End Sub
End Class

Public Class NamedFormulaEventArgs
    Inherits EventArgs
    Private moNamedFormula As CNamedFormula

    Public Sub New(ByVal oNamedFormula As CNamedFormula)
        moNamedFormula = oNamedFormula
    End Sub

    Public ReadOnly Property NamedFormula() As CNamedFormula
        Get
            Return moNamedFormula
        End Get
    End Property
End Class

''' <summary>
''' The library of named formulas. Each is the file VBA\NamedFormulas\&lt;name&gt;.txt, its
''' description kept as the script's own #Description directive on the first line and its
''' formula (an expression, as the formula builder gives it) as the script's Return, as the scans
''' save theirs; they are compiled with the Global project.
''' </summary>
Public Class CNamedFormulaMgr

    Private Shared moInstance As CNamedFormulaMgr
    Private mcolFormulas As New SortedList(StringComparer.OrdinalIgnoreCase)
    Private Const DESCRIPTION_DIRECTIVE As String = "#Description "

    Public Shared Function GetInstance() As CNamedFormulaMgr
        If moInstance Is Nothing Then
            moInstance = New CNamedFormulaMgr
            moInstance.Initialize()
        End If
        Return moInstance
    End Function

    Private Shared Function Folder() As String
        Return AppPath & CIDE.VBA_DIRECTORY & CIDE.GetScriptDirectory(enumVBAScriptType.enumNamedFormula, "")
    End Function

    Private Shared Function FilePath(ByVal sName As String) As String
        Return Folder() & "\" & sName & CIDE.VBA_EXTENSION
    End Function

    ''' <summary>(Re)reads the library from its folder.</summary>
    Public Sub Initialize()
        mcolFormulas.Clear()
        If Not Directory.Exists(Folder()) Then Return
        For Each sFile As String In Directory.GetFiles(Folder(), "*" & CIDE.VBA_EXTENSION)
            Dim sText As String = File.ReadAllText(sFile)
            Dim sDescription As String = ""
            If sText.StartsWith(DESCRIPTION_DIRECTIVE, StringComparison.OrdinalIgnoreCase) Then
                Dim nEnd As Integer = sText.IndexOf(vbLf)
                Dim sLine As String = If(nEnd < 0, sText, sText.Substring(0, nEnd)).Trim()
                sDescription = sLine.Substring(DESCRIPTION_DIRECTIVE.Length).Trim().Trim(""""c).Replace("""""", """")
                sText = If(nEnd < 0, "", sText.Substring(nEnd + 1))
            End If
            If sText.StartsWith("Return ", StringComparison.OrdinalIgnoreCase) Then sText = sText.Substring("Return ".Length)
            Dim sName As String = Path.GetFileNameWithoutExtension(sFile)
            mcolFormulas(sName) = New CNamedFormula(sName, sText, sDescription)
        Next
    End Sub

    Public ReadOnly Property NamedFormulaCollection() As SortedList
        Get
            Return mcolFormulas
        End Get
    End Property

    Public ReadOnly Property TechnicalFormulaCollection() As SortedList
        Get
            Return mcolFormulas
        End Get
    End Property

    ''' <summary>A formula name: a letter followed by letters and digits.</summary>
    Public ReadOnly Property ValidationPattern() As String
        Get
            Return "^[A-Za-z][A-Za-z0-9]*$"
        End Get
    End Property

    Public Function GetNamedFormula(ByVal sName As String) As CNamedFormula
        If sName Is Nothing OrElse Not mcolFormulas.ContainsKey(sName) Then Return Nothing
        Return DirectCast(mcolFormulas(sName), CNamedFormula)
    End Function

    Public Function GetAllNames() As String()
        Dim asNames(mcolFormulas.Count - 1) As String
        mcolFormulas.Keys.CopyTo(asNames, 0)
        Return asNames
    End Function

    ''' <summary>sPrefix, or sPrefix1, sPrefix2... the first that no formula has.</summary>
    Public Function GetDefaultName(ByVal sPrefix As String) As String
        If Not mcolFormulas.ContainsKey(sPrefix) Then Return sPrefix
        Dim nIndex As Integer = 1
        While mcolFormulas.ContainsKey(sPrefix & nIndex)
            nIndex += 1
        End While
        Return sPrefix & nIndex
    End Function

    Private Sub Save(ByVal oFormula As CNamedFormula)
        CFile.Save(FilePath(oFormula.FormulaName), DESCRIPTION_DIRECTIVE & """" & oFormula.Description.Replace("""", """""") & """" & vbCrLf & "Return " & oFormula.FormulaText.Replace(vbCrLf, " "))
    End Sub

    ''' <summary>False when the name is not valid or already taken.</summary>
    Public Function AddNamedFormula(ByVal sName As String, ByVal sText As String, ByVal sDescription As String, ByVal sCategory As String) As Boolean
        If sName Is Nothing OrElse Not Regex.IsMatch(sName, ValidationPattern) OrElse mcolFormulas.ContainsKey(sName) Then Return False
        Dim oFormula As New CNamedFormula(sName, sText, sDescription)
        Save(oFormula)
        mcolFormulas(sName) = oFormula
        Return True
    End Function

    ''' <summary>New text and description for a formula (made when it is not there yet).</summary>
    Public Sub EditNamedFormula(ByVal sName As String, ByVal sText As String, ByVal sDescription As String)
        Dim oFormula As CNamedFormula = GetNamedFormula(sName)
        If oFormula Is Nothing Then
            AddNamedFormula(sName, sText, sDescription, "")
            Return
        End If
        oFormula.FormulaText = If(sText, "")
        oFormula.Description = If(sDescription, "")
        Save(oFormula)
    End Sub

    ''' <summary>
    ''' Builds the Global project (which holds the named formulas). sErrors gets the errors of this
    ''' formula's file, sOtherErrors those of the other files.
    ''' </summary>
    Public Function CompileNamedFormula(ByVal sName As String, ByRef sErrors As String, ByRef sOtherErrors As String) As Boolean
        Dim sErrorLog As String = ""
        sErrors = ""
        sOtherErrors = ""
        Dim bOK As Boolean = goIDE.Compile(enuVBACompileProject.enuGlobal, "", False, False, False, True, Nothing, sErrorLog)
        Dim sFile As String = sName & CIDE.VBA_EXTENSION
        For Each sLine As String In Split(If(sErrorLog, ""), vbCrLf)
            If sLine.Trim().Length = 0 Then Continue For
            If sLine.IndexOf(CIDE.sERRORFILENAME & CIDE.sERRORVALUESEP & " " & sFile & CIDE.sERRORITEMSEP, StringComparison.OrdinalIgnoreCase) >= 0 Then
                sErrors &= sLine & vbCrLf
            Else
                sOtherErrors &= sLine & vbCrLf
            End If
        Next
        Return bOK
    End Function

End Class
