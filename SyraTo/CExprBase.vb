''' <summary>
''' Base of the expression tree (and, through CStatementBase, of the statement tree). An
''' expression writes itself as Visual Basic with GenerateCode; TopExpressions are its direct
''' children, Expressions all its descendants.
''' </summary>
Friend MustInherit Class CExprBase

    ' Source line of the script the node came from (-1 when unknown); kept by Clone.
    Public nLine As Integer = -1

    ''' <summary>
    ''' Each override returns a deep copy. Children are cloned through their own Clone, so the copy
    ''' shares no node with the original, and InternalClone then carries nLine across.
    ''' </summary>
    Public MustOverride Function Clone() As CExprBase

    ' Expressions write themselves with GenerateCode(); statements with GenerateCode(nIndent).
    Public Overridable Function GenerateCode(ByVal nIndent As Integer) As String
        ' The two GenerateCode overloads forward to each other, so every concrete node must
        ' override at least one; otherwise each would call the other without end. An expression
        ' reached with an indent simply drops it.
        Return GenerateCode()
    End Function

    Public Overridable Function GenerateCode() As String
        ' A node that overrides only the indented form is written at indent 0 when called without
        ' one.
        Return GenerateCode(0)
    End Function

    Public Overridable Property TopExpressions() As CExprBase()
        Get
            ' Leaves such as literals and variable references keep this default. They have no
            ' children, and the setter discards what it is given, so their Expressions is empty.
            Return New CExprBase() {}
        End Get
        Set(ByVal Value As CExprBase())
        End Set
    End Property

    ''' <summary>Every descendant, depth-first: each child, then its own descendants.</summary>
    Public Overridable ReadOnly Property Expressions() As CExprBase()
        Get
            Dim aoExprs() As CExprBase = {}
            ' Example: for (a + Max(b, 1)) the children are a and the call, giving a, Max(b, 1),
            ' b, 1. Each child comes before its own descendants.
            For Each oExpr As CExprBase In TopExpressions
                ' A Nothing slot, such as an operator built without one side, is skipped rather
                ' than walked.
                If oExpr Is Nothing Then Continue For
                AddExpressions(aoExprs, oExpr)
                AddExpressions(aoExprs, oExpr.Expressions)
            Next
            Return aoExprs
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Uses the parameterless form, so a literal 5 shows as "CExprLiteral: 5" and a statement
        ' is shown at indent 0.
        Return Me.GetType.Name & ": " & GenerateCode()
    End Function

    ''' <summary>Copies the state every node has (its source line) onto a clone.</summary>
    Protected Sub InternalClone(ByVal oClone As CExprBase)
        ' Each Clone override calls this once on its new copy, so state common to every node is
        ' copied here.
        oClone.nLine = nLine
    End Sub

    ''' <summary>Appends one expression (Nothing is skipped); aoExprs may be Nothing.</summary>
    Public Shared Sub AddExpressions(ByRef aoExprs() As CExprBase, ByVal oExpr As CExprBase)
        ' ByRef lets a Nothing array be replaced by an empty one that the caller then sees; this
        ' happens even when oExpr is Nothing.
        If aoExprs Is Nothing Then aoExprs = New CExprBase() {}
        If oExpr Is Nothing Then Return
        ' Grows by one and copies the array on each append. A length-2 array is ReDimmed to upper
        ' bound 2, giving length 3, and the new last slot takes oExpr.
        ReDim Preserve aoExprs(aoExprs.Length)
        aoExprs(aoExprs.Length - 1) = oExpr
    End Sub

    Public Shared Sub AddExpressions(ByRef aoExprs() As CExprBase, ByVal aoMore() As CExprBase)
        If aoExprs Is Nothing Then aoExprs = New CExprBase() {}
        ' With aoMore Nothing, aoExprs is still left as an empty array rather than Nothing.
        ' Nothing elements of aoMore are dropped by the single-item overload.
        If aoMore Is Nothing Then Return
        For Each oExpr As CExprBase In aoMore
            AddExpressions(aoExprs, oExpr)
        Next
    End Sub

    ''' <summary>
    ''' Same growth and Nothing rules as AddExpressions, for statement arrays.
    ''' </summary>
    Public Shared Sub AddStatements(ByRef aoStatements() As CStatementBase, ByVal oStatement As CStatementBase)
        If aoStatements Is Nothing Then aoStatements = New CStatementBase() {}
        If oStatement Is Nothing Then Return
        ReDim Preserve aoStatements(aoStatements.Length)
        aoStatements(aoStatements.Length - 1) = oStatement
    End Sub

    Public Shared Sub AddStatements(ByRef aoStatements() As CStatementBase, ByVal aoMore() As CStatementBase)
        If aoStatements Is Nothing Then aoStatements = New CStatementBase() {}
        If aoMore Is Nothing Then Return
        For Each oStatement As CStatementBase In aoMore
            AddStatements(aoStatements, oStatement)
        Next
    End Sub

    ''' <summary>
    ''' The setter side of TopStatements: oStatement takes aoValues(nIndex) and nIndex moves on,
    ''' so consecutive calls hand out the values in the order the getter listed them.
    ''' </summary>
    Public Shared Sub SetStatements(ByVal aoValues() As CStatementBase, ByRef nIndex As Integer, ByRef oStatement As CStatementBase)
        ' Past the end, or with no values, oStatement keeps its current value and nIndex stays
        ' put. With values {A, B} and nIndex 0, two calls give A then B and leave nIndex at 2; a
        ' third call changes nothing.
        If aoValues Is Nothing OrElse nIndex >= aoValues.Length Then Return
        oStatement = aoValues(nIndex)
        nIndex += 1
    End Sub

End Class

''' <summary>A literal as written in the script: a number, a string in quotes, or "".</summary>
Friend Class CExprLiteral : Inherits CExprBase
    ''' <summary>
    ''' Held as the script's text, quotes included, and written back verbatim by GenerateCode.
    ''' </summary>
    Private msLiteral As String

    Public Sub New(ByVal sLiteral As String)
        msLiteral = sLiteral
    End Sub

    Public Property Literal() As String
        Get
            Return msLiteral
        End Get
        Set(ByVal Value As String)
            msLiteral = Value
        End Set
    End Property

    Public Overrides Function GenerateCode() As String
        Return msLiteral
    End Function

    Public Overrides Function Clone() As CExprBase
        Dim oClone As New CExprLiteral(msLiteral)
        InternalClone(oClone)
        Return oClone
    End Function
End Class

''' <summary>A reference to a variable (or a price series) by name.</summary>
Friend Class CExprVariableReference : Inherits CExprBase
    Private msVariableName As String

    Public Sub New(ByVal sVariableName As String)
        msVariableName = sVariableName
    End Sub

    Public Property VariableName() As String
        Get
            Return msVariableName
        End Get
        Set(ByVal Value As String)
            msVariableName = Value
        End Set
    End Property

    Public Overrides Function GenerateCode() As String
        ' The name is written unchanged, so whatever text was stored is what appears in the
        ' generated code.
        Return msVariableName
    End Function

    Public Overrides Function Clone() As CExprBase
        Dim oClone As New CExprVariableReference(msVariableName)
        InternalClone(oClone)
        Return oClone
    End Function
