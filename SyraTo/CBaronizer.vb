''' <summary>
''' Turns the statement tree of a script (written per bar) into the .NET body of its procedure:
''' the price series are read from SymbolData, declarations and #param lines come first, the
''' other statements run once per bar in "For Bar = start To end", and the result series is
''' returned. A series read at the current bar becomes Series(Bar), Series[n] becomes
''' Series(Bar - n); a function that returns a series is indexed at Bar unless the argument it
''' fills takes a series.
''' </summary>
Friend Class CBaronizer

    Private Const NEXT_BAR_LABEL As String = "_NextBar"

    ''' <summary>
    ''' Each name is declared before the loop as a local array read from SymbolData.Arr plus the
    ''' name. IsSeries matches these names case-insensitively.
    ''' </summary>
    Private Shared ReadOnly masSeries() As String = {"Open", "High", "Low", "Close", "Volume"}

    ''' <summary>
    ''' The result holds, in order: NumRec, the five price arrays, the return variable, the hoisted
    ''' declarations and #param lines, the bar loop, and the return. A series return is sized with
    ''' upper bound NumRec - 1, which gives one element per bar.
    ''' </summary>
    Public Shared Function Baronize(ByVal oInfo As CParseInfo, ByVal oVBA As CStatements, ByVal bOptimizeCode As Boolean) As CStatements
        Dim oBody As CStatements = DirectCast(oVBA.Clone(), CStatements)
        Dim oResult As New CStatements
        Dim oLoop As New CStatements
        Dim sReturnVar As String = GetReturnVarName(oInfo.oReturnType)
        If bOptimizeCode Then oBody.RemoveEmpty()

        oResult.Add(New CStatementLiteral("Dim NumRec As Integer = SymbolData.NumRec"))
        For Each sSeries As String In masSeries
            oResult.Add(New CStatementLiteral("Dim " & sSeries & "() As Single = SymbolData.Arr" & sSeries))
        Next
        If oInfo.oReturnType IsNot Nothing Then
            If oInfo.oReturnType.IsArray Then
                oResult.Add(New CStatementVariableDeclaration(sReturnVar, oInfo.oReturnType, CStatementVariableDeclaration.enuAccess.enuDim, Nothing, "NumRec - 1"))
            Else
                oResult.Add(New CStatementVariableDeclaration(sReturnVar, oInfo.oReturnType))
            End If
        End If

        ' SplitBody must run before the label is added, since PerBarReturn, called inside it, sets
        ' bBarReturn.
        SplitBody(oInfo, oBody, oResult, oLoop)

        ' The label is added only when some Return was rewritten. It is the last line of the loop
        ' body, so "GoTo _NextBar" goes straight on to the next bar.
        If oInfo.bBarReturn Then oLoop.Add(New CStatementLiteral(NEXT_BAR_LABEL & ":"))
        ' Start and end come from the parse info as literal text, so Bar runs from sStartRec to
        ' sEndRec inclusive.
        oResult.Add(New CStatementForLoop(New CExprVariableReference("Bar"), GetType(Integer), _
            New CExprLiteral(oInfo.sStartRec), New CExprLiteral(oInfo.sEndRec), Nothing, oLoop, True))
        If oInfo.oReturnType IsNot Nothing Then
            oResult.Add(New CStatementReturn(New CExprVariableReference(sReturnVar)))
        End If
        Return oResult
    End Function

    ''' <summary>Declarations and #param lines (also in nested statement lists) go before the loop, the rest into it.</summary>
    Private Shared Sub SplitBody(ByVal oInfo As CParseInfo, ByVal oBody As CStatements, ByVal oResult As CStatements, ByVal oLoop As CStatements)
        ' Nested statement lists are walked recursively, so a declaration inside one is also
        ' hoisted before the loop.
        For nIndex As Integer = 0 To oBody.Count - 1
            Dim oStatement As CStatementBase = oBody.Item(nIndex)
            If TypeOf oStatement Is CStatements Then
                SplitBody(oInfo, DirectCast(oStatement, CStatements), oResult, oLoop)
                Continue For
            End If
            ' The Return is rewritten before conversion, so its value expression and the return
            ' variable are converted too. The resulting statement list is not a declaration, so it
            ' goes into the loop.
            oStatement = PerBarReturn(oInfo, oStatement)
            BaronizeStatement(oInfo, oStatement)
            If TypeOf oStatement Is CStatementVariableDeclaration OrElse TypeOf oStatement Is CStatementPragma Then
                oResult.Add(oStatement)
            Else
                oLoop.Add(oStatement)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Every top expression is converted as a single value (series not wanted). Child statements
    ''' have their Returns replaced in place and are converted recursively; TopStatements is written
    ''' back only when a child was replaced.
    ''' </summary>
    Private Shared Sub BaronizeStatement(ByVal oInfo As CParseInfo, ByVal oStatement As CStatementBase)
        Dim aoTop() As CExprBase = oStatement.TopExpressions
        If aoTop IsNot Nothing AndAlso aoTop.Length > 0 Then
            Dim aoNew(aoTop.Length - 1) As CExprBase
            For i As Integer = 0 To aoTop.Length - 1
                aoNew(i) = BaronizeExpr(oInfo, aoTop(i), False)
            Next
            oStatement.TopExpressions = aoNew
        End If
        Dim aoChildren() As CStatementBase = oStatement.TopStatements
        If aoChildren IsNot Nothing AndAlso aoChildren.Length > 0 Then
            Dim bChanged As Boolean = False
            For nIndex As Integer = 0 To aoChildren.Length - 1
                If aoChildren(nIndex) Is Nothing Then Continue For
                Dim oChild As CStatementBase = PerBarReturn(oInfo, aoChildren(nIndex))
                If oChild IsNot aoChildren(nIndex) Then
                    aoChildren(nIndex) = oChild
                    bChanged = True
                End If
                BaronizeStatement(oInfo, oChild)
            Next
            If bChanged Then oStatement.TopStatements = aoChildren
        End If
    End Sub

    ''' <summary>
    ''' In the bar loop, "Return value" of a script that gives a series is the value of this bar:
    ''' it becomes "Result = value" (written at Result(Bar)) and the rest of the bar is skipped
    ''' (GoTo the label that ends the loop's body).
    ''' </summary>
    Private Shared Function PerBarReturn(ByVal oInfo As CParseInfo, ByVal oStatement As CStatementBase) As CStatementBase
        ' Applies only when the script returns a series; a scalar Return is left as it is.
        ' Example: "Return Close - Open" becomes "return variable(Bar) = Close(Bar) - Open(Bar)"
        ' followed by "GoTo _NextBar".
        If TypeOf oStatement Is CStatementReturn AndAlso oInfo.oReturnType IsNot Nothing AndAlso oInfo.oReturnType.IsArray Then
            Dim oAssignment As New CStatementAssignment(New CExprVariableReference(GetReturnVarName(oInfo.oReturnType)), _
                DirectCast(oStatement, CStatementReturn).ReturnExpression)
            oAssignment.nLine = oStatement.nLine
            oInfo.bBarReturn = True
            Dim oStatements As New CStatements(oAssignment)
            oStatements.Add(New CStatementLiteral("GoTo " & NEXT_BAR_LABEL))
            Return oStatements
        End If
        Return oStatement
    End Function

    Private Shared Function IsSeries(ByVal oInfo As CParseInfo, ByVal sName As String) As Boolean
        For Each sSeries As String In masSeries
            If String.Compare(sSeries, sName, StringComparison.OrdinalIgnoreCase) = 0 Then Return True
        Next
        ' Besides the five price series, the return variable also counts as a series, so a plain
        ' reference to it is indexed at Bar.
        Return oInfo.oReturnType IsNot Nothing AndAlso oInfo.oReturnType.IsArray AndAlso _
            String.Compare(GetReturnVarName(oInfo.oReturnType), sName, StringComparison.OrdinalIgnoreCase) = 0
    End Function

    Private Shared Function BarMinus(ByVal oOffset As CExprBase) As CExprBase
        ' For example, an offset of 2 gives "Bar - 2".
        Return New CExprOperator(New CExprVariableReference("Bar"), CExprOperator.enuOperator.enuSubstract, oOffset)
    End Function

    ''' <summary>bSeriesWanted: the place the value goes takes a whole series (an array argument).</summary>
    Private Shared Function BaronizeExpr(ByVal oInfo As CParseInfo, ByVal oExpr As CExprBase, ByVal bSeriesWanted As Boolean) As CExprBase
        If oExpr Is Nothing Then Return Nothing

        If TypeOf oExpr Is CExprVariableReference Then
            ' For example, Close becomes Close(Bar), unless the place it goes takes a whole
            ' series, where it stays Close.
            If Not bSeriesWanted AndAlso IsSeries(oInfo, DirectCast(oExpr, CExprVariableReference).VariableName) Then
                Return New CExprArrayIndexer(oExpr, New CExprVariableReference("Bar"))
            End If
            Return oExpr
        End If

        If TypeOf oExpr Is CExprOperator AndAlso DirectCast(oExpr, CExprOperator).Operand = CExprOperator.enuOperator.enuBarOffset Then
            Dim oOperator As CExprOperator = DirectCast(oExpr, CExprOperator)
            ' The offset is converted as a value, so a price series used inside the offset is also
            ' read at Bar.
            Dim oOffset As CExprBase = BaronizeExpr(oInfo, oOperator.RightExpression, False)
            Dim oSeries As CExprBase = oOperator.LeftExpression
            ' The series side is not passed through BaronizeExpr, so Close[3] becomes Close(Bar -
            ' 3) rather than being indexed twice. A function call there is converted with series
            ' wanted, so its result is indexed only by the offset.
            If TypeOf oSeries Is CExprFunctionCall Then oSeries = BaronizeCall(oInfo, DirectCast(oSeries, CExprFunctionCall), True)
            Return New CExprArrayIndexer(oSeries, BarMinus(oOffset))
        End If

        If TypeOf oExpr Is CExprFunctionCall Then
            Return BaronizeCall(oInfo, DirectCast(oExpr, CExprFunctionCall), bSeriesWanted)
        End If

        ' Any other expression converts each of its children as a single value.
        Dim aoTop() As CExprBase = oExpr.TopExpressions
        If aoTop IsNot Nothing AndAlso aoTop.Length > 0 Then
            Dim aoNew(aoTop.Length - 1) As CExprBase
            For i As Integer = 0 To aoTop.Length - 1
                aoNew(i) = BaronizeExpr(oInfo, aoTop(i), False)
            Next
            oExpr.TopExpressions = aoNew
        End If
        Return oExpr
    End Function

    Private Shared Function BaronizeCall(ByVal oInfo As CParseInfo, ByVal oCall As CExprFunctionCall, ByVal bSeriesWanted As Boolean) As CExprBase
        Dim aoArgs() As CExprBase = oCall.TopExpressions
        Dim aoTypes() As Type = Nothing
        Dim oReturnType As Type = Nothing
        Dim bKnown As Boolean = False

        ' Native functions are looked up first and the script's own functions second. An empty
        ' name or an unknown function treats no argument as a series and leaves the result
        ' unindexed.
        If Not String.IsNullOrEmpty(oCall.FunctionName) Then
            If oInfo.delNativeArgType IsNot Nothing Then
                bKnown = oInfo.delNativeArgType(oInfo.sScriptPath, oCall.FunctionName, aoArgs.Length, aoTypes, oReturnType)
            End If
            If Not bKnown AndAlso oInfo.delVBAArgType IsNot Nothing Then
                bKnown = oInfo.delVBAArgType(oInfo.sScriptPath, oCall.FunctionName, aoArgs.Length, aoTypes, oReturnType)
            End If
        End If

        Dim aoNew(aoArgs.Length - 1) As CExprBase
        For i As Integer = 0 To aoArgs.Length - 1
            ' An argument is a series only when a known signature gives an array type at its
            ' position. Arguments past the end of the known types are converted as values.
            Dim bArgSeries As Boolean = bKnown AndAlso aoTypes IsNot Nothing AndAlso i < aoTypes.Length AndAlso aoTypes(i).IsArray
            aoNew(i) = BaronizeExpr(oInfo, aoArgs(i), bArgSeries)
        Next
        oCall.TopExpressions = aoNew

        ' For example, a known function returning Single() called as Avg(Close, 10), with a
        ' Single() first parameter, becomes Avg(Close, 10)(Bar) in a value position, while Close
        ' stays unindexed.
        If bKnown AndAlso Not bSeriesWanted AndAlso oReturnType IsNot Nothing AndAlso oReturnType.IsArray Then
            Return New CExprArrayIndexer(oCall, New CExprVariableReference("Bar"))
        End If
        Return oCall
    End Function

End Class
