Imports AlbeTix
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Text rules and shared state of the script translator (CLangParser, CExpParser, CParamParser):
''' string-aware replacing, brackets, numbers and literals, generated names, the error list and
''' the generated-line -> script-line table. One instance serves a parse (GetInstance).
''' </summary>
Public Class CParserUtils

    Public Enum enumBracketType
        enumRound
        enumSquare
    End Enum


    Private Shared moInstance As CParserUtils

    Private moErrors As New ArrayList
    Private moOriFile As New Hashtable
    Private masScriptLines() As String = {}
    Private moFunctionVariable As SortedList
    Private moKeyWordPairTable As SortedList
    Private moReverseTable As New SortedList(New CaseInsensitiveComparer)
    Private moLoopConditionVariables As New ArrayList
    Private moCombinedOptList As New SortedList
    Private mbNeedToCompareLoopCondition As Boolean
    Private msLoopInitValue As String = ""
    Private msLoopEndValue As String = ""
    Private msBarVarName As String = "Bar"
    Private msBarReplacementVarName As String = "Bar"
    Private mdelGetRealFnName As CIDE.DelegateGetRealFuncName
    Private mdelGetOriFnPrototype As CIDE.DelegateGetOriFunctionPrototype
    Private mdelIsValidKeyword As CIDE.DelegateIsValidKeyword

#Region " Instance and state"
    ''' <summary>The one instance the parsers share.</summary>
    Public Shared Function GetInstance() As CParserUtils
        If moInstance Is Nothing Then moInstance = New CParserUtils
        Return moInstance
    End Function

    Friend Sub InitDelegate(ByVal delGetRealFnName As CIDE.DelegateGetRealFuncName, _
            ByVal delGetOriFnPrototype As CIDE.DelegateGetOriFunctionPrototype, _
            ByVal delIsValidKeyword As CIDE.DelegateIsValidKeyword)
        mdelGetRealFnName = delGetRealFnName
        mdelGetOriFnPrototype = delGetOriFnPrototype
        mdelIsValidKeyword = delIsValidKeyword
        moErrors = New ArrayList
        moOriFile = New Hashtable
    End Sub

    ''' <summary>The errors found so far: "Line n, text: message".</summary>
    Friend ReadOnly Property ErrorList() As ArrayList
        Get
            Return moErrors
        End Get
    End Property

    Friend Sub AddToErrors(ByVal sText As String, ByVal sMessage As String, ByVal nLine As Integer)
        AddToErrors(sText, sMessage, nLine, True)
    End Sub

    ''' <summary>Adds "Line n, text: message" once (bUnique: the same entry is not added twice).</summary>
    Friend Sub AddToErrors(ByVal sText As String, ByVal sMessage As String, ByVal nLine As Integer, ByVal bUnique As Boolean)
        Dim sError As String = "Line " & nLine & ", " & If(sText, "").Trim() & ": " & If(sMessage, "").Trim()
        If bUnique AndAlso moErrors.Contains(sError) Then Return
        moErrors.Add(sError)
    End Sub

    ''' <summary>
    ''' The script's lines (trimmed) -> the numbers of the script lines that hold them, joined with
    ''' "|" ("3|7" for a line written twice); filled by InitLineNumberAndCheckReturn.
    ''' </summary>
    Friend ReadOnly Property OriFile() As Hashtable
        Get
            Return moOriFile
        End Get
    End Property

    ''' <summary>The next generated line comes from script line nOriLine.</summary>
    Friend Sub UpdateLineTable(ByVal nOriLine As Integer)
        UpdateLineTable(1, nOriLine)
    End Sub

    ''' <summary>
    ''' The generated line counter (CLangParser.mnNewLineNumbCounter) moves on by nLines, and the
    ''' line it reaches maps to script line nOriLine in CLangParser.moSortedLineNumTable.
    ''' </summary>
    Friend Sub UpdateLineTable(ByVal nLines As Integer, ByVal nOriLine As Integer)
        CLangParser.mnNewLineNumbCounter += nLines
        If CLangParser.moSortedLineNumTable IsNot Nothing Then CLangParser.moSortedLineNumTable(CLangParser.mnNewLineNumbCounter) = nOriLine
    End Sub

    ''' <summary>
    ''' Records each line of sOriCode with its script line number in OriFile, and tells whether the
    ''' script (sScript) has a Return statement.
    ''' </summary>
    Friend Function InitLineNumberAndCheckReturn(ByVal sScript As String, ByVal sOriCode As String) As Boolean
        moOriFile = New Hashtable(New CaseInsensitiveHashCodeProvider(Globalization.CultureInfo.InvariantCulture), New CaseInsensitiveComparer(Globalization.CultureInfo.InvariantCulture))
        Dim asLines() As String = Split(If(sOriCode, "").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf), vbLf)
        For nIndex As Integer = 0 To asLines.Length - 1
            Dim sLine As String = asLines(nIndex).Trim()
            If sLine.Length = 0 Then Continue For
            If moOriFile.ContainsKey(sLine) Then
                moOriFile(sLine) = CStr(moOriFile(sLine)) & "|" & (nIndex + 1)
            Else
                moOriFile.Add(sLine, CStr(nIndex + 1))
            End If
        Next
        masScriptLines = Split(If(sScript, "").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf), vbLf)
        For Each sLine As String In masScriptLines
            If IsBeginKeyword(sLine.Trim(), "Return", 0) Then Return True
        Next
        Return False
    End Function

    ''' <summary>The line starts with the keyword as a whole word ("If x" for If, not "Iff" or "End If").</summary>
    Friend Function IsBeginKeyword(ByVal sLine As String, ByVal sKeyword As String, ByVal nLine As Integer) As Boolean
        If sLine Is Nothing OrElse String.IsNullOrEmpty(sKeyword) Then Return False
        Return Regex.IsMatch(sLine, "^\s*" & Regex.Escape(sKeyword) & "(?![A-Za-z0-9_])", RegexOptions.IgnoreCase)
    End Function

    Friend WriteOnly Property FunctionVariable() As SortedList
        Set(ByVal Value As SortedList)
            moFunctionVariable = Value
        End Set
    End Property

    ''' <summary>Short keyword -> name in the generated code (C -> Close, Bar -> the loop variable...).</summary>
    Friend Property KeyWordPairTable() As SortedList
        Get
            Return moKeyWordPairTable
        End Get
        Set(ByVal Value As SortedList)
            moKeyWordPairTable = Value
            moReverseTable.Clear()
            If Value Is Nothing Then Return
            For Each oEntry As DictionaryEntry In Value
                If oEntry.Value IsNot Nothing AndAlso Not moReverseTable.ContainsKey(oEntry.Value) Then moReverseTable.Add(oEntry.Value, oEntry.Key)
            Next
        End Set
    End Property

    Friend ReadOnly Property LoopConditionVariables() As ArrayList
        Get
            Return moLoopConditionVariables
        End Get
    End Property

    Friend Property NeedToCompareLoopCondition() As Boolean
        Get
            Return mbNeedToCompareLoopCondition
        End Get
        Set(ByVal Value As Boolean)
            mbNeedToCompareLoopCondition = Value
        End Set
    End Property

    Friend Property LoopInitValue() As String
        Get
            Return msLoopInitValue
        End Get
        Set(ByVal Value As String)
            msLoopInitValue = Value
        End Set
    End Property

    Friend Property LoopEndValue() As String
        Get
            Return msLoopEndValue
        End Get
        Set(ByVal Value As String)
            msLoopEndValue = Value
        End Set
    End Property

    Friend Sub SetBarVarName(ByVal sName As String)
        msBarVarName = sName
    End Sub

    Friend Sub SetBarReplacementVarName(ByVal sName As String)
        msBarReplacementVarName = sName
    End Sub

    Friend Sub AddToCombinedOptList(ByVal sNewExp As String, ByVal sOriExp As String)
        moCombinedOptList(sNewExp) = sOriExp
    End Sub
#End Region

#Region " Shared text rules"
    ''' <summary>The file's text ("" when it does not exist).</summary>
    Public Shared Function LoadFile(ByVal sPath As String) As String
        If Not File.Exists(sPath) Then Return ""
        Return File.ReadAllText(sPath)
    End Function

    ''' <summary>Replaces every sFind (any case) until none is left, so "  " -> " " collapses runs.</summary>
    Public Shared Function ReplaceString(ByVal sText As String, ByVal sFind As String, ByVal sReplace As String) As String
        If sText Is Nothing OrElse String.IsNullOrEmpty(sFind) Then Return sText
        If sReplace IsNot Nothing AndAlso sReplace.IndexOf(sFind, StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return Replace(sText, sFind, sReplace, , , CompareMethod.Text)
        End If
        While sText.IndexOf(sFind, StringComparison.OrdinalIgnoreCase) >= 0
            sText = Replace(sText, sFind, sReplace, , , CompareMethod.Text)
        End While
        Return sText
    End Function

    ''' <summary>Replaces each sFind once with sReplace (bMatchCase: only where the case is the same).</summary>
    Public Shared Function ReplaceStringWith(ByVal sText As String, ByVal sFind As String, ByVal sReplace As String, Optional ByVal bMatchCase As Boolean = False) As String
        If sText Is Nothing OrElse String.IsNullOrEmpty(sFind) Then Return sText
        Return Replace(sText, sFind, If(sReplace, ""), , , If(bMatchCase, CompareMethod.Binary, CompareMethod.Text))
    End Function

    ''' <summary>
    ''' Replaces sFind outside "quoted strings" only; bWholeWord replaces it only where it is not
    ''' part of a longer name.
    ''' </summary>
    Public Shared Function ReplaceNonString(ByVal sText As String, ByVal sFind As String, ByVal sReplace As String, ByVal bWholeWord As Boolean) As String
        If sText Is Nothing OrElse String.IsNullOrEmpty(sFind) Then Return sText
        Dim oResult As New StringBuilder
        Dim bInQuote As Boolean
        Dim nIndex As Integer = 0
        While nIndex < sText.Length
            Dim chChar As Char = sText(nIndex)
            If chChar = """"c Then
                bInQuote = Not bInQuote
            ElseIf Not bInQuote AndAlso String.Compare(sText, nIndex, sFind, 0, sFind.Length, StringComparison.OrdinalIgnoreCase) = 0 AndAlso _
                    (Not bWholeWord OrElse (Not IsNameChar(sText, nIndex - 1) AndAlso Not IsNameChar(sText, nIndex + sFind.Length))) Then
                oResult.Append(sReplace)
                nIndex += sFind.Length
                Continue While
            End If
            oResult.Append(chChar)
            nIndex += 1
        End While
        Return oResult.ToString()
    End Function

    Private Shared Function IsNameChar(ByVal sText As String, ByVal nIndex As Integer) As Boolean
        If nIndex < 0 OrElse nIndex >= sText.Length Then Return False
        Return Char.IsLetterOrDigit(sText(nIndex)) OrElse sText(nIndex) = "_"c
    End Function

    ''' <summary>
    ''' Removes parentheses that enclose the whole expression: "(a + b)" -> "a + b", but not
    ''' "(a) + (b)". bAll removes every enclosing pair ("((a))" -> "a"), else one.
    ''' </summary>
    Public Shared Function RemoveOuterParentheses(ByVal sExp As String, Optional ByVal bAll As Boolean = False) As String
        If sExp Is Nothing Then Return Nothing
        sExp = sExp.Trim()
        While sExp.Length >= 2 AndAlso sExp.StartsWith("(") AndAlso FindClosingPosition(sExp, 0) = sExp.Length - 1
            sExp = sExp.Substring(1, sExp.Length - 2).Trim()
            If Not bAll Then Exit While
        End While
        Return sExp
    End Function

    ''' <summary>As RemoveOuterParentheses(sExp, bAll), for square brackets when bSquare.</summary>
    Public Shared Function RemoveOuterParentheses(ByVal sExp As String, ByVal bSquare As Boolean, ByVal bAll As Boolean) As String
        If Not bSquare Then Return RemoveOuterParentheses(sExp, bAll)
        If sExp Is Nothing Then Return Nothing
        sExp = sExp.Trim()
        While sExp.Length >= 2 AndAlso sExp.StartsWith("[") AndAlso FindClosingPosition(sExp, 0, enumBracketType.enumSquare) = sExp.Length - 1
            sExp = sExp.Substring(1, sExp.Length - 2).Trim()
            If Not bAll Then Exit While
        End While
        Return sExp
    End Function

    ''' <summary>
    ''' The position of the bracket that closes the one at nOpen (or the first one from nOpen),
    ''' skipping strings; -1 when it is not closed.
    ''' </summary>
    Public Shared Function FindClosingPosition(ByVal sExp As String, ByVal nOpen As Integer) As Integer
        Return FindClosingPosition(sExp, nOpen, enumBracketType.enumRound)
    End Function

    Public Shared Function FindClosingPosition(ByVal sExp As String, ByVal nOpen As Integer, ByVal nType As enumBracketType) As Integer
        If sExp Is Nothing Then Return -1
        Dim cOpen As Char = If(nType = enumBracketType.enumSquare, "["c, "("c)
        Dim cClose As Char = If(nType = enumBracketType.enumSquare, "]"c, ")"c)
        Dim nDepth As Integer = 0
        Dim bInQuote As Boolean
        For nIndex As Integer = Math.Max(0, nOpen) To sExp.Length - 1
            Dim chChar As Char = sExp(nIndex)
            If chChar = """"c Then
                bInQuote = Not bInQuote
            ElseIf Not bInQuote Then
                If chChar = cOpen Then
                    nDepth += 1
                ElseIf chChar = cClose Then
                    nDepth -= 1
                    If nDepth = 0 Then Return nIndex
                End If
            End If
        Next
        Return -1
    End Function

    ''' <summary>Removes the spaces outside "quoted strings".</summary>
    Public Shared Function RemoveSpaceForNonStrings(ByVal sExp As String, ByVal nLine As Integer) As String
        If sExp Is Nothing Then Return Nothing
        Dim oResult As New StringBuilder
        Dim bInQuote As Boolean
        For Each chChar As Char In sExp
            If chChar = """"c Then bInQuote = Not bInQuote
            If bInQuote OrElse (chChar <> " "c AndAlso chChar <> vbTab) Then oResult.Append(chChar)
        Next
        Return oResult.ToString()
    End Function

    ''' <summary>Tabs become spaces and every line break becomes vbCrLf.</summary>
    Public Shared Function ReformatString(ByVal sText As String) As String
        If sText Is Nothing Then Return Nothing
        sText = sText.Replace(vbTab, " ")
        sText = sText.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbLf, vbCrLf)
        Return sText
    End Function

    ''' <summary>
    ''' The positions of sFind in sText where it follows one of asBefore (or starts the text) and
    ''' is followed by one of asAfter (spaces between allowed), outside strings; Nothing if none.
    ''' </summary>
    Public Shared Function InStrFn(ByVal sText As String, ByVal sFind As String, ByVal asBefore() As String, ByVal asAfter() As String) As Integer()
        Dim colPositions As New List(Of Integer)
        If sText Is Nothing OrElse String.IsNullOrEmpty(sFind) Then Return Nothing
        Dim bInQuote As Boolean
        For nIndex As Integer = 0 To sText.Length - sFind.Length
            If sText(nIndex) = """"c Then bInQuote = Not bInQuote
            If bInQuote Then Continue For
            If String.Compare(sText, nIndex, sFind, 0, sFind.Length, StringComparison.OrdinalIgnoreCase) <> 0 Then Continue For
            Dim bBefore As Boolean = (nIndex = 0)
            If Not bBefore Then
                For Each sBefore As String In asBefore
                    If nIndex >= sBefore.Length AndAlso String.Compare(sText, nIndex - sBefore.Length, sBefore, 0, sBefore.Length) = 0 Then bBefore = True
                Next
            End If
            If Not bBefore Then Continue For
            Dim sRest As String = sText.Substring(nIndex + sFind.Length).TrimStart()
            For Each sAfter As String In asAfter
                If sRest.StartsWith(sAfter) Then
                    colPositions.Add(nIndex)
                    Exit For
                End If
            Next
        Next
        If colPositions.Count = 0 Then Return Nothing
        Return colPositions.ToArray()
    End Function

    Public Shared Function IsNumber(ByVal sText As String) As Boolean
        Dim bIsNum As Boolean
        Return IsNumber(sText, bIsNum)
    End Function

    ''' <summary>A number as written in a script: "12", "-1.5", "1E3" (invariant culture).</summary>
    Public Shared Function IsNumber(ByVal sText As String, ByRef bIsNum As Boolean) As Boolean
        Dim dValue As Double
        bIsNum = sText IsNot Nothing AndAlso Double.TryParse(sText.Trim(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dValue)
        Return bIsNum
    End Function

    Public Shared Function IsNumericOrLiteral(ByVal sText As String, ByVal bAllowBoolean As Boolean) As Boolean
        Dim bIsHighNum As Boolean
        Return IsNumericOrLiteral(sText, bAllowBoolean, bIsHighNum)
    End Function

    ''' <summary>
    ''' A number, a "string" or (bAllowBoolean) True/False. bIsHighNum: a number beyond what an
    ''' Integer holds.
    ''' </summary>
    Public Shared Function IsNumericOrLiteral(ByVal sText As String, ByVal bAllowBoolean As Boolean, ByRef bIsHighNum As Boolean) As Boolean
        bIsHighNum = False
        If sText Is Nothing Then Return False
        sText = sText.Trim()
        If sText.Length = 0 Then Return False
        Dim dValue As Double
        If Double.TryParse(sText, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dValue) Then
            bIsHighNum = Math.Abs(dValue) > Integer.MaxValue
            Return True
        End If
        If sText.Length >= 2 AndAlso sText.StartsWith("""") AndAlso sText.EndsWith("""") AndAlso sText.Substring(1, sText.Length - 2).Replace("""""", "").IndexOf(""""c) < 0 Then Return True
        If bAllowBoolean AndAlso (String.Compare(sText, "True", True) = 0 OrElse String.Compare(sText, "False", True) = 0) Then Return True
        Return False
    End Function

    ''' <summary>True when the expression compares or combines conditions (outside strings).</summary>
    Public Shared Function IsBoolExp(ByVal sExp As String) As Boolean
        If sExp Is Nothing Then Return False
        Dim sPlain As String = Regex.Replace(sExp, """[^""]*""", """""")
        If Regex.IsMatch(sPlain, "(<>|<=|>=|=<|=>|<|>|=)") Then Return True
        Return Regex.IsMatch(sPlain, "(^|[\s\)])(And|Or|AndAlso|OrElse|Xor|Not)([\s\(]|$)", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' A script compiled into a Function (indicators, stops, functions, filters, color charts,
    ''' trade plans, technical and named formulas) must give its value with Return; a System (a
    ''' Sub that sets Signal) and an OmniPilot script have none. The IDE's new-indicator template
    ''' starts with "Return 0".
    ''' </summary>
    Public Shared Function NeedReturnStmt(ByVal nScriptType As enumVBAScriptType) As Boolean
        Select Case nScriptType
            Case enumVBAScriptType.enuSystem, enumVBAScriptType.enuOmniPilot, enumVBAScriptType.enuInvalid
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' A generated scalar name, unique by the counter (which moves on): _NAVar3, _NABoolVar3
    ''' (bBoolean), _NALoopVar3 (bLoopVar); those of the expression parser (bExpParser) are
    ''' _NAExpVar3 and _NAExpLoopVar3, so the two parsers' counters never give the same name.
    ''' </summary>
    Public Shared Function TempVarName(ByRef nCounter As Integer, ByVal bExpParser As Boolean, ByVal bLoopVar As Boolean, Optional ByVal bBoolean As Boolean = False) As String
        Dim sName As String = "_NA" & If(bExpParser, "Exp", "") & If(bLoopVar, "Loop", If(bBoolean, "Bool", "")) & "Var" & nCounter
        nCounter += 1
        Return sName
    End Function

    ''' <summary>A generated array name: _NAArrVar3 (_NAExpArrVar3 for the expression parser); the counter moves on.</summary>
    Public Shared Function TempArrayVarName(ByRef nCounter As Integer, ByVal bExpParser As Boolean) As String
        Dim sName As String = "_NA" & If(bExpParser, "Exp", "") & "ArrVar" & nCounter
        nCounter += 1
        Return sName
    End Function

    ''' <summary>The name as a regular-expression pattern (its special characters escaped).</summary>
    Public Shared Function VarPatterns(ByVal sName As String) As String
        Return Regex.Escape(If(sName, ""))
    End Function

    ''' <summary>
    ''' Each operand is a name that may contain another (MA and MA2): the longest names go first, so
    ''' a replacement of the short one never cuts into the long one. Nothing for Nothing.
    ''' </summary>
    Public Shared Function MoveLongestFnFront(ByVal asNames() As String) As String()
        If asNames Is Nothing Then Return Nothing
        Dim asSorted() As String = CType(asNames.Clone(), String())
        Array.Sort(asSorted, Function(a, b) If(b, "").Length.CompareTo(If(a, "").Length))
        Return asSorted
    End Function

    ''' <summary>The operands of the relational expression joined with "|": "a > b" -> "a|b".</summary>
    Public Shared Function GetRelationalPiece(ByVal sExp As String) As String
        If sExp Is Nothing Then Return Nothing
        Dim asParts() As String = Regex.Split(sExp, "(?:<>|<=|>=|=<|=>|<|>|=|\bAndAlso\b|\bOrElse\b|\bAnd\b|\bOr\b|\bXor\b|\bNot\b)", RegexOptions.IgnoreCase)
        Dim colParts As New List(Of String)
        For Each sPart As String In asParts
            If sPart.Trim().Length > 0 Then colParts.Add(sPart.Trim())
        Next
        Return String.Join("|", colParts.ToArray())
    End Function

    ''' <summary>
    ''' True when the character at nPos lies inside a "string" of sLine; bInQuote tells whether the
    ''' line holds a complete quoted value after nPos.
    ''' </summary>
    Public Shared Function IsNonQuoteCharPartOfString(ByVal sLine As String, ByVal chChar As Char, ByVal nPos As Integer, ByRef bInQuote As Boolean) As Boolean
        Dim bInside As Boolean
        For nIndex As Integer = 0 To Math.Min(nPos, sLine.Length) - 1
            If sLine(nIndex) = """"c Then bInside = Not bInside
        Next
        bInQuote = sLine.IndexOf(""""c, nPos + 1) >= 0
        Return bInside
    End Function

    ''' <summary>
    ''' The names of the script's plot lines: the quoted first argument of each Plot... call
    ''' (not PlotLabel), each name once, in order; Nothing when the script plots nothing. A plot call
    ''' without a quoted name gives MissingLineName, any plot call in a Stop script InvalidInStop;
    ''' sErrorText then holds the call (or its keyword) and Nothing is returned.
    ''' </summary>
    Public Shared Function GetPlotLineNames(ByVal sScript As String, ByRef sErrorText As String, _
            ByVal nScriptType As enumVBAScriptType, ByRef eErrorType As enumErrorFlag) As String()
        Dim colNames As New List(Of String)
        sErrorText = Nothing
        For Each sLine As String In Split(If(sScript, "").Replace(vbCrLf, vbLf), vbLf)
            Dim sCode As String = sLine
            Dim nComment As Integer = Regex.Match(sCode, "^(?:[^""']|""[^""]*"")*'").Length
            If nComment > 0 Then sCode = sCode.Substring(0, nComment - 1)
            For Each oMatch As Match In Regex.Matches(sCode, "(?<![A-Za-z0-9_.])_?(plot(?!label)[A-Za-z0-9_]*)\s*\(\s*(""([^""]*)"")?", RegexOptions.IgnoreCase)
                If nScriptType = enumVBAScriptType.enuStop Then
                    sErrorText = oMatch.Groups(1).Value
                    eErrorType = enumErrorFlag.InvalidInStop
                    Return Nothing
                End If
                If Not oMatch.Groups(3).Success Then
                    sErrorText = sLine.Trim()
                    eErrorType = enumErrorFlag.MissingLineName
                    Return Nothing
                End If
                Dim sName As String = oMatch.Groups(4).Value
                If Not colNames.Exists(Function(s) String.Compare(s, sName, True) = 0) Then colNames.Add(sName)
            Next
        Next
        If colNames.Count = 0 Then Return Nothing
        Return colNames.ToArray()
    End Function
#End Region

#Region " Instance text rules"
    ''' <summary>Number of lines of the text (a last line without line break counts).</summary>
    Friend Function CountLines(ByVal sText As String) As Integer
        If String.IsNullOrEmpty(sText) Then Return 0
        Return Split(sText.TrimEnd(vbCr(0), vbLf(0)), vbCrLf).Length
    End Function

    ''' <summary>
    ''' The line starting at character nPos (Nothing past the end); nPos moves past its line break.
    ''' </summary>
    Friend Function ReadLine(ByVal sText As String, ByRef nPos As Integer) As String
        If sText Is Nothing OrElse nPos >= sText.Length Then Return Nothing
        If sText(nPos) = vbLf(0) Then nPos += 1
        If nPos >= sText.Length Then Return Nothing
        Dim nEnd As Integer = sText.IndexOfAny(New Char() {vbCr(0), vbLf(0)}, nPos)
        Dim sLine As String
        If nEnd < 0 Then
            sLine = sText.Substring(nPos)
            nPos = sText.Length
        Else
            sLine = sText.Substring(nPos, nEnd - nPos)
            nPos = nEnd + 1
        End If
        Return sLine
    End Function

    Friend Function ReadLine(ByVal sText As String, ByRef nPos As Integer, ByVal nLineNum As Integer) As String
        Return ReadLine(sText, nPos)
    End Function

    ''' <summary>The name of a call: "MA(C, 10)" -> "MA".</summary>
    Friend Function GetNameOnly(ByVal sExp As String) As String
        If sExp Is Nothing Then Return Nothing
        Dim nOpen As Integer = sExp.IndexOf("("c)
        If nOpen < 0 Then Return sExp.Trim()
        Return sExp.Substring(0, nOpen).Trim()
    End Function

    ''' <summary>
    ''' The name without its brackets: "X(...)" -> "X"; bAll also drops "[...]". sInner gets what
    ''' stood between the brackets ("" when there were none).
    ''' </summary>
    Friend Function RemoveParentheses(ByVal sExp As String, ByVal bAll As Boolean, Optional ByRef sInner As String = Nothing) As String
        sInner = ""
        If sExp Is Nothing Then Return Nothing
        Dim nCut As Integer = If(bAll, sExp.IndexOfAny(New Char() {"("c, "["c}), sExp.IndexOf("("c))
        If nCut < 0 Then Return sExp.Trim()
        Dim nClose As Integer = FindClosingPosition(sExp, nCut, If(sExp(nCut) = "["c, enumBracketType.enumSquare, enumBracketType.enumRound))
        If nClose > nCut Then sInner = sExp.Substring(nCut + 1, nClose - nCut - 1)
        Return sExp.Substring(0, nCut).Trim()
    End Function

    ''' <summary>The .NET name of a language function (its long name).</summary>
    Friend Function GetRealFnName(ByVal sName As String) As String
        If mdelGetRealFnName Is Nothing Then Return sName
        Return mdelGetRealFnName(sName, True)
    End Function

    ''' <summary>True for a function of the language (short or long name).</summary>
    Friend Function IsItNirvanaIndiFn(ByVal sName As String) As Boolean
        If String.IsNullOrEmpty(sName) OrElse mdelIsValidKeyword Is Nothing Then Return False
        Return mdelIsValidKeyword(sName.Trim())
    End Function

    Friend Function IsInArrayList(ByVal colList As ArrayList, ByVal sName As String) As Boolean
        If colList Is Nothing OrElse sName Is Nothing Then Return False
        For Each oItem As Object In colList
            If oItem IsNot Nothing AndAlso String.Compare(oItem.ToString().Trim(), sName.Trim(), True) = 0 Then Return True
        Next
        Return False
    End Function

    ''' <summary>Adds each name (trimmed, once) to the list.</summary>
    Friend Sub addVars(ByVal asNames() As String, ByVal colList As ArrayList)
        If asNames Is Nothing OrElse colList Is Nothing Then Return
        For Each sName As String In asNames
            If sName Is Nothing OrElse sName.Trim().Length = 0 Then Continue For
            If Not IsInArrayList(colList, sName) Then colList.Add(sName.Trim())
        Next
    End Sub

    Friend Sub addToVars(ByVal asNames() As String, ByVal colList As ArrayList)
        addVars(asNames, colList)
    End Sub

    ''' <summary>One line of generated code, indented by a tab.</summary>
    Friend Function CodeHelper(ByVal sCode As String) As String
        Return vbTab & sCode
    End Function

    ''' <summary>A name a script may give a function or variable: a letter, then letters, digits, "_".</summary>
    Friend Function IsAValidFnAndVarName(ByVal sName As String) As Boolean
        If String.IsNullOrEmpty(sName) Then Return False
        Return Regex.IsMatch(sName.Trim(), "^[A-Za-z][A-Za-z0-9_]*$")
    End Function

    ''' <summary>"For i = a To b" for the generated bar loop.</summary>
    Friend Function GetLoopHeader(ByVal sLoopVar As String, ByVal sInitValue As String, ByVal sEndValue As String) As String
        Return "For " & sLoopVar & " = " & sInitValue & " To " & sEndValue
    End Function

    ''' <summary>The script's own Bar becomes the generated loop variable (whole words, outside strings).</summary>
    Friend Function ReplaceBar(ByVal sText As String, ByVal sLoopVar As String) As String
        Return ReplaceNonString(sText, msBarVarName, sLoopVar, True)
    End Function

    ''' <summary>Joins the lines continued with " _" to the next one.</summary>
    Friend Function RemoveUnderScore(ByVal sScript As String) As String
        If sScript Is Nothing Then Return Nothing
        Return Regex.Replace(sScript, "[ \t]_[ \t]*\r?\n", " ")
    End Function

    ''' <summary>Replaces the first sFind (any case) with sReplace.</summary>
    Friend Function ReplaceFirstFound(ByVal sText As String, ByVal sFind As String, ByVal sReplace As String) As String
        If sText Is Nothing OrElse String.IsNullOrEmpty(sFind) Then Return sText
        Dim nPos As Integer = sText.IndexOf(sFind, StringComparison.OrdinalIgnoreCase)
        If nPos < 0 Then Return sText
        Return sText.Substring(0, nPos) & sReplace & sText.Substring(nPos + sFind.Length)
    End Function

    ''' <summary>Fills the arguments not given (Nothing or empty) up to nCount with sDefault.</summary>
    Friend Sub SetDefaultParams(ByVal nCount As Integer, ByRef asArgs() As String, ByVal sDefault As String)
        If asArgs Is Nothing Then ReDim asArgs(nCount - 1)
        If asArgs.Length < nCount Then ReDim Preserve asArgs(nCount - 1)
        For nIndex As Integer = 0 To asArgs.Length - 1
            If asArgs(nIndex) Is Nothing OrElse asArgs(nIndex).Trim().Length = 0 Then asArgs(nIndex) = sDefault
        Next
    End Sub

    ''' <summary>Adds an argument to the list of a generated function (once by name).</summary>
    Friend Sub Add(ByRef atArgs() As ArgumentsSet, ByVal sName As String, ByVal sType As String, ByVal sOriArgument As String, _
            ByVal bIsBar As Boolean, ByVal bIsArray As Boolean)
        If atArgs IsNot Nothing Then
            For Each tArg As ArgumentsSet In atArgs
                If String.Compare(tArg.sArgumentName, sName, True) = 0 Then Return
            Next
        Else
            atArgs = New ArgumentsSet() {}
        End If
        Dim tNew As New ArgumentsSet(sName, sType, bIsBar, bIsArray)
        tNew.sOriArgument = sOriArgument
        ReDim Preserve atArgs(atArgs.Length)
        atArgs(atArgs.Length - 1) = tNew
    End Sub

    ''' <summary>Splits on sSeparator outside brackets and strings: "a, f(b, c)" -> {"a", "f(b, c)"}.</summary>
    Friend Function ParseExpWithSep(ByVal sExp As String, ByVal sSeparator As String, ByVal nLine As Integer) As String()
        If sExp Is Nothing Then Return Nothing
        Dim colParts As New List(Of String)
        Dim nDepth As Integer
        Dim bInQuote As Boolean
        Dim nStart As Integer = 0
        For nIndex As Integer = 0 To sExp.Length - 1
            Dim chChar As Char = sExp(nIndex)
            If chChar = """"c Then
                bInQuote = Not bInQuote
            ElseIf Not bInQuote Then
                If chChar = "("c OrElse chChar = "["c Then
                    nDepth += 1
                ElseIf chChar = ")"c OrElse chChar = "]"c Then
                    nDepth -= 1
                ElseIf nDepth = 0 AndAlso String.Compare(sExp, nIndex, sSeparator, 0, sSeparator.Length, True) = 0 Then
                    colParts.Add(sExp.Substring(nStart, nIndex - nStart).Trim())
                    nStart = nIndex + sSeparator.Length
                End If
            End If
        Next
        If nDepth <> 0 OrElse bInQuote Then
            AddToErrors(sExp, "Unbalanced brackets or quotes", nLine)
            Return Nothing
        End If
        colParts.Add(sExp.Substring(nStart).Trim())
        Return colParts.ToArray()
    End Function

    ''' <summary>
    ''' The arguments of the call in sExp: "MA(C, 10)" -> {"C", "10"}; sFnName gets the name.
    ''' bKeepEmpty keeps "()" as no arguments rather than one empty one.
    ''' </summary>
    Friend Function GetFunctionParameters(ByVal sExp As String, ByRef sFnName As String, ByVal bKeepEmpty As Boolean, ByVal nLine As Integer) As String()
        If sExp Is Nothing Then Return Nothing
        Dim nOpen As Integer = sExp.IndexOf("("c)
        If nOpen < 0 Then
            sFnName = sExp.Trim()
            Return New String() {}
        End If
        sFnName = sExp.Substring(0, nOpen).Trim()
        Dim nClose As Integer = FindClosingPosition(sExp, nOpen)
        If nClose < 0 Then
            AddToErrors(sExp, "Missing closing parenthesis", nLine)
            Return Nothing
        End If
        Dim sArgs As String = sExp.Substring(nOpen + 1, nClose - nOpen - 1)
        If sArgs.Trim().Length = 0 Then Return New String() {}
        Return ParseExpWithSep(sArgs, ",", nLine)
    End Function

    ''' <summary>The name of an inner generated function call: "_NAFunction3(...)" -> "_NAFunction3".</summary>
    Friend Function GetInternalFnNameOnly(ByVal sExp As String) As String
        Return GetNameOnly(sExp)
    End Function

    ''' <summary>Puts the short keywords back (the reverse of KeyWordPairTable) in a generated text.</summary>
    Friend Function ReverseBack(ByVal sText As String) As String
        If sText Is Nothing Then Return Nothing
        For Each oEntry As DictionaryEntry In moReverseTable
            sText = ReplaceNonString(sText, CStr(oEntry.Key), CStr(oEntry.Value), True)
        Next
        Return sText
    End Function

    ''' <summary>Removes the quote (bQuotes) or bracket characters around a text.</summary>
    Friend Function StripOffChars(ByVal sText As String, ByVal bBrackets As Boolean) As String
        If sText Is Nothing Then Return Nothing
        If bBrackets Then Return RemoveOuterParentheses(sText, True)
        Return sText.Trim(" "c, "("c, ")"c, ","c, "["c, "]"c, "+"c, "-"c, "*"c, "/"c, "="c, "<"c, ">"c)
    End Function

    ''' <summary>True when the character at nIndex is a sign (+/-) rather than an operator.</summary>
    Friend Function IsPlusMinus(ByVal sText As String, ByVal nIndex As Integer) As Boolean
        If sText Is Nothing OrElse nIndex < 0 OrElse nIndex >= sText.Length Then Return False
        If sText(nIndex) <> "+"c AndAlso sText(nIndex) <> "-"c Then Return False
        Dim sBefore As String = sText.Substring(0, nIndex).TrimEnd()
        If sBefore.Length = 0 Then Return True
        Return "(,=<>+-*/^&[".IndexOf(sBefore(sBefore.Length - 1)) >= 0
    End Function
#End Region

    ''' <summary>
    ''' The bar offsets written as [n] in the expression: nBars gets the largest number among them;
    ''' offsets that are not numbers (variables, expressions) are joined with "|" into sBars and
    ''' set bIsArray. False for an offset that is negative, not whole, or an unclosed "[".
    ''' </summary>
    Friend Function FindTheMaxNumOfBars(ByVal sExp As String, ByRef nBars As Integer, ByRef sBars As String, ByRef bIsArray As Boolean, ByVal nLine As Integer) As Boolean
        nBars = 0
        sBars = Nothing
        bIsArray = False
        If sExp Is Nothing Then Return True
        Dim bInQuote As Boolean
        Dim nIndex As Integer = 0
        While nIndex < sExp.Length
            If sExp(nIndex) = """"c Then
                bInQuote = Not bInQuote
            ElseIf Not bInQuote AndAlso sExp(nIndex) = "["c Then
                Dim nClose As Integer = FindClosingPosition(sExp, nIndex, enumBracketType.enumSquare)
                If nClose < 0 Then Return False
                Dim sOffset As String = sExp.Substring(nIndex + 1, nClose - nIndex - 1).Trim()
                Dim dValue As Double
                If Double.TryParse(sOffset, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dValue) Then
                    If dValue < 0 OrElse dValue <> Math.Floor(dValue) Then Return False
                    nBars = Math.Max(nBars, CInt(dValue))
                ElseIf sOffset.Length = 0 Then
                    Return False
                Else
                    sBars = If(sBars Is Nothing, sOffset, sBars & "|" & sOffset)
                    bIsArray = True
                End If
                nIndex = nClose
            End If
            nIndex += 1
        End While
        Return True
    End Function

    ''' <summary>
    ''' The largest of the "|"-separated bar offsets as one expression (Math.Max of them) in sMax;
    ''' no extra code is needed for it (sCode stays Nothing).
    ''' </summary>
    Friend Sub GetTheLargest(ByVal sBars As String, ByRef sMax As String, ByRef sCode As String, ByRef nVarCounter As Integer, ByVal bFooter As Boolean)
        sCode = Nothing
        If sBars Is Nothing Then
            sMax = Nothing
            Return
        End If
        Dim asBars() As String = Split(sBars, "|")
        sMax = "CInt(" & asBars(0).Trim() & ")"
        For nIndex As Integer = 1 To asBars.Length - 1
            sMax = "Math.Max(" & sMax & ", CInt(" & asBars(nIndex).Trim() & "))"
        Next
    End Sub

    ''' <summary>
    ''' The name of an array element reference, "A(i)" -> "A", when the name is not a function of
    ''' the language (those are calls); Nothing otherwise. bAll also takes "A[i]".
    ''' </summary>
    Friend Function PickArrayVar(ByVal sVar As String, ByVal bAll As Boolean, ByVal nLine As Integer) As String
        If sVar Is Nothing Then Return Nothing
        Dim oMatch As Match = Regex.Match(sVar.Trim(), "^([A-Za-z_][A-Za-z0-9_]*)\s*" & If(bAll, "[\(\[]", "\("))
        If Not oMatch.Success Then Return Nothing
        If IsItNirvanaIndiFn(oMatch.Groups(1).Value) Then Return Nothing
        Return oMatch.Groups(1).Value
    End Function

    ''' <summary>
    ''' For a call of a language function with asParams, the overload of its prototype (see the
    ''' editor's GetOriginalPrototype) with as many parameters: one flag per parameter joined with
    ''' "|", "1" where it takes a series (an array), "0" where a single value. No such overload:
    ''' an error is recorded, bValid is False and Nothing is returned; no prototype: Nothing.
    ''' </summary>
    Friend Function ParseFunctionProtoType(ByVal asParams() As String, ByVal sFnName As String, ByVal nLine As Integer, ByRef bValid As Boolean) As String
        bValid = True
        If mdelGetOriFnPrototype Is Nothing OrElse String.IsNullOrEmpty(sFnName) Then Return Nothing
        Dim sPrototype As String = mdelGetOriFnPrototype(GetRealFnName(sFnName.Trim()))
        If String.IsNullOrEmpty(sPrototype) Then Return Nothing
        Dim nCount As Integer = If(asParams Is Nothing, 0, asParams.Length)
        For Each sLine As String In Split(sPrototype, vbLf)
            Dim nOpen As Integer = sLine.IndexOf("("c)
            If nOpen < 0 Then Continue For
            Dim nClose As Integer = FindClosingPosition(sLine, nOpen)
            If nClose < 0 Then Continue For
            Dim sList As String = sLine.Substring(nOpen + 1, nClose - nOpen - 1).Trim()
            Dim asDecl() As String = If(sList.Length = 0, New String() {}, Split(sList, ","))
            If asDecl.Length <> nCount Then Continue For
            Dim asFlags(asDecl.Length - 1) As String
            For nIndex As Integer = 0 To asDecl.Length - 1
                asFlags(nIndex) = If(asDecl(nIndex).IndexOf("()") >= 0, "1", "0")
            Next
            Return String.Join("|", asFlags)
        Next
        AddToErrors(sFnName, "Wrong number of arguments", nLine)
        bValid = False
        Return Nothing
    End Function

#Region " Translator rules"
    ''' <summary>
    ''' The script line (counted as nLineCounter counts) where the block that sKeyword ("if", "for",
    ''' "do") opens on line nLineCounter ends: its End If, Next or Loop. A one-line If ends on its
    ''' own line. An unclosed block is an error, and its own line is returned.
    ''' </summary>
    Friend Function GetEndLineForInequation(ByVal sKeyword As String, ByVal sOriLine As String, ByVal nLineCounter As Integer, _
            ByVal sVarName As String, ByVal nLine As Integer) As Integer
        Dim sEnd As String = If(String.Compare(sKeyword, "for", True) = 0, "Next", If(String.Compare(sKeyword, "do", True) = 0, "Loop", "End If"))
        If String.Compare(sKeyword, "if", True) = 0 AndAlso Regex.IsMatch(If(sOriLine, ""), "\bThen\s*[^\s']", RegexOptions.IgnoreCase) Then Return nLineCounter
        Dim nDepth As Integer
        For nIndex As Integer = Math.Max(nLineCounter, 0) To masScriptLines.Length - 1
            Dim sLine As String = masScriptLines(nIndex).Trim()
            If IsBeginKeyword(sLine, sEnd, nLine) Then
                If nDepth = 0 Then Return nIndex + 1
                nDepth -= 1
            ElseIf IsBeginKeyword(sLine, sKeyword, nLine) AndAlso Not (String.Compare(sKeyword, "if", True) = 0 AndAlso Regex.IsMatch(sLine, "\bThen\s*[^\s']", RegexOptions.IgnoreCase)) Then
                nDepth += 1
            End If
        Next
        AddToErrors(sOriLine, "'" & sEnd & "' is missing", nLine)
        Return nLineCounter
    End Function

    ''' <summary>The script line numbers ("3" or "3|9") of the script line sLine, Nothing when it is none.</summary>
    Friend Function FindOriLineNum(ByVal sLine As String, ByVal sVar As String) As String
        If sLine Is Nothing OrElse Not moOriFile.ContainsKey(sLine.Trim()) Then Return Nothing
        Return CStr(moOriFile(sLine.Trim()))
    End Function

    ''' <summary>True when the expression uses one of the variables of the loop's condition.</summary>
    Friend Function CompareVariableToLoopCondition(ByVal sExp As String) As Boolean
        If sExp Is Nothing Then Return False
        For Each sVar As String In moLoopConditionVariables
            If Regex.IsMatch(sExp, "(?<![A-Za-z0-9_])" & VarPatterns(sVar) & "(?![A-Za-z0-9_])", RegexOptions.IgnoreCase) Then Return True
        Next
        Return False
    End Function

    ''' <summary>The index in atArgs of the argument named sBarNums (an array one when bArray), -1 when there is none.</summary>
    Friend Function ContainsArgName(ByVal sBarNums As String, ByVal sOriName As String, ByVal atArgs() As ArgumentsSet, ByVal bArray As Boolean) As Integer
        If sBarNums Is Nothing OrElse atArgs Is Nothing Then Return -1
        For nIndex As Integer = 0 To atArgs.Length - 1
            If String.Compare(atArgs(nIndex).sArgumentName, sBarNums.Trim(), True) = 0 AndAlso (atArgs(nIndex).bIsArray OrElse Not bArray) Then Return nIndex
        Next
        Return -1
    End Function

    ''' <summary>The generated statement that gives sTarget a copy of the array sSource.</summary>
    Friend Function CopyArray(ByVal sTarget As String, ByVal sSource As String) As String
        Return sTarget & " = " & sSource & ".Clone()"
    End Function

    ''' <summary>The bar offset written in "X[n]": "n"; Nothing when the name has none. An unclosed "[" is an error.</summary>
    Friend Function GetBarNum(ByVal sName As String, ByVal sLoopVar As String, ByVal nLine As Integer) As String
        If sName Is Nothing Then Return Nothing
        Dim nOpen As Integer = sName.IndexOf("["c)
        If nOpen < 0 Then Return Nothing
        Dim nClose As Integer = FindClosingPosition(sName, nOpen, enumBracketType.enumSquare)
        If nClose < 0 OrElse sName.Substring(nOpen + 1, nClose - nOpen - 1).Trim().Length = 0 Then
            AddToErrors(sName, "Invalid bar offset", nLine)
            Return Nothing
        End If
        Return sName.Substring(nOpen + 1, nClose - nOpen - 1).Trim()
    End Function

    ''' <summary>
    ''' True when the line's "=" compares rather than assigns: a condition line (If, ElseIf,
    ''' While, Until, Do, Loop, Case), or a first "=" that belongs to "&lt;=", "&gt;=" or "&lt;&gt;".
    ''' </summary>
    Friend Function IsEquationInComparison(ByVal sLine As String) As Boolean
        If sLine Is Nothing Then Return False
        For Each sKeyword As String In New String() {"If", "ElseIf", "While", "Until", "Do", "Loop", "Case"}
            If IsBeginKeyword(sLine, sKeyword, 0) Then Return True
        Next
        Dim bInQuote As Boolean
        For nIndex As Integer = 0 To sLine.Length - 1
            If sLine(nIndex) = """"c Then bInQuote = Not bInQuote
            If bInQuote OrElse sLine(nIndex) <> "="c Then Continue For
            Return (nIndex > 0 AndAlso "<>".IndexOf(sLine(nIndex - 1)) >= 0) OrElse (nIndex < sLine.Length - 1 AndAlso "<>".IndexOf(sLine(nIndex + 1)) >= 0)
        Next
        Return False
    End Function

    ''' <summary>True when a script line holds sExp; sLine gets that line (its OriFile key).</summary>
    Friend Function IsExpInOriFile(ByVal sExp As String, ByRef sLine As String) As Boolean
        If String.IsNullOrEmpty(sExp) Then Return False
        For Each sKey As String In moOriFile.Keys
            If sKey.IndexOf(sExp.Trim(), StringComparison.OrdinalIgnoreCase) >= 0 Then
                sLine = sKey
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>True when sName is a named formula: a script of the NamedFormulas folder of the script's VBA folder.</summary>
    Friend Function IsNamedFormula(ByVal sName As String, ByVal sScriptPath As String) As Boolean
        If String.IsNullOrEmpty(sName) Then Return False
        Dim sRoot As String = OTUtility2008.modAppUtils.AppPath & CIDE.VBA_DIRECTORY
        Dim nIndex As Integer = If(sScriptPath, "").Replace("/", "\").LastIndexOf(CIDE.VBA_DIRECTORY & "\", StringComparison.OrdinalIgnoreCase)
        If nIndex >= 0 Then sRoot = sScriptPath.Substring(0, nIndex + CIDE.VBA_DIRECTORY.Length)
        Return File.Exists(sRoot & CIDE.GetScriptDirectory(enumVBAScriptType.enumNamedFormula, "") & "\" & sName.Trim() & CIDE.VBA_EXTENSION)
    End Function

    ''' <summary>
    ''' Balanced brackets and quotes, and no operator where an operand belongs (two in a row, at
    ''' the end). An invalid expression is an error (with bCheck) on sOriExp.
    ''' </summary>
    Friend Function IsValidExpression(ByVal sExp As String, ByVal bCheck As Boolean, ByVal nLine As Integer, ByVal sOriExp As String) As Boolean
        Dim bValid As Boolean = sExp IsNot Nothing AndAlso sExp.Trim().Length > 0
        If bValid Then
            Dim sText As String = Regex.Replace(sExp, """[^""]*""", "0")
            bValid = sText.IndexOf(""""c) < 0 AndAlso sText.Split("("c).Length = sText.Split(")"c).Length AndAlso sText.Split("["c).Length = sText.Split("]"c).Length AndAlso _
                Not Regex.IsMatch(sText, "[\*/\^&]\s*[\*/\^&\)]|[\+\-\*/\^&=<>]\s*$|^\s*[\*/\^&=]")
        End If
        If Not bValid AndAlso bCheck Then AddToErrors(If(sOriExp, sExp), "Invalid expression", nLine)
        Return bValid
    End Function

    ''' <summary>A number, a literal, a valid name or a placeholder ("$"); another operand is an error (with bCheck).</summary>
    Friend Function IsValidOperand(ByVal sOperand As String, ByVal bCheck As Boolean, ByVal nLine As Integer) As Boolean
        Dim sText As String = If(sOperand, "").Trim()
        Dim bValid As Boolean = sText = "$" OrElse IsNumericOrLiteral(sText, True) OrElse IsAValidFnAndVarName(sText)
        If Not bValid AndAlso bCheck Then AddToErrors(sOperand, "Invalid operand", nLine)
        Return bValid
    End Function

    ''' <summary>The names with a bar offset ("X[n]") first, each group in its order. Nothing for Nothing.</summary>
    Friend Function MoveNBarFront(ByVal asNames() As String) As String()
        If asNames Is Nothing Then Return Nothing
        Dim colNames As New List(Of String)(Array.FindAll(asNames, Function(s) s IsNot Nothing AndAlso s.IndexOf("["c) >= 0))
        colNames.AddRange(Array.FindAll(asNames, Function(s) s Is Nothing OrElse s.IndexOf("["c) < 0))
        Return colNames.ToArray()
    End Function

    ''' <summary>The element sIndex of the array: "X(i)".</summary>
    Friend Function ReplaceArrayVariable(ByVal sVar As String, ByVal sIndex As String) As String
        Return sVar.Trim() & "(" & sIndex & ")"
    End Function

    ''' <summary>The element sOffset before sIndex: "X(i - n)".</summary>
    Friend Function ReplaceArrayVariable(ByVal sVar As String, ByVal sIndex As String, ByVal sOffset As String) As String
        Return sVar.Trim() & "(" & sIndex & " - " & sOffset & ")"
    End Function

    ''' <summary>A combined assignment written out: "a += b" -> "a = a + (b)", ":=" -> "=".</summary>
    Friend Function ReplaceCombinedOperators(ByVal sExp As String) As String
        If sExp Is Nothing Then Return Nothing
        Dim oMatch As Match = Regex.Match(sExp, "^(\s*)([^=]+?)\s*([\+\-\*/\\\^&])=\s*(.+)$")
        If oMatch.Success Then Return oMatch.Groups(1).Value & oMatch.Groups(2).Value & " = " & oMatch.Groups(2).Value & " " & oMatch.Groups(3).Value & " (" & oMatch.Groups(4).Value.Trim() & ")"
        Return sExp.Replace(":=", "=")
    End Function

    ''' <summary>The lines that replaced sOldText in the converted script keep its script line numbers (OriFile).</summary>
    Friend Sub UpdateConvertedFile(ByVal sNewText As String, ByVal sOldText As String)
        If sOldText Is Nothing OrElse sNewText Is Nothing OrElse Not moOriFile.ContainsKey(sOldText.Trim()) Then Return
        Dim sLines As String = CStr(moOriFile(sOldText.Trim()))
        For Each sLine As String In Split(sNewText.Replace(vbCrLf, vbLf), vbLf)
            If sLine.Trim().Length > 0 AndAlso Not moOriFile.ContainsKey(sLine.Trim()) Then moOriFile.Add(sLine.Trim(), sLines)
        Next
    End Sub
#End Region

End Class
