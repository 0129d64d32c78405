''' <summary>
''' Models an If/ElseIf/Else statement as two parallel arrays, where condition i pairs with branch
''' i, plus one optional Else branch, and writes it back out as VB source. GenerateCode uses a
''' one-line "If c Then s" form when the statement has a single condition, no Else, and a single
''' assignment or call as its branch; otherwise it writes the block form. Clone deep-copies every
''' part. Expressions and Statements flatten the tree for callers that walk it. The loops index both
''' arrays with the same i, so maoThenStatement needs at least as many entries as maoIfExpr.
''' </summary>
Class CStatementIf
    Inherits CStatementBase

    Private maoIfExpr() As CExprBase
    Private maoThenStatement() As CStatementBase
    Private moElseStatement As CStatementBase

    Public Sub New(ByVal aoIfExpr() As CExprBase, ByVal aoThenStatement() As CStatementBase, ByVal oElseStatement As CStatementBase)
        maoIfExpr = aoIfExpr
        maoThenStatement = aoThenStatement
        moElseStatement = oElseStatement
    End Sub

    Public Overrides Function GenerateCode(ByVal nIndent As Integer) As String
        Dim sThen As String
        Dim sCode As String = ""
        Dim i As Integer

        ' The one-line form needs exactly one condition, no Else and exactly one branch, for
        ' example "If x > 0 Then y = 1". Only assignment and call branches qualify; any other
        ' statement falls through to the block form.
        If (maoIfExpr.Length = 1) AndAlso (moElseStatement Is Nothing) AndAlso (maoThenStatement.Length = 1) Then
            If (TypeOf (maoThenStatement(0)) Is CStatementAssignment) OrElse _
                (TypeOf (maoThenStatement(0)) Is CStatementCall) Then
                ' The branch is generated at indent 0 because it goes after "Then " on the same
                ' line. Trailing newlines are stripped so the result ends on that line.
                sThen = maoThenStatement(0).GenerateCode(0)
                While sThen.EndsWith(vbNewLine)
                    sThen = sThen.Substring(0, sThen.Length - vbNewLine.Length)
                End While

                Return GetIndentation(nIndent) & "If " & maoIfExpr(0).GenerateCode() & " Then " & sThen
            End If
        End If


        ' Condition i is written with branch maoThenStatement(i). The first condition gets "If "
        ' and each later one gets "ElseIf ".
        For i = 0 To maoIfExpr.Length - 1
            ' Branches are indented one level deeper. All trailing newlines are removed so exactly
            ' one vbNewLine follows, which keeps blank lines out of the output.
            sThen = maoThenStatement(i).GenerateCode(nIndent + 1)
            While sThen.EndsWith(vbNewLine)
                sThen = sThen.Substring(0, sThen.Length - vbNewLine.Length)
            End While
            sCode = sCode & GetIndentation(nIndent) & CStr(IIf(i = 0, "If ", "ElseIf ")) & maoIfExpr(i).GenerateCode() & " Then" & vbNewLine & sThen & vbNewLine
        Next

        If moElseStatement IsNot Nothing Then
            sThen = moElseStatement.GenerateCode(nIndent + 1)
            While sThen.EndsWith(vbNewLine)
                sThen = sThen.Substring(0, sThen.Length - vbNewLine.Length)
            End While
            sCode = sCode & GetIndentation(nIndent) & "Else" & vbNewLine & sThen & vbNewLine
        End If

        ' "End If" has no trailing newline; CStatements trims each child's end and adds exactly
        ' one newline itself.
        Return sCode & GetIndentation(nIndent) & "End If"
    End Function

    Public Overrides Function Clone() As CExprBase

        ' The upper bound Length - 1 gives the copy the same count; for an empty array this is New
        ' CExprBase(-1) {}, which is an empty array.
        Dim aoIfExpr() As CExprBase = New CExprBase(maoIfExpr.Length - 1) {}

        Dim i As Integer
        For i = 0 To maoIfExpr.Length - 1
            aoIfExpr(i) = maoIfExpr(i).Clone()
        Next

        Dim aoThenStatement() As CStatementBase = New CStatementBase(maoThenStatement.Length - 1) {}
        Dim j As Integer
        For j = 0 To maoThenStatement.Length - 1
            ' Clone is declared to return CExprBase, so each cloned branch is cast back to
            ' CStatementBase.
            aoThenStatement(j) = DirectCast(maoThenStatement(j).Clone(), CStatementBase)
        Next
        Dim oElseStatement As CStatementBase = Nothing
        If moElseStatement IsNot Nothing Then
            oElseStatement = DirectCast(moElseStatement.Clone, CStatementBase)
        End If
        Dim oClone As CExprBase
        oClone = New CStatementIf(aoIfExpr, aoThenStatement, oElseStatement)
        InternalClone(oClone)

        Return oClone
    End Function


    ''' <summary>
    ''' The getter returns the condition array itself, not a copy. The setter swaps the whole array,
    ''' so a replacement should keep the count that maoThenStatement is paired with.
    ''' </summary>
    Public Overrides Property TopExpressions() As CExprBase()
        Get
            Return maoIfExpr
        End Get
        Set(ByVal aoValue() As CExprBase)
            maoIfExpr = aoValue
        End Set
    End Property


    Public Overrides ReadOnly Property Expressions() As CExprBase()
        Get
            ' Order is each condition, then its subexpressions, then the expressions inside its
            ' branch; the Else branch's expressions come last.
            Dim aoExpressions() As CExprBase = {}
            Dim i As Integer
            For i = 0 To maoIfExpr.Length - 1
                AddExpressions(aoExpressions, maoIfExpr(i))
                AddExpressions(aoExpressions, maoIfExpr(i).Expressions)
                AddExpressions(aoExpressions, maoThenStatement(i).Expressions)
            Next
            If Not moElseStatement Is Nothing Then
                AddExpressions(aoExpressions, moElseStatement.Expressions)
            End If
            Return aoExpressions
        End Get
    End Property


    Public Overrides Property TopStatements() As CStatementBase()
        Get
            ' Lists only the direct branches, Then branches in order and then Else, without
            ' anything nested inside them.
            Dim aoStatements() As CStatementBase = {}
            Dim i As Integer

            For i = 0 To maoThenStatement.Length - 1
                AddStatements(aoStatements, maoThenStatement(i))
            Next
            If moElseStatement IsNot Nothing Then
                AddStatements(aoStatements, moElseStatement)
            End If
            Return aoStatements
        End Get
        Set(ByVal values() As CStatementBase)
            ' The same index variable i is passed to every SetStatements call, in the same branch
            ' order the getter lists them.
            Dim i As Integer

            Dim j As Integer
            For j = 0 To maoThenStatement.Length - 1
                SetStatements(values, i, maoThenStatement(j))
            Next
            If moElseStatement IsNot Nothing Then
                SetStatements(values, i, moElseStatement)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Pre-order flattening: each branch is followed by every statement nested inside it, and the
    ''' Else branch comes last.
    ''' </summary>
    Public Overrides ReadOnly Property Statements() As CStatementBase()
        Get
            Dim aoStatements() As CStatementBase = {}
            Dim i As Integer
            For i = 0 To maoThenStatement.Length - 1
                AddStatements(aoStatements, maoThenStatement(i))
                Dim aoNewStatements() As CStatementBase = maoThenStatement(i).Statements()
                AddStatements(aoStatements, maoThenStatement(i).Statements())
            Next
            If moElseStatement IsNot Nothing Then
                AddStatements(aoStatements, moElseStatement)
                AddStatements(aoStatements, moElseStatement.Statements())
            End If
            Return aoStatements
        End Get

    End Property


End Class
