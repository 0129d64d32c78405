Option Compare Text

Imports AlbeTix
Imports AlbeTix.modAlbeTix
Imports OTUtility2008.CParserUtils
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports OTEditor2008
Imports OTLanguage2008.CLanguage
Imports OTLanguage2008.CParseOps
Imports OTIndicators2008
Imports OTIndicators2008.CInputInfo
Imports OTUtility2008.modOTUtility2008
Imports OTVBA2008.CIDE
Imports OTUtility2008.modOT2008FnNames
Imports OTVBA2008.CClassTypes
Imports OTUtility2008
Imports System.Runtime.InteropServices


Partial Class CLangParser

#Region " Declarations "

    ' This is used to get the original prototype of the function
    ' since the parameter for the function called in the file and
    ' the parameter for the function call are not the same.
    'this hash map is used to save the original file. This is necessary
    'since some lines of code may have been divided into multiple lines
    'and each line in moOriFile may contain indicators as well
    'I originally planned to use this for debugging purpose, however it's
    'also discovered that we now need more information in the line.
    '
    'OT Indicators v7
    'a hash line has the following info:
    '<line number in original file>~>~<line number in modified file>
    '
    'OT Indicators 2008
    'a hash line has the following info:
    '<line number in original file>~>~<line number in modified file>~<start pos of the line~<list of indicators>
    'this is the main code variable to be used later in JMA
    'this is to save the standard variable so we can replace them
    'with equations on each copy of the indi_* functions
    'this is to save all the variables that are function calls,
    'such as price_close, price_high, etc
    'some generic utility functions
    'to save all the arrayvariable names
    'to store the loop body for functions that contain [] references
    'for local variables
    'flag to indicate if it's inside an if statement
    'flag to indicate if mbLoopFlag is for main code
    'or "getParmStooge(nBucket, nSetting, dLoopVar)"
    'If mbLoopFlag is True but mbstructLoop is flase also,
    'this means mbLoopFlag is for the call of getParmStooge.
    'to save the temp code generated after cals to functions
    'in file iif line numbers
    'current original line number
    'the latest return variable name
    'this is for the iif within an iif case
    'to save the function call arguments following orig file name
    'key : orig file name
    'value: function argument values

    ' new special keywords that need to be replaced wit defined values (e.g. reason -> Reason)

#End Region

#Region "Variables"

    'array of object names from the TypeLib of each of the
    '  OT libraries

    'set to true when we hit the stop command

#End Region

