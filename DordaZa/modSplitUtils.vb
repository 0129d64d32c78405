Option Explicit On
Option Strict On

Imports DordaZa.modNSDataStorage

''' <summary>
''' Detects, applies and describes splits. A ratio is the factor applied to pre-split prices, so a
''' 2:1 split is 0.5.
''' </summary>
Friend Module modSplitUtils

    ''' <summary>
    ''' This is a relative tolerance. With a ratio of 0.5, an observed close ratio from 0.4 to 0.6
    ''' counts as a match.
    ''' </summary>
    Public Const RATIO_ERROR_MARGIN As Single = 0.2!

    ''' <param name="dSplitDate">Date when price data becomes adjusted because of this split.</param>
    ''' <param name="fRatio">Ratio used to adjust price.</param>
    ''' <returns>Positive value if split is applied.</returns>
    Public Function IsSplitApplied(ByVal atBars() As TypeBar, ByVal dSplitDate As Date, ByVal fRatio As Single) As Integer

        ' A split dated after the last bar cannot be checked yet, so 0 is returned.
        If atBars Is Nothing OrElse atBars.Length = 0 OrElse dSplitDate > atBars(atBars.Length - 1).dDate Then Return 0

        Dim i As Integer = FindBar(atBars, atBars.Length, dSplitDate, False)
        ' Index 0 or a negative index leaves no earlier bar to compare against.
        If i <= 0 Then Return 0

        ' Compares the close of the bar found for the split date with the close of the bar before
        ' it.
        Return IsSplitApplied(atBars(i).tQuote.fClose, atBars(i - 1).tQuote.fClose, fRatio, RATIO_ERROR_MARGIN)

    End Function

    ''' <param name="fErrorMargin">Maximum allowed relative difference from ratio.  For example, if fRatio is 2 and fErrorMargin is .1,
    ''' then the actual ratio can be between 1.8 and 2.2</param>
    ''' <returns>Positive value if split is applied.</returns>
    Public Function IsSplitApplied(ByVal adDate() As Date, ByVal afPrice() As Single, ByVal dSplitDate As Date, ByVal fRatio As Single, ByVal fErrorMargin As Single) As Integer

        If adDate Is Nothing OrElse adDate.Length = 0 OrElse dSplitDate > adDate(adDate.Length - 1) Then Return 0

        Dim i As Integer = FindBar(adDate, adDate.Length, dSplitDate, False)
        If i <= 0 Then Return 0

        Return IsSplitApplied(afPrice(i), afPrice(i - 1), fRatio, fErrorMargin)

    End Function

    ''' <param name="fErrorMargin">Maximum allowed relative difference from ratio.  For example, if fRatio is 2 and fErrorMargin is .1,
    ''' then the actual ratio can be between 1.8 and 2.2</param>
    Public Function IsSplitApplied(ByVal tCurQuote As TypeQuote, ByVal tPrevQuote As TypeQuote, ByVal fRatio As Single, ByVal fErrorMargin As Single) As Boolean
        Return IsSplitApplied(tCurQuote.fClose, tPrevQuote.fClose, fRatio, fErrorMargin) > 0
    End Function

    ''' <param name="fErrorMargin">Maximum allowed relative difference from ratio.  For example, if fRatio is 2 and fErrorMargin is .1,
    ''' then the actual ratio can be between 1.8 and 2.2</param>
    Public Function IsSplitApplied(ByVal fCurClose As Single, ByVal fPrevClose As Single, ByVal fRatio As Single, ByVal fErrorMargin As Single) As Integer

        ' The close ratio is taken across the split boundary. With prev 100 and cur 50, the ratio
        ' is 0.5.
        Dim fActualRatio As Single = fCurClose / fPrevClose

        ' -1 means the split-sized jump is still in the data, so the split is not yet applied.
        ' With fRatio 0.5, a move from 100 to 50 gives |0.5-0.5|/0.5 = 0, so -1. A move from 50 to
        ' 51 gives |0.5-1.02|/0.5 = 1.04, so 1. A zero fPrevClose or fRatio produces Infinity or
        ' NaN, which fails the test and yields 1.
        If Math.Abs((fRatio - fActualRatio) / fRatio) <= fErrorMargin Then Return -1

        Return 1

    End Function

    ''' <param name="fSplitRatio">Price in records before split date are multiplied by this ratio.</param>
    ''' <param name="bReverse">False to adjust for a regular split- historical prices 'before' the split date are
    ''' reduced to compensate for the split.  True to do a reverse split- before prices are 'increased'.</param>
    ''' <returns>-1 if records were adjusted, 0 if error, 1 if split already exists on the split date and no adjustments were made.</returns>
    Public Function AdjustForSplit(ByRef atBarData() As TypeBar, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal dSplitDate As Date, ByVal fSplitRatio As Single, ByVal bReverse As Boolean) As Integer

        If atBarData Is Nothing OrElse atBarData.Length = 0 Then Return 0

        ' Ratio of 0 cancels out all prices here
        If fSplitRatio = 0 Then Return 0

        ' Inverting turns 0.5 into 2, so earlier prices rise instead of fall.
        If bReverse Then fSplitRatio = 1 / fSplitRatio

        Dim atBars() As TypeBar

        ' For a subrange, a copy is used only for the already-applied check. Array.Copy throws if
        ' nStartRec + nNumRec exceeds the array length. Adjustments always write to atBarData.
        If nStartRec = 0 And nNumRec = atBarData.Length Then
            atBars = atBarData
        Else
            ReDim atBars(nNumRec - 1)
            Array.Copy(atBarData, nStartRec, atBars, 0, nNumRec)
        End If

        If IsSplitApplied(atBars, dSplitDate, fSplitRatio) > 0 Then Return 1

        Dim i As Integer = nStartRec
        ' Bars must be in ascending date order, since the loop stops at the first bar on or after
        ' the split date. Volume is divided, so price times volume is kept. For example, with
        ' ratio 0.5, close 100 becomes 50 and volume 1000 becomes 2000.
        Do While i < nStartRec + nNumRec AndAlso i < atBarData.Length AndAlso atBarData(i).dDate < dSplitDate
            atBarData(i).tQuote.fOpen *= fSplitRatio
            atBarData(i).tQuote.fHigh *= fSplitRatio
            atBarData(i).tQuote.fLow *= fSplitRatio
            atBarData(i).tQuote.fClose *= fSplitRatio
            atBarData(i).tQuote.fVolume /= fSplitRatio
            i += 1
        Loop

        Return -1

    End Function

    ''' <param name="fSplitRatio">Price in records before split date are multiplied by this ratio.</param>
    ''' <param name="bReverse">False to adjust for a regular split- historical prices 'before' the split date are
    ''' reduced to compensate for the split.  True to do a reverse split- before prices are 'increased'.</param>
    ''' <returns>-1 if records were adjusted, 0 if error, 1 if split already exists on the split date and no adjustments were made.</returns>
    Public Function AdjustForSplit(ByRef adDate() As Date, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByVal afClose() As Single, ByRef afVolume() As Single, ByVal nNumRec As Integer, ByVal dSplitDate As Date, ByVal fSplitRatio As Single, ByVal bReverse As Boolean) As Integer

        Dim i As Integer

        If nNumRec = 0 OrElse fSplitRatio = 0 Then Return 0

        If bReverse Then fSplitRatio = 1 / fSplitRatio

        ' afClose is ByVal, but arrays are references, so the caller's closes are still changed in
        ' place by the loop below.
        If IsSplitApplied(adDate, afClose, dSplitDate, fSplitRatio, RATIO_ERROR_MARGIN) > 0 Then Return 1

        ' i starts at 0 from its declaration.
        Do While i < nNumRec AndAlso adDate(i) < dSplitDate
            afOpen(i) *= fSplitRatio
            afHigh(i) *= fSplitRatio
            afLow(i) *= fSplitRatio
            afClose(i) *= fSplitRatio
            afVolume(i) /= fSplitRatio
            i += 1
        Loop

        Return -1

    End Function

    ''' <summary>
    ''' There is no already-applied check here. Every call scales the quote again.
    ''' </summary>
    Public Sub AdjustForSplit(ByRef tQuote As TypeQuote, ByVal fSplitRatio As Single, ByVal bReverse As Boolean)

        If fSplitRatio = 0 Then Return

        If bReverse Then fSplitRatio = 1 / fSplitRatio

        tQuote.fOpen *= fSplitRatio
        tQuote.fHigh *= fSplitRatio
        tQuote.fLow *= fSplitRatio
        tQuote.fClose *= fSplitRatio
        tQuote.fVolume /= fSplitRatio

    End Sub

    Public Function ScanForSplit(ByRef atBarData() As TypeBar, ByRef dSplit As Date, ByRef nSplitRec As Integer, ByRef fSplitRatio As Single, ByVal fErrorMargin As Single) As Boolean

        If atBarData Is Nothing OrElse atBarData.Length = 0 Then Return False

        ' Scans from newest to oldest and reports only the most recent jump. Bars with a zero
        ' close are skipped.
        For i As Integer = atBarData.Length - 1 To 1 Step -1

            If atBarData(i).tQuote.fClose <> 0 AndAlso atBarData(i - 1).tQuote.fClose <> 0 Then

                ' Arguments are passed as (earlier, later), so each test measures earlier/later
                ' against 1. A jump counts only if open, high, low and close all move by more than
                ' fErrorMargin.
                Dim bSplit As Boolean = IsSplitApplied(atBarData(i - 1).tQuote.fOpen, atBarData(i).tQuote.fOpen, 1, fErrorMargin) > 0 AndAlso _
                    IsSplitApplied(atBarData(i - 1).tQuote.fHigh, atBarData(i).tQuote.fHigh, 1, fErrorMargin) > 0 AndAlso _
                    IsSplitApplied(atBarData(i - 1).tQuote.fLow, atBarData(i).tQuote.fLow, 1, fErrorMargin) > 0 AndAlso _
                    IsSplitApplied(atBarData(i - 1).tQuote.fClose, atBarData(i).tQuote.fClose, 1, fErrorMargin) > 0

                If bSplit Then
                    dSplit = atBarData(i).dDate
                    nSplitRec = i
                    ' The ratio is later/earlier, rounded to 4 places, the same form ParseRatio
                    ' returns. For example, 50/100 gives 0.5. dSplit is the first bar after the
                    ' jump, so AdjustForSplit scales the bars before it.
                    fSplitRatio = CSng(Math.Round(atBarData(i).tQuote.fClose / atBarData(i - 1).tQuote.fClose, 4))
                    Return True
                End If

            End If

        Next

        Return False

    End Function

    Public Function ScanForPercentChange(ByVal tQuote1 As TypeQuote, ByVal tQuote2 As TypeQuote, ByVal fMaxChange As Single) As Boolean

        ' The literal 0 is passed ByRef through a temporary, so the computed change is discarded.
        Return IsBigPercentChange(tQuote1.fOpen, tQuote2.fOpen, fMaxChange, 0) OrElse _
               IsBigPercentChange(tQuote1.fHigh, tQuote2.fHigh, fMaxChange, 0) OrElse _
               IsBigPercentChange(tQuote1.fLow, tQuote2.fLow, fMaxChange, 0) OrElse _
               IsBigPercentChange(tQuote1.fClose, tQuote2.fClose, fMaxChange, 0)

    End Function

    ''' <param name="fActualChange">Actual percentage change.</param>
    Public Function IsBigPercentChange(ByVal fValue1 As Single, ByVal fValue2 As Single, ByVal fMaxChange As Single, ByRef fActualChange As Single) As Boolean

        ' A zero base cannot be divided. 1000000 stands in for the change, and it counts as big
        ' only if the other value is non-zero.
        If fValue1 = 0 Then
            fActualChange = 1000000
            Return Not fValue2 = 0
        Else
            ' Relative to fValue1. For example, 100 to 112 gives 0.12.
            fActualChange = Math.Abs((fValue2 - fValue1) / fValue1)
            Return fActualChange > fMaxChange
        End If

    End Function

    ' Ratio can be in actual format or text format (0.8 = 5:4 split).
    Public Function ParseRatio(ByVal sRatio As String) As Single

        Dim sRatioString As String = Trim(sRatio)

        ' Matching is exact after trimming, so "2 : 1" falls through to the numeric parse.
        Select Case sRatioString
            Case "2:1"
                Return .5!

            Case "3:1"
                Return .33333334!

            Case "3:2"
                Return .6666667!

            Case "5:4"
                Return .8!

            Case "4:1"
                Return .25!

            Case "5:3"
                Return .6!

            Case "8:3"
                Return .375!

            Case "11:10"
                Return .90909094!
        End Select

        ' The untrimmed input is parsed with the current culture. Unrecognised text gives 0, which
        ' AdjustForSplit treats as an error.
        If IsNumeric(sRatio) Then Return CSng(sRatio)

        Return 0

    End Function

    Public Function RatioToString(ByVal fRatio As Single) As String

        ' Windows are tested in order and overlap, so the first match wins. Reordering these lines
        ' changes the results. Exact ratios returned by ParseRatio are matched first.
        If fRatio = .25! Then Return "4:1"
        If fRatio = .6! Then Return "5:3"
        If fRatio = .375! Then Return "8:3"
        If Math.Abs(fRatio - .5) < .1 Then Return "2:1"
        If Math.Abs(fRatio - .333) < .1 Then Return "3:1"
        If Math.Abs(fRatio - .666) < .1 Then Return "3:2"
        If Math.Abs(fRatio - .8) < .1 Then Return "5:4"
        If Math.Abs(fRatio - .25) < .15 Then Return "4:1"
        If Math.Abs(fRatio - .6) < .15 Then Return "5:3"
        If Math.Abs(fRatio - .375) < .15 Then Return "8:3"
        If Math.Abs(fRatio - .909) < .15 Then Return "11:10"

        ' The fallback text uses the current culture's number format.
        Return CStr(fRatio)

    End Function

End Module
