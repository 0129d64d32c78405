''' <summary>The NN Score block's probe of one bar: the bar, its signal side and each input's result.</summary>
Public Class CAIProbe

    ''' <summary>One input's result on the probed bar.</summary>
    Public Class CGeneResult
        Public BoolOperator As Boolean
        Public Value As Single
    End Class

    Public Rec As Integer
    Public LongSig As Boolean
    Public GeneResults As New List(Of CGeneResult)

End Class
