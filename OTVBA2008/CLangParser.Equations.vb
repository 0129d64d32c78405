Option Compare Text

Imports AlbeTix
Imports OTEditor2008
Partial Friend Class CLangParser

    Private Function ParseEquation(ByVal sLine As String, ByVal sLoopVar As String, ByVal bEquation As Boolean) As String
        Dim oExp As String()
        Dim sOper As String
        Dim sVarInit As String
        Dim bNotAdded As Boolean
        Dim bAdded As Boolean

        Dim sExp1 As String
        Dim sExp2 As String
        Dim sRetVal As String
        Dim bToWrap As Boolean = False
        Dim bWrappable As Boolean = False

        '''''''''Code to divide the line into two parts sExp1 =sExp2''''''''''''''''

        Dim nIndexEqu As Integer
        ' The line must contain "=". It is split at the first one, so "a = b = c" gives the left
        ' side "a" and the right side "b = c".
        nIndexEqu = sLine.IndexOf("="c)
        sExp1 = sLine.Substring(0, nIndexEqu).Trim()
        sExp2 = sLine.Substring(nIndexEqu + 1).Trim()

        '''''''''''Code to process 2 different ways of handling code output after conditions
        ' if we are looking for a condition that repeats( LowerIndex = Higher Index) the value found before the repeated condition is entered in the
        'output file otherwise we consider the first met(lowerindex=lowerindex) in our handling
        If moUtils.NeedToCompareLoopCondition Then
            ' Once set, mbRepeatCondition stays True for later equations. It is not reset in this
            ' method.
            If mbRepeatCondition = False Then
                If moUtils.CompareVariableToLoopCondition(sExp1) Then
                    mbRepeatCondition = True
                End If
            End If
        End If
        '''''''''if expression starts with IIF do the following''''''''''''''''''''''

        If sExp2.ToUpper.StartsWith("IIF") Then
            If mbLoopFlag = False Then
                mbLoopFlag = True
            End If
            mnEndLine = GetLargerOne(mnLineCounter)

            Dim sBarValue As String
            If sExp2.IndexOf("[") <> -1 Then
                sBarValue = HandleBarValues(sExp2, sLoopVar)
                If sBarValue Is Nothing Then
                    Return Nothing
                End If

                ' The right side is passed both as the expression and as the third argument of
                ' HandleIIF.
                sRetVal = HandleIIF(sExp2, sLoopVar, sExp2)
                sExp1 = TestVariable(sExp1, sLoopVar)
                ' The prefix from HandleBarValues opens a block that the appended "End If" closes.
                sRetVal = sBarValue + vbTab + vbTab + sExp1 + " = " + sRetVal + vbCrLf + vbTab + vbTab + "End If"
            Else
                sRetVal = HandleIIF(sExp2, sLoopVar, sExp2)
                sExp1 = TestVariable(sExp1, sLoopVar)
                sRetVal = sExp1 + " = " + sRetVal + vbCrLf
            End If
            Return sRetVal
        End If

        'initialization of variables 

        If bEquation = False Then
            sExp1 = ParseExpression(sExp1, sLoopVar, sVarInit, False)
            sExp2 = ParseExpression(sExp2, sLoopVar, sVarInit, False)
            sRetVal = sExp1 + " = " + sExp2
        Else
            Dim nIndex As Integer

            Dim sNewExp As String = Nothing

            ' A left side that is not in moVarList gives an empty type string, so it is never
            ' treated as boolean.
            If StrComp(CStr(moVarList(sExp1.Trim())), "boolean", CompareMethod.Text) = 0 Then
                Return ProcessBooleanEquation(sExp2, sLoopVar, sExp1)
            End If

            ' The whole line is searched, so an "&" on either side of "=" sends the right side to
            ' string parsing.
            nIndex = sLine.IndexOf("&"c)
            'we don't need string parsing to be invoked when ampersand is an absolute multiplier or bitwise ampersand
            If nIndex <> -1 Then
                '<Bug 1980> To handle the logic for strings in equations'''''''
                oExp = ParseStringExp(sExp2, sExp1, sLoopVar)
                If oExp Is Nothing Then Return Nothing
                sOper = "&"
            Else

                oExp = ParseOperands(sExp2, sOper, True, sLoopVar, bAdded, sNewExp)

                If Not bAdded Then Return Nothing

            End If
            cleanExpList(sExp2, sExp1)

            '''''test case for multi operations in a sLine
            If sNewExp IsNot Nothing Then sExp2 = sNewExp
            ' When ParseOperands returns no operands but a rewritten expression, the rewritten
            ' expression is used as the single operand.
            If oExp Is Nothing AndAlso sNewExp IsNot Nothing Then
                ReDim oExp(0)
                oExp(0) = sNewExp
            End If

            ''''''''''''''To handle iif expressions
            bToWrap = shouldWrap(oExp, sExp1, sExp2, sLoopVar)

            'To handle function call for StringFunction classes whose only parameter is the looping variable
            sRetVal = ProcessArgumnets(oExp, sOper, bNotAdded, sLoopVar, sExp1, sExp2, sVarInit, bWrappable)
            If sRetVal Is Nothing Then Return Nothing
        End If

        'check to see if the variable needs to be initialised
        If sVarInit IsNot Nothing Then

            ' To overcome project assurance defect 886 which does the wrong initialisation
            If InStr(sRetVal, sVarInit.Trim(), CompareMethod.Text) = 0 Then
                sRetVal = sVarInit + vbTab + sRetVal
                ' An initialisation that opens an If block gets its "End If" only when the result
                ' is wrappable.
                If InStr(sVarInit, "If ", CompareMethod.Text) > 0 Then
                    If bWrappable Then sRetVal = sRetVal + vbCrLf + vbTab + "End If" + vbCrLf
                End If
            End If
        End If

        'Now everything is parsed, do we need to put the equation in the vblock?
        If sLine.IndexOf("[") <> -1 Then
            ' sOper is no longer needed at this point and is reused to hold the bar-value block
            ' prefix.
            sOper = HandleBarValues(sLine, sLoopVar)
            sRetVal = sOper + vbTab + vbTab + vbTab + sRetVal + vbCrLf + vbTab + vbTab + "End If"
        End If

        ' Non-array variables that are not of type String return here, before the structured-loop
        ' and code-table handling.
        If moNNumVarList.ContainsKey(sExp1.Trim()) AndAlso StrComp(CStr(moNNumVarList(sExp1)), "String", CompareMethod.Text) <> 0 Then
            If bToWrap AndAlso InStr(sRetVal, "(" + sLoopVar, CompareMethod.Text) > 0 Then
                ' Every whole-name occurrence of the loop variable outside string literals is
                ' replaced by the last record index.
                ' For example, with loop variable i and msNumRec nRec, "x(i)" becomes "x(nRec-1)".
                sRetVal = CParserUtils.ReplaceNonString(sRetVal, sLoopVar, msNumRec + "-1", True)
            End If
            Return sRetVal
        End If


        'Handling for structured loop specially
        If mbstructLoop Then Return sRetVal


        If bToWrap Then
            If mbLoopFlag Then
                ' Inside a loop, the equation is written straight to the main code only when its
                ' left side is not kept in the loop. Otherwise the result is returned for the loop
                ' body.
                If Not mbLeftInLoop AndAlso Not IsInKeysToLoop(sExp1) Then

                    sRetVal = WrapEquation(sRetVal, sLoopVar, True, False, False)
                    sRetVal = vbTab + sRetVal + vbCrLf
                    msCode = msCode + sRetVal
                    UpdateTableFromCode(EnumLocalTables.MainCode, mnOriLineNum, sRetVal)
                    Return ""
                End If
            Else
                ' Outside a loop, a wrapped equation always returns "". Empty results are not
                ' written, and wrapping happens only when the loop variable appears.
                If sRetVal.Length > 0 Then

                    If InStr(sRetVal, sLoopVar, CompareMethod.Text) > 0 Then
                        ' mbStopType only changes the last argument passed to WrapEquation.
                        If mbStopType Then
                            sRetVal = WrapEquation(sRetVal, sLoopVar, False, False, False)
                        Else
                            sRetVal = WrapEquation(sRetVal, sLoopVar, False, False, True)
                        End If
                    End If
                    sRetVal = vbTab + sRetVal + vbCrLf
                    msCode = msCode + sRetVal
                    UpdateTableFromCode(EnumLocalTables.MainCode, mnOriLineNum, sRetVal)
                End If
                ' An empty return tells the caller the text has already been added to msCode and
                ' the line table.
                Return ""
            End If
        Else
            'to print (send for copying) to codeTable only non-looping equations
            If mbLoopFlag = False Then
                ' Lines containing Array.Copy are not written here. They fall through and are
                ' returned to the caller.
                If InStr(sRetVal, "Array.Copy(", CompareMethod.Text) = 0 Then
                    If mbStopType Then
                        sRetVal = WrapEquation(sRetVal, sLoopVar, True, False, False)
                    Else
                        sRetVal = WrapEquation(sRetVal, sLoopVar, True, False, True)
                    End If

                    sRetVal = vbTab + sRetVal + vbCrLf
                    msCode = msCode + sRetVal
                    UpdateTableFromCode(EnumLocalTables.MainCode, mnOriLineNum, sRetVal)
                    Return ""
                End If

            End If
        End If
        Return sRetVal
    End Function
    Private Function IsItLastLine() As Boolean
        Dim bRet As Boolean
        Dim bRet1 As Boolean
        Dim bIfRet As Boolean

        ' The result is True only on the end line of a loop, when that line number is recorded in
        ' moOriFile and the next one is not. In every other case the default False is returned.
        If mnLineCounter = mnEndLine Then
            bIfRet = moOriFile.ContainsValue(mnLineCounter)
            If bIfRet Then
                bRet = moOriFile.ContainsValue(mnLineCounter + 1)
                bRet1 = Not bRet

                Return bRet1
            End If

        End If

    End Function

    Private Function ParseExpression(ByVal sExp As String, ByVal sLoopVar As String, _
                        Optional ByRef sVarInit As String = Nothing, Optional ByRef bWrappable As Boolean = False) As String
        '**Parsing expressions within expression. Invoked by ParseEquation only for function argument list
        'well as one level of indicator function invoked within boolean expression. Invoked by ParseBoolExp
        '** Calls   :    ParseOriExp, RemoveOuterParentheses, HandleBarValues, CParserUtils.IsNumericOrLiteral, 
        '          :    CParserUtils.MoveLongestFnFront, ParseOperands, CParserUtils.ReplaceNonString, ProcessArgumnets,
        '          :    IsItNirvanaIndiFn, GetLargerOne
        '** Called By:    ParseEquation, ParseBoolExp
        '** Param.     :    Line to be processed, loop variable if any, variable initialization if any is returned here
        '**          :    if the return value has anything to be wrapped
        '**Returns :    the modified expression 
        '*Modified     : To add support for parsing multiple <-> for debugmsg/break functions using RemoveOuterParentheses and MoveLongestFnFront
        '*******************************************************
        Dim sRetVal As String
        Dim sNirvanaFnName As String = Nothing
        Dim oExp As String()
        Dim sOper As String
        Dim sSnapshotOper As String
        Dim nPos As Integer
        Dim sBarValue As String = Nothing
        Dim sNewVarInit As String
        Dim oFullExp As String() = Nothing
        Dim oTempExp As String()
        Dim oExpSnapshot As String()
        Dim sExpSnapshot As String
        Dim nCount As Integer
        Dim bStringFn As Boolean

        'Removing outer parenthesis if exp starts and ends with parenthesis
        'All debugmsg and iif fns which has an expression will be evaluated after removing the outer parenthesis
        sExp = CParserUtils.RemoveOuterParentheses(sExp, True)

        'To handle debugmsg and other fns
        nPos = sExp.IndexOf("("c)
        ' Only break and debugmsg, and only when they are indicator functions, are unwrapped to
        ' their arguments. Everything between the first "(" and the last ")" is kept, so
        ' "debugmsg(a + b)" becomes "a + b".
        If nPos <> -1 Then
            sNirvanaFnName = sExp.Substring(0, nPos).Trim()
            If moUtils.IsItNirvanaIndiFn(sNirvanaFnName) AndAlso _
                (StrComp(sNirvanaFnName, "break", CompareMethod.Text) = 0 _
                    OrElse StrComp(sNirvanaFnName, "debugmsg", CompareMethod.Text) = 0) Then
                sExp = sExp.Substring(nPos + 1, sExp.LastIndexOf(")"c) - nPos - 1).Trim()
            Else
                ' Resetting the name makes the break/debugmsg branch below skip every other
                ' function.
                sNirvanaFnName = Nothing
            End If
        End If

        'Handling string add and parsing for strings that contains parentheses
        If sExp.IndexOf("&"c) <> -1 Then
            oExp = ParseStringExp(sExp, "", sLoopVar)
            If oExp Is Nothing Then Return Nothing
            sOper = "&"
        Else
            'first call to ParseOperands will have bwithBracket always set to true since only conditions inside Iif
            'are evaluated here, parenthesis affects the way conditions are processed
            oExp = ParseOperands(sExp, sOper, True, sLoopVar)
            ' bStringFn is set only on the non-"&" path. When it is True, parsed operands go into
            ' oFullExp and are substituted with a plain Replace. After a "&" split they go into
            ' oTempExp and are substituted with ReplaceNonString, which leaves quoted operands
            ' untouched.
            bStringFn = True
            If oExp Is Nothing Then
                ' oFullExp gets at least one slot even when there are no operands, because the
                ' break/debugmsg branch below wraps the whole expression as operand 0 and writes
                ' its result into oFullExp(0).
                ReDim oFullExp(0)
            Else
                ReDim oFullExp(oExp.Length - 1)
            End If
        End If

        If oExp Is Nothing Then
            bWrappable = CheckAllVars(sExp, sLoopVar)
        Else
            bWrappable = CheckAllVars(oExp, sLoopVar)
        End If


        If Not sNirvanaFnName Is Nothing Then
            If StrComp(sNirvanaFnName, "break", CompareMethod.Text) = 0 _
                OrElse StrComp(sNirvanaFnName, "debugmsg", CompareMethod.Text) = 0 Then

                If oExp Is Nothing Then
                    ReDim oExp(0)
                    oExp(0) = sExp
                End If

                ' The replacement loops below run in the order of this array, so the order
                ' returned here decides which operand text is substituted first.
                oExp = CParserUtils.MoveLongestFnFront(oExp)

                ' oTempExp starts as a copy so that operands which are skipped below (empty,
                ' numeric or literal) keep their original text when substituted back.
                ReDim oTempExp(oExp.Length - 1)
                System.Array.Copy(oExp, oTempExp, oExp.Length)

                For nCount = 0 To oExp.Length - 1
                    sExpSnapshot = oExp(nCount).Trim()
                    If sExpSnapshot.Length > 0 Then

                        sExpSnapshot = ParseOriExp(sExpSnapshot, sLoopVar, sNewVarInit)

                        If Not CParserUtils.IsNumericOrLiteral(sExpSnapshot, False) Then
                            oExpSnapshot = ParseOperands(sExpSnapshot, sSnapshotOper, True, sLoopVar)
                            If bStringFn Then
                                ' Appending "" turns a Nothing result from ProcessArgumnets into
                                ' an empty string, so a failed operand here does not abort the
                                ' whole expression.
                                oFullExp(nCount) = ProcessArgumnets(oExpSnapshot, sSnapshotOper, False, sLoopVar, Nothing, sExpSnapshot, sVarInit, False) + ""
                            Else
                                oTempExp(nCount) = ProcessArgumnets(oExpSnapshot, sSnapshotOper, False, sLoopVar, Nothing, sExpSnapshot, sVarInit, False) + ""
                            End If
                        End If

                    End If
                Next

                ' Quoted operands are cut out before looking for "[", so a bracket inside a string
                ' literal never starts bar-value handling.
                sExpSnapshot = sExp

                For nCount = 0 To oExp.Length - 1
                    If oExp(nCount).Trim.StartsWith(Chr(34)) Then
                        sExpSnapshot = sExpSnapshot.Replace(oExp(nCount), "")
                    End If
                Next

                If sExpSnapshot.IndexOf("[") <> -1 Then
                    sBarValue = HandleBarValues(sExpSnapshot, sLoopVar)
                    If sBarValue Is Nothing Then
                        Return Nothing
                    End If
                End If

                If bStringFn Then
                    For nCount = 0 To oExp.Length - 1
                        If oExp(nCount).Length > 0 Then
                            sExp = sExp.Replace(oExp(nCount), oFullExp(nCount))
                        End If
                    Next
                    sRetVal = sExp
                Else
                    For nCount = 0 To oExp.Length - 1
                        If oExp(nCount).Length > 0 And Not oExp(nCount).StartsWith(Chr(34)) Then
                            sExp = CParserUtils.ReplaceNonString(sExp, oExp(nCount), oTempExp(nCount), False)
                        End If
                    Next

                    sRetVal = sExp
                End If

                ' The unwrapped arguments are put back inside the original function name, for
                ' example "debugmsg(" + parsed + ")".
                sRetVal = sNirvanaFnName + "(" + sRetVal + ")"

                If sBarValue IsNot Nothing Then
                    sRetVal = sBarValue + vbTab + vbTab + sRetVal + vbCrLf + vbTab + "End If"
                End If
                If sNewVarInit IsNot Nothing Then
                    sRetVal = sNewVarInit + vbCrLf + sRetVal
                End If
                'To fix copy defect.This made the line as main line which takes care of the display
                mbLoopFlag = True
                mnEndLine = GetLargerOne(mnLineCounter)
                Return sRetVal
            End If
        End If

        sRetVal = ProcessArgumnets(oExp, sOper, False, sLoopVar, Nothing, sExp, sVarInit, False)
        Return sRetVal

    End Function

    Private Function ParseStringExp(ByVal sExp As String, ByVal sLeftExp As String, ByVal sLoopVar As String) As String()
        '**If a string equation is found,loop through the entire line,split the equation at the "&" character,
        '**and store all identified expressions in an array
        '** Called By:    ParseEquation,ParseExpression
        '*Input     :    LoopVar
        '**Subject    : <bug 1980> To handle the logic for strings in equations
        '*********************************************************************************************
        Dim bInQuotes As Boolean
        ' sWork stays Nothing when the input has no non-empty segment, so callers get Nothing both
        ' for this case and for a reported error.
        Dim sWork() As String = Nothing
        Dim nCount As Integer
        Dim chChar As Char
        Dim nStart As Integer
        Dim nLastLine As Integer
        Dim oExpSegment As ArrayList
        Dim nStartIndex As Integer = 0
        Dim sSubstr As String

        oExpSegment = New ArrayList
        For nCount = nStartIndex To sExp.Length - 1

            chChar = sExp(nCount)

            If chChar = Chr(34) Then
                'Handle Nirvana functions here

                If bInQuotes = False Then
                    bInQuotes = True
                Else
                    ' A doubled quote inside a string literal is an escaped quote. The index jumps
                    ' past the second quote and the literal stays open, so "a""b" & c splits into
                    ' "a""b" and c.
                    If nCount = sExp.Length - 1 OrElse sExp.Chars(nCount + 1) <> Chr(34) Then
                        bInQuotes = False
                    Else
                        nCount = nCount + 1
                    End If
                End If

            ElseIf chChar = "&"c AndAlso bInQuotes = False Then

                ' An empty segment before an "&" (for example "& x" or "a && b") is reported and
                ' the whole expression is rejected with Nothing.
                If sExp.Substring(nStart, nCount - nStart).Trim().Length > 0 Then
                    If sWork Is Nothing Then
                        ReDim sWork(0)
                    Else
                        ReDim Preserve sWork(sWork.Length)
                    End If
                    sWork(sWork.Length - 1) = sExp.Substring(nStart, nCount - nStart).Trim()
                    nStart = nCount + 1

                Else
                    moUtils.AddToErrors(sExp, "Expression expected between ""&"" ", mnLineCounter)
                    Return Nothing

                End If

            End If
        Next

        ' The text after the final "&" becomes the last segment. If that text is empty nothing is
        ' added and no error is reported.
        If nStart < sExp.Length Then
            sSubstr = sExp.Substring(nStart, sExp.Length - nStart).Trim()
            If sSubstr.Length > 0 Then
                If sWork Is Nothing Then
                    ReDim sWork(0)
                Else
                    ReDim Preserve sWork(sWork.Length)

                End If

                sWork(sWork.Length - 1) = sSubstr
            End If

        End If


        ' same logic handling added as in ParseEquation to set mbLoopFlag to true


        If Not sLeftExp Is Nothing AndAlso sLeftExp.Length > 0 Then
            nLastLine = FindEndLineNum(sLeftExp, sLoopVar)
            ' mnEndLine is only raised here, never lowered. It ends up at the largest of the three
            ' line numbers found.
            If nLastLine > mnEndLine Then
                mbLoopFlag = True
                mnEndLine = nLastLine
            End If

            nLastLine = FindLastLineNumberOfStringInRightSideOfEquation(sLeftExp)
            If nLastLine > mnEndLine Then
                mbLoopFlag = True
                mnEndLine = nLastLine
            End If


            nLastLine = FindStringInDebugStatement(sLeftExp)
            If nLastLine > mnEndLine Then
                mbLoopFlag = True
                mnEndLine = nLastLine
            End If
        End If

        CheckAllVars(sWork, sLoopVar)

        Return sWork

    End Function

    Private Function FindStringInDebugStatement(ByVal sLeftExp As String) As Integer
        Dim sKey As String
        Dim sDebugExp As String
        Dim sLineNum As String
        Dim nLineNum As Integer


        For Each sKey In moOriFile.Keys
            ' Every break/debugmsg entry is scanned whatever the left side is. The result is 0
            ' when there are none.
            If moUtils.IsBeginKeyword(sKey, "debugmsg", mnOriLineNum) OrElse moUtils.IsBeginKeyword(sKey, "break", mnOriLineNum) Then

                sDebugExp = CStr(moOriFile(sKey.Trim()))

                If sDebugExp.IndexOf("|"c) <> -1 Then
                    ' The line number is the text after the last "|", or the whole value when
                    ' there is none. For example "x|12|40" gives 40. The value must be numeric for
                    ' CInt.
                    sLineNum = Right(sDebugExp, sDebugExp.Length - 1 - sDebugExp.LastIndexOf("|"))
                Else
                    sLineNum = sDebugExp
                End If

                If CInt(sLineNum) > nLineNum Then
                    nLineNum = CInt(sLineNum)
                End If

            End If
        Next

        Return nLineNum

    End Function

    Private Function FindLastLineNumberOfStringInRightSideOfEquation(ByVal sLeftExp As String) As Integer
        Dim nCount As Integer
        Dim nLineNum As Integer
        Dim oFullExp As ArrayList
        Dim sKey As String
        Dim sExp As String
        Dim sText As String
        Dim nTemp As Integer

        For Each sKey In moOriExpList.Keys
            oFullExp = CType(moOriExpList(sKey), ArrayList)
            For nCount = 0 To oFullExp.Count - 1
                sExp = CStr(oFullExp(nCount))
                ' Only the text after the first "=" is searched. If there is no "=", IndexOf gives
                ' -1 and the whole text is searched.
                sExp = sExp.Substring(sExp.IndexOf("=") + 1).Trim

                ' This is a plain case-insensitive substring test on the left-side name.
                If InStr(sExp, sLeftExp, CompareMethod.Text) > 0 Then
                    ' The stored equation text is itself the key into moOriFile.
                    sText = CStr(moOriFile(oFullExp(nCount)))
                    If sText.IndexOf("|"c) <> -1 Then
                        sText = Right(sText, sText.Length - 1 - sText.LastIndexOf("|"))
                    End If

                    nTemp = CInt(sText)
                    If nTemp > nLineNum Then
                        nLineNum = nTemp
                    End If
                End If

            Next

        Next

        Return nLineNum

    End Function
    Private Function SpecialHandler(ByVal sLine As String, ByVal sVarName As String, ByVal sOriLIne As String) As Boolean

        Dim asArray() As String
        Dim sOpers As String
        Dim nCount As Integer
        Dim nExtPos As Integer
        Dim nPOsBracket As Integer
        '** Invokes    : IsBeginKeyword
        '** Called By:  ParseEquationLine          
        '*Input     : Line to be handled, loop variable, original line to retain the case
        '*Output    : None
        '*Returns   : True if the line is handled, False if not
        '*Modified     :  HandleIf is invoked from this subroutine to generate the code to be added when a case condition is encountered
        '* Revision    : <Bug 942>,fixing the issue of case statement producing error in VBS
        '*******************************************************
        sOpers = "Else|Case"

        ' Any line containing "=" is left to the equation parser.
        If sLine.IndexOf("=") <> -1 Then
            Return False
        End If
        nExtPos = sLine.IndexOf(".")
        nPOsBracket = sLine.IndexOf("(")
        ' A dotted member call such as "x.Add(1)" counts as handled without emitting anything. The
        ' AndAlso order ensures the character after "." exists, because "(" must come after it.
        If nExtPos <> -1 AndAlso nPOsBracket > nExtPos AndAlso Char.IsLetter(sLine.Chars(nExtPos + 1)) Then
            Return True
        End If
        asArray = Split(sOpers, "|")

        For nCount = 0 To asArray.Length - 1

            ' InStr does a case-insensitive substring match, so "Else" also matches inside words
            ' such as "ElseIf".
            If InStr(sLine, asArray(nCount), CompareMethod.Text) > 0 Then
                If StrComp(asArray(nCount), "Else", CompareMethod.Text) = 0 Then

                    If mbLoopFlag Then
                        msLoopBody = msLoopBody + vbTab + sLine
                    Else
                        msCode += vbTab + sLine + vbCrLf
                        mnCodeLineNum += 1
                    End If
                    Return True
                ElseIf moUtils.IsBeginKeyword(sLine, asArray(nCount), mnOriLineNum) Then

                    HandleIf(sLine, sVarName)


                    Return True
                End If
            End If
        Next

        Return False


    End Function

    Private Sub ParseVarDecl(ByVal sLine As String, ByVal sLoopVar As String)
        Dim sParen As String
        Dim sWork As String
        Dim sVar As String
        Dim sRedim As String
        Dim sThreadSafeVar As String


        'only do this when a "dim" statement has been found.
        If moUtils.IsBeginKeyword(sLine, "dim", mnOriLineNum) Or moUtils.IsBeginKeyword(sLine, "redim", mnOriLineNum) Then
            'handle "Dim atestvar1, atestvar2 as String" well
            'If we find the variable type string in the line, only process the
            'variable listed in the variable list
            If InStr(sLine, " As ", CompareMethod.Text) > 0 _
                    Or moUtils.IsBeginKeyword(sLine, "redim", mnOriLineNum) Then

                'Dimension string variables
                For Each sVar In moVarList.Keys
                    ' A name matches only when a space or comma is on both sides, so "Dim a, b As
                    ' String" matches a through " a," and b through " b ".
                    If InStr(sLine, " " + sVar + " ", CompareMethod.Text) > 0 OrElse InStr(sLine, " " + sVar + ",", CompareMethod.Text) > 0 _
                            OrElse InStr(sLine, "," + sVar + " ", CompareMethod.Text) > 0 OrElse InStr(sLine, "," + sVar + ",", CompareMethod.Text) > 0 Then


                        ' A VB Dim takes the upper bound, so "Dim v(nRec - 1)" gives nRec
                        ' elements, indices 0 to nRec-1. Checking headcode for this exact text
                        ' keeps the declaration from being added twice.
                        If InStr(msHeadcode, " " + sVar + "(" + msNumRec + " - 1)", CompareMethod.Text) = 0 Then
                            'headcode only needs array size which is minus one compared
                            'to number of records
                            msHeadcode = msHeadcode + vbTab + "Dim " + sVar + "(" + msNumRec + " - 1) As " + CStr(moVarList(sVar)) + vbCrLf
                            'update the line table
                            moUtils.UpdateLineTable(mnOriLineNum)

                            InitVars(sLoopVar, sVar)
                        End If

                    End If
                Next


                For Each sVar In moArrVarList.Keys
                    'just create variable declaration line, and variable will be added
                    'in the correct syntax in ProcessEquationLine() eventually
                    sThreadSafeVar = moUtils.RemoveParentheses(sVar, False, sParen)
                    If InStr(sLine, sThreadSafeVar, CompareMethod.Text) > 0 Then
                        'insert dimension line to headcode
                        If InStr(msHeadcode, " " + sThreadSafeVar + "(", CompareMethod.Text) = 0 Then
                            'additional code to handle the creation of new object for array of objects  defect resolution 780
                            msHeadcode = msHeadcode + vbTab + "Dim " + sVar + " As " + CStr(moArrVarList(sVar)) + vbCrLf
                            'update the line table
                            moUtils.UpdateLineTable(mnOriLineNum)
                            'by default only object variables are created within the loop and used as threadsafe variables.
                            'string is a corner case whether we need to create space for object as it uses the 
                            ' character variable concatenation to store values, where as object uses the instance variable for each thread
                            ' Hence no thread safety is needed for object declared.so all the object declarations are declared at head code if any only as array.
                            'Apart from array objects everything else are created in the loop only.

                            If moInitInDecl.ContainsKey(sVar) Then
                                'Initialisation of array of objects with the initialiser given in the original code.  defect resolution 780
                                msLoopHeader = msLoopHeader + vbTab + vbTab + sThreadSafeVar + "(" + sLoopVar + ") = " + _
                                    "New " + CStr(moArrVarList(sVar)) + sParen + CStr(moInitInDecl(sVar)) + vbCrLf

                            Else
                                'Initialisation of array of objects
                                msLoopHeader = msLoopHeader + vbTab + vbTab + sThreadSafeVar + "(" + sLoopVar + ") = " + _
                                    "New " + CStr(moArrVarList(sVar)) + sParen + "{}" + vbCrLf
                            End If

                        End If

                        ' Redim is emitted even when the array was declared earlier. HandleRedim
                        ' returns the headcode line and fills sWork with the loop-header line.
                        If moUtils.IsBeginKeyword(sLine, "redim", mnOriLineNum) Then
                            sRedim = HandleRedim(sLine, sLoopVar, sWork)

                            If sRedim.Length > 0 Then
                                'redim one dim array to two dim array accumulators
                                msHeadcode = msHeadcode + vbTab + sRedim + vbCrLf
                                'update the line table
                                moUtils.UpdateLineTable(mnOriLineNum)
                                msLoopHeader = msLoopHeader + vbTab + vbTab + sWork
                            End If
                        End If



                    End If
                Next

                'dimension the non-array variables defined in this line
                For Each sVar In moNNumVarList.Keys
                    'get rid of parentheses just in case there is quotation mark 
                    sVar = moUtils.RemoveParentheses(sVar, False).Trim()
                    If InStr(sLine, " " + sVar + " ", CompareMethod.Text) > 0 OrElse InStr(sLine, " " + sVar + ",", CompareMethod.Text) > 0 _
                            OrElse InStr(sLine, "," + sVar + " ", CompareMethod.Text) > 0 OrElse InStr(sLine, "," + sVar + ",", CompareMethod.Text) > 0 Then
                        ' The duplicate check is case-insensitive and matches on "Dim name as ".
                        If InStr(msHeadcode, "Dim " + sVar + " as ", CompareMethod.Text) = 0 Then
                            'in head code, add all the other variables with the correct syntax
                            msHeadcode = msHeadcode + vbTab + "Dim " + sVar + " as " + CStr(moNNumVarList(sVar)) + vbCrLf
                            'update the line table
                            moUtils.UpdateLineTable(mnOriLineNum)
                        End If
                    End If
                Next

            Else
                'in case there are only one line declaration without "As"
                'add to headcode
                msHeadcode = msHeadcode + vbTab + sLine + vbCrLf
                'update the line table
                moUtils.UpdateLineTable(mnOriLineNum)
            End If

        Else

            ' add statement to headcode if the line contains a variable declaration
            If InStr(sLine, " as ", CompareMethod.Text) > 0 Then

                'add to head code
                msHeadcode = msHeadcode + vbTab + sLine + vbCrLf
                'update the line table
                moUtils.UpdateLineTable(mnOriLineNum)
            End If
        End If


    End Sub

    Private Function ParseAllExpressions(ByVal sInputFile As String, ByVal sVarName As String) As String
        '**Loop through all the expressions  in the equations and ones returned with indicator functions in pick up provide
        '**note that an expression can really be the last part of composite indicator functions that need to be invoked in the order given
        '** Calls   : FindAllExpressions, PickIndicatorExp, ParseBoolExp
        '*******************************************************
        Dim nIndex As Integer
        Dim nCount As Integer

        Dim sGSEntity As String
        Dim sInnerVal As String
        Dim asArray() As String
        'Parse all the remaining expressions
        If Not FindAllExpressions(sInputFile, sVarName) Then Return Nothing

        For nIndex = 0 To moExpList.Count - 1
            sGSEntity = CStr(moExpList.GetKey(nIndex))
            asArray = Nothing
            sInnerVal = CStr(moExpList(sGSEntity))
            'Handling for loops within loops , basically the last values will be compounded in the code
            If sInnerVal.IndexOf("|"c) <> -1 Then
                asArray = Split(sInnerVal, "|")
            End If

            If asArray Is Nothing Then
                sInputFile = PickIndicatorExp(sInnerVal, sInputFile, sGSEntity, sVarName)
                ' Any failure aborts the whole pass with Nothing.
                If sInputFile Is Nothing Then Return Nothing
            Else
                'Handling for loops within loops , basically the last values will be compounded in the code
                For nCount = 0 To asArray.Length - 1
                    sInnerVal = asArray(nCount)
                    sInputFile = PickIndicatorExp(sInnerVal, sInputFile, sGSEntity, sVarName)
                    If sInputFile Is Nothing Then Return Nothing
                Next

            End If

        Next

        'parse all the other relational expressions
        sInputFile = ParseBoolExp(sInputFile, sVarName, True)
        If sInputFile Is Nothing Then Return Nothing
        Return sInputFile

    End Function

    Private Function ProcessBooleanEquation(ByVal sInputFile As String, ByVal sLoopVar As String, ByVal sLeftVar As String) As String
        ' This method handles boolean equation if its right side contains relational expressions.
        ' If the right side of the equation contain BOOLEAN_XXX variable then it is converted to relational expression and
        ' processed in this method
        ' XXX = iif(GSPent >0 And GSPent<0, iif(GSODIn>0 and GSNomFrei>0,0.5,1.0), 999.0)

        Dim sParsedExp As String
        Dim sIIF As String = Nothing
        Dim sParam As String = Nothing
        Dim sBoolExp As String
        Dim sRelataion As String
        Dim sSubLoopVar As String = Nothing
        'Parse the equation on right side and return the boolean variable 
        sParsedExp = ParseBoolExp(sInputFile, sLoopVar, False)
        sBoolExp = sParsedExp.Trim()
        'Identify relational expressions
        If moRelaExp.ContainsKey(sBoolExp) Then
            ' mnEndLine is set to the current line only when no loop is open yet, so an open loop
            ' keeps its end line.
            If Not mbLoopFlag Then
                mbLoopFlag = True
                mnEndLine = mnOriLineNum
            End If
            'Changed to handle Iif /non-Iif relational expressions
            Dim sReExp As String
            sReExp = PreProcessRelWithIIF(CStr(moRelaExp(sBoolExp)), sBoolExp, sLoopVar, sParam)
            sRelataion = HandleRelaExpVars(sLoopVar, sReExp, sBoolExp, Nothing, Nothing, sSubLoopVar)

            ' sParam and sSubLoopVar start as Nothing. Each is emitted only if it is non-empty
            ' after the calls above, and they come before the assignment line.
            sIIF = sIIF + CStr(IIf(sParam Is Nothing OrElse sParam.Length = 0, "", vbTab + sParam))
            sIIF = sIIF + CStr(IIf(sSubLoopVar Is Nothing, "", vbTab + sSubLoopVar + vbCrLf))
            'set the left side of the equation to the boolean variable
            sIIF = sIIF + vbTab + TestVariable(sLeftVar, sLoopVar) + " = " + sRelataion + vbCrLf
            Return sIIF
        Else
            Return sInputFile
        End If


    End Function

    Private Function ParseBoolExp(ByVal sInputFile As String, ByVal sLoopVar As String, ByVal bSearch As Boolean) As String

        Dim nIndex As Integer
        Dim sWork As String
        Dim asArray() As String
        If bSearch Then
            If Not FindAllRelationalExp(sInputFile) Then Return Nothing
        Else
            ' This overwrites the shared msRelaExp with the single input, so a later search-mode
            ' call must rebuild it.
            msRelaExp = sInputFile & "|"
        End If
        asArray = Split(msRelaExp, "|")

        ' The last piece of the split is skipped, so msRelaExp must end with "|". For example
        ' "a>b|c<d|" splits into "a>b", "c<d" and "", and only the first two are processed.
        For nIndex = 0 To asArray.Length - 2
            sWork = asArray(nIndex).Trim()
            If sWork.Length > 0 Then

                sInputFile = PickIndicatorExp(sWork, sInputFile, Nothing, sLoopVar)
                If sInputFile Is Nothing Then Return Nothing
            End If
        Next

        'Return The processed expression
        Return sInputFile

    End Function

    Private Function PickIndicatorExp(ByVal sExpression As String, ByVal sInputFile As String, ByVal sKey As String, ByVal sVarName As String) As String
        '*To pick indicator expressions
        '*Calls              :    MoveLongestFnFront, RemoveOuterParentheses,IsBuiltInIndiFn, InvokeExpParser, ReplaceStringWith, ParseOperands
        '** Called By       :    ParseAllExpressions, ParseBoolExp
        '*Returns           :    sInputFile
        '*Modified         :    Invokes ParseOperands to get the operands if sKey is not nothing
        '                   :    for e.g. from loop exp:GSCLASS EQ /* A+ B = aplha + beta */"AAA" & iif(_btmp,"abc", "bcda"), To RunParser condition:
        '                   :    (INT GSCLASS EQ /* A+ B = aplha + beta */"AAA" & iif(_btmp,"abc", "bcda")) EQ 99
        '*******************************************************
        Dim asOperands() As String
        Dim bNotAdded As Boolean
        Dim nIndex As Integer
        Dim sExp As String
        Dim sOper As String = Nothing

        'If literal exist then move that on to sinputFile
        If sKey Is Nothing Then
            sInputFile = ParseRelationalOperands(sExpression, sInputFile, sVarName)
            Return sInputFile
        End If


        asOperands = ParseOperands(sExpression, sOper, False, sVarName, bNotAdded)
        ' bNotAdded receives the ParseOperands flag, and a False value aborts.
        If Not bNotAdded Then Return Nothing

        If asOperands Is Nothing Then
            ReDim asOperands(0)
            asOperands(0) = sExpression
        End If

        asOperands = CParserUtils.MoveLongestFnFront(asOperands)

        If asOperands Is Nothing Then Return Nothing

        For nIndex = 0 To asOperands.Length - 1

            'Remove Any Remaining parentheses in the Operands
            asOperands(nIndex) = CParserUtils.RemoveOuterParentheses(asOperands(nIndex), True)

            If IsBuiltInIndiFn(asOperands(nIndex)) Then

                'if looped from Parse all Exp then add the variable to barArrVarlist
                If sKey IsNot Nothing AndAlso Not moBarArrVarList.ContainsKey(sKey) Then
                    moBarArrVarList.Add(sKey, moVarList(sKey))
                End If

                ' moExpFunc is keyed by the expression with spaces removed, so "f(a, b)" and
                ' "f(a,b)" share one entry. A hit reuses the stored code instead of parsing the
                ' expression again.
                If Not moExpFunc.ContainsKey(asOperands(nIndex).Replace(" ", "")) Then

                    If Not InvokeExpParser(sInputFile, asOperands(nIndex), Nothing, sVarName, True) Then Return Nothing

                Else
                    sExp = CStr(moExpFunc(asOperands(nIndex).Replace(" ", "")))
                    sInputFile = CParserUtils.ReplaceStringWith(sInputFile, asOperands(nIndex), sExp, False)
                End If
            End If


        Next

        'Return The processed expression
        Return sInputFile

    End Function

    Private Function ParseOperands(ByVal sExp As String, ByRef sOPts As String, ByVal bWithBracket As Boolean, ByVal sLoopVar As String) As String()
        Dim bAdded As Boolean
        Dim sNewExp As String = Nothing
        ' The out flag and the rewritten expression are discarded by this overload.
        Return ParseOperands(sExp, sOPts, bWithBracket, sLoopVar, bAdded, sNewExp)
    End Function

    Private Function ParseOperands(ByVal sExp As String, ByRef sOPts As String, ByVal bWithBracket As Boolean, ByVal sLoopVar As String, ByRef sNewExp As String) As String()
        Dim bAdded As Boolean
        Return ParseOperands(sExp, sOPts, bWithBracket, sLoopVar, bAdded, sNewExp)
    End Function

End Class
