''' <summary>
''' Represents a Return statement with one value expression, written as "Return &lt;expr&gt;" plus
''' the node's comment and a newline. GenerateCode, Expressions and Clone all use that expression
''' without checking it for Nothing, so the statement always needs a value.
''' </summary>
Class CStatementReturn
  Inherits CStatementBase

  Private moExpr As CExprBase

  Public Sub New(ByVal oExpr As CExprBase)
    moExpr = oExpr
  End Sub

  Public Overrides Function GenerateCode(ByVal nIndent As Integer) As String
    Return GetIndentation(nIndent) & "Return " & moExpr.GenerateCode() & Comment & vbNewLine
  End Function

  Public Overrides ReadOnly Property Expressions() As CExprBase()
    Get
      ' Dim aoExpressions(-1) creates an empty array. The return expression is listed before its
      ' subexpressions.
      Dim aoExpressions(-1) As CExprBase
      AddExpressions(aoExpressions, moExpr)
      AddExpressions(aoExpressions, moExpr.Expressions)
      Return aoExpressions
    End Get
  End Property

  Public Overrides Property TopExpressions() As CExprBase()
    Get
      Dim aoExpressions(0) As CExprBase
      aoExpressions(0) = moExpr
      Return aoExpressions
    End Get
    Set(ByVal aoValue() As CExprBase)
      ' Only the first element is read; the array must hold at least one entry.
      moExpr = aoValue(0)
    End Set
  End Property

  Public Overrides Function Clone() As CExprBase
    Dim oClone As CExprBase
    oClone = New CStatementReturn(moExpr.Clone())
    InternalClone(oClone)
    Return oClone
  End Function

  Public ReadOnly Property ReturnExpression() As CExprBase
    Get
      Return moExpr
    End Get
  End Property

End Class
