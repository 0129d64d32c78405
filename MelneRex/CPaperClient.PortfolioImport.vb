' Imports broker trade statements into the paper-trading client's open and historical position
' collections, and includes a scripted self-test. The caller reads the header line and passes it
' with the reader to one of two loaders. The loader walks each data row in step with a working
' copy of the header, so each column name is paired with the field in the same place by the
' quote-aware field splitter. The symbol column is resolved to a known symbol, falling back to a
' vendor cross-reference database. Each finished row is then handed to LoadTransaction, which
' appends it to an existing or new position, moves the position to history when its quantity nets
' to zero, and updates the caller's ByRef open and historical counters.
Imports AlbeTix
Imports OTBrokerageUtility2008
Imports AlbeTix.modLocalize
Imports OTUtility2008.modAppUtils
Imports AlbeTix.modOTError
Imports AlbeTix.modMain
Imports OTBrokerageUtility2008.COrderUtils
Imports OTBrokerageUI2008.modOTTrades
Imports AlbeTix.modFormsUtil

Partial Public Class CPaperClient
    Implements IBrokerClient, IOTDataNotifyTicks, INSAnalyzeNotify

#Region "Import"
    ''' <summary>
    ''' Imports a tab-delimited file; sHeader is the column line the caller already consumed. Rows
    ''' are read until end of stream, a line containing "Query Name", a row with no tab, or the
    ''' first field error. Rows loaded before an error stay loaded. The result is False exactly when
    ''' sError holds text at the end.
    ''' </summary>
    Private Function LoadIBFile(ByVal sHeader As String, ByVal oReader As System.IO.StreamReader, ByVal sAccountName As String, ByRef nOpenPositions As Integer, ByRef nHistPositions As Integer, ByRef sError As String) As Boolean
        Dim sLine As String
        Dim nDelimiterPos As Integer
        Dim nCount As Integer
        Dim sSchema As String
        Dim sToken As String
        Dim sSymbol As String
        Dim sCountry As String
        Dim sExchange As String
        Dim dMargin As Double
        Dim dPriceFactor As Double
        Dim nSymbolType As enuSymbolType
        Dim sMemo As String
        Dim oPosition As AlbeTix.IPosition
        Dim tTrans As AlbeTix.IPosition.TypePositionTransaction
        Dim bOK As Boolean
        Dim bPosExists As Boolean
        Const sDelimiter As String = vbTab
        Dim sNewSymbol As String

        bOK = False
        nCount = 1

        ' Paired with goMouse.Done below; every Exit Do leaves only the loop, so Done is always
        ' reached.
        goMouse.Busy()

        Do
            nCount = nCount + 1
            sLine = oReader.ReadLine()

            If sLine Is Nothing Then
                Exit Do
            End If
            ' A line containing "Query Name" ends the import; nothing after it is read.
            If sLine.IndexOf("Query Name") <> -1 Then
                Exit Do
            End If

            ' Empty lines are skipped but still counted, so reported line numbers match the file.
            If sLine.Length <> 0 Then
                ' One non-empty line with no tab stops the whole import as corrupt.
                If (sLine.IndexOf(sDelimiter) = -1) Then
                    sError = "The file is corrupt."
                    Exit Do
                End If

                ' A fresh position and transaction are made for each row; the position is swapped
                ' for an existing open one if the SYMBOL column matches one.
                oPosition = New CPosition
                tTrans = New AlbeTix.IPosition.TypePositionTransaction

                ' GetNextField consumes its ByRef argument, so a copy of the header is used and
                ' sHeader stays intact for the next row.
                sSchema = sHeader
                ' Reset per row so that a row whose SYMBOL column is missing or unresolved is not
                ' loaded.
                bOK = False

                ' Each pass takes one header name and one row field; the loop ends when the row
                ' has no further delimiter. Row fields beyond the header get an empty name and
                ' match no case.
                Do
                    nDelimiterPos = GetSeparatorPosition(sSchema, sDelimiter)
                    sToken = GetNextField(sSchema, nDelimiterPos, sDelimiter)
                    nDelimiterPos = GetSeparatorPosition(sLine, sDelimiter)
                    sSymbol = GetNextField(sLine, nDelimiterPos, sDelimiter)

                    ' Header names match case-insensitively; unrecognised columns are ignored.
                    Select Case sToken.ToUpper
                        Case "DATE TIME"
                            If IsDate(sSymbol) Then
                                ' The text is converted implicitly to a Date.
                                tTrans.dTransDate = sSymbol
                            Else
                                sError = "The transaction date is not in date format."
                            End If
                        Case "SYMBOL"
                            ' On failure, Exit Do leaves only this field loop, so the rest of the
                            ' row is skipped and, since bOK is False, the row is not loaded while
                            ' the import goes on with the next line.
                            bOK = GetSymbolDetails(sSymbol, sCountry, sExchange, nSymbolType, dMargin, dPriceFactor, 13)
                            If Not bOK Then Exit Do

                            sNewSymbol = TL(sSymbol.ToUpper)

                            ' An open position with the same account, symbol, country, exchange
                            ' and type takes the transaction instead of a new one.
                            bPosExists = mcolOpenPositions.ContainsPosition(sAccountName, sNewSymbol, sCountry, sExchange, nSymbolType)
                            If bPosExists Then
                                oPosition = mcolOpenPositions.Position(sAccountName, sNewSymbol, sCountry, sExchange, nSymbolType)
                            Else
                                oPosition.AccountName = sAccountName
                                oPosition.Symbol = sNewSymbol
                                oPosition.Country = sCountry
                                oPosition.Exchange = sExchange
                                oPosition.SymbolType = nSymbolType
                                oPosition.Margin = dMargin
                                oPosition.PriceFactor = dPriceFactor
                            End If
                        Case "DESCRIPTION"
                            ' The memo goes to whatever oPosition refers to at this point, so its
                            ' effect depends on whether the SYMBOL column comes before this one in
                            ' the header.
                            oPosition.Memo = TL(sSymbol)
                        Case "QUANTITY"
                            If IsNumeric(sSymbol) Then
                                ' The sign is kept from the file; LoadTransaction uses it to
                                ' choose the order action.
                                tTrans.fQuantity = sSymbol
                            Else
                                sError = "The transaction quantity is not in numeric format."
                            End If
                        Case "PRICE"
                            If IsNumeric(sSymbol) Then
                                tTrans.dPrice = sSymbol
                            Else
                                sError = "The transaction price is not in numeric format."
                            End If
                        Case "COMMISSION"
                            If IsNumeric(sSymbol) Then
                                tTrans.dCommission = sSymbol
                            Else
                                sError = "The transaction commission is not in numeric format."
                            End If
                        Case "AMOUNT"
                            If IsNumeric(sSymbol) Then
                                tTrans.dAmount = sSymbol
                            Else
                                sError = "The transaction amount is not in numeric format."
                            End If
                    End Select

                Loop Until nDelimiterPos = -1

                ' Any field error shows a message with the file line number and ends the import.
                If Not sError Is Nothing AndAlso sError.Length > 0 Then
                    MsgBox(sError, 0, TL("Incorrect format on line %1", nCount))
                    Exit Do
                End If

                If bOK Then
                    ' The amount passed is Amount plus Commission; for Amount 1000 and Commission
                    ' 5, AddTransaction receives 1005, while tTrans.dAmount stays 1000.
                    LoadTransaction(sNewSymbol, sCountry, sExchange, nSymbolType, oPosition, tTrans, bPosExists, tTrans.dAmount + tTrans.dCommission, nOpenPositions, nHistPositions)
                End If
            End If
        Loop

        goMouse.Done()

        ' Only sError decides the result, so stopping at "Query Name" or end of stream returns
        ' True.
        If Not sError Is Nothing AndAlso sError.Length <> 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Imports a delimited file whose separator is picked from the header by DetermineSeparator.
    ''' Unlike the tab-only loader above, the side comes from a buy/sell code, the commission is the
    ''' sum of two columns, and the net amount is passed unchanged. Row handling, error reporting
    ''' and the return value follow the same pattern.
    ''' </summary>
    Private Function LoadMBTradingFile(ByVal sHeader As String, ByVal oReader As System.IO.StreamReader, ByVal sAccountName As String, ByRef nOpenPositions As Integer, ByRef nHistPositions As Integer, ByRef sError As String) As Boolean
        Dim sLine As String
        Dim nDelimiterPos As Integer
        Dim nCount As Integer
        Dim sSchema As String
        Dim sToken As String
        Dim sSymbol As String
        Dim sCountry As String
        Dim sExchange As String
        Dim dMargin As Double
        Dim dPriceFactor As Double
        Dim nSymbolType As enuSymbolType
        Dim sMemo As String
        Dim oPosition As AlbeTix.IPosition
        Dim tTrans As AlbeTix.IPosition.TypePositionTransaction
        Dim bOK As Boolean
        Dim bPosExists As Boolean
        Dim sSeparator As String
        Dim datDate As Date
        Dim Hours, Minutes, Seconds As Integer
        Dim sTime As String
        Dim fComm1 As Single
        Dim fComm2 As Single
        Dim ActBuy As Boolean
        Dim ActSell As Boolean
        Dim bContinue As Boolean
        Dim sNewSymbol As String

        nCount = 1

        goMouse.Busy()

        ' If no separator can be chosen, sError is set, the row loop is skipped, and the function
        ' returns False after goMouse.Done.
        sSeparator = DetermineSeparator(sHeader, sError)

        If sError Is Nothing OrElse sError.Length = 0 Then
            Do
                nCount = nCount + 1
                sLine = oReader.ReadLine()

                If sLine Is Nothing Then
                    Exit Do
                End If

                If sLine.Length <> 0 Then
                    If (sLine.IndexOf(sSeparator) = -1) Then
                        sError = "The file is corrupt."
                        Exit Do
                    End If

                    oPosition = New CPosition
                    tTrans = New AlbeTix.IPosition.TypePositionTransaction

                    sSchema = sHeader
                    ' Per-row state is reset here. bContinue stays False unless the symbol
                    ' resolves, so unresolved rows are dropped.
                    fComm1 = 0
                    fComm2 = 0
                    ActBuy = False
                    ActSell = False
                    bContinue = False

                    Do
                        nDelimiterPos = GetSeparatorPosition(sSchema, sSeparator)
                        sToken = GetNextField(sSchema, nDelimiterPos, sSeparator)
                        nDelimiterPos = GetSeparatorPosition(sLine, sSeparator)
                        sSymbol = GetNextField(sLine, nDelimiterPos, sSeparator)

                        Select Case sToken.ToUpper
                            Case "TRADEDATE"
                                If IsDate(sSymbol) Then
                                    datDate = sSymbol
                                Else
                                    sError = "The transaction date is not in date format."
                                End If
                            ' Four digits are read as HHMM. Longer values use the last two digits
                            ' as seconds, the two before as minutes, and the rest as hours. For
                            ' example, "93015" gives 9, 30 and 15, and "1405" gives 14, 5 and 0.
                            Case "EXECUTIONTIME"
                                If IsNumeric(sSymbol) Then
                                    If sSymbol.Length >= 4 Then
                                        If sSymbol.Length = 4 Then
                                            Seconds = 0
                                            Minutes = CInt(sSymbol.Substring(2, 2))
                                            Hours = CInt(sSymbol.Substring(0, 2))
                                        Else
                                            Seconds = CInt(sSymbol.Substring(sSymbol.Length - 2, 2))
                                            Minutes = CInt(sSymbol.Substring(sSymbol.Length - 4, 2))
                                            Hours = CInt(sSymbol.Substring(0, sSymbol.Length - 4))
                                        End If

                                        ' The parts are joined without padding, so 9, 30 and 15
                                        ' become " 9:30:15".
                                        sTime = " " & Hours & ":" & Minutes & ":" & Seconds

                                        datDate.AddHours(Hours)
                                        datDate.AddMinutes(Minutes)
                                        datDate.AddSeconds(Seconds)

                                        ' The string form of datDate plus sTime is converted back
                                        ' to a Date. datDate comes from TRADEDATE, so that column
                                        ' must come earlier in the header.
                                        tTrans.dTransDate = datDate & sTime
                                    Else
                                        ' Numeric values shorter than four digits leave the trade
                                        ' date with no time.
                                        tTrans.dTransDate = datDate
                                    End If
                                Else
                                    sError = "The transaction time is not in date format."
                                End If
                            Case "CUSIPSYMBOL"
                                ' Uses vendor id 12 for the cross-reference lookup. On failure,
                                ' the rest of the row is skipped and bContinue keeps it from
                                ' loading.
                                bContinue = GetSymbolDetails(sSymbol, sCountry, sExchange, nSymbolType, dMargin, dPriceFactor, 12)
                                If Not bContinue Then Exit Do

                                sNewSymbol = TL(sSymbol.ToUpper)

                                bPosExists = mcolOpenPositions.ContainsPosition(sAccountName, sNewSymbol, sCountry, sExchange, nSymbolType)
                                If bPosExists Then
                                    oPosition = mcolOpenPositions.Position(sAccountName, sNewSymbol, sCountry, sExchange, nSymbolType)
                                Else
                                    oPosition.AccountName = sAccountName
                                    oPosition.Symbol = sNewSymbol
                                    oPosition.Country = sCountry
                                    oPosition.Exchange = sExchange
                                    oPosition.SymbolType = nSymbolType
                                    oPosition.Margin = dMargin
                                    oPosition.PriceFactor = dPriceFactor
                                End If
                            Case "SHORTDESCRIPTION"
                                oPosition.Memo = TL(sSymbol)
                            Case "BUYSELLCODE"
                                ' Only an exact "B" or "S" sets a side; any other code leaves the
                                ' quantity's sign as in the file.
                                ActBuy = sSymbol = "B"
                                ActSell = sSymbol = "S"
                            Case "QUANTITY"
                                If IsNumeric(sSymbol) Then
                                    tTrans.fQuantity = sSymbol
                                Else
                                    sError = "The transaction quantity is not in numeric format."
                                End If
                            Case "PRICE"
                                If IsNumeric(sSymbol) Then
                                    tTrans.dPrice = sSymbol
                                Else
                                    sError = "The transaction price is not in numeric format."
                                End If
                            Case "COMMISSIONGROSSCALCULATED"
                                If IsNumeric(sSymbol) Then
                                    fComm1 = sSymbol
                                Else
                                    sError = "The transaction commission is not in numeric format."
                                End If
                            Case "OTHERCOMMISSION"
                                If IsNumeric(sSymbol) Then
                                    fComm2 = sSymbol
                                Else
                                    sError = "The transaction commission is not in numeric format."
                                End If
                            Case "NETAMOUNT"
                                If IsNumeric(sSymbol) Then
                                    tTrans.dAmount = sSymbol
                                Else
                                    sError = "The transaction amount is not in numeric format."
                                End If
                        End Select

                    Loop Until nDelimiterPos = -1

                    If Not sError Is Nothing AndAlso sError.Length > 0 Then
                        MsgBox(sError, 0, TL("Incorrect format on line %1", nCount))
                        Exit Do
                    End If

                    If bContinue Then
                        ' The commission is the total of the gross and other commission columns.
                        tTrans.dCommission = fComm1 + fComm2

                        ' The side overrides the file's sign: a quantity of 100 with code "S"
                        ' becomes -100, and -100 with "B" becomes 100.
                        If ActBuy Then
                            tTrans.fQuantity = Math.Abs(tTrans.fQuantity)
                        End If
                        If ActSell Then
                            tTrans.fQuantity = -Math.Abs(tTrans.fQuantity)
                        End If

                        ' NETAMOUNT is passed as is, with no commission added.
                        LoadTransaction(sNewSymbol, sCountry, sExchange, nSymbolType, oPosition, tTrans, bPosExists, tTrans.dAmount, nOpenPositions, nHistPositions)
                    End If
                End If
            Loop
        End If

        goMouse.Done()

        If Not sError Is Nothing AndAlso sError.Length <> 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Chooses the field separator by counting how many pieces the header splits into for comma,
    ''' tab and pipe. A count is the number of that separator plus one.
    ''' </summary>
    Private Function DetermineSeparator(ByVal sHeader As String, ByRef sError As String) As String
        Dim AllCommas As Boolean
        Dim AllPipes As Boolean
        Dim CommaCount, TabCount, PipeCount As Integer
        Dim DelimiterPos As Integer

        CommaCount = sHeader.Split(",".ToCharArray).Length
        TabCount = sHeader.Split(vbTab.ToCharArray).Length
        PipeCount = sHeader.Split("|".ToCharArray).Length

        ' Commas win ties. For "A,B,C" the counts are 3, 1 and 1, giving ",". A header with none
        ' of the three also gives ",".
        If CommaCount >= TabCount AndAlso CommaCount >= PipeCount Then
            Return ","
        ElseIf PipeCount > TabCount AndAlso PipeCount > CommaCount Then
            Return "|"
        Else
            ' Otherwise tabs are at least tied with pipes. Each tab-separated field is then
            ' checked: if every field before a tab ends in a comma, or every one ends in a pipe,
            ' that separator is chosen instead of the tab.
            AllCommas = True
            AllPipes = True

            Do
                DelimiterPos = GetSeparatorPosition(sHeader, vbTab)
                ' Passing "," makes GetNextField trim spaces and tabs around the field before the
                ' ending is checked. For "A|\tB|\tC", pipe and tab both count 3, so the check
                ' finds "A|" and "B|" and returns "|".
                Dim sSymbol As String = GetNextField(sHeader, DelimiterPos, ",")

                If DelimiterPos <> -1 Then
                    AllCommas = AllCommas And sSymbol.EndsWith(",")
                    AllPipes = AllPipes And sSymbol.EndsWith("|")
                End If
            Loop Until DelimiterPos = -1

            If TabCount > 0 Then
                If AllCommas Then
                    Return ","
                ElseIf AllPipes Then
                    Return "|"
                Else
                    Return vbTab
                End If
            Else
                sError = "No delimiter found."
                Return Nothing
            End If
        End If

    End Function

    ''' <summary>
    ''' Resolves a file symbol to a known one. It first tries the text as given with symbol type -1.
    ''' If that fails and nVendorId is not -1, it tries a symbol translated through the vendor
    ''' cross-reference database. On success, the ByRef outputs are overwritten with the resolved
    ''' symbol, country, exchange and type, plus margin and price factor from the symbol info. The
    ''' function returns False if that info is missing, even though some outputs have already been
    ''' written.
    ''' </summary>
    Private Function GetSymbolDetails(ByRef sSymbol As String, ByRef sCountry As String, ByRef sExchange As String, ByRef nSymbolType As enuSymbolType, ByRef dMargin As Double, ByRef dPriceFactor As Double, ByVal nVendorId As Integer) As Boolean
        Dim bFound As Boolean
        Dim tSymbol As AlbeTix.tSymbol
        Dim tResolvedSymbol As AlbeTix.tSymbol
        Dim nVendorDatabaseId As Integer
        Dim oSymbol As AlbeTix.INSSymbol
        Dim oVendorUtils As OTVendorUtils2008.OTVendorUtils

        tSymbol.sSymbol = sSymbol
        tSymbol.nSymbolType = -1

        bFound = moDataManager.ResolveSymbol(tSymbol, tSymbol, tResolvedSymbol)

        If Not bFound And Not nVendorId = -1 Then
            'If we are unable to resolve the symbol then we will check the symbol cross-references database
            If nVendorId = 13 Then sSymbol = TranslateSymbolMonth(sSymbol)
            oVendorUtils = New OTVendorUtils2008.OTVendorUtils
            ' The vendor database is registered and unregistered on every call.
            nVendorDatabaseId = oVendorUtils.RegisterDatabase(AppPath & "\Dlls\Vendors.otd")
            tSymbol.sSymbol = oVendorUtils.NirvSymbol(nVendorDatabaseId, nVendorId, sSymbol, "", "", AlbeTix.enuSymbolType.eStock)
            oVendorUtils.UnregisterDatabase(nVendorDatabaseId)
            bFound = moDataManager.ResolveSymbol(tSymbol, tSymbol, tResolvedSymbol)
        End If

        If bFound Then
            ' The resolved symbol replaces the caller's text, so positions are keyed by the
            ' resolved name.
            sSymbol = tResolvedSymbol.sSymbol
            sCountry = tResolvedSymbol.sCountry
            sExchange = tResolvedSymbol.sExchange
            nSymbolType = tResolvedSymbol.nSymbolType
            moOTUtility.GetSymbolInfo(sSymbol, sCountry, oSymbol)
            If oSymbol Is Nothing Then Return False
            dMargin = oSymbol.Margin
            dPriceFactor = oSymbol.PriceFactor
        End If

        Return bFound
    End Function

    ''' <summary>
    ''' Books one imported transaction on oPosition and keeps the open and historical collections
    ''' and counters in step. Daily bar data, when it has records, supplies a trade period used to
    ''' set bar entry and exit dates.
    ''' </summary>
    Private Sub LoadTransaction(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal oPosition As AlbeTix.IPosition, ByVal tTransaction As AlbeTix.IPosition.TypePositionTransaction, ByVal bPositionExists As Boolean, ByVal dAmount As Double, ByRef nOpenPositions As Integer, ByRef nHistPositions As Integer)
        Dim oOrderAction As AlbeTix.IOrder.enuOrderAction
        Dim oDP As AlbeTix.CNSDPBase
        Dim oVirginPosition As AlbeTix.IPosition
        Dim oTPPC As AlbeTix.INSTradePeriodPC = Nothing
        oDP = moDataManager.GetDP(sSymbol, sCountry, sExchange, nSymbolType, AlbeTix.enuPeriodicity.eDaily, 1)
        If Not (oDP Is Nothing) Then
            If oDP.NumRec > 0 Then
                oTPPC = oDP.TradePeriod(AlbeTix.enuPeriodicity.eDaily, 1)
            End If
        End If

        ' On a position's first transaction, a positive quantity is a buy and anything else is a
        ' short sale. Later, a negative quantity is a sale and anything else is a buy to cover.
        If oPosition.NumTransactions = 0 Then
            oOrderAction = IIf(tTransaction.fQuantity > 0, AlbeTix.IOrder.enuOrderAction.eBought, AlbeTix.IOrder.enuOrderAction.eSoldShort)
        Else
            oOrderAction = IIf(tTransaction.fQuantity < 0, AlbeTix.IOrder.enuOrderAction.eSold, AlbeTix.IOrder.enuOrderAction.eBoughtToCover)
        End If

        oPosition.AddTransaction(tTransaction.dTransDate, oOrderAction, AlbeTix.IOrder.enuOrderType.eMarket, tTransaction.fQuantity, tTransaction.dPrice, tTransaction.dCommission, dAmount)

        ' For an existing open position, a copy is taken after the new transaction has been added.
        ' The original is emptied and removed, and the copy is re-added either to history or to
        ' the open list.
        If bPositionExists Then
            oVirginPosition = New CPosition
            oVirginPosition.CopyProperties(oPosition)

            'Delete the transactions in the current open position
            If Not mcolOpenPositions.IndexOfPosition(oPosition) = -1 Then
                ' The length already includes the transaction just added, so the counter drops by
                ' the count from before this row. With two earlier transactions, the length is 3
                ' and the counter falls by 2.
                nOpenPositions = nOpenPositions - (oPosition.Transactions.Length - 1)
                ' Transaction 0 is deleted repeatedly until none remain.
                Do Until oPosition.Transactions.Length = 0
                    oPosition.DeleteTransaction(0)
                Loop
                oPosition.AggregateQuantity = 0
                RemoveOpenPosition(oPosition)

                ' The position closes when the copy's aggregate quantity plus this row's quantity
                ' is zero. For example, 100 plus -100 closes it, while 100 plus -40 leaves 60
                ' open.
                If oVirginPosition.AggregateQuantity + tTransaction.fQuantity = 0 Then
                    oVirginPosition.ExitDate = tTransaction.dTransDate
                    oVirginPosition.ExitPrice = tTransaction.dPrice
                    If Not (oTPPC Is Nothing) Then
                        oVirginPosition.BarExitDate = oTPPC.MakeTradeDate(oVirginPosition.ExitDate)
                    End If

                    ' Realized profit and loss is rebuilt as the sum of the amounts on every
                    ' transaction of the copy.
                    oVirginPosition.RealizedPL = 0
                    For Each oTrans In oVirginPosition.Transactions
                        oVirginPosition.RealizedPL = oVirginPosition.RealizedPL + oTrans.dAmount
                    Next

                    If mcolHistPositions.IndexOfPosition(oVirginPosition) = -1 Then
                        AddPosition(oVirginPosition, True, True)
                        nHistPositions = nHistPositions + 1
                    End If
                Else
                    ' A partial change keeps the position open with the new net quantity. The open
                    ' counter then grows by the copy's transaction count, restoring what was
                    ' subtracted above and adding the new row.
                    oVirginPosition.AggregateQuantity = oVirginPosition.AggregateQuantity + tTransaction.fQuantity
                    If mcolOpenPositions.IndexOfPosition(oVirginPosition) = -1 Then
                        AddPosition(oVirginPosition, False, False)
                        nOpenPositions = nOpenPositions + oVirginPosition.Transactions.Length
                    End If
                End If
            End If
        Else
            ' A new position takes its entry date and price from this row and its signed quantity
            ' as the aggregate. It is set to daily periodicity with compression 1 and counts as
            ' one open position.
            oPosition.EntryDate = tTransaction.dTransDate
            oPosition.EntryPrice = tTransaction.dPrice
            oPosition.OrderPrice = tTransaction.dPrice
            oPosition.AggregateQuantity = tTransaction.fQuantity
            oPosition.Periodicity = AlbeTix.enuPeriodicity.eDaily
            oPosition.Compression = 1
            If Not (oTPPC Is Nothing) Then
                oPosition.BarEntryDate = oTPPC.MakeTradeDate(oPosition.EntryDate)
            End If
            If mcolOpenPositions.IndexOfPosition(oPosition) = -1 Then
                AddPosition(oPosition, False, False)
                nOpenPositions = nOpenPositions + 1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes one field from the front of sLine (ByRef) and returns it. nDelimiter is the
    ''' separator index from GetSeparatorPosition: 0 means an empty field, -1 means the rest of the
    ''' line. For non-tab separators, spaces and tabs around the field are trimmed. One pair of
    ''' enclosing double quotes is removed.
    ''' </summary>
    Private Function GetNextField(ByRef sLine As String, ByVal nDelimiter As Integer, ByVal sDelimiter As String) As String
        Dim sToken As String

        If nDelimiter = 0 Then
            sToken = ""
        ElseIf nDelimiter = -1 Then
            sToken = sLine
        Else
            sToken = sLine.Substring(0, nDelimiter)
        End If

        ' An empty last field is returned without trimming or removal.
        If sToken.Length = 0 AndAlso nDelimiter = -1 Then Return sToken

        If sDelimiter <> vbTab Then
            sToken = sToken.TrimStart(" ".ToCharArray)
            sToken = sToken.TrimStart(vbTab.ToCharArray)
            sToken = sToken.TrimEnd(" ".ToCharArray)
            sToken = sToken.TrimEnd(vbTab.ToCharArray)
        End If

        If sToken.IndexOf("""") = 0 AndAlso sToken.LastIndexOf("""") = sToken.Length - 1 Then
            sToken = sToken.Substring(1, sToken.Length - 2)
        End If

        ' Drops the field and its separator. With -1 nothing is removed, which is why callers stop
        ' once the position is -1.
        sLine = sLine.Remove(0, nDelimiter + 1)

        If sDelimiter <> vbTab Then
            sLine = sLine.TrimStart(" ".ToCharArray)
            sLine = sLine.TrimStart(vbTab.ToCharArray)
        End If

        Return sToken
    End Function

    ''' <summary>
    ''' Returns the index of the first separator, except when it lies inside the first quoted
    ''' section, in which case the first separator after the closing quote is returned. For "Smith,
    ''' J", 100 with ",", quotes sit at 0 and 9 and the first comma at 6, so 10 is returned.
    ''' GetNextField then yields Smith, J and leaves 100. Only the first quoted section is
    ''' considered.
    ''' </summary>
    Private Function GetSeparatorPosition(ByVal sLine As String, ByVal sSeparator As String) As Integer
        Dim nStart As Integer
        Dim nEnd As Integer
        Dim nDelimiter As Integer

        nStart = sLine.IndexOf("""")
        nEnd = sLine.IndexOf("""", nStart + 1)
        nDelimiter = sLine.IndexOf(sSeparator)

        If Not nStart = -1 And Not nEnd = -1 And nStart < nDelimiter And nDelimiter < nEnd Then
            Return sLine.IndexOf(sSeparator, nEnd + 1)
        Else
            Return nDelimiter
        End If
    End Function

    ''' <summary>
    ''' Collects account and folio name pairs from a comma-separated list into the ByRef arrays,
    ''' starting at index 0. Columns are matched by the exact names "Account Name" and "Folio Name".
    ''' Fields are split at the first comma with no quote handling. Rows missing either name are
    ''' skipped.
    ''' </summary>
    Private Function GetFolios(ByVal oReader As System.IO.StreamReader, ByRef asAccounts() As String, ByRef asFolios() As String) As Boolean
        Dim sHeader As String
        Dim sLine As String
        Dim nDelimiterPos As Integer
        Dim nCount As Integer

        sHeader = oReader.ReadLine()

        Do

            sLine = oReader.ReadLine()

            If sLine Is Nothing Then
                Exit Do
            End If

            If sLine.Length <> 0 Then
                ' A line containing "*****" anywhere after its first character ends the list and
                ' returns True at once.
                If sLine.IndexOf("*****") > 0 Then
                    Return True
                End If
                Dim sSchema As String = sHeader
                Dim sToken As String
                Dim sAccountName As String = ""
                Dim sFolioName As String = ""
                Do
                    nDelimiterPos = sSchema.IndexOf(",")
                    sToken = GetNextField(sSchema, nDelimiterPos, ",")
                    nDelimiterPos = sLine.IndexOf(",")
                    Dim sSymbol As String = GetNextField(sLine, nDelimiterPos, ",")
                    Select Case sToken
                        Case "Account Name"
                            sAccountName = sSymbol
                        Case "Folio Name"
                            sFolioName = sSymbol
                    End Select
                Loop Until nDelimiterPos = -1
                If sFolioName.Length > 0 AndAlso sAccountName.Length > 0 Then
                    ReDim Preserve asAccounts(nCount)
                    ReDim Preserve asFolios(nCount)

                    asAccounts(nCount) = sAccountName
                    asFolios(nCount) = sFolioName

                    nCount = nCount + 1
                End If
            End If
        Loop

        ' At end of stream, the result comes from UBound(asFolios): True once at least one pair
        ' has been stored.
        If UBound(asFolios) < 0 Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Rewrites symbols of seven or more characters whose last six are a three-letter month name
    ''' and three more characters. The character before the month is dropped, and the month becomes
    ''' its standard futures letter. For example, "XY JUN010" splits into root "XY", month "JUN" and
    ''' "010", and becomes "XYM010". Shorter symbols, and any month text not listed, are returned
    ''' unchanged.
    ''' </summary>
    Private Function TranslateSymbolMonth(ByVal sSymbol As String) As String
        Dim nLength As Integer
        Dim sYear As String
        Dim sMonth As String
        Dim sSymRoot As String

        nLength = sSymbol.Length

        If nLength < 7 Then
            Return sSymbol
        End If

        sYear = sSymbol.Substring(nLength - 3, 3)
        sMonth = sSymbol.Substring(nLength - 6, 3)
        sSymRoot = sSymbol.Substring(0, nLength - 7)

        ' Translate the month
        Select Case sMonth.ToUpper
            Case "JAN"
                sMonth = "F"
            Case "FEB"
                sMonth = "G"
            Case "MAR"
                sMonth = "H"
            Case "APR"
                sMonth = "J"
            Case "MAY"
                sMonth = "K"
            Case "JUN"
                sMonth = "M"
            Case "JUL"
                sMonth = "N"
            Case "AUG"
                sMonth = "Q"
            Case "SEP"
                sMonth = "U"
            Case "OCT"
                sMonth = "V"
            Case "NOV"
                sMonth = "X"
            Case "DEC"
                sMonth = "Z"
        End Select
        Return sSymRoot & sMonth & sYear
    End Function
#End Region


    'Function to perform tests on the functionality of the portfolio.
    Public Sub TestPortfolio(ByVal bErrorOnFailure As Boolean, ByRef nNumTests As Integer, ByRef nNumFailed As Integer)
        ' Runs one scripted test, so nNumTests grows by 1. It adds a "Test" account with one open
        ' and one historical position, places a limit buy and a sell, closes and cancels
        ' everything, then deletes the account. nNumFailed grows by 1 when sErrorDescription holds
        ' text at the end, whichever call set it.
        Dim sStack As String = String.Empty
        Try

            Dim sErrorDescription As String 'error information
            Dim oOrderList As AlbeTix.IOrder()
            Dim oOrder As AlbeTix.IOrder

            Dim oPosition As AlbeTix.IPosition

            nNumTests = nNumTests + 1

            Try
                ShowAccountInfo()
                AddAccount("Test", "Test", 10000, InitializeCommissions, 0.5, False, sErrorDescription)
                oPosition = InitTestPosition("Test", "AA", False)
                AddPosition(oPosition, False, False)

                oPosition = InitTestPosition("Test", "DELL", True)
                AddPosition(oPosition, True, True)

                ShowPositionInfo()

                Dim oPlaceOrderDetails As AlbeTix.IBrokerClient.TypePlaceOrderDetails

                With oPlaceOrderDetails
                    .sAccountName = "Test"
                    .sSymbol = "CSCO"
                    .nPeriodicity = AlbeTix.enuPeriodicity.eDaily
                    .nCompression = 1
                    .nOrderAction = AlbeTix.IOrder.enuOrderAction.eBought
                    .nOrderType = AlbeTix.IOrder.enuOrderType.eLimit
                    .nOrderTIF = AlbeTix.IOrder.enuTimeInForce.eDaily
                    .sOrderRoute = DefaultRoute
                    .fQuantity = 100
                End With

                PlaceOrder(oPlaceOrderDetails, "")

                oPlaceOrderDetails.sSymbol = "GOOG"
                oPlaceOrderDetails.nOrderAction = AlbeTix.IOrder.enuOrderAction.eSold

                PlaceOrder(oPlaceOrderDetails, "")

                ShowOrderInfo()
                ' The account's open orders are captured before positions are closed and orders
                ' cancelled, so they can still be confirmed and cancelled below.
                oOrderList = mcolOpenOrders.OrdersByAccount("Test")


                CloseAllPositionsInAccount("Test", sErrorDescription)
                CancelAllOrdersInAccount("Test", sErrorDescription)

                moNSManager.Close()

                ShowNotifications()

                'Add the open confirmations so that I can cancel them below 
                For Each oOrder In oOrderList
                    AddOpenConfirmation(oOrder)
                Next

                For Each oOrder In oOrderList
                    CancelOrder(oOrder.OrderNumber, sErrorDescription)
                Next

                moNotifyConfirm.Close()

                'Cancel the account that I added above 
                DeleteAccount("Test", sErrorDescription)


            Catch ex As Exception
                ' Rethrown to the outer handler, which logs only when FilterNativeException
                ' returns True, including the native stack text it puts in sStack.
                Throw ex
            Finally
                If Not sErrorDescription Is Nothing AndAlso sErrorDescription.Length > 0 Then
                    Log(TL(sErrorDescription), New Object() {})
                    nNumFailed = nNumFailed + 1
                End If
                goProcess.ProcessMajor = "Done."
            End Try
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Builds a daily test position that was bought today: 100 shares at 66.66. When bHistorical is
    ''' set, a sale of 100 at 77.77 is added now and exit data is filled in; otherwise the position
    ''' is left open with an aggregate quantity of 100. Symbol details come from the "US" symbol
    ''' lookup when moOTUtility is set.
    ''' </summary>
    Private Function InitTestPosition(ByVal sAccountName As String, ByVal sSymbol As String, ByVal bHistorical As Boolean) As AlbeTix.IPosition
        Dim sStringArray() As String
        Dim basBaseData As Integer()
        Dim oPosition As AlbeTix.IPosition
        Dim oSymbol As AlbeTix.INSSymbol

        oPosition = New CPosition
        With oPosition
            .AccountName = sAccountName
            .Symbol = sSymbol
            .Periodicity = AlbeTix.enuPeriodicity.eDaily
            .Compression = 1

            If Not moOTUtility Is Nothing Then
                moOTUtility.GetSymbolInfo(sSymbol, "US", oSymbol)
                .Symbol = oSymbol.Symbol.ToUpper
                .Country = oSymbol.Country
                .Exchange = oSymbol.Exchange
                .SymbolType = oSymbol.SymbolType
                .PriceFactor = oSymbol.PriceFactor
                .Margin = oSymbol.Margin
            End If

            .EntryDate = Today()
            .EntryPrice = 66.66F
            .OrderPrice = 66.66F
            ' The amount 6666.00048828125 is 100 times 66.66F rounded to single precision; the
            ' sale amount below is likewise -100 times 77.77F.
            .AddTransaction(Today, AlbeTix.IOrder.enuOrderAction.eBought, AlbeTix.IOrder.enuOrderType.eMarket, 100, 66.66F, Nothing, 6666.00048828125)
            If bHistorical = True Then
                .AddTransaction(Now, AlbeTix.IOrder.enuOrderAction.eSold, AlbeTix.IOrder.enuOrderType.eMarket, -100, 77.77F, Nothing, -7776.99951171875)
                .ExitDate = Now
                .ExitPrice = 77.77F
            Else
                .AggregateQuantity = 100
            End If

            .Memo = TL("Memo")

        End With
        Return oPosition
    End Function


End Class
