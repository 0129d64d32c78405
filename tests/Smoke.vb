Imports Xunit

Public Class BuildTests
    <Fact>
    Public Sub FilterNativeExceptionRunsWithoutNativeHandler()
        Dim s As String = ""
        ' With a zero pointer and no native handler installed, FilterNativeException still returns
        ' True.
        Assert.True(AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, s))
    End Sub
End Class
