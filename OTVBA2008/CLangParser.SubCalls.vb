' Rewrites calls to script subroutines into generated VB code and decides which assignments must
' run inside a per-record loop. HandleSubs parses each call argument, hoists any setup lines in
' front of the call, and hands each argument to CheckSubArgument. CheckSubArgument and
' HandleArraySubArgument may declare temporary scalars or per-record arrays in msHeadcode, fill
' them through WrapEquation loops, and substitute the temporary for the argument text. shouldWrap,
' CheckAllVars and CheckAVar compare the current line with the last line that assigns each
' right-hand variable, which widens mnStartLine..mnEndLine and sets mbLoopFlag. Every line
' appended to msHeadcode bumps mnNewLineNumbCounter, so the two must stay in step.
Option Compare Text

#Region " Imports "

Imports System.Runtime.InteropServices
Imports AlbeTix.modOTError
Imports OTLanguage2008.clsUtilities
#End Region

Partial Friend Class CLangParser

#Region " Variables "

#End Region

#Region " Methods "

#Region " Handle Sub-main calls "

    ''' <summary>
    ''' Returns the call text with any hoisted initialisation lines placed in front of it. The
    ''' original text comes back unchanged when the arguments or prototype cannot be parsed. If an
    ''' exception passes FilterNativeException it is logged, and the function falls through to
    ''' return Nothing.
    ''' </summary>
    Private Function HandleSubs(ByVal sExp As String, ByVal sSubName As String, ByVal sLoopVar As String) As String
        Dim asExpressions() As String
        Dim asTemps() As String
        Dim asParams() As String
        Dim sParamList As String
        Dim sVarHead As String
        Dim sTempHead As String = Nothing
        Dim bWithZero As Boolean
        Dim bValidFunc As Boolean
        Dim nParams As Integer
        Dim sVar As String
        Dim sTemp As String
        Dim sVal As String
        Dim asTypes() As String
        Dim nCount As Integer
        Dim sVarInit As String = Nothing
        Dim bNeeded As Boolean = False
        Dim bNoLoop As Boolean = False
        Dim sBarVarInit As String = Nothing
        Dim sBarExp As String = Nothing
        Dim sStack As String = String.Empty

        Try

            ' The sub's own loop counter is the loop variable name plus "1". It is declared once:
            ' the text-compare InStr skips the Dim when that text already appears anywhere in the
            ' header.
            sVarHead = sLoopVar & "1"
            If InStr(msHeadcode, sVarHead, CompareMethod.Text) = 0 Then
                msHeadcode &= vbTab & "Dim " & sVarHead & " As Integer" & vbNewLine
                mnNewLineNumbCounter += 1
            End If

            ' Splits the call into its argument texts. Nothing means the call could not be split,
            ' so the line is left as written.
            asExpressions = moUtils.GetFunctionParameters(sExp, Nothing, True, mnOriLineNum)

            If asExpressions Is Nothing Then
                Return sExp
            End If
            ' Yields a "|"-separated flag per parameter, which later becomes asTypes. In
            ' CheckSubArgument, "0" selects scalar handling and "1" selects per-record (array)
            ' handling.
            sParamList = moUtils.ParseFunctionProtoType(asExpressions, sSubName, mnOriLineNum, bValidFunc)
            If bValidFunc = False Then
                Return sExp
            End If
            If sParamList Is Nothing Then
                Return sExp
            End If

            ' plot and setscales does not change the axes arrangements
            If sSubName.ToLower.StartsWith("plot") OrElse StrComp(sSubName.Trim, "setscales", CompareMethod.Text) = 0 Then
                ' Plot and setscales calls inside an active loop get every "1|" flag turned into
                ' "0|", for example "1|0|1|" becomes "0|0|0|". bNoLoop is then passed on as
                ' bAppendLoopVar, so arguments keep their loop-indexed form instead of being
                ' copied into new arrays.
                If mbLoopFlag = False AndAlso mbstructLoop = False AndAlso mbStopType = False Then
                    'do not loop for this part
                Else
                    sParamList = CParserUtils.ReplaceStringWith(sParamList, "1|", "0|").Trim()
                    bNoLoop = True
                End If
            End If

            asTypes = Split(sParamList, "|")
            ' asTypes and asParams are indexed by the same argument position as asExpressions, so
            ' both lists need at least as many entries as there are arguments.
            asParams = Split(moReadAssebmly.GetParamterAttributes(sSubName, asExpressions.Length), "|")

            For nParams = 0 To asExpressions.Length - 1
                sTemp = asExpressions(nParams).Trim()
                If sTemp.Length > 0 Then
                    ' An attribute flag of "1" keeps the argument text verbatim and records it in
                    ' moIgnoreList, so later passes leave it alone.
                    If asParams(nParams) = "1" Then
                        moIgnoreList.Add(sTemp)
                        sVal = sTemp
                    Else
                        ' The argument goes through restore, original-expression parsing, cleaning
                        ' and full parsing, in that order. Bar expressions ("[" present) are
                        ' turned into a condition beforehand, and CheckSubArgument may wrap the
                        ' array fill in that condition.
                        sVal = moUtils.ReverseBack(sTemp)
                        sVal = ParseOriExp(sVal, sLoopVar, sVarInit)
                        sVal = CleanExpression(sVal, True)

                        If sVal.IndexOf("[") <> -1 Then
                            sBarExp = HandleBarValues(sVal, sLoopVar)
                        Else
                            sBarExp = Nothing
                        End If

                        sVal = ParseExpression(sVal, sLoopVar, sVarInit, bNeeded).Trim

                        ' A multi-line parse result carries setup code. The last line is the
                        ' argument value and the earlier lines become sVarInit, so "t = a+b" +
                        ' newline + "t" gives sVal "t" and sVarInit "t = a+b".
                        If sVal.IndexOf(vbNewLine) <> -1 Then
                            asTemps = Split(sVal, vbNewLine)
                            sVal = asTemps(asTemps.Length - 1).Trim
                            asTemps(asTemps.Length - 1) = ""
                            sVarInit = Join(asTemps, vbNewLine).Trim
                        End If

                        ' Setup text is added to the prefix only once. sVarInit is cleared only
                        ' when it is added, so a duplicate stays set and is passed into the next
                        ' argument's ParseOriExp.
                        If sVarInit IsNot Nothing AndAlso
                           InStr(sTempHead, sVarInit, CompareMethod.Text) = 0 Then
                            sTempHead &= sVarInit & vbNewLine
                            sVarInit = Nothing
                        End If

                        ' The sub's counter (sVarHead) is passed as the loop variable and the
                        ' caller's loop variable as the original one. sBarVarInit comes back ByRef
                        ' holding any fill-loop code, which is queued in the prefix and then reset
                        ' for the next argument.
                        sExp = CheckSubArgument(sExp, sVal, asExpressions(nParams), asTypes(nParams), sVarHead, sLoopVar, bNoLoop, sBarVarInit, sBarExp)
                        If sBarVarInit IsNot Nothing Then
                            sTempHead &= vbTab & sBarVarInit & vbNewLine
                        End If
                        sBarVarInit = Nothing
                    End If
                End If

            Next nParams

            ' The trailing tab keeps the call indented after the prefixed setup lines.
            sExp = CStr(IIf(sTempHead Is Nothing, "", sTempHead & vbTab)) & sExp

            Return sExp

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try

    End Function

    ''' <summary>
    ''' Substitutes one processed argument into the call line and returns the new line. Any
    ''' declarations it needs go straight into msHeadcode, and array fill loops are returned either
    ''' in front of the line or through sCode.
    ''' </summary>
    Private Function CheckSubArgument(ByVal sOriLine As String, ByVal sExp As String,
                                      ByVal sOriArg As String, ByVal sParamType As String,
                                      ByVal sLoopVar As String, ByVal sOriLoopVar As String,
                                      ByVal bAppendLoopVar As Boolean, ByRef sCode As String,
                                      ByVal sBarCondition As String) As String
        Dim sVar As String
        Dim sLine As String
        Dim asTemp() As String

        ' Under Option Compare Text, InStr here ignores case. An argument whose text is no longer
        ' in the line has nothing to replace.
        If InStr(sOriLine, sOriArg.Trim, CompareMethod.Text) = 0 Then
            Return sOriLine
        End If
        ' An argument that parsed back to itself needs no rewrite unless its parameter is
        ' per-record ("1").
        If sExp = sOriArg.Trim AndAlso
            sParamType <> "1" Then
            Return sOriLine
        End If

        ' The argument text contains a character from manOpts, so it is a computed expression
        ' rather than a plain name.
        If sOriArg.IndexOfAny(manOpts) <> -1 Then
            If sExp.IndexOf("(_NALoopVar") = -1 Then 'not an array
                ' For a scalar parameter, the value is computed once into a new Single temp. The
                ' assignment line is returned in front of the call, and the temp replaces the
                ' argument.
                If sParamType = "0" Then
                    sVar = CParserUtils.TempVarName(mnVarNum, False, False)
                    msHeadcode &= vbTab & "Dim " & sVar & " As Single" & vbNewLine
                    mnNewLineNumbCounter += 1
                    sExp = sVar & " = " & sExp & vbNewLine
                Else
                    ' For a per-record parameter, a temp array of msNumRec elements is declared
                    ' and filled by a loop in msHeadcode. When bAppendLoopVar is set, the parsed
                    ' expression is used as the name instead.
                    If Not bAppendLoopVar Then
                        Dim sTempVar As String
                        sTempVar = CParserUtils.TempArrayVarName(mnVarNum, False)
                        msHeadcode &= vbTab & "Dim " & sTempVar & "(" & msNumRec & "-1) As Single" & vbNewLine
                        mnNewLineNumbCounter += 1
                        sLine = sTempVar & "(" & sOriLoopVar & ") = " & sExp
                        sLine = WrapEquation(sLine, sOriLoopVar, True, False, False)
                        msHeadcode &= vbTab & sLine
                        mnNewLineNumbCounter += moUtils.CountLines(sLine)
                        sOriLine = CParserUtils.ReplaceStringWith(sOriLine, sOriArg, sTempVar)
                        sVar = sTempVar
                    Else
                        sVar = sExp
                    End If
                    ' Clearing sExp means the concatenation at the end of this branch adds no
                    ' prefix.
                    sExp = Nothing
                End If
            Else
                ' When the expression is already indexed by the loop variable and loops are
                ' suppressed, the indexed expression replaces the argument as it is.
                If bAppendLoopVar Then
                    sOriLine = CParserUtils.ReplaceStringWith(sOriLine, sOriArg, sExp)
                    Return sOriLine
                End If
                sExp = HandleArraySubArgument(sExp, sLoopVar, sVar, False, sOriLoopVar, sCode, sBarCondition)
            End If

            ' Per-record parameters and "_NAVar" temps are passed by bare name. Any other result
            ' is indexed with the original loop variable, so "v" becomes "v(" + loop var + ")".
            If sParamType = "1" Then
                sOriLine = sExp & CParserUtils.ReplaceStringWith(sOriLine, sOriArg, sVar)
            ElseIf sVar.StartsWith("_NAVar") Then
                sOriLine = sExp & CParserUtils.ReplaceStringWith(sOriLine, sOriArg, sVar)
            Else
                sOriLine = sExp & CParserUtils.ReplaceStringWith(sOriLine, sOriArg, sVar & "(" & sOriLoopVar & ")")
            End If

        Else  'the string has no options

            ' For a scalar parameter, only the first occurrence is replaced (start 1, count 1,
            ' ignoring case). A "_NAVar" temp result leaves the line untouched.
            If sParamType = "0" Then
                If sExp.StartsWith("_NAVar") Then
                    'do nothing
                Else
                    sOriLine = Replace(sOriLine, sOriArg, sExp, 1, 1, CompareMethod.Text)
                End If

            ElseIf sExp.IndexOfAny(manOpts) = -1 AndAlso
                    sExp.IndexOf("[") = -1 Then

                ' This matches a parameter name that parsed to itself, or a number that starts
                ' with the argument text and is at most one character longer. For argument "5",
                ' both "5" and "50" pass (length 2-1=1), while "500" does not.
                If (sExp = sOriArg.Trim AndAlso IsParameter(sExp)) OrElse ((CParserUtils.IsNumber(sExp)) AndAlso sExp.StartsWith(sOriArg.Trim) AndAlso sExp.Trim.Length - sOriArg.Trim.Length <= 1) Then

                    'it's a number
                    If bAppendLoopVar = False Then
                        ' The constant is broadcast into a per-record temp array so the callee
                        ' receives one value per record. With bAppendLoopVar set, the line is left
                        ' unchanged.
                        Dim sTempVar As String
                        sTempVar = CParserUtils.TempArrayVarName(mnVarNum, False)
                        msHeadcode &= vbTab & "Dim " & sTempVar & "(" & msNumRec & "-1) As Single" & vbNewLine
                        mnNewLineNumbCounter += 1
                        sLine = sTempVar & "(" & sOriLoopVar & ") = " & sExp
                        sLine = WrapEquation(sLine, sOriLoopVar, True, False, False)
                        msHeadcode &= vbTab & sLine
                        mnNewLineNumbCounter += moUtils.CountLines(sLine)
                        sOriLine = CParserUtils.ReplaceStringWith(sOriLine, sOriArg, sTempVar)
                    Else
                        Return sOriLine
                    End If

                ElseIf InStr(sExp, "_NALoopVar", CompareMethod.Text) = 0 Then
                    ' A plain expression with no loop-variable reference is substituted directly
                    ' unless loops are suppressed.
                    If Not bAppendLoopVar Then
                        sOriLine = CParserUtils.ReplaceStringWith(sOriLine, sOriArg, sExp)
                    End If

                Else
                    ' The expression refers to the loop variable. Unless loops are suppressed it
                    ' is cut back to its bare name, and the result replaces the first occurrence.
                    If Not bAppendLoopVar Then
                        sExp = moUtils.GetNameOnly(sExp)
                    End If
                    sOriLine = Replace(sOriLine, sOriArg, sExp, 1, 1, CompareMethod.Text)
                End If

            Else
                ' Operators or bar brackets in the parsed value. Only results whose leading name
                ' is a valid variable are rewritten; any other result leaves the line unchanged.
                sVar = moUtils.GetNameOnly(sExp)
                If IsValidVariable(sVar) Then
                    If InStr(sExp, "(_NALoopVar", CompareMethod.Text) > 0 Then
                        If Not bAppendLoopVar Then
                            sExp = HandleArraySubArgument(sExp, sLoopVar, sVar, False, sOriLoopVar, sCode, sBarCondition)
                            sOriLine = sExp & CParserUtils.ReplaceStringWith(sOriLine, sOriArg, sVar)
                        Else
                            sOriLine = CParserUtils.ReplaceStringWith(sOriLine, sOriArg, sExp)
                            Return sOriLine
                        End If
                    ElseIf sExp.IndexOf("[") <> -1 Then
                        ' Bar references get a per-record temp filled through FormatVariable
                        ' (bWithBracket True). The temp's name replaces the argument, and the fill
                        ' loop travels through sCode.
                        sExp = HandleArraySubArgument(sExp, sLoopVar, sVar, True, sOriLoopVar, sCode, sBarCondition)
                        sOriLine = sExp & CParserUtils.ReplaceStringWith(sOriLine, sOriArg, sVar)
                    Else
                        sOriLine = CParserUtils.ReplaceStringWith(sOriLine, sOriArg, sExp)
                    End If
                End If
            End If

        End If

        Return sOriLine
    End Function


    ''' <summary>
    ''' Declares a new per-record Single array in the header and builds a loop that assigns the
    ''' expression to it element by element. It sets sVar to the array name and hands the loop back
    ''' through sCode. The return value is always "", so callers that prefix it add nothing to the
    ''' line.
    ''' </summary>
    Private Function HandleArraySubArgument(ByVal sExp As String, ByVal sLoopVar As String,
                                            ByRef sVar As String, ByVal bWithBracket As Boolean,
                                            ByVal sOriLoopVar As String, ByRef sCode As String,
                                            ByVal sBarCondition As String) As String
        sVar = CParserUtils.TempArrayVarName(mnVarNum, False)
        msHeadcode &= vbTab & "Dim " & sVar & "(" & msNumRec & "-1) As Single" & vbNewLine
        mnNewLineNumbCounter += 1
        If bWithBracket Then
            sExp = sVar & "(" & sLoopVar & ") = " & FormatVariable(sExp, sLoopVar, Nothing, False, False, True) & vbNewLine
        Else
            sExp = sVar & "(" & sLoopVar & ") = " & sExp & vbNewLine
        End If
        ' With a bar condition, each element is assigned only when the condition holds. The
        ' condition text is put in front and an End If is appended.
        If sBarCondition IsNot Nothing AndAlso sBarCondition.Length > 0 Then
            sExp = sBarCondition & vbTab & vbTab & sExp & vbTab & vbTab & "End If" & vbNewLine
        End If
        ' References to the caller's loop variable are renamed to the loop variable this loop is
        ' built on.
        sExp = CParserUtils.ReplaceStringWith(sExp, sOriLoopVar, sLoopVar)
        sExp = WrapEquation(sExp, sLoopVar, True, False, False)
        sCode = sExp
        sExp = "" 'since the calculation is wrapped inside a loop
        Return sExp
    End Function

#End Region

    ''' <summary>
    ''' Rewrites a "|"-separated list of bar expressions and returns the list rejoined with "|".
    ''' With bCalc, each item is parsed and moved into a new Integer temp, so "a|b+1" becomes two
    ''' temp names, and their assignments are appended to the ByRef sVarInit. Otherwise each item
    ''' goes through TestVariable along with its bracketed form.
    ''' </summary>
    Private Function ReformatBars(ByVal sBars As String,
                                   ByVal sLoopVar As String,
                                   ByVal bCalc As Boolean,
                                   ByRef sVarInit As String) As String
        Dim asBars() As String
        Dim nCount As Integer
        Dim sExp As String
        Dim sVar As String

        asBars = Split(sBars, "|")

        For nCount = 0 To asBars.Length - 1
            If bCalc Then
                sExp = ParseExpression(asBars(nCount), sLoopVar, Nothing, False)
                sVar = CParserUtils.TempVarName(mnVarNum, False, False)
                msHeadcode &= vbTab & "Dim " & sVar & " As Integer" & vbNewLine
                mnNewLineNumbCounter += 1
                sVarInit &= vbTab & sVar & " = " & sExp & vbNewLine
                asBars(nCount) = sVar
            Else
                asBars(nCount) = TestVariable(asBars(nCount), sLoopVar, "[" & asBars(nCount) & "]")
            End If
        Next nCount
        sBars = Join(asBars, "|")
        Return sBars
    End Function

#Region " Parse info "

    ''' <summary>
    ''' Collects the parameter names of msFnProtoType into moPassedinVars. For "(int a, int b)" it
    ''' adds "a" and "b".
    ''' </summary>
    Private Sub ParseFnPrototype()
        Dim ns As Integer
        Dim ne As Integer
        Dim index As Integer
        Dim nCount As Integer
        Dim asParams() As String
        Dim asResult() As String
        Dim sParams As String

        ns = msFnProtoType.IndexOf("(")
        index = 0
        ' Parsing goes on only when the returned position equals index (which the call may update)
        ' or is not positive. Otherwise the prototype is skipped.
        ne = CParserUtils.FindClosingPosition(msFnProtoType, index)
        If ne <> index AndAlso
            ne > 0 Then
            Return
        End If
        sParams = msFnProtoType.Substring(ns + 1, ne - ns - 1)

        If sParams.Trim = "" Then
            Return
        End If

        asParams = Split(sParams, ",")
        For nCount = 0 To asParams.Length - 1
            asResult = Split(asParams(nCount).Trim, " ")
            ' Each parameter must have at least two space-separated words: the second is taken as
            ' the name and stripped of parentheses.
            sParams = asResult(1)
            sParams = moUtils.RemoveParentheses(sParams, False).Trim
            ' BinarySearch needs the list sorted with the same comparer, so the list is re-sorted
            ' before every lookup. Names that differ only in case count as already present.
            moPassedinVars.Sort(New CaseInsensitiveComparer)
            If moPassedinVars.BinarySearch(sParams, New CaseInsensitiveComparer) < 0 Then
                moPassedinVars.Add(sParams)
            End If
        Next nCount

    End Sub

    ''' <summary>
    ''' Returns the variable text ahead of its bracket group. Without any "(", the text up to the
    ''' first ")" is returned, so such input must contain a ")".
    ''' </summary>
    Private Function GetTheVarOnly(ByVal sVar As String) As String
        Dim nindex As Integer
        Dim nEnd As Integer
        Dim sResult As String = Nothing

        sVar = sVar.Trim()
        nindex = sVar.IndexOf("(")
        If nindex = -1 Then
            nEnd = sVar.IndexOf(")")
            sResult = sVar.Substring(0, nEnd)
            Return sResult
        End If

        ' Walks the parenthesis groups from left to right. It stops at the first group whose
        ' closing-position result meets the exit test and returns the text before it. If no
        ' further "(" follows, the whole text is returned.
        Do
            nEnd = CParserUtils.FindClosingPosition(sVar, nindex)
            If nEnd = -1 OrElse
                (nEnd <> nindex AndAlso
                 nEnd > 0) Then

                sResult = sVar.Substring(0, nindex)
                Exit Do
            Else
                nindex = sVar.IndexOf("(", nEnd)
                If nindex = -1 Then
                    sResult = sVar
                    Exit Do
                End If
            End If
        Loop

        Return sResult
    End Function

    ''' <summary>
    ''' Gives a bar-offset value its own Single temp, assigned only once the loop index reaches the
    ''' bar number. Returns the temp name and puts the guarded assignment in scode. On a filtered
    ''' exception it logs and returns Nothing.
    ''' </summary>
    Private Function HandleStandAloneBarVar(ByVal sVar As String, ByVal sLoopVar As String, ByRef scode As String, ByVal sline As String) As String
        Dim bHasLoop As Boolean
        Dim sStack As String = String.Empty
        Try

            Dim sBarNum As String = GetBarNum(sline, bHasLoop, sLoopVar)
            Dim sNewVar As String

            If sline.IndexOf("[") <> -1 Then
                sline = FormatVariable(sline, sLoopVar, Nothing, False, False, True)
            End If

            sVar = CleanExpression(sVar, True).Trim
            sVar = sVar.Trim
            ' Results are cached by cleaned name in moAloneVars. A repeat returns the existing
            ' temp and leaves scode as it was, so the guarded assignment is emitted only the first
            ' time.
            If moAloneVars.ContainsKey(sVar) Then
                Return CStr(moAloneVars(sVar))
            End If

            sNewVar = CParserUtils.TempVarName(mnVarNum, False, False)
            msHeadcode &= vbTab & "Dim " & sNewVar & " As Single" & vbNewLine
            mnNewLineNumbCounter += 1

            ' The guard skips records whose loop index is below the bar number. With bar number 2,
            ' the first assignment happens when the index reaches 2.
            scode = "if " & sLoopVar & " >= " & sBarNum & vbNewLine
            scode &= vbTab & vbTab & sNewVar & " = " & sline & vbNewLine
            scode &= vbTab & "end if" & vbNewLine
            moAloneVars.Add(sVar, sNewVar)
            Return sNewVar

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the negation of CheckAllVars' result is True, which includes the case
    ''' where CheckAllVars returns False for a numeric or literal operand. When no expression list
    ''' is given and the right side is a number or constant, it returns True at once.
    ''' </summary>
    Private Function shouldWrap(ByVal asExps() As String,
                                ByVal sLeft As String,
                                ByVal sRight As String,
                                ByVal sLoopVar As String) As Boolean
        Dim bResult As Boolean
        Dim nIndex As Integer = -1
        Dim sLine As String
        Dim asTemps() As String
        Dim sExp As String
        Dim sCond As String
        Dim nEnd As Integer = -1
        Dim nStart As Integer = -1
        Dim sTemp As String
        Dim nConArrayIndex As Integer
        Dim bAllConsts As Boolean = True
        Dim sLastFn As String = Nothing

        bResult = True
        sLeft = sLeft.Trim()
        sRight = sRight.Trim()

        ' CheckAVar measures each variable's last assignment line against this starting line.
        mnStartLine = mnLineCounter

        If asExps Is Nothing Then
            If CParserUtils.IsNumber(sRight) OrElse
                IsConstVar(sRight) Then
                Return True
            Else
                If sRight.IndexOf("[") > -1 Then
                    sTemp = moUtils.GetNameOnly(sRight)
                Else
                    sTemp = sRight
                End If
                ' When the right side (or its name before "[") has stored temp code, the arguments
                ' of that code's call are checked instead. For "f(a, b)", the name "f" is cut off,
                ' the outer parentheses are removed, and "a" and "b" are split out.
                sLine = CStr(moTempCode(sTemp))
                If sLine IsNot Nothing Then
                    sLastFn = moUtils.GetNameOnly(sLine)
                    sLastFn = Strings.Right(sLine, sLine.Length - sLastFn.Length)
                    sLastFn = CParserUtils.RemoveOuterParentheses(sLastFn, True)
                    asTemps = moUtils.ParseExpWithSep(sLastFn, ",", mnOriLineNum)
                Else
                    ReDim asTemps(0)
                    asTemps(0) = sRight
                End If
            End If
        Else
            ReDim asTemps(asExps.Length - 1)
            Array.Copy(asExps, asTemps, asExps.Length)
        End If

        bResult = CheckAllVars(asTemps, sLoopVar)
        ' A stored call that indexes by the loop variable forces the loop flag on even when no
        ' argument extended the line range.
        If mbLoopFlag = False AndAlso
            sLastFn IsNot Nothing AndAlso
            sLastFn.IndexOf("(_NALoopVar") <> -1 Then

            mbLoopFlag = True
        End If

        Return bResult = False

    End Function

    ''' <summary>
    ''' Convenience overload that checks one trimmed expression.
    ''' </summary>
    Private Function CheckAllVars(ByVal sTemps As String, ByVal sLoopVar As String) As Boolean
        Dim asTemp(0) As String
        asTemp(0) = sTemps.Trim
        Return CheckAllVars(asTemp, sLoopVar)
    End Function

    ''' <summary>
    ''' Checks the argument names of an ArgumentsSet array.
    ''' </summary>
    Private Function CheckAllVars(ByVal atArgs() As ArgumentsSet, ByVal sLoopVar As String) As Boolean
        Dim asTemps(atArgs.Length - 1) As String
        Dim nIndex As Integer

        For nIndex = 0 To asTemps.Length - 1
            asTemps(nIndex) = atArgs(nIndex).sArgumentName
        Next
        Return CheckAllVars(asTemps, sLoopVar)
    End Function

    ''' <summary>
    ''' Breaks each expression into operands and checks every one, or checks the whole text when
    ''' ParseOperands returns Nothing. bResult is shared ByRef, so the last operand that sets it
    ''' decides the result. mbLeftInLoop is reset first so it reflects only this check.
    ''' </summary>
    Private Function CheckAllVars(ByVal asTemps() As String, ByVal sLoopVar As String) As Boolean
        Dim nStep As Integer
        Dim asExps() As String
        Dim nAddStep As Integer
        Dim nCount As Integer
        Dim bResult As Boolean

        bResult = True
        mbLeftInLoop = False
        If asTemps IsNot Nothing Then
            For nStep = 0 To asTemps.Length - 1
                asExps = ParseOperands(asTemps(nStep), Nothing, False, sLoopVar)
                If asExps IsNot Nothing Then
                    For nAddStep = 0 To asExps.Length - 1
                        CheckAVar(asExps(nAddStep).Trim, sLoopVar, bResult)
                    Next
                Else
                    CheckAVar(asTemps(nStep).Trim, sLoopVar, bResult)
                End If
            Next
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Checks one operand. A literal sets bResult False. A function-argument alias is expanded
    ''' recursively. Any other non-constant may add a carry-forward line to msInnerLoopHeader and
    ''' widen the loop range.
    ''' </summary>
    Private Sub CheckAVar(ByVal sVar As String, ByVal sLoopVar As String, ByRef bResult As Boolean)
        Dim sTempVars() As String
        Dim totEndNum As Integer
        Dim sLine As String
        Dim nCount As Integer
        Dim sTempVar As String
        Dim sValue As String
        Dim sOriFn As String
        Dim index As Integer

        sVar = moUtils.GetNameOnly(sVar)

        If CParserUtils.IsNumericOrLiteral(sVar, True) Then
            bResult = False
            Exit Sub
        End If

        ' moFnArgs holds a "|"-terminated list, so the last (empty) element is skipped: "a|b|"
        ' checks a and b.
        If moFnArgs.ContainsKey(sVar) Then
            sTempVar = CStr(moFnArgs(sVar))
            sTempVars = sTempVar.Split("|"c)
            For index = 0 To sTempVars.Length - 2
                CheckAVar(sTempVars(index).Trim, sLoopVar, bResult)
            Next
            Exit Sub
        End If

        If Not CParserUtils.IsNumber(sVar) AndAlso
            Not IsConstVar(sVar) Then

            ' A variable not yet assigned by the current line gets a line that copies the previous
            ' record's value, added to the inner loop header only once.
            If Not HasInitialized(sVar, mnLineCounter) Then
                sLine = GenerateHeaderCode(sVar, sLoopVar)
                If msInnerLoopHeader Is Nothing OrElse
                    InStr(msInnerLoopHeader, sLine, CompareMethod.Text) = 0 Then
                    msInnerLoopHeader &= vbTab & sLine & vbNewLine
                    UpdateTableFromCode(EnumLocalTables.InnerLoop, mnOriLineNum, sLine & vbNewLine)
                End If
            End If

            'determine the line range for the RHS variables
            If Not IsInKeysToLoop(sVar) Then
                totEndNum = FindEndLineNum(sVar, sLoopVar)
                If totEndNum > mnStartLine Then
                    moKeysToLoop.Add(sVar)
                End If
                If totEndNum > mnEndLine Then
                    mnEndLine = totEndNum
                End If
                If mnStartLine < mnEndLine Then
                    mbLoopFlag = True
                    bResult = True
                    mbLeftInLoop = True
                Else
                    mnEndLine = mnStartLine
                End If
            Else
                bResult = True
                mbLeftInLoop = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' For sVar "x" and loop variable "i", this produces "If i &gt;= 1 Then / x(i) = x(i - 1) / End
    ''' If". The guard stops the first pass from reading index -1.
    ''' </summary>
    Private Function GenerateHeaderCode(ByVal sVar As String, ByVal sLoopVar As String) As String
        Dim sResult As String

        sResult = " If " & sLoopVar & " >= 1 Then" & vbNewLine
        sResult &= vbTab & vbTab & sVar & "(" & sLoopVar & ")"
        sResult &= " = " & sVar & "(" & sLoopVar & " - 1)" & vbNewLine
        sResult &= vbTab & "End If"
        Return sResult
    End Function

    ''' <summary>
    ''' ArrayList.Contains compares exactly, so the case-insensitive binary search after sorting
    ''' catches names that differ only in case. The sort reorders moKeysToLoop in place.
    ''' </summary>
    Private Function IsInKeysToLoop(ByVal sKey As String) As Boolean
        sKey = sKey.Trim()
        If moKeysToLoop.Contains(sKey) Then
            Return True
        End If

        moKeysToLoop.Sort(New CaseInsensitiveComparer)
        If moKeysToLoop.Contains(sKey) Then
            Return True
        End If

        If moKeysToLoop.BinarySearch(sKey, New CaseInsensitiveComparer) >= 0 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the highest original line number among the lines that assign sLeft, or 0 when none
    ''' are known. moOriFile values may carry fields before the number, so only the text after the
    ''' last "|" is read: "x|12" gives 12.
    ''' </summary>
    Private Function FindEndLineNum(ByVal sLeft As String, ByVal sLoopVar As String) As Integer
        Dim nResult As Integer = 0
        Dim nNum As Integer
        Dim sLine As String
        Dim asTemp() As String

        If moOriExpList.ContainsKey(sLeft.Trim()) Then
            Dim asList As ArrayList = CType(moOriExpList(sLeft.Trim()), ArrayList)
            For nCount As Integer = 0 To asList.Count - 1
                sLine = CStr(asList(nCount))
                If sLine.Length > 0 Then
                    sLine = sLine.Trim
                    If moOriFile.ContainsKey(sLine) Then
                        sLine = CStr(moOriFile(sLine))

                        If sLine.IndexOf("|") <> -1 Then
                            sLine = Strings.Right(sLine, sLine.Length - 1 - sLine.LastIndexOf("|"))
                        End If
                        nNum = CType(sLine, Integer)
                        If nResult < nNum Then
                            nResult = nNum
                        End If
                    Else
                        ' A line missing from moOriFile may be a bar-offset assignment.
                        ' FindBarAssignment maps it to a key whose line number is then read the
                        ' same way.
                        sLine = FindBarAssignment(sLeft, sLine, sLoopVar)
                        If sLine IsNot Nothing Then
                            sLine = CStr(moOriFile(sLine))
                            If sLine.IndexOf("|") <> -1 Then
                                sLine = Strings.Right(sLine, sLine.Length - 1 - sLine.LastIndexOf("|"))
                            End If
                            nNum = CType(sLine, Integer)
                            If nResult < nNum Then
                                nResult = nNum
                            End If
                        End If
                    End If
                End If
            Next
        End If

        Return nResult
    End Function

    ''' <summary>
    ''' Reports whether sVar is assigned at or before line nInitNum. Names initialised in their
    ''' declaration count as assigned, and so do invalid variable names.
    ''' </summary>
    Private Function HasInitialized(ByVal sVar As String, ByVal nInitNum As Integer) As Boolean
        Dim sLine As String
        Dim asTemp() As String

        If moInitInDecl.ContainsKey(sVar.Trim()) Then
            Return True
        End If

        If IsValidVariable(sVar) Then
            If moOriExpList.ContainsKey(sVar.Trim()) Then
                Dim asList As ArrayList = CType(moOriExpList(sVar.Trim), ArrayList)
                For nCount As Integer = 0 To asList.Count - 1
                    sLine = CStr(asList(nCount))

                    If sLine.Length > 0 Then
                        sLine = sLine.Trim

                        ' Here the line number is the part before the first "|", unlike
                        ' FindEndLineNum, which reads the part after the last one. An entry of
                        ' "7|..." against nInitNum 10 returns True.
                        sLine = moUtils.FindOriLineNum(sLine, sVar)

                        If sLine IsNot Nothing Then
                            If sLine.IndexOf("|") <> -1 Then
                                asTemp = Split(sLine, "|")
                                sLine = asTemp(0)
                            End If
                            If CType(sLine, Integer) <= nInitNum Then
                                Return True
                            End If
                        End If
                    End If
                Next
            Else
                ' With no recorded assignments, a declared variable counts as uninitialised and an
                ' unknown name as initialised.
                If moVarList.ContainsKey(sVar.Trim()) Then
                    Return False
                Else
                    Return True
                End If
            End If
        Else
            Return True
        End If
        Return False
    End Function


    ''' <summary>
    ''' Reports whether a function call gives the same value for every record. It returns False when
    ''' a plain argument is a looping variable, or when a bar argument's base variable loops or its
    ''' bar number is neither a literal nor a parameter. It returns True when every argument passes.
    ''' </summary>
    Private Function IsConstFn(ByVal sFunc As String, ByVal sLoopVar As String) As Boolean
        Dim sName As String
        Dim sBarNum As String = Nothing
        Dim asArgs() As String
        Dim nCount As Integer
        Dim sVar As String

        sFunc = sFunc.Trim
        sName = moUtils.GetNameOnly(sFunc)
        sFunc = Strings.Right(sFunc, sFunc.Length - sName.Length)
        sFunc = CParserUtils.RemoveOuterParentheses(sFunc, Nothing, True).Trim
        asArgs = moUtils.ParseExpWithSep(sFunc, ",", mnOriLineNum)

        For nCount = 0 To asArgs.Length - 1
            If asArgs(nCount).IndexOf("[") <> -1 Then
                sBarNum = moUtils.GetBarNum(asArgs(nCount), sLoopVar, mnOriLineNum)
            Else
                sBarNum = Nothing
            End If
            sVar = moUtils.GetNameOnly(asArgs(nCount))
            If sBarNum Is Nothing Then
                If Not CParserUtils.IsNumericOrLiteral(asArgs(nCount), False) AndAlso
                   Not IsConstVar(asArgs(nCount)) Then
                    If IsInKeysToLoop(asArgs(nCount)) Then
                        Return False
                    End If
                End If

            Else
                If Not CParserUtils.IsNumericOrLiteral(sVar, False) AndAlso
                    Not IsConstVar(sVar) AndAlso
                    IsInKeysToLoop(sVar) Then
                    Return False
                ElseIf CParserUtils.IsNumericOrLiteral(sBarNum, False) OrElse IsParameter(sBarNum) Then
                    'do nothing
                Else
                    Return False
                End If

            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Exact match first, then a case-insensitive binary search after sorting moConstVars in place.
    ''' </summary>
    Private Function IsConstVar(ByVal svar As String) As Boolean
        svar = svar.Trim()
        If moConstVars.Contains(svar) Then
            Return True
        End If

        moConstVars.Sort(New CaseInsensitiveComparer)
        If moConstVars.BinarySearch(svar, New CaseInsensitiveComparer) >= 0 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Wraps sLine in a For loop over the records and returns the loop text. The bounds come from
    ''' moUtils' loop start and end values, or 0 and msNumRec when bUseZeroAsStart is set.
    ''' </summary>
    Private Function WrapEquation(ByVal sLine As String,
                                  ByVal sLoopVar As String,
                                  ByVal bAlone As Boolean,
                                  ByVal bUpdate As Boolean,
                                  ByVal bUseZeroAsStart As Boolean) As String
        Dim sResult As String

        sLine = sLine.Trim()

        If Not bUseZeroAsStart Then
            sResult = moUtils.GetLoopHeader(sLoopVar, moUtils.LoopInitValue, moUtils.LoopEndValue) & vbNewLine
        Else
            sResult = moUtils.GetLoopHeader(sLoopVar, "0", msNumRec) & vbNewLine
        End If

        ' When bAlone is False, the carry-forward lines gathered by CheckAVar are emitted at the
        ' top of the loop. msInnerLoopHeader and the InnerLoop table are then cleared, so the next
        ' wrapped equation starts empty; the calls in HandleSubs' helpers pass True and leave both
        ' untouched.
        If bAlone = False Then
            If bUpdate Then
                UpdateLocalTables(EnumLocalTables.MainCode, 0, True)
            End If

            sResult &= vbTab & vbTab & msInnerLoopHeader & vbNewLine
            ' With bUpdate, the sorted inner-loop and loop-body line tables are merged into the
            ' main-code table, and mnCodeLineNum counts the added header line.
            If bUpdate Then
                UpdateTablesFromList(moSortedInnerLoopLineTable, EnumLocalTables.MainCode)
                mnCodeLineNum += 1
            End If

            msInnerLoopHeader = Nothing
            ClearLocalTable(EnumLocalTables.InnerLoop)

            If bUpdate Then
                UpdateTablesFromList(moSortedLoopBodyLineTable, EnumLocalTables.MainCode)
                UpdateLocalTables(EnumLocalTables.MainCode, 0, True)
            End If
        End If

        sResult &= vbTab & vbTab & sLine & vbNewLine
        sResult &= vbTab & "Next" & vbNewLine

        Return sResult
    End Function

#End Region

#End Region

End Class
