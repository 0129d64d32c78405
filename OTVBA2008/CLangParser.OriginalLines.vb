' Translates single lines of a user script into generated VB text. ParseOriLine is the entry
' point: it skips declarations, sends lines that start with a control keyword through
' IsSpecialHandle to the For/If/Do/Select/Case/Return handlers, and splits anything else at its
' first "=" into left and right sides. Output is appended to shared string fields (msCode,
' msLoopBody, msLoopHeader, msInnerLoopHeader, msHeadcode, msInitialization), and each append is
' paired with an UpdateLocalTables or UpdateTableFromCode call that records the source line
' number. The flags mbLoopFlag and mbstructLoop and the end line mnEndLine decide which field
' receives a line, and GetLargerOne lets mnEndLine only grow. TestVariable turns plain variable
' names into elements indexed by the loop variable. Option Compare Text makes plain string
' comparisons here, such as sTempVar <> sLoopVar, ignore case.
Option Compare Text
#Region "Imports directives"
#End Region

Partial Friend Class CLangParser

    ''' <summary>
    ''' One of the shared names (with msNumRec, msBar, msOpen, msHigh, msLow and msVol) that the
    ''' three-argument TestVariable joins into a pipe-delimited list.
    ''' </summary>
    Private msClose As String


    ''' <summary>
    ''' Emits a Next line. Any text after the keyword is rewritten through TestVariable. The line
    ''' then goes, indented by two tabs, to the loop body or the main code depending on mbLoopFlag,
    ''' and its source line number is recorded in the matching table.
    ''' </summary>
    Private Sub HandleNext(ByVal sLine As String, ByVal sVarName As String)
        Dim nSpacePos As Integer
        Dim sNum As String
        ' InStr is 1-based, so nSpacePos - 1 + 4 is the zero-based index just past "Next". For
        ' "Next i" this gives " i".
        nSpacePos = InStr(sLine, "Next", CompareMethod.Text)
        If nSpacePos > 0 Then
            sNum = sLine.Substring(nSpacePos - 1 + "Next".Length)
            ' The keyword argument is Nothing, so TestVariable searches for the bare variable text
            ' and replaces it with its formatted form.
            If sNum.Length > 0 Then sLine = TestVariable(sNum, sVarName, sLine, Nothing)
        End If
        If mbLoopFlag Then
            msLoopBody = msLoopBody & vbTab & vbTab & sLine & vbCrLf
            UpdateLocalTables(EnumLocalTables.LoopBody, mnOriLineNum)
        Else
            msCode = msCode & vbTab & vbTab & sLine & vbCrLf
            UpdateLocalTables(EnumLocalTables.MainCode, mnOriLineNum)
        End If
    End Sub
    ''' <summary>
    ''' Builds the generated code for a Return statement, or returns Nothing on error;
    ''' IsSpecialHandle turns Nothing into bError. Filter scripts and boolean functions only accept
    ''' literals or relational expressions registered in moRelaExp. Other scripts accept numbers,
    ''' single operands, or full expressions parsed through ParseOriExp and InvokeExpParser.
    ''' </summary>
    Private Function HandleReturn(ByVal sLine As String, ByVal sVarName As String, _
    ByVal sOriLine As String, ByVal sLoopVar As String) As String

        ' Arithmetic operators and the comma. An expression with none of them is treated as a
        ' single operand.
        Dim asDLRSigns() As Char = {"+"c, "-"c, "/"c, "*"c, ","c}

        Dim bHandleInfor As Boolean
        Dim bIsFnOnly As Boolean
        Dim nPos As Integer

        Dim sIIFExp, sIIFInit, sResult, sExp, sRelaExp, sCondition As String

        Dim nPercentile As Single
        Dim nTotal As Integer
        Dim nSpaceNum As Integer

        bHandleInfor = False
        sIIFExp = Nothing

        nTotal = moOriFile.Count
        ' Normalizes the source line so it can be used as a key into moOriFile.
        sOriLine = CParserUtils.ReformatString(sOriLine).Trim()

        ' A bare "Return" is passed through unchanged.
        If StrComp(sOriLine, "Return", CompareMethod.Text) = 0 Then Return sOriLine
        If moOriFile.ContainsKey(sOriLine) Then
            ' nSpaceNum is the number of entries in moOriFile minus the first pipe-separated field
            ' stored for this line. For 10 entries and a stored "10|..." it is 0, which sets
            ' bHandleInfor.
            nSpaceNum = nTotal - CInt((CStr(moOriFile(sOriLine)).Split("|"c)(0)))
            If (nSpaceNum < 1) Then bHandleInfor = True
        End If

        nPos = InStr(sLine, "Return", CompareMethod.Text)
        If nPos > 0 Then
            ' Takes everything after the keyword: "Return x" gives " x", then "x" after Trim.
            sExp = sLine.Substring(nPos + "Return".Length - 1)
            sExp = sExp.Trim()

            ' Filter scripts and boolean functions may only return literals or relational
            ' expressions; anything else leaves sIIFExp as Nothing.
            If mnScriptType = AlbeTix.enumVBAScriptType.vbaFilter OrElse mbBoolFn Then
                If IsNumeric(sExp) OrElse StrComp(sExp, "True", CompareMethod.Text) = 0 _
                  OrElse StrComp(sExp, "False", CompareMethod.Text) = 0 Then

                    ' A filter returns a literal line as written. A boolean function formats it as
                    ' its return value.
                    If mnScriptType = AlbeTix.enumVBAScriptType.vbaFilter Then Return sLine
                    If mbBoolFn Then
                        Return ReturnVarFormat(sExp, sLoopVar, True)
                    End If
                End If

                If moRelaExp.ContainsKey(sExp.Trim()) Then
                    sExp = sExp.Trim()
                    ' IIF calls inside the relation are first moved into temp arrays; their
                    ' assignments collect in sIIFInit ahead of the relation code.
                    sRelaExp = PreProcessRelWithIIF(CStr(moRelaExp(sExp)), sExp, sLoopVar, sIIFInit)
                    sResult = HandleRelaExpVars(sLoopVar, sRelaExp, sExp, Nothing, Nothing, sCondition)
                    If sResult Is Nothing Then Return Nothing
                    If mnScriptType = AlbeTix.enumVBAScriptType.vbaFilter Then
                        ' A filter stores the relation in a new Boolean temp, declared in the head
                        ' code, and returns that temp. mnNewLineNumbCounter counts the added head
                        ' line.
                        sExp = CParserUtils.TempVarName(mnVarNum, False, False, True)
                        msHeadcode = msHeadcode & vbTab & "Dim " & sExp & " As Boolean" & vbCrLf
                        mnNewLineNumbCounter = mnNewLineNumbCounter + 1
                    End If
                    sIIFExp = sIIFExp & vbTab & sIIFInit
                    ' sCondition is added as its own line only when HandleRelaExpVars produced
                    ' one.
                    sIIFExp = sIIFExp & CStr(IIf(sCondition Is Nothing, "", vbTab & sCondition & vbCrLf))

                    If mnScriptType = AlbeTix.enumVBAScriptType.vbaFilter Then
                        sIIFExp = sIIFExp & vbTab & sExp & " = " & sResult & vbCrLf
                        sIIFExp = sIIFExp & vbTab & "Return " & sExp & vbCrLf
                    ElseIf mbBoolFn Then
                        sIIFExp = sIIFExp & vbTab & ReturnVarFormat(sResult, sLoopVar, True)
                    End If
                End If
                Return sIIFExp
            End If


            If IsNumeric(sExp) Then ' For Indicator or Sub
                sIIFExp = ReturnVarFormat(sExp, sLoopVar, True)
                Return sIIFExp
            End If

            ' A single operand. A bare boolean test is rejected unless it is an IIF call;
            ' otherwise any code cached for it in moTempCode is placed before the formatted return
            ' value.
            If sExp.IndexOfAny(asDLRSigns) = -1 Then
                If Not sExp.Trim.ToLower.StartsWith("iif") AndAlso CParserUtils.IsBoolExp(sExp) Then
                    moUtils.AddToErrors(sOriLine, "Boolean expressions are not allowed here", mnLineCounter)
                    Return Nothing
                End If
                sIIFExp = sIIFExp & vbTab & CStr(moTempCode(sExp)) & vbCrLf
                sExp = ParseOriExp(sExp, sLoopVar, sResult)
                sExp = FormatVariable(sExp, sLoopVar, Nothing, Nothing, False, True)
                sIIFExp = sIIFExp & ReturnVarFormat(sExp, sLoopVar, True)
                Return sIIFExp
            End If

            ' Re-reads the expression from the normalized source line. Right drops "Return" plus
            ' one more character, so "Return a+b" (10 characters) keeps the last 3, "a+b".
            sExp = Right(sOriLine, sOriLine.Length - "Return".Length - 1)

            If InStr(sExp, "iif", CompareMethod.Text) > 0 Then
                ' HandleBarValues yields the If header that wraps the output. It is closed with
                ' "End IF" further down.
                sCondition = HandleBarValues(sExp, sVarName).Trim()
                If sCondition Is Nothing Then Return Nothing
                sExp = PreProcessRelWithIIF(sExp, sExp, sLoopVar, sIIFInit)
            End If

            sExp = ParseOriExp(sExp, sVarName, sResult)
            If sExp Is Nothing Then Return Nothing

            bIsFnOnly = False
            ' When InvokeExpParser fails, sIIFExp stays Nothing and the caller reports an error.
            If InvokeExpParser(sExp, sExp, , sVarName, bIsFnOnly) Then
                sExp = sExp.Trim()
                ' Order of the output: code from any built-in function call, then the code cached
                ' for the parsed expression, then the formatted return value.
                sIIFExp = vbTab & CStr(IIf(sResult Is Nothing, "", sResult & vbCrLf)) & vbTab & CStr(moTempCode(sExp)) & vbCrLf
                sIIFExp = sIIFExp & ReturnVarFormat(sExp, sLoopVar)
                If (sCondition Is Nothing OrElse sCondition.Length = 0) Then
                    sIIFExp = vbTab & sIIFInit & vbTab & vbTab & sIIFExp & vbCrLf & vbCrLf
                Else
                    ' With a bar condition, the IIF assignments and the return are nested inside
                    ' the condition's If block.
                    sIIFExp = sCondition & vbCrLf & vbTab & sIIFInit & vbTab & vbTab _
                        & sIIFExp & vbCrLf & vbTab & "End IF" & vbCrLf
                End If
            End If
        End If

        Return sIIFExp
    End Function

    ''' <summary>
    ''' Replaces each outermost IIF call in every pipe-separated part of sRelaStr with a new temp
    ''' array. Each array is declared in msHeadcode and assigned from HandleIIF through sAssign.
    ''' sOriExp receives the same replacements. Returns Nothing when an IIF has no closing bracket.
    ''' </summary>
    Private Function PreProcessRelWithIIF(ByVal sRelaStr As String, ByRef sOriExp As String, _
                            ByVal sLoopVar As String, ByRef sAssign As String) As String
        Dim sCur, aTemp(0) As String, nPos() As Integer
        Dim bIsInerIIF As Boolean
        Dim nBP, nStart, nEnd, nClose, nCounter As Integer
        Dim sPart, sSingle, sIIF, sVarName As String
        aTemp = sRelaStr.Split("|"c)

        For nCounter = 0 To aTemp.Length - 1
            sSingle = ""
            nStart = 1
            sCur = aTemp(nCounter).Trim()

            ' The leading space lets InStrFn see a delimiter before an IIF that opens the part.
            If sCur.ToUpper.StartsWith("IIF") Then sCur = " " & sCur ' To specifically handle initial case
            nPos = CParserUtils.InStrFn(sCur, "IIF", New String() {" ", "(", ","}, New String() {"("})

            ' A part with no IIF is left as it is.
            If nPos Is Nothing Then Continue For
            nBP = nPos(0)
            For i As Integer = 0 To nPos.Length - 1
                ' InStr is 1-based, so nEnd is the zero-based index of the "I". nStart = nEnd + 3
                ' then points at the "(" handed to FindClosingPosition.
                nEnd = InStr(nStart, sCur, "IIF(", CompareMethod.Text) - 1 ' minus 1 to find left bracket
                If nEnd <> -1 Then
                    nStart = nEnd + 3
                    nClose = CParserUtils.FindClosingPosition(sCur, nStart)
                    If nClose = -1 Then
                        moUtils.AddToErrors(sOriExp, "Missing closing "")""", mnOriLineNum)
                        Return Nothing
                    End If
                    ' nBP holds the closing bracket of the last outer IIF. A call found before it
                    ' is nested and stays inside the outer call's text. For "IIF(a>b,
                    ' IIF(c>d,1,2), 3)", only the first call is replaced.
                    If nPos(i) >= nBP Then
                        bIsInerIIF = False
                        nBP = nClose
                    Else
                        bIsInerIIF = True
                    End If

                    If Not bIsInerIIF Then
                        sPart = sCur.Substring(nEnd, nClose - nEnd + 1).Trim()
                        sSingle = HandleIIF(sPart, sLoopVar, sPart)
                        sVarName = CParserUtils.TempArrayVarName(mnVarNum, False)
                        ' One Single per record, with upper bound msNumRec-1. The declaration
                        ' counts as one more head line.
                        msHeadcode &= vbTab & "Dim " & sVarName & "(" & msNumRec & "-1) As Single" & vbCrLf
                        mnNewLineNumbCounter = mnNewLineNumbCounter + 1
                        sAssign &= vbTab & TestVariable(sVarName, sLoopVar) & " = " & sSingle & vbCrLf
                        ' Replacements are made on sRelaStr and sOriExp, never on sCur, so the
                        ' positions already found in sCur stay valid for the rest of the loop.
                        sRelaStr = sRelaStr.Replace(sPart, sVarName) ' Replace substr with temp var in order to give to TESTRelation and Invoke Exp Parser
                        sOriExp = sOriExp.Replace(sPart, sVarName)
                    End If
                    nStart = nPos(i) + 4
                End If
            Next
        Next

        Return sRelaStr.Trim()
    End Function

    ''' <summary>
    ''' Joins the code cached in moTempCode for each trimmed name that has an entry. Returns Nothing
    ''' when no name matches.
    ''' </summary>
    Private Function CheckInternalVars(ByVal asVars() As String) As String
        Dim nCounter As Integer
        Dim sCode As String

        sCode = Nothing
        For nCounter = 0 To asVars.Length - 1
            Dim sCur As String
            sCur = asVars(nCounter).Trim()
            If moTempCode.ContainsKey(sCur) Then sCode = sCode & CStr(moTempCode(sCur))
        Next
        Return sCode
    End Function
    ''' <summary>
    ''' Returns the trimmed text unchanged when it contains none of the operators in manOpts.
    ''' Otherwise it splits the text into operands, and sReverseExp (which starts with its outer
    ''' parentheses still on) may be rewritten through ParseOperands. It is then converted by
    ''' moUtils.ReverseBack and passed through InvokeExpParser. Returns Nothing when ParseOperands
    ''' reports the expression invalid.
    ''' </summary>
    Private Function HandlePartExp(ByVal sExp As String, _
                    ByVal sLoopVar As String, ByRef bValidExp As Boolean) As String

        Dim asVarList() As String
        Dim sReverseExp As String
        Dim nReturn As Integer
        nReturn = 0
        sExp = sExp.Trim()
        sReverseExp = sExp

        If sExp.IndexOfAny(manOpts) = -1 Then Return sExp
        sExp = CParserUtils.RemoveOuterParentheses(sExp)

        asVarList = ParseOperands(sExp, Nothing, True, sLoopVar, bValidExp, sReverseExp)
        If Not bValidExp Then Return Nothing

        sReverseExp = moUtils.ReverseBack(sReverseExp)

        InvokeExpParser(sReverseExp, sReverseExp, Nothing, sLoopVar)

        Return sReverseExp
    End Function

    ''' <summary>
    ''' Passes the trimmed expression to HandleIIF as both the input and the original text.
    ''' </summary>
    Private Function HandleIIFReturn(ByVal sExp As String, _
                    ByVal sLoopVar As String) As String
        Dim sResult As String
        sExp = sExp.Trim()
        sResult = HandleIIF(sExp, sLoopVar, sExp)
        Return sResult
    End Function

    ''' <summary>
    ''' Returns the expression, or Nothing on failure. For every operand that IsBuiltInIndiFn
    ''' recognizes, InvokeExpParser generates its code, and sResult receives the moTempCode entry
    ''' keyed by the operator name it reports. Text without operands is returned unchanged.
    ''' </summary>
    Private Function ParseOriExp(ByVal sOriExp As String, ByVal sLoopVar As String, _
                                    ByRef sResult As String) As String
        Dim asVars() As String
        Dim nCounter As Integer
        Dim sOperator As String

        sOriExp = sOriExp.Trim()
        asVars = ParseOperands(sOriExp, Nothing, False, sLoopVar)

        If asVars Is Nothing Then Return sOriExp
        ' The operand list is reordered before the built-in calls are handled; Nothing from the
        ' reorder ends the parse.
        asVars = CParserUtils.MoveLongestFnFront(asVars)
        If asVars Is Nothing Then Return Nothing

        For nCounter = 0 To asVars.Length - 1
            If asVars(nCounter).Length > 0 AndAlso IsBuiltInIndiFn(asVars(nCounter)) Then
                If Not InvokeExpParser(sOriExp, asVars(nCounter), sOperator, sLoopVar, True) Then _
                Return Nothing
                sResult = CStr(moTempCode(sOperator))
            End If
        Next
        Return sOriExp
    End Function

    ''' <summary>
    ''' Converts one source line into generated code. Returns "" for empty lines, subroutine calls
    ''' and declarations, the keyword handler's result for control lines, and Nothing with bError
    ''' set on failure. Lines without "=" are expressions. Lines with "=" become string assignments
    ''' when "&amp;" appears anywhere, relational assignments when bRela is set, and arithmetic
    ''' assignments otherwise.
    ''' </summary>
    Private Function ParseOriLine(ByVal sLine As String, _
                                  ByVal sVarName As String, ByVal bRela As Boolean, _
                                  ByRef bError As Boolean) As String
        Dim sResult As String
        Dim astrVar() As String
        Dim sLHS, sRHS As String
        Dim nPos As Integer
        Dim bNeedExpand, bArrayCopy, bOutterMostFn, bBarHandled As Boolean

        Dim sBarString, sOriStr, sReverseLine As String

        Dim sMachXXXX = ""

        sResult = ""

        If sLine = "" Then Return ""
        If CheckSubRoutines(sLine) Then Return "" ' Handles cases that can be called in subroutines

        ' A line starting with the word "Dim" or "ReDim", compared without case, is treated as a
        ' declaration and produces no code here.
        If moUtils.IsBeginKeyword(sLine, "Dim", mnOriLineNum) OrElse moUtils.IsBeginKeyword(sLine, "ReDim", mnOriLineNum) Then
            ParseVarDecl(sLine, sVarName)
            Return ""
        End If
        ' The raw line is kept for the keyword handlers, before outer parentheses are stripped and
        ' spacing is reformatted.
        sReverseLine = sLine
        sLine = CParserUtils.RemoveOuterParentheses(sLine)
        sLine = CParserUtils.ReformatString(sLine)
        ' Only the first "=" splits the line; any later "=" stays in the right side.
        nPos = sLine.IndexOf("="c)  ' Added 9/1 Bug fixing
        If IsSpecialHandle(sLine, sVarName, nPos, sReverseLine, sMachXXXX, bError) Then _
        Return sMachXXXX

        If nPos = -1 Then
            sRHS = HandleOriExpressions(sLine, sVarName, sBarString, bBarHandled)
            If sRHS Is Nothing Then
                bError = True
                Return Nothing
            End If

            ' A "[" marks a bar reference. Its set-up code goes into the loop body inside a
            ' structured loop, and into the loop header otherwise.
            If sRHS.IndexOf("[") <> -1 Then
                sRHS = HandleStandAloneBarVar(sLine, sVarName, sOriStr, sRHS)

                If mbstructLoop Then
                    If sBarString IsNot Nothing Then
                        msLoopBody &= vbTab & sBarString & vbCrLf & vbTab & _
                                     CStr(IIf(sOriStr Is Nothing, "", sOriStr))

                    Else
                        msLoopBody &= vbTab & CStr(IIf(sOriStr Is Nothing, "", sOriStr))
                    End If
                    UpdateTableFromCode(EnumLocalTables.LoopBody, mnOriLineNum, sOriStr)
                Else
                    msLoopHeader &= CStr(IIf(sOriStr Is Nothing, "", sOriStr))
                    UpdateTableFromCode(EnumLocalTables.LoopHeader, mnOriLineNum, sOriStr)
                End If

            End If
            Return sRHS
        End If

        sLHS = sLine.Substring(0, nPos)
        sRHS = sLine.Substring(nPos + 1)
        ' The "&" test covers the whole line, so an "&" on either side makes it a string
        ' assignment. sOriStr = "&" tells ProcessArgumnets to use string mode.
        If sLine.IndexOf("&"c) <> -1 Then
            'Handles string expression, no brackets for string expression
            astrVar = ParseStringExp(sRHS, sLHS, sVarName)
            If astrVar Is Nothing Then
                bError = True
                Return Nothing
            End If
            sOriStr = "&"
        Else
            ' last four parameters added for parsing a part of a big math expression
            If bRela Then  ' relationship expression
                sLHS = HandleOriExpressions(sLHS, sVarName, sBarString, False)
                If sLHS Is Nothing Then
                    bError = True
                    Return Nothing
                End If
                ' A temp array name without the loop-variable index refers to the whole array, so
                ' FormatVariable adds the index.
                If sLHS.StartsWith("_NAArrVar") AndAlso sLHS.IndexOf("(_NALoopVar") = -1 Then
                    sLHS = FormatVariable(sLHS, sVarName)
                    bArrayCopy = False
                End If

                sRHS = HandleOriExpressions(sRHS, sVarName, sBarString, bBarHandled)
                If sRHS Is Nothing Then
                    bError = True
                    Return Nothing
                End If

                If sRHS.StartsWith("_NAArrVar") AndAlso sRHS.IndexOf("(_NALoopVar") = -1 Then
                    sRHS = FormatVariable(sRHS, sVarName)
                    bArrayCopy = bArrayCopy Or bNeedExpand
                End If

                ' CopyArray is used only when bArrayCopy is set; otherwise a plain assignment is
                ' written.
                If bArrayCopy Then
                    sResult = moUtils.CopyArray(sLHS, sRHS)
                Else
                    sResult = sLHS & " = " & sRHS
                End If

                'Start of Add 9/1 Bug fixing
                If sBarString IsNot Nothing Then
                    ' Set-up code from the right side switches to loop mode only when the right
                    ' side uses the loop variable; mnEndLine is pushed to at least this line.
                    ' Wrappable set-up code goes to the main code, and other set-up code goes to
                    ' the inner loop header.
                    If sRHS.IndexOf("_NALoopVar") <> -1 Then
                        mbLoopFlag = True
                        mnEndLine = GetLargerOne(mnLineCounter)
                        If bBarHandled Then
                            msCode = msCode & sBarString
                            UpdateTableFromCode(EnumLocalTables.MainCode, mnOriLineNum, sBarString)
                        Else
                            msInnerLoopHeader = msInnerLoopHeader & sBarString
                            UpdateTableFromCode(EnumLocalTables.InnerLoop, mnOriLineNum, sBarString & vbCrLf)
                        End If
                    End If
                Else
                    If bBarHandled Then
                        mbLoopFlag = True
                        mnEndLine = GetLargerOne(mnLineCounter)
                    End If
                End If
                'End of Add 9/1 Bug fixing

                If sLine.IndexOf("[") <> -1 Then
                    ' HandleRelaBars wraps the relation for the bar reference, and its set-up line
                    ' goes to the loop header.
                    sResult = HandleRelaBars(sLine, sVarName, sOriStr, sResult)
                    msLoopHeader = msLoopHeader & vbTab & vbTab & sOriStr & vbCrLf
                    UpdateTableFromCode(EnumLocalTables.LoopHeader, mnOriLineNum, sOriStr & vbCrLf)
                End If
                Return sResult.Trim
            End If

            ' Arithmetic path: built-in calls are expanded, letter shorthands are replaced, and
            ' the result is split into operands for ProcessArgumnets.
            sRHS = ParseOriExp(sRHS, sVarName, Nothing)
            If sRHS Is Nothing Then
                bError = True
                Return Nothing
            End If
            sRHS = sRHS.Trim()
            sResult = CleanExpression(sRHS, True).Trim
            astrVar = ParseOperands(sResult, sOriStr, True, sVarName)
        End If

        ' last 4 parameters added for parsing a part of a big math expression
        sResult = ProcessArgumnets(astrVar, sOriStr, bOutterMostFn, sVarName, sLHS, sRHS, sBarString, False).Trim
        If sResult Is Nothing Then bOutterMostFn = False
        sResult = vbTab & vbTab & sBarString & sResult

        If sLine.IndexOf("[") <> -1 Then
            ' A bar reference wraps the generated statement in the If header from HandleBarValues,
            ' closed with "End If".
            sOriStr = HandleBarValues(sLine, sVarName)
            sResult = sOriStr & vbTab & vbTab & vbTab & _
                        sResult & vbCrLf & vbTab & vbTab & "End If"
        End If
        ParseOriLine = sResult
    End Function

    ''' <summary>
    ''' Returns a numeric or literal value directly, with "!" appended when the helper flags it as a
    ''' high number; in that case svarInit and bWrappable are left as they were. Otherwise it
    ''' expands built-in calls, replaces letter shorthands, and hands the text to ParseExpression.
    ''' That call fills svarInit with set-up code and bWrappable. Nothing or "" from ParseExpression
    ''' is passed back as it is.
    ''' </summary>
    Private Function HandleOriExpressions(ByVal sExp As String, _
                ByVal sLoopVar As String, ByRef svarInit As String, ByRef bWrappable As Boolean) As String
        sExp = CParserUtils.RemoveOuterParentheses(sExp)

        Dim bIsHighNum As Boolean

        If CParserUtils.IsNumericOrLiteral(sExp, False, bIsHighNum) Then ' Added 9/1 Bug fixing
            If bIsHighNum Then sExp = sExp.Trim & "!"
            Return sExp
        End If

        Dim sResult As String
        sExp = ParseOriExp(sExp, sLoopVar, Nothing)
        If sExp Is Nothing Then Return Nothing
        sExp = sExp.Trim()

        sResult = sExp.Trim()

        sExp = CleanExpression(sExp, True).Trim()

        sExp = ParseExpression(sExp, sLoopVar, svarInit, bWrappable)
        If sExp IsNot Nothing Then sExp = sExp.Trim
        If sExp Is Nothing OrElse sExp.Length = 0 Then Return sExp

        sResult = sExp
        Return sResult
    End Function

    ''' <summary>
    ''' When moInitInDecl holds an initializer for sKey, appends "sKey(sVarName) = expr" to
    ''' msInitialization after WrapEquation; the last WrapEquation flag is the reverse of
    ''' mbStopType. Without an entry, nothing is emitted.
    ''' </summary>
    Private Sub InitVars(ByVal sVarName As String, ByVal sKey As String)
        Dim sCurEquation As String
        Dim sResult As String

        If moInitInDecl.ContainsKey(sKey) Then
            sResult = CStr(moInitInDecl(sKey))
            sResult = CleanExpression(sResult, True)
            sResult = ParseExpression(sResult, sVarName)
            sCurEquation = sKey & "(" & sVarName & ") = " & sResult
            If mbStopType Then
                sCurEquation = WrapEquation(sCurEquation, sVarName, True, False, False)
            Else
                sCurEquation = WrapEquation(sCurEquation, sVarName, True, False, True)
            End If

            msInitialization &= sCurEquation
            UpdateTableFromCode(EnumLocalTables.InitTable, mnOriLineNum, sCurEquation)
        End If
    End Sub


    ''' <summary>
    ''' Dispatches on the first keyword of the line and returns True when a handler took it; its
    ''' output goes to sResult and failures to bError. Block openers look up their closing line,
    ''' raise mnEndLine with GetLargerOne, and turn on both loop flags while the current line is
    ''' before that end. Closers (Loop, Next, End) turn mbstructLoop off.
    ''' </summary>
    Private Function IsSpecialHandle(ByVal sLine As String, ByVal sVarName As String, _
                ByVal nPos As Integer, ByVal sOriLine As String, _
                ByRef sResult As String, ByRef bError As Boolean) As Boolean

        Dim sTemp As String
        sLine = sLine.Trim()
        Dim nTemp As Integer

        If moUtils.IsBeginKeyword(sLine, "for", mnOriLineNum) Then
            nTemp = moUtils.GetEndLineForInequation("for", sOriLine, mnLineCounter, sVarName, mnOriLineNum)
            mnEndLine = GetLargerOne(nTemp)
            If mnLineCounter < mnEndLine Then
                mbLoopFlag = True
                mbstructLoop = True
            End If
            If Not HandleFor(sLine, sVarName) Then bError = True
            sResult = " "
            Return True
        End If

        If moUtils.IsBeginKeyword(sLine, "If", mnOriLineNum) Then
            nTemp = moUtils.GetEndLineForInequation("if", sOriLine, mnLineCounter, sVarName, mnOriLineNum)
            mnEndLine = GetLargerOne(nTemp)
            ' If uses <= where the other openers use <, so an If ending on its own line still
            ' turns on the flags.
            If mnLineCounter <= mnEndLine Then
                mbLoopFlag = True
                mbstructLoop = True
            End If

            sResult = HandleIf(sLine, sVarName)
            If sResult Is Nothing Then bError = True

            ' When the If ends on this same line, mbstructLoop is cleared again if StrComp ranks
            ' the line after " Then ", while mbLoopFlag stays set.
            If mnLineCounter = mnEndLine AndAlso StrComp(sLine, " Then ", CompareMethod.Text) > 0 Then
                mbstructLoop = False  ' This line is to exclude single-line if condition

            End If

            Return True
        End If

        If moUtils.IsBeginKeyword(sLine, "do", mnOriLineNum) Then
            nTemp = moUtils.GetEndLineForInequation("do", sOriLine, mnLineCounter, sVarName, mnOriLineNum)
            mnEndLine = GetLargerOne(nTemp)
            If mnLineCounter < mnEndLine Then
                mbLoopFlag = True
                mbstructLoop = True
            End If

            sResult = HandleDo(sLine, sVarName)
            If sResult Is Nothing Then bError = True
            Return True
        End If

        If moUtils.IsBeginKeyword(sLine, "While", mnOriLineNum) Then

            nTemp = moUtils.GetEndLineForInequation("While", sOriLine, mnLineCounter, sVarName, mnOriLineNum)
            mnEndLine = GetLargerOne(nTemp)

            If mnLineCounter < mnEndLine Then
                mbLoopFlag = True
                mbstructLoop = True
            End If

            sResult = HandleWhile(sLine, sVarName)
            If sResult Is Nothing Then bError = True
            Return True
        End If

        If moUtils.IsBeginKeyword(sLine, "loop", mnOriLineNum) Then
            sResult = HandleLoop(sLine, sVarName)
            mbstructLoop = False ' Place into Section where mbLoop is set to be false
            Return True
        End If

        If moUtils.IsBeginKeyword(sLine, "Next", mnOriLineNum) Then
            HandleNext(sLine, sVarName)
            mbstructLoop = False ' Place into Section where mbLoop is set to be false
            sResult = "  "
            Return True
        End If

        If moUtils.IsBeginKeyword(sLine, "Else If", mnOriLineNum) _
        OrElse moUtils.IsBeginKeyword(sLine, "ElseIf", mnOriLineNum) Then
            sResult = HandleIf(sLine, sVarName)
            Return True
        End If

        If moUtils.IsBeginKeyword(sLine, "IIF", mnOriLineNum) Then
            sResult = HandleIIF(sLine, sVarName, sOriLine)
            If sResult Is Nothing Then bError = True
            Return True
        End If

        If moUtils.IsBeginKeyword(sLine, "End", mnOriLineNum) Then
            ' Start of manipulating parsing repeated condition
            If mbRepeatCondition Then
                ' A stored repeated condition is put in front of the End line once and then
                ' cleared.
                sLine = msRepeatedCondition & sLine
                msRepeatedCondition = Nothing
                mbRepeatCondition = False
            End If

            sResult = sLine & vbCrLf
            mbstructLoop = False
            Return True
        End If

        If moUtils.IsBeginKeyword(sLine, "Select", mnOriLineNum) Then
            nTemp = moUtils.GetEndLineForInequation("Select", sOriLine, mnLineCounter, sVarName, mnOriLineNum)
            mnEndLine = GetLargerOne(nTemp)
            If mnLineCounter < mnEndLine Then
                mbLoopFlag = True
                mbstructLoop = True
            End If

            sResult = HandleSelect(sLine, sVarName, sOriLine)
            If sResult Is Nothing Then bError = True
            Return True
        End If


        If moUtils.IsBeginKeyword(sLine, "Case", mnOriLineNum) Then
            sResult = HandleCase(sLine, sVarName, sOriLine)
            If sResult Is Nothing Then bError = True
            Return True
        End If


        If moUtils.IsBeginKeyword(sLine, "Return", mnOriLineNum) Then ' Handling subroutines return
            mnEndLine = GetLargerOne(mnLineCounter)
            ' Outside a loop, mbLoopFlag is set only while HandleReturn runs. The result is then
            ' wrapped and, when mbHasReturn is set, followed by a return of msReturnVarName.
            ' Inside a loop the text is returned unwrapped.
            If mbLoopFlag = False Then
                mbLoopFlag = True
                sResult = HandleReturn(sLine, sVarName, sOriLine, sVarName)
                If sResult Is Nothing Then
                    bError = True
                    Return True
                End If
                sResult = WrapEquation(sResult, sVarName, True, False, False)
                If mbHasReturn Then sResult &= "Return " & msReturnVarName & vbCrLf
                mbLoopFlag = False
            Else
                sResult = HandleReturn(sLine, sVarName, sOriLine, sVarName)
                If sResult Is Nothing Then
                    bError = True
                    Return True
                End If
            End If
            Return True
        End If

        ' The added space lets a bare "Exit" match as a keyword. TrimStart.Substring(4) is the
        ' text after "Exit", so "Exit" becomes "Exit Sub" and "Exit For" stays as written.
        If moUtils.IsBeginKeyword(sLine & " ", "Exit", mnOriLineNum) Then
            If sLine.TrimStart.Substring(4).TrimStart = "" Then
                sResult = sLine & " Sub" & vbCrLf
            Else
                sResult = sLine
            End If
            Return True
        End If

        If SpecialHandler(sLine, sVarName, sOriLine) Then
            ' A handled line gives a blank, non-Nothing result and no bError.
            sResult = "  "
            Return True
        End If

        ' This expression is False whatever nPos is, so every other line falls back to expression
        ' or assignment parsing in ParseOriLine.
        Return nPos = -1 AndAlso False
    End Function

    ''' <summary>
    ''' Returns the larger of nNum and mnEndLine. With mnEndLine 12 and nNum 8 it returns 12, so end
    ''' lines set through it never shrink.
    ''' </summary>
    Private Function GetLargerOne(ByVal nNum As Integer) As Integer
        Return IIf(nNum > mnEndLine, nNum, mnEndLine)
    End Function


    ''' <summary>
    ''' Rewrites the occurrence of sKeyWord followed by sVar inside sOri and returns the new line;
    ''' empty sVar returns sOri unchanged. A bar number leaves the line untouched. Any other
    ''' non-number is replaced by its FormatVariable form. A number flagged by IsNumber gets a "!"
    ''' suffix before it is put back.
    ''' </summary>
    Private Function TestVariable(ByVal sVar As String, ByVal sLoopVar As String, _
                ByVal sOri As String, ByVal sKeyWord As String) As String

        Dim bIsNum, bIsHighNum As Boolean
        If sVar Is Nothing OrElse sVar.Length = 0 Then Return sOri
        If Not CParserUtils.IsNumber(sVar, bIsNum) Then
            Dim bNum As Boolean
            Dim sNum As String
            Dim sTemp As String

            sNum = GetBarNum(sVar, bNum, sLoopVar)
            If bNum Then Return sOri

            If sNum Is Nothing Then
                sTemp = FormatVariable(sVar, sLoopVar)
                sOri = CParserUtils.ReplaceStringWith(sOri, sKeyWord & sVar, " " & sKeyWord & " " & sTemp)
            Else
                sTemp = FormatVariable(sVar, sLoopVar)
                sOri = CParserUtils.ReplaceStringWith(sOri, sKeyWord & sVar, " " & sKeyWord & " " & sTemp)
            End If

        Else
            If bIsNum Then
                sVar = sVar.Trim & "!"
            End If

            sOri = CParserUtils.ReplaceStringWith(sOri, sKeyWord & sVar, "  " & sKeyWord & " " & sVar)

        End If

        Return sOri
    End Function
    ''' <summary>
    ''' Passes Nothing as the original text, so error messages quote sVar itself.
    ''' </summary>
    Private Function TestVariable(ByVal sVar As String, ByVal sLoopVar As String) As String
        Return TestVariable(sVar, sLoopVar, Nothing)
    End Function
    ''' <summary>
    ''' Returns sVar indexed by the loop variable, sVar unchanged, or Nothing after logging an
    ''' undefined-variable error. With loop variable "i": "x" becomes "x(i) ", "x)" becomes "x(i))
    ''' ", "(x)" becomes "(x(i))", and "a(3)" is returned as is. True/False, numbers, the loop
    ''' variable itself, parameters, ignored names and names in moNNumVarList are not indexed.
    ''' </summary>
    Private Function TestVariable(ByVal sVar As String, ByVal sLoopVar As String, ByVal sOriVar As String) As String
        Dim sTemp, sNum, sArra, aSpeVars, sTempVar As String

        aSpeVars = "|" & msNumRec & "|" & msBar & "|" & msClose & _
        "|" & msOpen & "|" & msHigh & "|" & msLow & "|" & msVol & "|"

        If sVar Is Nothing OrElse sVar.Length = 0 Then Return Nothing

        sVar = sVar.Trim()

        sTempVar = sVar
        sTempVar = CParserUtils.RemoveOuterParentheses(sTempVar, False)
        If StrComp(sTempVar, "True", CompareMethod.Text) = 0 OrElse StrComp(sTempVar, "False", CompareMethod.Text) = 0 Then Return sVar
        If sVar <> "" AndAlso Not CParserUtils.IsNumber(sTempVar) AndAlso sTempVar <> sLoopVar _
        AndAlso Not IsParameter(sTempVar) Then
            Dim nPoi, nLeftBra As Integer
            nPoi = sVar.IndexOf(")")
            ' With ")" but no "(", the text from the ")" onward is kept in sArra and appended
            ' after the index.
            If sVar.IndexOf("(") = -1 AndAlso nPoi <> -1 Then
                sArra = Right(sVar, sVar.Length - nPoi).Trim
                sVar = sVar.Substring(0, nPoi)
                sTempVar = sVar.Trim()
            Else
                nPoi = sVar.IndexOf("(")
                If nPoi <> -1 AndAlso sVar(0) <> "("c Then
                    sTempVar = Left(sVar, nPoi)
                    nLeftBra = CParserUtils.FindClosingPosition(sVar, nPoi)
                    ' A name already followed by a matched bracket is an indexed or called
                    ' expression and is left as it is.
                    If nLeftBra <> nPoi AndAlso nLeftBra > 0 Then
                        Return sVar
                    End If
                ElseIf nPoi = 0 Then
                    If Not moUtils.IsValidOperand(sTempVar, False, mnOriLineNum) Then Return sVar
                    sTemp = sTempVar & "(" & sLoopVar & ")"
                    sVar = CParserUtils.ReplaceStringWith(sVar, sTempVar, sTemp).Trim
                    Return sVar
                End If
            End If
            If moUtils.IsInArrayList(moIgnoreList, sTempVar) Then Return sVar
            Dim bIsHighNum As Boolean
            If CParserUtils.IsNumericOrLiteral(sTempVar, False, bIsHighNum) Then
                If bIsHighNum Then
                    sNum = sTempVar.Trim & "!"
                    sVar = sVar.Replace(sTempVar.Trim, sNum)
                End If
                Return sVar.Trim
            End If

            ' An unknown name is an error only if it is not an OT object or key pair and looks
            ' like a valid identifier. Anything else is treated as a built-in or predefined
            ' function.
            If Not IsValidVariable(sTempVar) AndAlso Not moNNumVarList.ContainsKey(sTempVar) Then
                If Not IsOTObject(sTempVar) AndAlso Not IsInKeyPairs(sTempVar) _
                AndAlso moUtils.IsAValidFnAndVarName(sTempVar) Then
                    moUtils.AddToErrors(IIf(sOriVar Is Nothing, sVar, sOriVar), sTempVar & " Variable is not defined", mnOriLineNum)
                    Return Nothing
                End If
                Return sVar ' This is for Builtin Function or predefined Function
            End If

            ' Names in moNNumVarList are returned bare, without the index or the trailing text.
            If moNNumVarList.ContainsKey(sTempVar) Then Return sTempVar


            sVar = sVar & "(" & sLoopVar & ")" & sArra & " "

        End If

        Return sVar
    End Function

    ''' <summary>
    ''' Runs ReplaceLettersWithFunctions for H, C, L, O and V in two passes, so text produced by the
    ''' first pass is scanned again. Replace-only calls also reset msGlobalParameters to msNumRec
    ''' followed by "|". Other calls remove spaces outside strings instead.
    ''' </summary>
    Private Function CleanExpression(ByVal sExpression As String, ByVal bReplaceOnly As Boolean) As String
        Dim nCount As Integer = 0
        While nCount <= 1
            sExpression = ReplaceLettersWithFunctions("H"c, Nothing, sExpression, bReplaceOnly)
            sExpression = ReplaceLettersWithFunctions("C"c, Nothing, sExpression, bReplaceOnly)
            sExpression = ReplaceLettersWithFunctions("L"c, Nothing, sExpression, bReplaceOnly)
            sExpression = ReplaceLettersWithFunctions("O"c, Nothing, sExpression, bReplaceOnly)
            sExpression = ReplaceLettersWithFunctions("V"c, Nothing, sExpression, bReplaceOnly)
            nCount += 1
        End While
        If bReplaceOnly = False Then
            sExpression = CParserUtils.RemoveSpaceForNonStrings(sExpression, mnOriLineNum)
        Else
            msGlobalParameters = msNumRec & "|"
        End If

        Return sExpression
    End Function


End Class
