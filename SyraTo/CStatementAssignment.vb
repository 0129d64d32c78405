''' <summary>
''' Represents a single "left = right" statement over two expression trees and renders it back as
''' code. GenerateCode writes indentation, the two sides joined by " = ", and the base Comment, with
''' no line break of its own. TopExpressions gets and replaces the pair as a two-element array,
''' while Expressions flattens each side followed by its nested expressions.
''' </summary>
Friend Class CStatementAssignment : Inherits CStatementBase

    Private moExprLeft As CExprBase
    Private moExprRight As CExprBase

    Public Sub New(ByVal oExprLeft As CExprBase, ByVal oExprRight As CExprBase)

        moExprLeft = oExprLeft
        moExprRight = oExprRight

    End Sub

    Public Overrides Function Clone() As CExprBase

        Dim oClone As CStatementBase

        oClone = New CStatementAssignment(moExprLeft.Clone, moExprRight.Clone)
        InternalClone(oClone)
        Return oClone

    End Function

    Public Overrides Function GenerateCode(ByVal nIndent As Integer) As String

        ' At indent 2 with comment "'x", this yields 8 spaces, then the left code, " = ", the
        ' right code, and " 'x".
        Return GetIndentation(nIndent) & moExprLeft.GenerateCode & " = " & moExprRight.GenerateCode & Comment

    End Function

    Public Overrides Property TopExpressions() As CExprBase()
        Get

            Return New CExprBase() {moExprLeft, moExprRight}

        End Get
        Set(ByVal Value As CExprBase())

            ' The setter takes Value(0) as the left side and Value(1) as the right, matching the
            ' getter's order.
            moExprLeft = Value(0)
            moExprRight = Value(1)

        End Set
    End Property

    Public Overrides ReadOnly Property Expressions() As CExprBase()
        Get

            Dim oExprs() As CExprBase

            ReDim oExprs(-1)
            AddExpressions(oExprs, moExprLeft)
            AddExpressions(oExprs, moExprLeft.Expressions)
            AddExpressions(oExprs, moExprRight)
            AddExpressions(oExprs, moExprRight.Expressions)

            Return oExprs

        End Get
    End Property


    Public Property LeftExpression() As CExprBase
        Get
            Return moExprLeft
        End Get
        Set(ByVal Value As CExprBase)
            moExprLeft = Value
        End Set
    End Property


    Public Property RightExpression() As CExprBase
        Get
            Return moExprRight
        End Get
        Set(ByVal Value As CExprBase)
            moExprRight = Value
        End Set
    End Property

End Class
