Partial Public Class CBlockScoring

    Public Sub New()
        ' A new block starts with an empty inputs collection rather than Nothing.
        mcolInputs = New Collection
    End Sub

End Class
