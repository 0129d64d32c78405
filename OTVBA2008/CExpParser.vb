' Turns one expression into the source text of a generated VB function named _NAFunction plus a
' number, and returns the text of a call to it. InitializeCode writes the function header into
' msRootHeader and builds the call. CheckSyntax records every bracket pair in manPositions and
' checks the bar look-back. ParseExpression works through those pairs, parsing nested ones before
' the piece that holds them, and passes each piece through ProcessFunction to GenerateCode;
' FinishUp then closes the function and appends it to msMainCode. Generated lines go through
' SaveGeneratedCode into msCode, or into msPlugIns for calls met inside arithmetic operands, which
' ParseExpression moves in front of msCode. ParseExpression reads the positions left by
' CheckSyntax, and the generated loops read msLoopVar and msNumRec set by InitializeCode, so the
' calls depend on that order; Option Compare Text makes this file's plain text comparisons and
' Like tests ignore case.
Option Compare Text
Option Explicit On
Option Strict On

''' <summary>
''' Holds the state of one generation run. FinishUp empties msRootHeader and msCode, while
''' msCounters, mbInitVal and msMainCode carry over to every later function built by the same
''' instance.
''' </summary>
Friend Class CExpParser
    ''' <summary>
    ''' One entry per "(" in the checked expression, in order of appearance. An entry holds the open
    ''' position as text, then gains "|close" once its ")" is found, and a further "|1" after
    ''' ParseExpression has processed that pair; positions count from 0 in the full expression.
    ''' </summary>
    Private manPositions() As String
    Private msCode As String
    ''' <summary>
    ''' A '|'-separated record of the counters already handed out by GetNextCounter. It starts with
    ''' 0, so a request for 0 never gets 0 back.
    ''' </summary>
    Private msCounters As String = "0|" 'Added for counters
    ''' <summary>
    ''' Filled by moUtils.FindTheMaxNumOfBars in CheckSyntax. GetForLoopHeader writes mnNBars into
    ''' the generated code as a number and msNBars as text, and a '|' inside msNBars makes it use
    ''' the msFuncHeader expression instead.
    ''' </summary>
    Private mnNBars As Integer
    Private msNBars As String
    Private moVarLink As New SortedList(New CaseInsensitiveComparer)
    ''' <summary>
    ''' Set once GetForLoopHeader has emitted the declaration of the loop start variable named in
    ''' msInitVar, so later loops reuse that variable; the InitValueDeclaration property can set it
    ''' back.
    ''' </summary>
    Private mbInitVal As Boolean
    Private msInitVar As String
    ''' <summary>
    ''' Passed to moUtils.GetTheLargest in CheckSyntax, and written by GetForLoopHeader as the right
    ''' side of the bar-count assignment when msNBars holds '|'.
    ''' </summary>
    Private msFuncHeader As String
    Private msLargeFunctCode As String
    Private moArrVarList As SortedList
    Private moBarArrVarList As SortedList
    ''' <summary>
    ''' Keyed by variable name; argument and bar-number names found here get an element index at the
    ''' loop variable in the call text built by InitializeCode and ProcessSimpleArgument.
    ''' </summary>
    Private moVarList As SortedList
    Private msFuncCall As String
    Private msFuncDecl As String
    ''' <summary>
    ''' '|'-separated global parameter names: the first is the record count, and the last entry is
    ''' left empty, because the loops in InitializeCode stop one entry short of the end.
    ''' </summary>
    Private msGPara As String
    Private moExpList As SortedList
    ''' <summary>
    ''' Name of the loop index declared in the function header; every generated For loop and every
    ''' name(loop - n) rewrite uses it.
    ''' </summary>
    Private msLoopVar As String
    Private mnVarCounter As Integer
    ''' <summary>
    ''' The first global parameter name, taken in InitializeCode; generated arrays are sized by it
    ''' and looped up to it minus one.
    ''' </summary>
    Private msNumRec As String
    Private moUtils As CParserUtils
    ''' <summary>
    ''' Maps a bare argument name to its type text; SetUpVarLink checks membership and CreateVarLink
    ''' reads the type.
    ''' </summary>
    Private moArrVarNamesList As System.Collections.SortedList   'CARVE table
    ''' <summary>
    ''' Names found here are written without a '(loop)' element index in several of the
    ''' call-building branches.
    ''' </summary>
    Private moParameterList As New ArrayList 'contain the name of all parameters
    Private matArgs() As ArgumentsSet
    ''' <summary>
    ''' Second output buffer, used by SaveGeneratedCode when bSaveInPlugIn is True; ParseExpression
    ''' prepends it to msCode and empties it after each leaf ProcessFunction.
    ''' </summary>
    Private msPlugIns As String
    ''' <summary>
    ''' Function header text built by InitializeCode; FinishUp places it in front of msCode.
    ''' </summary>
    Private msRootHeader As String
    ''' <summary>
    ''' Collects every finished function; exposed as FunctionCodes.
    ''' </summary>
    Private msMainCode As String

    Friend Sub New()
    End Sub
    ''' <summary>
    ''' Most members call moUtils, so an instance built with the parameterless constructor needs
    ''' Utils set before use.
    ''' </summary>
    Friend Sub New(ByVal oUtils As CParserUtils)
        Me.New()
        moUtils = oUtils
    End Sub
    Public Property Utils() As CParserUtils
        Get
            Return moUtils
        End Get
        Set(ByVal Value As CParserUtils)
            moUtils = Value
        End Set
    End Property
    ''' <summary>
    ''' Text in the msGPara format. InitializeCode splits it on '|' twice, once for the header and
    ''' once for the call, so both lists come out in the same order.
    ''' </summary>
    Public Property Globals() As String
        Get
            Return msGPara
        End Get
        Set(ByVal Value As String)
            msGPara = Value
        End Set
    End Property
    Public Property BarArrayVariableLink() As SortedList
        Get
            Return moBarArrVarList
        End Get
        Set(ByVal Value As SortedList)
            moBarArrVarList = Value
        End Set
    End Property
    Public Property ExpList() As SortedList
        Get
            Return moExpList
        End Get
        Set(ByVal Value As SortedList)
            moExpList = Value
        End Set
    End Property
    Public Property ArrayVariableLink() As SortedList
        Get
            Return moArrVarList
        End Get
        Set(ByVal Value As SortedList)
            moArrVarList = Value
        End Set
    End Property
    ''' <summary>
    ''' Hands the names to moUtils.addVars together with moParameterList; moUtils must already be
    ''' set.
    ''' </summary>
    Public WriteOnly Property Parameters() As String()
        Set(ByVal Value As String())
            moUtils.addVars(Value, moParameterList)
        End Set
    End Property
    Public Property ArrayVariableNames() As SortedList
        Get
            Return moArrVarNamesList
        End Get
        Set(ByVal Value As SortedList)
            moArrVarNamesList = Value
        End Set
    End Property
    Public Property VariableList() As SortedList
        Get
            Return moVarList
        End Get
        Set(ByVal Value As System.Collections.SortedList)
            moVarList = Value
        End Set
    End Property
    Public Property VariableLink() As System.Collections.SortedList
        Get
            Return moVarLink
        End Get
        Set(ByVal Value As System.Collections.SortedList)
            moVarLink = Value
        End Set
    End Property
    Public Property FunctionCall() As String
        Get
            Return msFuncCall
        End Get
        Set(ByVal Value As String)
            msFuncCall = Value
        End Set
    End Property
    Public Property FunctionCodes() As String
        Get
            Return msMainCode
        End Get
        Set(ByVal Value As String)
            msMainCode = Value
        End Set
    End Property
    ''' <summary>
    ''' Exposes msLargeFunctCode, which this class only passes to moUtils.GetTheLargest in
    ''' CheckSyntax.
    ''' </summary>
    Public ReadOnly Property LargeFunctionCodes() As String
        Get
            Return msLargeFunctCode
        End Get
    End Property
    ''' <summary>
    ''' Setting False makes the next GetForLoopHeader declare a fresh loop start variable; setting
    ''' True makes it reuse msInitVar.
    ''' </summary>
    Public WriteOnly Property InitValueDeclaration() As Boolean
        Set(ByVal Value As Boolean)
            mbInitVal = Value
        End Set
    End Property
    ''' <summary>
    ''' Closes the function opened by InitializeCode: the return line and End Function go after the
    ''' body, the header goes in front, and the whole text is appended to msMainCode. Both buffers
    ''' are then cleared, so a second call without a new InitializeCode would append a body that has
    ''' no header.
    ''' </summary>
    Friend Sub FinishUp(ByVal sResult As String)
        'end the function 
        msCode = msCode + moUtils.CodeHelper("return " + sResult) + vbCrLf
        msCode = msCode + "End Function" + vbCrLf
        msCode = msRootHeader + msCode 'adding the main function header
        msMainCode += msCode ' adding the main function code and plugin code
        msRootHeader = Nothing
        msCode = Nothing    'release buffer

    End Sub
    ''' <summary>
    ''' Builds the header of _NAFunction&lt;nNum&gt; into msRootHeader and returns the text of the
    ''' matching call. The header lists the parameters from atArgs, after SetUpVarLink has given
    ''' each one a generated name, followed by the global parameters from msGPara. The call passes
    ''' the caller-side arguments in the same order. It also picks msLoopVar and msNumRec, which
    ''' every later loop relies on.
    ''' </summary>
    Friend Function InitializeCode(ByVal sExpression As String, ByVal nNum As Integer, ByVal atArgs As ArgumentsSet(), ByVal sVarName As String, ByVal bInd As Boolean) As String
        Dim aGlobalParams() As String
        Dim sOneArgument As String
        Dim nIndex As Integer
        Dim sArgName As String
        Dim nCounter As Integer
        Dim sFuncCall As String
        ' change to make sure only one loopVar would be checked every time
        msRootHeader = ""
        ' A new loop index name is chosen for each function, and the header declares it further
        ' down.
        msLoopVar = CParserUtils.TempVarName(mnVarCounter, True, True)
        msRootHeader = msRootHeader + vbCrLf + vbCrLf
        ' With no arguments, the header opens straight into the global parameters.
        If atArgs Is Nothing Then  'deal with the special case of have no argument
            msRootHeader = msRootHeader + "Private Function _NAFunction" & nNum & "("
        Else
            msRootHeader = msRootHeader + "Private Function _NAFunction" & nNum & "("

            ' SetUpVarLink must run before the loop below, because it fills the sParameterName
            ' values that the loop writes into the header.
            SetUpVarLink(sExpression, atArgs)
            For nIndex = 0 To atArgs.Length - 1
                msRootHeader = msRootHeader + "ByVal " + atArgs(nIndex).sParameterName + " As " + atArgs(nIndex).sArgumentType + ", "
            Next
        End If

        'add the global parameters(maximum bars, number of records, etc.)
        aGlobalParams = Split(msGPara, "|")
        ' Entries 0 to Length - 3 are written with a trailing comma, entry Length - 2 closes the
        ' list, and the last entry is ignored. Example: 'n|o|c|' splits into four and gives 'ByVal
        ' n as Integer, ByVal o as Single(), ByVal c as Single()) as Single()'.
        For nCounter = 0 To aGlobalParams.Length - 3
            If nCounter = 0 Then
                msRootHeader = msRootHeader + " ByVal " + aGlobalParams(nCounter) + " as Integer,"
            Else
                msRootHeader = msRootHeader + " ByVal " + aGlobalParams(nCounter) + " as Single(),"
            End If
        Next
        ' When msGPara holds a single name, such as 'n|', that name is both first and last, and it
        ' is declared as Integer.
        If aGlobalParams.Length = 2 Then
            msRootHeader = msRootHeader + " ByVal " + aGlobalParams(aGlobalParams.Length - 2) + " as Integer) as Single()" + vbCrLf + vbCrLf
        Else
            msRootHeader = msRootHeader + " ByVal " + aGlobalParams(aGlobalParams.Length - 2) + " as Single()) as Single()" + vbCrLf + vbCrLf
        End If

        msRootHeader = msRootHeader + "' The Expression to be converted is " + vbCrLf
        msRootHeader = msRootHeader + "' " + sExpression + vbCrLf + vbCrLf

        ' The loop index is declared once at the top, so every For loop emitted later can reuse
        ' it.
        msRootHeader = msRootHeader + vbTab + "Dim " + msLoopVar + " as Integer " + vbCrLf

        ' An argument whose name matches its original text is passed by name, with a '(sVarName)'
        ' index only when it has a scalar type and is found in moVarList. Other arguments go
        ' through the bar checks below or through ProcessSimpleArgument.
        If atArgs Is Nothing Then
            sFuncCall = "_NAFunction" & nNum & "("
        Else
            sFuncCall = "_NAFunction" & nNum & "( "
            For nIndex = 0 To atArgs.Length - 1

                sArgName = atArgs(nIndex).sArgumentName.Trim()
                ' Names are trimmed, then compared with the original argument text ignoring case.
                If StrComp(sArgName, atArgs(nIndex).sOriArgument, CompareMethod.Text) = 0 Then
                    ' A '(' in the declared type marks an array parameter, which receives the
                    ' whole array.
                    If atArgs(nIndex).sArgumentType.IndexOf("(") <> -1 Then
                        sFuncCall = sFuncCall & sArgName & ", "
                    Else
                        If moVarList.ContainsKey(sArgName) Then
                            sFuncCall = sFuncCall & sArgName & "(" & sVarName & "), "
                        Else
                            sFuncCall = sFuncCall & sArgName & ", "
                        End If
                    End If
                Else
                    sOneArgument = atArgs(nIndex).sOriArgument
                    sArgName = atArgs(nIndex).sArgumentName
                    If atArgs(nIndex).sArgumentType.IndexOf("(") <> -1 Then
                        ' A bar argument that is not itself a passed parameter is indexed by
                        ' sVarName; parameter names are passed whole.
                        If atArgs(nIndex).bIsBar AndAlso Not moUtils.IsInArrayList(moParameterList, sArgName) Then
                            sFuncCall = sFuncCall & sArgName & "(" & sVarName & "), "
                        Else
                            sFuncCall = sFuncCall & sArgName & ", "
                        End If
                    Else
                        ' Scalar arguments whose original text differs from their name are handled
                        ' by ProcessSimpleArgument, which returns the fragment together with its
                        ' ', '.
                        sFuncCall = sFuncCall & ProcessSimpleArgument(atArgs, sOneArgument, sVarName, sArgName, bInd, nIndex)
                    End If
                End If
            Next
        End If

        'add the global parameters to function call, make sure the order is the same as that of the 
        'when generating function declaration
        aGlobalParams = Split(msGPara, "|")
        ' This list must follow the same order as the header loop above; each name is passed as it
        ' stands.
        For nCounter = 0 To aGlobalParams.Length - 3
            sFuncCall = sFuncCall & aGlobalParams(nCounter) & ", "
        Next
        ' msNumRec is set here, so GetForLoopHeader has no record-count name before InitializeCode
        ' has run.
        msNumRec = aGlobalParams(0)
        ' The last used entry closes the call with ' )', matching the closing parameter of the
        ' header.
        sFuncCall = sFuncCall & aGlobalParams(aGlobalParams.Length - 2) & " )"

        Return sFuncCall
    End Function

    ''' <summary>
    ''' Returns the call-text fragment, ending in ', ', for a scalar argument whose original text
    ''' differs from its name. Only when bInd is set and the original text holds '[' is the bar
    ''' look-back turned into an index of the form base(loop - bars), with sLoopVar as the loop;
    ''' otherwise the key is passed plainly.
    ''' </summary>
    Private Function ProcessSimpleArgument(ByRef atArgs As ArgumentsSet(), ByVal sOriName As String, ByVal sLoopVar As String, ByVal sKey As String, ByVal bInd As Boolean, ByVal nCurrentIndex As Integer) As String
        Dim sBarNums As String
        Dim nTempIdx As Integer
        Dim sFuncCall As String = Nothing
        If sOriName.IndexOf("[") <> -1 Then
            If bInd Then
                ' sBarNums is the bar-number text from moUtils.GetBarNum, and nTempIdx is the
                ' position that moUtils.ContainsArgName reports in atArgs; the branches below
                ' treat -1 as no match.
                sBarNums = moUtils.GetBarNum(sOriName, sLoopVar, 0)
                nTempIdx = moUtils.ContainsArgName(sBarNums, sOriName, atArgs, False)

                ' With no bar-number text, the argument is passed whole if it is an array, and
                ' otherwise as its element at the loop index.
                If sBarNums Is Nothing Then
                    If atArgs(nCurrentIndex).bIsArray Then
                        sFuncCall = sFuncCall & sKey & ", "
                    Else
                        sFuncCall = sFuncCall & sKey & "(" & sLoopVar & "), "
                    End If

                ElseIf String.Compare(sBarNums, sKey, True) = 0 Then
                    ' Here the bar number is the argument itself. With loop L and key k, an array
                    ' is passed whole if k is a parameter, and as k(L) if not.
                    If atArgs(nCurrentIndex).bIsArray Then
                        If moUtils.IsInArrayList(moParameterList, sKey) Then
                            sFuncCall = sFuncCall & sKey & ", "
                        Else
                            sFuncCall = sFuncCall & sKey & "(" & sLoopVar & "), "
                        End If
                    Else
                        ' For a scalar that is not a parameter the offset is read per bar, giving
                        ' base(L - k(L)); for a parameter it gives base(L - k).
                        If Not moUtils.IsInArrayList(moParameterList, sKey) Then
                            sFuncCall = sFuncCall & moUtils.RemoveParentheses(sOriName, True) & "(" & sLoopVar & " - " & sBarNums & "(" & sLoopVar & ")) , "
                        Else
                            sFuncCall = sFuncCall & moUtils.RemoveParentheses(sOriName, True) & "(" & sLoopVar & " - " & sBarNums & ") , "
                        End If
                    End If

                ElseIf String.Compare(sBarNums, sKey, True) <> 0 AndAlso nTempIdx <> -1 Then
                    ' Another argument supplies the bar number: a passed parameter is used as it
                    ' is, and anything else is used as its element at the loop index.
                    If moUtils.IsInArrayList(moParameterList, sBarNums) Then
                        sFuncCall = sFuncCall & moUtils.RemoveParentheses(sOriName, True) & "(" & sLoopVar & " - " & sBarNums & "), "
                        ' A non-array argument at nTempIdx takes over this argument's generated
                        ' parameter name. The header was already written, so only later readers of
                        ' atArgs see the change.
                        If Not atArgs(nTempIdx).bIsArray Then atArgs(nTempIdx).sParameterName = atArgs(nCurrentIndex).sParameterName
                    Else
                        sFuncCall = sFuncCall & moUtils.RemoveParentheses(sOriName, True) & "(" & sLoopVar & " - " & sBarNums & "(" & sLoopVar & ")) , "
                    End If
                Else
                    ' A bar number naming a variable in moVarList becomes its element at the loop
                    ' index, and anything else is used as written; bars '3' gives base(L - 3).
                    If moVarList.ContainsKey(sBarNums.Trim()) Then  'check to see is it a variable
                        sBarNums = sBarNums & "(" & sLoopVar & ")"
                    End If
                    sFuncCall = sFuncCall & moUtils.RemoveParentheses(sOriName, True) & "(" & sLoopVar & " - " & sBarNums & ") , "
                End If
            Else
                ' Without bInd the bracketed text is not processed, and only the key is passed.
                sFuncCall = sFuncCall & sKey & ", "
            End If
        Else
            sFuncCall = sFuncCall & sKey & ", "
        End If

        Return sFuncCall

    End Function

    ''' <summary>
    ''' Appends sKey to a '|'-separated list unless an entry matching it as a whole, ignoring case,
    ''' is already there. A leading '|' is added for the search so that the first entry can also be
    ''' matched with bars on both sides. Example: 'a|' with key 'b' becomes '|a|b|', while 'a|b|'
    ''' with key 'a' comes back unchanged.
    ''' </summary>
    Private Function AddToArguments(ByVal sArguments As String, ByVal sKey As String) As String
        ' this will add the key to argument only if the key isn't there
        If sArguments(0) = "|" Then
            sArguments = sArguments + "|"
            If InStr(sArguments, "|" + sKey + "|", CompareMethod.Text) > 0 Then
                sArguments = Left(sArguments, sArguments.Length - 1)
                Return sArguments
            Else
                sArguments = sArguments + "|" + sKey
                Return sArguments
            End If
        Else
            sArguments = "|" + sArguments
            If InStr(sArguments, "|" + sKey + "|", CompareMethod.Text) > 0 Then
                sArguments = Right(sArguments, sArguments.Length - 1)
                Return sArguments
            Else
                sArguments = sArguments + sKey + "|"
                Return sArguments
            End If
        End If
    End Function

    ''' <summary>
    ''' Gives each argument a generated parameter name through CreateVarLink. The name is looked up
    ''' with RemoveParentheses applied; only a hit in the CARVE table takes the table path, and both
    ''' the moVarList hit and the fallback take the other path.
    ''' </summary>
    Private Sub SetUpVarLink(ByVal sExpression As String, ByVal atArgs As ArgumentsSet())
        Dim nCounter As Integer
        Dim sOneArgument As String
        For nCounter = 0 To atArgs.Length - 1 'To prepare for the ARGS ======= ARGS and ARRAYS ===== ARRAY_
            sOneArgument = moUtils.RemoveParentheses(atArgs(nCounter).sArgumentName, False).Trim()

            If moArrVarNamesList.ContainsKey(sOneArgument) Then
                CreateVarLink(sExpression, True, atArgs(nCounter))
            ElseIf moVarList.ContainsKey(sOneArgument) = True Then
                CreateVarLink(sExpression, False, atArgs(nCounter))
            Else
                CreateVarLink(sExpression, False, atArgs(nCounter))
            End If
        Next
    End Sub
    ''' <summary>
    ''' Writes a new sParameterName into tArg, which is passed by reference so the change stays in
    ''' the caller's array. For a CARVE-table name, a '(' in the argument name picks TempVarName and
    ''' its absence picks TempArrayVarName. Otherwise a '(' in the declared type picks
    ''' TempArrayVarName, and TempVarName is used for the rest.
    ''' </summary>
    Private Sub CreateVarLink(ByVal sExpression As String, ByVal bArrList As Boolean, ByRef tArg As ArgumentsSet)
        ' now we begin parsing the sExpression
        Dim chDelimeter() As Char = {"+"c, "-"c, "/"c, "*"c, ")"c, ","c}
        Dim sExp As String = sExpression.Replace(" ", "")
        sExp = sExp.ToLower  ' added to make it case insensitive on Wednesday August 16,2000

        Dim sArgName, sArgType, sParaName As String

        sArgName = tArg.sArgumentName.Trim()
        If bArrList Then 'USING THE CARVE TABLE
            sArgType = moUtils.RemoveParentheses(sArgName, False)
            ' The type text is read from the CARVE table under the bare name; it only steers
            ' nothing here and is not stored in tArg.
            sArgType = CType(moArrVarNamesList(sArgType), String).Trim()
            If sArgName.IndexOf("(") <> -1 Then
                sParaName = CParserUtils.TempVarName(mnVarCounter, True, False)
                tArg.sParameterName = sParaName.Trim()
            Else
                sParaName = CParserUtils.TempArrayVarName(mnVarCounter, True)
                tArg.sParameterName = sParaName.Trim()
            End If
        Else 'FOR NON-ARRAY
            sArgType = tArg.sArgumentType
            If sArgType.IndexOf("(") <> -1 Then
                sParaName = CParserUtils.TempArrayVarName(mnVarCounter, True)
                tArg.sParameterName = sParaName.Trim()
            Else
                sParaName = CParserUtils.TempVarName(mnVarCounter, True, False)
                tArg.sParameterName = sParaName.Trim()
            End If
        End If

    End Sub
    ''' <summary>
    ''' Records every bracket pair of sExpression in manPositions, and returns False on a ')' with
    ''' no open '(' or on a '(' left open. It then lets moUtils.FindTheMaxNumOfBars fill mnNBars and
    ''' msNBars. A failure there is logged with AddToErrors, but the method still returns True.
    ''' </summary>
    Friend Function CheckSyntax(ByVal sExpression As String, ByVal nLineNum As Integer) As Boolean
        Dim chDelimeter() As Char = {"("c, ")"c}
        Dim nIndex As Integer
        Dim bIsArray As Boolean

        Dim nCurrentCount As Integer = 0
        ' CheckSyntax only needs to be called once 
        ' should not be called recursively
        Dim nPos As Integer
        Dim nOpenBracketPos As Integer

        nPos = 0

        ' Positions from an earlier expression are dropped, so the new pairs start at index 0.
        manPositions = Nothing
        Dim sOriExpress As String = sExpression 'store the original expression, make changes to string
        While sExpression.Length > 0
            ' nPos tracks the absolute position: after each bracket the rest of the string is cut
            ' off, and nPos + 1 is where that rest begins. Example: in 'a(b(c))' the brackets sit
            ' at 1, 3, 5 and 6, which gives {'1|6', '3|5'}.
            nCurrentCount = sExpression.IndexOfAny(chDelimeter)
            If nCurrentCount = -1 Then Exit While
            nPos = nPos + nCurrentCount
            If sExpression(nCurrentCount) = "(" Then
                ReDim Preserve manPositions(nIndex)
                manPositions(nIndex) = nPos.ToString

                sExpression = sExpression.Substring(nCurrentCount + 1)
                nPos = nPos + 1
                nIndex = nIndex + 1 'add 6-29-2000
            ElseIf sExpression(nCurrentCount) = ")" Then
                ' A ')' closes the most recent '(' that is still open, which is the last entry
                ' without '|'.
                nOpenBracketPos = FindTheOpenBracket()
                If nOpenBracketPos = -1 Then
                    Return False ' need to handle the case where there is a sudden ")" without a "("
                End If
                manPositions(nOpenBracketPos) = manPositions(nOpenBracketPos) + "|" + CType(nPos, String)
                sExpression = sExpression.Substring(nCurrentCount + 1)
                nPos = nPos + 1
            End If
        End While

        ' nPos stays 0 only when the expression has no brackets at all.
        If nPos > 0 Then
            ' need to check if all the brackets are closed
            If FindTheOpenBracket() <> -1 Then Return False
        End If


        ' need to check the bar num
        If moUtils.FindTheMaxNumOfBars(sOriExpress, mnNBars, msNBars, bIsArray, nLineNum) = False Then  'added nLineNum on 4/6/2001
            moUtils.AddToErrors(sOriExpress, "Iinvalid Bar Number", nLineNum, False)
        ElseIf bIsArray Then
            ' Only an array bar count reaches GetTheLargest; msFuncHeader is emitted later by
            ' GetForLoopHeader when msNBars holds '|'.
            moUtils.GetTheLargest(msNBars, msFuncHeader, msLargeFunctCode, mnVarCounter, False)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Turns the bracket pair at index nCounter of manPositions, and everything nested in it, into
    ''' generated code, and returns the name or text that stands for sPiece. Assigning to
    ''' ParseExpression sets the result, while calling it with arguments recurses. Each nested pair
    ''' is parsed first, marked done with CleanPositionArray, and its text in sPiece is replaced by
    ''' the returned name; a piece with nothing left nested goes to ProcessFunction.
    ''' </summary>
    Friend Function ParseExpression(ByVal sExpression As String, ByVal sPiece As String, ByVal nCounter As Integer, ByVal sOriExp As String, ByVal nLineCounter As Integer) As String
        ' Will first test for the condition sExpression is surrounded by a pair of bracket.
        ' If not, will call ProcessFunction.
        'this is a recursive function
        Dim nOpenBracket As Integer, nInnerIndex As Integer, nCloseBracket As Integer, nNextEndPos As Integer
        Dim sToBeReplaced As String = Nothing
        ParseExpression = Nothing
        While nCounter >= 0
            ' need to test if it is another level nested or not
            If IsNested(nOpenBracket, nCloseBracket, nCounter, nNextEndPos) Then

                'sToBeReplaced is catched here, so will be used to perform the functin replacement
                ' seems that will only deal with the smallest

                sToBeReplaced = sExpression.Substring(nOpenBracket + 1, nCloseBracket - nOpenBracket)

                ' The text taken runs from just after this pair's '(' through the inner pair's
                ' ')', so it also holds any operands before the inner call. An IIF found here is
                ' rejected, and Nothing is returned.
                If sToBeReplaced.ToLower.StartsWith("iif") Then
                    moUtils.AddToErrors(sOriExp, " can't have IIF nested in another function", 0, False)
                    Return Nothing
                End If
                ' The recursion always starts at index nCounter + 1, the entry right after this
                ' pair.
                ParseExpression = ParseExpression(sExpression, sToBeReplaced, nCounter + 1, sOriExp, nLineCounter)
                'this member of the pair of bracket is functionized
                ' position array need to be cleaned properly  5/20/2001
                CleanPositionArray(nCounter + 1)
                'gets a math expression with all the bracket replaced by loops.
                sPiece = sPiece.Replace(sToBeReplaced, ParseExpression)
                'finding other member of the pair of bracket in the same level
                nInnerIndex = nCounter + 1
                ' Later pairs that close before this pair's close are siblings inside the same
                ' bracket; each one is parsed through ParseSpecialExpression and replaced in the
                ' same way.
                While nInnerIndex < manPositions.Length

                    If IsMoreInThisLevel(nInnerIndex, nNextEndPos) Then
                        ParseExpression = ParseSpecialExpression(sExpression, nInnerIndex, sToBeReplaced, sOriExp, nLineCounter)
                        'this member of the pair of bracket is functionized
                        ' position array need to be cleaned properly  5/20/2001
                        CleanPositionArray(nInnerIndex)
                        'gets a math expression with all the bracket replaced by loops.
                        sPiece = sPiece.Replace(sToBeReplaced, ParseExpression)
                    Else
                        ' The first pair lying outside ends the scan, and sPiece with its
                        ' replacements becomes the result; the outer loop then calls IsNested
                        ' again.
                        ParseExpression = sPiece
                        Exit While
                    End If
                End While
            ElseIf Not CParserUtils.IsBoolExp(sPiece) AndAlso Not sPiece.Trim.ToLower.StartsWith("iif") Then
                ' No unmarked pair is nested here, so the whole piece goes to ProcessFunction as a
                ' call or a plain group.
                ParseExpression = ProcessFunction(sPiece, nOpenBracket, False)
                'deal with plugin here
                msCode = msPlugIns + msCode
                ' The line above puts the code saved in msPlugIns while this piece was processed
                ' in front of msCode, so arrays built for calls inside operands are declared and
                ' filled before the lines that read them; emptying msPlugIns keeps that text from
                ' being moved twice.
                msPlugIns = ""
                Exit While
            Else
                ' Boolean expressions, and an IIF at this level, end with an error and a Nothing
                ' result.
                moUtils.AddToErrors(sOriExp, "Boolean expressions are not allowed here ", nLineCounter, False)
                Return Nothing
            End If
        End While
    End Function
    ''' <summary>
    ''' Finds the text of a sibling pair for ParseExpression. It takes everything between the
    ''' previous entry's close and this entry's close, then cuts off the leading part up to an
    ''' operator or comma, so only the sibling call remains; sToBeReplaced is ByRef, so the caller
    ''' replaces exactly this text. Example: in 'f(g(a),x+h(b))' with {'1|13','3|5|1','10|12'},
    ''' index 2 gives ',x+h(b)', the '+' wins over the comma, and 'h(b)' is parsed.
    ''' </summary>
    Private Function ParseSpecialExpression(ByVal sExpression As String, ByVal nCounter As Integer, ByRef sToBeReplaced As String, ByVal sOriExp As String, ByVal nLineCounter As Integer) As String
        'Recursive function
        'this will take care of the situation when two things are grouped together and are inside of a function, 
        'for example _NAFunction1(a+b[3]*c+d ,e-f)
        Dim chDelimeter() As Char = {"+"c, "-"c, "*"c, "/"c}
        Dim nIndex As Integer = -1
        Dim nFunctionStart As Integer
        Dim nRightBound As Integer      'right bound is the end of the function
        Dim asTemp() As String
        Dim nComa As Integer
        Dim nOpenBracketIndex As Integer
        Dim nChDelimeter As Integer
        Dim nOpDelimeter As Integer

        'get the operator start index and bracket start index
        ' get the function start position
        asTemp = Split(manPositions(nCounter), "|")
        ' nFunctionStart holds this pair's close position, the second field of the entry.
        nFunctionStart = Integer.Parse(asTemp(1))


        'get the pattern end position
        asTemp = Split(manPositions(nCounter - 1), "|")
        sToBeReplaced = sExpression.Substring(Integer.Parse(asTemp(1)) + 1, nFunctionStart - Integer.Parse(asTemp(1)))

        ' The candidate cut is the first operator, or the second operator when it still lies
        ' before the '('; it is then weighed against the comma position.
        nChDelimeter = sToBeReplaced.IndexOfAny(chDelimeter)
        If nChDelimeter <> -1 Then
            nIndex = sToBeReplaced.IndexOfAny(chDelimeter, nChDelimeter + 1)
        End If
        nComa = sToBeReplaced.IndexOf(",")
        nOpenBracketIndex = sToBeReplaced.IndexOf("(")

        If nIndex > -1 And nIndex < nOpenBracketIndex Then
            nOpDelimeter = nIndex
        Else
            nOpDelimeter = nChDelimeter
        End If
        ' that will always deal with the arithmetic operators before the bracket
        If (nComa > nOpenBracketIndex Or (nOpenBracketIndex > nOpDelimeter AndAlso nOpenBracketIndex - nOpDelimeter < nOpenBracketIndex - nComa)) Then
            ' The operator wins when the comma lies after the '(', or when the operator sits
            ' closer to the '(' than the comma does; otherwise the cut is at the comma.
            nRightBound = nOpDelimeter
        Else
            nRightBound = nComa
        End If

        ' With no operator and no comma, nRightBound is -1, and the whole text is kept.
        sToBeReplaced = sToBeReplaced.Substring(nRightBound + 1)
        ' Recursing with the same index lets the sibling's own nested pairs be handled before the
        ' sibling is turned into code.
        Return ParseExpression(sExpression, sToBeReplaced, nCounter, sOriExp, nLineCounter)

    End Function

    ''' <summary>
    ''' Moves nIndex, which is the caller's loop index, past entries already marked by
    ''' CleanPositionArray, and reports whether the next unmarked pair closes before
    ''' nBoundaryEndPos. Running off the end of manPositions gives False.
    ''' </summary>
    Private Function IsMoreInThisLevel(ByRef nIndex As Integer, ByVal nBoundaryEndPos As Integer) As Boolean
        Dim asTemp() As String
        asTemp = Split(manPositions(nIndex), "|")
        'this while loop sets the value of nIndex properly by skipping the ones those have paired up.
        While asTemp.Length > 2
            nIndex = nIndex + 1
            If nIndex < manPositions.Length Then
                asTemp = manPositions(nIndex).Split(CType("|", Char))
            Else
                Return False
            End If
        End While
        If Integer.Parse(asTemp(1)) < nBoundaryEndPos Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Splits sFn into a function name and comma-separated parameters, hands them to GenerateCode,
    ''' and returns the name of the array GenerateCode declares. A name is taken only when a '('
    ''' follows a letter, digit or '_' and the first ')' is the last character; otherwise the whole
    ''' text is treated as parameters with no name. Example: 'avg(a+b,3)' gives the name 'avg' and
    ''' the parameters 'a+b' and '3'; Split ignores brackets, so any comma separates parameters.
    ''' </summary>
    Private Function ProcessFunction(ByVal sFn As String, ByVal nCounter As Integer, ByVal bSaveInPlugIn As Boolean) As String
        Dim nPos As Integer
        Dim sFname As String = Nothing
        Dim nEnd As Integer
        Dim asParameters() As String
        ProcessFunction = Nothing
        nPos = sFn.IndexOf("(")
        If nPos > 0 AndAlso sFn.Length - 1 = sFn.IndexOf(")"c) Then
            'does the character before ( is a '_' 5/22/01
            If Char.IsLetterOrDigit(sFn(nPos - 1)) OrElse sFn(nPos - 1) = "_"c Then
                'it is a function indeed get the function and eliminate the first part from sFn
                sFname = Left(sFn, nPos)
                'need to deal with nirvanaIndiFn here,
                ' if it is, need to get real fn name
                If moUtils.IsItNirvanaIndiFn(sFname) Then
                    ' A name that IsItNirvanaIndiFn recognises is swapped for the name that
                    ' GetRealFnName returns, before code is generated.
                    sFname = moUtils.GetRealFnName(sFname)
                End If
                nEnd = sFn.IndexOf(")"c)
                sFn = sFn.Substring(nPos + 1, nEnd - nPos - 1) 'order changed
            End If
            'end function name detection
            If sFn.Length = 0 Then
                ' Empty brackets, as in 'f()', produce an assignment of the bare name with no
                ' argument list.
                ProcessFunction = GenerateCode(sFname, Nothing, nCounter, bSaveInPlugIn)
            Else
                asParameters = Split(sFn, ",")
                ProcessFunction = GenerateCode(sFname, asParameters, nCounter, bSaveInPlugIn)
            End If
        Else

            asParameters = Split(sFn, ",")
            ProcessFunction = GenerateCode(sFname, asParameters, nCounter, bSaveInPlugIn)
        End If
    End Function
    ''' <summary>
    ''' Declares a new array named 'af', the fixed function name and a counter, emits the statement
    ''' that assigns the call's result to it, and returns that name. Each parameter with more than
    ''' one operand is first turned into its own arithmetic code by GetLongMathCode and replaced by
    ''' the name that returns; bar references are rewritten through ReplaceNBarsPara. paras is
    ''' changed in place, and output goes through SaveGeneratedCode.
    ''' </summary>
    Private Function GenerateCode(ByVal sFname As String, ByRef paras() As String, ByVal nCounter As Integer, ByVal bSaveInPlugIn As Boolean) As String
        Dim aoperands(), asOperators(), asprevOper() As String
        Dim bReplacement As Boolean

        Dim nCount, k, nLocalCounter As Integer
        Dim sOperators, sprevOper As String
        ' The counter is made unique before it forms the name, so two calls of the same function
        ' get different arrays.
        nCounter = GetNextCounter(nCounter)
        GenerateCode = "af" & CIDE.ScriptNameFix(sFname) & nCounter

        SaveGeneratedCode(vbTab & "Dim " & GenerateCode & "() as Single" + vbCrLf, bSaveInPlugIn)


        If Not paras Is Nothing Then
            nCount = paras.Length - 1

            ' asprevOper holds one type flag per parameter for GetLongMathCode, which treats '0'
            ' as a single Single value and any other flag as a per-bar loop. SetDefaultParams is
            ' given '1' for an unnamed group and '0' for an ordinary call, while names recognised
            ' by IsItNirvanaIndiFn take their flags from the prototype.
            If (sFname Is Nothing OrElse sFname.Length = 0) Then
                moUtils.SetDefaultParams(paras.Length, asprevOper, "1")
            ElseIf moUtils.IsItNirvanaIndiFn(sFname) Then
                sprevOper = moUtils.ParseFunctionProtoType(paras, sFname, 0, bReplacement)
                ' When the prototype cannot be applied, the method returns an empty name, although
                ' the Dim line has already been written.
                If Not bReplacement Then
                    Return ""
                End If
                asprevOper = Split(sprevOper, "|")
            Else
                moUtils.SetDefaultParams(paras.Length, asprevOper, "0")
            End If

            For k = 0 To nCount
                nLocalCounter += 1
                ' ParseOperands returns Nothing for a single value, so only parameters with
                ' operators reach GetLongMathCode. Example: 'a+b[1]*c' gives the operands 'a',
                ' 'b[1]' and 'c', and the operators '+|*|'.
                aoperands = ParseOperands(paras(k), sOperators, 0, "")
                'sOperators is catched here
                If aoperands Is Nothing OrElse aoperands.Length = 0 Then
                    ' A lone bar reference such as 'c[2]' is copied into its own array by
                    ' GenerateNBarsAgoCode, and the parameter becomes that array's name.
                    If paras(k).IndexOf("[") <> -1 Then
                        'handle the case that a parameter is a bar 
                        aoperands = New String() {paras(k)}
                        ReplaceNBarsPara(aoperands, True, bSaveInPlugIn)
                        paras(k) = aoperands(0)
                    End If
                Else
                    ' Inside an arithmetic parameter, bar references are rewritten in place, so
                    ' 'b[1]' becomes 'b(L - 1)', with L the loop index.
                    ReplaceNBarsPara(aoperands, False, bSaveInPlugIn)
                End If

                ' UBound > 0 means there are at least two operands.
                If Not aoperands Is Nothing AndAlso UBound(aoperands) > 0 Then

                    ' Splitting the operator text leaves an empty last entry, which is why
                    ' GetLongMathCode stops one entry short.
                    asOperators = Split(sOperators, "|")
                    ' nLocalCounter counts the parameters from 1 and is made unique here; it names
                    ' the result that GetLongMathCode declares.
                    nLocalCounter = GetNextCounter(nLocalCounter)
                    'the type is the item of asprevOper at the index k
                    paras(k) = GetLongMathCode(asOperators, aoperands, nLocalCounter, asprevOper(k), bSaveInPlugIn)
                End If
            Next
            ' The call line joins the parameters, which may now be generated names, with ', ';
            ' nCount is the last index.
            SaveGeneratedCode(vbTab & GenerateCode & " = " & sFname + "( ", bSaveInPlugIn)
            For k = 0 To nCount - 1
                SaveGeneratedCode(paras(k) + ", ", bSaveInPlugIn)
            Next
            ' The last parameter closes the call; with nCount 0 the loop above writes nothing, and
            ' this line carries the only parameter.
            SaveGeneratedCode(paras(nCount) + " )" + vbCrLf + vbCrLf, bSaveInPlugIn)
        Else
            ' With no parameters, the assignment takes the bare name sFname.
            SaveGeneratedCode(vbTab & GenerateCode & " = " & sFname + vbCrLf + vbCrLf, bSaveInPlugIn)
        End If
    End Function

    ''' <summary>
    ''' Rewrites each operand holding '[...]' in one of two ways. Inline, it becomes name(loop - n)
    ''' followed by any text after ']'; when bGenerateCode is set, it becomes the name of an array
    ''' filled by GenerateNBarsAgoCode, and the text after ']' is dropped. Operands without a ']'
    ''' after their '[' are left as they are.
    ''' </summary>
    Private Sub ReplaceNBarsPara(ByRef asOperands() As String, ByVal bGenerateCode As Boolean, ByVal bSaveinPlugIn As Boolean)
        Dim nStartBracketIndex, nEndBracketIndex As Integer
        Dim nIndex As Integer
        Dim sBarNum, sTempString As String

        If asOperands Is Nothing Then Exit Sub
        For nIndex = 0 To UBound(asOperands)
            sTempString = ""
            nStartBracketIndex = asOperands(nIndex).IndexOf("[")
            nEndBracketIndex = asOperands(nIndex).IndexOf("]")
            ' sTempString keeps whatever follows ']', for use in the inline form.
            If nEndBracketIndex > -1 AndAlso nEndBracketIndex + 1 < asOperands(nIndex).Length Then
                sTempString = asOperands(nIndex).Substring(nEndBracketIndex + 1)
            End If
            If nStartBracketIndex <> -1 AndAlso nEndBracketIndex >= nStartBracketIndex + 1 Then 'there is bar reference []
                sBarNum = asOperands(nIndex).Substring(nStartBracketIndex + 1, nEndBracketIndex - nStartBracketIndex - 1)
                If bGenerateCode Then
                    asOperands(nIndex) = GenerateNBarsAgoCode(asOperands(nIndex).Substring(0, nStartBracketIndex), 1, sBarNum, bSaveinPlugIn)
                Else
                    asOperands(nIndex) = asOperands(nIndex).Substring(0, nStartBracketIndex) + "(" + msLoopVar + " - " + sBarNum + ")" + sTempString
                End If

            End If
        Next
    End Sub

    ''' <summary>
    ''' Emits a loop that copies sOldName, shifted back by sNbars bars, into a new array named
    ''' sOldName plus a counter, and returns that array name. Example: 'c' with bars '2' and counter
    ''' 5 gives the body statement c5(L) = c(L - 2).
    ''' </summary>
    Private Function GenerateNBarsAgoCode(ByVal sOldName As String, ByVal nCounter As Integer, ByVal sNbars As String, ByVal bSaveInPlugIn As Boolean) As String
        GenerateNBarsAgoCode = ""
        Dim sHeader As String
        nCounter = GetNextCounter(nCounter)
        sHeader = GetForLoopHeader(nCounter, mnNBars.ToString, sOldName, bSaveInPlugIn)
        GenerateNBarsAgoCode += vbTab + moUtils.CodeHelper(sHeader & "(" + msLoopVar + ") = " + sOldName + "(" + msLoopVar + " - " + sNbars + ")")
        SaveGeneratedCode(GenerateNBarsAgoCode, bSaveInPlugIn)
        GetForLoopEnd(bSaveInPlugIn)
        Return sHeader

    End Function

    ''' <summary>
    ''' Emits the arithmetic for one parameter and returns the name that holds the result. With
    ''' sType '0' it declares a Single scalar and assigns the whole expression once. Otherwise it
    ''' opens a loop through GetForLoopHeader and assigns element by element, adding '(loop)' to
    ''' operands that are not numbers, not already indexed by the loop and not '_NAExpVar' names.
    ''' </summary>
    Private Function GetLongMathCode(ByRef aoperator() As String, ByRef aoperands() As String, ByVal nLocalCounter As Integer, ByVal sType As String, ByVal bSaveInPlugIn As Boolean) As String
        Dim bNumberCatch As Boolean = False
        Dim nCounter As Integer
        Dim soper As String
        Dim sop1, sop2 As String
        Dim sCheckArrayCount, sArrayCall As String
        If sType = "0" Then
            sArrayCall = "f" & CParserUtils.TempVarName(nLocalCounter, True, False)

            SaveGeneratedCode(vbTab + "Dim " + sArrayCall + " As Single" + vbCrLf + vbTab + sArrayCall + " = ", bSaveInPlugIn)
        Else
            ' Flags other than '0' get a loop array named 'afFn' plus nLocalCounter, assigned at
            ' each loop index.
            sArrayCall = GetForLoopHeader(nLocalCounter, mnNBars.ToString, bSaveInPlugIn)
            SaveGeneratedCode(vbTab + vbTab + sArrayCall + "(" + msLoopVar + ") =", bSaveInPlugIn)

        End If
        ' n operands pair with the first n - 1 operators. Example with flag '1': operands a, b(L -
        ' 1) and c, with '+' and '*', give afFnK(L) = a(L) + b(L - 1) * c(L).
        For nCounter = 0 To aoperator.Length - 2
            soper = aoperator(nCounter)
            sop1 = aoperands(nCounter)
            sop2 = aoperands(nCounter + 1)
            ' # 1 catch the case that the first element is number
            'swap the condition 5/20/2001
            If Not bNumberCatch Then
                'this part will deal with the situation when it is the first character 7/5/2001
                bNumberCatch = True
                ' Only the first pair writes its left operand; every later pair writes only its
                ' operator and right operand, because each left operand was the previous right
                ' one.
                If sType = "0" Then
                    SaveGeneratedCode(sop1, bSaveInPlugIn)
                ElseIf Not IsNumeric(sop1) AndAlso sop1.IndexOf("(" + msLoopVar) = -1 AndAlso InStr(sop1, "_NAExpVar", CompareMethod.Text) = 0 Then
                    'the InStr part ignores the variable part

                    If sop1.IndexOf("(") <> -1 Then ' checks if it is array 
                        ' For an operand holding '(', the text after its first character is
                        ' checked. If it is numeric the operand is kept; a recognised function
                        ' call is generated and indexed; anything else gets '(loop)' appended.
                        sCheckArrayCount = Right(sop1, sop1.Length - 1)

                        ' check if it is a function or not
                        If moUtils.IsItNirvanaIndiFn(moUtils.GetNameOnly(sop1)) Then
                            ' ProcessFunction is called with bSaveInPlugIn True, so the function's
                            ' code lands in msPlugIns, which ParseExpression moves in front of
                            ' msCode.
                            sop1 = ProcessFunction(sop1, nLocalCounter + nCounter, True)
                            sop1 = sop1 + "(" + msLoopVar + ")"
                        ElseIf Not IsNumeric(sCheckArrayCount) Then
                            sop1 = sop1 + "(" + msLoopVar + ")"
                        End If
                    Else
                        sop1 = sop1 + "(" + msLoopVar + ")"
                    End If
                    SaveGeneratedCode(sop1, bSaveInPlugIn)
                Else
                    SaveGeneratedCode(sop1, bSaveInPlugIn)
                End If
            End If
            If sType = "0" Then
                SaveGeneratedCode(" " + soper + " " + sop2, bSaveInPlugIn)
            Else
                If Not IsNumeric(sop2) AndAlso sop2.IndexOf("(" + msLoopVar) = -1 AndAlso InStr(sop2, "_NAExpVar", CompareMethod.Text) = 0 Then
                    'the InStr part ignores the variable part

                    If sop2.IndexOf(")"c) <> -1 Then ' checks if it is array 

                        ' For the right operand the last character is dropped instead, so 'b)'
                        ' becomes 'b(L))' with its trailing ')' kept, unless it is a recognised
                        ' function.
                        sCheckArrayCount = Left(sop2, sop2.Length - 1)
                        ' check if it is a function or not
                        If moUtils.IsItNirvanaIndiFn(moUtils.GetNameOnly(sop2)) Then
                            sop2 = ProcessFunction(sop2, nLocalCounter + nCounter + 1, True)
                            sop2 = sop2 + "(" + msLoopVar + ")"
                        ElseIf Not IsNumeric(sCheckArrayCount) Then
                            sop2 = sCheckArrayCount + "(" + msLoopVar + "))"
                        End If
                        SaveGeneratedCode(" " + soper + " " + sop2, bSaveInPlugIn)
                    Else
                        ' A plain name without ')' is indexed by the loop.
                        SaveGeneratedCode(" " + soper + " " + sop2 + "(" + msLoopVar + ")", bSaveInPlugIn)
                    End If

                Else
                    SaveGeneratedCode(" " + soper + " " + sop2, bSaveInPlugIn)
                End If


            End If
        Next

        SaveGeneratedCode(vbCrLf, bSaveInPlugIn)
        If sType = "1" Then   ' this means that if it is "1" and followed this if statement
            ' This Next ends the loop opened by GetForLoopHeader, after the line break written
            ' above.
            GetForLoopEnd(bSaveInPlugIn)
        End If
        ' The returned name replaces the parameter text in GenerateCode's call line.
        Return sArrayCall
    End Function

    ''' <summary>
    ''' Reads pair nCounter's open and close positions, then looks at the next entry not yet marked
    ''' by CleanPositionArray, and returns True when that pair opens before this one closes, that
    ''' is, lies inside it. nStartPos gets the open position, nOutsideIndex the close, and
    ''' nNextEndPos the next pair's close. nCounter is passed ByVal, so its advance here does not
    ''' reach the caller; the last entry, or only marked entries after it, give False.
    ''' </summary>
    Private Function IsNested(ByRef nStartPos As Integer, ByRef nNextEndPos As Integer, ByVal nCounter As Integer, ByRef nOutsideIndex As Integer) As Boolean
        Dim asTemp() As String
        If manPositions Is Nothing Then Return False
        asTemp = Split(manPositions(nCounter), "|")
        ' this line is changed 6-30-2000 from asTemp(1) to asTemp(0)
        nStartPos = Integer.Parse(asTemp(0))
        ' this line is added on Friday, July6,2000
        Dim nEndPos As Integer
        nEndPos = Integer.Parse(asTemp(1)) 'first index set from here
        nOutsideIndex = nEndPos
        If nCounter < manPositions.Length - 1 Then
            asTemp = manPositions(nCounter + 1).Split(CType("|", Char))
            'this while loop sets the value of nCounter properly by skipping the ones those have paired up.
            While asTemp.Length > 2
                nCounter = nCounter + 1
                If nCounter < manPositions.Length - 1 Then
                    asTemp = manPositions(nCounter + 1).Split(CType("|", Char))
                Else
                    Return False
                End If
            End While
            nNextEndPos = Integer.Parse(asTemp(1))
            If Integer.Parse(asTemp(0)) < nEndPos Then
                Return True
            Else
                Return False
            End If
        Else
            'this situation will be dealed with in ParseExpression because the close bracket would
            ' surely be outside of the IndexOf(nNextEndPos)
            Return False
        End If
    End Function
    ''' <summary>
    ''' Rewrites sExpression so that each argument's key, meaning its name or its original text when
    ''' bInd is set, is replaced by the generated sParameterName; it works on the text returned by
    ''' CParserUtils.ReformatString. A match needs one non-word character before the name and one
    ''' non-alphanumeric character after it, so names inside longer identifiers stay untouched.
    ''' </summary>
    Friend Function ReplaceArrVar(ByVal sExpression As String, ByVal atArgs As ArgumentsSet(), ByVal bInd As Boolean) As String
        Dim t_Str2, t_Str3 As String

        Dim sOneArgument, sKey, sArgName As String
        Dim nIndex As Integer
        Dim mat As System.Text.RegularExpressions.Match
        Dim r As System.Text.RegularExpressions.Regex
        t_Str2 = sExpression
        sExpression = CParserUtils.ReformatString(sExpression)
        If Not atArgs Is Nothing Then
            ' 11/20/2006 : replace variable names in expression by args names
            For nIndex = 0 To atArgs.Length - 1
                sOneArgument = atArgs(nIndex).sOriArgument.Trim()
                'case where its an array through, if not array pick argname as sKey
                If bInd AndAlso atArgs(nIndex).bIsArray AndAlso atArgs(nIndex).bIsBar Then
                    sKey = atArgs(nIndex).sArgumentName.Trim()
                    t_Str3 = CParserUtils.ReplaceStringWith(sOneArgument, sKey, atArgs(nIndex).sParameterName.Trim)
                    sExpression = CParserUtils.ReplaceStringWith(sExpression, sOneArgument, t_Str3)
                    sKey = atArgs(nIndex).sOriArgument.Trim()
                ElseIf Not bInd Then
                    sKey = atArgs(nIndex).sArgumentName.Trim()
                ElseIf bInd Then
                    sKey = atArgs(nIndex).sOriArgument.Trim()
                Else
                    sKey = atArgs(nIndex).sArgumentName.Trim()
                End If


                t_Str2 = CParserUtils.VarPatterns(sKey)
                sArgName = t_Str2
                r = New System.Text.RegularExpressions.Regex("[" + "\W" + "]" + t_Str2 + "[^a-zA-Z0-9]")
                mat = r.Match(sExpression)
                While mat.Success
                    ' Under bInd, a match that is exactly the key inside square brackets is
                    ' skipped, which leaves bar references such as '[k]' alone.
                    If Not bInd OrElse (bInd AndAlso StrComp(mat.Value, "[" + sKey + "]", CompareMethod.Text) <> 0) Then
                        t_Str2 = atArgs(nIndex).sParameterName.Trim()
                        If StrComp(sKey, atArgs(nIndex).sArgumentName, CompareMethod.Text) <> 0 AndAlso sKey.IndexOf("[") = -1 Then sArgName = atArgs(nIndex).sArgumentName  'restore the original varname
                        r = New System.Text.RegularExpressions.Regex(sArgName, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                        ' Only the name inside the matched text is replaced, and then every copy
                        ' of that whole matched text in sExpression is swapped, so identical
                        ' occurrences are handled in one step.
                        t_Str3 = System.Text.RegularExpressions.Regex.Replace(mat.Value, sArgName, t_Str2, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                        sExpression = sExpression.Replace(mat.Value, t_Str3)
                    End If

                    ' NextMatch keeps scanning the text that the regex first searched, not the
                    ' edited sExpression.
                    mat = mat.NextMatch()
                End While
                'redo search
                If sExpression Like "*[" + "!a-z" + "]" + sKey + "[" + "!a-z" + "]*" Then
                    t_Str2 = CParserUtils.VarPatterns(sKey)
                    sArgName = t_Str2
                    r = New System.Text.RegularExpressions.Regex("[" + "\W" + "]" + t_Str2 + "[^a-zA-Z0-9]")
                    mat = r.Match(sExpression)
                    While mat.Success
                        If Not bInd OrElse (bInd AndAlso StrComp(mat.Value, "[" + sKey + "]", CompareMethod.Text) <> 0) Then
                            t_Str2 = atArgs(nIndex).sParameterName.Trim()
                            If StrComp(sKey, atArgs(nIndex).sArgumentName, CompareMethod.Text) <> 0 AndAlso sKey.IndexOf("[") = -1 Then sArgName = atArgs(nIndex).sArgumentName  'restore the original varname
                            r = New System.Text.RegularExpressions.Regex(sArgName, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                            t_Str3 = System.Text.RegularExpressions.Regex.Replace(mat.Value, sArgName, t_Str2)
                            sExpression = sExpression.Replace(mat.Value, t_Str3)
                        End If

                        mat = mat.NextMatch()
                    End While
                End If
            Next
        End If

        Return sExpression
    End Function
    ''' <summary>
    ''' Splits one parameter into operands and returns them, with the operators found put into
    ''' sOperator as 'op|' entries in order; a parameter with no operator returns Nothing. Operators
    ''' inside the first '[...]' of the remaining text do not split it, and a sign that
    ''' moUtils.IsPlusMinus accepts at the first found position is skipped. A missing ']' and an
    ''' unskipped operator at position 0 are reported through AddToErrors.
    ''' </summary>
    Friend Function ParseOperands(ByVal sInput As String, ByRef sOperator As String, ByVal nLineNum As Integer, ByVal sOriLine As String) As String()
        Dim asParams() As String
        Dim chDelimeters() As Char = {"-"c, "+"c, "/"c, "*"c}
        Dim nIndex, nPos, nEndPos As Integer
        Dim sParam As String = Nothing
        'function to process the parameters of a function, whether it is or it is not a math expression.
        'this will seperate operands and operators so that the math can make calculation loop on long array
        ' call this function using a for loop to go thru the first array for each loop will process one parameter
        asParams = New String() {""}
        sOperator = ""
        While sInput.Length > 0
            nEndPos = 0

            nIndex = sInput.IndexOfAny(chDelimeters)
            If moUtils.IsPlusMinus(sInput, nIndex) Then
                nIndex = sInput.IndexOfAny(chDelimeters, nIndex + 1)
            End If
            'this changes introduced to avoid sInput[nEndPos] not changing problem
            nPos = sInput.IndexOf("[")
            If nPos <> -1 Then 'check if there is a paired "]" after this "["
                nEndPos = sInput.IndexOf("]", nPos)
            End If
            If nEndPos = -1 Then
                moUtils.AddToErrors(sInput, "Missing closing ""]""", nLineNum)
            End If
            ' An operator inside "[...]", as in "x[n-1]", must not split. The search moves past
            ' "]", so the whole text through "]" stays in one operand.
            If nPos < nIndex AndAlso nIndex < nEndPos Then nIndex = sInput.IndexOfAny(chDelimeters, nEndPos + 1)
            ' Example: 'a+b[1]*c' cuts 'a' at '+' and then 'b[1]' at '*', leaving 'c'; sParam
            ' becomes 'a|b[1]|c' and sOperator becomes '+|*|'.
            If nIndex > 0 Then
                sOperator += sInput(nIndex) & "|"
                sParam = sParam & sInput.Substring(0, nIndex).Trim() + "|"
                sInput = sInput.Substring(nIndex + 1).Trim()
            ElseIf nIndex = -1 Then
                ' nIndex is -1 here, so Substring(0) takes the whole remaining text as the last
                ' operand.
                sParam += sInput.Substring(nIndex + 1).Trim()
                'check if it is only one parameter
                If InStr(sParam, "|", CompareMethod.Text) = 0 Then  ' it is only a value without operator
                    asParams = Nothing
                End If
                Exit While
            Else
                moUtils.AddToErrors(sOriLine, " missing operand", nLineNum)
                Exit While
            End If
        End While
        'note that the Param will contain one extra element at the end when sParam ends with "|"' 
        'handles if the last entry is a comma.

        sParam = CParserUtils.ReplaceStringWith(sParam, "||", "|").Trim()
        If asParams IsNot Nothing Then
            ' Split turns 'a|b[1]|c' into the three operands.
            asParams = Split(sParam, "|")
        End If
        Return asParams
    End Function
    ''' <summary>
    ''' An entry without '|' has not been closed yet; scanning from the end finds the innermost open
    ''' '(', which is the one a new ')' must close.
    ''' </summary>
    Private Function FindTheOpenBracket() As Integer
        ' return the position of the last open bracket if any and -1 if not found
        If manPositions Is Nothing OrElse manPositions.Length = 0 Then
            Return -1
        End If
        For nIndex As Integer = UBound(manPositions) To 0 Step -1
            If manPositions(nIndex).IndexOf("|") < 0 Then
                Return nIndex
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Overload that names the loop's array 'afFn' plus the counter.
    ''' </summary>
    Private Function GetForLoopHeader(ByVal nCounter As Integer, ByVal initValue As String, ByVal bSaveinPlugIn As Boolean) As String
        Return GetForLoopHeader(nCounter, initValue, "afFn", bSaveinPlugIn)
    End Function
    ''' <summary>
    ''' Emits the Dim and ReDim for a new Single array sized by msNumRec, then the For line over
    ''' msLoopVar up to msNumRec - 1, and returns the array name sFname plus nCounter. The loop
    ''' starts at initValue when msNBars is Nothing. Otherwise it starts at a variable declared
    ''' once, whose value is the larger of the bar-count text and mnNBars.
    ''' </summary>
    Private Function GetForLoopHeader(ByVal nCounter As Integer, ByVal initValue As String, ByVal sFname As String, ByVal bSaveInPlugIn As Boolean) As String
        Dim nIndex, sTempVar, sBarNumExp As String
        GetForLoopHeader = sFname & nCounter
        ' variable loopVar is already defined in the beginning of the Function
        ' variable Temp var is used to store bar number on a bar based setting
        sTempVar = Nothing
        nIndex = ""
        ' use functionName as the name of the variables here
        nIndex = nIndex & vbTab & "Dim " & GetForLoopHeader & "() as Single" & vbCrLf
        nIndex = nIndex & vbTab & "ReDim " & GetForLoopHeader & "( " & msNumRec + " - 1)" & vbCrLf
        If Not msNBars Is Nothing Then
            If Not mbInitVal Then
                ' Example: msNBars '10' with mnNBars 5 emits 'If 10 > 5 Then', which sets the
                ' start variable to 10 and otherwise to 5; the comparison runs in the generated
                ' code.
                sTempVar = CParserUtils.TempVarName(mnVarCounter, True, True)
                nIndex = nIndex + vbCrLf + moUtils.CodeHelper("Dim " + sTempVar + " As Integer")
                ' A '|' in msNBars means the count comes from the msFuncHeader expression, which
                ' is first stored in a second variable.
                If msNBars.IndexOf("|") <> -1 Then
                    sBarNumExp = CParserUtils.TempVarName(mnVarCounter, True, False)
                    nIndex = nIndex + moUtils.CodeHelper("Dim " + sBarNumExp + " As Integer")
                    nIndex = nIndex + moUtils.CodeHelper(sBarNumExp & " = " & msFuncHeader)
                    nIndex = nIndex + moUtils.CodeHelper("If " & sBarNumExp & "   > " & CType(mnNBars, String) & " Then")
                    nIndex = nIndex + vbTab + moUtils.CodeHelper(sTempVar + " = " + sBarNumExp)
                Else
                    nIndex = nIndex + moUtils.CodeHelper("If " + msNBars + " > " + CType(mnNBars, String) + " Then")
                    nIndex = nIndex + vbTab + moUtils.CodeHelper(sTempVar & " = " & msNBars)
                End If
                nIndex = nIndex + moUtils.CodeHelper("Else")
                nIndex = nIndex + vbTab + moUtils.CodeHelper(sTempVar + " = " + CType(mnNBars, String))
                nIndex = nIndex + moUtils.CodeHelper("End If") + vbCrLf
                ' From here on, the For lines reuse msInitVar without declaring it again.
                mbInitVal = True
                msInitVar = sTempVar
            End If
            sTempVar = msInitVar
            nIndex = nIndex & vbTab & "For " + msLoopVar & " = " & sTempVar & " to " & msNumRec & " - 1 " & vbCrLf
        Else
            nIndex = nIndex & vbTab & "For " + msLoopVar & " = " & initValue & " to " & msNumRec & " - 1 " & vbCrLf
        End If

        SaveGeneratedCode(nIndex, bSaveInPlugIn)

    End Function
    ''' <summary>
    ''' Closes a loop opened by GetForLoopHeader with the same loop variable, into the buffer the
    ''' caller chose.
    ''' </summary>
    Private Sub GetForLoopEnd(ByVal bSaveInPlugIn As Boolean)
        SaveGeneratedCode(moUtils.CodeHelper("Next " + msLoopVar) + vbCrLf, bSaveInPlugIn)
    End Sub
    ''' <summary>
    ''' A third field marks the entry as done, because IsNested and IsMoreInThisLevel skip entries
    ''' with more than two fields.
    ''' </summary>
    Private Sub CleanPositionArray(ByVal index As Integer)
        'this part will deal with marking the close bracket of the corresponding open bracket
        manPositions(index) = manPositions(index) + "|1"
    End Sub
    ''' <summary>
    ''' Returns nCounter, or a higher value reached by steps of 4 while below 10 and steps of 1 from
    ''' 10 on, whose text does not appear in msCounters, and records it. The check is a substring
    ''' search, so a recorded 12 also makes 1 and 2 count as taken. Example: with '0|1|' recorded, 1
    ''' steps to 5, and 5 is returned.
    ''' </summary>
    Private Function GetNextCounter(ByVal nCounter As Integer) As Integer
        While msCounters.IndexOf(nCounter.ToString) <> -1
            If nCounter < 10 Then
                nCounter += 4
            Else
                nCounter = nCounter + 1
            End If
        End While
        msCounters = msCounters & CType(nCounter, String) & "|"
        Return nCounter
    End Function
    ''' <summary>
    ''' Every generated line passes through here; bSaveInPlugIn picks msPlugIns instead of msCode.
    ''' </summary>
    Private Sub SaveGeneratedCode(ByVal sCode As String, ByVal bSaveInPlugIn As Boolean)
        If bSaveInPlugIn Then
            msPlugIns = msPlugIns & sCode
        Else
            msCode = msCode & sCode
        End If
    End Sub

End Class
