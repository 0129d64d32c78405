Imports AlbeTix

Class CStatementPragma
  Inherits CStatementBase

  Friend Enum enuPragmaType
    enuParam
    enuDescription
    enuShortName
    enuOther
  End Enum

  Private mnPragmaType As enuPragmaType
  Private msPragma As String
  Private mnParamIndex As Integer
  ''' <summary>
  ''' Set only by the two param constructors, so it stays Nothing for other kinds; Clone and
  ''' ParamInfo check the kind before touching it.
  ''' </summary>
  Private masValues() As String
  ''' <summary>
  ''' When zero or more, GenerateCode uses this indent instead of the one the caller passes.
  ''' </summary>
  Private mnForceIndent As Integer

  Public Sub New(ByVal nPragmaType As enuPragmaType, ByVal sPragma As String)
    mnPragmaType = nPragmaType
    msPragma = sPragma
    ' -1 means no forced indent, so the caller's indent is used.
    mnForceIndent = -1
  End Sub

  Public Sub New(ByVal sVariable As String, ByVal nParamIndex As Integer, ByVal asValues() As String)
    mnPragmaType = enuPragmaType.enuParam
    msPragma = sVariable
    mnParamIndex = nParamIndex
    masValues = asValues
    mnForceIndent = -1
  End Sub

  Public Sub New(ByVal nPragmaType As enuPragmaType, ByVal sPragma As String, ByVal nForceIndent As Integer)
    mnPragmaType = nPragmaType
    msPragma = sPragma
    mnForceIndent = nForceIndent
  End Sub

  Public Sub New(ByVal sVariable As String, ByVal nParamIndex As Integer, ByVal asValues() As String, ByVal nForceIndent As Integer)
    mnPragmaType = enuPragmaType.enuParam
    msPragma = sVariable
    mnParamIndex = nParamIndex
    masValues = asValues
    mnForceIndent = nForceIndent
  End Sub

  Public Overrides Function Clone() As CExprBase
    Dim oClone As CExprBase
    If mnPragmaType = enuPragmaType.enuParam Then
      oClone = New CStatementPragma(msPragma, mnParamIndex, DirectCast(masValues.Clone, String()), mnForceIndent)
    Else
      oClone = New CStatementPragma(mnPragmaType, msPragma, mnForceIndent)
    End If
    InternalClone(oClone)
    Return oClone
  End Function

  Public Overrides Function GenerateCode(ByVal nIndent As Integer) As String
    If mnPragmaType = enuPragmaType.enuParam Then
      Dim sCode As String
      If mnForceIndent >= 0 Then
        sCode = GetIndentation(mnForceIndent)
      Else
        sCode = GetIndentation(nIndent)
      End If

      sCode &= "Dim " & msPragma
      ' The indentation counts toward the 48 columns, and a line already that long is not cut, so
      ' the As clause then follows it directly.
      sCode = sCode.PadRight(48)
      ' For example, variable "gain" with index 2 gives "Dim gain", padded to column 48, then " As
      ' Single = afParam(2)".
      Return sCode & " As Single = afParam(" & mnParamIndex & ")" & Comment

    End If
    Return ""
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

  Public Function PragmaType() As enuPragmaType
    Return mnPragmaType
  End Function

  Public Function Pragma() As String
    Return msPragma
  End Function

  Public Function ParamInfo() As String
    If mnPragmaType = enuPragmaType.enuParam Then
      ' The values are joined with single spaces. For example, {"0", "1"} gives "0 1".
      Return String.Join(" ", masValues)
    End If
    Return ""
  End Function

  Public Function ParamIndex() As Integer
    Return mnParamIndex
  End Function

End Class
