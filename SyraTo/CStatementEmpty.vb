''' <summary>
''' A blank statement that renders only its comment, with no indentation or line break; without a
''' comment it yields an empty string.
''' </summary>
Friend Class CStatementEmpty : Inherits CStatementLiteral

    Sub New()

        MyBase.New("")

    End Sub

    Public Overrides Function GenerateCode(ByVal nIndent As Integer) As String

        Return "" & Comment

    End Function

    Public Overrides Function Clone() As CExprBase

        Dim oClone As CStatementBase

        oClone = New CStatementEmpty
        InternalClone(oClone)
        Return oClone

    End Function

End Class
