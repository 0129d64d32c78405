' Validates declared names and records them in the parser's variable tables, then tests expression
' fragments and rewrites those holding bracketed references into generated VB text. RecordVars
' fills moVarList, moArrVarList, moArrVarNamesList, moNNumVarList and moInitInDecl, and later
' lookups such as IsInArrayVariable, isDeclaredNnumVar and GetBarNum read those same tables, so
' declarations must be recorded before expressions that use them are checked. HandleRelaExpVars,
' HandleRelaBars, ProcessRelaOprands and ProcessArgumnets form one chain: they rewrite a condition
' or assignment and append generated code to msHeadcode, msRepeatedCondition or msInnerLoopHeader.
' Errors go to moUtils.AddToErrors, tagged with mnOriLineNum. Option Compare Text makes the file's
' string "=" and text comparisons case-insensitive.
Option Compare Text
Imports System.IO
Imports System.text
Imports System.Text.RegularExpressions
Partial Friend Class CLangParser

#Region "Variable Declaration"
#End Region
#Region " Function Declaration "
    ''' <summary>
    ''' Records each name in oVars under sType. A type that passes IsValidType goes to the scalar or
    ''' array tables, and any other type goes to moNNumVarList. It returns False at the first
    ''' reserved or duplicate name, and names recorded before that point stay in the tables.
    ''' asTemps(0) replaces the last oVars entry, and later asTemps entries are scanned for "name =
    ''' value" initialisers.
    ''' </summary>
    Private Function RecordVars(ByVal oVars As ArrayList, ByVal sType As String, ByVal asTemps() As String, ByVal sVar As String) As Boolean
        Dim bOmitVar As Boolean
        Dim nPos As Integer
        Dim nLen As Integer
        Dim I, N As Integer
        Dim sName As String
        Dim sDims As String

        nLen = asTemps.Length
        sType = sType.Trim()

        ' A "(" in the type marks every declared name as an array whose dimensions come from the
        ' type itself.
        If sType.IndexOf("(") <> -1 Then
            bOmitVar = True
        Else
            bOmitVar = False
        End If
        ' The last collected name is overwritten with the trimmed first split piece, so the
        ' caller's list need not hold its final, untrimmed form.
        oVars(oVars.Count - 1) = asTemps(0).Trim
        If IsValidType(sType) = True Then
            'It's a valid builtin type, record varibale in our table according to its type
            For I = 1 To asTemps.Length - 1
                ' Only pieces with "=" are initialisers. sName takes the text after "=" (the
                ' initial value), and sType takes the text before it with its parentheses stripped
                ' into sDims.
                N = asTemps(I).IndexOf("=")
                If N <> -1 Then
                    sName = Right(asTemps(I), asTemps(I).Length - N - 1).Trim
                    sType = Left(asTemps(I), N).Trim
                    sType = moUtils.RemoveParentheses(sType, False, sDims)
                    ' The dimensions from the initialiser are appended to the first name, and
                    ' moInitInDecl maps that name to its initial value. Clearing bOmitVar means
                    ' the type's own parentheses are no longer stripped below.
                    oVars(0) = CType(oVars(0), String) + sDims
                    'Record initial value
                    If IsReservedWordOrParameter(CStr(oVars(0))) Then
                        moUtils.AddToErrors(sName, "Duplicated declaration: " & sName & " is either a reserved keyword, filename or has been used as a parameter", mnOriLineNum)
                        Return False
                    End If
                    moInitInDecl.Add(CType(oVars(0), String).Trim, sName)
                    bOmitVar = False
                End If
            Next
            ' This runs only when the type had "(" and no initialiser. It strips the type's
            ' parentheses, leaving the dimension text in sDims for every name.
            If bOmitVar Then
                sType = moUtils.RemoveParentheses(sType, False, sDims)
            End If
            For I = 0 To oVars.Count - 1
                sName = CType(oVars(I), String).Trim()
                nPos = sName.IndexOf("(")
                ' Names with "(" after their first character, or any name under an array type,
                ' become arrays. A name that has its own parentheses while the type also has them
                ' gets "Invalid Syntax", but the loop carries on.
                If nPos > 0 Or bOmitVar Then
                    If nPos > 0 And bOmitVar Then
                        moUtils.AddToErrors(sVar, "Invalid Syntax", mnOriLineNum)
                    Else
                        If IsReservedWordOrParameter(sName) Then
                            moUtils.AddToErrors(sName, "Duplicated declaration: " & sName & " is either a reserved keyword or has been used as a parameter", mnOriLineNum)
                            Return False
                        End If
                        If bOmitVar Then
                            sName = sName + sDims
                        End If
                        ' Array keys end in "()", so "x" under a dimensioned type becomes x plus
                        ' the dims plus "()". A name is refused if it already exists as an array
                        ' key, as a scalar with the same bare name, or as any array's bare name.
                        sName = sName + "()"
                        If Not moArrVarList.ContainsKey(sName) And Not moVarList.ContainsKey(moUtils.GetNameOnly(sName)) And Not IsInArrayVariable(sName) Then
                            moArrVarList.Add(sName, sType)
                            Dim sTempVarForm As String
                            sTempVarForm = moUtils.RemoveParentheses(CType(oVars(I), String), False).Trim
                            moArrVarNamesList.Add(sTempVarForm, sType)
                        Else
                            moUtils.AddToErrors(moUtils.GetNameOnly(sName), "Duplicated variables declared", mnOriLineNum)
                            Return False
                        End If
                    End If
                Else
                    If IsReservedWordOrParameter(sName) Then
                        moUtils.AddToErrors(sName, "Duplicated declaration: " & sName & " is either a reserved keyword or has been used as a parameter", mnOriLineNum)
                        Return False
                    End If
                    ' A scalar is refused if its name is already a scalar or the bare name of any
                    ' array, so a scalar and an array cannot share a name.
                    If Not moVarList.ContainsKey(sName) And Not IsInArrayVariable(sName) Then
                        moVarList.Add(sName, sType)
                    Else
                        moUtils.AddToErrors(sName, "Dupliated variables declared", mnOriLineNum)
                        Return False
                    End If
                End If
            Next
        Else
            'It's a Naritive Builtin
            For I = 0 To oVars.Count - 1
                sName = CType(oVars(I), String).Trim
                If IsReservedWordOrParameter(sName) Then
                    moUtils.AddToErrors(sName, "Duplicated declaration: " & sName & " is either a reserved keyword or has been used as a parameter", mnOriLineNum)
                    Return False
                End If
                ' For these types a repeated name is ignored without an error, unlike the two
                ' tables above.
                If Not moNNumVarList.ContainsKey(sName) Then
                    moNNumVarList.Add(sName, sType)
                End If
            Next
        End If
        ' Reached only when every name was accepted or skipped as a repeat in moNNumVarList.
        Return True
    End Function
    ''' <summary>
    ''' Case-insensitive linear scan comparing bare names, so "arr(3)" matches a stored "arr" key
    ''' whatever its dimensions.
    ''' </summary>
    Private Function IsInArrayVariable(ByVal sVar As String) As Boolean
        Dim nVar As Integer
        sVar = moUtils.GetNameOnly(sVar)
        For nVar = 0 To moArrVarNamesList.Count - 1
            If StrComp(sVar, moUtils.GetNameOnly(moArrVarNamesList.GetKey(nVar)), CompareMethod.Text) = 0 Then
                Return True
            End If
        Next
        Return False
    End Function

    Private Function IsReservedWordOrParameter(ByVal sVar As String) As Boolean
        'get rid of the array indicator if that's the case 
        Dim bTemp As Boolean
        sVar = moUtils.GetNameOnly(sVar).Trim
        ' A name is reserved if it equals any key or value of the keyword table, or the script's
        ' own file name without extension.
        If moKeyWordTable.ContainsKey(sVar) Or moKeyWordTable.ContainsValue(sVar) _
        OrElse StrComp(sVar, System.IO.Path.GetFileNameWithoutExtension(msFilePath), CompareMethod.Text) = 0 Then Return True
        bTemp = IsDefinedParameter(sVar)
        ' IIf returns True when the name is a declared parameter or moUtils.IsItNirvanaIndiFn
        ' accepts it.
        Return IIf(bTemp = False AndAlso moUtils.IsItNirvanaIndiFn(sVar) = False, False, True)
    End Function
    ''' <summary>
    ''' Trimmed, case-insensitive match against moParaParser.Parameters. An empty parameter array
    ''' gives False.
    ''' </summary>
    Private Function IsDefinedParameter(ByVal sVar As String) As Boolean
        'get rid of the array indicator if that's the case 
        Dim nVar As Integer
        Dim asParams() As String
        sVar = moUtils.GetNameOnly(sVar).Trim

        'Now compare the variable with all previously defined parameters 
        asParams = moParaParser.Parameters
        For nVar = 0 To asParams.Length - 1
            If StrComp(sVar, asParams(nVar).Trim, CompareMethod.Text) = 0 Then Return True
        Next
        Return False
    End Function

    'This is not a definitereal test. So that's why I kind of name this function with this strange name. 
    Private Function isExpression(ByVal sExpression As String, ByVal bFullTest As Boolean) As Boolean
        ' The full test reports True for a lone H, L, V, O or C letter with a non-word character
        ' on each side, such as "+c[" in "x+c[1]", or for any moBarArrVarList key found as a
        ' substring. Every call, full test or not, then falls back to IsBuiltInIndiFn.
        Dim asVal() As Char = {"H"c, "L"c, "V"c, "O"c, "C"c}
        Dim regExp As New System.Text.RegularExpressions.Regex("[\W][HhVvCcLlOo][\W]")
        Dim sBarVar As String
        If bFullTest Then
            sExpression = CParserUtils.ReformatString(sExpression)
            If sExpression.ToUpper.IndexOfAny(asVal) <> -1 Then
                Dim matchv As Match
                matchv = regExp.Match(sExpression)
                ' A failed Match has Length 0, so the loop returns on the first success or stops
                ' after one failed attempt.
                Do
                    If matchv.Success Then
                        Return True
                    End If
                    matchv = matchv.NextMatch
                Loop While matchv.Length > 0
            End If
            ' Plain substring search, so a key found inside a longer identifier also counts.
            For Each sBarVar In moBarArrVarList.Keys
                If sExpression.IndexOf(sBarVar) <> -1 Then
                    Return True
                End If
            Next
        End If
        If IsBuiltInIndiFn(sExpression) Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Accepts only "name(args)" or "name(args)[n]" once outer parentheses are removed. The name
    ''' must be a callable indicator, not a named formula or a "Property" prototype. For example,
    ''' "avg(c,5)" and "avg(c,5)[1]" pass, "avg(c,5)+1" fails, and "x[avg(1)]" falls through to
    ''' False.
    ''' </summary>
    Private Function IsBuiltInIndiFn(ByVal sExpression As String) As Boolean
        ' The builtin indicator function is in the format of "fnName(param1, param2, param3...)" 

        Dim nCloseParen As Integer
        Dim nOpenParen As Integer
        Dim nOpen As Integer
        Dim nClose As Integer
        Dim nCloseSquare As Integer
        Dim sTempName As String
        Dim sRealName As String

        If sExpression Is Nothing OrElse sExpression.Length = 0 Then Return False

        Dim sTemp As String = sExpression
        sExpression = CParserUtils.RemoveOuterParentheses(sExpression, True).Trim
        ' Despite their names, nCloseParen holds the first "(" position and nOpenParen its
        ' matching ")" position.
        nCloseParen = sExpression.IndexOf("("c)
        If nCloseParen <> -1 Then

            nClose = nCloseParen
            nOpenParen = CParserUtils.FindClosingPosition(sExpression, nClose)
            ' The test passes only when the returned position is non-negative and equals nClose
            ' after the call.
            If nOpenParen < 0 OrElse (nOpenParen >= 0 AndAlso nOpenParen <> nClose) Then Return False
            nOpen = sExpression.IndexOf("["c)
            ' With no square bracket, the ")" must be the last character, so a trailing operator
            ' or operand rejects the text.
            If nOpen = -1 Then
                If nOpenParen <> sExpression.Length - 1 Then Return False
            Else
                nClose = nOpen
                nCloseSquare = CParserUtils.FindClosingPosition(sExpression, nClose, CParserUtils.enumBracketType.enumSquare)
                If nCloseSquare = -1 Then Return False
                ' A "]" before the ")" lies inside the arguments, as in "fn(c[1])", so ")" must
                ' still end the text. A "[" after the ")" must follow it directly, and its "]"
                ' must end the text.
                If nCloseSquare < nOpenParen Then
                    If nOpenParen <> sExpression.Length - 1 Then Return False
                ElseIf nOpen > nOpenParen AndAlso (nOpenParen <> nOpen - 1 OrElse nCloseSquare <> sExpression.Length - 1) Then
                    Return False
                End If
            End If
            ' The name is the text before the first "(", taken only when no "[" comes before it.
            If nOpen = -1 OrElse nOpen > nCloseParen Then
                sTempName = sExpression.Substring(0, nCloseParen).Trim
                If moUtils.IsNamedFormula(sTempName, msFilePath) Then
                    Return False
                ElseIf IsValidIndiFuncName(sTempName, sRealName, True) Then
                    ' A built-in whose original prototype contains "Property" is not a call, so
                    ' the fragment is not an indicator function.
                    If InStr(mdelGetOriFnPrototype(sRealName), "Property", CompareMethod.Text) > 0 Then Return False
                    Return True
                ElseIf IsValidIndiFuncName(sTempName, False) Then
                    Return True
                End If
            End If

        End If
        Return False
    End Function

    Private Function IsValidIndiFuncName(ByVal sFnName As String, ByVal bBuiltInOnly As Boolean) As Boolean
        Dim sTemp As String = Nothing
        Return IsValidIndiFuncName(sFnName, sTemp, bBuiltInOnly)
    End Function

    ''' <summary>
    ''' A keyword accepted by mdelIsValidKeyword returns its real name through sRealName. Otherwise,
    ''' when user functions are allowed, the name must be non-empty, not a literal, not "iif", not a
    ''' declared variable, and a well-formed function name.
    ''' </summary>
    Private Function IsValidIndiFuncName(ByVal sFnName As String, ByRef sRealName As String, ByVal bBuiltInOnly As Boolean) As Boolean
        If mdelIsValidKeyword(sFnName) Then
            sRealName = moUtils.GetRealFnName(sFnName)
            Return True
        End If
        If (bBuiltInOnly = False) Then
            ' Literals and "iif" are rejected before the general name check, so they never count
            ' as user functions.
            If CParserUtils.IsNumericOrLiteral(sFnName, False) OrElse StrComp(sFnName, "iif", CompareMethod.Text) = 0 Then Return False
            If sFnName.Length > 0 AndAlso Me.IsValidVariable(sFnName) = False AndAlso moUtils.IsAValidFnAndVarName(sFnName) Then
                Return True
            End If
        End If
        Return False
    End Function

    Private Function isFunction(ByVal sStr As String) As Boolean
        Dim sTemp As String = Nothing
        Return isFunction(sStr, sTemp)
    End Function

    ''' <summary>
    ''' Spaces are removed before the test, so "my fn (x)" is read as "myfn". sFnName is set only
    ''' when a "(" exists and is otherwise left as passed.
    ''' </summary>
    Private Function isFunction(ByVal sStr As String, ByRef sFnName As String) As Boolean

        Dim nPos As Integer

        sStr = sStr.Replace(" ", "") 'safer comparison, no blank space in a valid function
        sStr = CParserUtils.RemoveOuterParentheses(sStr, True)
        nPos = sStr.IndexOf("(")
        If nPos <> -1 Then
            sStr = sStr.Substring(0, nPos)
            sFnName = sStr.Trim
        End If
        ' Names starting with "_NAFunction" are accepted without any table check.
        If IsValidIndiFuncName(sStr, False) OrElse sStr.StartsWith("_NAFunction") Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' The InStr check is a cheap pre-filter. A key such as "arr(5)" only matches "arr" after its
    ''' parenthesised part is removed and the two are compared case-insensitively.
    ''' </summary>
    Private Function isDeclaredNnumVar(ByVal sVarName As String) As Boolean
        Dim emrator As IEnumerator
        Dim iniVar As String

        sVarName = sVarName.Replace(" ", "")
        emrator = moNNumVarList.Keys.GetEnumerator
        While emrator.MoveNext
            iniVar = emrator.Current
            If InStr(iniVar, sVarName, CompareMethod.Text) > 0 Then
                iniVar = moUtils.RemoveParentheses(iniVar, False)
                iniVar = iniVar.Trim
                If StrComp(iniVar, sVarName, CompareMethod.Text) = 0 Then
                    Return True
                End If
            End If
        End While
        Return False
    End Function

    ''' <summary>
    ''' Returns the parsed offset of a bracketed reference, wrapped in parentheses, such as "x[2]"
    ''' giving "(" plus the parsed offset plus ")". Text with no "[", or with "[" as its first
    ''' character, returns Nothing without setting bError. A failure sets bError and returns
    ''' Nothing.
    ''' </summary>
    Private Function GetBarNum(ByVal sVarOperand As String, ByRef bError As Boolean, ByVal sLoopVar As String) As String

        Dim sBarNum As String
        Dim nPos As Integer
        Dim sBarVar As String
        Dim sAllVar As String
        Dim nVar As Integer

        sVarOperand = sVarOperand.Trim
        nPos = sVarOperand.IndexOf("[")
        If nPos > 0 Then

            sAllVar = CParserUtils.RemoveOuterParentheses(sVarOperand, True)
            sBarVar = moUtils.GetNameOnly(sVarOperand)
            nVar = sBarVar.IndexOf("(")
            ' A bare name with "(" is cut at it, or loses its leading "(" when it starts with one,
            ' and then may be a variable or a function. A name without "(" must be a declared
            ' variable.
            If nVar <> -1 Then
                'Make sure this barvar refer to a previous variable, after previous variable like iif (cond) (value) may follow 
                If nVar = 0 Then
                    sBarVar = Right(sBarVar, sBarVar.Length - 1)
                Else
                    sBarVar = Left(sBarVar, nVar)
                End If
                If IsValidVariable(sBarVar) = False AndAlso isFunction(sBarVar) = False Then
                    ' Names in moNNumVarList get a separate message, because those types are
                    ' declared but cannot take a bracketed offset.
                    If moNNumVarList.ContainsKey(sBarVar) Then
                        moUtils.AddToErrors(sVarOperand, "This data type can't refer to previous values", mnOriLineNum)
                    Else
                        moUtils.AddToErrors(sVarOperand, "This variable is not defined", mnOriLineNum)
                    End If
                    bError = True
                    Return Nothing
                End If
            Else
                If IsValidVariable(sBarVar) = False Then
                    If moNNumVarList.ContainsKey(sBarVar) Then
                        moUtils.AddToErrors(sVarOperand, "This data type can't refer to previous values", mnOriLineNum)
                    Else
                        moUtils.AddToErrors(sVarOperand, "This variable is not defined", mnOriLineNum)
                    End If
                    bError = True
                    Return Nothing
                End If
            End If
            ' moUtils.GetBarNum extracts the offset text. Nothing there means it could not be
            ' extracted, and the error is flagged to the caller.
            sBarNum = moUtils.GetBarNum(sVarOperand, sLoopVar, mnOriLineNum)
            If sBarNum Is Nothing Then
                bError = True
                Return Nothing
            End If
            ' The offset is parsed as an ordinary expression against the current loop variable, so
            ' it may itself contain variables or functions.
            sBarNum = ParseExpression(sBarNum, sLoopVar, Nothing, False)
            'this is not necessary for all code generation, but for repeatcondition we need this parenthesis 
            sBarNum = "(" + sBarNum + ")"
            Return sBarNum
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Only text without "(" is cut, at its first ")", so "a+b)*c" gives "a+b". Text containing "("
    ''' or no ")" comes back unchanged after the outer-parenthesis removal.
    ''' </summary>
    Private Function RemoveRightParenthesis(ByVal sExp As String) As String
        Dim nPos As Integer
        sExp = CParserUtils.RemoveOuterParentheses(sExp, False)
        nPos = sExp.IndexOf("(")
        If nPos = -1 Then
            nPos = sExp.IndexOf(")")
            If nPos = -1 Then
                Return sExp
            End If
            sExp = sExp.Substring(0, nPos)
        End If
        ' no variable can be inside the right parenthesis
        Return sExp
    End Function
    ''' <summary>
    ''' True when sVar appears right of the first "=" in a form other than "sVar[". The search is by
    ''' substring, so sVar inside a longer name also matches. Text without "=" gives False.
    ''' </summary>
    Private Function IsSelfRefer(ByVal sLine As String, ByVal sVar As String) As Boolean
        Dim nEqual, nPos As Integer
        nEqual = sLine.IndexOf("="c)
        If nEqual <> -1 Then
            Dim sLeftOperand, sRightOperand As String
            sLeftOperand = sLine.Substring(0, nEqual)
            sRightOperand = sLine.Substring(nEqual + 1)
            nPos = 1 'a variable in the line can't be the first oeprand (before equal)
            Do While nPos <= sRightOperand.Length AndAlso nPos > 0
                ' Scanning stops at the first position from which no "sVar[" follows but sVar
                ' still occurs. In "x = x[1] + x", the bracketed x at position 1 fails this test,
                ' and the plain x found from position 6 returns True.
                If InStr(nPos, sRightOperand.Replace(" ", ""), sVar + "[", CompareMethod.Text) = 0 AndAlso InStr(nPos, sRightOperand, sVar, CompareMethod.Text) > 0 Then
                    Return True
                End If
                ' The next occurrence is searched in the space-stripped text. A result of 0 ends
                ' the loop.
                nPos = InStr(nPos + 1, sRightOperand.Replace(" ", ""), sVar, CompareMethod.Text)
            Loop
        End If
        Return False
    End Function

    ''' <summary>
    ''' Generates code that sets a new temporary Boolean to the rewritten condition. The If block it
    ''' adds is closed by the Else/False/End If appended at the end, so scode from HandleBarValues
    ''' must leave an If open. The temporary name is returned for the caller to use in place of the
    ''' condition.
    ''' </summary>
    Private Function HandleRelaBars(ByVal sVars As String, ByVal sLoopVar As String, ByRef scode As String, ByVal sOriLine As String, Optional ByVal bNeedProc As Boolean = True) As String
        Dim sBarCode As String
        Dim sTempVarName As String
        Dim sVarInit As String
        sTempVarName = CParserUtils.TempVarName(mnVarNum, False, False, True)
        'Generate Codes for bar variables
        scode = HandleBarValues(sVars, sLoopVar)
        ' On failure, nothing is declared in msHeadcode, so no unused temporary is left behind.
        If scode Is Nothing Then
            Return Nothing
        End If

        ' Each added header line is counted in mnNewLineNumbCounter, which keeps generated line
        ' numbers in step with msHeadcode.
        msHeadcode += vbTab & "Dim " + sTempVarName & " as Boolean" & vbCrLf
        mnNewLineNumbCounter += 1
        If bNeedProc Then
            ' Generate code for expression with bar variables inside
            sBarCode = ProcessRelaOprands(sVars, sLoopVar, sOriLine, sVarInit)

            ' The followign code is to handle the case where the line is in the REPEAT CONDITION area, and the repeated condition is to compare with the previous value by nabs. Then if the previous value turns out to be previous bar, we need to put the init code for that variable at the top of the condition check. Otherwise, it may cause problem where the previous current column (bar) is beyond the limit.
            If (moUtils.NeedToCompareLoopCondition) Then
                ' Init code that opens an If without closing it gets its own End If, so the
                ' repeat-condition block stays balanced.
                If sVarInit IsNot Nothing AndAlso sVarInit.Length > 0 Then
                    msRepeatedCondition += vbTab + sVarInit + vbCrLf
                    If InStr(sVarInit, "If ", CompareMethod.Text) > 0 AndAlso Not sVarInit.ToUpper.TrimEnd.EndsWith("END IF") Then
                        msRepeatedCondition += vbTab & "End If " + vbCrLf
                    End If
                End If
                msRepeatedCondition += vbTab + sTempVarName + " = " + sBarCode + vbCrLf
                msRepeatedCondition += vbTab & "Else " & vbCrLf
                msRepeatedCondition += vbTab & sTempVarName & " = False" & vbCrLf
                msRepeatedCondition += vbTab & "End If" & vbCrLf
            End If
            scode += vbTab & sTempVarName & " = " & sBarCode & vbCrLf
            If sVarInit IsNot Nothing AndAlso sVarInit.Length <> 0 Then
                'in case there's a IIFunction that's been built-in, it has priority when being processed as In part of 
                'the params(t2hat case, not in run-time information)
                scode = vbTab + sVarInit + vbTab + scode
                'The following is for the case iif(hl[1]>close[1]...)
                If InStr(sVarInit, "If ", CompareMethod.Text) > 0 AndAlso Not sVarInit.ToUpper.TrimEnd.EndsWith("END IF") Then
                    scode += vbTab & "End If " + vbCrLf
                End If
            End If
        Else
            ' Without processing, the original line is assigned to the temporary Boolean as it
            ' stands.
            scode += vbTab & sTempVarName & " = " & sOriLine & vbCrLf
        End If
        ' The Else branch sets the temporary to False whenever the If opened by the bar-value code
        ' is not taken.
        scode += vbTab & "Else " & vbCrLf
        scode += vbTab & sTempVarName & " = False" & vbCrLf
        scode += vbTab & "End If" & vbCrLf
        Return sTempVarName
    End Function
    Private Function HandleRelaExpVars(ByVal sVarName As String, ByVal sVars As String, ByVal sLine As String, ByVal sKeyword As String) As String
        Return HandleRelaExpVars(sVarName, sVars, sLine, sKeyword, Nothing, Nothing)
    End Function
    ''' <summary>
    ''' Rewrites a condition, optionally prefixed by sKeyword and followed by a Then body. When the
    ''' condition holds a bracketed reference, HandleRelaBars first turns it into a temporary
    ''' Boolean, and sBarCode returns that code. With no keyword, only the init plus the expression
    ''' is returned, without the bar code.
    ''' </summary>
    Private Function HandleRelaExpVars(ByVal sLoopvar As String, ByVal sVars As String, ByVal sLine As String, ByVal sKeyword As String, ByVal sThenExp As String, ByRef sBarCode As String) As String
        Dim sInit, sTempcode, sRight, sExp, sVarInit As String
        Dim sleftOp As String
        If sVars.IndexOf("[") <> -1 Then
            sVars = HandleRelaBars(sVars, sLoopvar, sTempcode, sLine, True)
            If sVars Is Nothing Then
                Return Nothing
            End If
            sBarCode = sTempcode
            sLine = sVars
        End If

        sExp = ProcessRelaOprands(sVars, sLoopvar, sLine, sInit).Trim
        ' The first overload passes Nothing here, so callers get a bare expression and must emit
        ' sBarCode themselves.
        If sKeyword Is Nothing Then
            Return sInit + vbTab + sExp
        End If
        ' Statements cannot sit between an If and its ElseIf, so the bar code goes into
        ' msInnerLoopHeader, which the local tables are updated from.
        If StrComp(sKeyword, "ElseIf", CompareMethod.Text) = 0 Then
            msInnerLoopHeader += sTempcode
            UpdateTableFromCode(EnumLocalTables.InnerLoop, mnOriLineNum, sTempcode)
            sExp = sKeyword + " " + sExp
            Return sExp
        End If
        sExp = sKeyword + " " + sExp
        ' With no Then body, the caller gets the bar code and init followed by an open "If cond"
        ' line. The init is also copied into msRepeatedCondition.
        If sThenExp Is Nothing OrElse sThenExp.Length = 0 Then
            sExp = sInit + vbTab + sExp
            msRepeatedCondition += sInit + vbCrLf
            Return sTempcode + vbTab + sExp
        End If

        ' Only assignments and statements starting with "plot" are rewritten. Any other Then body
        ' is inserted unchanged.
        If sThenExp.IndexOf("="c) <> -1 OrElse _
                InStr(sThenExp.Trim, "plot", CompareMethod.Text) = 1 Then

            'Handle statements with dots inside an IF statement 
            If sThenExp.IndexOf("="c) <> -1 Then
                sleftOp = sThenExp.Substring(0, sThenExp.IndexOf("="c)).Trim
                sRight = sThenExp.Substring(sThenExp.IndexOf("="c) + 1).Trim
                sRight = ParseOriExp(sRight, sLoopvar, sVarInit)
                sThenExp = sleftOp + " = " + sRight
                sThenExp = ParseEquation(sThenExp, sLoopvar, True)
            Else
                sThenExp = HandleStandAloneFn(sThenExp, sLoopvar)
            End If
            If sInit IsNot Nothing Then
                ' ":" puts the init statements on the same line ahead of the Then body, so they
                ' run only when the condition holds.
                sThenExp = sInit + ":" + sThenExp
            End If
            If sVarInit IsNot Nothing Then
                sThenExp = sVarInit + ":" + sThenExp
            End If
        End If

        ' The result is a full If...Then...End If block, preceded by any bar code.
        sExp = sExp & " Then " & vbCrLf & sThenExp & vbCrLf & "End If" & vbCrLf
        Return sTempcode + sExp

    End Function


    ' This is  to parse different variables in an expression and maek easy for parsing of them
    Private Function ProcessRelaOprands(ByVal sVars As String, ByVal sLoopVar As String, ByVal sLine As String, ByRef sVarInit As String) As String
        ' sVars lists the operands of sLine separated by "|". Each operand is rewritten and
        ' substituted back into sLine by text replacement, so order matters: an operand contained
        ' in another would otherwise be replaced inside it. An empty sVars gives one empty
        ' operand.
        Dim nVars As Integer
        Dim asTemps() As String
        Dim sRight As String
        Dim asTempVars() As String
        Dim sTempVName As String
        Dim sLeftOprand As String
        Dim sNewBarName As String
        Dim bSign As Boolean

        asTemps = Split(sVars, "|")
        asTemps = moUtils.MoveNBarFront(asTemps)
        asTemps = CParserUtils.MoveLongestFnFront(asTemps)
        CheckAllVars(asTemps, sLoopVar)
        For nVars = 0 To asTemps.Length - 2
            ' Operands holding an operator char from manOpts are split and rebuilt by
            ' ProcessArgumnets. Plain operands are classified directly, and a trailing space keeps
            ' the replacement separate from the next token.
            If asTemps(nVars).IndexOfAny(manOpts) <> -1 Then
                asTempVars = ParseOperands(asTemps(nVars), sLeftOprand, False, sLoopVar)
                sNewBarName = ProcessArgumnets(asTempVars, sLeftOprand, False, sLoopVar, Nothing, asTemps(nVars), sVarInit, bSign)
                sLine = CParserUtils.ReplaceStringWith(sLine, asTemps(nVars), sNewBarName & " ")
            Else
                sTempVName = Me.ClassifyVariables(asTemps(nVars), sLoopVar, Nothing, False, Nothing, False, True, sVarInit, bSign)
                ' In a structured loop whose loop condition is compared, any init code from
                ' classification marks the repeat condition as needed.
                If moUtils.NeedToCompareLoopCondition AndAlso mbstructLoop AndAlso sVarInit IsNot Nothing AndAlso sVarInit.Length > 0 Then mbRepeatCondition = True
                sLine = CParserUtils.ReplaceStringWith(sLine, asTemps(nVars), sTempVName & " ")
            End If
        Next nVars
        ' The last operand is handled apart so that one starting with "_NABoolVar" can be left as
        ' it is.
        sRight = asTemps(asTemps.Length - 1)
        ' Then for the very last variable 
        If sRight.Trim.StartsWith("_NABoolVar") Then
            'Don't process if to handle constants
        ElseIf sRight.IndexOfAny(manOpts) <> -1 Then
            asTempVars = ParseOperands(sRight, sLeftOprand, False, sLoopVar)
            sNewBarName = ProcessArgumnets(asTempVars, sLeftOprand, False, sLoopVar, Nothing, sRight, sVarInit, bSign)
            sLine = CParserUtils.ReplaceStringWith(sLine, sRight, sNewBarName & " ")
        Else
            sTempVName = Me.ClassifyVariables(sRight, sLoopVar, Nothing, False, Nothing, False, True, sVarInit, bSign)
            If moUtils.NeedToCompareLoopCondition AndAlso mbstructLoop AndAlso sVarInit IsNot Nothing AndAlso sVarInit.Length > 0 Then mbRepeatCondition = True
            sLine = CParserUtils.ReplaceStringWith(sLine, sRight, sTempVName & " ")
        End If
        Return sLine
    End Function
    ''' <summary>
    ''' Tests the character before the "=" at nPos, skipping one space. It finds "&lt;=" or "&gt;="
    ''' when bRela is set, and "+=", "-=", "*=" or "/=" otherwise. For "a += 1" with nPos 3,
    ''' Chars(2) is "+" and the result is True. A preceding ":" sets bInvalid.
    ''' </summary>
    Private Function IsCombinedOptWithEqual(ByVal sFile As String, ByVal nPos As Integer, ByVal bRela As Boolean, ByRef bInvalid As Boolean) As Boolean
        Dim sArrOpts As String
        Dim sChar As Char
        sArrOpts = "|+|-|*|/|"
        bInvalid = False
        ' nPos must be at least 1, or 2 when the preceding character is a space, or Chars throws.
        sChar = sFile.Chars(nPos - 1)
        If sChar = " " Then
            sChar = sFile.Chars(nPos - 2)
        End If
        If bRela Then
            If InStr("|<|>|", "|" + sChar + "|", CompareMethod.Text) > 0 Then
                Return True
            End If
        Else
            If InStr(sArrOpts, "|" + sChar + "|", CompareMethod.Text) > 0 Then
                Return True
            End If
        End If
        ' ":=" is reported through bInvalid and not as a combined operator.
        If sChar = ":" Then
            bInvalid = True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Any double quote in the text makes the result True.
    ''' </summary>
    Private Function isStringLiteral(ByVal sExp As String) As Boolean
        Dim nStart, nEnd As Integer
        Dim sLiteral As String
        nStart = sExp.IndexOf(""""c)
        If nStart <> -1 Then
            nEnd = sExp.IndexOf(""""c, nStart)
            sLiteral = sExp.Substring(nStart, nEnd - nStart + 1)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Rebuilds an expression from classified operands asVars, joined by the "|"-separated
    ''' operators in sOPts, or by " &amp; " when sOPts is "&amp;". With asVars {"a","b","c"} and
    ''' sOPts "+|*", the result is a+ b* c, using the classified forms. A left expression adds a
    ''' "left = " assignment prefix.
    ''' </summary>
    Private Function ProcessArgumnets(ByVal asVars() As String, ByVal sOPts As String, ByRef bSelf As Boolean, ByVal sVarname As String, ByVal sLeftExp As String, ByVal sRightExp As String, ByRef sVarinit As String, ByRef bNeedEndIf As Boolean) As String
        'This method is used to handle the parts after the operation. 
        Dim asArrOpera() As String, bNumber As Boolean, bConcat As Boolean, newbarName As String
        Dim nOpers, nArrOpers As Integer
        Dim sLeftAssign As String
        newbarName = Nothing
        asArrOpera = Nothing
        sLeftAssign = Nothing
        ' With a left side, bNumber is False, so an empty classification counts as failure and the
        ' method returns Nothing.
        If sLeftExp IsNot Nothing AndAlso sLeftExp.Length > 0 Then
            bNumber = False
            sLeftExp = sLeftExp.Trim
            sLeftAssign = FormatVariable(sLeftExp, sVarname, sLeftExp, bSelf, True, bNumber)
            sLeftAssign = vbTab + sLeftAssign + " = "
        Else
            bNumber = True
        End If
        If Not asVars Is Nothing Then
            ' Concatenation joins every operand with " & ". Otherwise the operators are used in
            ' order, one after each non-empty operand except the last, and empty operands take no
            ' operator.
            If sOPts = "&" Then
                bConcat = True
            Else
                asArrOpera = Split(sOPts, "|")
            End If
            nArrOpers = 0
            For nOpers = 0 To asVars.Length - 2
                If asVars(nOpers).Length > 0 Then
                    newbarName = newbarName & ClassifyVariables(asVars(nOpers), sVarname, sLeftExp, bSelf, Nothing,
                                                                False, bNumber, sVarinit, bNeedEndIf)
                    If Not bNumber AndAlso newbarName.Length = 0 Then
                        Return Nothing
                    End If
                    If bConcat Then
                        newbarName += " & "
                    ElseIf (asArrOpera.Length > nArrOpers) Then
                        newbarName = newbarName + asArrOpera(nArrOpers) + " "
                        nArrOpers += 1
                    End If
                End If
            Next
            Dim sTempVar As String
            sTempVar = asVars(asVars.Length - 1)
            If sTempVar.Length > 0 Then
                newbarName = newbarName & ClassifyVariables(sTempVar, sVarname, sLeftExp, bSelf, Nothing,
                                                            False, bNumber, sVarinit, bNeedEndIf)
                If Not bNumber Then
                    If newbarName Is Nothing OrElse newbarName.Length = 0 Then
                        Return Nothing
                    End If
                End If
                newbarName = sLeftAssign + newbarName


            Else
                newbarName = sLeftAssign + newbarName
            End If
        Else
            ' With no operand list, the whole right expression is classified at once. The sixth
            ' argument tells ClassifyVariables whether an assignment target exists.
            If sLeftExp Is Nothing Then
                newbarName = ClassifyVariables(sRightExp, sVarname, sLeftExp, bSelf, sLeftAssign, False, bNumber,
                                                sVarinit, bNeedEndIf)
            Else
                newbarName = ClassifyVariables(sRightExp, sVarname, sLeftExp, bSelf, sLeftAssign, True, bNumber, sVarinit, bNeedEndIf)
            End If
            If Not bNumber Then
                If newbarName Is Nothing OrElse newbarName.Length = 0 Then
                    Return Nothing
                End If
            End If
        End If
        Return newbarName
    End Function


#End Region
End Class
