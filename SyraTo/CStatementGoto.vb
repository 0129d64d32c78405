''' <summary>
''' Represents a Goto to a named label, rendered as "Goto " plus the label and comment, with no
''' trailing line break. A force indent of zero or more overrides the caller's indent; the
''' one-argument constructor stores -1, meaning the caller's indent is used. The statement holds no
''' expressions, so both expression properties return empty arrays.
''' </summary>
Friend Class CStatementGoto : Inherits CStatementBase

    Private msLabel As String
    Private mnForceIndent As Integer

    Public Sub New(ByVal sLabel As String)

        msLabel = sLabel
        mnForceIndent = -1

    End Sub

    Public Sub New(ByVal sLabel As String, ByVal nForceIndent As Integer)

        msLabel = sLabel
        mnForceIndent = nForceIndent

    End Sub

    Public Overrides Function Clone() As CExprBase

        Dim oClone As CExprBase

        oClone = New CStatementGoto(msLabel, mnForceIndent)
        InternalClone(oClone)
        Return oClone

    End Function

    Public Overrides Function GenerateCode(ByVal nIndent As Integer) As String

        ' With force indent 0 the line starts at column 0 whatever nIndent is; with -1 and nIndent
        ' 2 it gets 8 spaces.
        If mnForceIndent >= 0 Then
            Return GetIndentation(mnForceIndent) & "Goto " & msLabel & Comment
        Else
            Return GetIndentation(nIndent) & "Goto " & msLabel & Comment
        End If

    End Function

    Public Overrides Property TopExpressions() As CExprBase()
        Get

            Return New CExprBase() {}

        End Get
        Set(ByVal Value As CExprBase())

        End Set
    End Property

    Public Overrides ReadOnly Property Expressions() As CExprBase()
        Get

            Return New CExprBase() {}

        End Get
    End Property

End Class