#Region " Classify Variables "

    ''' <summary>
    ''' Builds the right-hand side of an assignment and returns Nothing when it formats to empty
    ''' while bCalc is False. sVarInit receives setup code that must run before the result.
    ''' bNeedEndIf tells the caller that sVarInit opened a bar-guard If that the caller must close.
    ''' </summary>
    Private Function ClassifyVariables(ByVal sRightExp As String, ByVal sLoopVar As String, _
        ByVal sLeftExp As String, ByRef bSelf As Boolean, ByVal sLeft As String, _
        ByVal bOnlyVar As Boolean, ByRef bCalc As Boolean, ByRef sVarInit As String, _
        ByRef bNeedEndIf As Boolean) As String
        Dim bSingle As Boolean
        Dim sBarInit As String
        Dim sResult As String = Nothing

        sBarInit = Nothing
        bNeedEndIf = False

        If sRightExp.Length > 0 Then
            Dim sNumber As String
            Dim sExp As String = sRightExp.Trim
            sExp = RemoveOuterParentheses(sExp, True).Trim
            Dim sName As String = moUtils.GetNameOnly(sExp)

            If IsNumber(sName, bSingle) Then
                If bSingle Then
                    ' "!" is the Visual Basic Single type character, so "1.5" becomes "1.5!".
                    ' Replace changes every occurrence of that text in sExp.
                    sNumber = sName.Trim & "!"
                    sExp = sExp.Replace(sName.Trim, sNumber)
                End If

                If bOnlyVar Then
                    sResult = sLeft & sResult & sExp
                Else
                    sResult = sExp
                End If

            ElseIf sName.StartsWith("_NAArrVar") AndAlso Not moVarFunc.Contains(sName) Then
                If bOnlyVar Then
                    If Not mbLoopFlag Then
                        sResult = PolishExpression(sRightExp, sLeftExp, sLoopVar, sLeft, _
                            bSelf, bCalc, True)
                    Else
                        sResult = PolishExpression(sRightExp, sLeftExp, sLoopVar, sLeft, _
                            bSelf, bCalc, False)
                        sResult = sLeft & sResult
                    End If
                Else
                    sResult = PolishExpression(sRightExp, sLeftExp, sLoopVar, sLeft, _
                        bSelf, bCalc, False)
                End If

            ElseIf sName.StartsWith("_NAArrVar") AndAlso moVarFunc.Contains(sName) Then
                If moExpFunc.ContainsValue(sName) Then
                    ' Reverse lookup: moExpFunc maps the original expression to its _NAArrVar
                    ' name, so this recovers the expression text. If the value occurs more than
                    ' once, the first match wins.
                    sResult = CStr(moExpFunc.GetKey(moExpFunc.IndexOfValue(sName)))

                    If sResult.IndexOf("[") <> -1 Then
                        sBarInit = HandleBarValues(sResult, sLoopVar, True)
                    End If

                    If IsConstFn(sResult, sLoopVar) Then
                        If bOnlyVar Then
                            sResult = CStr(moTempCode(sName)) & vbCrLf

                            If sBarInit IsNot Nothing Then
                                sResult = sBarInit & vbTab & vbTab & sResult
                            End If

                            If Not mbLoopFlag Then
                                If sLeftExp IsNot Nothing Then
                                    sResult &= moUtils.CopyArray(sName, sLeftExp)
                                End If
                            ElseIf sLeftExp IsNot Nothing Then
                                sResult = sResult & sLeft & FormatVariable(sRightExp, sLoopVar, _
                                    sLeftExp, bSelf, False, bCalc)
                            End If

                            If sRightExp.IndexOf("[") <> -1 Then
                                sRightExp = FormatVariable(sRightExp, sLoopVar, sLeftExp, _
                                    bSelf, False, bCalc)
                            End If

                            If sBarInit IsNot Nothing Then
                                ' Closes the If opened by sBarInit above.
                                sResult &= vbCrLf & vbTab & "End If" & vbCrLf
                            End If
                        Else
                            ' Setup code goes into msCode once, and only when it does not depend
                            ' on the loop variable. Otherwise it stays in sVarInit and runs per
                            ' bar.
                            If (msCode Is Nothing OrElse msCode.Length = 0 OrElse _
                                InStr(msCode, CStr(moTempCode(sName))) <= 0) AndAlso _
                                InStr(CStr(moTempCode(sName)), "_NALoopVar") <= 0 Then
                                msCode = msCode & vbTab & CStr(moTempCode(sName)) & vbCrLf
                                UpdateLocalTables(EnumLocalTables.MainCode, mnOriLineNum)
                            Else
                                sVarInit = CStr(moTempCode(sName)) & vbCrLf
                            End If

                            sResult = FormatVariable(sRightExp, sLoopVar, sLeftExp, _
                                bSelf, False, bCalc)
                        End If
                    Else
                        sResult = CStr(moTempCode(sName))

                        If sResult.IndexOf("[") <> -1 Then
                            sBarInit = HandleBarValues(sResult, sLoopVar, True)
                        End If

                        ' Skips setup already present in msCode, sVarInit or the loop body, so the
                        ' same statement is not emitted twice.
                        If msCode Is Nothing OrElse _
                            (msCode IsNot Nothing AndAlso InStr(msCode, sResult) = 0) Then
                            If InStr(sVarInit, sResult) = 0 Then
                                If moFnArgs.ContainsKey(sName) Then
                                    If msLoopBody Is Nothing OrElse _
                                        (msLoopBody IsNot Nothing AndAlso InStr(msLoopBody, sResult) = 0) Then
                                        sVarInit = sVarInit & vbTab & vbTab & sResult & vbCrLf
                                    End If
                                Else
                                    ' Without stored function arguments, the init is guarded by
                                    ' "Is Nothing" so it runs only on first use.
                                    sVarInit = sVarInit & vbTab & " If " & sName & _
                                        " Is Nothing " & vbCrLf & vbTab & vbTab & sResult & _
                                        vbCrLf & vbTab & "End If" & vbCrLf
                                End If

                                If sBarInit IsNot Nothing Then
                                    sVarInit = sBarInit & vbTab & vbTab & sVarInit
                                    ' The bar guard opened in sVarInit is left open, and the
                                    ' caller must add the End If.
                                    bNeedEndIf = True
                                End If
                            End If
                        End If

                        If bOnlyVar Then
                            If sRightExp.IndexOf("[") <> -1 Then
                                sResult = sVarInit & vbTab & vbTab & sLeft & _
                                    FormatVariable(sRightExp, sLoopVar, sLeftExp, bSelf, False, bCalc)
                            ElseIf Not mbLoopFlag Then
                                sResult = moUtils.CopyArray(sRightExp, sLeftExp)
                            Else
                                sResult = sLeft & FormatVariable(sRightExp, sLoopVar, sLeftExp, _
                                    bSelf, False, bCalc)
                            End If
                        Else
                            sResult = FormatVariable(sRightExp, sLoopVar, sLeftExp, _
                                bSelf, False, bCalc)
                        End If

                        If Not bCalc AndAlso (sResult Is Nothing OrElse sResult.Length = 0) Then
                            Return Nothing
                        End If
                    End If
                End If

            Else
                sResult = FormatVariable(sRightExp, sLoopVar, sLeftExp, bSelf, False, bCalc)

                If Not bCalc Then
                    If sResult Is Nothing OrElse sResult.Length = 0 Then
                        Return Nothing
                    End If
                End If

                sResult = sLeft & sResult
            End If
        End If

        ' Prepends the bar guard once, unless sVarInit already contains it.
        If sBarInit IsNot Nothing AndAlso InStr(sVarInit, sBarInit) = 0 Then
            sVarInit = vbTab & sBarInit & vbTab & vbTab & sVarInit
            bNeedEndIf = True
        End If

        Return sResult
    End Function

    ''' <summary>
    ''' Converts one operand to generated code. Numbers get the Single suffix, bar offsets become
    ''' indexes relative to the loop variable, and array and plain variables go through their own
    ''' helpers. Returns Nothing on error or an empty result, and sets bSelf when the operand equals
    ''' sLeftExp.
    ''' </summary>
    Private Function FormatVariable(ByVal sVar As String, ByVal sLoopName As String, _
        Optional ByVal sLeftExp As String = Nothing, Optional ByRef bSelf As Boolean = False, Optional ByVal bLeft As Boolean = False, _
        Optional ByVal bCalc As Boolean = False) As String
        Dim bSingle, bError As Boolean
        Dim sBarNum, sOriVar As String
        Dim sResult As String = Nothing

        sOriVar = sVar

        ' A bar offset can only be read. An assignment target such as "x[1]" is reported and
        ' rejected.
        If sVar.IndexOf("[") <> -1 Then
            If bLeft Then
                moUtils.AddToErrors(sVar, "No bar values allowed for left operand", _
                    mnOriLineNum)
                Return Nothing
            End If
        End If

        If Not bCalc Then
            If sVar Is Nothing OrElse sVar.Length = 0 Then
                Return sVar
            End If
        End If

        If IsNumericOrLiteral(sVar, False, bSingle) Then
            If bSingle Then
                sVar = sVar.Trim & "!"
            End If
            sResult &= sVar
        Else
            Dim sVarOnly, sNewVar As String
            Dim sName As String = moUtils.RemoveParentheses(sVar, False)

            ' Handles a bracketed operand with an offset, such as "(x)[1]". The inner variable is
            ' formatted by a recursive call and substituted back.
            If sName.IndexOf("(") = -1 AndAlso _
                (sName.Replace(" ", "").IndexOf(")[") <> -1 OrElse _
                 sName.Replace(" ", "").IndexOf("])") <> -1) Then
                sVarOnly = GetTheVarOnly(sVar)
                If sVarOnly <> sName Then
                    sNewVar = FormatVariable(sVarOnly, sLoopName, Nothing, False, False, False)
                    sVar = sVar.Replace(sVarOnly, sNewVar)
                End If
            ElseIf moArrVarNamesList.ContainsKey(sName) Then
                If sVar.Replace(" ", "").IndexOf(")[") <> -1 OrElse _
                    sVar.Replace(" ", "").IndexOf("])") <> -1 Then
                    sVarOnly = GetTheVarOnly(sVar)
                    If sVarOnly <> sVar Then
                        sNewVar = FormatVariable(sVarOnly, sLoopName, Nothing, False, False, False)
                        sVar = sVar.Replace(sVarOnly, sNewVar)
                        sName = sVar
                    End If
                End If
            End If

            sName = moUtils.GetNameOnly(sVar).Trim

            If IsValidIndiFuncName(sName.Trim, False) Then
                If IsValidIndiFuncName(sName.Trim, True) Then
                    Return HandleStandAloneFn(sVar, sLoopName)
                End If

                ' A known indicator function that is not stand-alone is left as written when it is
                ' called with parentheses.
                If sOriVar.IndexOf("(") <> -1 Then
                    Return sVar
                End If
            End If

            sBarNum = GetBarNum(sVar, bError, sLoopName)
            If bError Then
                Return Nothing
            End If

            If sBarNum IsNot Nothing Then
                ' With loop variable "_NALoopVar1" and offset 2, the operand becomes
                ' name(_NALoopVar1 - 2).
                sResult = sResult & moUtils.RemoveParentheses(sVar, True) & "(" & _
                    sLoopName & " - " & sBarNum & ")"
            Else
                If moArrVarNamesList.ContainsKey(sName) Then
                    sResult = moUtils.ReplaceArrayVariable(sVar, sLoopName)
                Else
                    sResult &= TestVariable(sVar, sLoopName)
                End If

                If sResult.Length = 0 Then
                    bSelf = False
                    Return Nothing
                End If
            End If
        End If

        ' Detects self-reference, as in "x = x + 1". Spaces and case are ignored, and an operand
        ' with a bar offset never counts.
        If Not bLeft AndAlso sLeftExp IsNot Nothing AndAlso sOriVar.IndexOf("[") = -1 AndAlso _
            StrComp(sLeftExp.Replace(" ", ""), sOriVar.Replace(" ", ""), CompareMethod.Text) = 0 Then
            bSelf = True
        End If

        Return sResult
    End Function

#End Region

#Region " Validate Variables "

    ''' <summary>
    ''' Reports the line and returns True when it declares a Sub, Function, Module or Class, none of
    ''' which the script may contain.
    ''' </summary>
    Private Function CheckSubRoutines(ByVal sLine As String) As Boolean
        Dim oMatch As Match
        Dim oRegex As Regex
        Dim sPattern As String = VarPatterns(" sub ") & "|"

        sPattern = sPattern & VarPatterns(" Function ") & "|"
        sPattern = sPattern & VarPatterns(" module") & "|"
        sPattern &= VarPatterns(" class")

        oRegex = New Regex(sPattern)
        oMatch = oRegex.Match(sLine)

        If oMatch.Success Then
            sLine = sLine.Trim
            moUtils.AddToErrors(sLine, " no Subroutines, Modules, Classes are allowed in this file", _
                mnOriLineNum)
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' True only for the listed numeric and Boolean type names, matched through VarPatterns.
    ''' </summary>
    Private Function IsValidType(ByVal sType As String) As Boolean
        Dim oMatch As Match
        Dim oRegex As Regex
        Dim sPattern As String = VarPatterns("byte") & "|"

        sPattern = sPattern & VarPatterns("short") & "|"
        sPattern = sPattern & VarPatterns("integer") & "|"
        sPattern = sPattern & VarPatterns("single") & "|"
        sPattern = sPattern & VarPatterns("double") & "|"
        sPattern = sPattern & VarPatterns("long") & "|"
        sPattern = sPattern & VarPatterns("int32") & "|"
        sPattern = sPattern & VarPatterns("int16") & "|"
        sPattern = sPattern & VarPatterns("int64") & "|"
        sPattern = sPattern & VarPatterns("decimal") & "|"
        sPattern &= VarPatterns("boolean")

        oRegex = New Regex(sPattern)
        oMatch = oRegex.Match(sType)

        If oMatch.Success Then
            sType = sType.Trim
            Return True
        End If

        Return False
    End Function

    'this function validates the vars so they will not be treated
    ' as functions. Parentheses must be removed beforehand.

    Private Function IsValidVariable(ByVal sVar As String) As Boolean
        Dim sNum, sNumLower As String

        'remove any () after a var
        sVar = moUtils.StripOffChars(sVar, False)

        ' Names are delimited with "|" so only a whole name matches, never part of one.
        sNum = ("|" & msNumRec & "|" & msBar & "|" & _
            msClose & "|" & msOpen & "|" & _
            msHigh & "|" & msLow & "|" & msVol & "|")

        sNumLower = sVar.ToLower

        ' In Like, "[]" matches an empty string, so the pattern accepts names ending in
        ' "_naloopvar" plus one digit. Any known name or generated prefix returns True.
        If Not moVarList.ContainsKey(sVar) _
            AndAlso InStr(sNum, "|" & sVar & "|") = 0 _
            AndAlso Not sNumLower Like "*[]" & "_NALoopVar".ToLower & "#" _
            AndAlso Not sNumLower.StartsWith("_NAVar".ToLower) _
            AndAlso Not sNumLower.StartsWith("_NABoolVar".ToLower) _
            AndAlso Not sNumLower.StartsWith("_NAArrVar".ToLower) _
            AndAlso Not moArrVarNamesList.ContainsKey(sVar) _
            AndAlso Not IsParameter(sVar) _
            AndAlso Not moUtils.IsNamedFormula(sVar, msFilePath) _
            AndAlso Not sNumLower.StartsWith("_NAFunction".ToLower) Then


            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Compares against the values of moKeyConvPairs, not its keys, ignoring case and surrounding
    ''' spaces.
    ''' </summary>
    Private Function IsInKeyPairs(ByVal sVar As String) As Boolean
        Dim i As Integer

        For i = 0 To moKeyConvPairs.Count - 1
            If StrComp(sVar.Trim, moKeyConvPairs.GetByIndex(i).ToString.Trim, _
               CompareMethod.Text) = 0 Then
                Return True
            End If
        Next i

        Return False

    End Function