End Class

''' <summary>
''' A call: Name(arg, arg...). A call without a name (the values of a Case line) writes only its
''' arguments, separated by commas.
''' </summary>
Friend Class CExprFunctionCall : Inherits CExprBase
    Private msFunctionName As String
    Private maoParameters() As CExprBase

    Public Sub New(ByVal sFunctionName As String, ByVal aoParameters() As CExprBase)
        msFunctionName = sFunctionName
        ' A Nothing argument list becomes an empty array, so Length and the loops below never meet
        ' Nothing. Such a call then writes as Name().
        maoParameters = If(aoParameters, New CExprBase() {})
    End Sub

    Public Property FunctionName() As String
        Get
            Return msFunctionName
        End Get
        Set(ByVal Value As String)
            msFunctionName = Value
        End Set
    End Property

    Public ReadOnly Property NumParameters() As Integer
        Get
            Return maoParameters.Length
        End Get
    End Property

    Public Overrides Property TopExpressions() As CExprBase()
        Get
            ' Returns the stored array itself, not a copy, so assigning an element of the result
            ' replaces that argument of the call.
            Return maoParameters
        End Get
        Set(ByVal Value As CExprBase())
            maoParameters = If(Value, New CExprBase() {})
        End Set
    End Property

    Public Overrides Function GenerateCode() As String
        ' With no parameters this is Dim asArgs(-1), an empty array, and String.Join gives "".
        ' Each parameter must be a node, since GenerateCode is called on it.
        Dim asArgs(maoParameters.Length - 1) As String
        For i As Integer = 0 To maoParameters.Length - 1
            asArgs(i) = maoParameters(i).GenerateCode()
        Next
        ' Example: name Max with arguments a and 3 gives "Max(a, 3)". With no name the same
        ' arguments give "a, 3", the list form a Case line uses.
        If String.IsNullOrEmpty(msFunctionName) Then Return String.Join(", ", asArgs)
        Return msFunctionName & "(" & String.Join(", ", asArgs) & ")"
    End Function

    Public Overrides Function Clone() As CExprBase
        ' Each argument is cloned too, so the copy's argument array and nodes are its own.
        Dim aoParams(maoParameters.Length - 1) As CExprBase
        For i As Integer = 0 To maoParameters.Length - 1
            aoParams(i) = maoParameters(i).Clone()
        Next
        Dim oClone As New CExprFunctionCall(msFunctionName, aoParams)
        InternalClone(oClone)
        Return oClone
    End Function
