''' <summary>
''' Writes a fixed line of source text followed by the node's comment, either at the caller's
''' indentation or at a forced level. It has no expressions, so the expression properties return
''' empty arrays and the setter ignores its value.
''' </summary>
Class CStatementLiteral
  Inherits CStatementBase

  Private msLiteral As String
  ''' <summary>
  ''' The value -1 means no forced indentation. Any value of 0 or more overrides the nIndent passed
  ''' to GenerateCode; for example, 0 puts the line flush left.
  ''' </summary>
  Private mnForceIndent As Integer

  Public Sub New(ByVal sLiteral As String)
    msLiteral = sLiteral
    mnForceIndent = -1
  End Sub

  Public Overrides Function Clone() As CExprBase
    Dim oClone As CExprBase = New CStatementLiteral(msLiteral, mnForceIndent)
    InternalClone(oClone)
    Return oClone
  End Function

  Public Sub New(ByVal sLiteral As String, ByVal nForceIndent As Integer)
    msLiteral = sLiteral
    mnForceIndent = nForceIndent
  End Sub

  Public Overrides Function GenerateCode(ByVal nIndent As Integer) As String
    If mnForceIndent >= 0 Then
      Return GetIndentation(mnForceIndent) & msLiteral & Comment
    Else
      ' No trailing newline is added; the enclosing CStatements ends each line.
      Return GetIndentation(nIndent) & msLiteral & Comment
    End If
  End Function

  Public Overrides Property TopExpressions() As CExprBase()
    Get
      Return {}
    End Get
    Set(ByVal aoValue() As CExprBase)

    End Set
  End Property

  Public Overrides ReadOnly Property Expressions() As CExprBase()
    Get
      Return {}
    End Get
  End Property
End Class
