''' <summary>
''' Represents a For...To...Step or For Each...In loop with a nested statement block, and renders it
''' back as code. The form is decided by whether a group expression was given: the counted-loop
''' constructors leave it Nothing, and the last constructor sets it. GenerateCode, Clone,
''' TopExpressions and the TopExpressions setter all branch on that field. Counted-loop variables
''' must be a variable reference or an array indexer whose second top expression is a variable
''' reference.
''' </summary>
Friend Class CStatementForLoop : Inherits CStatementBase

    Private moVariable As CExprBase
    Private moType As Type
    Private moStart As CExprBase
    Private moEnd As CExprBase
    Private moStep As CExprBase
    Private moGroupExpr As CExprBase '  A group expression (for loops can be) might be a dictionary, or an array.

    Private moStatements As CStatements

    ''' <summary>
    ''' Set from the argument by the counted-loop constructors and forced to False by the For Each
    ''' constructor; it is only stored and copied here.
    ''' </summary>
    Private mbBarLoop As Boolean

    ''' <summary>
    ''' Variable name and bounds given as text become a variable reference and two literals, the
    ''' single body statement is wrapped in a new CStatements, and no step is set.
    ''' </summary>
    Public Sub New(ByVal sVariable As String, ByVal sStart As String, ByVal sEnd As String, ByVal oStatements As CStatementBase, _
                   ByVal bBarLoop As Boolean _
                   )

        Me.New(New CExprVariableReference(sVariable), New CExprLiteral(sStart), New CExprLiteral(sEnd), Nothing, New CStatements(oStatements), bBarLoop)

    End Sub

    Public Sub New(ByVal oVariable As CExprBase, ByVal oStart As CExprBase, ByVal oEnd As CExprBase, ByVal oStatements As CStatements, _
                   ByVal bBarLoop As Boolean _
                   )
        Me.New(oVariable, oStart, oEnd, Nothing, oStatements, bBarLoop)
    End Sub

    ''' <summary>
    ''' Passes Nothing as the type, so GenerateCode emits no As clause.
    ''' </summary>
    Public Sub New(ByVal oVariable As CExprBase, ByVal oStart As CExprBase, ByVal oEnd As CExprBase, ByVal oStep As CExprBase, ByVal oStatements As CStatements, _
                   ByVal bBarLoop As Boolean _
                   )
        Me.New(oVariable, Nothing, oStart, oEnd, oStep, oStatements, bBarLoop)
    End Sub


    Public Sub New(ByVal oVariable As CExprBase, ByVal oType As Type, ByVal oStart As CExprBase, ByVal oEnd As CExprBase, ByVal oStep As CExprBase, ByVal oStatements As CStatements, _
                   ByVal bBarLoop As Boolean _
                   )

        ' An indexer is accepted only when its second top expression is a variable reference; any
        ' other variable shape raises an ArgumentException naming its runtime type.
        If TypeOf oVariable Is CExprArrayIndexer AndAlso TypeOf DirectCast(oVariable, CExprArrayIndexer).TopExpressions(1) Is CExprVariableReference Then
            ' This is fine.

        ElseIf TypeOf oVariable Is CExprVariableReference Then
            ' This is fine too.

        Else
            Throw New ArgumentException("CStatementForLoop.New(): invalid CExprBase type for variable: " & oVariable.GetType.ToString)
        End If

        moVariable = oVariable
        moType = oType
        moStart = oStart
        moEnd = oEnd
        moStep = oStep
        mbBarLoop = bBarLoop
        moStatements = oStatements

    End Sub

    ''' <summary>
    ''' This For Each constructor skips the variable check and leaves start, end and step as
    ''' Nothing.
    ''' </summary>
    Public Sub New(ByVal oVariable As CExprBase, ByVal oType As Type, ByVal oGroupExpr As CExprBase, ByVal oStatements As CStatements)

        moVariable = oVariable
        moType = oType
        moGroupExpr = oGroupExpr
        mbBarLoop = False
        moStatements = oStatements

    End Sub

    Public Overrides Function GenerateCode(ByVal nIndent As Integer) As String

        Dim sFor As String

        If moGroupExpr Is Nothing Then

            sFor = GetIndentation(nIndent) & "For " & moVariable.GenerateCode
            If Not moType Is Nothing Then
                ' Type.Name is the short name without namespace, e.g. Int32 for System.Int32.
                sFor &= " As " & moType.Name
            End If
            ' With expressions rendering as i, 1, 10 and 2 at indent 1, this builds "    For i = 1
            ' To 10 Step 2".
            sFor &= " = " & moStart.GenerateCode & " To " & moEnd.GenerateCode
            If Not moStep Is Nothing Then
                sFor &= " Step " & moStep.GenerateCode
            End If
        Else
            sFor = GetIndentation(nIndent) & "For Each " & moVariable.GenerateCode
            If Not moType Is Nothing Then
                sFor &= " As " & moType.Name
            End If
            sFor &= " In " & moGroupExpr.GenerateCode
        End If

        ' The body goes one level deeper, and Next repeats the variable's code: at indent 1 the
        ' body gets 8 spaces and the loop closes with "    Next i".
        sFor &= vbCrLf & _
                moStatements.GenerateCode(nIndent + 1) & _
                GetIndentation(nIndent) & "Next " & moVariable.GenerateCode & vbCrLf

        Return sFor

    End Function

    Public Overrides Function Clone() As CExprBase

        Dim oClone As CStatementBase

        ' The clone keeps the same shape: a group clone for For Each, and Nothing for the step
        ' when the original had none. The Type object is passed along as is.
        If Not moGroupExpr Is Nothing Then
            oClone = New CStatementForLoop(moVariable.Clone, moType, moGroupExpr.Clone, moStatements.Clone)
        ElseIf moStep Is Nothing Then
            oClone = New CStatementForLoop(moVariable.Clone, moType, moStart.Clone, moEnd.Clone, Nothing, moStatements.Clone, mbBarLoop)
        Else
            oClone = New CStatementForLoop(moVariable.Clone, moType, moStart.Clone, moEnd.Clone, moStep.Clone, moStatements.Clone, mbBarLoop)
        End If

        InternalClone(oClone)
        Return oClone

    End Function

    Public Overrides Property TopExpressions() As CExprBase()
        Get

            ' The array has 2, 3 or 4 elements depending on shape, and any code indexing it must
            ' expect the matching layout.
            If Not moGroupExpr Is Nothing Then
                Return New CExprBase() {moVariable, moGroupExpr}

            ElseIf moStep Is Nothing Then
                Return New CExprBase() {moVariable, moStart, moEnd}

            Else
                Return New CExprBase() {moVariable, moStart, moEnd, moStep}

            End If

        End Get
        Set(ByVal Value As CExprBase())

            ' The setter follows the current shape, so Value must be laid out like the getter's
            ' result. A step is replaced only if one already exists, so a fourth element cannot
            ' add a step.
            If Not moGroupExpr Is Nothing Then
                moVariable = Value(0)
                moGroupExpr = Value(1)

            Else
                moVariable = Value(0)
                moStart = Value(1)
                moEnd = Value(2)
                If Not moStep Is Nothing Then moStep = Value(3)
            End If

        End Set
    End Property

    Public Overrides ReadOnly Property Expressions() As CExprBase()
        Get

            Dim oExprs() As CExprBase

            ReDim oExprs(-1)
            ' The order is variable, start, end, step and group, each followed by its nested
            ' expressions, then the body's expressions.
            AddExpressions(oExprs, moVariable)
            AddExpressions(oExprs, moVariable.Expressions)

            If Not moStart Is Nothing Then
                AddExpressions(oExprs, moStart)
                AddExpressions(oExprs, moStart.Expressions)
            End If

            If Not moEnd Is Nothing Then
                AddExpressions(oExprs, moEnd)
                AddExpressions(oExprs, moEnd.Expressions)
            End If

            If Not moStep Is Nothing Then
                AddExpressions(oExprs, moStep)
                AddExpressions(oExprs, moStep.Expressions)
            End If

            If Not moGroupExpr Is Nothing Then
                AddExpressions(oExprs, moGroupExpr)
                AddExpressions(oExprs, moGroupExpr.Expressions)
            End If

            ' The body's expressions are included, so a walk over Expressions also reaches
            ' expressions inside the loop.
            AddExpressions(oExprs, moStatements.Expressions)

            Return oExprs

        End Get
    End Property


    Public Overrides Property TopStatements() As CStatementBase()
        Get
            ' The whole body block is one element here, and the setter takes element 0 as the new
            ' body.
            Return New CStatementBase() {moStatements}
        End Get
        Set(ByVal Value As CStatementBase())

            moStatements = Value(0)

        End Set
    End Property

    Public Overrides ReadOnly Property Statements() As CStatementBase()
        Get
            Dim oStatements() As CStatementBase


            ReDim oStatements(-1)

            ' Returns the body block itself first, followed by all statements it reports.
            AddStatements(oStatements, moStatements)
            AddStatements(oStatements, moStatements.Statements)

            Return oStatements
        End Get
    End Property


    Public Property IsBarLoop() As Boolean
        Get
            Return mbBarLoop
        End Get
        Set(ByVal Value As Boolean)
            mbBarLoop = Value
        End Set
    End Property

    Public Property LoopStatement() As CStatements
        Get
            Return moStatements
        End Get
        Set(ByVal Value As CStatements)
            moStatements = Value
        End Set
    End Property

    Public ReadOnly Property LoopVariable() As String
        Get

            ' For an indexer the name comes from its first top expression, and DirectCast throws
            ' if that expression is not a variable reference.
            If TypeOf moVariable Is CExprVariableReference Then
                Return DirectCast(moVariable, CExprVariableReference).VariableName

            ElseIf TypeOf moVariable Is CExprArrayIndexer Then
                ' In this case, the actual variable is the first, and the array index is the second                
                Return DirectCast(DirectCast(moVariable, CExprArrayIndexer).TopExpressions(0), CExprVariableReference).VariableName

            Else
                ' Variables of any other shape, which only the For Each constructor lets through,
                ' raise an ArgumentException here.
                Throw New ArgumentException("LoopVariable: invalid CExprBase type for variable: " & moVariable.GetType.ToString)
            End If

        End Get
    End Property


End Class