#End Region

#Region "Indicator function conversion functions"

#Region " IsOTObject "

    ' Pass in a name such as
    ' actBarObject.BarOfMonth
    Private Function IsOTObject(ByVal sVar As String) As Boolean
        Dim whichOT As String
        Dim i As Integer

        If masOTObjects Is Nothing Then Return False
        ' ok, we've got a variable name here... is it prefixed
        ' with the properties object name? And, does it end in
        ' a method or property like: We would check for the
        ' object part of the name such as: "actbarobject"
        i = sVar.IndexOf(".")
        If i = -1 Then Return False ' no period??
        If i = sVar.Length - 1 Then Return False ' ends with "."?
        ' period must be followed by a letter
        If Char.IsLetter(sVar.Chars(i + 1)) = False Then Return False
        ' get the object name portion of the variable name
        whichOT = Left(sVar, i).Trim
        ' compare with the list of objects from each OT lib
        For i = 0 To masOTObjects.Length - 1
            ' Only the text before the first period is compared, so "actBarObject.BarOfMonth"
            ' checks "actBarObject". The comparison ignores case under Option Compare Text.
            If StrComp(whichOT, masOTObjects(i).Trim) = 0 Then
                Return True ' YES!
            End If
        Next

        Return False
    End Function

#End Region

    ' test if the function prototype declares a return value

    Private Function HasReturnValue(ByVal sFunctName As String, _
      ByVal sOriCall As String, ByRef bProperty As Boolean) As Boolean
        Dim arsPara As String()
        Dim arsFnPro As String()
        Dim i, nRet As Integer
        Dim sTmp As String
        Dim snull As String = Nothing

        arsPara = moUtils.GetFunctionParameters(sOriCall, snull, _
            True, mnOriLineNum)
        'get the function prototype
        sFunctName = sFunctName.Trim
        sFunctName = moUtils.GetRealFnName(sFunctName)

        arsFnPro = Split(mdelGetOriFnPrototype(sFunctName), vbLf, , CompareMethod.Text)

        ' Every path inside the loop returns, so only the first prototype line decides the result.
        ' An empty prototype falls through and returns False.
        For i = 0 To arsFnPro.Length - 1
            sTmp = arsFnPro(i).Trim
            nRet = sTmp.IndexOf(")")
            If sTmp IsNot Nothing AndAlso _
               InStr(sTmp, "Property") > 0 Then
                bProperty = True
                Return False
            End If
            ' Looks for " as " from the closing parenthesis on. "Function F(x) As Double" gives
            ' True and "Sub F(x)" gives False.
            If sTmp IsNot Nothing AndAlso _
                nRet >= 0 AndAlso InStr(nRet, sTmp, " as ") > 0 Then
                Return True
            Else
                Return False
            End If
        Next i

    End Function

    ' Replace combined operators with separate operators.

    ' Return:
    ' Rewritten code using discrete operators.
    ' Null if error detected.
    Private Function ReplaceCombinedOpts(ByVal sExp As String, _
        ByVal bOneLine As Boolean) As String
        Dim sWholeLine As String
        Dim nEqualPos As Integer
        Dim bInvalid As Boolean
        Dim snewExp As String
        Dim sLine As String = Nothing

        ' One-line mode?
        If bOneLine Then

            ' We are parsing one line, probably 
            ' coming from InvokeExpParser.

            sExp = sExp.Trim()
            If sExp.StartsWith("'") Then Return sExp

            ' Reverse back for validation.
            ' InvokExpParser also expects this after return.
            sExp = moUtils.ReverseBack(sExp)

            nEqualPos = sExp.IndexOf("="c)
            If nEqualPos <> -1 Then
                ' If combined operator,
                If IsCombinedOptWithEqual(sExp, nEqualPos, _
                                          False, bInvalid) Then

                    ' replace with individual operators.
                    snewExp = moUtils.ReplaceCombinedOperators _
                        (sExp)
                    moUtils.AddToCombinedOptList(snewExp, sExp)
                    Return snewExp

                ElseIf bInvalid Then
                    ' could be, (x<-, :=, :<=, <->)
                    ' These are invalid combined operators.
                    moUtils.AddToErrors(sExp, _
                        " Invalid compound operators (like :=)", _
                        mnOriLineNum)
                    Return Nothing

                    ' else, continue
                End If
            End If

            ' Make sure the line does not end with ;
            If sExp IsNot Nothing AndAlso _
                sExp.Length > 0 Then
                If Not Regex.IsMatch(sExp, ".*[^;]$", _
                                    RegexOptions.IgnoreCase) Then
                    moUtils.AddToErrors(sExp, " ; is an invalid line terminator", _
                        mnOriLineNum)
                    Return Nothing
                End If
            End If

        Else

            ' Go through the entire function.

            For Each sCurrentLine As String In moOriFile.Keys
                ' The keys of moOriFile are the source lines. Each changed line is replaced
                ' wherever it occurs in sExp and recorded with its original.
                sLine = sCurrentLine
                sLine = sLine.Trim()
                If sLine.StartsWith("'") Then Continue For

                ' Reverse back for validation.
                ' InvokExpParser also expects this after return.
                sLine = moUtils.ReverseBack(sLine)

                nEqualPos = sLine.IndexOf("="c)
                If nEqualPos <> -1 Then
                    ' If combined operator,
                    If IsCombinedOptWithEqual(sLine, nEqualPos, _
                                              False, bInvalid) Then

                        ' replace with individual operators.
                        sWholeLine = moUtils.ReplaceCombinedOperators _
                            (sLine)
                        ' replace in sExp
                        sExp = sExp.Replace(sLine, sWholeLine)
                        moUtils.AddToCombinedOptList(sWholeLine, sLine)

                    End If

                    If bInvalid Then
                        ' could be, (x<-, :=, :<=, <->)
                        ' These are invalid combined operators.
                        moUtils.AddToErrors(sLine, " Invalid compound operators (like :=)", _
                            mnOriLineNum)
                        ' The first invalid compound operator ends the pass with Nothing, and the
                        ' replacements made so far are not returned.
                        Return Nothing
                    End If
                End If

                ' Make sure the line does not end with ;
                If sLine IsNot Nothing AndAlso _
                    sLine.Length > 0 Then
                    ' The regex needs a last character other than ";", so a line ending in ";" is
                    ' rejected.
                    If Not Regex.IsMatch(sLine, ".*[^;]$", _
                                         RegexOptions.IgnoreCase) Then
                        moUtils.AddToErrors(sLine, " ; is an invalid line terminator", _
                            mnOriLineNum)
                        Return Nothing
                    End If
                End If
            Next ' for each

        End If

        Return sExp

    End Function

    Private Function ReplaceIIFInEquation(ByVal sFile As String) As String
        ' snIIF() is an array containing the start of each valid
        ' "If()" found in each discrete part string. The contents
        ' of the array can be -1 telling us that "if(" is not found
        ' else it will contian the positive integer position in the
        ' string of where "if" starts.

        ' The array can also contain zero if that part starts at position zero.
        ' This can happen (for example) when Split() gives us a string starting with
        ' a separator. This is rare, since there are normally no separators,
        ' but we must check for this possibility to ensure that we skip this
        ' sort of calculated part.

        Dim snIIF() As Integer 'position of IIF within part
        Dim sarParts() As String
        Dim bIIFFirstPart As Boolean = False
        Dim i, nIIF, nEqualPos As Integer
        Dim sIIF, sLeft, sTmp As String
        Dim sReturnParts(2) As String

        For Each sLine As String In moOriFile.Keys

            sLine = sLine.Trim
            nEqualPos = sLine.IndexOf("=")
            snIIF = InStrFn(sLine, "IIF", _
                                      {" ", ",", "="}, _
                                      {"("})

            'values of InStrFn array for (x - y) * iif(a, b, c)
            '(index of x - 1 returned based page 2 of docs)
            'None - Start of all parts of (x - y) * iif(a, b, c)
            ' 0  - Start of x - y part
            ' 5  - Start of iif(a, b, c) part

            If snIIF Is Nothing Then
                nIIF = -1
            Else
                ' Adding 1 makes a match at the very start give 1, so nIIF > 0 means IIF was
                ' found.
                nIIF = snIIF(0) + 1
            End If

            ' Only assignments are expanded, which requires the "=" to come before IIF, as in "x =
            ' iif(a, b, c)".
            If bIIFFirstPart OrElse (nIIF > 0 AndAlso nEqualPos <> -1 AndAlso _
                                     nEqualPos < nIIF) Then

                ' Collects the original line numbers of the expanded lines, separated by "|".
                msIIFLineNumbers = msIIFLineNumbers & "|" & _
                    CStr(moOriFile.Item(sLine))

                If bIIFFirstPart Then
                    sLeft = msReturnVarName
                    sIIF = Right(sLine, sLine.Length - "return".Length).Trim
                Else
                    sLeft = sLine.Substring(0, nEqualPos).Trim
                    sIIF = sLine.Substring(nEqualPos + 1).Trim
                End If

                ' Drops the three letters "iif". For "x = iif(a, b, c)", sIIF goes from "iif(a, b,
                ' c)" to "(a, b, c)", and then to "a, b, c" after StripOffChars.
                sIIF = Right(sIIF, sIIF.Length - 3).Trim
                ' The sIIF string begins after the "iif(", and ends BEFORE
                ' the matching ")" (removed) inserted by system.

                ' We do not want to strip "(" from the end without first
                ' removing the paren that is wrapped around the outside of
                ' the function call.
                sIIF = moUtils.StripOffChars(sIIF, True).Trim

                sarParts = moUtils.ParseExpWithSep(sIIF, ",", _
                           mnOriLineNum)

                ' sReturnParts holds three entries: condition, true value and false value. A
                ' fourth argument would be out of range.
                For i = 0 To sarParts.Length - 1
                    sReturnParts(i) = ReplaceIIFInOneLine(sarParts(i), sLeft)
                Next i

                ' The condition is taken as written from sarParts(0), not from the recursive
                ' result.
                sTmp = "If " & sarParts(0) & " Then " & vbCrLf
                ' A single-line branch gets "sLeft = " in front. A nested IIF already expanded
                ' into a multi-line If carries its own assignments. The result looks like "If a
                ' Then / x = b / Else / x = c / End If".
                sTmp &= vbTab & vbTab & _
                    CStr(IIf(moUtils.CountLines(sReturnParts(1)) = 1, sLeft & " = ", "")) & _
                    sReturnParts(1) & vbCrLf & vbTab & "Else " & vbCrLf
                sTmp &= vbTab & vbTab & CStr(IIf(moUtils.CountLines(sReturnParts(2)) = 1, _
                                            sLeft & " = ", "")) & sReturnParts(2) & _
                                            vbCrLf & vbTab & "End If"

                ' Replaces every identical line in sFile.
                sFile = sFile.Replace(sLine, sTmp)
                moUtils.UpdateConvertedFile(sTmp, sLine)

            End If
        Next

        Return sFile

    End Function

    Private Function ReplaceIIFInOneLine(ByVal sLine As String, ByVal sLeft As String) As String
        Dim snIIF() As Integer 'position of IIF within part
        Dim sarParts() As String
        Dim i, nIIF As Integer
        Dim sTmp As String
        Dim sReturnParts(2) As String

        sLine = sLine.Trim
        ' "=" is not a separator here, because the text is already one argument of an outer IIF.
        snIIF = InStrFn(sLine, "IIF", _
                                  {" ", ","}, _
                                  {"("})

        If snIIF Is Nothing Then
            nIIF = -1
        Else
            nIIF = snIIF(0) + 1
        End If

        sTmp = sLine

        If nIIF > 0 Then
            ' Expects the part in the form "iif(c, t, f)". The first three characters are dropped
            ' and the rest is split like the outer call.
            sLine = Right(sLine, sLine.Length - 3).Trim
            sLine = moUtils.StripOffChars(sLine, True).Trim

            sarParts = moUtils.ParseExpWithSep(sLine, ",", _
                       mnOriLineNum)

            For i = 0 To sarParts.Length - 1
                sReturnParts(i) = ReplaceIIFInOneLine(sarParts(i), sLeft)
            Next i

            sTmp = "If " & sarParts(0) & " Then " & vbCrLf
            sTmp &= vbTab & vbTab & _
                CStr(IIf(moUtils.CountLines(sReturnParts(1)) = 1, sLeft & " = ", "")) & _
                sReturnParts(1) & vbCrLf & vbTab & "Else " & vbCrLf
            sTmp &= vbTab & vbTab & CStr(IIf(moUtils.CountLines(sReturnParts(2)) = 1, _
                                        sLeft & " = ", "")) & sReturnParts(2) & _
                                        vbCrLf & vbTab & "End If"
        End If

        Return sTmp

    End Function

