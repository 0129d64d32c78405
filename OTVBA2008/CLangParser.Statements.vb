' Translates statement lines of the parsed script into Visual Basic code text for CLangParser.
' ParseRelationalOperands splits a condition into relational pieces, peels parenthesized operands
' with the recursive ParseOperands, turns built-in indicator calls into generated variables
' through InvokeExpParser, and registers the rewritten pieces in moRelaExp. The If, While, Until,
' Do, Loop and IIF handlers emit code only for conditions already registered there, and they route
' them through HandleBitWiseExp, which adds the bar guard from HandleBarValues. Output builds up
' in shared members such as msCode, msLoopBody, msHeadcode and msRepeatedCondition. Option Compare
' Text makes every InStr and StrComp here case-insensitive. String methods such as IndexOf and
' Replace stay case-sensitive.
Option Compare Text
Option Strict Off
Option Explicit On

Partial Friend Class CLangParser
	
	'----storing informations for the current loop----
	'----
	'----Parsing relational operators----
	
	Private Function ParseOperands(ByVal sExp As String, ByRef sOPts As String, ByVal bWithBracket As Boolean, ByVal sLoopVar As String, ByRef bValidExp As Boolean) As String()
		Return ParseOperands(sExp, sOPts, bWithBracket, sLoopVar, bValidExp, Nothing)
	End Function
	
	''' <summary>
	''' Returns the operands of sExp, and sOPts receives the operators that moExpParser reports. An
	''' expression without parentheses goes straight to moExpParser. Otherwise each parenthesized
	''' group is cut out and parsed recursively, and each resulting part that isExpression accepts
	''' is replaced by "$" in sOldExp, so the final moExpParser call sees only top-level operands.
	''' bValidExp turns False and Nothing is returned when HandlePartExp rejects a part or a partly
	''' replaced expression fails IsValidExpression.
	''' </summary>
	Private Function ParseOperands(ByVal sExp As String, ByRef sOPts As String, ByVal bWithBracket As Boolean, ByVal sLoopVar As String, ByRef bValidExp As Boolean, ByRef snewExp As String) As String()
		Dim nIndex As Integer
		Dim nLast As Integer
		Dim nPPClose As Integer
		Dim nPPOpen As Integer
		Dim nEndOfPP As Integer
		Dim asVars() As String
		Dim sToken As String
		Dim sCondThen As String
		' Only arithmetic operators bound a token, so a group's token runs from the nearest of
		' these before its "(" to its matching ")".
		Dim aList As Char() = {"+"c, "-"c, "/"c, "*"c}
		Dim colParts As New System.Collections.ArrayList
		Dim asParts() As String = Nothing
		Dim nIndexF As Integer
		Dim sOldExp As String
		Dim sOriExp As String
		Dim sNewVar As String
		
		' A quoted string literal has no operands to report but still counts as a valid
		' expression.
		If sExp.Trim.StartsWith("""") Then
			bValidExp = True
			Return Nothing
		Else
			bValidExp = True
			sExp = CParserUtils.RemoveOuterParentheses(sExp, False)
			sOldExp = sExp.Trim
			sOriExp = sOldExp
			nPPOpen = sExp.IndexOf("(")
			If (nPPOpen = -1) Then
				asVars = moExpParser.ParseOperands(sOldExp, sOPts, mnOriLineNum, sOriExp)
				'here we need to see if we get the empty variable in the parenthesis case, i.e., if sOPts contains the empty parenthesis
				If ((Not asVars Is Nothing) AndAlso (asVars.Length <= 2) AndAlso (asVars(0).Length = 0)) Then
					Return Nothing
				End If
				' Operands from moExpParser may still carry "$" placeholders for groups replaced
				' earlier, so these are stripped before returning.
				ReplaceThePlaceHolder(asVars)
				Return asVars
			Else
				nEndOfPP = 0
				' Each pass handles one group and then searches for the next "(" after that
				' group's closing position. Nested groups are therefore reached through the
				' recursive call, not through this loop.
				While (nPPOpen < sExp.Length - 1)
					If (nPPOpen = -1) Then
						' No groups remain, and sOldExp has "$" in place of each processed part,
						' so this call returns only the top-level operands.
						asVars = moExpParser.ParseOperands(sOldExp, sOPts, mnOriLineNum, sOriExp)
						ReplaceThePlaceHolder(asVars)
						moUtils.addToVars(asVars, colParts)
						Return asVars
					Else
						nEndOfPP = nPPOpen
						nPPClose = CParserUtils.FindClosingPosition(sExp, nEndOfPP)
						If (nPPClose = -1) Then
							moUtils.AddToErrors(sExp, "Non-matching parentheses", mnOriLineNum)
							Return Nothing
						End If
						
						' LastIndexOfAny scans backward from the "("; with no operator before it,
						' nIndex is -1 and the token starts at 0. Example: for "a+Avg(C,3)*2",
						' nPPOpen is 5, the "+" gives nIndex 1 and nPPClose is 9, so Substring(2,
						' 8) yields "Avg(C,3)".
						nIndex = sExp.LastIndexOfAny(aList, nPPOpen)
						sToken = sExp.Substring((nIndex + 1), (nPPClose - nIndex)).Trim
						
						sToken = CParserUtils.RemoveOuterParentheses(sToken, True)
						If bWithBracket Then
							' sCondThen extends the token to the next arithmetic operator after
							' the group, or to the end of sExp, so any comparison that follows the
							' ")" becomes part of it.
							nLast = sExp.IndexOfAny(aList, nPPClose)
							If (nLast = -1) Then
								sCondThen = sExp.Substring(nIndex + 1).Trim 'To fix the case where the first element starts with '(' and contain no operator.
							Else
								sCondThen = sExp.Substring(nIndex + 1, nLast - nIndex - 1).Trim ''-1' to exclude operator
							End If
							
							sCondThen = CParserUtils.RemoveOuterParentheses(sCondThen, True)
							If (Not (sCondThen = sToken)) Then 'This will be true if the current sExp contain more than one operator. i.e. ((X = 1) And (X >0))
								' Every occurrence of the token in sExp is replaced by the name
								' from HandlePartExp. nPPClose is moved back to just past nPPOpen
								' so that the next "(" is searched for in the rewritten string.
								sNewVar = HandlePartExp(sToken, sLoopVar, bValidExp)
								If (Not bValidExp) Then
									Return Nothing
								End If
								'For the case where we have something like, Function ABC( (x=1) and (x>0) and .....)
								sExp = sExp.Replace(sToken, sNewVar)
								snewExp = sExp
								nPPClose = nPPOpen + 1
								sOldExp = sExp
								sToken = sNewVar
							End If
						End If
						
						' Recursion happens only when the token differs from the whole expression,
						' which keeps an expression that is itself one group from recursing
						' forever. Inner calls pass Nothing for sOPts, so their operators are not
						' reported.
						If (StrComp(sExp, sToken) <> 0) Then
							asParts = ParseOperands(sToken, Nothing, bWithBracket, sLoopVar, bValidExp, snewExp)
							
							If (Not (bValidExp)) Then
								Return Nothing
							End If
						End If
						
						If (asParts Is Nothing) Then
							ReDim asParts(0)
							asParts(0) = sToken
						End If
						
						For nIndexF = 0 To asParts.Length - 1
							If (asParts(nIndexF).Length > 0) Then
								sToken = asParts(nIndexF).Trim
								If (isExpression(sToken, False)) Then
									If (Not colParts.Contains(sToken)) Then
										colParts.Add(sToken)
									End If
									' Each expression part is recorded once in colParts and
									' replaced by "$" in sOldExp. The partly replaced text must
									' still pass IsValidExpression, or the whole parse fails.
									sOldExp = moUtils.ReplaceFirstFound(sOldExp, sToken, "$")
									If (Not moUtils.IsValidExpression(sOldExp, True, mnOriLineNum, sOriExp)) Then
										bValidExp = False
										Return Nothing
									End If
								End If
							End If
						Next
						
						nPPOpen = sExp.IndexOf("(", nPPClose)
					End If
				End While
				
				ReplaceThePlaceHolder(asVars)
				Return asVars
			End If
		End If
	End Function
	
	Private Sub ReplaceThePlaceHolder(ByRef asVars() As String)
		Dim nIndex As Integer
		If asVars Is Nothing Then
			Return
		End If
		For nIndex = 0 To asVars.Length - 1
			If InStr(asVars(nIndex), "$") > 0 Then
				asVars(nIndex) = asVars(nIndex).Replace("$", "")
			End If
		Next 
	End Sub
	
	''' <summary>
	''' Registers the rewritten form of sExpression in moRelaExp and returns sInputFile, updated
	''' with any text replaced inside the expression. GetRelationalPiece returns the relational
	''' pieces joined by "|". Each piece is parsed with ParseOperands, and every part that
	''' IsBuiltInIndiFn recognizes is compiled by InvokeExpParser and replaced by its generated
	''' variable. Returns Nothing on a parse error, and returns sInputFile unchanged, with nothing
	''' registered, when InvokeExpParser fails.
	''' </summary>
	Private Function ParseRelationalOperands(ByVal sExpression As String, ByVal sInputFile As String, ByVal svarName As String) As String
		Dim nIndex As Integer
		Dim nIndexB As Integer
		Dim bValidExp As Boolean
		Dim asOperands() As String
		Dim asParts() As String
		Dim sOper As String
		Dim sOriginalPiece As String
		Dim sOldExp As String
		Dim sNewExp As String
		Dim sOriStr As String
		Dim sNewStr As String
		
		sOldExp = sExpression
		sNewExp = sExpression
		
		sOper = CParserUtils.GetRelationalPiece(sExpression)
		
		asOperands = Split(sOper, "|")
		
		asOperands = CParserUtils.MoveLongestFnFront(asOperands)
		
		If (asOperands Is Nothing) Then
			'There is an error in parsing the code.
			Return Nothing
		Else
			For nIndex = 0 To asOperands.Length - 1
				asOperands(nIndex) = asOperands(nIndex).Trim
				If (asOperands(nIndex).Length > 0) Then
					' bWithBracket is False here, so ParseOperands does not rewrite sub-conditions
					' through HandlePartExp.
					asParts = ParseOperands(asOperands(nIndex), Nothing, False, svarName, bValidExp)
					If (Not bValidExp) Then
						Return Nothing
					End If
					
					If (asParts Is Nothing) Then
						ReDim asParts(0)
						asParts(0) = asOperands(nIndex)
					End If
					
					asParts = CParserUtils.MoveLongestFnFront(asParts)
					If (asParts Is Nothing) Then
						Return Nothing
					End If
					'check if indi fn
					For nIndexB = 0 To asParts.Length - 1
						If (IsBuiltInIndiFn(asParts(nIndexB))) Then
							'handle individual Indicator.
							sOriStr = moUtils.RemoveParentheses(asParts(nIndexB), True)
							
							' sNewExp is passed as the text to rewrite, and the generated variable
							' comes back in sNewStr.
							If (Not InvokeExpParser(sNewExp, sOriStr, sNewStr, svarName, True)) Then
								'the problem has already been found or this is not a function call(custom defined indicators)
								Return sInputFile
							Else
								sOriStr = CParserUtils.RemoveOuterParentheses(sOriStr, False)
								sOriginalPiece = asOperands(nIndex)
								' The original piece text is kept so it can still be found in
								' sExpression after the piece itself has been rewritten.
								asOperands(nIndex) = CParserUtils.ReplaceStringWith(asOperands(nIndex), sOriStr, sNewStr.Trim, False).Trim
								sExpression = CParserUtils.ReplaceStringWith(sExpression, sOriginalPiece, asOperands(nIndex).Trim, False)
							End If
						End If
					Next 
				End If
			Next 
			
			If (StrComp(sOldExp, sExpression) <> 0) Then
				'this means that we remove the outer parenthesese for some indicator and need to update the Exe file;
				sInputFile = CParserUtils.ReplaceStringWith(sInputFile, sOldExp, sExpression)
			End If
			' Empty pieces leave doubled separators after Join, and a single Replace pass
			' collapses each "||" pair.
			sNewStr = Join(asOperands, "|")
			sNewStr = sNewStr.Replace("||", "|")
			' The key is normalized with CleanExpression and ReformatString. HandleIf, HandleWhile
			' and HandleUntil look up the trimmed condition text and return Nothing without a
			' match, so registration must happen before they run.
			sExpression = CleanExpression(sExpression, True)
			sExpression = CParserUtils.ReformatString(sExpression)
			sNewStr = CleanExpression(sNewStr, True).Trim
			
			If (Not (moRelaExp.Contains(sExpression.Trim))) Then 'Avoids parsing the same relational expression twice.
				moRelaExp.Add(sExpression.Trim, sNewStr)
			End If
			
		End If
		
		Return sInputFile
	End Function
	
	''' <summary>
	''' Compiles one indicator expression into generated code and replaces it in sInputFile with the
	''' variable from DeclareVariables, which is also returned in sNewExp. Results are cached in
	''' moExpFunc, so a repeated expression is only substituted. Returns False when the syntax check
	''' fails, when HasArgument finds nothing to compile, or when the body parse fails. In that last
	''' case, sInputFile and the cache have already been updated.
	''' </summary>
	Private Function InvokeExpParser(ByRef sInputFile As String, ByVal sExpression As String, Optional ByRef sNewExp As String = Nothing, Optional ByVal sVarName As String = Nothing, Optional ByVal bInd As Boolean = False) As Boolean
		Dim bNoError As Boolean
		Dim asArgs() As ArgumentsSet
		Dim sOldCode As String
		Dim bHas As Boolean
		Dim sNewCode As String
		Dim sDecVar As String
		Dim sOldExp As String
		bNoError = True
		
		sExpression = CParserUtils.RemoveOuterParentheses(sExpression, True)
		sOldExp = sExpression
		
		' Removing spaces lets "Avg(C, 3)" and "Avg(C,3)" share one cache entry. The substitution
		' still searches for the text as written and inserts a leading space.
		If moExpFunc.Contains(sExpression.Replace(" ", "")) Then
			sInputFile = CParserUtils.ReplaceStringWith(sInputFile, sExpression, " " & CStr(moExpFunc.Item(sExpression.Replace(" ", ""))), False)
			sNewExp = CStr(moExpFunc.Item(sExpression.Replace(" ", "")))
			Return True
		End If
		
		' ReverseBack and CleanExpression run only after the cache lookup, whose key uses the
		' expression as received.
		sExpression = moUtils.ReverseBack(sExpression)
		
		sExpression = CleanExpression(sExpression, False)
		
		If (Not (moExpParser.CheckSyntax(sExpression, mnOriLineNum))) Then
			moUtils.AddToErrors(sOldExp, "Missing Parenthesese", mnOriLineNum)
			Return False
		Else
			' The parser receives the current globals and expression list, and its variable links
			' are cleared so that none carry over from the previous expression.
			moExpParser.Globals = msGlobalParameters
			
			moExpParser.ExpList = moExpList
			
			Dim DvarName As String = ""
			
			moExpParser.VariableLink.Clear()
			
			'For the annoying code: Sum(X - Mov(X))
			bHas = HasArgument(sExpression, asArgs, sVarName, bInd, sOldCode)
			' When HasArgument returns rewritten code for nested indicators, that code replaces
			' the expression. msGlobalParameters is then reset to msNumRec & "|",
			' CheckDatakeywords runs on the new code, and the result is handed to the parser
			' again.
			If (Not (sOldCode Is Nothing)) AndAlso (sOldCode.Length > 0) Then
				If (StrComp(sExpression, sOldCode, CompareMethod.Text) <> 0) Then 'This means that the current sExpression has nested indicator that need to be broke down
					sExpression = sOldCode
					msGlobalParameters = msNumRec & "|"
					CheckDatakeywords(sExpression)
					moExpParser.Globals = msGlobalParameters 'we need to reset the member variables because we broke down nested indicators
				End If
			End If
		End If
		
		If (Not (bHas)) Then
			Return False
		End If
		
		' mnCalls grows before InitializeCode, so each generated function gets a new number.
		mnCalls = mnCalls + 1
		' The branches differ only in whether DeclareVariables is told about arguments. Both add
		' the declaration under the space-free key, which the lookup above guarantees is not yet
		' present.
		If (asArgs Is Nothing) Then
			sNewCode = moExpParser.InitializeCode(sExpression, mnCalls, asArgs, sVarName, bInd)
			sDecVar = DeclareVariables(sOldExp, sNewCode, False, Nothing, sVarName)
			moExpFunc.Add(sOldExp.Replace(" ", ""), sDecVar.Trim)
			' Indicator calls are recorded in the function table by expression and variable name,
			' and other calls by source line number.
			If (bInd) Then
				UpdateIndFnTable(sNewCode, sOldExp, sVarName)
			Else
				UpdateIndFnTable(sNewCode, mnOriLineNum)
			End If
		Else
			sNewCode = moExpParser.InitializeCode(sExpression, mnCalls, asArgs, sVarName, bInd)
			sDecVar = DeclareVariables(sOldExp, sNewCode, True, asArgs, sVarName)
			moExpFunc.Add(sOldExp.Replace(" ", ""), sDecVar.Trim)
			If (bInd) Then
				UpdateIndFnTable(sNewCode, sOldExp, sVarName)
			Else
				UpdateIndFnTable(sNewCode, mnOriLineNum)
			End If
		End If
		
		moUtils.FunctionVariable = moExpFunc
		
		' When the whole input is exactly the expression, it is replaced outright. Otherwise the
		' expression list is updated and the occurrence in sInputFile is swapped for the declared
		' variable.
		If (StrComp(sInputFile, sOldExp) = 0) Then
			sInputFile = sDecVar
		Else
			UpdateExpList(sOldExp.Trim, sDecVar.Trim, False)
			sInputFile = CParserUtils.ReplaceStringWith(sInputFile, sOldExp.Trim, sDecVar.Trim, False)
		End If
		
		sNewExp = sDecVar
		' In the second phase, array variables are substituted and the body is syntax-checked
		' again before ParseExpression. On success, FinishUp completes the code and
		' msGlobalParameters is reset for the next expression.
		sExpression = moExpParser.ReplaceArrVar(sExpression, asArgs, bInd)
		moExpParser.InitValueDeclaration = False
		sExpression = sExpression.Trim
		If (Not (moExpParser.CheckSyntax(sExpression, mnOriLineNum))) Then
			moUtils.AddToErrors(sOldExp, "Missing Parenthesese", mnOriLineNum)
			bNoError = False
		Else
			sNewCode = moExpParser.ParseExpression(sExpression, sExpression, 0, sOldExp, mnLineCounter)
			If (sNewCode Is Nothing) Then
				bNoError = False
			Else
				moExpParser.FinishUp(sNewCode)
				msGlobalParameters = msNumRec & "|"
			End If
		End If
		
		Return bNoError
	End Function
	
	Private Function HandleBarValues(ByVal sLine As String, ByVal sLoopVar As String) As String
		Return HandleBarValues(sLine, sLoopVar, False)
	End Function
	
	''' <summary>
	''' Builds the guard that keeps a condition from running before enough bars exist. With no "["
	''' it returns a single space, meaning no guard, and it returns Nothing when FindTheMaxNumOfBars
	''' fails. Otherwise the text ends in an open "If sLoopVar &gt;= limit" line whose End If the
	''' caller supplies. Example: a constant reach with nBarBegin 10 and sLoopVar "i" gives "If i
	''' &gt;= 10" plus a line break.
	''' </summary>
	Private Function HandleBarValues(ByVal sLine As String, ByVal sLoopVar As String, ByVal bDeclAsGlobal As Boolean) As String
		Dim sVarBarEnd As String
		Dim nBarBegin As Integer
		Dim sBarCode As String
		Dim sFootageCode As String
		Dim bBarValueAsVar As Boolean
		Dim sStrComp As String
		Dim sHeadBarCode As String
		Dim sMaxEnd As String
		
		sBarCode = ""
		If (sLine.IndexOf("["c) <> -1) Then
			If (moUtils.FindTheMaxNumOfBars(sLine, nBarBegin, sVarBarEnd, bBarValueAsVar, mnOriLineNum)) Then
				If (Not (sVarBarEnd Is Nothing)) Then
					' A reach containing an operator from manOpts goes through ReformatBars with
					' header code, which is emitted before the comparison.
					If (sVarBarEnd.IndexOfAny(manOpts) = -1) Then
						sVarBarEnd = ReformatBars(sVarBarEnd, sLoopVar, False, Nothing)
					Else
						sVarBarEnd = ReformatBars(sVarBarEnd, sLoopVar, True, sHeadBarCode)
					End If
					
					If (bBarValueAsVar) Then
						'handles Bars(1000) case
						moUtils.GetTheLargest(sVarBarEnd, sMaxEnd, sFootageCode, mnVarNum, True)
					End If

					If (Not sHeadBarCode Is Nothing) Then
						sBarCode = sHeadBarCode & vbCrLf & vbTab & vbTab
					End If
					
					' The temporary name depends only on mnVarNum. A global declaration is added
					' to msHeadcode once, tracked in moVarDeclaredForBar; otherwise a local Dim is
					' emitted with the guard.
					sStrComp = CParserUtils.TempVarName(mnVarNum, False, False, False)
					If (bDeclAsGlobal) Then
						If (Not moVarDeclaredForBar.Contains(sStrComp)) Then
							moVarDeclaredForBar.Add(sStrComp)
							msHeadcode = msHeadcode & "Dim " & sStrComp & " as Integer" & vbCrLf
						End If
					Else
						sBarCode = sBarCode & "Dim " & sStrComp & " as Integer" & vbCrLf
					End If
					If (bBarValueAsVar) Then
						sBarCode = sBarCode & vbTab & vbTab & sStrComp & " = " & sMaxEnd & vbCrLf
					Else
						sBarCode = sBarCode & vbTab & vbTab & sStrComp & " = " & sVarBarEnd & vbCrLf
					End If
					sBarCode = sBarCode & vbTab & vbTab
					
					' The computed limit is never allowed below nBarBegin. Example: reach "n" with
					' nBarBegin 5 gives temp = n, then If temp < 5 Then temp = 5, then If i >=
					' temp.
					sBarCode = sBarCode & "If " & sStrComp & " < " & nBarBegin & " Then " & vbTab & vbTab & sStrComp & " = " & nBarBegin & vbCrLf
				Else
					sStrComp = nBarBegin.ToString
				End If
				
				sBarCode = sBarCode & IIf(sBarCode.Length > 0, vbTab & vbTab, "")
				sBarCode = sBarCode & "If " & sLoopVar & " >= " & sStrComp & vbCrLf
				
				If (bBarValueAsVar) Then
					'Handle X[Bars(500)] case
					If (Not (sFootageCode Is Nothing)) Then
						' Footage code is appended to msAppendFootage, counted in mnFootageLineNum
						' and recorded in the footage table.
						msAppendFootage = msAppendFootage & vbCrLf & sFootageCode
						mnFootageLineNum = mnFootageLineNum + 1
						UpdateTableFromCode(EnumLocalTables.Footage, mnOriLineNum, sFootageCode)
					End If
				End If
				
				Return sBarCode
			Else
				Return Nothing
			End If
		Else
			Return " "
		End If
	End Function
	
	''' <summary>
	''' Rewrites a ReDim of declared array variables. Each name in moArrVarNamesList gets a per-bar
	''' allocation in sCode and an outer dimension of msNumRec-1 in the returned line. Example: with
	''' X mapped to "Double", sLoopVar "i" and sError returned as "(10)", sCode gets "X(i) = New
	''' Double(10){}". Returns "" when msHeadcode already contains the line.
	''' </summary>
	Private Function HandleRedim(ByVal sLine As String, ByVal sLoopVar As String, ByRef sCode As String) As String
		Dim nIndex As Integer
		Dim asComps() As String
		Dim sCompet As String
		Dim bPreserve As Boolean
		Dim nRedimOffset As Integer
		Dim sNewLine As String
		Dim sError As String
		
		sNewLine = ""
		bPreserve = False
		sLine = sLine.Trim
		sCode = Nothing
		If (InStr(sLine, "Preserve") > 0) Then
			bPreserve = True
		End If
		
		sNewLine = IIf(bPreserve, "Redim Preserve ", "Redim ")
		' The offset skips the keyword: 15 characters for "Redim Preserve " and 5 for "Redim".
		' Option Strict Off lets the Object from IIf convert to Integer.
		nRedimOffset = IIf(bPreserve, "redim".Length + " Preserve ".Length, "Redim".Length)
		
		sCompet = Right(sLine, sLine.Length - nRedimOffset).Trim
		If (sCompet.IndexOf("'"c) <> -1) Then
			sCompet = sCompet.Substring(0, sCompet.IndexOf("'"c))
		End If
		asComps = moUtils.ParseExpWithSep(sCompet, ",", mnOriLineNum)
		
		For nIndex = 0 To asComps.Length - 1
			sCompet = moUtils.RemoveParentheses(asComps(nIndex), False, sError)
			If (moArrVarNamesList.ContainsKey(sCompet)) Then
				sCode = sCode & IIf(nIndex = 0, "", vbTab & vbTab) & sCompet & "(" & sLoopVar & ") = New " & CStr(moArrVarNamesList.Item(sCompet)) & sError & "{}" & vbCrLf
				sCompet = sCompet & "(" & msNumRec & "-1)" & sError
				sNewLine = sNewLine & sCompet & ", "
			Else
				' A name that isDeclaredNnumVar accepts makes the whole original line the result.
				' Other unknown names are reported as errors and left out.
				If (isDeclaredNnumVar(sCompet)) Then
					sNewLine = sLine & ", "
				ElseIf (sCompet.IndexOf(" "c) <> -1) Then
					moUtils.AddToErrors(sLine, "there should be spaces between keywords", mnOriLineNum)
				Else
					moUtils.AddToErrors(sLine, sCompet & " is undeclared", mnOriLineNum)
				End If
			End If
		Next 
		
		sNewLine = Left(sNewLine, sNewLine.Length - 2).Trim
		
		If (InStr(msHeadcode, sNewLine) > 0) Then
			Return ""
		Else
			Return sNewLine
		End If
	End Function
	
	''' <summary>
	''' Extracts the condition after If or ElseIf and, when moRelaExp holds it, emits the statement
	''' through HandleBitWiseExp; End If lines pass through unchanged. Example: "If a &gt; b Then x
	''' = 1" gives nPosIf 1 and nPosThen 10, so the condition is Substring(2, 7) = " a &gt; b " and
	''' sThenExp is "x = 1".
	''' </summary>
	Private Function HandleIf(ByVal sLine As String, ByVal sVarname As String) As String
		Dim bIsElseIf As Boolean
		Dim nPosIf As Integer
		Dim nPosThen As Integer
		Dim sCondForIF As String
		Dim sThenExp As String = Nothing
		Dim sKey As String
		
		If (InStr(sLine, "End If") > 0) Then
			Return sLine
		Else
			If (InStr(sLine, "else if") > 0) OrElse (InStr(sLine, "elseif") > 0) Then
				bIsElseIf = True
				sKey = "ElseIf"
			Else
				bIsElseIf = False
				sKey = "If "
			End If
			
			' InStr also finds the "If" inside "ElseIf", so the condition always starts just past
			' that keyword.
			nPosIf = InStr(sLine, "If")
			If (nPosIf > 0) Then
				nPosThen = InStr(sLine, "Then")
				If (nPosThen = 0) Then
					sCondForIF = sLine.Substring(nPosIf + 1)
				Else
					sCondForIF = sLine.Substring(nPosIf + 1, (nPosThen - nPosIf - 2))
					sThenExp = Right(sLine, ((sLine.Length - nPosThen) + 1 - ("THen".Length))).Trim
					If (Not (sThenExp Is Nothing)) AndAlso (sThenExp.Length > 0) Then
						If (sThenExp.Trim.Chars(0) = "'"c) Then
							sThenExp = Nothing
						End If
					End If
				End If
				If (Not (sThenExp Is Nothing)) Then
					' An inline statement containing Else or ":" is reported as unsupported.
					If (InStr(sThenExp, " Else ") > 0) OrElse (sThenExp.IndexOf(":"c) <> -1) Then
						moUtils.AddToErrors(Nothing, "This structure is not supported.", mnOriLineNum)
						Return Nothing
					End If
				End If
				
				sCondForIF = sCondForIF.Trim
				If moRelaExp.ContainsKey(sCondForIF) Then
					Return HandleBitWiseExp(sCondForIF, sVarname, sKey, sThenExp, Nothing)
				End If
			End If
		End If
		
		Return Nothing
	End Function
	
	''' <summary>
	''' Handles While, Do While and Loop While for conditions registered in moRelaExp.
	''' NeedToCompareLoopCondition is set False only for Loop While, whose condition sits at the
	''' loop's end. End While passes through, with or without the space.
	''' </summary>
	Private Function HandleWhile(ByVal sLine As String, ByVal sVarname As String, ByVal bDo As Boolean, ByVal bLoop As Boolean) As String
		Dim nPos As Integer
		Dim sExp As String
		Dim sReportExp As String
		Dim sKey As String
		
		If (InStr(sLine.Replace(" ", ""), "EndWhile") > 0) Then
			Return sLine
		End If
		
		nPos = InStr(sLine, "While")
		If (nPos > 0) Then
			' InStr is 1-based, so nPos + 5 - 1 is the 0-based index just past "While".
			sExp = sLine.Substring(nPos + "While".Length - 1).Trim
			If moRelaExp.ContainsKey(sExp) Then
				If bDo Then
					sKey = ("Do While")
					moUtils.NeedToCompareLoopCondition = True
				ElseIf bLoop Then
					sKey = ("Loop While")
					moUtils.NeedToCompareLoopCondition = False
				Else
					sKey = ("While")
					moUtils.NeedToCompareLoopCondition = True
				End If
				If (sKey.Length > 0) Then
					sReportExp = HandleBitWiseExp(sExp, sVarname, sKey)
					Return sReportExp
				End If
			End If
		End If
		
		Return Nothing
	End Function
	
	Private Function HandleBitWiseExp(ByVal sBitWiseExp As String, ByVal sLoopVar As String, ByVal sKey As String) As String
		Return HandleBitWiseExp(sBitWiseExp, sLoopVar, sKey, Nothing, Nothing)
	End Function
	
	''' <summary>
	''' Builds the statement for a registered condition. The bar guard is kept in
	''' msRepeatedCondition, the stored operands go through PreProcessRelWithIIF, and
	''' HandleRelaExpVars builds the statement. When preprocessing yields footage code, that code
	''' goes first, wrapped in the guard and closed with End If if a guard exists. An empty result
	''' becomes " " so callers can tell it apart from the Nothing returned on failure.
	''' </summary>
	Private Function HandleBitWiseExp(ByVal sBitWiseExp As String, ByVal sLoopVar As String, ByVal sKey As String, ByVal sThenExp As String, ByRef sBarCode As String) As String
		Dim sFootCode As String
		Dim sLoopBar As String
		Dim sNewCond As String
		Dim sReportExp As String
		
		sBitWiseExp = sBitWiseExp.Trim
		
		sLoopBar = HandleBarValues(sBitWiseExp, sLoopVar)
		
		If (sLoopBar Is Nothing) Then
			Return Nothing
		Else
			msRepeatedCondition = sLoopBar
			sNewCond = PreProcessRelWithIIF(CStr(moRelaExp.Item(sBitWiseExp)), sBitWiseExp, sLoopVar, sFootCode)
			If (sFootCode Is Nothing) OrElse (sFootCode.Length = 0) Then
				sReportExp = HandleRelaExpVars(sLoopVar, sNewCond, sBitWiseExp, sKey, sThenExp, Nothing)
			Else
				' A condition without bar references gets " " from HandleBarValues, so no guard
				' wraps the footage code.
				If (sLoopBar Is Nothing) OrElse (sLoopBar.Trim.Length = 0) Then
					sReportExp = sFootCode & vbTab & HandleRelaExpVars(sLoopVar, sNewCond, sBitWiseExp, sKey, sThenExp, sBarCode)
				Else
					sLoopBar = sLoopBar & vbTab & sFootCode & vbTab & "End If" & vbCrLf
					sReportExp = sLoopBar & vbTab & HandleRelaExpVars(sLoopVar, sNewCond, sBitWiseExp, sKey, sThenExp, sBarCode)
				End If
			End If
		End If
		If (sReportExp Is Nothing) OrElse (sReportExp.Length = 0) Then
			sReportExp = " "
		End If
		
		Return sReportExp
	End Function
	
	''' <summary>
	''' Only Do Until and Loop Until are produced. For a bare Until, sKey stays empty and Nothing is
	''' returned.
	''' </summary>
	Private Function HandleUntil(ByVal sLine As String, ByVal sVarname As String, ByVal bDo As Boolean, ByVal bLoop As Boolean) As String
		Dim nPos As Integer
		Dim sExp As String
		Dim sReportExp As String
		Dim sKey As String
		
		sKey = ""
		nPos = InStr(sLine, "Until")
		If (nPos > 0) Then
			sExp = sLine.Substring(nPos + "Until".Length - 1).Trim
			If moRelaExp.ContainsKey(sExp) Then
				If bDo Then
					sKey = ("Do Until")
					moUtils.NeedToCompareLoopCondition = True
				ElseIf bLoop Then
					sKey = ("Loop Until")
					moUtils.NeedToCompareLoopCondition = False
				End If
				If (sKey.Length > 0) Then
					sReportExp = HandleBitWiseExp(sExp, sVarname, sKey)
					Return sReportExp
				End If
			End If
		End If
		
		Return Nothing
	End Function
	
	Private Function HandleWhile(ByVal sLine As String, ByVal sVarname As String) As String
		Return HandleWhile(sLine, sVarname, False, False)
	End Function
	
	''' <summary>
	''' The text after "Do" is passed to HandleWhile or HandleUntil with bDo set, and a Do without a
	''' condition is returned unchanged.
	''' </summary>
	Private Function HandleDo(ByVal sLine As String, ByVal sVarname As String) As String
		Dim nPos As Integer
		Dim sExp As String
		
		nPos = InStr(sLine, "Do")
		If (nPos > 0) Then
			'this line is found 
			sExp = sLine.Substring(nPos + "DO".Length - 1)
			If InStr(sExp, "while") > 0 Then
				Return HandleWhile(sExp, sVarname, True, False)
			ElseIf InStr(sExp, "Until") > 0 Then
				Return HandleUntil(sExp, sVarname, True, False)
			Else
				Return sLine
			End If
		End If
		
		Return Nothing
	End Function
	
	''' <summary>
	''' The keyword position comes from sLine, but the selector is cut from sOriLine, so both must
	''' share the same layout up to "Case". Exceptions that FilterNativeException accepts are logged
	''' and yield Nothing; other exceptions propagate.
	''' </summary>
	Private Function HandleSelect(ByVal sLine As String, ByVal sVarname As String, ByVal sOriLine As String) As String
		Dim nPos As Integer
		Dim sExp As String
		Dim bDummy As Boolean
		Dim sCaseEx As String
		
		Dim sCode As String = String.Empty
		Try
			sCaseEx = Nothing
			nPos = InStr(sLine, "Case")
			
			If (nPos > 0) Then
				sExp = sOriLine.Substring(nPos + "Case".Length - 1)
				sCaseEx = sCaseEx & " Select Case "
				sExp = ParseOriLine(sExp, sVarname, True, bDummy)
				If (bDummy) Then
					Return Nothing
				Else
					If (sExp.Length > 0) Then
						sCaseEx = sCaseEx & sExp
					End If
					Return sCaseEx
				End If
			End If

			Return Nothing
		
		Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sCode)
			AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCode, True)
		End Try
		
		Return Nothing
	End Function
	
	''' <summary>
	''' Rebuilds a Case line. Each comma-separated value is parsed with ParseOriLine, and an inline
	''' statement after ":" is parsed with ParseLine and indented on a new line. Example: "Case 1,
	''' 2: x = 3" gives phrases "1" and "2" and sThen "x = 3". Positions found in sLine are applied
	''' to sOriLine, so the two must align.
	''' </summary>
	Private Function HandleCase(ByVal sLine As String, ByVal sVarname As String, ByVal sOriLine As String) As String
		Dim nIndex As Integer
		Dim asPhrases() As String
		Dim nPos As Integer
		Dim sCaseEx As String
		Dim bHasError As Boolean
		Dim sExp As String
		Dim sThen As String = Nothing
		Dim sOriCode As String
		
		sOriCode = Nothing
		sCaseEx = Nothing
		
		If InStr(sLine.Trim, "Case Else") > 0 Then
			Return sLine
		End If
		
		nPos = InStr(sLine, "Case")
		If (nPos > 0) Then
			Dim sCode As String = sLine.Substring(nPos + "Case".Length - 1)
			sOriLine = sOriLine.Substring(nPos + "Case".Length - 1)
			nPos = sCode.IndexOf(":"c)
			
			If (nPos <> -1) Then
				sThen = sCode.Substring(nPos + 1).Trim
				sCode = sCode.Substring(0, nPos).Trim
			End If
			
			If (nPos <> -1) Then
				sOriCode = sOriLine.Substring(nPos + 1).Trim
				sOriLine = sOriLine.Substring(0, nPos).Trim
			End If
			
			asPhrases = moUtils.ParseExpWithSep(sOriLine, ",", mnOriLineNum)
			
			sCaseEx = sCaseEx & " Case "
			For nIndex = 0 To asPhrases.Length - 2
				sExp = ParseOriLine(asPhrases(nIndex), sVarname, True, bHasError)
				If (bHasError) Then Return Nothing
				sCaseEx = sCaseEx & sExp.Trim & ", "
			Next 
			
			sExp = ParseOriLine(asPhrases(asPhrases.Length - 1), sVarname, True, bHasError)
			If (bHasError) Then Return Nothing
			If (sExp.Length > 0) Then
				sCaseEx = sCaseEx & sExp & vbCrLf
			End If
			
			sExp = ParseLine(sThen, sVarname, True, bHasError)
			
			If (sExp.Length > 0) Then
				sCaseEx = sCaseEx & vbTab & vbTab & vbTab & sExp
				
			End If
		End If
		
		If (bHasError) Then
			Return Nothing
		Else
			Return sCaseEx
		End If
	End Function
	
	''' <summary>
	''' Rebuilds an IIF call from its three comma-separated arguments. The condition is registered
	''' through ParseRelationalOperands, which receives it as both expression and input text, then
	''' looked up in moRelaExp and rewritten by HandleRelaExpVars. Footage code from the condition
	''' goes to msInnerLoopHeader and the inner-loop table, not into the returned text.
	''' </summary>
	Private Function HandleIIF(ByVal sLine As String, ByVal sVarname As String, ByVal sOriLine As String) As String
		Dim bHasError As Boolean
		Dim sCondForIif() As String
		Dim nPos As Integer
		Dim sExp As String
		Dim sIff As String = Nothing
		Dim sFoot As String
		Dim sRetVal As String
		
		nPos = InStr(sLine, "iif")
		If (nPos > 0) Then
			sExp = sLine.Substring(nPos + "iif".Length - 1)
			sExp = moUtils.StripOffChars(sExp, True).Trim
			sOriLine = moUtils.ReverseBack(sExp)
			sCondForIif = moUtils.ParseExpWithSep(sOriLine, ",", mnOriLineNum)
			If (sCondForIif Is Nothing) Then
				Return Nothing
			Else
				sRetVal = sRetVal & "IIF("
				sExp = ParseRelationalOperands(sCondForIif(0), sCondForIif(0), sVarname).Trim
				sExp = CleanExpression(sExp, True).Trim
				sIff = CStr(moRelaExp.Item(sExp))
				sExp = HandleRelaExpVars(sVarname, sIff, sExp, Nothing, Nothing, sFoot).Trim
				If (Not (sFoot Is Nothing)) Then
					msInnerLoopHeader = msInnerLoopHeader & vbTab & vbTab & sFoot & vbCrLf
					UpdateTableFromCode(EnumLocalTables.InnerLoop, mnOriLineNum, sFoot & vbCrLf)
					sFoot = Nothing
				End If
				sRetVal = sRetVal & sExp & ", "
				sExp = ParseOriLine(sCondForIif(1), sVarname, True, bHasError)
				If (bHasError) Then Return Nothing
				If (sExp.Length > 0) Then
					sRetVal = sRetVal & sExp.Trim & ", "
				End If
				
				sExp = ParseOriLine(sCondForIif(2), sVarname, True, bHasError)
				If (bHasError) Then Return Nothing
				If (sExp.Length > 0) Then
					sRetVal = sRetVal & sExp.Trim & ")"
				End If
			End If
		End If
		
		If (bHasError) Then
			Return Nothing
		Else
			Return sRetVal
		End If
	End Function
	
	''' <summary>
	''' A bare Loop gets the guard text kept by HandleBitWiseExp prepended when mbRepeatCondition is
	''' set. Both are then cleared, so the guard is used once.
	''' </summary>
	Private Function HandleLoop(ByVal sLine As String, ByVal sVarname As String) As String
		Dim nPos As Integer
		Dim sExp As String
		
		nPos = InStr(sLine, "Loop")
		If (nPos > 0) Then
			sExp = sLine.Substring(nPos + "loop".Length - 1) 'the while clause could be on the same line as Loop
			If InStr(sExp, "while") > 0 Then
				Return HandleWhile(sExp, sVarname, False, True)
			ElseIf InStr(sExp, "Until") > 0 Then
				Return HandleUntil(sExp, sVarname, False, True)
			Else
				If (mbRepeatCondition) Then
					sLine = msRepeatedCondition & sLine
					msRepeatedCondition = Nothing
					mbRepeatCondition = False
				End If
				Return sLine
			End If
		End If
		
		Return Nothing
	End Function
	
	''' <summary>
	''' Rewrites a For statement and appends it to msLoopBody or msCode, depending on mbLoopFlag.
	''' Example: in "For i = 1 To 10 Step 2", nPosTo is 11 and nPosStep is 17, giving start clause "
	''' i = 1 ", limit " 10 " and step " 2" for TestVariable. Returns False after an error has been
	''' reported.
	''' </summary>
	Private Function HandleFor(ByVal sLine As String, ByVal sVarName As String) As Boolean
		Dim asPhrases() As String
		Dim bHasError As Boolean
		Dim nPosTo As Integer
		Dim nPosStep As Integer
		Dim sTestvarExp As String
		Dim sCode As String = ""
		Dim sOriStr As String
		Dim sNewStr As String
		Dim sOldCode As String
		Dim sNewCode As String
		
		sOldCode = sLine
		
		nPosTo = InStr(sOldCode, "To")
		If (nPosTo > 0) Then
			sOriStr = sOldCode.Substring(3, nPosTo - 4)
			asPhrases = Split(sOriStr, "=")
			sNewStr = ParseOriLine(sOriStr, sVarName, True, bHasError)
			If (bHasError) Then
				Return False
			Else
				sNewCode = sOldCode.Replace(sOriStr, " " & sNewStr.Trim & " ")
			End If
		Else
			moUtils.AddToErrors(sLine, "Invalid syntax for ""For"" Loop. Missing ""To"" ", mnOriLineNum)
			Return False
		End If
		
		nPosStep = InStr(nPosTo, sOldCode, "Step")
		If (nPosStep = 0) Then
			sOriStr = sOldCode.Substring(nPosTo + 1)
		Else
			sOriStr = (sOldCode.Substring(nPosTo + 1, (nPosStep - nPosTo - 2)))
		End If
		
		sTestvarExp = ParseOriLine(sOriStr, sVarName, False, bHasError)
		If (bHasError) Then
			Return False
		Else
			' ParseOriLine may return setup lines before the limit expression. The last line
			' becomes the limit, and the other lines are emitted ahead of the For statement.
			asPhrases = Split(sTestvarExp, vbCrLf)
			If (asPhrases.Length > 1) Then
				sTestvarExp = asPhrases(asPhrases.Length - 1)
				asPhrases(asPhrases.Length - 1) = ""
				sCode = sCode & Join(asPhrases, vbCrLf)
			End If
			
		End If
		
		sNewCode = CParserUtils.ReplaceStringWith(sNewCode, "to" & sOriStr, " To " & sTestvarExp & " ")
		
		If (nPosStep > 0) Then
			sTestvarExp = sOldCode.Substring(nPosStep + 3)
			sNewCode = TestVariable(sTestvarExp, sVarName, sNewCode, "Step")
		End If
		
		sNewCode = sCode & IIf(sCode.Length > 0, vbCrLf & vbTab & vbTab, "") & sNewCode
		
		If (mbLoopFlag) Then
			msLoopBody = msLoopBody & vbTab & vbTab & sNewCode & vbCrLf
			UpdateTableFromCode(EnumLocalTables.LoopBody, mnOriLineNum, sNewCode & vbCrLf)
		Else
			msCode = msCode & vbTab & vbTab & sNewCode & vbCrLf
			UpdateTableFromCode(EnumLocalTables.MainCode, mnOriLineNum, sNewCode & vbCrLf)
		End If
		
		Return True
	End Function
	
End Class
