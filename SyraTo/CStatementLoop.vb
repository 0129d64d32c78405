''' <summary>
''' Represents a While loop or one of the Do loop forms, with an optional condition and a single
''' body statement, and writes it out as VB source. The loop kind decides where the condition goes:
''' before the body for While, Do While and Do Until, after it for Loop While and Loop Until, and
''' nowhere for plain Do...Loop. Clone, TopExpressions and Expressions treat the condition as
''' optional, but the body is always dereferenced, so it must be set.
''' </summary>
Class CStatementLoop
  Inherits CStatementBase

  Friend Enum enuLoopType
    enuWhile
    enuDoLoop
    enuDoWhile
    enuDoUntil
    enuDoLoopWhile
    enuDoLoopUntil
  End Enum

  Private mnLoopType As enuLoopType
  Private moLoopExpr As CExprBase
  Private moLoopStatements As CStatementBase

  Public Sub New(ByVal nLoopType As enuLoopType, ByVal oLoopExpr As CExprBase, ByVal oLoopStatements As CStatementBase)
    mnLoopType = nLoopType
    moLoopExpr = oLoopExpr
    moLoopStatements = oLoopStatements
  End Sub

  ''' <summary>
  ''' Every form ends its closing line with vbNewLine. The body is generated one level deeper and
  ''' supplies its own line ends. For example, enuDoLoopWhile with condition "n &gt; 0" gives "Do",
  ''' then the body, then "Loop While n &gt; 0".
  ''' </summary>
  Public Overrides Function GenerateCode(ByVal nIndent As Integer) As String
    Dim sCode As String

    Select Case mnLoopType
      Case enuLoopType.enuDoLoop
        sCode = GetIndentation(nIndent) & "Do" & vbNewLine
        sCode &= moLoopStatements.GenerateCode(nIndent + 1)
        sCode &= GetIndentation(nIndent) & "Loop" & vbNewLine

      Case enuLoopType.enuDoLoopWhile
        sCode = GetIndentation(nIndent) & "Do" & vbNewLine
        sCode &= moLoopStatements.GenerateCode(nIndent + 1)
        sCode &= GetIndentation(nIndent) & "Loop While " & moLoopExpr.GenerateCode() & vbNewLine

      Case enuLoopType.enuDoLoopUntil
        sCode = GetIndentation(nIndent) & "Do " & vbNewLine
        sCode &= moLoopStatements.GenerateCode(nIndent + 1)
        sCode &= GetIndentation(nIndent) & "Loop Until " & moLoopExpr.GenerateCode() & vbNewLine

      Case enuLoopType.enuDoWhile
        sCode = GetIndentation(nIndent) & "Do While " & moLoopExpr.GenerateCode() & vbNewLine
        sCode &= moLoopStatements.GenerateCode(nIndent + 1)
        sCode = sCode & GetIndentation(nIndent) & "Loop" & vbNewLine

      Case enuLoopType.enuDoUntil
        sCode = GetIndentation(nIndent) & "Do Until " & moLoopExpr.GenerateCode() & vbNewLine
        sCode &= moLoopStatements.GenerateCode(nIndent + 1)
        sCode &= GetIndentation(nIndent) & "Loop" & vbNewLine

      Case enuLoopType.enuWhile
        sCode = GetIndentation(nIndent) & "While " & moLoopExpr.GenerateCode() & vbNewLine
        sCode &= moLoopStatements.GenerateCode(nIndent + 1)
        sCode &= GetIndentation(nIndent) & "End While" & vbNewLine

      Case Else
        ' This is reached only when mnLoopType holds a value outside the listed members. In that
        ' case the output is this text, with no indentation, instead of code.
        sCode = "Unsupported loop type: " & mnLoopType
    End Select

    Return sCode
  End Function

  Public Overrides Function Clone() As CExprBase
    ' The condition is Nothing for plain Do...Loop, so it is cloned only when present. The body is
    ' always cloned.
    Dim oLoopExpr As CExprBase = Nothing
    If moLoopExpr IsNot Nothing Then
      oLoopExpr = moLoopExpr.Clone()
    End If
    Dim oClone As CExprBase
    oClone = New CStatementLoop(mnLoopType, oLoopExpr, DirectCast(moLoopStatements.Clone(), CStatementBase))
    InternalClone(oClone)
    Return oClone
  End Function

  Public Overrides Property TopExpressions() As CExprBase()
    Get
      ' Returns zero or one expression, depending on whether a condition exists.
      If moLoopExpr Is Nothing Then
        Return {}
      End If
      Dim aoExpressions(0) As CExprBase
      aoExpressions(0) = moLoopExpr
      Return aoExpressions
    End Get
    Set(ByVal aoValue() As CExprBase)
      ' Only an existing condition can be replaced. On a plain Do...Loop the incoming value is
      ' ignored, and the loop stays without a condition.
      If moLoopExpr IsNot Nothing Then
        moLoopExpr = aoValue(0)
      End If
    End Set
  End Property

  Public Overrides ReadOnly Property Expressions() As CExprBase()
    Get
      Dim aoExpressions() As CExprBase = {}
      If moLoopExpr IsNot Nothing Then
        AddExpressions(aoExpressions, moLoopExpr)
        AddExpressions(aoExpressions, moLoopExpr.Expressions)
      End If
      AddExpressions(aoExpressions, moLoopStatements.Expressions)
      Return aoExpressions
    End Get
  End Property

  Public Overrides Property TopStatements() As CStatementBase()
    Get
      Dim aoStatements(0) As CStatementBase
      aoStatements(0) = moLoopStatements
      Return aoStatements
    End Get
    Set(ByVal values() As CStatementBase)
      ' The body must be a CStatements instance; DirectCast throws InvalidCastException for any
      ' other statement type.
      moLoopStatements = DirectCast(values(0), CStatements)
    End Set

  End Property

  Public Overrides ReadOnly Property Statements() As CStatementBase()
    Get
      Dim aoStatements() As CStatementBase = {}
      ' The body itself comes first, followed by every statement nested inside it.
      AddStatements(aoStatements, moLoopStatements)
      AddStatements(aoStatements, moLoopStatements.Statements())
      Return aoStatements
    End Get
  End Property

End Class
