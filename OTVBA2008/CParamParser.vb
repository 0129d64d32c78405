' Reads '#' directives out of a script, records each one as a keyword, a quoted name and optional
' comma-separated arguments, and comments the directive lines out so the rest of the script still
' compiles. ParseDirectives drives the work. CollectDirectives scans the script line by line and
' passes each directive to ParseLine, which stores or replaces entries in maoParamsList.
' GenerateCode then turns that list into calls on the object named by VarReference, placed between
' Prefix and Suffix, and builds Dim lines that map each param name to an afParam slot. Parameters
' reads the same list back in the same order, and the shared CLangParser.mnNewLineNumbCounter is
' advanced as lines are emitted.
Partial Friend Class CParamParser
    Const SEP As Char = "#"c 'Most directives start with #
    Const VSEP As Char = """"c 'value separator
    Const ISEP As Char = ","c 'Indicator and plotter arguments separator
    Private msPrefix As String
    Private msSuffix As String
    ''' <summary>
    ''' Entries in the order the directives were first seen, each keyed by "keyword|name". CleanUp
    ''' does not clear this list.
    ''' </summary>
    Private maoParamsList() As ParametersList
    ''' <summary>
    ''' Rebuilt by each ParseDirectives call: Prefix, then the generated calls, then Suffix.
    ''' </summary>
    Private msCode As String
    'Reference the Utils Library
    Private moUtils As CParserUtils
#Region "Properties"
    Property Utils() As CParserUtils
        Get
            Return moUtils
        End Get
        Set(ByVal oUtils As CParserUtils)
            moUtils = oUtils
        End Set
    End Property
    Private msValRef As String
    ''' <summary>
    ''' Name of the object that every generated call is made on, as in Ref.param(...).
    ''' </summary>
    Property VarReference() As String
        Get
            Return msValRef
        End Get
        Set(ByVal sVariableName As String)
            msValRef = sVariableName
        End Set
    End Property
    ''' <summary>
    ''' Gets a "Dim name As Single = afParam(n)" line for each param that has arguments. It is
    ''' appended to across calls until CleanUp.
    ''' </summary>
    Private msPlugIns As String
    ReadOnly Property GetPlugInCode() As String
        Get
            Return msPlugIns
        End Get
    End Property
    ''' <summary>
    ''' Running line count passed to ReadLine and used in invalid-name errors. It is never reset
    ''' here.
    ''' </summary>
    Private mnLineNum As Integer
    ReadOnly Property FunctionCode() As String
        Get
            Return msCode
        End Get
    End Property
    Property Prefix() As String
        Get
            Return msPrefix
        End Get
        Set(ByVal sPrefix As String)
            msPrefix = sPrefix
        End Set
    End Property
    Property Suffix() As String
        Get
            Return msSuffix
        End Get
        Set(ByVal sSuffix As String)
            msSuffix = sSuffix
        End Set
    End Property
#End Region
#Region "Constructors"
    ''' <summary>
    ''' moUtils is always Nothing at this point, so the shared CParserUtils instance is the default.
    ''' </summary>
    Friend Sub New()
        MyBase.New()
        If moUtils Is Nothing Then
            moUtils = CParserUtils.GetInstance
        End If
    End Sub
    'Overloaded Constructor for single Utils instance
    Friend Sub New(ByVal oUtils As CParserUtils)
        ' Chains to the default constructor first, so a Nothing argument leaves the shared
        ' instance in place.
        Me.New()
        If oUtils IsNot Nothing Then
            moUtils = oUtils
        End If
    End Sub
#End Region
#Region "Parsing Functions"
    Friend Function ParseDirectives(ByVal sScript As String, ByVal nStartingLineCount As Integer) As String
        ' Must run before GenerateCode, because it fills maoParamsList. The returned script has
        ' its directive lines commented out.
        sScript = CollectDirectives(sScript)
        ' The shared counter is advanced by the lines that come before the generated block, then
        ' by the prefix, generated and suffix lines, in the order they are emitted.
        CLangParser.mnNewLineNumbCounter += nStartingLineCount 'increment line number table
        msCode = msPrefix & vbCrLf
        CLangParser.mnNewLineNumbCounter += moUtils.CountLines(msPrefix & vbCrLf)
        GenerateCode()
        msCode += msSuffix & vbCrLf
        CLangParser.mnNewLineNumbCounter += moUtils.CountLines(msSuffix & vbCrLf)
        Return sScript
    End Function
    ''' <summary>
    ''' Resets the generated strings and the settings but keeps maoParamsList and mnLineNum.
    ''' </summary>
    Friend Sub CleanUp()
        msCode = Nothing
        msPlugIns = Nothing
        msPrefix = Nothing
        msSuffix = Nothing
        msValRef = Nothing
    End Sub
    Friend Function Parameters() As String()
        Dim i, nCount As Integer
        Dim asParams() As String
        If maoParamsList Is Nothing Then
            nCount = 0
        Else
            nCount = maoParamsList.Length
        End If
        ' Only param entries with arguments are listed, in the order that GenerateCode numbers
        ' them, so the names line up with afParam. With none this gives a zero-length array.
        ReDim asParams(-1)
        For i = 0 To nCount - 1
            If maoParamsList(i).oValues.Count > 0 AndAlso StrComp(maoParamsList(i).sParams.Split("|"c)(0), "param", CompareMethod.Text) = 0 Then
                ReDim Preserve asParams(asParams.Length)
                asParams(asParams.Length - 1) = maoParamsList(i).sParams.Split("|"c)(1) 'Second element is keyword for script
            End If
        Next
        Return asParams
    End Function
#End Region
#Region "Private Functions/Procedures"
    ''' <summary>
    ''' sParams holds "keyword|name". oValues holds the argument texts and is empty when the
    ''' directive has no comma-separated arguments.
    ''' </summary>
    Private Structure ParametersList
        Dim sParams As String
        Dim oValues As ArrayList
        Dim nLineNum As Integer
        Public Sub New(ByVal sInput As String)
            ' With a Nothing input, sParams keeps its default of Nothing, but oValues is still
            ' created.
            If sInput IsNot Nothing Then sParams = sInput
            oValues = New ArrayList() 'initialize
        End Sub
    End Structure
    Friend Function CollectDirectives(ByVal sCode As String) As String
        Dim bInQuote As Boolean
        Dim nComment, nSec, nFirst As Integer

        sCode = CParserUtils.ReformatString(sCode)
        Dim sLine As String = moUtils.ReadLine(sCode, nSec, mnLineNum)

        While Not sLine Is Nothing
            mnLineNum += 1 'increment line
            ' nComment caches the position of the next '#' at or after the read position. It is
            ' searched again only once reading has passed it, and after a search finds none, the
            ' next pass leaves the loop, because no later line can hold a directive.
            If nComment < nSec Then
                If nComment = -1 Then Exit While ' no more directives
                nComment = sCode.IndexOf(SEP, nSec)
            End If
            nFirst = sLine.IndexOf(SEP)
            If nFirst <> -1 AndAlso _
                Not CParserUtils.IsNonQuoteCharPartOfString(sLine, SEP, nFirst, bInQuote) AndAlso bInQuote Then
                ParseLine(sLine)
                sLine = sLine.Trim()
                ' Searching backward from just before the read position finds the copy of the line
                ' that was just read. The apostrophe turns it into a VB comment.
                sCode = sCode.Insert(sCode.LastIndexOf(sLine, nSec - 1), "'") ' to comment out
                ' Keeps the read position on the same text, since the inserted apostrophe made the
                ' code one character longer.
                nSec += 1 'increment index
            End If
            sLine = moUtils.ReadLine(sCode, nSec, mnLineNum)
        End While
        Return sCode
    End Function
    Private Sub ParseLine(ByVal sLine As String)
        Dim asArguments() As String
        Dim bIsParam As Boolean
        Dim nFirst, nSec, nIndex As Integer
        Dim oArgs As New ArrayList
        nFirst = sLine.IndexOf(SEP)
        nSec = sLine.IndexOf("'")
        ' A '#' that comes after an apostrophe sits in a comment, including lines this parser has
        ' already commented out, so it is ignored.
        If nSec <> -1 AndAlso nFirst > nSec Then Return
        nSec = sLine.IndexOf(VSEP)
        If nSec = -1 Then
            ' Substring(1) drops the leading '#'. For example, "# param" becomes "param". Only
            ' param-like lines without a quote are reported; other lines without a quote are
            ' skipped silently.
            If sLine.Trim.Substring(1).Trim.Replace(" ", "").ToLower.StartsWith("param") Then
                moUtils.AddToErrors(sLine, "No Parameter name or value defined in this directive", 0)
            End If
            Exit Sub
        End If
        ' The keyword is the text between '#' and the first quote. For example, #param "Period",
        ' 14 gives "param".
        Dim sParams As String = sLine.Substring(nFirst + 1, nSec - nFirst - 1).Trim

        'check for "param" value
        If StrComp(sParams, "param", CompareMethod.Text) = 0 Then
            'check for argument name with valid names
            bIsParam = True
        End If

        'Get parameter value
        nFirst = sLine.IndexOf(VSEP, nSec + 1)
        ' With no second quote, the directive is reported and nothing is stored.
        If nFirst = -1 Then
            moUtils.AddToErrors(sLine, "Missing Closing "" in this directive", 0)
            Exit Sub
        End If
        ' For example, this gives "param|Period". Contains matches the whole pair without regard
        ' to case, so repeating a directive with the same keyword and name replaces its arguments.
        sParams &= "|" & sLine.Substring(nSec + 1, nFirst - nSec - 1)
        If bIsParam Then
            If Not CIDE.IsValidNETName(sLine.Substring(nSec + 1, nFirst - nSec - 1).Trim) Then
                moUtils.AddToErrors(sLine.Substring(nSec + 1, nFirst - nSec - 1), " Invalid parameter name", mnLineNum)
                Exit Sub
            End If
        End If
        ' The comma search starts at the closing quote, so commas inside the quoted name are not
        ' read as separators.
        nSec = sLine.IndexOf(ISEP, nFirst)

        If nSec <> -1 Then
            If nSec > nFirst Then
                Dim sArgs As String = sLine.Substring(nSec + 1)
                ' For example, #param "Period", 14, 1 yields " 14" and " 1", and addVars turns
                ' these into oArgs. With no comma, oArgs stays empty.
                asArguments = Split(sArgs, CStr(ISEP))
                moUtils.addVars(asArguments, oArgs)
            Else
                moUtils.AddToErrors(sLine, "Invalid Syntax for Directives", 0)
                Exit Sub
            End If
        End If
        If Contains(sParams, nIndex) Then
            maoParamsList(nIndex).oValues = oArgs
        Else 'New value
            Add(sParams, oArgs)
        End If
    End Sub

    Private Function Contains(ByVal sStr As String, ByRef nIndex As Integer) As Boolean
        Dim i As Integer
        If maoParamsList Is Nothing Then Return False
        For i = 0 To maoParamsList.Length - 1
            If StrComp(maoParamsList(i).sParams, sStr, CompareMethod.Text) = 0 Then
                nIndex = i
                Return True
            End If
        Next
        Return False
    End Function
    Private Sub GenerateCode()
        Dim asParamArr() As String
        Dim sPrevParam, sRef As String
        Dim i, j, nCommaCount, nParamCount As Integer
        Dim oValues As ArrayList
        sPrevParam = ""
        sRef = msValRef
        If maoParamsList Is Nothing Then Exit Sub
        For i = 0 To maoParamsList.Length - 1
            'value
            asParamArr = Split(maoParamsList(i).sParams, "|")
            oValues = maoParamsList(i).oValues
            If oValues.Count > 0 Then
                'Get index value
                If StrComp(sPrevParam, asParamArr(0), CompareMethod.Text) = 0 Then
                    nCommaCount += 1
                Else
                    nCommaCount = 0
                End If
                ' A param instead takes a running count over the whole list, 0, 1, 2 and so on.
                ' These are the same slots used in afParam and listed by Parameters.
                If StrComp(asParamArr(0), "param", CompareMethod.Text) = 0 Then
                    nCommaCount = nParamCount
                    nParamCount += 1

                End If
                ' For a parameter with arguments, this emits a line such as: Ref.param(0,
                ' "Period", 14). For param the index is the position among all param entries
                ' with arguments; otherwise it is the position within the run of directives
                ' that share a keyword.
                msCode &= vbTab & msValRef & "." & asParamArr(0) & "(" & nCommaCount & ", """ & asParamArr(1) & """, "
                ' The loop stops one value short, so the last value closes the call below. For
                ' example, 14, 1 and 100 give "14, 1, 100)". With a single value the body never
                ' runs and j stays 0.
                For j = 0 To oValues.Count - 2
                    If oValues.Count = 1 Then
                        msCode &= oValues(j)
                    Else
                        msCode &= oValues(j) & ", "
                    End If
                Next
                msCode &= oValues(j) & ")" & vbCrLf

                moUtils.UpdateLineTable(maoParamsList(i).nLineNum)

                If StrComp(asParamArr(0), "param", CompareMethod.Text) = 0 Then
                    msPlugIns &= vbTab & "Dim " & asParamArr(1) & " As Single = afParam(" & nCommaCount & ")" & vbCrLf
                End If
            Else ' no argument or non parameter directive
                msCode &= vbTab & msValRef & "." & asParamArr(0) & "(""" & asParamArr(1) & """)" & vbCrLf
                moUtils.UpdateLineTable(maoParamsList(i).nLineNum)

            End If
            sPrevParam = asParamArr(0)
        Next
        ' The count includes only param entries that have arguments. The counter is advanced by 1
        ' for this single emitted line.
        msCode &= vbTab & msValRef & ".SetNumParameters(" & nParamCount & ")" & vbCrLf
        CLangParser.mnNewLineNumbCounter += 1
    End Sub
#End Region
End Class

Friend Structure ArgumentsSet
    Dim sArgumentName As String
    Dim sArgumentType As String
    Dim sParameterName As String
    Dim sOriArgument As String
    Dim bIsBar As Boolean
    Dim bIsArray As Boolean

    ''' <summary>
    ''' Only the type is set to "Single". sParameterName and sOriArgument stay Nothing, unlike with
    ''' the other constructors, which set them to empty strings.
    ''' </summary>
    Sub New(ByVal sName As String)
        sArgumentName = sName
        sArgumentType = "Single"
    End Sub
    Sub New(ByVal sName As String, ByVal sType As String, ByVal bBar As Boolean)
        sArgumentName = sName
        sArgumentType = sType
        bIsBar = bBar
        sParameterName = ""
        sOriArgument = ""
    End Sub
    Sub New(ByVal sName As String, ByVal sType As String, ByVal bBar As Boolean, ByVal bArray As Boolean)
        sArgumentName = sName
        sArgumentType = sType
        bIsBar = bBar
        bIsArray = bArray
        sParameterName = ""
        sOriArgument = ""
    End Sub
End Structure
