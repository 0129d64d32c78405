''' <summary>
''' Stores source text that could not be tokenized as a literal line with the prefix "FAILED TO
''' TOKENIZE: ". It keeps the raw text so that Clone rebuilds the same node.
''' </summary>
Class CStatementInvalidSyntax
  Inherits CStatementLiteral

  Private msLiteral As String

  Public Sub New(ByVal sLiteral As String)
    MyBase.New("FAILED TO TOKENIZE: " & sLiteral)
    msLiteral = sLiteral
  End Sub

  Public Overrides Function Clone() As CExprBase
    Dim oClone As CExprBase = New CStatementInvalidSyntax(msLiteral)
    InternalClone(oClone)
    Return oClone
  End Function

End Class
