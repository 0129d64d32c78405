Option Strict Off
Option Explicit On

''' <summary>
''' The bar container every part passes around: one symbol's bars in parallel arrays, of which
''' records 0..NumRec-1 are valid. The members hold and search the arrays; COTDPBase adds the
''' calculation cache and the data manager, and OTVotingEngine2008.CDP overrides the lot.
''' </summary>
Public MustInherit Class CNSDPBase
    Implements INSDP

    ''' <summary>
    ''' Symbol, country and exchange start as empty strings so their getters do not return Nothing
    ''' before SetSymbol runs; SetSymbol stores whatever it is given, Nothing included.
    ''' </summary>
    Protected msSymbol As String = String.Empty
    Protected msCountry As String = String.Empty
    Protected msExchange As String = String.Empty
    Protected mnSymbolType As enuSymbolType
    ''' <summary>
    ''' Only SetSymbol assigns the symbol type here, and tick size, periodicity and compression are
    ''' never assigned in this class, so they keep 0 or the enum's zero value until a subclass sets
    ''' these protected fields.
    ''' </summary>
    Protected mdTickSize As Double
    Protected mnPeriodicity As enuPeriodicity
    Protected mnCompression As Short
    ''' <summary>
    ''' Count of valid records; it can be smaller than the arrays, since SetNumRec changes it alone,
    ''' but it must not exceed their length or the record accessors below throw.
    ''' </summary>
    Protected mlNumRec As Integer
    ''' <summary>
    ''' The price arrays are parallel: record n of each describes the same bar, and FindRecordByDate
    ''' expects madDate ascending over the valid records.
    ''' </summary>
    Protected mafOpen() As Single
    Protected mafHigh() As Single
    Protected mafLow() As Single
    Protected mafClose() As Single
    Protected mafVolume() As Single
    Protected madDate() As Date
    Protected mafOpenInt() As Single
    ''' <summary>
    ''' Time boundaries per bar, searched by FindRecordByTBO, which expects them ascending;
    ''' SetPriceArr resets this to Nothing.
    ''' </summary>
    Protected malTBO() As Integer
    ''' <summary>
    ''' moProfitData is set through ProfitData; no member here assigns moTradePeriodPC, so
    ''' TradePeriodPC reads Nothing until a subclass sets it.
    ''' </summary>
    Protected moProfitData As IProfitData
    Protected moTradePeriodPC As INSTradePeriodPC

    Public Overridable ReadOnly Property Symbol() As String
        Get
            Return msSymbol
        End Get
    End Property
    Public Overridable ReadOnly Property Country() As String
        Get
            Return msCountry
        End Get
    End Property
    Public Overridable ReadOnly Property Exchange() As String
        Get
            Return msExchange
        End Get
    End Property
    Public Overridable ReadOnly Property SymbolType() As enuSymbolType
        Get
            Return mnSymbolType
        End Get
    End Property
    Public Overridable ReadOnly Property Periodicity() As enuPeriodicity
        Get
            Return mnPeriodicity
        End Get
    End Property
    Public Overridable ReadOnly Property Compression() As Short
        Get
            Return mnCompression
        End Get
    End Property
    Public Overridable ReadOnly Property TickSize() As Double
        Get
            Return mdTickSize
        End Get
    End Property
    Public Overridable ReadOnly Property NumRec() As Integer
        Get
            Return mlNumRec
        End Get
    End Property
    Public Overridable Property ProfitData() As IProfitData
        Get
            Return moProfitData
        End Get
        Set(ByVal Value As IProfitData)
            moProfitData = Value
        End Set
    End Property
    Public Overridable ReadOnly Property TradePeriodPC() As INSTradePeriodPC
        Get
            Return moTradePeriodPC
        End Get
    End Property
    ''' <summary>
    ''' The trade-period object of another periodicity needs the data manager: the subclass supplies it.
    ''' </summary>
    Public MustOverride ReadOnly Property TradePeriod(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As INSTradePeriodPC

    ''' <summary>
    ''' The Arr members return the stored arrays themselves, not copies, so a caller writing into
    ''' one changes this container's bars; the arrays can be longer than NumRec.
    ''' </summary>
    Public Overridable Function ArrOpen() As Single()
        Return mafOpen
    End Function
    Public Overridable Function ArrHigh() As Single()
        Return mafHigh
    End Function
    Public Overridable Function ArrLow() As Single()
        Return mafLow
    End Function
    Public Overridable Function ArrClose() As Single()
        Return mafClose
    End Function
    Public Overridable Function ArrVolume() As Single()
        Return mafVolume
    End Function
    Public Overridable Function ArrDate() As Date()
        Return madDate
    End Function
    Public Overridable ReadOnly Property ArrOpenInt() As Single()
        Get
            Return mafOpenInt
        End Get
    End Property
    Public Overridable ReadOnly Property ArrTBO() As Integer()
        Get
            Return malTBO
        End Get
    End Property

    ''' <summary>
    ''' Record accessors index the arrays directly with no NumRec check: an index past the array end
    ''' throws IndexOutOfRangeException, and one between NumRec and the array end returns whatever
    ''' is stored there.
    ''' </summary>
    Public Overridable ReadOnly Property Open(ByVal nRec As Integer) As Single
        Get
            Return mafOpen(nRec)
        End Get
    End Property
    Public Overridable ReadOnly Property High(ByVal nRec As Integer) As Single
        Get
            Return mafHigh(nRec)
        End Get
    End Property
    Public Overridable ReadOnly Property Low(ByVal nRec As Integer) As Single
        Get
            Return mafLow(nRec)
        End Get
    End Property
    Public Overridable ReadOnly Property Close(ByVal nRec As Integer) As Single
        Get
            Return mafClose(nRec)
        End Get
    End Property
    Public Overridable ReadOnly Property Volume(ByVal nRec As Integer) As Single
        Get
            Return mafVolume(nRec)
        End Get
    End Property
    Public Overridable ReadOnly Property [Date](ByVal nRec As Integer) As Date
        Get
            Return madDate(nRec)
        End Get
    End Property
    Public Overridable ReadOnly Property OpenInt(ByVal nRec As Integer) As Single
        Get
            Return mafOpenInt(nRec)
        End Get
    End Property
    ''' <summary>
    ''' The setter writes into malTBO, which is the very array passed to SetArrTBO; it throws
    ''' NullReferenceException while malTBO is Nothing.
    ''' </summary>
    Public Overridable Property TBO(ByVal nRec As Integer) As Integer
        Get
            Return malTBO(nRec)
        End Get
        Set(ByVal Value As Integer)
            malTBO(nRec) = Value
        End Set
    End Property

    ''' <summary>
    ''' Average true range over the 14 bars ending at nRec.
    ''' </summary>
    Public Overridable ReadOnly Property ATR(ByVal nRec As Integer) As Single
        Get
            ' The 14-bar period is fixed here; ATREx takes any other length.
            Return ATREx(nRec, 14)
        End Get
    End Property
    ''' <summary>
    ''' Average true range over the lPeriods bars ending at nRec (fewer near the first bar); the
    ''' first bar's true range is its high minus its low.
    ''' </summary>
    Public Overridable ReadOnly Property ATREx(ByVal nRec As Integer, ByVal lPeriods As Integer) As Single
        Get
            Dim nFirst As Integer
            Dim n As Integer
            Dim dSum As Double
            Dim fRange As Single

            ' Out-of-range records and periods below 1 give 0 instead of an error, so a 0 result
            ' does not by itself mean the bars had no range.
            If nRec < 0 OrElse nRec >= mlNumRec OrElse lPeriods < 1 Then Return 0
            ' The window is clipped at the first bar: nRec 3 with lPeriods 14 gives nFirst 0 and
            ' averages 4 bars, not 14.
            nFirst = Math.Max(0, nRec - lPeriods + 1)
            For n = nFirst To nRec
                fRange = mafHigh(n) - mafLow(n)
                ' From the second bar on, the range widens to the gap from the previous close, and
                ' when n is nFirst above 0 that close belongs to the bar just outside the window.
                ' Example: high 12, low 11, previous close 9 gives max(1, 3, 2) = 3.
                If n > 0 Then
                    fRange = Math.Max(fRange, Math.Max(Math.Abs(mafHigh(n) - mafClose(n - 1)), Math.Abs(mafLow(n) - mafClose(n - 1))))
                End If
                ' Summed in Double and divided by the bars actually used: ranges 2 and 3 at nRec 1
                ' give 5 / 2 = 2.5.
                dSum += fRange
            Next
            Return CSng(dSum / (nRec - nFirst + 1))
        End Get
    End Property

    ''' <summary>
    ''' The bar holding dDate; a date between bars gives the earlier bar, a date before the first
    ''' bar -1. Dates within half a second are the same bar.
    ''' </summary>
    Public Overridable Function FindRecordByDate(ByVal dDate As Date) As Integer
        ' Half a second in days, the unit of OLE Automation dates: 0.5 / 86400.
        Const DATE_EPSILON As Double = 0.000005787037037037037
        Dim nLow As Integer = 0
        Dim nHigh As Integer = mlNumRec - 1
        Dim nMid As Integer
        Dim dValue As Double = dDate.ToOADate

        ' Binary search over records 0..NumRec-1; with NumRec 0 the loop is skipped and the result
        ' is -1.
        Do While nLow <= nHigh
            nMid = (nLow + nHigh) \ 2
            ' A match within the tolerance returns at once, so when several bars lie within half a
            ' second of dDate, whichever the search reaches first is returned.
            If Math.Abs(dValue - madDate(nMid).ToOADate) < DATE_EPSILON Then
                Return nMid
            ElseIf dValue < madDate(nMid).ToOADate Then
                nHigh = nMid - 1
            Else
                nLow = nMid + 1
            End If
        Loop
        ' After the loop nLow is the first record later than dDate, so nLow - 1 is the last
        ' earlier one. Example: dates 1, 2, 3 (days) and dDate 2.5: mid 1 is earlier, so nLow
        ' becomes 2; mid 2 is later, so nHigh becomes 1; the result is 1. A date after the last
        ' bar gives NumRec - 1.
        Return nLow - 1
    End Function

    ''' <summary>
    ''' The bar with this time boundary; between boundaries the earlier bar, before the first -1.
    ''' </summary>
    Public Overridable Function FindRecordByTBO(ByVal lTBO As Integer) As Integer
        Dim nLow As Integer = 0
        Dim nHigh As Integer = mlNumRec - 1
        Dim nMid As Integer

        ' Without a TBO array the result is -1, the same as for a value before the first bar, so
        ' callers cannot tell the two apart.
        If malTBO Is Nothing Then Return -1
        Do While nLow <= nHigh
            nMid = (nLow + nHigh) \ 2
            If malTBO(nMid) = lTBO Then
                Return nMid
            ElseIf lTBO < malTBO(nMid) Then
                nHigh = nMid - 1
            Else
                nLow = nMid + 1
            End If
        Loop
        ' Same rule as FindRecordByDate: the last record whose boundary is below lTBO, or -1.
        Return nLow - 1
    End Function

    Public Overridable Sub SetSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
        msSymbol = sSymbol
        msCountry = sCountry
        msExchange = sExchange
        mnSymbolType = nSymbolType
    End Sub

    ''' <summary>
    ''' The arrays are stored by reference, not copied, so the caller and this container share them
    ''' afterwards; lNumRec is taken as given and not checked against their lengths.
    ''' </summary>
    Public Overridable Sub SetPriceArr(ByVal lNumRec As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef adDate() As Date, ByRef afOpenInt() As Single)
        mafOpen = afOpen
        mafHigh = afHigh
        mafLow = afLow
        mafClose = afClose
        mafVolume = afVolume
        madDate = adDate
        mafOpenInt = afOpenInt
        ' Clearing the TBO array stops old boundaries from pairing with the new bars; call
        ' SetArrTBO after SetPriceArr, not before, or the boundaries are lost.
        malTBO = Nothing
        mlNumRec = lNumRec
    End Sub
    Public Overridable Sub SetArrTBO(ByRef alTBO() As Integer)
        malTBO = alTBO
    End Sub
    ''' <summary>
    ''' Changes only the count; raising it past the last written record exposes whatever the arrays
    ''' hold there.
    ''' </summary>
    Public Overridable Sub SetNumRec(ByVal lNumRec As Integer)
        mlNumRec = lNumRec
    End Sub
    ''' <summary>
    ''' Writes one bar's prices into the shared arrays; the date and TBO stay as they are (SetDate
    ''' sets the date) and NumRec does not change, so appending a bar also needs SetNumRec.
    ''' </summary>
    Public Overridable Sub SetPrice(ByVal nRec As Integer, ByVal fOpen As Single, ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single, ByVal fVolume As Single, ByVal fOpenInt As Single)
        mafOpen(nRec) = fOpen
        mafHigh(nRec) = fHigh
        mafLow(nRec) = fLow
        mafClose(nRec) = fClose
        mafVolume(nRec) = fVolume
        mafOpenInt(nRec) = fOpenInt
    End Sub
    Public Overridable Sub SetDate(ByVal nRec As Integer, ByRef dDate As Date)
        madDate(nRec) = dDate
    End Sub

    ''' <summary>
    ''' Another periodicity or symbol needs the data manager: the subclass supplies them.
    ''' </summary>
    Public MustOverride Function GetDP(ByVal nType As enuDPConfirmation, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As CNSDPBase
    Public MustOverride Function GetDPEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As CNSDPBase

#Region "   Implements INSDP"
    ''' <summary>
    ''' These INSDP members are Private and each calls the Overridable or MustOverride member of the
    ''' same name, so a subclass's overrides also answer callers that hold the container as INSDP.
    ''' </summary>
    Private ReadOnly Property INSDP_ArrOpen() As Single() Implements INSDP.ArrOpen
        Get
            Return ArrOpen()
        End Get
    End Property
    Private ReadOnly Property INSDP_ArrHigh() As Single() Implements INSDP.ArrHigh
        Get
            Return ArrHigh()
        End Get
    End Property
    Private ReadOnly Property INSDP_ArrLow() As Single() Implements INSDP.ArrLow
        Get
            Return ArrLow()
        End Get
    End Property
    Private ReadOnly Property INSDP_ArrClose() As Single() Implements INSDP.ArrClose
        Get
            Return ArrClose()
        End Get
    End Property
    Private ReadOnly Property INSDP_ArrVolume() As Single() Implements INSDP.ArrVolume
        Get
            Return ArrVolume()
        End Get
    End Property
    Private ReadOnly Property INSDP_ArrDate() As Date() Implements INSDP.ArrDate
        Get
            Return ArrDate()
        End Get
    End Property
    Private ReadOnly Property INSDP_ArrOpenInt() As Single() Implements INSDP.ArrOpenInt
        Get
            Return ArrOpenInt
        End Get
    End Property
    Private ReadOnly Property INSDP_High(ByVal lRec As Integer) As Single Implements INSDP.High
        Get
            Return High(lRec)
        End Get
    End Property
    Private ReadOnly Property INSDP_Low(ByVal lRec As Integer) As Single Implements INSDP.Low
        Get
            Return Low(lRec)
        End Get
    End Property
    Private ReadOnly Property INSDP_Close(ByVal lRec As Integer) As Single Implements INSDP.Close
        Get
            Return Close(lRec)
        End Get
    End Property
    Private ReadOnly Property INSDP_Volume(ByVal lRec As Integer) As Single Implements INSDP.Volume
        Get
            Return Volume(lRec)
        End Get
    End Property
    Private ReadOnly Property INSDP_Date(ByVal lRec As Integer) As Date Implements INSDP.Date
        Get
            Return [Date](lRec)
        End Get
    End Property
    Private ReadOnly Property INSDP_OpenInt(ByVal lRec As Integer) As Single Implements INSDP.OpenInt
        Get
            Return OpenInt(lRec)
        End Get
    End Property
    Private ReadOnly Property INSDP_ATR(ByVal lRec As Integer) As Single Implements INSDP.ATR
        Get
            Return ATR(lRec)
        End Get
    End Property
    Private ReadOnly Property INSDP_ATREx(ByVal lRec As Integer, ByVal lPeriods As Integer) As Single Implements INSDP.ATREx
        Get
            Return ATREx(lRec, lPeriods)
        End Get
    End Property
    ''' <summary>
    ''' GetDP and GetDPEx return CNSDPBase, which widens to INSDP because CNSDPBase implements it.
    ''' </summary>
    Private Function INSDP_GetDP(ByVal nType As enuDPConfirmation, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As INSDP Implements INSDP.GetDP
        Return GetDP(nType, nPeriodicity, nCompression)
    End Function
    Private Function INSDP_GetDPEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As INSDP Implements INSDP.GetDPEx
        Return GetDPEx(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression)
    End Function
    ''' <summary>
    ''' Only FindRecordByDate is forwarded in this region; FindRecordByTBO is reached through the
    ''' class itself.
    ''' </summary>
    Private Function INSDP_FindRecordByDate(ByVal dDate As Date) As Integer Implements INSDP.FindRecordByDate
        Return FindRecordByDate(dDate)
    End Function
    Private ReadOnly Property INSDP_Symbol() As String Implements INSDP.Symbol
        Get
            Return Symbol
        End Get
    End Property
    Private ReadOnly Property INSDP_Country() As String Implements INSDP.Country
        Get
            Return Country
        End Get
    End Property
    Private ReadOnly Property INSDP_Exchange() As String Implements INSDP.Exchange
        Get
            Return Exchange
        End Get
    End Property
    Private ReadOnly Property INSDP_SymbolType() As enuSymbolType Implements INSDP.SymbolType
        Get
            Return SymbolType
        End Get
    End Property
    Private ReadOnly Property INSDP_Periodicity() As enuPeriodicity Implements INSDP.Periodicity
        Get
            Return Periodicity
        End Get
    End Property
    Private ReadOnly Property INSDP_Compression() As Short Implements INSDP.Compression
        Get
            Return Compression
        End Get
    End Property
    Private ReadOnly Property INSDP_NumRec() As Integer Implements INSDP.NumRec
        Get
            Return NumRec
        End Get
    End Property
    Private ReadOnly Property INSDP_Open(ByVal lRec As Integer) As Single Implements INSDP.Open
        Get
            Return Open(lRec)
        End Get
    End Property
    Private ReadOnly Property INSDP_TickSize() As Double Implements INSDP.TickSize
        Get
            Return TickSize
        End Get
    End Property
#End Region
End Class
