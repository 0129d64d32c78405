''' <summary>
''' Wraps a single function-call expression as a standalone statement and renders it as "Call " plus
''' the call's code. FunctionName and NumParameters read straight through to the wrapped expression,
''' so setting FunctionName renames the expression object this statement holds.
''' </summary>
Friend Class CStatementCall : Inherits CStatementBase

    Private moExpr As CExprFunctionCall

    Public Sub New(ByVal oExpr As CExprFunctionCall)
        moExpr = oExpr
    End Sub

    Public Overrides Function GenerateCode(ByVal nIndent As Integer) As String

        ' Unlike an assignment, this line ends with its own vbCrLf; at indent 1 it begins with
        ' four spaces and then "Call ".
        Return GetIndentation(nIndent) & "Call " & moExpr.GenerateCode & Comment & vbCrLf

    End Function

    Public Overrides Function Clone() As CExprBase

        Dim oClone As CStatementBase

        oClone = New CStatementCall(moExpr.Clone)
        InternalClone(oClone)
        Return oClone

    End Function


    Public Overrides Property TopExpressions() As CExprBase()
        Get

            Return New CExprBase() {moExpr}

        End Get
        Set(ByVal Value As CExprBase())

            moExpr = Value(0)

        End Set
    End Property

    Public Overrides ReadOnly Property Expressions() As CExprBase()
        Get

            Dim oExprs() As CExprBase

            ReDim oExprs(-1)
            AddExpressions(oExprs, moExpr)
            AddExpressions(oExprs, moExpr.Expressions)

            Return oExprs

        End Get
    End Property

    Public Property FunctionName() As String
        Get

            Return moExpr.FunctionName

        End Get
        Set(ByVal Value As String)

            moExpr.FunctionName = Value

        End Set
    End Property


    Public ReadOnly Property NumParameters() As Integer
        Get

            Return moExpr.NumParameters

        End Get
    End Property

End Class
