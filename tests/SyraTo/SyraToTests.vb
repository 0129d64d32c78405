Imports Xunit

''' <summary>SyraTo's CParser.Parse: one script with each statement kind, and the error it reports.</summary>
Public Class SyraToTests

    ''' <summary>
    ''' Argument-type callback for the parser. It recognises only SimpleMovingAverage called with
    ''' two arguments, in any case, giving it parameters Single() and Integer and a Single() return.
    ''' For example, SMA(Close, Period), once renamed, matches; a three-argument call returns False.
    ''' </summary>
    Private Shared Function ArgType(ByVal sPath As String, ByVal sName As String, ByVal nArgs As Integer, ByRef aoTypes() As Type, ByRef oReturn As Type) As Boolean
        If String.Compare(sName, "SimpleMovingAverage", True) <> 0 OrElse nArgs <> 2 Then Return False
        aoTypes = {GetType(Single()), GetType(Integer)}
        oReturn = GetType(Single())
        Return True
    End Function

    ''' <summary>
    ''' Maps SMA, in any case, to SimpleMovingAverage and returns every other name unchanged; bLong
    ''' is not used. This is why the translated code calls SimpleMovingAverage.
    ''' </summary>
    Private Shared Function LongName(ByVal sName As String, ByVal bLong As Boolean) As String
        Return If(String.Compare(sName, "SMA", True) = 0, "SimpleMovingAverage", sName)
    End Function

    ''' <summary>
    ''' Wraps Parse with a fixed module, file and function header, and a bar loop running from "0"
    ''' to "NumRec - 1". The generated code is returned, and any error comes back in oStatus.
    ''' </summary>
    Friend Shared Function Translate(ByVal sScript As String, ByVal oStatus As SyraTo.CParseStatus) As String
        Dim colLines As SortedList = Nothing
        Return SyraTo.CParser.Parse("_modTest", "Test.txt", sScript, "0", "NumRec - 1", _
            "Public Overloads Function Test(ByVal afParam() As Single, ByVal _bPlotFlag As Boolean) As Single()", "Test", _
            "ByVal afParam() As Single", ", ByVal _bPlotFlag As Boolean", True, False, GetType(Single()), True, oStatus, colLines, _
            AddressOf LongName, AddressOf ArgType, Nothing, Nothing, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Collapses every run of whitespace, line breaks included, into one space, so multi-line
    ''' output can be matched with single-line Contains checks.
    ''' </summary>
    Private Shared Function Squeeze(ByVal sCode As String) As String
        Return Text.RegularExpressions.Regex.Replace(sCode, "\s+", " ")
    End Function

    <Fact>
    Public Sub EachStatementKindIsTranslatedPerBar()
        Dim oStatus As New SyraTo.CParseStatus
        Dim sCode As String = Squeeze(Translate(String.Join(vbCrLf, _
            "#param ""Period"", 3", "Dim i As Integer", "Dim s As Single", "s = SMA(Close, Period)", _
            "For i = 0 To 2", "s = s + Close[i]", "Next", _
            "Do While s > 100", "s = s / 2", "If s < 1 Then Exit Do", "Loop", _
            "Select Case Period", "Case 1, 3 To 5", "s = s + 1", "Case Else", "s = s - 1", "End Select", _
            "If s > 10 Then", "Indicator = s", "ElseIf s > 5 Then", "Indicator = 5", "Else", "Indicator = Close[1]", "End If"), oStatus))

        Assert.True(oStatus.bOK, oStatus.sErrorMsg)
        ' The #param line produces a convenience overload taking Period. It packs the value into a
        ' one-element array and passes False as the plot flag.
        Assert.Contains("Public Overloads Function Test(ByVal Period As Single) As Single() Return Test(New Single() {Period}, False)", sCode)
        Assert.Contains("oPlottable.PARAM(0, ""Period"", 3)", sCode)
        ' The parameter is read from afParam(0) before the per-bar loop, and the script's Integer
        ' becomes Int32.
        Assert.Contains("Dim Period As Single = afParam(0) Dim i As Int32 Dim s As Single For Bar As Int32 = 0 To NumRec - 1", sCode)
        ' Because ArgType reports a Single() return, the call's result is indexed by the current
        ' bar.
        Assert.Contains("s = SimpleMovingAverage(Close, Period)(Bar)", sCode)
        ' A bracketed index counts back from the current bar. For example, at Bar 5, Close[2]
        ' becomes Close((5 - 2)), which reads bar 3.
        Assert.Contains("For i = 0 To 2 s = (s + Close((Bar - i))) Next i", sCode)
        Assert.Contains("Do While (s > 100) s = (s / 2) If (s < 1) Then Exit Do End If Loop", sCode)
        Assert.Contains("Select Case Period Case 1, 3 To 5: s = (s + 1) Case Else: s = (s - 1) End Select", sCode)
        ' Assignments to Indicator are indexed by Bar, and Close[1] reads the previous bar.
        Assert.Contains("If (s > 10) Then Indicator(Bar) = s ElseIf (s > 5) Then Indicator(Bar) = 5 Else Indicator(Bar) = Close((Bar - 1)) End If", sCode)
        Assert.Contains("Next Bar Return Indicator Finally PopPlotFlag() End Try End Function End Module", sCode)
    End Sub

    <Fact>
    Public Sub PlotWithoutArgumentsGetsAQuotedLineName()
        Dim oStatus As New SyraTo.CParseStatus
        Dim sCode As String = Squeeze(Translate("Indicator = Close" & vbCrLf & "Plot()", oStatus))
        Assert.True(oStatus.bOK, oStatus.sErrorMsg)
        Assert.Contains("oPlottable.InitLineNames(1, ""Line 0"")", sCode)
    End Sub

    <Fact>
    Public Sub ForbiddenStatementReportsItsLine()
        Dim oStatus As New SyraTo.CParseStatus
        Translate("Indicator = Close" & vbCrLf & "GoTo Done", oStatus)
        Assert.False(oStatus.bOK)
        ' GoTo sits on the script's second line and nLine is 1, so lines are counted from zero.
        Assert.Equal(1, oStatus.nLine)
        Assert.Contains("GoTo", oStatus.sErrorMsg)
    End Sub

    <Fact>
    Public Sub ThenBranchErrorOfSingleLineIfIsKeptWhenElseIsValid()
        Dim oStatus As New SyraTo.CParseStatus
        ' The Then branch "Indicator =" lacks a value while the Else branch is valid. The Then
        ' error must still fail the parse.
        Translate("If Close > 1 Then Indicator = Else Indicator = 2", oStatus)
        Assert.False(oStatus.bOK)
    End Sub

    <Fact>
    Public Sub InvalidCaseValueIsReportedWithoutACrash()
        Dim oStatus As New SyraTo.CParseStatus
        Dim sCode As String = Translate(String.Join(vbCrLf, "Select Case Close", "Case 1 +", "Indicator = 1", "End Select"), oStatus)
        ' An invalid Case expression still gives back a non-null string and an error status,
        ' rather than an exception.
        Assert.NotNull(sCode)
        Assert.False(oStatus.bOK)
    End Sub

    <Fact>
    Public Sub ParenthesesAndApostrophesInsideStringsAreText()
        Dim oStatus As New SyraTo.CParseStatus
        ' The literal holds ")", "'" and unmatched parentheses. Inside quotes they must be read as
        ' text, not as brackets or a comment.
        Translate("Dim s As String = "":-)'"" & "")""" & vbCrLf & "Indicator = Close", oStatus)
        Assert.True(oStatus.bOK, oStatus.sErrorMsg)
    End Sub

    <Fact>
    Public Sub ConcatenationWithANameStartingWithHIsNoHexLiteral()
        Dim oStatus As New SyraTo.CParseStatus
        ' "& Hello" must not be read as a hex literal starting with &H. The real hex literal &HFF
        ' is also present.
        Dim sCode As String = Squeeze(Translate("Dim Hello As String = ""a""" & vbCrLf & "Dim s As String = ""b"" & Hello & &HFF" & vbCrLf & "Indicator = Close", oStatus))
        Assert.True(oStatus.bOK, oStatus.sErrorMsg)
        Assert.Contains("Hello", sCode)
    End Sub

    <Theory>
    <InlineData("#param ""Period"", 3" & vbCrLf & "#param ""period"", 4", "already declared")>
    <InlineData("#param", "double quotes")>
    Public Sub BadParamDirectiveIsAScriptError(ByVal sDirective As String, ByVal sMessage As String)
        Dim oStatus As New SyraTo.CParseStatus
        Translate(sDirective & vbCrLf & "Indicator = Close", oStatus)
        Assert.False(oStatus.bOK)
        Assert.Contains(sMessage, oStatus.sErrorMsg)
    End Sub

End Class