End Class

''' <summary>Array(Index): TopExpressions(0) is the array, TopExpressions(1) the index.</summary>
Friend Class CExprArrayIndexer : Inherits CExprBase
    Private moArray As CExprBase
    Private moIndex As CExprBase

    Public Sub New(ByVal oArray As CExprBase, ByVal oIndex As CExprBase)
        moArray = oArray
        moIndex = oIndex
    End Sub

    Public Overrides Property TopExpressions() As CExprBase()
        Get
            ' Always two entries, array first and index second. The setter reads them back in that
            ' order and needs at least two elements.
            Return New CExprBase() {moArray, moIndex}
        End Get
        Set(ByVal Value As CExprBase())
            moArray = Value(0)
            moIndex = Value(1)
        End Set
    End Property

    Public Overrides Function GenerateCode() As String
        ' Example: array Vals and index i give "Vals(i)"; both parts must be set.
        Return moArray.GenerateCode() & "(" & moIndex.GenerateCode() & ")"
    End Function

    Public Overrides Function Clone() As CExprBase
        Dim oClone As New CExprArrayIndexer(moArray.Clone(), moIndex.Clone())
        InternalClone(oClone)
        Return oClone
    End Function
End Class

''' <summary>
''' Left Operator Right. Not is unary (its left side is an empty literal); the bar offset
''' "Close[1]" is written in the script's form; "To" joins the ends of a Case range.
''' </summary>
Friend Class CExprOperator : Inherits CExprBase

    ''' <summary>
    ''' enuBarOffset has no entry in OperatorText. GenerateCode writes it itself, along with Not and
    ''' the Case To form.
    ''' </summary>
    Public Enum enuOperator
        enuNone
        enuAdd
        enuSubstract
        enuMultiply
        enuDivide
        enuIntDivide
        enuPowerOf
        enuBitwiseShiftLeft
        enuBitwiseShiftRight
        enuModulo
        enuAND
        enuANDALSO
        enuOR
        enuORELSE
        enuXOR
        enuNot
        enuLarger
        enuLargerOrEqual
        enuEqual
        enuSmaller
        enuSmallerOrEqual
        enuUnEqual
        enuConcatenate
        enuBarOffset
        enuSelectCaseTo
    End Enum

    Private moLeft As CExprBase
    Private moRight As CExprBase
    Private mnOperand As enuOperator

    Public Sub New(ByVal oLeft As CExprBase, ByVal nOperand As enuOperator, ByVal oRight As CExprBase)
        moLeft = oLeft
        mnOperand = nOperand
        moRight = oRight
    End Sub

    Public Property Operand() As enuOperator
        Get
            Return mnOperand
        End Get
        Set(ByVal Value As enuOperator)
            mnOperand = Value
        End Set
    End Property

    Public Property LeftExpression() As CExprBase
        Get
            Return moLeft
        End Get
        Set(ByVal Value As CExprBase)
            moLeft = Value
        End Set
    End Property

    Public Property RightExpression() As CExprBase
        Get
            Return moRight
        End Get
        Set(ByVal Value As CExprBase)
            moRight = Value
        End Set
    End Property

    Public Overrides Property TopExpressions() As CExprBase()
        Get
            ' Always two entries, left then right, even when a side is Nothing; Expressions skips
            ' the Nothing one.
            Return New CExprBase() {moLeft, moRight}
        End Get
        Set(ByVal Value As CExprBase())
            moLeft = Value(0)
            moRight = Value(1)
        End Set
    End Property

    ''' <summary>
    ''' enuNone and enuBarOffset fall through to "". Word operators such as Mod and AndAlso come
    ''' back without surrounding spaces, which GenerateCode adds.
    ''' </summary>
    Public Shared Function OperatorText(ByVal nOperand As enuOperator) As String
        Select Case nOperand
            Case enuOperator.enuAdd : Return "+"
            Case enuOperator.enuSubstract : Return "-"
            Case enuOperator.enuMultiply : Return "*"
            Case enuOperator.enuDivide : Return "/"
            Case enuOperator.enuIntDivide : Return "\"
            Case enuOperator.enuPowerOf : Return "^"
            Case enuOperator.enuBitwiseShiftLeft : Return "<<"
            Case enuOperator.enuBitwiseShiftRight : Return ">>"
            Case enuOperator.enuModulo : Return "Mod"
            Case enuOperator.enuAND : Return "And"
            Case enuOperator.enuANDALSO : Return "AndAlso"
            Case enuOperator.enuOR : Return "Or"
            Case enuOperator.enuORELSE : Return "OrElse"
            Case enuOperator.enuXOR : Return "Xor"
            Case enuOperator.enuNot : Return "Not"
            Case enuOperator.enuLarger : Return ">"
            Case enuOperator.enuLargerOrEqual : Return ">="
            Case enuOperator.enuEqual : Return "="
            Case enuOperator.enuSmaller : Return "<"
            Case enuOperator.enuSmallerOrEqual : Return "<="
            Case enuOperator.enuUnEqual : Return "<>"
            Case enuOperator.enuConcatenate : Return "&"
            Case enuOperator.enuSelectCaseTo : Return "To"
        End Select
        Return ""
    End Function

    ''' <summary>Operands are parenthesized so the tree's order survives in the text.</summary>
    Public Overrides Function GenerateCode() As String
        Select Case mnOperand
            Case enuOperator.enuNot
                ' Only the right side is written and the left is ignored. A right of x gives "Not
                ' (x)".
                Return "Not (" & moRight.GenerateCode() & ")"
            Case enuOperator.enuBarOffset
                ' Close and 1 give "Close[1]". This is the script's own bar-offset form, not a
                ' Visual Basic operator.
                Return moLeft.GenerateCode() & "[" & moRight.GenerateCode() & "]"
            Case enuOperator.enuSelectCaseTo
                ' No parentheses here: "1 To 5" has to stay bare to be valid in a Case line.
                Return moLeft.GenerateCode() & " To " & moRight.GenerateCode()
        End Select
        ' The tree a + (b * c) gives "(a + (b * c))", so the text keeps the tree's grouping
        ' whatever precedence the operators have.
        Return "(" & moLeft.GenerateCode() & " " & OperatorText(mnOperand) & " " & moRight.GenerateCode() & ")"
    End Function

    Public Overrides Function Clone() As CExprBase
        ' Unlike the other nodes, either side may be Nothing here and stays Nothing in the copy.
        Dim oClone As New CExprOperator(If(moLeft Is Nothing, Nothing, moLeft.Clone()), mnOperand, If(moRight Is Nothing, Nothing, moRight.Clone()))
        InternalClone(oClone)
        Return oClone
    End Function
End Class
