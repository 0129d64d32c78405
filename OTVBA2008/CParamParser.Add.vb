Partial Friend Class CParamParser

    ''' <summary>A new directive ("keyword|value") with its argument values, at the current line.</summary>
    Private Sub Add(ByVal sParams As String, ByVal oArgs As ArrayList)
        Dim tNew As New ParametersList(sParams)
        tNew.oValues = oArgs
        tNew.nLineNum = mnLineNum
        If maoParamsList Is Nothing Then
            ReDim maoParamsList(0)
        Else
            ReDim Preserve maoParamsList(maoParamsList.Length)
        End If
        maoParamsList(maoParamsList.Length - 1) = tNew
    End Sub

End Class
