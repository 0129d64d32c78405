Public Module modOTFunctions
    ''' <summary>
    ''' Index of sValue in asValues, or -1; bIgnoreCase compares without case.
    ''' </summary>
    Public Function FindString(ByVal asValues() As String, ByVal sValue As String, ByVal bIgnoreCase As Boolean) As Integer
        If asValues Is Nothing Then Return -1
        For i As Integer = 0 To asValues.Length - 1
            If String.Compare(asValues(i), sValue, bIgnoreCase) = 0 Then Return i
        Next
        Return -1
    End Function
End Module
