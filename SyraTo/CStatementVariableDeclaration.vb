' Describes one Dim or Const declaration, made of a name, a .NET Type, an optional initializer and
' optional array-size text, and writes it as one VB line. GenerateCode pads the keyword and name
' to 48 characters so the "As" clauses line up. For array types it puts the size in parentheses
' after the name and writes the element type name after "As". The MakeArrayType overloads turn an
' existing declaration into an array one. The overload that takes a size also detaches the
' initializer and returns it.
Imports AlbeTix

Class CStatementVariableDeclaration
  Inherits CStatementBase

  Enum enuAccess
    enuDim
    enuConst
  End Enum

  Private mnAccess As enuAccess

  Private msVariableName As String
  Private moType As Type
  Private moInitExpr As CExprBase
  ''' <summary>
  ''' This text goes inside the parentheses after the name when the type is an array; for example,
  ''' "10" gives "Dim a(10)", and "" gives "Dim a()".
  ''' </summary>
  Private msArraySize As String = ""

  ''' <summary>
  ''' The shorter constructors chain to the full one, defaulting to Dim, no initializer and an empty
  ''' array size.
  ''' </summary>
  Public Sub New(ByVal sVariableName As String, ByVal oType As Type)
    Me.New(sVariableName, oType, enuAccess.enuDim, Nothing, "")
  End Sub

  Public Sub New(ByVal sVariableName As String, ByVal oType As Type, ByVal nAccess As enuAccess)
    Me.New(sVariableName, oType, nAccess, Nothing, "")
  End Sub

  Public Sub New(ByVal sVariableName As String, ByVal oType As Type, ByVal nAccess As enuAccess, ByVal oInitExpr As CExprBase)
    Me.New(sVariableName, oType, nAccess, oInitExpr, "")
  End Sub

  Public Sub New(ByVal sVariableName As String, ByVal oType As Type, ByVal nAccess As enuAccess, ByVal oInitExpr As CExprBase, ByVal sArraySize As String)
    mnAccess = nAccess
    msVariableName = sVariableName
    moType = oType
    moInitExpr = oInitExpr
    msArraySize = sArraySize
  End Sub

  Public Overrides Function Clone() As CExprBase
    Dim oClone As CExprBase
    If moInitExpr Is Nothing Then
      oClone = New CStatementVariableDeclaration(msVariableName, moType, mnAccess, Nothing, msArraySize)
    Else
      oClone = New CStatementVariableDeclaration(msVariableName, moType, mnAccess, moInitExpr.Clone(), msArraySize)
    End If
    InternalClone(oClone)
    Return oClone
  End Function

  Public Overrides Function GenerateCode(ByVal nIndent As Integer) As String
    Dim sCode As String = GetIndentation(nIndent)

    Select Case mnAccess
      Case enuAccess.enuDim
        sCode &= "Dim "
      Case enuAccess.enuConst
        sCode &= "Const "
      Case Else
        sCode &= ""
    End Select

    sCode &= msVariableName
    If moType.IsArray Then
      sCode &= "(" & msArraySize & ")"
    End If
    ' PadRight(48) lines up the As clauses of consecutive declarations. A longer prefix is not
    ' cut, it just gets no padding.
    sCode = sCode.PadRight(48)
    ' For an array type, Name ends in "[]", for example "Int32[]", so two characters are dropped
    ' and the line reads "Dim a(10) ... As Int32". Type.Name is used, so types are written without
    ' their namespace.
    If moType.FullName.EndsWith("[]") Then  ' Search for array type denoted by open and close brackets "[]"
      sCode &= " As " & moType.Name.Substring(0, moType.Name.Length - 2)
    Else
      sCode &= " As " & moType.Name
    End If
    If moInitExpr IsNot Nothing Then
      sCode &= " = " & moInitExpr.GenerateCode()
    End If
    Return sCode & Comment
  End Function

  Public Overrides Property TopExpressions() As CExprBase()
    Get
      If moInitExpr Is Nothing Then
        Return {}
      Else
        Dim ao(0) As CExprBase
        ao(0) = moInitExpr
        Return ao
      End If
    End Get
    Set(ByVal aoValue() As CExprBase)
      ' Only an existing initializer can be replaced. A declaration without one ignores the
      ' incoming value.
      If moInitExpr Is Nothing Then
      Else
        moInitExpr = aoValue(0)
      End If
    End Set
  End Property

  Public Overrides ReadOnly Property Expressions() As CExprBase()
    Get
      Dim aoExpressions() As CExprBase = {}
      If moInitExpr IsNot Nothing Then
        AddExpressions(aoExpressions, moInitExpr)
        AddExpressions(aoExpressions, moInitExpr.Expressions)
      End If
      Return aoExpressions
    End Get
  End Property

  Public ReadOnly Property VariableName() As String
    Get
      Return msVariableName
    End Get
  End Property

  Public ReadOnly Property IsBeingInitialized() As Boolean
    Get
      Return moInitExpr IsNot Nothing
    End Get
  End Property

  Public ReadOnly Property IsConstant() As Boolean
    Get
      Return mnAccess = enuAccess.enuConst
    End Get
  End Property

  ''' <summary>
  ''' Only the type changes; the array-size text and the initializer stay as they are.
  ''' </summary>
  Public Sub MakeArrayType()
    moType = moType.MakeArrayType()
  End Sub

  ''' <summary>
  ''' VB does not allow an initializer on an array declared with explicit bounds, so the initializer
  ''' is removed here and returned to the caller. The result is Nothing if there was none.
  ''' </summary>
  Public Function MakeArrayType(ByVal sArraySize As String) As CExprBase
    moType = moType.MakeArrayType()
    msArraySize = sArraySize
    Dim oInitExpr As CExprBase = moInitExpr
    moInitExpr = Nothing
    Return oInitExpr
  End Function

  Public ReadOnly Property VariableType() As Type
    Get
      Return moType
    End Get
  End Property

End Class