#End Region


    'this function handles the cases where the function is called without
    'being part of an equation or in a loop. We do not check for the return
    'value here

    Private Function HandleStandAloneFn(ByVal sExp As String, _
                                        ByVal sLoopVar As String) As String
        Dim sOriCall, sFuncName, sVarFromInit, sVarInit As String
        Dim sTrendLine As String
        Dim bSetScales As Boolean
        Dim bProperty As Boolean
        Dim sNativeInfo As String = String.Empty

        Try

            bSetScales = False
            sVarFromInit = Nothing

            sOriCall = moUtils.ReverseBack(sExp)
            sFuncName = moUtils.GetNameOnly(sOriCall)

            'check if it's a function call only without any value return
            If Not HasReturnValue(sFuncName, sOriCall, bProperty) Then
                If bProperty Then
                    Return sFuncName
                End If

                If sFuncName.Trim.ToLower.StartsWith("plot") OrElse _
                    StrComp(sFuncName.Trim, "setscales", CompareMethod.Text) = 0 Then

                    'check if it's inside a loop or if/else/elseif
                    If Not mbLoopFlag AndAlso _
                        Not mbstructLoop AndAlso Not mbStopType Then
                        bSetScales = True
                    End If

                End If

                sExp = HandleSubs(sExp, sFuncName, sLoopVar)

                If Not bSetScales Then

                    If sFuncName.Trim.ToLower.EndsWith("trendline") Then

                        If sOriCall.IndexOf("[") <> -1 Then
                            sVarFromInit = HandleBarValues(sOriCall, sLoopVar)
                        End If

                        If sVarFromInit IsNot Nothing Then
                            ' HandleBarValues opens an If guard for the bar offsets, and this End
                            ' If closes it. The two must stay paired.
                            sExp = sVarFromInit & sExp & vbCrLf & vbTab & "End If"
                        End If

                    ElseIf sFuncName.Trim.ToLower.StartsWith("plot") OrElse _
                        StrComp(sFuncName.Trim, "setscales", CompareMethod.Text) = 0 Then

                        sExp = CheckAllLinesGenedByPlot(sExp, sLoopVar, True)

                    End If

                Else ' plot.. outside the loop/if/else/elseif

                    If sFuncName.Trim.ToLower.EndsWith("trendline") Then

                        If sOriCall.IndexOf("[") <> -1 Then
                            sVarFromInit = HandleBarValues(sOriCall, sLoopVar)
                        End If

                        If sVarFromInit IsNot Nothing Then
                            sExp = sVarFromInit & sExp & vbCrLf & vbTab & "End If"
                        End If

                        ' Splits the generated lines. The plot line comes back in sTrendLine and
                        ' the rest as the return value, so the trend-line call is wrapped on its
                        ' own and appended after.
                        sExp = CheckAllLinesGenedByPlotTrendLine(sExp, sLoopVar, sTrendLine)
                        If sTrendLine IsNot Nothing Then
                            'trendline goes before plot... , need to check if trendline is called outside or within a loop
                            If mbStopType Then
                                sExp &= WrapEquation(sTrendLine, sLoopVar, True, False, False)
                            Else
                                sExp &= WrapEquation(sTrendLine, sLoopVar, True, False, True)
                            End If
                        End If

                    Else

                        sExp = CheckAllLinesGenedByPlot(sExp, sLoopVar, False)

                    End If

                    ' Cleared after a top-level plot or trend line so the flags do not carry into
                    ' the next statement.
                    mbLoopFlag = False
                    mbstructLoop = False

                End If

                Return sExp
            Else 'do nothing, it is a normal function call

                ' If sFunctName begins with an "_NA", et. al., or it's
                ' a known OT library method or property then we need
                ' to parse and process it. Use ParseOriExp() to
                ' process it.

                If sOriCall.Length > 0 Then

                    sFuncName = ParseOriExp(sOriCall, sLoopVar, sVarInit)

                    'invoke ExpParser to handle the cases where strategy 
                    'variable is used or such other indicator call like 
                    'fLimit := iLowest(Plus200Bars, fLow, nLen);

                    If InvokeExpParser(sFuncName, sFuncName, Nothing, sLoopVar, False) Then
                        ' Returns a single space, not an empty string. ClassifyVariables returns
                        ' Nothing on an empty result, so the space makes the call count as
                        ' handled.
                        Return " "
                    End If

                End If

                'otherwise, return the original call
                Return sOriCall

            End If

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, _
             sNativeInfo)
            ' Only exceptions accepted by FilterNativeException are caught here, and the others
            ' propagate. After logging, the function returns Nothing.
            modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                sNativeInfo, True)
        End Try

    End Function

    Private Function CheckAllLinesGenedByPlotTrendLine(ByVal sLines As String, _
        ByVal sLoopVar As String, ByRef sWrapCode As String) As String
        Dim arsOutLines() As String = Nothing
        Dim ssOutLines As String = Nothing
        Dim sTemp As String
        Dim i As Integer
        Dim nFor As Boolean


        If sLines.IndexOf(vbCrLf) <> -1 Then
            arsOutLines = Split(sLines, vbCrLf, , CompareMethod.Text)
        End If

        If arsOutLines Is Nothing Then
            ' A single line has no setup code. The whole text becomes sWrapCode and the function
            ' returns Nothing.
            sWrapCode = sLines
        Else
            For i = 0 To arsOutLines.Length - 1
                If Not nFor AndAlso _
                    InStr(arsOutLines(i).Trim, "(_NALoopVar", CompareMethod.Text) > 0 Then

                    If InStr(msCode, arsOutLines(i).Trim, CompareMethod.Text) = 0 Then
                        sTemp = WrapEquation(arsOutLines(i).Trim, sLoopVar, True, False, False)
                        ssOutLines &= sTemp
                    End If

                    ' Blanked rather than removed, so the indexes stay aligned. The blank still
                    ' adds an empty line to the output below.
                    arsOutLines(i) = ""

                End If


                If arsOutLines(i).Trim.ToLower.Trim.StartsWith("plot") Then
                    ' When several lines start with "plot", the last one wins.
                    sWrapCode = arsOutLines(i)
                Else
                    ssOutLines &= arsOutLines(i).Trim & vbCrLf

                    If arsOutLines(i).Trim.ToLower.StartsWith("for ") Then
                        nFor = True
                    End If

                    If nFor AndAlso arsOutLines(i).Trim.ToLower.StartsWith("next") Then
                        nFor = False
                    End If
                End If

            Next i
        End If

        Return ssOutLines

    End Function

    Private Function CheckAllLinesGenedByPlot(ByVal sLines As String, ByVal sLoopVar As String, _
        ByVal bBarByBar As Boolean) As String

        Dim arsOutLines() As String = Nothing
        Dim ssOutLines As String = Nothing
        Dim sTemp As String
        Dim i As Integer
        Dim nFor As Boolean

        If sLines.IndexOf(vbCrLf) <> -1 Then
            arsOutLines = Split(sLines, vbCrLf, , CompareMethod.Text)
        End If

        If bBarByBar Then
            If arsOutLines Is Nothing Then
                sTemp = sLines
                ' Bar-by-bar form adds a leading "_" and inserts the loop variable as the first
                ' argument. With loop "_NALoopVar1", "Plot1(x)" becomes "_Plot1(_NALoopVar1, x)".
                sLines = "_" & sLines.Trim.Insert(sLines.Trim.IndexOf("("c) + 1, sLoopVar & ", ")
            Else
                For i = 0 To arsOutLines.Length - 1
                    If arsOutLines(i).Trim.ToLower.Trim.StartsWith("plot") Then
                        sTemp = arsOutLines(i)
                        arsOutLines(i) = "_" & arsOutLines(i).Trim.Insert(arsOutLines(i).Trim.IndexOf("("c) + 1, sLoopVar & ", ")
                    End If
                Next i

                sLines = Join(arsOutLines, vbCrLf)
            End If
        Else
            If arsOutLines IsNot Nothing Then
                ' Stops one short of the end, so the final line (the plot call itself) is never
                ' wrapped together with the lines it depends on.
                For i = 0 To arsOutLines.Length - 2
                    If Not nFor AndAlso _
                        InStr(arsOutLines(i).Replace(" ", ""), "(_NALoopVar", CompareMethod.Text) > 1 Then

                        If InStr(msCode, arsOutLines(i).Trim, CompareMethod.Text) = 0 Then
                            ssOutLines &= arsOutLines(i) & vbCrLf
                        End If

                    End If

                    If arsOutLines(i).Trim.ToLower.StartsWith("for ") Then
                        nFor = True
                    End If

                    If nFor AndAlso arsOutLines(i).Trim.ToLower.StartsWith("next") Then
                        nFor = False
                    End If

                Next i


                If ssOutLines IsNot Nothing Then
                    ssOutLines = WrapEquation(ssOutLines, sLoopVar, True, False, False)
                    ' Only the collected lines, wrapped once, and the final line holding the plot
                    ' call are returned. Every other line is dropped. If nothing was collected,
                    ' sLines comes back unchanged.
                    sLines = ssOutLines & vbCrLf & arsOutLines(arsOutLines.Length - 1)
                End If
            End If
        End If

        Return sLines
    End Function

End Class ' End of Class
