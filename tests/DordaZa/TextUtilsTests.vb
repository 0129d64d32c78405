Imports Xunit

''' <summary>DordaZa's culture-aware number conversions.</summary>
Public Class TextUtilsTests

    ''' <summary>A decimal typed in a culture whose decimal separator is a comma keeps its value.</summary>
    <Fact>
    Public Sub LocalDecimalWithACommaKeepsItsValue()
        Dim oCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Dim oMethod As Reflection.MethodInfo = GetType(DordaZa.CFileDatabase).Assembly.GetType("DordaZa.modTextUtils").GetMethod("USDecimalValue")
            Assert.Equal(1.5D, oMethod.Invoke(Nothing, New Object() {"1,5"}))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = oCulture
        End Try
    End Sub

End Class
