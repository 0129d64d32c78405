''' <summary>
''' Represents an Exit Do, For, Select or While statement, chosen by an enum value fixed at
''' construction. GenerateCode picks the keyword from that value and ends the line with vbCrLf. The
''' statement holds no expressions, so both expression properties return empty arrays and setting
''' TopExpressions is ignored.
''' </summary>
Friend Class CStatementExit : Inherits CStatementBase

    Friend Enum enuExitType
        enuExitDo
        enuExitFor
        enuExitSelect
        enuExitWhile
    End Enum

    Private mnExitType As enuExitType

    Public Sub New(ByVal nExitType As enuExitType)
        mnExitType = nExitType
    End Sub

    Public Overrides Function GenerateCode(ByVal nIndent As Integer) As String

        Select Case mnExitType

            Case enuExitType.enuExitDo
                ' At indent 1 with no comment this gives four spaces, "Exit Do " and a line break;
                ' with comment "'c" the base adds its own space, giving "Exit Do  'c".
                Return GetIndentation(nIndent) & "Exit Do " & Comment & vbCrLf

            Case enuExitType.enuExitFor
                Return GetIndentation(nIndent) & "Exit For " & Comment & vbCrLf

            Case enuExitType.enuExitSelect
                Return GetIndentation(nIndent) & "Exit Select " & Comment & vbCrLf

            Case enuExitType.enuExitWhile
                Return GetIndentation(nIndent) & "Exit While " & Comment & vbCrLf

            ' Any value outside the four named members still produces a line rather than an
            ' exception.
            Case Else
                Return GetIndentation(nIndent) & "Exit Unknown exit type " & Comment & vbCrLf

        End Select

    End Function

    Public Overrides Function Clone() As CExprBase

        Dim oClone As CStatementBase

        oClone = New CStatementExit(mnExitType)
        InternalClone(oClone)
        Return oClone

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
