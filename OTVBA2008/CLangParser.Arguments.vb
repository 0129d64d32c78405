' Collects facts about a script's text: which price fields (close, high, low, open, volume) it
' uses, every assignment grouped by target variable, and the conditions found in If, While, Until
' and return lines. It also scans Dim declarations and walks the arguments of indicator and IIF
' calls, emitting temporary Single() array declarations for calls. State is shared through class
' fields: msGlobalParameters is a pipe-terminated list of field names, moExpList and moOriExpList
' hold assignments per variable, msRelaExp holds conditions, and msHeadcode, msCode,
' msGlobalFnCalls, moTempCode and moFnArgs hold generated code. FindAllExpressions rebuilds
' moExpList, which CreateBarArrVarList then reads. Option Compare Text makes string "=" and InStr
' without a compare method ignore case here.
Option Compare Text

Imports System.Text.RegularExpressions
Imports AlbeTix

Partial Class CLangParser

    ''' <summary>
    ''' Appends at most one field name per call, because the checks are an ElseIf chain in the order
    ''' C, H, V, O, L. An expression that matches both C and H records only msClose. Unlike
    ''' ReplaceLettersWithFunctions, it appends without checking whether the name is already in the
    ''' list.
    ''' </summary>
    Private Sub CheckDatakeywords(ByVal sExpression As String)
        If CheckDataKeyword(sExpression, "C", msClose) Then
            msGlobalParameters = msGlobalParameters & msClose & "|"
        ElseIf CheckDataKeyword(sExpression, "H", msHigh) Then
            msGlobalParameters = msGlobalParameters & msHigh & "|"
        ElseIf CheckDataKeyword(sExpression, "V", msVol) Then
            msGlobalParameters = msGlobalParameters & msVol & "|"
        ElseIf CheckDataKeyword(sExpression, "O", msOpen) Then
            msGlobalParameters = msGlobalParameters & msOpen & "|"
        ElseIf CheckDataKeyword(sExpression, "L", msLow) Then
            msGlobalParameters = msGlobalParameters & msLow & "|"
        End If
    End Sub

    ''' <summary>
    ''' True when either the one-letter form or the full field name occurs anywhere in sExp as a
    ''' substring, ignoring case; no word boundary is checked.
    ''' </summary>
    Private Function CheckDataKeyword(ByVal sExp As String, ByVal sStr1 As String, ByVal sStr2 As String) As Boolean
        If InStr(sExp, sStr1, CompareMethod.Text) > 0 OrElse InStr(sExp, sStr2, CompareMethod.Text) > 0 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Rewrites a one-letter field reference such as H into its full field name and registers that
    ''' name in msGlobalParameters. With bReplaceOnly, it only substitutes into a copy and returns
    ''' it. Otherwise it rewrites in place and then passes the result through
    ''' RemoveSpaceForNonStrings. nInput must be uppercase: the Select Case matches only uppercase
    ''' letters, and any other letter leaves each token unchanged.
    ''' </summary>
    Private Function ReplaceLettersWithFunctions(ByVal nInput As Char, ByVal sNew As String, ByVal sExpression As String, ByVal bReplaceOnly As Boolean) As String
        Dim bIsReplaced As Boolean = False
        ' Builds a character class with both cases, so "H"c gives "[Hh]".
        Dim sField As String = "[" & CStr(nInput) & CStr(Char.ToLower(nInput)) & "]"
        Dim sToken As String
        Dim sMatch As String
        ' The letter must have a character that is not a quote, letter, digit or underscore on
        ' each side, so identifiers like "High" or "H1" and quoted text do not match. The
        ' neighbours are part of the match: in "(H+1)" the token is "(H+".
        Dim sPattern As String = "[^""a-zA-Z0-9_]" & sField & "[^""a-zA-Z0-9_]"
        Dim re As New Regex(sPattern)
        Dim mat As Match
        sExpression = CParserUtils.ReformatString(sExpression)
        ' Regex.Match keeps the string it was given. Reassigning sExpression in the loop below
        ' does not change the text being scanned, so every match comes from the reformatted input.
        Dim sNewExp As String = sExpression
        mat = re.Match(sExpression)
        While mat.Success
            sToken = mat.Value
            sMatch = sToken
            Select Case nInput
                Case "C"c
                    ' Uppercasing the token is harmless because its neighbours are never ASCII
                    ' letters. Replace then swaps only the letter, so "(h+" becomes "(" &
                    ' msClose... for C, or the matching field name.
                    sMatch = sMatch.ToUpper.Replace(CStr(nInput), msClose)
                    ' Registers the field only when its name is not already in the list
                    ' (case-insensitive substring test), so repeated references add it once.
                    If InStr(msGlobalParameters, msClose, CompareMethod.Text) = 0 Then
                        msGlobalParameters = msGlobalParameters & msClose & "|"
                    End If
                Case "H"c
                    sMatch = sMatch.ToUpper.Replace(CStr(nInput), msHigh)
                    If InStr(msGlobalParameters, msHigh, CompareMethod.Text) = 0 Then
                        msGlobalParameters = msGlobalParameters & msHigh & "|"
                    End If
                Case "L"c
                    sMatch = sMatch.ToUpper.Replace(CStr(nInput), msLow)
                    If InStr(msGlobalParameters, msLow, CompareMethod.Text) = 0 Then
                        msGlobalParameters = msGlobalParameters & msLow & "|"
                    End If
                Case "O"c
                    sMatch = sMatch.ToUpper.Replace(CStr(nInput), msOpen)
                    If InStr(msGlobalParameters, msOpen, CompareMethod.Text) = 0 Then
                        msGlobalParameters = msGlobalParameters & msOpen & "|"
                    End If
                Case "V"c
                    sMatch = sMatch.ToUpper.Replace(CStr(nInput), msVol)
                    If InStr(msGlobalParameters, msVol, CompareMethod.Text) = 0 Then
                        msGlobalParameters = msGlobalParameters & msVol & "|"
                    End If
            End Select
            ' String.Replace changes every occurrence of the token, so a later identical match
            ' finds nothing left to replace.
            If bReplaceOnly = True Then
                sNewExp = sNewExp.Replace(sToken, sMatch)
            Else
                sExpression = sExpression.Replace(sToken, sMatch)
            End If
            mat = mat.NextMatch()
        End While
        If bReplaceOnly Then
            sExpression = sNewExp
        Else
            sExpression = CParserUtils.RemoveSpaceForNonStrings(sExpression, mnOriLineNum)
        End If
        Return sExpression
    End Function

    ''' <summary>
    ''' Two passes over moExpList. A variable not yet in moBarArrVarList is added, with its entry
    ''' from moVarList, when its single expression, or any of its pipe-separated expressions, passes
    ''' isExpression(..., True). The name has spaces stripped before it is used as the key and for
    ''' the lookup.
    ''' </summary>
    Private Sub CreateBarArrVarList(ByVal sInputFile As String)
        Dim i As Integer
        Dim enu As IEnumerator
        Dim nIndex As Integer
        Dim sVarName As String
        Dim sExp As String
        Dim sorExp() As String
        Dim sTemp As String
        For i = 0 To 1
            enu = moExpList.Keys.GetEnumerator
            While enu.MoveNext
                sVarName = CStr(enu.Current)
                sExp = CStr(moExpList.Item(sVarName))
                If Not moBarArrVarList.ContainsKey(sVarName) Then
                    If sExp.IndexOf("|"c) <> -1 Then
                        sorExp = Split(sExp, "|")
                        For nIndex = 0 To sorExp.Length - 1
                            sTemp = sorExp(nIndex)
                            If isExpression(sTemp, True) Then
                                ' Rechecked inside the loop so a variable with several qualifying
                                ' expressions is added only once.
                                If Not moBarArrVarList.ContainsKey(sVarName) Then
                                    sVarName = sVarName.ToString.Replace(" ", "")
                                    moBarArrVarList.Add(sVarName, moVarList.Item(sVarName))
                                End If
                            End If
                        Next
                    Else
                        sTemp = sExp
                        If isExpression(sTemp, True) Then
                            sVarName = sVarName.ToString.Replace(" ", "")
                            moBarArrVarList.Add(sVarName, moVarList.Item(sVarName))
                        Else
                            If i > 0 Then
                                moExpList.Remove(sVarName)
                                i -= 1
                                Exit While
                            End If
                        End If
                    End If
                End If
            End While
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds moExpList from scratch (case-insensitive keys) by scanning every line key of
    ''' moOriFile. It skips blank, comment, Dim, Case, IIF, Select, comparison, break, debugmsg and
    ''' return lines, and lines with a valid compound operator. Each remaining line is rewritten
    ''' into one or more "name = expression" statements, which are recorded. It returns False after
    ''' logging an error for an invalid compound operator, an assignment to a parameter, or an
    ''' assignment to an indicator function.
    ''' </summary>
    Private Function FindAllExpressions(ByVal sTempInput As String, ByVal sLoopvar As String) As Boolean
        Dim sFirst As String
        Dim nIndex As Integer
        Dim nLineNum As Integer
        Dim nContCharNum As Integer
        Dim bErr As Boolean
        Dim enu As IEnumerator
        Dim sLine As String

        moExpList = New SortedList(New Collections.CaseInsensitiveComparer)
        ' Shortcut: if the whole input contains no "=", there is nothing to collect and the empty
        ' list is returned as success.
        nIndex = sTempInput.IndexOf("="c, nIndex)
        If nIndex = -1 Then
            Return True
        End If
        enu = moOriFile.Keys.GetEnumerator
        While enu.MoveNext
            Dim sVarName As String
            Dim sExp As String
            Dim sorExp() As String
            Dim nArrayIndex As Integer
            Dim olist As ArrayList

            sLine = CStr(enu.Current)
            sLine = sLine.Trim
            If (sLine Is Nothing) OrElse sLine.Length <= 0 OrElse sLine.Chars(0) = "'"c OrElse moUtils.IsBeginKeyword(sLine, "Dim", mnOriLineNum) OrElse moUtils.IsBeginKeyword(sLine, "Case", mnOriLineNum) OrElse moUtils.IsBeginKeyword(sLine, "IIF", mnOriLineNum) OrElse moUtils.IsBeginKeyword(sLine, "Select", mnOriLineNum) Then
                Continue While
            End If
            nLineNum += 1
            If moUtils.IsEquationInComparison(sLine) Then
                Continue While
            End If

            nIndex = sLine.IndexOf("=")
            If nIndex = -1 OrElse moUtils.IsBeginKeyword(sLine, "break", mnOriLineNum) _
                 OrElse moUtils.IsBeginKeyword(sLine, "debugmsg", mnOriLineNum) _
                 OrElse sLine.ToLower().StartsWith("return ") _
                 OrElse IsCombinedOptWithEqual(sLine, nIndex, True, bErr) Then
                Continue While
            End If
            ' bErr is only reached when IsCombinedOptWithEqual returned False, so a flagged
            ' operator such as ":=" ends the whole scan.
            If bErr Then
                moUtils.AddToErrors(sLine, " Invalid compound operators (like :=)", mnOriLineNum)
                Return False
            End If

            ' The line goes through ReplaceBar, then ReplaceCombinedOpts, then ReverseBack. The
            ' result is split on vbCrLf below and each piece is treated as its own assignment.
            sLine = moUtils.ReplaceBar(sLine, sLoopvar)
            sLine = ReplaceCombinedOpts(sLine, True)
            sLine = moUtils.ReverseBack(sLine)

            Dim sorLine() As String = Split(sLine, vbCrLf)
            Dim nLine As Integer = 0
            While (nLine < sorLine.Length)
                sLine = sorLine(nLine).Trim
                nLine += 1
                nIndex = sLine.IndexOf("=")
                If nIndex <> -1 Then
                    ' The target is the text before the first "=", trimmed. For example, "Avg =
                    ' (H+L)/2" gives sVarName "Avg" and sExp "(H+L)/2".
                    sVarName = sLine.Substring(0, nIndex).Trim
                    If IsParameter(sVarName) Then
                        moUtils.AddToErrors(sLine, "Can't assign  value to parameters", mnLineCounter)
                        Return False
                    End If
                    If moUtils.IsItNirvanaIndiFn(sVarName) Then
                        moUtils.AddToErrors(sLine, "Left variable can't be an indicator function", mnLineCounter)
                        Return False
                    End If

                    sExp = sLine.Substring(nIndex + 1)
                    sExp = sExp.Trim
                    ' Later assignments are appended with "|" unless the stored value is exactly
                    ' the variable's own name (ignoring case). For example, "x = 1" then "x = x+1"
                    ' stores "1|x+1".
                    If (moExpList.ContainsKey(sVarName)) Then
                        If StrComp(CStr(moExpList.Item(sVarName)), sVarName, CompareMethod.Text) <> 0 Then
                            moExpList.Item(sVarName) = CStr(moExpList.Item(sVarName)) & "|" & sExp
                        End If
                    Else
                        moExpList.Add(sVarName, sExp)
                    End If
                    ' moOriExpList keeps each distinct rewritten line per variable.
                    ' ArrayList.Contains uses String.Equals, so this duplicate test is
                    ' case-sensitive, unlike the key lookup.
                    If moOriExpList.ContainsKey(sVarName) Then
                        olist = DirectCast(moOriExpList.Item(sVarName), ArrayList)
                        If Not olist.Contains(sLine) Then
                            olist.Add(sLine)
                            moOriExpList.Item(sVarName) = olist
                        End If
                    Else
                        olist = New ArrayList
                        olist.Add(sLine)
                        moOriExpList.Add(sVarName, olist)
                    End If
                End If
            End While
        End While
        Return True
    End Function

    ''' <summary>
    ''' Clears msRelaExp, then collects conditions from If…Then, While and Until lines, and return
    ''' values for indicator scripts or when mbBoolFn is set. It stops with False at the first
    ''' failing search.
    ''' </summary>
    Private Function FindAllRelationalExp(ByVal sFile As String) As Boolean
        msRelaExp = ""
        If SearchRelaExp("If", "Then", sFile) = False Then
            Return False
        End If
        If SearchRelaExp("While", sFile) = False Then
            Return False
        End If
        If SearchRelaExp("Until", sFile) = False Then
            Return False
        End If
        If mnScriptType = enumVBAScriptType.eIndicator OrElse mbBoolFn Then '/special treatment the indicator name
            If SearchRelaExp("return", sFile) = False Then
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Overload for keywords that have no closing word; it passes vbCrLf as the second keyword.
    ''' </summary>
    Private Function SearchRelaExp(ByVal sExp As String, ByVal sFile As String) As Boolean
        Return SearchRelaExp(sExp, vbCrLf, sFile)
    End Function

    ''' <summary>
    ''' Reads the file line by line with moUtils.ReadLine and adds each condition text to msRelaExp,
    ''' pipe-terminated and without duplicates. For "Return", only the first return line is taken,
    ''' and the method ends there. It returns False after logging an error when "Then" is not
    ''' preceded by whitespace.
    ''' </summary>
    Private Function SearchRelaExp(ByVal sExp As String, ByVal sExp2 As String, ByVal sInputFile As String) As Boolean
        Dim nIndex1 As Integer
        Dim nLineNum As Integer
        Dim sLineTok As String = Nothing
        Dim nThen As Integer
        Dim nCom As Integer
        Dim sElseIf As String = Nothing
        Dim sELSE As String = Nothing

        sExp = sExp.Trim
        sExp2 = sExp2.Trim
        ' Alternate openers that also carry a condition: "ElseIf" and "Else If" for If, and "do
        ' <kw>" and "loop <kw>" for While and Until. For "Return" both stay Nothing.
        If StrComp(sExp.Trim, "if", CompareMethod.Text) = 0 Then
            sElseIf = "ElseIf"
            sELSE = "Else If"
        End If
        If (StrComp(sExp.Trim, "while", CompareMethod.Text) = 0) OrElse (StrComp(sExp.Trim, "Until", CompareMethod.Text) = 0) Then
            sElseIf = "do " & sExp
            sELSE = "loop " & sExp
        End If
        Dim sLine As String = moUtils.ReadLine(sInputFile, nLineNum)
        While Not sLine Is Nothing
            sLine = sLine.Trim
            If sLine.Length <= 0 Then
                nLineNum += 1
                sLine = moUtils.ReadLine(sInputFile, nLineNum)
                Continue While '//ignore this line
            ElseIf sLine.StartsWith("'") Then
                sLine = moUtils.ReadLine(sInputFile, nLineNum)
                Continue While
            End If
            ' The text after "return" is reformatted and added once. Prefixing msRelaExp with "|"
            ' makes every entry pipe-delimited on both sides: with msRelaExp "a>b|", a search for
            ' "|a>b|" in "|a>b|" finds it, so nothing is added.
            If StrComp(sExp, "Return", CompareMethod.Text) = 0 AndAlso moUtils.IsBeginKeyword(sLine, "Return", mnOriLineNum) Then
                sLine = sLine.Trim
                Dim sPart As String = Right(sLine, sLine.Length - "return".Length)
                sPart = CParserUtils.ReformatString(sPart).Trim
                If ("|" & msRelaExp).IndexOf("|" & sPart & "|") = -1 Then
                    msRelaExp = msRelaExp & sPart & "|"
                End If
                Return True
            ElseIf (sLine.ToUpper.StartsWith(sExp.ToUpper) OrElse moUtils.IsBeginKeyword(sLine, sElseIf, mnOriLineNum) OrElse moUtils.IsBeginKeyword(sLine, sELSE, mnOriLineNum)) Then
                Dim sCurExp As String
                ' Finds which opener matched so that exactly its length is cut off the front.
                ' "ElseIf x Then" does not start with "If", so sCurExp becomes "ElseIf".
                If Not sLine.ToUpper.StartsWith(sExp.ToUpper) Then
                    If sLine.ToUpper.StartsWith(sElseIf.ToUpper) Then
                        sCurExp = sElseIf
                    Else
                        sCurExp = sELSE
                    End If
                Else
                    sCurExp = sExp
                End If
                ' nCom is the start of a trailing comment. nThen converts InStr's 1-based,
                ' case-insensitive position of "then" to 0-based. For "If a > b Then", InStr gives
                ' 10 and nThen is 9, so Substring(2, 7) gives " a > b ", which ends in a space and
                ' passes the check below.
                nCom = sLine.IndexOf("'")
                nThen = InStr(1, sLine, "then", CompareMethod.Text) - 1
                If nCom <> -1 Then
                    If nThen = -1 Then
                        ' With a comment and no Then, the condition runs from after the keyword to
                        ' one character before the apostrophe.
                        sLine = sLine.Substring(sCurExp.Length, nCom - sCurExp.Length - 1)
                    Else
                        sLine = sLine.Substring(sCurExp.Length, nThen - sCurExp.Length)
                        If Not Char.IsWhiteSpace(sLine.Chars(sLine.Length - 1)) Then
                            moUtils.AddToErrors(sLine, "need space before ""THEN""", mnOriLineNum)
                            Return False
                        End If
                    End If
                Else
                    If nThen = -1 Then
                        ' With no comment and no Then, everything after the keyword is the
                        ' condition.
                        sLine = Right(sLine, sLine.Length - sCurExp.Length).Trim
                    Else
                        sLine = sLine.Substring(sCurExp.Length, nThen - sCurExp.Length)
                        If Not Char.IsWhiteSpace(sLine.Chars(sLine.Length - 1)) Then
                            moUtils.AddToErrors(sLine, "need space before ""THEN""", mnOriLineNum)
                            Return False
                        End If
                    End If
                End If
                sLine = CParserUtils.ReformatString(sLine).Trim
                If ("|" & msRelaExp).IndexOf("|" & sLine & "|") = -1 Then
                    msRelaExp = msRelaExp & sLine & "|"
                End If
            End If
            sLine = moUtils.ReadLine(sInputFile, nLineNum)
        End While
        Return True
    End Function

    ''' <summary>
    ''' Declares a new temporary Single() array named from mnVarNum. The declaration goes into
    ''' msHeadcode, and the assignment "name = sFuncName" is built. A call whose arguments are not
    ''' all constants has its assignment held in moTempCode, keyed by the new name, with its
    ''' non-constant arguments recorded in moFnArgs. A constant call has its assignment appended
    ''' directly to msGlobalFnCalls. It returns the temporary name so the caller can substitute it
    ''' for the call.
    ''' </summary>
    Private Function DeclareVariables(ByVal sExp As String, ByVal sFuncName As String, ByVal bHasArg As Boolean, ByVal atArgs() As ArgumentsSet, ByVal sLoopVar As String) As String
        Dim sNewVarDec, sNewVar As String

        sNewVar = CParserUtils.TempArrayVarName(mnVarNum, False).Trim
        sNewVarDec = vbTab & "Dim " & sNewVar & " As Single()" & vbCrLf
        msHeadcode &= sNewVarDec
        ' Counts the declaration line just added to msHeadcode.
        mnNewLineNumbCounter += 1
        sNewVarDec = vbTab & sNewVar & " = " & sFuncName & vbCrLf

        '/if this is a constant function call should be earlier that other functions use it as their parameter
        '/is this function have constants as parameter?
        If bHasArg AndAlso Not IsAllConstants(sNewVarDec, atArgs) Then
            moTempCode.Add(sNewVar, sNewVarDec.Trim)
            moVarFunc.Add(sNewVar)
            Dim args As String = CollectAllNonConstArgs(atArgs)
            If Not moFnArgs.ContainsKey(sNewVar) AndAlso args IsNot Nothing Then
                moFnArgs.Add(sNewVar, args)
            End If
            CheckAndAddInternalFixedVars(atArgs, sLoopVar)
        Else
            msGlobalFnCalls = msGlobalFnCalls & sNewVarDec
            UpdateMainTableFromIndFnInTableAlready(sFuncName, 0)
            moConstVars.Add(sNewVar)
        End If
        Return sNewVar
    End Function

    ''' <summary>
    ''' For each argument that is itself a held temporary (present in both moTempCode and moFnArgs),
    ''' its recorded argument list is split on "|". If CheckAllVars accepts that list for the loop
    ''' variable, the held assignment is appended to msCode. The list is pipe-terminated, so "a|b|"
    ''' splits into "a", "b" and a final empty string.
    ''' </summary>
    Private Sub CheckAndAddInternalFixedVars(ByVal atArgs() As ArgumentsSet, ByVal sLoopVar As String)
        Dim nIndex As Integer
        Dim sorArg() As String
        For nIndex = 0 To atArgs.Length - 1
            If moTempCode.ContainsKey(atArgs(nIndex).sArgumentName.Trim) AndAlso moFnArgs.ContainsKey(atArgs(nIndex).sArgumentName.Trim) Then
                sorArg = CStr(moFnArgs.Item(atArgs(nIndex).sArgumentName.Trim)).Split("|"c)
                If CheckAllVars(sorArg, sLoopVar) Then
                    msCode &= vbTab & CStr(moTempCode.Item(atArgs(nIndex).sArgumentName)).Trim & vbCrLf
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the non-constant argument names, each followed by "|". It returns Nothing when every
    ''' argument is constant or there are none, which DeclareVariables uses to skip moFnArgs.
    ''' </summary>
    Private Function CollectAllNonConstArgs(ByVal atArgs() As ArgumentsSet) As String
        Dim nIndex As Integer
        Dim sArg As String
        Dim sAllArgs As String = Nothing
        For nIndex = 0 To atArgs.Length - 1
            sArg = atArgs(nIndex).sArgumentName
            If Not IsConstVar(sArg) Then
                sAllArgs &= sArg & "|"
            End If
        Next
        Return sAllArgs
    End Function

    ''' <summary>
    ''' Takes the text between the first "(" and the first ")" and splits it on commas. If any piece
    ''' is numeric, it sets bNum and returns only the empty dimension slots; for example,
    ''' "arr(10,5)" gives "(,)". Otherwise the input is returned unchanged. bNum is only ever set
    ''' True, never reset. The string must contain "(" before ")".
    ''' </summary>
    Private Function HasSize(ByVal sArr As String, ByRef bNum As Boolean) As String
        Dim nIndex, nIndex1 As Integer
        Dim sorvars As String()

        nIndex1 = sArr.IndexOf("("c)
        nIndex = sArr.IndexOf(")"c)
        Dim sIndex As String = sArr.Substring(nIndex1 + 1, nIndex - nIndex1 - 1)
        sorvars = Split(sIndex, ",")
        For nIndex1 = 0 To sorvars.Length - 1
            If IsNumeric(sorvars(nIndex1)) Then
                bNum = True
            End If
            sorvars(nIndex1) = ""
        Next
        If bNum Then
            sArr = "(" & String.Join(",", sorvars) & ")"
        End If
        Return sArr
    End Function

    ''' <summary>
    ''' Recursively walks the arguments of an indicator function or IIF call and records each
    ''' operand in atArgs through AddBarToArgument and AddVarToArgument. Parameters flagged "1" by
    ''' the function's prototype, and all IIF branches, are recorded with the bar flag True; the
    ''' rest use False. Any expression that ParseOperands rewrites is substituted into sExp, which
    ''' is returned through sNewExp. It returns False only when the prototype check or a
    ''' one-argument recursion fails. Expressions that are neither indicator functions nor IIF are
    ''' returned unchanged.
    ''' </summary>
    Private Function CheckFnArguments(ByVal sExp As String, ByVal sLoopVar As String, ByRef atArgs() As ArgumentsSet, ByRef sNewExp As String) As Boolean
        Dim soOperands() As String
        Dim sorargs As String() = Nothing
        Dim nIndex, nStart, nNum As Integer
        Dim bRes As Boolean
        Dim sArg As String
        Dim sFnName As String
        Dim nAllArgs As Integer
        Dim sOperator As Object

        sExp = CParserUtils.RemoveOuterParentheses(sExp, True)
        sFnName = moUtils.GetNameOnly(sExp)
        If IsValidIndiFuncName(sFnName, False) OrElse InStr(sFnName, "IIF", CompareMethod.Text) > 0 Then
            Dim sParas() As String
            sParas = moUtils.GetFunctionParameters(sExp, sFnName, False, mnOriLineNum)
            If sParas Is Nothing Then
                Return True
            End If
            ' A single parameter is first checked on its own. If it is itself an IIF, nothing more
            ' is done at this level.
            If sParas.Length = 1 Then
                bRes = CheckFnArguments(sParas(0), sLoopVar, atArgs, sNewExp)
                If bRes = False Then
                    Return False
                ElseIf sParas(0).Trim.ToLower.StartsWith("iif") Then
                    Return True
                End If
            End If
            If StrComp(sFnName, "IIF", CompareMethod.Text) <> 0 Then
                If IsValidIndiFuncName(sFnName, True) Then
                    ' The prototype text is split on "|" into one flag per parameter. Functions
                    ' without a prototype get default "0" flags from SetDefaultParams, and IIF
                    ' gets none.
                    Dim sPro As String = moUtils.ParseFunctionProtoType(sParas, sFnName, mnOriLineNum, bRes)
                    If bRes = False Then
                        Return False
                    ElseIf sPro Is Nothing Then
                        Return True
                    End If
                    sorargs = Split(sPro, "|")
                Else
                    moUtils.SetDefaultParams(sParas.Length, sorargs, "0")
                End If
            End If
            ' For IIF, processing starts at index 1, so the condition is not treated as an
            ' argument.
            nNum = CInt(IIf(StrComp(sFnName, "IIF", CompareMethod.Text) = 0, 1, 0))
            For nIndex = nNum To sParas.Length - 1 '//changed from 0 to 1 ignore the first parameter
                sArg = sParas(nIndex).Trim
                ' For IIF, nNum = 1 short-circuits the OrElse, so sorargs, which stays Nothing for
                ' IIF, is never indexed. Under Option Compare Text, the "1" test is a text
                ' comparison.
                If nNum = 1 OrElse
                           sorargs(nIndex) = "1" Then
                    If (Not CParserUtils.IsNumber(sArg)) AndAlso sArg.IndexOfAny(manOpts) <> -1 Then
                        sNewExp = Nothing
                        soOperands = ParseOperands(sArg, Nothing, True, sLoopVar, sNewExp)
                        ' When ParseOperands returns a rewritten form, every occurrence of the
                        ' original argument in sExp is replaced.
                        If (Not sNewExp Is Nothing) AndAlso StrComp(sArg, sNewExp, CompareMethod.Text) <> 0 Then
                            sExp = sExp.Replace(sArg, sNewExp)
                        End If
                    Else
                        ReDim soOperands(0)
                        soOperands(0) = sArg
                    End If
                    If soOperands IsNot Nothing AndAlso soOperands.Length > 0 Then
                        For nStart = 0 To soOperands.Length - 1
                            sArg = soOperands(nStart).Trim
                            If 0 < sArg.Length Then
                                CheckFnArguments(sArg, sLoopVar, atArgs, sNewExp)
                                AddBarToArgument(atArgs, sArg, sLoopVar, True)
                                AddVarToArgument(atArgs, sArg, True, sLoopVar)
                            End If
                        Next
                    End If
                    ' Skips the non-bar handling below, so each parameter is recorded with exactly
                    ' one bar setting.
                    Continue For
                End If
                ' Unlike the branch above, string literals are kept whole here instead of being
                ' split on operators.
                If (Not isStringLiteral(sArg)) AndAlso (Not CParserUtils.IsNumber(sArg)) AndAlso sArg.IndexOfAny(manOpts) <> -1 Then
                    sNewExp = Nothing
                    soOperands = ParseOperands(sArg, Nothing, False, sLoopVar, sNewExp)
                    If (Not sNewExp Is Nothing) AndAlso StrComp(sArg, sNewExp, CompareMethod.Text) <> 0 Then
                        sExp = sExp.Replace(sArg, sNewExp)
                    End If
                Else
                    ReDim soOperands(0)
                    soOperands(0) = sArg
                End If
                For nStart = 0 To soOperands.Length - 1
                    sArg = soOperands(nStart).Trim
                    If sArg.Length > 0 Then
                        CheckFnArguments(sArg, sLoopVar, atArgs, sNewExp)
                        AddBarToArgument(atArgs, sArg, sLoopVar, False)
                        AddVarToArgument(atArgs, sArg, False, sLoopVar)
                    End If
                Next
            Next
        End If
        ' Set last because the recursive calls above overwrite the ByRef sNewExp with their own
        ' inner expressions.
        sNewExp = sExp
        Return True
    End Function

    ''' <summary>
    ''' Splits a plain expression into operands. When there are none, the whole expression is one
    ''' operand. Outer parentheses are stripped from each operand, and numbers and literals are
    ''' skipped. The rest are recorded through AddArgs, except that any operand that is a boolean
    ''' expression logs an error and returns False.
    ''' </summary>
    Private Function CheckExpArguments(ByVal sExp As String, ByVal sLoopvar As String, ByRef atArgs() As ArgumentsSet) As Boolean
        Dim soOperands() As String
        Dim nIndex, nResult As Integer
        Dim sArgs As String = Nothing
        Dim nRest As String = Nothing

        '/By quoting=false, the indicatorname and arguments will be together by some operators
        '/when there's no space between them unless the quoting is false
        soOperands = ParseOperands(sExp, Nothing, False, sLoopvar)
        If soOperands Is Nothing Then
            ReDim soOperands(0)
            soOperands(0) = sExp
        End If
        For nIndex = 0 To soOperands.Length - 1
            soOperands(nIndex) = CParserUtils.RemoveOuterParentheses(soOperands(nIndex), True)
            If Not CParserUtils.IsNumericOrLiteral(soOperands(nIndex), False) Then
                'see if has boolean expression
                If CParserUtils.IsBoolExp(soOperands(nIndex)) Then
                    moUtils.AddToErrors(sExp, "Boolean expressions are not allowed here", mnLineCounter)
                    Return False
                End If
                AddArgs(sArgs, atArgs, soOperands(nIndex), sLoopvar)
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' For an array reference found by PickArrayVar, the stripped name is added with its type from
    ''' moArrVarNamesList only if that list knows the name. The method then returns, so arrays never
    ''' reach the bar and variable handlers. Other operands go to both handlers with the bar flag
    ''' True.
    ''' </summary>
    Private Sub AddArgs(ByRef sArgs As String, ByRef atArgs() As ArgumentsSet, ByVal sVar As String, ByVal sLoopVar As String)
        Dim bIsArray As Boolean
        Dim sArrName As String
        Dim sName As String

        '/Is this variable a MDA?
        sArrName = moUtils.PickArrayVar(sVar, False, mnOriLineNum)
        If Not sArrName Is Nothing Then
            bIsArray = True
            sName = moUtils.RemoveParentheses(sVar, False).Trim 'take away the brackets
        Else
            bIsArray = False
            sName = moUtils.GetNameOnly(sVar).Trim
        End If
        If bIsArray = True Then
            If moArrVarNamesList.ContainsKey(sName) Then
                moUtils.Add(atArgs, sName, CStr(moArrVarNamesList.Item(sName)), sVar, False, True)
            End If
            Return
        End If
        AddBarToArgument(atArgs, sVar, sLoopVar, True)
        AddVarToArgument(atArgs, sVar, True, sLoopVar)
    End Sub

    ''' <summary>
    ''' Removes spaces outside strings, then checks arguments as a plain expression (bInd False) or
    ''' as a function call (bInd True). bHasArg starts True, so in the second case the result is
    ''' just CheckFnArguments' result.
    ''' </summary>
    Private Function HasArgument(ByVal sExpression As String, ByRef atArgs() As ArgumentsSet, ByVal sLoopvar As String, ByVal bInd As Boolean, ByRef sNewExp As String) As Boolean
        Dim bHasArg As Boolean = True
        Dim bIsExp As Boolean

        sExpression = CParserUtils.RemoveSpaceForNonStrings(sExpression, mnOriLineNum)
        '/it's function call or expression contains fn?
        Dim sExp As String = sExpression '/if it's a function call case, it will not be not a fn call only because there's no beginning "("
        If Not bInd Then
            bHasArg = CheckExpArguments(sExp, sLoopvar, atArgs)
        ElseIf bHasArg AndAlso CheckFnArguments(sExpression, sLoopvar, atArgs, sNewExp) = False Then
            bHasArg = False
        End If
        If bHasArg = False Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Adds to atArgs the internal names that the expression uses. Each name from
    ''' moParaParser.Parameters() is added as Single. The loop variable is added as Integer. The
    ''' first "_NAVar" name found is added as Single and the first "_NAArrVar" name as Single(),
    ''' each with its numeric suffix.
    ''' </summary>
    Private Sub CheckInternalTypes(ByRef atArgs() As ArgumentsSet, ByVal sExpression As String, ByVal sLoopVar As String, ByVal bIsBar As Boolean, ByVal bArray As Boolean, ByVal sOriVar As String)
        Dim nP As Integer
        Dim mat As Match
        Dim re As Regex
        Dim bIsVar As Boolean
        Dim sExp As String
        For nP = 0 To moParaParser.Parameters().Length - 1
            bIsVar = False
            sExp = moParaParser.Parameters()(nP).Trim
            Dim sPattern As String = "[\W]" & sExp & "[\W]"
            re = New Regex(sPattern, RegexOptions.IgnoreCase)
            ' Padding with spaces lets a name at the very start or end of the expression still
            ' satisfy the \W on each side. With parameter "Len", " Len*2 " matches " Len*".
            mat = re.Match(" " & sExpression & " ")
            If mat.Success AndAlso InStr(sExpression, sExp, CompareMethod.Text) > 0 Then
                moUtils.Add(atArgs, sExp, "Single", sOriVar, bIsBar, bArray)
            End If
        Next
        ' A plain substring test, so the loop variable also counts when it appears inside a longer
        ' name.
        If InStr(sExpression, sLoopVar, CompareMethod.Text) > 0 Then
            moUtils.Add(atArgs, sLoopVar, "Integer", sOriVar, bIsBar, bArray)
        End If
        For nP = 0 To 1
            Dim sInternVar As String
            Select Case nP
                Case 0
                    sInternVar = "_NAVar"
                Case 1
                    sInternVar = "_NAArrVar"
                Case Else
                    Return
            End Select
            If InStr(sExpression, sInternVar, CompareMethod.Text) > 0 Then
                Dim sPattern As String = "[\W]" & sInternVar & "[\d]*"
                re = New Regex(sPattern, RegexOptions.IgnoreCase)
                ' Only the first match is used; in "_NAVar1+_NAVar2" only "_NAVar1" is added.
                ' StripOffChars removes the leading non-word character that the pattern captured.
                mat = re.Match(" " & sExpression)
                If mat.Success Then
                    Dim sWithNum As String = moUtils.StripOffChars(mat.Value, False).Trim()
                    moUtils.Add(atArgs, sWithNum, CStr(IIf(nP = 0, "Single", "Single()")), sOriVar, bIsBar, bArray)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads every Dim line among moOriFile's keys and records its variables through addVars and
    ''' RecordVars. A key whose stored value contains "|" is reported as a duplicate declaration,
    ''' and the method fails. Names are grouped until an item containing " as ". For "Dim a, b As
    ''' Single, c As Integer", the first group is {a, b As Single} with type Single and the second
    ''' is {c As Integer}. Items after the last " as " item are never recorded.
    ''' </summary>
    Private Function CreateVarArrayList() As Boolean
        Dim nIndex1, nIndex2 As Integer
        Dim sTemp As String
        Dim sorTemp() As String
        Dim sorvartemp() As String
        Dim enu As IEnumerator

        Dim oVarList As New ArrayList
        enu = moOriFile.Keys.GetEnumerator
        While enu.MoveNext
            Dim sType As String
            Dim sLine As String
            sLine = CStr(enu.Current)
            sLine = sLine.Trim
            If Not moUtils.IsBeginKeyword(sLine, "dim", mnOriLineNum) Then
                Continue While
            End If
            If CStr(moOriFile.Item(sLine)).IndexOf("|") <> -1 Then
                moUtils.AddToErrors(sLine, "Duplicated variables declared", mnOriLineNum)
                Return False
            End If
            sTemp = Right(sLine, sLine.Length - "dim".Length)
            sorTemp = moUtils.ParseExpWithSep(sTemp, ",", mnOriLineNum)
            nIndex1 = 0
            nIndex2 = 0
            While nIndex1 < sorTemp.Length
                ' Under Option Compare Text, this InStr ignores case and finds " as " as a
                ' separate word in the item.
                If InStr(sorTemp(nIndex1), " as ") > 0 Then
                    ' ReDim takes the upper bound, so nIndex1 - nIndex2 gives nIndex1 - nIndex2 +
                    ' 1 slots, which matches the copy count. For nIndex2 = 0 and nIndex1 = 1, that
                    ' is 2 slots.
                    ReDim sorvartemp(nIndex1 - nIndex2)
                    Array.Copy(sorTemp, nIndex2, sorvartemp, 0, nIndex1 + 1 - nIndex2)
                    moUtils.addVars(sorvartemp, oVarList)
                    sorvartemp = moUtils.ParseExpWithSep(CStr(sorTemp(nIndex1)), " as ", mnOriLineNum)
                    sType = sorvartemp(sorvartemp.Length - 1)
                    If Not RecordVars(oVarList, sType, sorvartemp, sTemp) Then
                        Return False
                    End If
                    oVarList.Clear()
                    nIndex2 = nIndex1 + 1
                End If
                nIndex1 += 1
            End While
        End While
        Return True
    End Function

    ''' <summary>
    ''' Splits one declaration item on commas and attaches array bounds that were split into the
    ''' next item. For {"a, b", "(3,4) As Single"}, it returns {"a", " b(3,4)"} and leaves the next
    ''' item as " As Single". If the next item's parentheses contain no comma, the whole next item
    ''' is appended and the item is cleared. The caller's array is changed in place, and index + 1
    ''' must be within its bounds.
    ''' </summary>
    Private Function ParseVarSeparatedByComma(ByVal asTemps() As String, ByVal index As Integer) As String()
        Dim nIndex1, nIndex2 As Integer
        Dim sTemp1 As String
        Dim sorVars As String() = Split(asTemps(index), ",")
        If asTemps(index + 1).IndexOf("(") = 0 Then
            If asTemps(index + 1).IndexOf(",") > 0 Then
                nIndex1 = asTemps(index + 1).IndexOf("(")
                nIndex2 = asTemps(index + 1).IndexOf(")")
                sTemp1 = asTemps(index + 1).Substring(nIndex1, nIndex2 - nIndex1 + 1)
                asTemps(index + 1) = asTemps(index + 1).Replace(sTemp1, "")
                sorVars(sorVars.Length - 1) &= sTemp1
            Else
                sorVars(sorVars.Length - 1) = sorVars(sorVars.Length - 1) & asTemps(index + 1)
                asTemps(index + 1) = ""
            End If
        End If
        Return sorVars
    End Function

End Class
