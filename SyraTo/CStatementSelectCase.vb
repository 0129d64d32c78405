''' <summary>
''' Models Select Case as a selector expression, two parallel arrays of case expressions and case
''' bodies matched by index, and an optional Case Else body. GenerateCode writes the header, then
''' each Case line one level in with its body two levels in, then Case Else and End Select. Clone,
''' Expressions and Statements walk the same index pairs, so maoCaseStatement needs at least
''' maoCaseExpr.Length entries, and the selector is never checked for Nothing.
''' </summary>
Class CStatementSelectCase
  Inherits CStatementBase

  Private moSelectCaseExpr As CExprBase
  Private maoCaseExpr() As CExprBase
  Private maoCaseStatement() As CStatementBase
  Private moElseStatement As CStatementBase

  Public Sub New(ByVal oSelectCaseExpr As CExprBase, ByVal aoCaseExpr() As CExprBase, ByVal aoCaseStatement() As CStatementBase, ByVal oElseStatement As CStatementBase)
    moSelectCaseExpr = oSelectCaseExpr
    maoCaseExpr = aoCaseExpr
    maoCaseStatement = aoCaseStatement
    moElseStatement = oElseStatement
  End Sub

  Public Overrides Function GenerateCode(ByVal nIndent As Integer) As String
    Dim sCode As String = ""
    Dim sCaseStatements As String
    Dim sCaseCode As String

    sCode = GetIndentation(nIndent) & "Select Case " & moSelectCaseExpr.GenerateCode() & vbNewLine

    Dim i As Integer
    For i = 0 To maoCaseExpr.Length - 1
      ' The body is indented two levels, one level deeper than its Case line.
      sCaseStatements = maoCaseStatement(i).GenerateCode(nIndent + 2)

      ' An empty body is replaced by one newline, so an empty Case is followed by a blank line.
      If sCaseStatements.Length = 0 Then
        sCaseStatements = vbNewLine
      End If

      ' For a function-call case expression, the function name is cut off the front of its trimmed
      ' text, leaving what follows the name. For example, if that text were "F(1, 2)" with
      ' FunctionName "F", the Case line would read "Case (1, 2):".
      If TypeOf maoCaseExpr(i) Is CExprFunctionCall Then
        sCaseCode = (maoCaseExpr(i).GenerateCode().Trim())
        sCaseCode = sCaseCode.Substring(CType(maoCaseExpr(i), CExprFunctionCall).FunctionName.Length).Trim()
        ' Avoid Select Case (), surround CExprFunctionCall with () to avoid "Can not Convert (function) into System.Boolean"
      Else
        sCaseCode = maoCaseExpr(i).GenerateCode()
      End If
      ' In VB the trailing colon is a statement separator after the Case value. The body string is
      ' appended as is, so it must supply its own line end.
      sCode &= GetIndentation(nIndent + 1) & "Case " & sCaseCode & ":" & vbNewLine & sCaseStatements
    Next

    If moElseStatement IsNot Nothing Then
      sCaseStatements = moElseStatement.GenerateCode(nIndent + 2)

      If sCaseStatements.Length = 0 Then
        sCaseStatements = vbNewLine
      End If

      sCode &= GetIndentation(nIndent + 1) & "Case Else:" & vbNewLine & sCaseStatements
    End If

    ' No newline follows End Select; the enclosing CStatements adds it.
    Return sCode & GetIndentation(nIndent) & "End Select"

  End Function

  Public Overrides Function Clone() As CExprBase
    Dim aoCaseExpr() As CExprBase = New CExprBase(maoCaseExpr.Length - 1) {}
    Dim i As Integer
    For i = 0 To maoCaseExpr.Length - 1
      aoCaseExpr(i) = maoCaseExpr(i).Clone()
    Next

    Dim aoCaseStatement() As CStatementBase = New CStatementBase(maoCaseStatement.Length - 1) {}
    Dim j As Integer
    For j = 0 To maoCaseStatement.Length - 1
      aoCaseStatement(j) = DirectCast(maoCaseStatement(j).Clone(), CStatementBase)
    Next

    Dim oElseStatement As CStatementBase = Nothing
    If moElseStatement IsNot Nothing Then
      oElseStatement = DirectCast(moElseStatement.Clone(), CStatementBase)
    End If

    Dim oClone As CExprBase
    ' The selector is cloned without a Nothing check, so it must always be set.
    oClone = New CStatementSelectCase(moSelectCaseExpr.Clone, aoCaseExpr, aoCaseStatement, oElseStatement)
    InternalClone(oClone)
    Return oClone
  End Function

  Public Overrides Property TopExpressions() As CExprBase()
    Get
      ' Layout is the selector at index 0, followed by the case expressions in order.
      Dim aoExpressions() As CExprBase = {}
      AddExpressions(aoExpressions, moSelectCaseExpr)
      AddExpressions(aoExpressions, maoCaseExpr)
      Return aoExpressions
    End Get
    Set(ByVal aoValue() As CExprBase)
      ' The setter relies on the getter's layout. Element 0 becomes the selector, and the next
      ' maoCaseExpr.Length elements are copied into the existing array in place. For example, with
      ' 3 cases aoValue needs 4 entries, or Array.Copy throws ArgumentException.
      moSelectCaseExpr = aoValue(0)
      Array.Copy(aoValue, 1, maoCaseExpr, 0, maoCaseExpr.Length)
    End Set
  End Property

  Public Overrides ReadOnly Property Expressions() As CExprBase()
    Get
      ' Pre-order: the selector and its subexpressions come first. Then, for each case, come its
      ' expression, that expression's subexpressions and its body's expressions, with Case Else
      ' last.
      Dim aoExpressions() As CExprBase = {}
      AddExpressions(aoExpressions, moSelectCaseExpr)
      AddExpressions(aoExpressions, moSelectCaseExpr.Expressions)

      Dim i As Integer
      For i = 0 To maoCaseExpr.Length - 1
        AddExpressions(aoExpressions, maoCaseExpr(i))
        AddExpressions(aoExpressions, maoCaseExpr(i).Expressions)
        AddExpressions(aoExpressions, maoCaseStatement(i).Expressions)
      Next

      If moElseStatement IsNot Nothing Then
        AddExpressions(aoExpressions, moElseStatement.Expressions)
      End If

      Return aoExpressions
    End Get
  End Property

  Public Overrides Property TopStatements() As CStatementBase()
    Get
      Dim aoStatements() As CStatementBase = {}
      Dim i As Integer
      For i = 0 To maoCaseStatement.Length - 1
        AddStatements(aoStatements, maoCaseStatement(i))
      Next
      If moElseStatement IsNot Nothing Then
        AddStatements(aoStatements, moElseStatement)
      End If
      Return aoStatements
    End Get
    Set(ByVal values() As CStatementBase)
      ' The same index variable i is passed to every SetStatements call, in the order the getter
      ' lists the case bodies, with Else last.
      Dim i As Integer

      Dim j As Integer
      For j = 0 To maoCaseStatement.Length - 1
        SetStatements(values, i, maoCaseStatement(j))
      Next
      If moElseStatement IsNot Nothing Then
        SetStatements(values, i, moElseStatement)
      End If
    End Set
  End Property

  Public Overrides ReadOnly Property Statements() As CStatementBase()
    Get
      ' Each case body is followed by every statement nested inside it, and the Else body comes
      ' last.
      Dim aoStatements() As CStatementBase = {}
      Dim i As Integer
      For i = 0 To maoCaseStatement.Length - 1
        AddStatements(aoStatements, maoCaseStatement(i))
        AddStatements(aoStatements, maoCaseStatement(i).Statements())
      Next
      If moElseStatement IsNot Nothing Then
        AddStatements(aoStatements, moElseStatement)
        AddStatements(aoStatements, moElseStatement.Statements)
      End If
      Return aoStatements
    End Get
  End Property

End Class
