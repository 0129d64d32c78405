Imports System.Reflection
Imports System.Runtime.InteropServices
Imports AlbeTix

Public Class CParser

    ''' <summary>
    ''' This is the same name as the literal passed to PushPlotFlag in the plot prologue that
    ''' ParseInternal builds, so with bPlot the procedure declaration must declare a parameter by
    ''' this name.
    ''' </summary>
    Public Const PLOTPARAM As String = "_bPlotFlag"

    ''' <summary>
    ''' These are callbacks supplied by the caller; neither Parse overload calls them, and both pass
    ''' them unchanged into CParseInfo for the later stages. DelegateGetArgType reports argument and
    ''' return types through its ByRef parameters and a Boolean result.
    ''' </summary>
    Public Delegate Function DelegateGetArgType(ByVal sVBAPath As String, ByVal sFuncName As String, ByVal nNumArgs As Integer, ByRef aoTypes() As Type, ByRef oReturnType As Type) As Boolean
    Public Delegate Function DelegateIsKeyWord(ByVal sToken As String) As Boolean
    Public Delegate Function DelegateIsNETConstant(ByVal sToken As String, ByRef oType As Type) As Boolean
    Public Delegate Function DelegateTranslateFunctionName(ByVal sName As String, ByVal bLong As Boolean) As String

    ''' <summary>
    ''' Same as the overload below, but the tokenized script text goes into a local that is then
    ''' dropped.
    ''' </summary>
    Public Shared Function Parse(ByVal sModuleName As String, _
                                 ByVal sScriptPath As String, _
                                 ByVal sScript As String, _
                                 ByVal sStartRec As String, _
                                 ByVal sEndRec As String, _
                                 ByVal sProcDeclaration As String, _
                                 ByVal sProcName As String, _
                                 ByVal sParamID As String, _
                                 ByVal sPlotFlags As String, _
                                 ByVal bCreateWrapper As Boolean, _
                                 ByVal bOptimizeCode As Boolean, _
                                 ByVal oReturnType As Type, _
                                 ByVal bPlot As Boolean, _
                                 ByVal oStatus As CParseStatus, _
                                 ByRef colLineNumbers As SortedList, _
                                 ByVal delTranslate As DelegateTranslateFunctionName, _
                                 ByVal delNativeArgType As DelegateGetArgType, _
                                 ByVal delVBAArgType As DelegateGetArgType, _
                                 ByVal delIsNETConstant As DelegateIsNETConstant, _
                                 ByVal delIsNETKeyword As DelegateIsKeyWord, _
                                 ByVal delIsOmniLanguageKeyword As DelegateIsKeyWord _
                                 ) As String

        Dim sMsg As String = String.Empty
        Try

            Dim sTokenized As String = ""
            Return Parse(sModuleName, sScriptPath, sScript, sStartRec, sEndRec, _
                         sProcDeclaration, sProcName, sParamID, sPlotFlags, bCreateWrapper, bOptimizeCode, oReturnType, bPlot, oStatus, colLineNumbers, delTranslate, delNativeArgType, delVBAArgType, _
                         delIsNETConstant, delIsNETKeyword, delIsOmniLanguageKeyword, sTokenized)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sMsg)

            ' Reached only for exceptions the filter accepts; the filter runs before the stack
            ' unwinds, and whatever it left in sMsg is appended after the managed stack trace.
            ' After logging, the function ends without a Return, so the caller receives Nothing.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)

        End Try

    End Function

    ''' <summary>
    ''' Also returns, through sTokenized, the tokenized script regenerated as code with its line
    ''' marks removed; the generated module is the function result.
    ''' </summary>
    Public Shared Function Parse(ByVal sModuleName As String, _
                                 ByVal sScriptPath As String, _
                                 ByVal sScript As String, _
                                 ByVal sStartRec As String, _
                                 ByVal sEndRec As String, _
                                 ByVal sProcDeclaration As String, _
                                 ByVal sProcName As String, _
                                 ByVal sParamID As String, _
                                 ByVal sPlotFlags As String, _
                                 ByVal bCreateWrapper As Boolean, _
                                 ByVal bOptimizeCode As Boolean, _
                                 ByVal oReturnType As Type, _
                                 ByVal bPlot As Boolean, _
                                 ByVal oStatus As CParseStatus, _
                                 ByRef colLineNumbers As SortedList, _
                                 ByVal delTranslate As DelegateTranslateFunctionName, _
                                 ByVal delNativeArgType As DelegateGetArgType, _
                                 ByVal delVBAArgType As DelegateGetArgType, _
                                 ByVal delIsNETConstant As DelegateIsNETConstant, _
                                 ByVal delIsNETKeyword As DelegateIsKeyWord, _
                                 ByVal delIsOmniLanguageKeyword As DelegateIsKeyWord, _
                                 ByRef sTokenized As String _
                                 ) As String

        Dim sMsg As String = String.Empty
        Try

            Dim oInfo As CParseInfo

            ' All per-parse settings and callbacks travel together in this object, including
            ' oStatus, whose bOK ParseInternal checks after tokenizing.
            oInfo = New CParseInfo(sStartRec, sEndRec, oReturnType, sScriptPath, oStatus, delTranslate, delNativeArgType, delVBAArgType, delIsNETConstant, delIsNETKeyword, delIsOmniLanguageKeyword)

            Return ParseInternal(oInfo, sModuleName, sScript, sProcDeclaration, sProcName, sParamID, sPlotFlags, bCreateWrapper, bOptimizeCode, bPlot, colLineNumbers, sTokenized)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sMsg)

            ' Each overload catches on its own, so an exception logged here yields Nothing, which
            ' the outer overload then returns in turn.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)

        End Try

    End Function

    ''' <summary>
    ''' The order of steps is fixed: tokenize, keep the tokenized text, build the wrapper from the
    ''' tokenized statements, convert, wrap the body, assemble the module, then strip marks.
    ''' colLineNumbers is replaced with a new list on every call, even when tokenizing fails.
    ''' </summary>
    Private Shared Function ParseInternal(ByVal oInfo As CParseInfo, _
                                          ByVal sModuleName As String, _
                                          ByVal sScript As String, _
                                          ByVal sProcDeclaration As String, _
                                          ByVal sProcName As String, _
                                          ByVal sParamID As String, _
                                          ByVal sPlotFlags As String, _
                                          ByVal bCreateWrapper As Boolean, _
                                          ByVal bOptimizeCode As Boolean, _
                                          ByVal bPlot As Boolean, _
                                          ByRef colLineNumbers As SortedList, _
                                          ByRef sTokenized As String _
                                         ) As String

        Dim sCode As String = ""
        sTokenized = ""

        ' Generate VBA functions to set parameter info, lines, etc.
        Dim sWrapper As String = ""

        Dim sVBACode As String
        Dim nLines As Integer

        colLineNumbers = New SortedList
        ' Failure is read from oInfo.oStatus after this call, not from the returned statements.
        Dim oVBAStatements As CStatements = CTokenize.Tokenize(sScript, oInfo)
        If oInfo.oStatus.bOK Then

            ' At indent level 1 the statements start four spaces in; this text keeps its line
            ' marks until the end of this function.
            sTokenized = oVBAStatements.GenerateCode(1)

            If bCreateWrapper Then
                sWrapper = MakeWrapper(oVBAStatements, sProcDeclaration, sProcName, sParamID, oInfo.oReturnType, sPlotFlags)
            End If

            Dim oNETStatements As CStatements = CBaronizer.Baronize(oInfo, oVBAStatements, bOptimizeCode)

            If bPlot Then
                ' With bPlot the body sits one level deeper inside Try, and PopPlotFlag runs in
                ' Finally, so every PushPlotFlag is paired even when the body throws. At level 1
                ' the declaration gets 4 spaces, Try and Finally get 8, and the body gets 12.
                sVBACode = CStatementBase.GetIndentation(1) & sProcDeclaration & vbCrLf & _
                           CStatementBase.GetIndentation(2) & "PushPlotFlag(_bPlotFlag)" & vbCrLf & vbCrLf & _
                           CStatementBase.GetIndentation(2) & "Try " & vbCrLf & _
                           oNETStatements.GenerateCode(3) & vbCrLf & _
                           CStatementBase.GetIndentation(2) & "Finally " & vbCrLf & _
                           CStatementBase.GetIndentation(3) & "PopPlotFlag() " & vbCrLf & _
                           CStatementBase.GetIndentation(2) & "End Try" & vbCrLf & _
                           CStatementBase.GetIndentation(1) & IIf(oInfo.oReturnType Is Nothing, "End Sub", "End Function")

            Else
                ' Without plotting the body sits at level 2 (8 spaces). The closing keyword
                ' depends on the return type: Nothing gives End Sub, any type gives End Function.
                sVBACode = CStatementBase.GetIndentation(1) & sProcDeclaration & vbCrLf & _
                           oNETStatements.GenerateCode(2) & vbCrLf & _
                           CStatementBase.GetIndentation(1) & IIf(oInfo.oReturnType Is Nothing, "End Sub", "End Function")
            End If

        End If

        ' oStatus is shared through oInfo, so this also covers failures recorded during
        ' conversion; the message gains a trailing line break.
        If Not oInfo.oStatus.bOK Then
            oInfo.oStatus.sErrorMsg &= vbCrLf
        End If

        sCode = "'#NATIVE                 ' This is native .Net code, and will not be parsed" & vbCrLf & _
                "Option Compare Text      ' String comparison is case-insensitive." & vbCrLf & _
                vbCrLf & _
                "Public Module " & sModuleName & vbCrLf & _
                 sWrapper & vbCrLf


        nLines = sCode.Split(vbCrLf.ToCharArray).Length


        ' On failure sVBACode was never assigned, and VB concatenates Nothing as an empty string,
        ' so the module shell with an empty wrapper is still returned.
        sCode &= sVBACode & vbCrLf & _
                 "End Module" & vbCrLf

        ' Marks are stripped from the finished module rather than from the body alone, so the
        ' generated line numbers in colLineNumbers also count the header and wrapper lines. The
        ' tokenized text is stripped without recording a map.
        sTokenized = TakeLineMarks(sTokenized, Nothing)
        Return TakeLineMarks(sCode, colLineNumbers)

    End Function

    ''' <summary>
    ''' Takes the script-line marks off the generated code; colLineNumbers (when given) gets each
    ''' marked line: generated line -> script line, both counted from 1.
    ''' </summary>
    Private Shared Function TakeLineMarks(ByVal sCode As String, ByVal colLineNumbers As SortedList) As String
        Dim asLines() As String = Split(sCode, vbCrLf)
        For nLine As Integer = 0 To asLines.Length - 1
            ' A line without the mark is kept as is and gets no entry in the map.
            Dim nMark As Integer = asLines(nLine).IndexOf(CStatements.LINE_MARK)
            If nMark < 0 Then Continue For
            ' Val reads the leading digits after the mark and stops at the first character it
            ' cannot parse, returning 0 if there are none.
            Dim nScriptLine As Integer = CInt(Val(asLines(nLine).Substring(nMark + CStatements.LINE_MARK.Length)))
            ' Both sides shift to 1-based numbering: a mark reading 4 on the seventh line (index
            ' 6) stores 7 -> 5. Assigning through the indexer adds the key, or overwrites it if
            ' present.
            If colLineNumbers IsNot Nothing Then colLineNumbers(nLine + 1) = nScriptLine + 1
            ' Everything from the mark to the end of the line is dropped, including any text after
            ' the number.
            asLines(nLine) = asLines(nLine).Substring(0, nMark)
        Next
        ' Rejoining with vbCrLf keeps the line count unchanged, so the recorded numbers match the
        ' returned text.
        Return String.Join(vbCrLf, asLines)
    End Function

    ''' <summary>
    ''' Builds two members that go above the procedure. The first is a procedure taking each #param
    ''' as its own Single and forwarding them to sProcName as an array with a False plot flag. The
    ''' second is an overload of sProcName taking an IVBAPlottable, which reports line names,
    ''' parameters, their count, and the optional description and short name.
    ''' </summary>
    Private Shared Function MakeWrapper( _
       ByVal oVBA As CStatements, _
       ByVal sProcDeclaration As String, _
       ByVal sProcName As String, _
       ByVal sParamID As String, _
       ByVal oReturnType As Type, _
       ByVal sPlotFlag As String _
       ) As String

        Dim asParamInfo() As String
        Dim asParam() As String
        Dim asLines() As String
        Dim sDescription As String
        Dim sShortName As String
        Dim sOptionalParams As String = ""

        Dim sLineSetup As String = ""


        Dim sWrapper As String

        Dim sParams As String = ""
        Dim sLines As String = ""


        ' The out arrays come back non-null, possibly empty, so the Length checks and Join calls
        ' below need no null handling.
        GetPoundInfo(oVBA, asParam, asParamInfo, asLines, sDescription, sShortName)

        ' If we're creating a wrapper, then remove the plot flag from the function declaration. The plot flag would 
        '   cause use of the wrapper to be cumbersome/error-prone/confusing. At least, if we take it out, then the 
        '   wrapper will have the same calling convention as the calculations. Right now, the calculations don't 
        '   support plot/no-plot anyway.
        If sPlotFlag.Length > 0 Then
            ' Plain Replace is case-sensitive and removes every occurrence of the flag text.
            sProcDeclaration = sProcDeclaration.Replace(sPlotFlag, "")
        End If


        Dim nParam As Integer

        For nParam = 0 To asParam.Length - 1
            sParams &= "ByVal " & asParam(nParam) & " As Single"
            If nParam < asParam.Length - 1 Then
                sParams &= ", "
            End If
        Next


        sWrapper = Space(4) & "' Typed wrapper which takes the individual parameters, instead of an array of parameters. So it can be called from within VBA code." & vbCrLf


        ' This won't work if they're using the same parameter in multiple places (for example on two plots)
        ' A better way would be to have the actual proc decl directly from the Modlet
        If sParamID.Length > 0 Then
            ' Every occurrence of sParamID is replaced case-insensitively by the expanded list,
            ' e.g. "Function F(p As Single())" with sParamID "p As Single()" becomes "Function
            ' F(ByVal a As Single, ByVal b As Single)".
            sWrapper &= Space(4) & Replace(sProcDeclaration, sParamID, sParams, , , CompareMethod.Text) & vbCrLf
        Else
            sWrapper &= Space(4) & sProcDeclaration & vbCrLf
        End If


        ' the last param is plotflag, which wrapper will always indicate no-plot
        If Not oReturnType Is Nothing Then
            sWrapper &= Space(8) & "Return " & sProcName & "(New Single() {" & String.Join(", ", asParam) & "}, False)" & vbCrLf & _
                        Space(4) & "End Function" & vbCrLf
        Else
            sWrapper &= Space(8) & "Call " & sProcName & "(New Single() {" & String.Join(", ", asParam) & "}, False)" & vbCrLf & _
                        Space(4) & "End Sub" & vbCrLf
        End If


        For nParam = 0 To asParam.Length - 1
            ' ParamInfo is pasted right after the closing quote of the name, so for the call to be
            ' well formed it must be empty or begin with its own comma.
            sLineSetup &= Space(8) & "oPlottable.PARAM(" & nParam & ", """ & asParam(nParam) & """" & _
                          IIf(asParamInfo Is Nothing, "", asParamInfo(nParam)) & ")" & vbCrLf
        Next

        sLines = Space(8) & "oPlottable.InitLineNames("

        ' The count comes first, then the names as code, e.g. two lines give InitLineNames(2, n1,
        ' n2).
        If asLines.Length > 0 Then
            sLines &= asLines.Length
            Dim nLine As Integer
            For nLine = 0 To asLines.Length - 1
                sLines &= ", " & asLines(nLine)
            Next
        Else
            ' A script with no qualifying plot calls still reports one line, named Main Line.
            sLines &= "1, ""Main Line"""
        End If

        sLines &= ")" & vbCrLf


        If sDescription.Length > 0 Then
            sOptionalParams = Space(8) & "oPlottable.Description(" & sDescription & ")" & vbCrLf
        End If

        If sShortName.Length > 0 Then
            sOptionalParams &= Space(8) & "oPlottable.ShortName(" & sShortName & ")" & vbCrLf
        End If

        ' A blank line separates the optional calls only when at least one is present.
        If sOptionalParams.Length > 0 Then
            sOptionalParams = vbCrLf & sOptionalParams
        End If


        ' Inside the Sub the calls come in a fixed order: line names, one PARAM per parameter, the
        ' parameter count, then description and short name if present.
        sWrapper &= vbCrLf & _
                    Space(4) & "' Initialization back to OT: parameter information, lines, etc" & vbCrLf & _
                    Space(4) & "Public Overloads Sub " & sProcName & "(ByVal oPlottable As IVBAPlottable)" & vbCrLf & _
                    sLines & _
                    sLineSetup & _
                    Space(8) & "oPlottable.SetNumParameters(" & asParam.Length & ")" & vbCrLf & _
                    sOptionalParams & _
                    Space(4) & "End Sub" & vbCrLf

        Return sWrapper

    End Function

    Private Shared Sub GetPoundInfo(ByVal oVBA As CStatements, _
                                     ByRef asParam() As String, _
                                     ByRef asParamInfo() As String, _
                                     ByRef asLines() As String, _
                                     ByRef sDescription As String, _
                                     ByRef sShortName As String)


        ReDim asParam(-1)
        ReDim asParamInfo(-1)
        ReDim asLines(-1)
        sDescription = ""
        sShortName = ""


        Dim nStat As Integer

        Dim oStat As CStatementBase()

        oStat = oVBA.Statements

        For nStat = 0 To oStat.Length - 1
            If TypeOf oStat(nStat) Is CStatementPragma Then
                Select Case DirectCast(oStat(nStat), CStatementPragma).PragmaType

                    Case CStatementPragma.enuPragmaType.enuParam
                        ' Both arrays grow by one together, keeping a name and its info at the
                        ' same index.
                        ReDim Preserve asParam(asParam.Length)
                        ReDim Preserve asParamInfo(asParamInfo.Length)
                        asParam(asParam.Length - 1) = DirectCast(oStat(nStat), CStatementPragma).Pragma
                        asParamInfo(asParamInfo.Length - 1) = DirectCast(oStat(nStat), CStatementPragma).ParamInfo

                    Case CStatementPragma.enuPragmaType.enuDescription
                        sDescription = DirectCast(oStat(nStat), CStatementPragma).Pragma

                    Case CStatementPragma.enuPragmaType.enuShortName
                        sShortName = DirectCast(oStat(nStat), CStatementPragma).Pragma

                    Case CStatementPragma.enuPragmaType.enuOther
                        ' do nothing
                End Select

            ElseIf TypeOf oStat(nStat) Is CStatementCall Then
                Dim oStatCall As CStatementCall = DirectCast(oStat(nStat), CStatementCall)
                ' The prefix match is case-insensitive, so plot, Plot1 and _PLOTX all qualify;
                ' names beginning with plotlabel or _plotlabel are excluded next.
                If oStatCall.FunctionName.ToLower.StartsWith("plot") OrElse oStatCall.FunctionName.ToLower.StartsWith("_plot") Then
                    If Not oStatCall.FunctionName.ToLower.StartsWith("plotlabel") AndAlso Not oStatCall.FunctionName.ToLower.StartsWith("_plotlabel") Then


                        Dim sLine As String
                        If oStatCall.NumParameters >= 1 Then
                            ' The line name is the generated code of the call expression's first
                            ' top expression, pasted verbatim into InitLineNames later.
                            sLine = oStatCall.TopExpressions(0).TopExpressions(0).GenerateCode
                        Else
                            sLine = """Line " & asLines.Length & """"
                        End If

                        ' Names are compared as whole strings; the loop checks every entry, and a
                        ' repeated name adds nothing.
                        Dim bNewLine As Boolean = True
                        Dim nLine As Int32
                        For nLine = 0 To asLines.Length - 1
                            If asLines(nLine) = sLine Then
                                bNewLine = False
                            End If
                        Next
                        If bNewLine Then
                            ReDim Preserve asLines(asLines.Length)
                            asLines(asLines.Length - 1) = sLine
                        End If

                    End If

                End If

            End If
        Next

    End Sub


End Class
