''' <summary>
''' Base class for statements. The defaults report no child statements, which suits leaf statements.
''' </summary>
Friend MustInherit Class CStatementBase : Inherits CExprBase

    ' Should we have a base class which is not tied to sourcecode-per-function?
    ' We'd have a separate class which does what CParser is currently doing, but for an entire module/workspace.

    Private msComment As String

    Public Overridable Property TopStatements As CStatementBase()
        Get

            ' A new empty array is returned on each call, and the setter ignores its value.
            ' Children assigned to a leaf statement are discarded.
            Return New CStatementBase() {}

        End Get
        Set(ByVal Value As CStatementBase())

        End Set
    End Property

    Public Overridable ReadOnly Property Statements As CStatementBase()
        Get

            Return New CStatementBase() {}

        End Get
    End Property

    Public Overrides Function ToString() As String

        Return Me.GetType.ToString & ": " & GenerateCode(1)

    End Function

    Public Property Comment() As String
        Get

            ' A non-empty comment gets a leading space so GenerateCode can append it directly.
            ' Nothing and "" both give "".
            If Not msComment Is Nothing AndAlso msComment.Length > 0 Then
                Return " " & msComment
            Else
                Return ""
            End If

        End Get
        Set(ByVal Value As String)

            msComment = Value

        End Set
    End Property


    Public Shared Function GetIndentation(ByVal nIndent As Integer) As String
        ' Four spaces per level, so 3 gives 12 spaces. A negative level makes New String throw.
        Return New String(" "c, nIndent * 4)
    End Function

End Class
