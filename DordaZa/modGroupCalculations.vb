Imports System.Runtime.InteropServices
Imports OTIndi2008
Imports AlbeTix

Public Module modGroupCalculations

    ''' <summary>
    ''' Level of the first composite bar: the first divisor is the summed closing cap divided by
    ''' this value, so that bar's close comes out at 100.
    ''' </summary>
    Private Const BASE_PRICE As Single = 100

    ''' <summary>
    ''' Open, high, low and close market caps (shares times price) plus volume for one date, either
    ''' for one member or summed over a group.
    ''' </summary>
    Public Structure TypeMarketCap
        Implements IComparable

        Friend dCapHigh As Double
        Friend dCapLow As Double
        Friend dCapOpen As Double
        Friend dCapClose As Double
        Friend fVolume As Single

        ''' <summary>
        ''' Sort and search key: CompareTo orders records by this date, which lets
        ''' Array.BinarySearch find a record by a Date value.
        ''' </summary>
        Friend dDate As Date

        ''' <summary>
        ''' Zeroes every amount and sets the date to Date.MinValue, so the record can be used as an
        ''' accumulator.
        ''' </summary>
        Friend Sub Reset()
            dCapHigh = 0
            dCapLow = 0
            dCapOpen = 0
            dCapClose = 0
            fVolume = 0
            dDate = Date.MinValue
        End Sub
        ''' <summary>
        ''' Adds each cap and the volume field by field; the date of this record is left unchanged.
        ''' </summary>
        Friend Sub Add(ByVal tMarketCap As TypeMarketCap)
            dCapHigh += tMarketCap.dCapHigh
            dCapLow += tMarketCap.dCapLow
            dCapOpen += tMarketCap.dCapOpen
            dCapClose += tMarketCap.dCapClose
            fVolume += tMarketCap.fVolume
        End Sub
        ''' <summary>
        ''' Adds only the first nNumMarketCap elements, so an array that is longer than its active
        ''' count can be passed safely.
        ''' </summary>
        Friend Sub Add(ByVal atMarketCap() As TypeMarketCap, ByVal nNumMarketCap As Integer)
            For m As Integer = 0 To nNumMarketCap - 1
                Add(atMarketCap(m))
            Next
        End Sub

        ''' <summary>
        ''' Accepts either another record or a bare Date; the Date form is what
        ''' Array.BinarySearch(array, date) passes, since it calls each element's CompareTo with the
        ''' searched value.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo

            Dim sNativeInfo As String = String.Empty
            Try
                If TypeOf obj Is TypeMarketCap Then
                    Return CompareDates(dDate, CType(obj, TypeMarketCap).dDate)
                Else
                    ' DirectCast throws for anything that is neither this structure nor a Date;
                    ' when the filter accepts that exception, it is logged and the function falls
                    ' through to return 0, which treats the dates as equal.
                    Return CompareDates(dDate, DirectCast(obj, Date))
                End If
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Function


    End Structure
    ''' <summary>
    ''' Divisor inputs for one date: today's summed closing cap, the previous saved bar's summed
    ''' closing cap, and the closing cap that entered or left the group in between.
    ''' </summary>
    Public Structure TypeMarketCapChange
        Implements IComparable

        Friend dDate As Date

        ''' <summary>
        ''' dCapCurrent sums today's closing caps, dCapPrior sums the prior bar's closing caps, and
        ''' dCapAdded and dCapRemoved hold the positive amounts that came in or went out.
        ''' </summary>
        Friend dCapCurrent As Double
        Friend dCapPrior As Double
        Friend dCapAdded As Double
        Friend dCapRemoved As Double

        Friend Sub Reset()
            dCapCurrent = 0
            dCapPrior = 0
            dCapAdded = 0
            dCapRemoved = 0
            dDate = Date.MinValue
        End Sub
        ''' <summary>
        ''' Sums the four cap fields; the date is not touched, so callers set it themselves.
        ''' </summary>
        Friend Sub Add(ByVal tMarketCapChange As TypeMarketCapChange)
            dCapCurrent += tMarketCapChange.dCapCurrent
            dCapPrior += tMarketCapChange.dCapPrior
            dCapAdded += tMarketCapChange.dCapAdded
            dCapRemoved += tMarketCapChange.dCapRemoved
        End Sub
        Friend Sub Add(ByVal atMarketCapChange() As TypeMarketCapChange, ByVal nNumMarketCapChange As Integer)
            For m As Integer = 0 To nNumMarketCapChange - 1
                Add(atMarketCapChange(m))
            Next
        End Sub

        ''' <summary>
        ''' Same date ordering as TypeMarketCap.CompareTo, so change records can also be
        ''' binary-searched by a Date.
        ''' </summary>
        Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo

            Dim sNativeInfo As String = String.Empty
            Try
                If TypeOf obj Is TypeMarketCapChange Then
                    Return CompareDates(dDate, CType(obj, TypeMarketCapChange).dDate)
                Else
                    Return CompareDates(dDate, DirectCast(obj, Date))
                End If
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Function

    End Structure

    '********************************************************************************************************************************************************************************************
    '  This function calculates a composite from an array of group members, ignoring dates with insufficient quote history info.
    '********************************************************************************************************************************************************************************************
    Friend Function CalculateGroupComposite(ByVal tSymbol As TypeSymbol, ByVal nNumSymbols As Integer, ByRef atSymbols() As TypeSymbol, _
                                            ByRef adDate()() As Date, _
                                            ByRef afOpen()() As Single, ByVal afHigh()() As Single, _
                                            ByRef afLow()() As Single, ByRef afClose()() As Single, _
                                            ByRef afVolume()() As Single, ByRef afOpenInt()() As Single, _
                                            ByRef anNumBars() As Integer, _
                                            ByRef adSymbolSharesOut() As Double, ByRef adDivisors() As Double, _
                                            ByRef atGroupBars() As TypeBar) As Integer

        ' Nothing converts to 0 here, so an empty group yields a bar count of 0 and the output
        ' arrays are left as they came in.
        If nNumSymbols <= 0 Then Return Nothing

        Dim atSymbolData()() As TypeBar
        ' One bar array per member, filled from that member's parallel date and OHLC arrays,
        ' limited to its anNumBars count.
        ReDim atSymbolData(nNumSymbols - 1)
        For nSymbol As Integer = 0 To nNumSymbols - 1

            ConvertArraysToBars(adDate(nSymbol), afOpen(nSymbol), afHigh(nSymbol), afLow(nSymbol), afClose(nSymbol), afVolume(nSymbol), afOpenInt(nSymbol), anNumBars(nSymbol), atSymbolData(nSymbol))

        Next

        ' The literal Nothing arguments bind to ByRef parameters through temporaries, so the
        ' market-cap, change and active-member outputs are computed and then discarded; the caller
        ' gets only the bars and divisors.
        Return CalculateGroupComposite(tSymbol, nNumSymbols, atSymbols, adSymbolSharesOut, atSymbolData, adDivisors, atGroupBars, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

    End Function
    Friend Function CalculateGroupComposite(ByVal tSymbol As TypeSymbol, ByVal nNumSymbols As Integer, ByRef atSymbols() As TypeSymbol, _
                                         ByRef adSymbolSharesOut() As Double, _
                                         ByRef atSymbolData()() As TypeBar, ByRef adDivisors() As Double, _
                                         ByRef atGroupBars() As TypeBar, _
                                         ByRef atMarketCap() As TypeMarketCap, _
                                         ByRef atMarketCapChange() As TypeMarketCapChange, _
                                         ByRef nSymbolsActive As Integer, _
                                         ByRef colActiveSymbols As Specialized.StringCollection, _
                                         ByRef adActiveShares() As Double, _
                                         ByRef atActiveQuotes() As TypeQuote) As Integer

        Dim dMinDate As Date = Date.MaxValue
        Dim dMaxDate As Date = Date.MinValue
        ' The seeds must be MaxValue and MinValue, because the routine only narrows them; if no
        ' member has data they stay inverted and the loop below never runs.
        DetermineMinMaxDates(nNumSymbols, atSymbolData, dMinDate, dMaxDate)

        Dim dCurrentDate As Date = dMinDate
        ' Number of days between the range ends; a span with the first bar on one day and the last
        ' bar nine days later gives 9, so each array below gets 10 slots, one per calendar day.
        Dim nNumDates As Integer = DateDiff(DateInterval.Day, dMinDate, dMaxDate)
        ' Guards against the inverted range left when no member has data, so the ReDim below still
        ' gets a valid bound.
        If nNumDates < 0 Then nNumDates = 0

        ' The arrays are sized for the worst case of a bar on every calendar day and trimmed to
        ' the saved count after the loop.
        ReDim Preserve atGroupBars(nNumDates)
        ReDim Preserve adDivisors(nNumDates)
        ReDim Preserve atMarketCap(nNumDates)
        ReDim Preserve atMarketCapChange(nNumDates)

        Dim adActivePrior() As Double
        Dim astrActivePrior As Specialized.StringCollection
        Dim atActiveMarketCap() As TypeMarketCap
        Dim atActiveMarketCapPrior() As TypeMarketCap
        Dim atActiveMarketCapChangePrior As TypeMarketCapChange
        Dim dCurrentDivisor As Double
        Dim nBarNumber As Integer = Nothing
        Dim nNumActiveLast As Integer

        ' The ByRef outputs are cleared so that, after the loop, they hold only what the last
        ' calendar day produced.
        nSymbolsActive = Nothing
        colActiveSymbols = Nothing
        adActiveShares = Nothing
        atActiveQuotes = Nothing

        ' Steps one calendar day at a time; days with no active member produce no bar, and that
        ' gap is how weekends and holidays drop out.
        While dCurrentDate <= dMaxDate

            'First obtain information from history for this date.
            colActiveSymbols = New Specialized.StringCollection
            ' A fresh quote each day: if the divisor comes out as 0, CalculateComposite leaves
            ' this at its default values.
            Dim tComposite As New TypeQuote
            ' Collects the quote, share count and symbol of every member that has a usable bar for
            ' this date, packed at the front of the arrays in the same order.
            If ObtainInfoFromHistory(dCurrentDate, nNumSymbols, atSymbols, atSymbolData, adSymbolSharesOut, atActiveQuotes, adActiveShares, colActiveSymbols, nSymbolsActive) Then

                'Calculate all the market caps and changes sufficient to calculate composite quote.
                CalculateMarketCaps(nSymbolsActive, Nothing, adActiveShares, atActiveQuotes, atActiveMarketCap)
                ' The caps computed just above go into a newly allocated array. From the second
                ' saved bar on, they are compared with the previous saved bar's members, shares
                ' and caps.
                If nBarNumber > 0 Then
                    ' Fills dCapCurrent, dCapPrior, dCapAdded and dCapRemoved by matching today's
                    ' symbols with the prior bar's symbols by name.
                    CalculateCapChange(colActiveSymbols, astrActivePrior, adActiveShares, adActivePrior, atActiveMarketCap, atActiveMarketCapPrior, atActiveMarketCapChangePrior)
                Else
                    'Intentionally sum closing market cap so composite will be exact base price (~100).
                    atActiveMarketCapChangePrior.Reset()
                    For n As Integer = 0 To nSymbolsActive - 1
                        ' Example: member closing caps of 3,000 and 2,000 give dCapCurrent 5,000;
                        ' the base divisor becomes 5,000 / 100 = 50, and the first close is 5,000
                        ' / 50 = 100.
                        atActiveMarketCapChangePrior.dCapCurrent += atActiveMarketCap(n).dCapClose
                    Next
                End If

                'Calculate (or adjust) and save the divisor.
                If dCurrentDivisor > 0 And nNumActiveLast > 0 Then
                    ' Scales the old divisor by (prior + added - removed) / prior. Example: prior
                    ' 5,000, divisor 50 and a new member with a 1,000 close cap give 50 × 6,000 /
                    ' 5,000 = 60, so 6,000 / 60 keeps the close at 100.
                    dCurrentDivisor = CalculateDivisor(atActiveMarketCapChangePrior.dCapPrior, atActiveMarketCapChangePrior.dCapAdded, atActiveMarketCapChangePrior.dCapRemoved, dCurrentDivisor)
                Else
                    ' Used on the first bar and whenever the divisor has dropped to 0: a zero or
                    ' negative prior cap makes the scaling function return 0, so the next active
                    ' day rebases the index to BASE_PRICE.
                    dCurrentDivisor = CalculateDivisor(atActiveMarketCapChangePrior.dCapCurrent, BASE_PRICE)
                End If

                'Calculate the composite quote and save before continuing.
                CalculateComposite(tSymbol, nSymbolsActive, dCurrentDivisor, atActiveMarketCap, atActiveQuotes, tComposite)

                'ONLY SAVE ACTIVE BARS..NO NEED FOR ARRAY SIZES >> # SYMBOLS, SO ALSO COMPACT THE ARRAYS FOR SPACE EFFICIENCY.
                '  This will also ensure that the marketcaps can be used as a history to recalculate and save code from recalculating --
                '  and plain adding each time.  We will always be recalculating the whole group in terms of changes for now -- maybe
                '  later change to only calculate changes from last change if we only add 1 or 2 bars.
                If nBarNumber = Nothing OrElse dCurrentDate <> atGroupBars(nBarNumber - 1).dDate Then

                    'Save the composite bar information.
                    atGroupBars(nBarNumber).dDate = dCurrentDate
                    atGroupBars(nBarNumber).tQuote = tComposite
                    ' The divisor is saved per bar so later runs can reuse it.
                    adDivisors(nBarNumber) = dCurrentDivisor
                    ' The date is stamped after the copy because Reset in CalculateCapChange
                    ' clears it; the dated records are what CalculateGroupCompositeFromMarketCap
                    ' later binary-searches.
                    atMarketCapChange(nBarNumber) = atActiveMarketCapChangePrior
                    atMarketCapChange(nBarNumber).dDate = dCurrentDate

                    'Save active market cap - Don't save child market caps though
                    atMarketCap(nBarNumber).dDate = dCurrentDate
                    ' Accumulates the nSymbolsActive member caps into this bar's slot, giving the
                    ' group's total cap for the date.
                    atMarketCap(nBarNumber).Add(atActiveMarketCap, nSymbolsActive)

                    'Save active symbols, active marketcaps and shares (Ignore values for any skipped dates).
                    astrActivePrior = colActiveSymbols
                    ' Holding references is enough here, because the next day's
                    ' ObtainInfoFromHistory and CalculateMarketCaps allocate new arrays and a new
                    ' symbol collection is created, so these prior snapshots are never
                    ' overwritten.
                    atActiveMarketCapPrior = atActiveMarketCap
                    adActivePrior = adActiveShares
                    nNumActiveLast = nSymbolsActive
                    ' Counts only saved bars, so skipped days leave no holes and every array stays
                    ' compacted.
                    nBarNumber += 1

                End If

            End If

            ' Calendar days are used rather than member bar dates, so every distinct date from any
            ' member is visited.
            dCurrentDate = dCurrentDate.AddDays(1)

        End While

        ' Trims to the saved count; with no saved bar the upper bound is -1, which leaves empty
        ' arrays.
        ReDim Preserve atGroupBars(nBarNumber - 1)
        ReDim Preserve adDivisors(nBarNumber - 1)
        ReDim Preserve atMarketCap(nBarNumber - 1)
        ReDim Preserve atMarketCapChange(nBarNumber - 1)

        ' The returned count equals the length of every output array.
        Return nBarNumber

    End Function

    '********************************************************************************************************************************************************************************************
    '  This function calculates a composite from an array of group markets caps, ignoring dates with insufficient quote history info.
    '********************************************************************************************************************************************************************************************
    Friend Function CalculateGroupCompositeFromMarketCap(ByVal tSymbol As TypeSymbol, ByVal nNumSymbols As Integer, _
                                                         ByVal aatMarketCap()() As TypeMarketCap, _
                                                         ByVal aatMarketCapChange()() As TypeMarketCapChange, _
                                         ByRef adDivisors() As Double, _
                                         ByRef atGroupBars() As TypeBar, _
                                         ByRef atMarketCap() As TypeMarketCap, _
                                         ByRef atMarketCapChange() As TypeMarketCapChange) As Integer

        Dim dMinDate As Date = Date.MaxValue
        Dim dMaxDate As Date = Date.MinValue
        ' Same seeding rule as the bar-based overload: the range is built only from the first and
        ' last date of each member's cap history.
        DetermineMinMaxDates(nNumSymbols, aatMarketCap, dMinDate, dMaxDate)

        Dim dCurrentDate As Date = dMinDate
        ' Unlike the bar-based overload, this one does not clamp the day count, so it relies on at
        ' least one member having cap history.
        Dim nNumDates As Integer = DateDiff(DateInterval.Day, dMinDate, dMaxDate)

        ' Plain ReDim discards the caller's previous contents, so each call rebuilds the whole
        ' series.
        ReDim atGroupBars(nNumDates)
        ReDim adDivisors(nNumDates)
        ReDim atMarketCap(nNumDates)
        ReDim atMarketCapChange(nNumDates)

        Dim dCurrentDivisor As Double
        Dim nBarNumber As Integer = Nothing
        Dim nNumActiveLast As Integer

        ' Same calendar-day walk as the bar-based overload, with each member being a saved cap
        ' history instead of a price series.
        While dCurrentDate <= dMaxDate

            'First obtain information from history for this date.
            Dim tComposite As New TypeQuote
            Dim nNumActive As Integer
            Dim atActiveCap As TypeMarketCap
            Dim atActiveCapChange As TypeMarketCapChange
            ' Sums every member's cap record and change record for this exact date; members
            ' without a record on the date contribute nothing.
            If ObtainInfoFromMarketCapHistory(dCurrentDate, nNumSymbols, Nothing, aatMarketCap, aatMarketCapChange, atActiveCap, atActiveCapChange) Then

                'Calculate (or adjust) and save the divisor.
                dCurrentDivisor = CalculateDivisor(atActiveCapChange, dCurrentDivisor)
                ' The summed caps already include every member, so one division by the divisor
                ' gives the composite OHLC.
                CalculateComposite(tSymbol, atActiveCap, dCurrentDivisor, tComposite)

                'ONLY SAVE ACTIVE BARS..NO NEED FOR ARRAY SIZES >> # SYMBOLS, SO ALSO COMPACT THE ARRAYS FOR SPACE EFFICIENCY.
                '  This will also ensure that the marketcaps can be used as a history to recalculate and save code from recalculating --
                '  and plain adding each time.  We will always be recalculating the whole group in terms of changes for now -- maybe
                '  later change to only calculate changes from last change if we only add 1 or 2 bars.
                If nBarNumber = Nothing OrElse dCurrentDate <> atGroupBars(nBarNumber - 1).dDate Then

                    'Save the composite bar information.
                    atGroupBars(nBarNumber).dDate = dCurrentDate
                    atGroupBars(nBarNumber).tQuote = tComposite

                    'Save active divisor and market caps.
                    adDivisors(nBarNumber) = dCurrentDivisor
                    ' The saved cap and change records are themselves group totals, so this output
                    ' can in turn feed a higher-level composite.
                    atMarketCap(nBarNumber) = atActiveCap
                    atMarketCapChange(nBarNumber) = atActiveCapChange
                    nNumActiveLast = nNumActive
                    ' As in the bar-based overload, only dates with at least one member record
                    ' produce a bar.
                    nBarNumber += 1

                End If

            End If

            ' Moves to the next calendar day; days where no member has a record leave no bar.
            dCurrentDate = dCurrentDate.AddDays(1)

        End While

        ' Trimmed to the number of saved bars, so the four arrays stay parallel.
        ReDim Preserve atGroupBars(nBarNumber - 1)
        ReDim Preserve adDivisors(nBarNumber - 1)
        ReDim Preserve atMarketCap(nBarNumber - 1)
        ReDim Preserve atMarketCapChange(nBarNumber - 1)

        Return nBarNumber

    End Function

    ''' <summary>
    ''' With a running divisor, scales it by the change record's prior, added and removed caps; with
    ''' none yet (0), starts from dCapCurrent / BASE_PRICE.
    ''' </summary>
    Friend Function CalculateDivisor(ByVal tCapChange As TypeMarketCapChange, ByVal dCurrentDivisor As Double) As Double

        If dCurrentDivisor > 0 Then
            Return CalculateDivisor(tCapChange.dCapPrior, tCapChange.dCapAdded, tCapChange.dCapRemoved, dCurrentDivisor)
        Else
            Return CalculateDivisor(tCapChange.dCapCurrent, BASE_PRICE)
        End If

    End Function
    ''' <summary>
    ''' Sums the first nNumSymbols members' OHLC caps and divides each by the divisor; volume is
    ''' summed from the raw quotes instead.
    ''' </summary>
    Friend Sub CalculateComposite(ByVal tSymbol As TypeSymbol, ByVal nNumSymbols As Integer, ByVal dDivisor As Double, _
                                             ByRef atActiveCap() As TypeMarketCap, ByRef atActiveQuotes() As TypeQuote, ByRef tQuote As TypeQuote)

        ' A zero or negative divisor leaves tQuote untouched rather than dividing by it.
        If dDivisor <= 0 Then Exit Sub

        Dim dCapClose As Double, dCapHigh As Double, dCapLow As Double, dCapOpen As Double
        Dim fVolume As Single
        For i As Integer = 0 To nNumSymbols - 1

            dCapOpen += atActiveCap(i).dCapOpen
            dCapHigh += atActiveCap(i).dCapHigh
            dCapLow += atActiveCap(i).dCapLow
            dCapClose += atActiveCap(i).dCapClose
            fVolume += atActiveQuotes(i).fVolume

        Next

        ' Example: summed closing cap 5,250 with divisor 50 gives a composite close of 105.
        tQuote.fOpen = dCapOpen / dDivisor
        tQuote.fHigh = dCapHigh / dDivisor
        tQuote.fLow = dCapLow / dDivisor
        tQuote.fClose = dCapClose / dDivisor
        tQuote.fVolume = fVolume

        ' Prices are rounded to two decimals after division; the volume is left as summed.
        tQuote.fOpen = Math.Round(tQuote.fOpen, 2)
        tQuote.fHigh = Math.Round(tQuote.fHigh, 2)
        tQuote.fLow = Math.Round(tQuote.fLow, 2)
        tQuote.fClose = Math.Round(tQuote.fClose, 2)

    End Sub
    ''' <summary>
    ''' Group-total form: the caps are already summed, so each is just divided by the divisor, and
    ''' the stored volume is copied.
    ''' </summary>
    Friend Sub CalculateComposite(ByVal tSymbol As TypeSymbol, ByVal tMarketCap As TypeMarketCap, ByVal dDivisor As Double, ByRef tQuote As TypeQuote)

        If dDivisor <= 0 Then Exit Sub

        tQuote.fOpen = tMarketCap.dCapOpen / dDivisor
        tQuote.fHigh = tMarketCap.dCapHigh / dDivisor
        tQuote.fLow = tMarketCap.dCapLow / dDivisor
        tQuote.fClose = tMarketCap.dCapClose / dDivisor
        tQuote.fVolume = tMarketCap.fVolume

        tQuote.fOpen = Math.Round(tQuote.fOpen, 2)
        tQuote.fHigh = Math.Round(tQuote.fHigh, 2)
        tQuote.fLow = Math.Round(tQuote.fLow, 2)
        tQuote.fClose = Math.Round(tQuote.fClose, 2)

    End Sub

    ''' <summary>
    ''' Gives each active member a cap equal to its share count times each of its OHLC prices; the
    ''' volume is copied as is.
    ''' </summary>
    Friend Sub CalculateMarketCaps(ByVal nNumSymbols As Integer, ByVal atSymbols() As TypeSymbol, ByRef adSharesOut() As Double, ByRef atQuotes() As TypeQuote, ByRef atMarketCap() As TypeMarketCap)

        ' A new array on every call, which is what keeps the caller's prior-bar reference intact.
        ReDim atMarketCap(nNumSymbols - 1)
        For nSymbol As Integer = 0 To nNumSymbols - 1
            ' Example: 1,000 shares with a 12.50 open gives an open cap of 12,500.
            atMarketCap(nSymbol).dCapOpen = adSharesOut(nSymbol) * atQuotes(nSymbol).fOpen
            atMarketCap(nSymbol).dCapHigh = adSharesOut(nSymbol) * atQuotes(nSymbol).fHigh
            atMarketCap(nSymbol).dCapLow = adSharesOut(nSymbol) * atQuotes(nSymbol).fLow
            atMarketCap(nSymbol).dCapClose = adSharesOut(nSymbol) * atQuotes(nSymbol).fClose
            atMarketCap(nSymbol).fVolume = atQuotes(nSymbol).fVolume
        Next

    End Sub
    ''' <summary>
    ''' Array form: the symbol arrays are copied into StringCollections so that the collection
    ''' overload can use Contains and IndexOf.
    ''' </summary>
    Friend Sub CalculateCapChange(ByRef asActiveSymbols() As String, ByRef asPriorSymbols() As String, ByRef adActiveShares() As Double, ByRef adPriorShares() As Double, ByRef atActiveCap() As TypeMarketCap, ByRef atPriorCap() As TypeMarketCap, ByRef tCapChange As TypeMarketCapChange)

        Dim colActive As New Specialized.StringCollection, colPrior As New Specialized.StringCollection
        colActive.AddRange(asActiveSymbols) : colPrior.AddRange(asPriorSymbols)

        CalculateCapChange(colActive, colPrior, adActiveShares, adPriorShares, atActiveCap, atPriorCap, tCapChange)

    End Sub
    ''' <summary>
    ''' Symbol index i must line up with adActiveShares(i) and atActiveCap(i), and likewise on the
    ''' prior side; ObtainInfoFromHistory builds the arrays in that shared order.
    ''' </summary>
    Friend Sub CalculateCapChange(ByVal colActiveSymbols As Specialized.StringCollection, ByVal colPriorSymbols As Specialized.StringCollection, _
                                 ByRef adActiveShares() As Double, ByRef adPriorShares() As Double, _
                                 ByRef atActiveCap() As TypeMarketCap, ByRef atPriorCap() As TypeMarketCap, _
                                 ByRef tCapChange As TypeMarketCapChange)

        Dim nPriorIndex As Integer, dCapChange As Double

        ' Reset also sets the date to MinValue, so callers restamp the date after this call.
        tCapChange.Reset()
        For i As Integer = 0 To colActiveSymbols.Count - 1

            ' dCapCurrent always totals every active closing cap, whether or not the prior list is
            ' given.
            tCapChange.dCapCurrent += atActiveCap(i).dCapClose

            If Not colPriorSymbols Is Nothing Then
                ' A symbol missing from the prior bar has all of its closing cap counted as added.
                If Not colPriorSymbols.Contains(colActiveSymbols(i)) Then

                    'Symbol was added to composite...just set prior value to zero.
                    tCapChange.dCapAdded += atActiveCap(i).dCapClose

                Else

                    'Symbol was in prior symbols too.  Check for difference in shares outstanding (usually caused by bonus, split, etc).
                    nPriorIndex = colPriorSymbols.IndexOf(colActiveSymbols(i))
                    ' Only a change in share count books a difference, and it uses the whole
                    ' closing-cap change. Example: a prior 10,000 (1,000 shares at 10) and an
                    ' active 11,000 (2,000 shares at 5.50) add 1,000.
                    If adActiveShares(i) <> adPriorShares(nPriorIndex) Then

                        'Get difference in prior market cap and active market cap herein referred to as the Cap Change.
                        dCapChange = atActiveCap(i).dCapClose - atPriorCap(nPriorIndex).dCapClose
                        If dCapChange > 0 Then

                            'Add active - prior market cap difference because active closing value was higher due to shares outstanding.
                            tCapChange.dCapAdded += dCapChange

                        Else

                            'Subtract active - prior market cap difference because active closing value was lower due to shares outstanding.
                            tCapChange.dCapRemoved += -dCapChange

                        End If

                    End If

                End If
            End If

        Next

        'CALCULATE THE PRIOR
        If Not colPriorSymbols Is Nothing Then
            ' Prior caps are summed in full; this total is the denominator of the divisor scaling.
            For i As Integer = 0 To colPriorSymbols.Count - 1

                tCapChange.dCapPrior += atPriorCap(i).dCapClose
                ' Example: a member with a 2,000 prior closing cap that is no longer active adds
                ' 2,000 to dCapRemoved, so a prior total of 10,000 scales the divisor by 8,000 /
                ' 10,000.
                If Not colActiveSymbols.Contains(colPriorSymbols(i)) Then

                    'Symbol was present in prior composite, but is no longer.  Calculate not-contained portion of market cap to existing companies affected here.
                    tCapChange.dCapRemoved += atPriorCap(i).dCapClose

                End If

            Next
        Else
            ' With no prior list, added and removed stay 0 and prior equals current, so the
            ' divisor scaling factor is exactly 1.
            tCapChange.dCapPrior = tCapChange.dCapCurrent
        End If

    End Sub

#Region " SECONDARY CALCULATIONS (NOT USED IN COMPOSITES) "

    ''' <summary>
    ''' Uses fixed settings: 250 correlation periods, 14-period EMA smoothing and 5-bar returns, so
    ''' at least 269 values are needed in both series.
    ''' </summary>
    Public Function GroupCorrelation(ByVal afChildData() As Single, ByVal afParentData() As Single) As Single

        Dim sNativeInfo As String = String.Empty
        Try
            Return Correlation(afChildData, afParentData, 250, 14, 5)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Smooths both series with an EMA, takes percent returns over nSecantPeriods bars for the
    ''' newest nCorrPeriods points, and averages the product of their z-scores, which gives a
    ''' Pearson-style correlation.
    ''' </summary>
    Public Function Correlation(ByVal afDataX() As Single, ByVal afDataY() As Single, ByVal nCorrPeriods As Integer, ByVal nEMAPeriods As Integer, ByVal nSecantPeriods As Integer) As Single

        Dim sNativeInfo As String = String.Empty
        Try

            Dim aEMAx() As Single, aEMAy() As Single
            Dim afPctRetX() As Single, afPctRetY() As Single
            Dim afSMAx() As Single, afSMAy() As Single, afStdDevx() As Single, afStdDevy() As Single
            Dim nPeriodX As Single, nPeriodY As Single

            Dim nNumMin As Integer, indi As New CIndicatorLib, nPeriod As Integer, nCorrelation As Single, dCorrelation As Single

            ' Only the shorter length is used, so the extra tail of a longer series is ignored.
            nNumMin = Math.Min(afDataX.Length, afDataY.Length)

            ' Enough history for the EMA warm-up, the return lookback and the correlation window
            ' together.
            Dim nLengthMin As Integer = nCorrPeriods + nEMAPeriods + nSecantPeriods

            ReDim aEMAx(nNumMin - 1)
            ReDim aEMAy(nNumMin - 1)
            ReDim afPctRetX(nCorrPeriods - 1)
            ReDim afPctRetY(nCorrPeriods - 1)
            ReDim afSMAx(nCorrPeriods - 1)
            ReDim afSMAy(nCorrPeriods - 1)
            ReDim afStdDevx(nCorrPeriods - 1)
            ReDim afStdDevy(nCorrPeriods - 1)

            ' Returning Nothing yields 0, so short input cannot be told apart from zero
            ' correlation.
            If nNumMin < nLengthMin Then Return Nothing

            ' Each EMA covers the first nNumMin values of its input, so the two smoothed series
            ' are the same length.
            If indi.indExpMovAvg(0, nNumMin, afDataX, nEMAPeriods, aEMAx) = False Then Return Nothing
            If indi.indExpMovAvg(0, nNumMin, afDataY, nEMAPeriods, aEMAy) = False Then Return Nothing

            ' Return slot 0 holds the newest return and slot nCorrPeriods - 1 the oldest.
            If PercentReturn(aEMAx, nCorrPeriods, nSecantPeriods, afPctRetX) = False Then Return Nothing
            If PercentReturn(aEMAy, nCorrPeriods, nSecantPeriods, afPctRetY) = False Then Return Nothing
            If indi.indSimpleMovAvg(0, nCorrPeriods, afPctRetX, nCorrPeriods, afSMAx) = False Then Return Nothing
            If indi.indSimpleMovAvg(0, nCorrPeriods, afPctRetY, nCorrPeriods, afSMAy) = False Then Return Nothing

            If indi.indStdDev(0, nCorrPeriods, afPctRetX, nCorrPeriods, afStdDevx) = False Then Return Nothing
            If indi.indStdDev(0, nCorrPeriods, afPctRetY, nCorrPeriods, afStdDevy) = False Then Return Nothing

            ' Index nCorrPeriods - 1 is read as the full-window mean and deviation; a zero
            ' deviation would divide by zero below, so it returns 0 instead.
            If afStdDevx(nCorrPeriods - 1) = 0 OrElse afStdDevy(nCorrPeriods - 1) = 0 Then Return Nothing

            For nPeriod = 0 To nCorrPeriods - 1
                ' Z-score of each return against the window mean and deviation.
                nPeriodX = (afPctRetX(nPeriod) - afSMAx(nCorrPeriods - 1)) / afStdDevx(nCorrPeriods - 1)
                nPeriodY = (afPctRetY(nPeriod) - afSMAy(nCorrPeriods - 1)) / afStdDevy(nCorrPeriods - 1)
                nCorrelation = nCorrelation + (nPeriodX * nPeriodY)
            Next

            ' Dividing by n, rather than n - 1, gives the average z-score product.
            dCorrelation = nCorrelation / nCorrPeriods
            ' Only results above 1.2 are clamped to 1; anything from 1 up to 1.2 is returned
            ' unchanged.
            If dCorrelation > 1.2F Then Return 1

            indi = Nothing
            Return dCorrelation

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Beta of the child against the parent over the 21 most recent one-bar changes.
    ''' </summary>
    Public Function GroupBeta(ByVal afChildData() As Single, ByVal afParentData() As Single) As Single

        Dim sNativeInfo As String = String.Empty
        Try

            Return GroupBeta(afChildData, afParentData, 21)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function
    ''' <summary>
    ''' Same z-score correlation as Correlation, but on raw one-bar percent changes with no EMA,
    ''' then scaled by the ratio of the two deviations.
    ''' </summary>
    Public Function GroupBeta(ByVal afDataX() As Single, ByVal afDataY() As Single, ByVal nCorrPeriods As Integer) As Single

        Dim sNativeInfo As String = String.Empty
        Try

            Dim afPctChx() As Single, afPctChy() As Single
            Dim afSMAx() As Single, afSMAy() As Single, afStdDevx() As Single, afStdDevy() As Single
            Dim nPeriodX As Single, nPeriodY As Single

            Dim nNumMin As Integer, indi As New CIndicatorLib, nPeriod As Integer, nCorrelation As Single, dCorrelation As Single
            Dim nBeta As Single

            nNumMin = Math.Min(afDataX.Length, afDataY.Length)

            ' One-bar changes, so the series need nCorrPeriods + 1 values.
            Dim nSecantPeriods As Integer = 1
            Dim nLengthMin As Integer = nCorrPeriods + nSecantPeriods

            ReDim afPctChx(nCorrPeriods - 1)
            ReDim afPctChy(nCorrPeriods - 1)
            ReDim afSMAx(nCorrPeriods - 1)
            ReDim afSMAy(nCorrPeriods - 1)
            ReDim afStdDevx(nCorrPeriods - 1)
            ReDim afStdDevy(nCorrPeriods - 1)

            ' Too little history gives 0, which is also a possible real beta.
            If nNumMin < nLengthMin Then Return Nothing

            If PercentReturn(afDataX, nCorrPeriods, nSecantPeriods, afPctChx) = False Then Return Nothing
            If PercentReturn(afDataY, nCorrPeriods, nSecantPeriods, afPctChy) = False Then Return Nothing
            If indi.indSimpleMovAvg(0, nCorrPeriods, afPctChx, nCorrPeriods, afSMAx) = False Then Return Nothing
            If indi.indSimpleMovAvg(0, nCorrPeriods, afPctChy, nCorrPeriods, afSMAy) = False Then Return Nothing

            If indi.indStdDev(0, nCorrPeriods, afPctChx, nCorrPeriods, afStdDevx) = False Then Return Nothing
            If indi.indStdDev(0, nCorrPeriods, afPctChy, nCorrPeriods, afStdDevy) = False Then Return Nothing

            If afStdDevx(nCorrPeriods - 1) = 0 OrElse afStdDevy(nCorrPeriods - 1) = 0 Then Return Nothing

            For nPeriod = 0 To nCorrPeriods - 1
                nPeriodX = (afPctChx(nPeriod) - afSMAx(nCorrPeriods - 1)) / afStdDevx(nCorrPeriods - 1)
                nPeriodY = (afPctChy(nPeriod) - afSMAy(nCorrPeriods - 1)) / afStdDevy(nCorrPeriods - 1)
                nCorrelation += nPeriodX * nPeriodY
            Next

            dCorrelation = nCorrelation / nCorrPeriods
            If afStdDevy(nCorrPeriods - 1) = Nothing Then Return Single.NaN
            ' Beta equals correlation times the X deviation over the Y deviation. Example:
            ' correlation 0.8, X deviation 0.02 and Y deviation 0.01 give 1.6.
            nBeta = dCorrelation * afStdDevx(nCorrPeriods - 1) / afStdDevy(nCorrPeriods - 1)

            indi = Nothing

            Return nBeta

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Relative strength of the child against the parent over 7 periods, in percent units.
    ''' </summary>
    Public Function GroupRelativeStrength(ByVal afChildData() As Single, ByVal afParentData() As Single) As Single

        Dim sNativeInfo As String = String.Empty
        Try

            Return GroupRelativeStrength(afChildData, afParentData, 7)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function
    ''' <summary>
    ''' Returns the indicator library's last relative-strength value, or 0 when it cannot be
    ''' computed.
    ''' </summary>
    Public Function GroupRelativeStrength(ByVal afChildData() As Single, ByVal afParentData() As Single, ByVal nPeriods As Integer) As Single

        Dim sNativeInfo As String = String.Empty
        Try

            Dim indi As New CIndicatorLib, afRS() As Single, nRS As Single
            ReDim afRS(afChildData.Length - 1)

            ' Requires at least nPeriods values in both series.
            If nPeriods > Math.Min(afChildData.Length, afParentData.Length) Then Return Nothing
            ' The count passed is the child length, so the parent is expected to be at least as
            ' long; GetClose produces equal lengths.
            If indi.indRelativeStrength(0, afChildData.Length, nPeriods, enuUnitType.UTPercent, afChildData, afParentData, afRS) = False Then Return Nothing

            ' Only the newest value is reported.
            nRS = afRS(afChildData.Length - 1)
            ' NaN or infinite results, for example from a zero parent value, become 0.
            If Single.IsNaN(nRS) OrElse Single.IsInfinity(nRS) Then Return Nothing
            indi = Nothing

            Return nRS

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Fills afValues with fractional changes over nSecant bars, counted back from the end of
    ''' afData; afData needs at least nBarsBack + nSecant values, and the function always returns
    ''' True.
    ''' </summary>
    Private Function PercentReturn(ByVal afData() As Single, ByVal nBarsBack As Integer, ByVal nSecant As Integer, ByVal afValues() As Single) As Boolean

        Dim i As Integer

        For m As Integer = 0 To nBarsBack - 1
            ' m = 0 is the newest element, and the index moves one step back for each later slot.
            i = (afData.Length - 1) - m
            afValues(m) = afData(i) - afData(i - nSecant)
            ' Example: a newest value of 110 and a value of 100 five bars earlier give 0.10; a
            ' zero base gives 0 instead of a division error.
            If afData(i - nSecant) = Nothing Then afValues(m) = 0 Else afValues(m) = afValues(m) / afData(i - nSecant)
        Next

        Return True

    End Function

    ''' <summary>
    ''' Pairs each child bar's close with the parent's close on the same date, or on the latest
    ''' earlier parent date, producing two equal-length series for the statistics above.
    ''' </summary>
    Public Function GetClose(ByVal atChildBars() As typeBar, ByVal atParentBars() As typeBar, ByRef afChildData() As Single, ByRef afParentData() As Single) As Boolean

        Dim sNativeInfo As String = String.Empty
        Try

            Dim dDate As Date, nParent As Integer, nLength As Integer = Math.Max(atChildBars.Length, atParentBars.Length)
            Dim nActiveIdx As Integer = Nothing
            ' Sized to the longer input plus one and trimmed to the matched count afterwards.
            ReDim afChildData(nLength), afParentData(nLength)

            'KEY: SINCE THE GROUP COMPOSITE IS CALCULATED FROM SUB COMPOSITES, WE MUST USE CLOSING PRICES !!!
            For i As Integer = 0 To atChildBars.Length - 1
                dDate = atChildBars(i).dDate
                ' Depends on the parent bars being in ascending date order for the binary search.
                nParent = Array.BinarySearch(atParentBars, dDate)
                ' A miss returns the complement of the insertion point. Example: parent bars on
                ' days 1, 3 and 5 searched for day 4 give -3, Not -3 = 2, minus 1 = 1, which is
                ' the day-3 bar.
                If nParent < 0 Then nParent = (Not nParent) - 1
                ' A child date earlier than every parent bar gives -1 here and is skipped.
                If nParent >= 0 Then
                    afChildData(nActiveIdx) = atChildBars(i).tQuote.fClose
                    afParentData(nActiveIdx) = atParentBars(nParent).tQuote.fClose
                    nActiveIdx += 1
                End If
            Next
            ' No overlap at all returns False and leaves the output arrays at their oversized
            ' length.
            If nActiveIdx = Nothing Then Return False

            ' The final length is the number of matched dates, so both outputs are the same size.
            ReDim Preserve afChildData(nActiveIdx - 1), afParentData(nActiveIdx - 1)

            Return True

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Widens the caller's seeded range using each member's first and last bar dates, which assumes
    ''' each member's bars are in ascending date order; empty or missing members are skipped.
    ''' </summary>
    Private Sub DetermineMinMaxDates(ByVal nNumSymbols As Integer, ByVal atSymbolData()() As TypeBar, ByRef dMinDate As Date, ByRef dMaxDate As Date)

        Dim dSymbolMinDate As Date = Date.MaxValue
        Dim dSymbolMaxDate As Date = Date.MinValue
        For nSymbol As Integer = 0 To nNumSymbols - 1

            If Not atSymbolData(nSymbol) Is Nothing AndAlso atSymbolData(nSymbol).Length > 0 Then

                Dim nNumSymbolData As Integer = atSymbolData(nSymbol).Length
                ' Only the two end bars are read, so dates in between are never checked.
                dSymbolMinDate = atSymbolData(nSymbol)(0).dDate
                dSymbolMaxDate = atSymbolData(nSymbol)(nNumSymbolData - 1).dDate

                If nNumSymbolData > 0 Then

                    ' The caller's values act as the starting bounds, so they must be seeded with
                    ' MaxValue and MinValue.
                    If dSymbolMinDate < dMinDate Then dMinDate = dSymbolMinDate
                    If dSymbolMaxDate > dMaxDate Then dMaxDate = dSymbolMaxDate

                End If

            End If

        Next

    End Sub
    ''' <summary>
    ''' Same range rule as the bar version, applied to each member's cap history.
    ''' </summary>
    Private Sub DetermineMinMaxDates(ByVal nNumSymbols As Integer, ByVal atMarketCapData()() As TypeMarketCap, ByRef dMinDate As Date, ByRef dMaxDate As Date)

        Dim dSymbolMinDate As Date = Date.MaxValue
        Dim dSymbolMaxDate As Date = Date.MinValue
        For nSymbol As Integer = 0 To nNumSymbols - 1

            If Not atMarketCapData(nSymbol) Is Nothing AndAlso atMarketCapData(nSymbol).Length > 0 Then

                Dim nNumSymbolData As Integer = atMarketCapData(nSymbol).Length
                dSymbolMinDate = atMarketCapData(nSymbol)(0).dDate
                dSymbolMaxDate = atMarketCapData(nSymbol)(nNumSymbolData - 1).dDate

                If nNumSymbolData > 0 Then

                    If dSymbolMinDate < dMinDate Then dMinDate = dSymbolMinDate
                    If dSymbolMaxDate > dMaxDate Then dMaxDate = dSymbolMaxDate

                End If

            End If

        Next

    End Sub
    ''' <summary>
    ''' Base divisor: the cap that should equal fInitialStart. A non-positive fInitialStart falls
    ''' through and returns 0.
    ''' </summary>
    Private Function CalculateDivisor(ByVal dMarketCap As Double, ByVal fInitialStart As Single) As Double
        If fInitialStart > 0 Then Return dMarketCap / fInitialStart
    End Function
    ''' <summary>
    ''' Keeps the composite level unchanged across membership and share changes. A non-positive
    ''' prior cap returns 0, and that 0 triggers a rebase.
    ''' </summary>
    Private Function CalculateDivisor(ByVal dPriorCap As Double, ByVal dSumCapAdded As Double, ByVal dSumCapRemoved As Double, ByVal dCurrentDivisor As Double) As Double
        If dPriorCap > 0 Then Return dCurrentDivisor * ((dPriorCap + dSumCapAdded - dSumCapRemoved) / dPriorCap)
    End Function

    ''' <summary>
    ''' Rebuilds the active arrays for one date: every member with a usable bar and a positive share
    ''' count is packed at the front, so atQuotes(k), adSharesOut(k) and the k-th symbol in
    ''' colCurrentSymbols describe the same member.
    ''' </summary>
    Private Function ObtainInfoFromHistory(ByVal dBarDate As Date, ByVal nNumSymbols As Integer, ByRef atSymbols() As TypeSymbol, ByRef atSymbolData()() As TypeBar, ByRef adSymbolSharesOut() As Double, ByRef atQuotes() As TypeQuote, ByRef adSharesOut() As Double, ByRef colCurrentSymbols As Specialized.StringCollection, ByRef nSymbolsActive As Integer) As Boolean

        ' New arrays on every call, sized for every member and trimmed below.
        ReDim atQuotes(nNumSymbols - 1)
        ReDim adSharesOut(nNumSymbols - 1)
        nSymbolsActive = Nothing

        'Load up the composite bars for any as of yet unprocessed symbol data elements about this bar date.
        Dim nNewBarIndex As Integer
        For nSymbol As Integer = 0 To nNumSymbols - 1

            ' Members with no positive share count are left out even when they have a bar, since
            ' they would add no cap.
            If AddBarIndex(dBarDate, nSymbol, atSymbolData, nNewBarIndex) AndAlso adSymbolSharesOut(nSymbol) > 0 Then

                atQuotes(nSymbolsActive) = atSymbolData(nSymbol)(nNewBarIndex).tQuote
                adSharesOut(nSymbolsActive) = adSymbolSharesOut(nSymbol)
                ' colCurrentSymbols must already be allocated by the caller; this only appends to
                ' it.
                colCurrentSymbols.Add(atSymbols(nSymbol).sSymbol)
                nSymbolsActive += 1

            End If

        Next

        ' With no active member the bound is -1 and both arrays become empty.
        ReDim Preserve atQuotes(nSymbolsActive - 1), adSharesOut(nSymbolsActive - 1)

        Return nSymbolsActive > 0

    End Function
    ''' <summary>
    ''' Sums every member's cap record for an exact date match into tCapTotal, and that member's
    ''' change record for the same date into tCapChangeTotal; it reports whether any member had a
    ''' cap record.
    ''' </summary>
    Private Function ObtainInfoFromMarketCapHistory(ByVal dBarDate As Date, ByVal nNumSymbols As Integer, ByVal atSymbols() As TypeSymbol, ByVal aatCapData()() As TypeMarketCap, ByVal aatCapChange()() As TypeMarketCapChange, _
                                                    ByRef tCapTotal As TypeMarketCap, ByRef tCapChangeTotal As TypeMarketCapChange) As Boolean

        tCapTotal.Reset() : tCapTotal.dDate = dBarDate
        tCapChangeTotal.Reset() : tCapChangeTotal.dDate = dBarDate

        Dim nActiveIdx As Integer = Nothing
        Dim nBarIdx As Integer
        For i As Integer = 0 To nNumSymbols - 1

            ' An exact date is required here; unlike AddBarIndex, no earlier record is carried
            ' forward.
            If aatCapData(i) Is Nothing Then nBarIdx = -1 Else nBarIdx = Array.BinarySearch(aatCapData(i), dBarDate)
            If nBarIdx >= 0 Then
                tCapTotal.Add(aatCapData(i)(nBarIdx))
                ' A member with a cap record but no change record on the date still counts as
                ' active; it just adds nothing to the change totals.
                If aatCapChange(i) Is Nothing Then nBarIdx = -1 Else nBarIdx = Array.BinarySearch(aatCapChange(i), dBarDate)
                If nBarIdx >= 0 Then tCapChangeTotal.Add(aatCapChange(i)(nBarIdx))
                nActiveIdx += 1
            End If

        Next

        ' nActiveIdx only counts matches, so a date with no cap record anywhere returns False and
        ' the caller skips it.
        Return nActiveIdx > 0

    End Function
    ''' <summary>
    ''' Finds the bar to use for a member on dBarDate: an exact date with a valid quote, or else the
    ''' newest earlier valid bar, as long as the member's history goes past this date.
    ''' </summary>
    Private Function AddBarIndex(ByVal dBarDate As Date, ByVal nSymbol As Integer, ByRef atSymbolData()() As TypeBar, ByRef nBarIndex As Integer) As Boolean

        ' Returning Nothing gives False, so a member with no bars is simply inactive.
        If atSymbolData Is Nothing OrElse atSymbolData(nSymbol) Is Nothing OrElse atSymbolData(nSymbol).Length <= 0 Then Return Nothing

        'Find the bar this backward looking date is contained in.
        nBarIndex = Array.BinarySearch(atSymbolData(nSymbol), dBarDate)
        ' An exact-date bar with a zero or negative price is rejected and falls through to the
        ' backward search.
        If nBarIndex >= 0 AndAlso IsValidQuote(atSymbolData(nSymbol)(nBarIndex).tQuote) Then

            Return True

        ElseIf atSymbolData(nSymbol)(atSymbolData(nSymbol).Length - 1).dDate > dBarDate Then

            'This is a preload bar (that we do want to add to the weight however as were not past a date we haven't added yet in this loop).
            '  Search backwards and add the first bar on the same day this bar date is from (Handles multiple updated bars with spaces).
            For i As Integer = atSymbolData(nSymbol).Length - 1 To 0 Step -1
                ' Carries the last valid bar forward across gaps. A date before the member's first
                ' bar finds nothing and returns False, and once dBarDate reaches or passes the
                ' member's last bar the backward search is never tried.
                If atSymbolData(nSymbol)(i).dDate < dBarDate AndAlso IsValidQuote(atSymbolData(nSymbol)(i).tQuote) Then
                    nBarIndex = i
                    Return True
                End If
            Next

        End If

    End Function

    ''' <summary>
    ''' A quote counts only when all four of its prices are positive; this keeps zeroed or missing
    ''' bars out of the caps.
    ''' </summary>
    Private Function IsValidQuote(ByVal tQuote As TypeQuote) As Boolean
        Return tQuote.fOpen > 0 And tQuote.fHigh > 0 And tQuote.fLow > 0 And tQuote.fClose > 0
    End Function

End Module
