' Holds one symbol's bar series as eight parallel arrays: open, high, low, close, volume, date,
' open interest and an integer time-boundary index (TBO). The series is exposed through the
' COTDPBase overrides as per-record getters and as cloned whole-array getters. Data arrives
' through AddBar, SetPriceArr, the setters, AddBarsToDP or ProcessTicks. AddBarsToDP, ProcessTicks
' and DeleteData then call ProcessDP themselves, which maps dates to TBOs through the trade-period
' object, removes zero-dated or out-of-order records, damps outlier prices and reruns the attached
' calculations in UpdateOrder. Initialize has to run first, because date/TBO conversion, tick
' handling and lookups of sibling series all go through the trade-period object and the DP manager
' it stores. Calculations sit in a SortedList keyed by UniqueID; GetDPCalculation creates them or
' reuses a cached one, and the first call after UpdateCOTData rebuilds instead of reusing.
Imports AlbeTix

Imports System.Runtime.InteropServices
''' <summary>
''' The two GUIDs are the COM class ID and interface ID that ComClass publishes; COM clients
''' registered against them stop binding if either is changed.
''' </summary>
<ComClass("835DF874-74DD-4A67-835A-C890F03CC27F", "B00D8327-E1D7-44C1-A408-1813BF3F6F19")> _
Public Class CDP
    Inherits AlbeTix.COTDPBase

    Implements System.IDisposable

    ''' <summary>
    ''' One second expressed as a fraction of a day (1/86400), the unit used by Date.ToOADate.
    ''' </summary>
    Private Const DATE_SECOND As Double = 1.1574074074074073E-05
    ''' <summary>
    ''' Half a second in day units. FindDateBinarySearch treats two dates closer than this as the
    ''' same record, so tiny floating-point differences from OADate conversion still match.
    ''' </summary>
    Private Const DATE_EPSILON As Double = 5.787037037037037E-06
    ''' <summary>
    ''' Outlier band width for FilterData and FilterTick. The band runs from the last bar's low
    ''' times (1 - 0.5) up to its high times (1 + 0.5); with high 100 and low 80 it is 40 to 150.
    ''' </summary>
    Private Const RANGELIMIT As Single = 0.5!

    ' **** MEMBER VARIABLES ****
    Private msSymbol As String
    ''' <summary>
    ''' Country and exchange are part of the series identity. GetDPEx and SetSymbol compare them
    ''' case-insensitively against incoming values.
    ''' </summary>
    Private msCountry As String
    Private msExchange As String

    ''' <summary>
    ''' Chooses where TickSize reads from: futures go to the trade-period object, other types use
    ''' mdTickSize.
    ''' </summary>
    Private mnSymbolType As enuSymbolType
    ''' <summary>
    ''' Tick size captured at Initialize; TickSize returns it for non-futures symbols.
    ''' </summary>
    Private mdTickSize As Double
    ''' <summary>
    ''' Free-form labels reached only through the Name and Group properties; Copy does not carry
    ''' them over.
    ''' </summary>
    Private msName As String
    Private msGroup As String

    ''' <summary>
    ''' Periodicity 0 makes Initialize register this object with its trade period, and changes how
    ''' SetSymbol refreshes it. AddBarsToDP and ProcessTicks do nothing when the value is -1 or 255.
    ''' </summary>
    Private mnPeriodicity As enuPeriodicity
    ''' <summary>
    ''' A compression of zero or less makes AddBarsToDP and ProcessTicks return without work. The
    ''' trade-period lookups also compare against it.
    ''' </summary>
    Private mnCompression As Short
    ' ** The TradePeriodPC holder.
    Private moTradePeriodPC As INSTradePeriodPC
    ' ** The DPMgr which creates us
    Private moDPMgr As IOTDPMgr
    ' ** The CCOTData which creates us
    Private moCOTCmdtyData As CCOTCommodityDataBase
    ''' <summary>
    ''' Seasonality source handed out by SeasonalityData and passed on to copies.
    ''' </summary>
    Private moSeasonalityData As CSeasonalityBase

    ''' <summary>
    ''' Shared by reference with any copy made by Copy.
    ''' </summary>
    Private moProfitData As IProfitData

    ''' <summary>
    ''' Capacity of the arrays allocated by AddBar for the first bar. Copy also passes it on.
    ''' </summary>
    Private mnInitialSize As Integer = 100
    ''' <summary>
    ''' Count of valid records. The arrays can be longer (AddBar reserves spare slots, AddBarsToDP
    ''' adopts caller arrays), so readers must stop at this count rather than at the array length.
    ''' </summary>
    Private mlNumRec As Integer

    ''' <summary>
    ''' Index i in all eight arrays describes the same bar. Every resize, shift, copy or removal in
    ''' this class has to move all eight together.
    ''' </summary>
    Private mafOpen() As Single
    Private mafHigh() As Single
    Private mafLow() As Single
    Private mafClose() As Single
    Private mafVolume() As Single
    ''' <summary>
    ''' Dates must stay strictly ascending within the valid records: FindDate binary-searches them
    ''' and ProcessDP's validation deletes any record not later than its predecessor.
    ''' </summary>
    Private madDate() As Date
    Private mafOpenInt() As Single
    ''' <summary>
    ''' TBOs come from the trade period's ValidateDate or from callers. FindTBO binary-searches
    ''' them, so they must ascend across the valid records.
    ''' </summary>
    Private malTBO() As Integer ' ** Time Boundary ***

    ' ** If True then some tick data has not been processed.
    Private mbDirty As Boolean
    ' ** Open interest array compacted by AdjustData while AddBarsToDP runs.
    Private mafAdjustOpenInt() As Single
    ''' <summary>
    ''' Set by UpdateCOTData. The next GetDPCalculation rebuilds its calculation even when a cached
    ''' one exists, then clears the flag.
    ''' </summary>
    Private mbCOTUpdate As Boolean

    ' ** The coll of Calculations
    Private mcolCalculations As New SortedList

    ''' <summary>
    ''' Stores the new COT data but recalculates nothing. Because any following GetDPCalculation
    ''' call clears the flag whatever its type, only the first calculation requested afterwards is
    ''' rebuilt against the new data.
    ''' </summary>
    Public Overrides Sub UpdateCOTData(ByVal oCOTData As CCOTCommodityDataBase)
        Dim sStackTrace As String = String.Empty

        ' Members wrapped in this pattern log and swallow any exception the filter accepts, then
        ' return their local's default value (Nothing, 0, False or the zero date). Exceptions the
        ' filter rejects propagate to the caller.
        Try
            moCOTCmdtyData = oCOTData
            mbCOTUpdate = True
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' With bLastBar False, appends a record holding date, TBO and prices. With bLastBar True,
    ''' overwrites the prices of the last record, but only if its TBO equals lTBO; its date is left
    ''' unchanged. This method does not run ProcessDP, set Dirty or update calculations.
    ''' </summary>
    Public Overrides Sub AddBar(ByVal dDate As Date, ByVal lTBO As Integer, ByVal fOpen As Single, _
        ByVal fHigh As Single, _
        ByVal fLow As Single, ByVal fClose As Single, ByVal fVolume As Single, ByVal fOpenInt As Single, _
        ByVal bLastBar As Boolean)

        Dim sStackTrace As String = String.Empty

        Try

            ' A missing TBO array, for example after SetPriceArr, is recreated zero-filled at the
            ' capacity of the date array. Without a date array it is created at the current count.
            If malTBO Is Nothing Then
                If madDate Is Nothing Then
                    ' With no records this is ReDim (-1), which creates an empty array.
                    ReDim malTBO(mlNumRec - 1)
                Else
                    ' After SetPriceArr the TBOs are Nothing; recreating them at the date array's
                    ' size keeps every index that the writes below can reach valid.
                    ReDim malTBO(UBound(madDate))
                End If
            End If

            If bLastBar Then
                ' An update of the last bar on an empty series has nothing to update.
                If mlNumRec = 0 Then Exit Sub

                ' An update whose TBO differs from the last record's is dropped silently; the
                ' caller has to append it with bLastBar False.
                If malTBO(mlNumRec - 1) <> lTBO Then Exit Sub
            Else
                If mlNumRec > 0 Then
                    ' UBound is capacity - 1, so growth happens when the count fills the arrays:
                    ' with capacity 100 and 100 records, 100 > 99 and the arrays grow to 132.
                    If mlNumRec > UBound(madDate) Then
                        Call ResizeArrays(True, mlNumRec + 32)
                    End If
                Else
                    ' The first bar allocates fresh arrays of InitialSize without Preserve, which
                    ' discards anything the arrays held before.
                    Call ResizeArrays(False, mnInitialSize)
                End If

                mlNumRec = mlNumRec + 1
                malTBO(mlNumRec - 1) = lTBO
                madDate(mlNumRec - 1) = dDate
            End If

            ' These writes serve both branches: the slot of the newly appended bar, or the
            ' existing last bar being updated in place.
            mafOpen(mlNumRec - 1) = fOpen
            mafHigh(mlNumRec - 1) = fHigh
            mafLow(mlNumRec - 1) = fLow
            mafClose(mlNumRec - 1) = fClose
            mafVolume(mlNumRec - 1) = fVolume
            mafOpenInt(mlNumRec - 1) = fOpenInt
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the calculation under its UniqueID and computes it over the whole series from record
    ''' 0. A duplicate UniqueID makes SortedList.Add throw, so the calculation is neither stored nor
    ''' computed.
    ''' </summary>
    Public Overrides Sub AddCalculation(ByVal oCalculation As CCalculationsBase)

        Dim sStackTrace As String = String.Empty

        Try
            mcolCalculations.Add(oCalculation.UniqueID, oCalculation)

            ' ** Calculate for entire DP
            oCalculation.Calculate(Me, 0)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a clone of the whole backing array, so callers cannot alter this series through it.
    ''' Its length can exceed NumRec when spare capacity is reserved, so callers must stop at
    ''' NumRec.
    ''' </summary>
    Public Overrides Function ArrClose() As Single()

        Dim sStackTrace As String = String.Empty
        Dim fArr() As Single

        Try
            If mafClose Is Nothing Then Return Nothing

            ' ** Ensure we return the data, not a reference to the data.
            fArr = CType(mafClose.Clone, Single())

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try

        Return fArr
    End Function

    ''' <summary>
    ''' Spare slots beyond NumRec in the cloned array hold the zero date.
    ''' </summary>
    Public Overrides Function ArrDate() As Date()

        Dim sStackTrace As String = String.Empty
        Dim dt() As Date
        Try

            If madDate Is Nothing Then Return Nothing

            dt = CType(madDate.Clone, Date())
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try

        Return dt
    End Function

    Public Overrides Function ArrHigh() As Single()

        Dim sStackTrace As String = String.Empty
        Dim fArr() As Single

        Try
            If mafHigh Is Nothing Then Return Nothing

            fArr = CType(mafHigh.Clone, Single())

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try

        Return fArr
    End Function

    Public Overrides Function ArrLow() As Single()

        Dim sStackTrace As String = String.Empty
        Dim fArr() As Single

        Try
            If mafLow Is Nothing Then Return Nothing

            fArr = CType(mafLow.Clone, Single())

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try

        Return fArr
    End Function

    Public Overrides Function ArrOpen() As Single()

        Dim sStackTrace As String = String.Empty
        Dim fArr() As Single

        Try
            If mafOpen Is Nothing Then Return Nothing

            fArr = CType(mafOpen.Clone, Single())

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try

        Return fArr
    End Function

    ''' <summary>
    ''' Returned as a clone like the other array getters; unused slots read as zero.
    ''' </summary>
    Public Overrides ReadOnly Property ArrOpenInt() As Single()
        Get
            Dim sStackTrace As String = String.Empty
            Dim fArr() As Single

            Try
                If mafOpenInt Is Nothing Then Return Nothing

                fArr = CType(mafOpenInt.Clone, Single())

            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
            End Try

            Return fArr
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing after SetPriceArr until AddBar, ProcessDP or SetArrTBO supplies a TBO array
    ''' again.
    ''' </summary>
    Public Overrides ReadOnly Property ArrTBO() As Integer()
        Get
            Dim sStackTrace As String = String.Empty
            Dim njArr() As Integer

            Try
                If malTBO Is Nothing Then Return Nothing

                njArr = CType(malTBO.Clone, Integer())

            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
            End Try

            Return njArr
        End Get
    End Property

    Public Overrides Function ArrVolume() As Single()

        Dim sStackTrace As String = String.Empty
        Dim fArr() As Single

        Try
            If mafVolume Is Nothing Then Return Nothing

            fArr = CType(mafVolume.Clone, Single())

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try

        Return fArr
    End Function

    ''' <summary>
    ''' Asks GetDPCalculation for the long-term volatility calculation with a 14-period parameter.
    ''' The first request creates and computes it over the whole series; later requests reuse the
    ''' cached instance. The value comes from output series 0 at record nRec.
    ''' </summary>
    Public Overrides ReadOnly Property ATR(ByVal nRec As Integer) As Single
        Get
            Dim sStackTrace As String = String.Empty
            Dim fATR As Single

            Try

                Dim oATRCalc As CCalculationsBase = GetDPCalculation(enuDPCalculationType.DPCALC_VOLATILITY, enuTerm.TERM_LONG, New Single() {14})

                fATR = oATRCalc.SingleData(0, nRec)
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
            End Try

            Return fATR
        End Get
    End Property

    ''' <summary>
    ''' Same as ATR but with the caller's period count, which is widened to Single for the parameter
    ''' array.
    ''' </summary>
    Public Overrides ReadOnly Property ATREx(ByVal nRec As Integer, ByVal lPeriods As Integer) As Single
        Get
            Dim sStackTrace As String = String.Empty
            Dim fATR As Single

            Try

                Dim oATRCalc As CCalculationsBase = GetDPCalculation(enuDPCalculationType.DPCALC_VOLATILITY, enuTerm.TERM_LONG, New Single() {lPeriods})

                fATR = oATRCalc.SingleData(0, nRec)

            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
            End Try

            Return fATR
        End Get
    End Property

    ''' <summary>
    ''' Looks up the key exactly as AddCalculation stored it, that is, the calculation's UniqueID.
    ''' </summary>
    Public Overrides Function CalculationExist(ByVal sIdentifier As String) As Boolean

        Dim sStackTrace As String = String.Empty
        Dim bExist As Boolean

        Try
            bExist = mcolCalculations.ContainsKey(sIdentifier)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try

        Return bExist
    End Function

    ''' <summary>
    ''' nRec is not checked against NumRec. An index inside the spare capacity returns whatever that
    ''' slot holds, and one beyond the array goes to the exception handler and returns 0.
    ''' </summary>
    Public Overrides ReadOnly Property Close(ByVal nRec As Integer) As Single
        Get
            Dim sStackTrace As String = String.Empty
            Dim fClose As Single

            Try
                fClose = mafClose(nRec)
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
            End Try

            Return fClose
        End Get
    End Property

    Public Overrides ReadOnly Property Compression() As Short
        Get
            Dim sStackTrace As String = String.Empty
            Dim nCompression As Short

            Try
                nCompression = mnCompression
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
            End Try

            Return nCompression
        End Get
    End Property

    ''' <summary>
    ''' For futures, the tick size is read from the trade-period object on each call, so later
    ''' changes to the symbol's definition show up here. Other types return the value given to
    ''' Initialize.
    ''' </summary>
    Public Overrides ReadOnly Property TickSize() As Double
        Get
            Dim sStackTrace As String = String.Empty
            Dim mdFoo As Double

            Try
                ' ** We query the TickSize directly in case the symbol has been updated
                ' ** Since this DP is created.
                If mnSymbolType = enuSymbolType.OT_FUTURES Then
                    mdFoo = moTradePeriodPC.TickSize
                Else
                    mdFoo = mdTickSize
                End If
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
            End Try

            Return mdFoo
        End Get
    End Property

    ''' <summary>
    ''' Read only when AddBar allocates for the first bar and when Copy builds its clone, so
    ''' changing it after data exists has no effect until the series is emptied.
    ''' </summary>
    Public Overrides Property InitialSize() As Integer
        Get
            Dim sStackTrace As String = String.Empty
            Dim lSize As Integer

            Try
                lSize = mnInitialSize
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
            End Try

            Return lSize
        End Get
        Set(ByVal Value As Integer)
            mnInitialSize = Value
        End Set
    End Property

    ''' <summary>
    ''' Converts a date to a TBO, treating a periodicity of -1 or 255 as this series' own
    ''' periodicity. The compression argument is used as given. If the resulting pair equals this
    ''' series' trade period, that object converts directly; otherwise the manager supplies the
    ''' trade period for the same symbol, country and exchange at the requested pair. For example,
    ''' asking for compression 5 on a compression-1 series goes through the manager.
    ''' </summary>
    Public Overrides Function ConvertDateToTBO(ByVal dDate As Date, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer

        Dim sStackTrace As String = String.Empty
        Dim lTBO As Integer

        Try
            If nPeriodicity = -1 Or nPeriodicity = 255 Then
                nPeriodicity = mnPeriodicity
            End If

            ' ** If Periodicities/Compressions are the same,PCs will be identical.
            With moTradePeriodPC
                If .Periodicity = nPeriodicity And .Compression = nCompression Then
                    lTBO = moTradePeriodPC.ConvertDateToTBO(dDate)
                Else
                    lTBO = moDPMgr.GetTradePeriod(.Symbol, .Country, .Exchange, nPeriodicity, nCompression).ConvertDateToTBO(dDate)
                End If
            End With
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try

        Return lTBO
    End Function

    ''' <summary>
    ''' Inverse of ConvertDateToTBO, with the same defaulting of periodicity and the same choice
    ''' between this series' own trade period and one supplied by the manager.
    ''' </summary>
    Public Overrides Function ConvertTBOToDate(ByVal lTBO As Integer, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Date

        Dim sStackTrace As String = String.Empty
        Dim dDate As Date

        Try
            If nPeriodicity = -1 Or nPeriodicity = 255 Then
                nPeriodicity = mnPeriodicity
            End If

            ' ** If Periodicities/Compressions are the same, PCs will be identical.
            With moTradePeriodPC
                If .Periodicity = nPeriodicity And .Compression = nCompression Then
                    dDate = moTradePeriodPC.ConvertTBOToDate(lTBO)
                Else
                    dDate = moDPMgr.GetTradePeriod(.Symbol, .Country, .Exchange, nPeriodicity, nCompression).ConvertTBOToDate(lTBO)
                End If
            End With
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try

        Return dDate
    End Function

    ''' <summary>
    ''' Returns this series' own trade-period object when the pair matches; otherwise the manager
    ''' supplies one for the same symbol at the requested pair.
    ''' </summary>
    Public Overrides ReadOnly Property TradePeriod(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As INSTradePeriodPC
        Get
            Dim sStackTrace As String = String.Empty
            Dim oTradePeriod As INSTradePeriodPC

            Try
                ' ** If Periodicities/Compressions are the same, PCs will be identical.
                With moTradePeriodPC
                    If .Periodicity = nPeriodicity And .Compression = nCompression Then
                        Return moTradePeriodPC
                    Else
                        oTradePeriod = moDPMgr.GetTradePeriod(.Symbol, .Country, .Exchange, nPeriodicity, nCompression)
                    End If
                End With
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
            End Try

            Return oTradePeriod
        End Get
    End Property

    Public Overrides ReadOnly Property Country() As String
        Get
            Dim sStackTrace As String = String.Empty
            Dim sCountry As String

            Try
                sCountry = msCountry
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
            End Try

            Return sCountry
        End Get
    End Property

    ''' <summary>
    ''' Bracketed because Date is a Visual Basic keyword. No bounds check against NumRec is made.
    ''' </summary>
    Public Overrides ReadOnly Property [Date](ByVal nRec As Integer) As Date
        Get
            Dim sStackTrace As String = String.Empty
            Dim dDate As Date

            Try
                dDate = madDate(nRec)
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
            End Try

            Return dDate
        End Get
    End Property

    ''' <summary>
    ''' Set by every mutator and cleared by ProcessDP.
    ''' </summary>
    Public Overrides ReadOnly Property Dirty() As Boolean
        Get
            ' Here Dirty is set by SetArrTBO, SetDate, SetPrice, SetPriceArr, the TBO setter and
            ' ProcessTicks; AddBar and AddBarsToDP do not set it.
            Dim sStackTrace As String = String.Empty
            Dim bDirty As Boolean

            Try
                bDirty = mbDirty
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
            End Try

            Return bDirty
        End Get
    End Property

    Public Overrides ReadOnly Property Exchange() As String
        Get
            Dim sStackTrace As String = String.Empty
            Dim sExchange As String

            Try
                sExchange = msExchange
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
            End Try

            Return sExchange
        End Get
    End Property

    ''' <summary>
    ''' Returns the index of the record whose date matches within half a second or, with no match,
    ''' the index of the last earlier record (-1 if dDate precedes them all). With dates Jan 1, Jan
    ''' 2, Jan 4, searching Jan 3 returns 1.
    ''' </summary>
    Public Overrides Function FindRecordByDate(ByVal dDate As Date) As Integer

        Dim sStackTrace As String = String.Empty
        Dim nIndex As Integer

        Try
            If mlNumRec > 1 Then
            End If

            nIndex = FindDate(dDate, False)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try

        Return nIndex
    End Function

    ''' <summary>
    ''' Returns the index of the matching TBO or, with no match, the index of the last lower TBO (-1
    ''' if lTBO is below all of them).
    ''' </summary>
    Public Overrides Function FindRecordByTBO(ByVal lTBO As Integer) As Integer

        Dim sStackTrace As String = String.Empty
        Dim nIndex As Integer
        Try
            nIndex = FindTBO(lTBO, False)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try

        Return nIndex
    End Function

    ''' <summary>
    ''' The non-generic SortedList returns Nothing for a missing key, so an unknown identifier
    ''' yields Nothing rather than an error.
    ''' </summary>
    Public Overrides Function GetCalculation(ByVal sIdentifier As String) As CCalculationsBase

        Dim sStackTrace As String = String.Empty
        Dim oCalc As CCalculationsBase

        Try
            oCalc = CType(mcolCalculations.Item(sIdentifier), CCalculationsBase)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try

        Return oCalc
    End Function

    ''' <summary>
    ''' The manager names the confirming symbol for this series and nType through
    ''' GetConfirmingSymbolOT. An empty or Nothing symbol (Len gives 0 for both) means there is no
    ''' confirming series, and Nothing is returned.
    ''' </summary>
    Public Overrides Function GetDP(ByVal nType As enuDPConfirmation, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As CNSDPBase

        Dim sStackTrace As String = String.Empty
        Dim oDP As CNSDPBase
        Dim nSymbolType As enuSymbolType
        Dim sSymbol As String
        Dim sCountry As String
        Dim sExchange As String

        Try
            ' ** First get the details of the DP we are looking for.
            Call GetConfirmingSymbolOT(nType, sSymbol, sCountry, sExchange, nSymbolType)
            If Len(sSymbol) > 0 Then
                oDP = GetDPEx(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression)
            Else
                oDP = Nothing
            End If
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try

        Return oDP
    End Function

    ''' <summary>
    ''' Builds a fresh calculation of the requested type and sets its term and parameters. Its
    ''' UniqueID then serves as the cache key. A cached entry is returned and the fresh object
    ''' dropped unless a COT update is pending; in that case the old entry is replaced and the fresh
    ''' one is computed through AddCalculation. An unknown type logs and returns Nothing, and Exit
    ''' Function then skips the reset below, so a pending COT flag stays set.
    ''' </summary>
    Public Overrides Function GetDPCalculation(ByVal nType As enuDPCalculationType, ByVal nTerm As enuTerm, ByRef afParam() As Single) As CCalculationsBase

        Dim sStackTrace As String = String.Empty
        Dim oCalc As CCalculationsBase
        Dim i As Integer

        Try
            Select Case nType
                Case enuDPCalculationType.DPCALC_VOLATILITY
                    oCalc = New OTIndi2008.CCalc_DPVolatility
                Case enuDPCalculationType.DPCALC_TRENDLINES
                    oCalc = New OTIndi2008.CCalc_DPTrendLines
                Case enuDPCalculationType.DPCALC_ZIGZAGS
                    oCalc = New OTIndi2008.CCalc_DPZigZags
                Case enuDPCalculationType.DPCALC_SIMPLEMOVAVG
                    oCalc = New OTIndi2008.CCalc_SimpleMovAvg
                Case enuDPCalculationType.DPCALC_MEDIAN
                    oCalc = New OTIndi2008.CCalc_DPMedian
                Case enuDPCalculationType.DPCALC_COTDATA
                    oCalc = New OTIndi2008.CCalc_DPCOTData
                Case enuDPCalculationType.DPCALC_POINTANDFIGURE
                    oCalc = New OTIndi2008.CCalc_PointAndFigure
                Case enuDPCalculationType.DPCALC_SWING_LEVELS
                    oCalc = New OTIndi2008.CCalc_DPSWLevels
                Case enuDPCalculationType.DPCALC_EQUITY_CURVE
                    oCalc = New OTIndi2008.CCalc_EquityCurve
                Case enuDPCalculationType.DPCALC_SEASONALITY
                    oCalc = New OTIndi2008.CCalc_SeasonalityModule
                Case Else
                    Log("GetDPCalculation: Unknown calculation type: " & nType)
                    oCalc = Nothing
                    Exit Function
            End Select

            oCalc.Term = nTerm
            ' afParam must hold at least NumParameters values. A shorter array makes GetValue
            ' throw, and the uncached, uncomputed object is then returned after logging.
            For i = 0 To oCalc.NumParameters - 1
                oCalc.ParameterValue(i) = CType(afParam.GetValue(i), Single)
            Next i

            ' The key is read after Term and the parameters are assigned, so whatever of them the
            ' calculation folds into its UniqueID takes part in the lookup.
            Dim sUFID As String = oCalc.UniqueID

            If mcolCalculations.ContainsKey(sUFID) AndAlso Not mbCOTUpdate Then
                Return CType(mcolCalculations.Item(sUFID), CCalculationsBase)
            Else
                ' Removing the stale entry first keeps SortedList.Add in AddCalculation from
                ' throwing on a duplicate key.
                If mbCOTUpdate AndAlso mcolCalculations.ContainsKey(sUFID) Then
                    mcolCalculations.Remove(sUFID)
                End If
                AddCalculation(oCalc)
            End If

            ' ** Reset
            mbCOTUpdate = False

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try

        Return oCalc
    End Function

    ''' <summary>
    ''' bAlreadyCreated is True when the requested symbol, country and exchange equal this series'
    ''' own (ignoring case) and the symbol type matches. Periodicity and compression do not enter
    ''' into it. The manager receives this series' identity as oKey together with the request.
    ''' </summary>
    Public Overrides Function GetDPEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As CNSDPBase

        Dim sStackTrace As String = String.Empty
        Dim oDP As CNSDPBase
        Dim bAlreadyCreated As Boolean

        Try
            bAlreadyCreated = (StrComp(sSymbol, msSymbol, CompareMethod.Text) = 0) And _
                        (StrComp(sCountry, msCountry, CompareMethod.Text) = 0) And _
                        (StrComp(sExchange, msExchange, CompareMethod.Text) = 0) And _
                        (nSymbolType = mnSymbolType)

            ' Filled with this series' own identity, not the requested one.
            Dim oKey As tSymbol
            oKey.sSymbol = msSymbol
            oKey.sCountry = msCountry
            oKey.sExchange = msExchange
            oKey.nSymbolType = mnSymbolType

            oDP = CType(moDPMgr.GetDPEx(sSymbol, sCountry, sExchange, nSymbolType, oKey, nPeriodicity, nCompression, bAlreadyCreated), CNSDPBase)

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try

        Return oDP
    End Function

    ''' <summary>
    ''' Like the other per-record getters, returns the raw slot with no check against NumRec.
    ''' </summary>
    Public Overrides ReadOnly Property High(ByVal nRec As Integer) As Single
        Get
            Dim sStackTrace As String = String.Empty
            Dim fHigh As Single

            Try
                fHigh = mafHigh(nRec)
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
            End Try

            Return fHigh
        End Get
    End Property

    ''' <summary>
    ''' Stores identity and collaborators and allocates no data. The trade-period object and the
    ''' manager must be non-null for later conversions, tick handling and sibling lookups. With
    ''' periodicity 0 this object registers itself with its trade period through SetDP.
    ''' </summary>
    Public Overrides Sub Initialize(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal dTickSize As Double, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oTradePeriod As INSTradePeriodPC, ByVal oDPMgr As IOTDPMgr, ByVal oCOTCmdtyData As CCOTCommodityDataBase, ByVal oSeasonalityData As CSeasonalityBase)

        Dim sStackTrace As String = String.Empty

        Try
            msSymbol = sSymbol
            msCountry = sCountry
            msExchange = sExchange
            mnSymbolType = nSymbolType
            mdTickSize = dTickSize
            mnPeriodicity = nPeriodicity
            mnCompression = nCompression
            moTradePeriodPC = oTradePeriod
            If nPeriodicity = 0 Then moTradePeriodPC.SetDP(Me)

            moDPMgr = oDPMgr
            moCOTCmdtyData = oCOTCmdtyData
            moSeasonalityData = oSeasonalityData
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try
    End Sub

    Public Overrides ReadOnly Property Low(ByVal nRec As Integer) As Single
        Get
            Dim sStackTrace As String = String.Empty
            Dim fLow As Single

            Try
                fLow = mafLow(nRec)
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
            End Try

            Return fLow
        End Get
    End Property

    ''' <summary>
    ''' The valid-record count, which can be smaller than the length of the arrays.
    ''' </summary>
    Public Overrides ReadOnly Property NumRec() As Integer
        Get
            Dim sStackTrace As String = String.Empty
            Dim lNumRec As Integer

            Try
                lNumRec = mlNumRec
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
            End Try

            Return lNumRec
        End Get
    End Property

    Public Overrides ReadOnly Property Open(ByVal nRec As Integer) As Single
        Get
            Dim sStackTrace As String = String.Empty
            Dim fOpen As Single

            Try
                fOpen = mafOpen(nRec)
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
            End Try

            Return fOpen
        End Get
    End Property

    Public Overrides ReadOnly Property OpenInt(ByVal nRec As Integer) As Single
        Get
            Dim sStackTrace As String = String.Empty
            Dim fOpenInt As Single

            Try
                fOpenInt = mafOpenInt(nRec)
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
            End Try

            Return fOpenInt
        End Get
    End Property

    ' ** This is only used for the Strategy selected in the ChartEditor.
    Public Overrides Property ProfitData() As IProfitData
        Get
            Dim sStackTrace As String = String.Empty
            Dim oData As IProfitData

            Try
                oData = moProfitData
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
            End Try

            Return oData
        End Get
        Set(ByVal Value As IProfitData)
            moProfitData = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the stored periodicity; the conversion methods fall back to it when given -1 or 255.
    ''' </summary>
    Public Overrides ReadOnly Property Periodicity() As enuPeriodicity
        Get
            Dim sStackTrace As String = String.Empty
            Dim nPeriodicity As enuPeriodicity

            Try
                nPeriodicity = mnPeriodicity
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
            End Try

            Return nPeriodicity
        End Get
    End Property

    ''' <summary>
    ''' Steps, in order: clear Dirty; clamp the start to 0; make sure a TBO array exists; optionally
    ''' recompute dates and TBOs from lStartRec; optionally remove zero-dated and non-ascending
    ''' records, damp outliers and trim the arrays to the count; finally rerun the calculations from
    ''' lStartRec.
    ''' </summary>
    Public Overrides Sub ProcessDP(ByVal bCalcTBO As Boolean, ByVal bValidate As Boolean, ByVal lStartRec As Integer, ByVal bTraceData As Boolean)

        Dim sStackTrace As String = String.Empty
        Dim dDate As Date
        Dim lTBO As Integer
        Dim i As Integer
        Dim j As Integer

        Try
            ' ProcessDP processes the pending data, so the flag is cleared here.
            mbDirty = False

            If lStartRec < 0 Then lStartRec = 0

            ' ** Make sure that the ATrayTBOs is sized appropriately.
            If malTBO Is Nothing Then
                ' Sized to the count, so any spare capacity of the other arrays has no TBO slot
                ' until the next resize.
                ReDim malTBO(mlNumRec - 1)
            End If

            If bCalcTBO Then
                ' ** Calculate the new TBOs and date values.
                For i = lStartRec To mlNumRec - 1
                    ' ValidateDate hands back the normalised date and its TBO through its ByRef
                    ' arguments.
                    If Not moTradePeriodPC.ValidateDate(madDate(i), dDate, lTBO) Then
                        ' ** Refers to situation when a Bar/Entry is added that is a duplicate/out-of-session entry
                        ' ** or received after 5pm for which there is no bar.
                        If bTraceData Then
                            Log("ProcessDP: " & msSymbol & Format(mnPeriodicity) & "/" & Format(mnCompression) & ", Received out of session/invalid date (" & Format(madDate(i)) & ")")
                        End If
                        ' ** Because bar is bogus as it will overwrite a supplied value.
                        bValidate = True
                        ' The zero date marks the record for deletion by the validation pass
                        ' below. Validation is forced on so that the record does not survive with
                        ' a bogus date.
                        madDate(i) = #12:00:00 AM#
                    Else
                        madDate(i) = dDate
                        malTBO(i) = lTBO
                    End If
                Next i
            End If

            If bValidate Then
                ' When lStartRec is 0, this strips zero-dated records from the head one at a time,
                ' shifting the rest down: dates [0, 0, D1, D2] become [D1, D2]. The loop stops
                ' once the count falls to lStartRec.
                While mlNumRec > lStartRec
                    If madDate(0) <> #12:00:00 AM# Then Exit While
                    For i = lStartRec To mlNumRec - 2
                        madDate(i) = madDate(i + 1) ' Or whichever date to be considered correct.
                        mafOpen(i) = mafOpen(i + 1)
                        mafHigh(i) = mafHigh(i + 1)
                        mafLow(i) = mafLow(i + 1)
                        mafClose(i) = mafClose(i + 1)
                        mafVolume(i) = mafVolume(i + 1)
                        malTBO(i) = malTBO(i + 1)
                        mafOpenInt(i) = mafOpenInt(i + 1)
                    Next i
                    mlNumRec = mlNumRec - 1
                End While

                ' Record 0 has no predecessor, so the scan starts at 1 at the earliest. Any record
                ' whose date is not strictly later than the previous one is deleted: [D1, D3, D2,
                ' D4] becomes [D1, D3, D4]. A zero date compares lower than any real date, so
                ' zero-dated records in the middle are removed here as well.
                i = CType(IIf(lStartRec > 0, lStartRec, 1), Integer)
                While i < mlNumRec
                    If madDate(i) <= madDate(i - 1) Then
                        For j = i To mlNumRec - 2
                            madDate(j) = madDate(j + 1) ' Or whichever date to be considered correct.
                            mafOpen(j) = mafOpen(j + 1)
                            mafHigh(j) = mafHigh(j + 1)
                            mafLow(j) = mafLow(j + 1)
                            mafClose(j) = mafClose(j + 1)
                            mafVolume(j) = mafVolume(j + 1)
                            malTBO(j) = malTBO(j + 1)
                            mafOpenInt(j) = mafOpenInt(j + 1)
                        Next j
                        mlNumRec = mlNumRec - 1
                        ' Stepping back before the increment re-tests the same index, which now
                        ' holds the record shifted in from above.
                        i = i - 1
                    End If
                    i = i + 1
                End While

                ' After filtering, the arrays are trimmed to exactly the count, which drops any
                ' spare capacity. A count of 0 takes ResizeArrays' non-preserve branch and leaves
                ' empty arrays.
                Call FilterData(lStartRec)
                ResizeArrays(True, mlNumRec)
            End If

            ' Runs whether or not validation ran, so the calculations see the current records from
            ' lStartRec onward.
            Call UpdateCalculations(lStartRec)

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' Copies all valid records through the counted overload.
    ''' </summary>
    Public Overloads Function Copy() As AlbeTix.IOTDP
        Dim sStackTrace As String = String.Empty
        Dim oDP As AlbeTix.IOTDP
        Try

            oDP = Copy(mlNumRec)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try
        Return oDP
    End Function

    ''' <summary>
    ''' The new object gets this series' identity and shares its trade-period, manager, COT,
    ''' seasonality and profit objects by reference; only the price arrays are fresh. nNumRec is
    ''' capped at the current count, and the leading records are copied.
    ''' </summary>
    Public Overrides Function Copy(ByVal nNumRec As Integer) As AlbeTix.IOTDP
        Dim sStackTrace As String = String.Empty
        Dim oDP As AlbeTix.IOTDP

        Try
            Dim i As Integer
            Dim oCopy As CDP
            Dim adDates() As Date
            Dim afOpen() As Single, afHigh() As Single, afLow() As Single, afClose() As Single, afVolume() As Single, afOpenInt() As Single
            Dim alTBOs() As Integer

            ' The copy starts with an empty calculation collection, so its UpdateCalculations call
            ' below has nothing to run until calculations are added to it.
            oCopy = New CDP
            Call oCopy.Initialize(msSymbol, msCountry, msExchange, mnSymbolType, mdTickSize, _
                                  mnPeriodicity, mnCompression, moTradePeriodPC, moDPMgr, moCOTCmdtyData, moSeasonalityData)
            oCopy.InitialSize = mnInitialSize

            oCopy.ProfitData = moProfitData

            If nNumRec > mlNumRec Then nNumRec = mlNumRec
            ReDim adDates(nNumRec - 1)
            ReDim alTBOs(nNumRec - 1)
            ReDim afOpen(nNumRec - 1), afHigh(nNumRec - 1), afLow(nNumRec - 1), afClose(nNumRec - 1), afVolume(nNumRec - 1), afOpenInt(nNumRec - 1)

            For i = 0 To nNumRec - 1
                adDates(i) = madDate(i)
                alTBOs(i) = malTBO(i)
                afOpen(i) = mafOpen(i)
                afHigh(i) = mafHigh(i)
                afLow(i) = mafLow(i)
                afClose(i) = mafClose(i)
                afVolume(i) = mafVolume(i)
                afOpenInt(i) = mafOpenInt(i)
            Next i

            ' SetPriceArr clears the TBO array, so SetArrTBO has to follow it and not precede it.
            Call oCopy.SetPriceArr(nNumRec, afOpen, afHigh, afLow, afClose, afVolume, adDates, afOpenInt)
            Call oCopy.SetArrTBO(alTBOs)

            ' ** Now setup the calculations.
            Call oCopy.UpdateCalculations(0)
            oDP = oCopy
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try

        Return oDP
    End Function

    Public Overrides Function COTCmdtyData() As AlbeTix.CCOTCommodityDataBase
        Dim sStackTrace As String = String.Empty
        Dim oCmdtyData As CCOTCommodityDataBase
        Try

            oCmdtyData = moCOTCmdtyData
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try
        Return oCmdtyData
    End Function

    ''' <summary>
    ''' SortedList.Remove ignores a key that is not present. The removed calculation is not disposed
    ''' here.
    ''' </summary>
    Public Overrides Sub RemoveCalculation(ByVal oCalculation As CCalculationsBase)

        Dim sStackTrace As String = String.Empty

        Try
            mcolCalculations.Remove(oCalculation.UniqueID)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try
    End Sub

    Public Overrides Function SeasonalityData() As CSeasonalityBase
        Dim sStackTrace As String = String.Empty
        Dim oData As CSeasonalityBase
        Try
            oData = moSeasonalityData
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try

        Return oData
    End Function

    ''' <summary>
    ''' Keeps the caller's array itself, not a copy, so later writes by the caller change this
    ''' series' TBOs.
    ''' </summary>
    Public Overrides Sub SetArrTBO(ByRef alTBO() As Integer)

        Dim sStackTrace As String = String.Empty

        Try
            malTBO = alTBO
            mbDirty = True
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' No ordering check is made; a date that breaks the ascending order is removed by the next
    ''' ProcessDP run with validation.
    ''' </summary>
    Public Overrides Sub SetDate(ByVal nRec As Integer, ByRef dDate As Date)

        Dim sStackTrace As String = String.Empty

        Try
            madDate(nRec) = dDate
            mbDirty = True
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' Resizes every array to exactly lNumRec, keeping existing values. Growing adds records with
    ''' zero prices and the zero date, and those count as valid. A value of 0 leaves empty arrays.
    ''' </summary>
    Public Overrides Sub SetNumRec(ByVal lNumRec As Integer)

        Dim sStackTrace As String = String.Empty

        Try
            If lNumRec < mlNumRec Then
                mlNumRec = lNumRec
            End If
            ResizeArrays(True, lNumRec)
            mlNumRec = lNumRec
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' Writes prices only; the date and TBO of the record are unchanged.
    ''' </summary>
    Public Overrides Sub SetPrice(ByVal nRec As Integer, ByVal fOpen As Single, ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single, ByVal fVolume As Single, ByVal fOpenInt As Single)

        Dim sStackTrace As String = String.Empty

        Try
            mafOpenInt(nRec) = fOpenInt
            mafHigh(nRec) = fHigh
            mafOpen(nRec) = fOpen
            mafLow(nRec) = fLow
            mafClose(nRec) = fClose
            mafVolume(nRec) = fVolume
            mbDirty = True
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' Adopts the caller's arrays by reference and discards the TBOs, which have to be supplied
    ''' again through SetArrTBO, AddBar or ProcessDP. The Nothing check runs after the fields are
    ''' assigned, so when it throws, the Nothing arrays stay in place with the new count and the
    ''' exception is logged by the handler.
    ''' </summary>
    Public Overrides Sub SetPriceArr(ByVal lNumRec As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef adDate() As Date, ByRef afOpenInt() As Single)

        Dim sStackTrace As String = String.Empty

        Try
            If lNumRec < mlNumRec Then
                mlNumRec = lNumRec
            End If

            mafClose = afClose
            mafOpen = afOpen
            mafHigh = afHigh
            mafLow = afLow
            mafVolume = afVolume
            madDate = adDate
            mafOpenInt = afOpenInt
            malTBO = Nothing
            mlNumRec = lNumRec
            mbDirty = True
            If lNumRec > 0 Then
                If mafOpen Is Nothing Or mafHigh Is Nothing Or mafLow Is Nothing Or _
                    mafClose Is Nothing Or mafVolume Is Nothing _
                    Or madDate Is Nothing Or mafOpenInt Is Nothing Then
                    Throw New ArgumentException("SetPriceArr: arrays cannot be Nothing!")
                End If
            End If

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try
    End Sub

    Public Overrides ReadOnly Property Symbol() As String
        Get
            Dim sStackTrace As String = String.Empty
            Dim sSymbol As String

            Try
                sSymbol = msSymbol
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
            End Try

            Return sSymbol
        End Get
    End Property

    Public Overrides ReadOnly Property SymbolType() As enuSymbolType
        Get
            Dim sStackTrace As String = String.Empty
            Dim nSymbolType As enuSymbolType

            Try
                nSymbolType = mnSymbolType
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
            End Try

            Return nSymbolType
        End Get
    End Property

    ''' <summary>
    ''' The setter has no exception handler, so an index outside the TBO array throws to the caller.
    ''' </summary>
    Public Overrides Property TBO(ByVal nRec As Integer) As Integer
        Get
            Dim sStackTrace As String = String.Empty
            Dim lTBO As Integer

            Try
                lTBO = malTBO(nRec)
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
            End Try

            Return lTBO
        End Get
        Set(ByVal Value As Integer)
            malTBO(nRec) = Value
            mbDirty = True
        End Set
    End Property

    Public Overrides ReadOnly Property TradePeriodPC() As INSTradePeriodPC
        Get
            Dim sStackTrace As String = String.Empty
            Dim oTradePeriod As INSTradePeriodPC

            Try
                oTradePeriod = moTradePeriodPC
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
            End Try

            Return oTradePeriod
        End Get
    End Property

    ''' <summary>
    ''' Reruns every stored calculation from lStartRec, ordered by a key of UpdateOrder, an
    ''' underscore, then UniqueID. The UniqueID suffix keeps keys distinct when orders tie. The key
    ''' is a string, so orders compare as text: "10_..." sorts before "2_...".
    ''' </summary>
    Public Overrides Sub UpdateCalculations(ByVal lStartRec As Integer)

        Dim sStackTrace As String = String.Empty

        Dim oCalc As CCalculationsBase
        Dim suSortedColl As SortedList
        Dim lIndex As Integer

        Try
            ' ** Build a SortedCollection keyed on UpdateOrder, to signure the Calculate functions
            ' ** are called in the correct order.
            suSortedColl = New SortedList
            For lIndex = 0 To mcolCalculations.Count - 1
                oCalc = CType(mcolCalculations.GetByIndex(lIndex), CCalculationsBase)
                suSortedColl.Add(oCalc.UpdateOrder & "_" & oCalc.UniqueID, oCalc)
            Next lIndex
            For Each oCalc In suSortedColl.Values
                Call oCalc.Calculate(Me, lStartRec)
            Next
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try
    End Sub

    Public Overrides ReadOnly Property Volume(ByVal nRec As Integer) As Single
        Get
            Dim sStackTrace As String = String.Empty
            Dim fVolume As Single

            Try
                fVolume = mafVolume(nRec)
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
            End Try

            Return fVolume
        End Get
    End Property

    ''' <summary>
    ''' The manager resolves the symbol object from this series.
    ''' </summary>
    Public Overrides Function GetSymbolObject() As INSSymbol
        Dim sStackTrace As String = String.Empty
        Dim oSym As INSSymbol

        Try

            oSym = moDPMgr.GetSymbolObject(Me)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try
        Return oSym
    End Function

    ''' <summary>
    ''' Replaces the trade-period object when there is none yet, when country or exchange change
    ''' (ignoring case), or, at periodicity 0, when the symbol changes. A symbol change at other
    ''' periodicities keeps the current trade period. Stored bars and calculations are not touched.
    ''' </summary>
    Public Overrides Sub SetSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
        Dim sStackTrace As String = String.Empty

        Try
            ' If this is a Tick entity then this is basically a Renko blok.
            If moTradePeriodPC Is Nothing OrElse _
                String.Compare(sCountry, msCountry, True) <> 0 OrElse _
                String.Compare(sExchange, msExchange, True) <> 0 OrElse _
                (mnPeriodicity = 0 AndAlso String.Compare(sSymbol, msSymbol, True) <> 0) Then
                moTradePeriodPC = moDPMgr.GetTradePeriod(sSymbol, sCountry, sExchange, mnPeriodicity, mnCompression)
            End If
            msSymbol = sSymbol
            msCountry = sCountry
            msExchange = sExchange
            mnSymbolType = nSymbolType
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try
    End Sub

    Public Overrides Function GetDPMgr() As AlbeTix.IOTDPMgr
        Dim sStackTrace As String = String.Empty
        Dim oDPMgr As IOTDPMgr
        Try

            oDPMgr = moDPMgr
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try
        Return oDPMgr
    End Function

    ''' <summary>
    ''' Returns the zigzag pivot index seen at the bar for dMarketDate: series 0 for a low, series 1
    ''' for a high, otherwise the larger of the two. A date between bars resolves to the earlier bar
    ''' through FindRecordByDate. An empty series or a date before the first bar gives -1.
    ''' </summary>
    Public Overrides Function GetPivotPointForDate(ByVal dMarketDate As Date, ByVal nPivotPointType As enuPivotPointType) As Integer

        Dim sStackTrace As String = String.Empty
        Dim nIndex As Integer

        Try
            Dim oZZ As CCalculationsBase
            Dim afParam() As Single = New Single() {0.0!}
            Dim lnumrec As Integer

            ' ** Get the index for the bar.
            If mlNumRec = 0 Then
                Return -1
            ElseIf madDate(mlNumRec - 1).CompareTo(dMarketDate) = 0 Then
                nIndex = mlNumRec - 1
            Else
                nIndex = FindRecordByDate(dMarketDate)
            End If

            If nIndex < 0 Then
                Return -1
            End If

            ' ** Get the ZigZag Calculation
            If nIndex = mlNumRec - 1 Then
                ' For the last bar, the cached long-term zigzag with parameter 0 already covers
                ' the whole series.
                oZZ = GetDPCalculation(enuDPCalculationType.DPCALC_ZIGZAGS, enuTerm.TERM_LONG, afParam)
            Else
                ' For an earlier bar, a temporary zigzag is computed with the count cut to nIndex
                ' + 1, so it sees only history up to that bar; with 100 bars and nIndex 40 it runs
                ' over 41. Finally restores the count even if Calculate throws.
                oZZ = New OTIndi2008.CCalc_DPZigZags
                lnumrec = mlNumRec
                mlNumRec = nIndex + 1
                Try
                    Call oZZ.Calculate(Me, 0)
                Finally
                    mlNumRec = lnumrec
                End Try
            End If

            ' ** Return the Low or High, or the higher of the two, depending on request.
            If nPivotPointType = enuPivotPointType.ePivotLow Then
                Return oZZ.IntegerData(0, nIndex)
            ElseIf nPivotPointType = enuPivotPointType.ePivotHigh Then
                Return oZZ.IntegerData(1, nIndex)
            Else
                Return Math.Max(oZZ.IntegerData(0, nIndex), oZZ.IntegerData(1, nIndex))
            End If
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try

    End Function

    ' ** !!!!!! If this used, UpdateConnections must be called from the DPMgr !!!!!!
    Private Sub ResizeArrays(ByVal bPreserve As Boolean, ByVal nSize As Integer)

        ' Preserve keeps values up to the new size and zero-fills any growth. A size of 0 or less
        ' takes the other branch, which with nSize 0 yields empty arrays through ReDim (-1).
        If bPreserve And nSize > 0 Then
            ReDim Preserve mafOpen(nSize - 1)
            ReDim Preserve mafHigh(nSize - 1)
            ReDim Preserve mafLow(nSize - 1)
            ReDim Preserve mafClose(nSize - 1)
            ReDim Preserve mafVolume(nSize - 1)
            ReDim Preserve madDate(nSize - 1)
            ReDim Preserve malTBO(nSize - 1)
            ReDim Preserve mafOpenInt(nSize - 1)
        Else
            ' Without Preserve every array is recreated zero-filled, and all previous content is
            ' lost.
            ReDim mafOpen(nSize - 1)
            ReDim mafHigh(nSize - 1)
            ReDim mafLow(nSize - 1)
            ReDim mafClose(nSize - 1)
            ReDim mafVolume(nSize - 1)
            ReDim madDate(nSize - 1)
            ReDim malTBO(nSize - 1)
            ReDim mafOpenInt(nSize - 1)
        End If

    End Sub

    ''' <summary>
    ''' This series' own identity goes in, and the confirming symbol's details come back through the
    ''' ByRef arguments.
    ''' </summary>
    Private Sub GetConfirmingSymbolOT(ByVal nType As enuDPConfirmation, ByRef sSymbol As String, ByRef sCountry As String, ByRef sExchange As String, ByRef nSymbolType As enuSymbolType)
        ' ** Get the details of the Confirming DP symbol for the requested nType.

        moDPMgr.GetConfirmingSymbolOT(nType, msSymbol, msCountry, msExchange, mnSymbolType, sSymbol, sCountry, sExchange, nSymbolType)
    End Sub

    Private Function FindTBO(ByVal lTBO As Integer, ByVal bExactMatch As Boolean) As Integer
        ' A Static local in an instance method keeps one value per CDP object across calls.
        ' Checking the cached index and the one after it makes sequential lookups cheap: after
        ' finding index 5, a query for the TBO at index 6 returns without searching.
        Static laIndex As Integer ' ** Cached index for the binary search.

        ' Index 0 is never served from the cache. Because the stored value is compared, a stale
        ' index only costs this check.
        If laIndex > 0 And laIndex <= mlNumRec - 1 Then
            If malTBO(laIndex) = lTBO Then
                Return laIndex
            End If
        End If
        If laIndex > 0 And laIndex + 1 <= mlNumRec - 1 Then
            If malTBO(laIndex + 1) = lTBO Then
                laIndex = laIndex + 1
                Return laIndex
            End If
        End If
        ' Lookups that hit neither cached position fall back to a full binary search, and its
        ' result, including -1 when nothing is lower, becomes the new cache.
        laIndex = FindTBOBinarySearch(lTBO, 0, mlNumRec - 1, False)
        Return laIndex
    End Function

    ''' <summary>
    ''' Recursive binary search over ascending TBOs. On a miss, the non-exact form returns nStart -
    ''' 1, the last index with a lower TBO.
    ''' </summary>
    Private Function FindTBOBinarySearch(ByVal lTBO As Integer, ByVal nStart As Integer, ByVal nEnd As Integer, ByVal bExactMatch As Boolean) As Integer
        Dim nMid As Integer

        If nEnd < nStart Then
            Return CType(IIf(bExactMatch, -1, nStart - 1), Integer)
        End If

        ' Division with / then CType rounds half to even: (0 + 3) / 2 = 1.5 gives 2 and (0 + 1) /
        ' 2 = 0.5 gives 0. In both cases the midpoint stays within the range.
        nMid = CType((nEnd + nStart) / 2, Integer)

        If lTBO < malTBO(nMid) Then
            Return FindTBOBinarySearch(lTBO, nStart, nMid - 1, bExactMatch)
        ElseIf lTBO > malTBO(nMid) Then
            Return FindTBOBinarySearch(lTBO, nMid + 1, nEnd, bExactMatch)
        Else
            Return nMid
        End If
    End Function

    Private Function FindDateBinarySearch(ByVal dDate As Date, ByVal lStart As Integer, ByVal lEnd As Integer, ByVal bExactMatch As Boolean) As Integer
        ' ** Each trade day/period needs to be distinct, thus don't accept overlapping dates.

        Dim lMid As Integer


        ' On a miss, lStart has become the insertion point, so lStart - 1 is the last earlier
        ' record.
        If lEnd < lStart Then
            Return CType(IIf(bExactMatch, -1, lStart - 1), Integer)
        End If

        lMid = CType((lEnd + lStart) / 2, Integer)

        ' Dates within half a second are taken as equal, so any of the three comparisons below can
        ' be reached only when the gap is larger.
        If Math.Abs(dDate.ToOADate - madDate(lMid).ToOADate) < DATE_EPSILON Then
            Return lMid
        ElseIf dDate < madDate(lMid) Then
            Return FindDateBinarySearch(dDate, lStart, lMid - 1, bExactMatch)
        ElseIf dDate > madDate(lMid) Then
            Return FindDateBinarySearch(dDate, lMid + 1, lEnd, bExactMatch)
        End If
    End Function

    Private Function FindDate(ByVal dDate As Date, ByVal bExactMatch As Boolean) As Integer
        ' Same per-object cache scheme as FindTBO. The cached checks compare dates exactly, while
        ' the binary search accepts the half-second tolerance.
        Static laIndex As Integer ' ** Cached index for the binary search.

        If laIndex > 0 And laIndex <= mlNumRec - 1 Then
            If madDate(laIndex) = dDate Then
                Return laIndex
            End If
        End If
        If laIndex > 0 And laIndex + 1 <= mlNumRec - 1 Then
            If madDate(laIndex + 1) = dDate Then
                laIndex = laIndex + 1
                Return laIndex
            End If
        End If
        laIndex = FindDateBinarySearch(dDate, 0, mlNumRec - 1, False)
        Return laIndex
    End Function

    ''' <summary>
    ''' Replaces isolated out-of-band prices and then widens each bar's high and low to cover its
    ''' open and close. The band comes from the last record's high and low. For example, with last
    ''' high 100 and low 80 the band is 40 to 150, and a high of 400 whose next bar's high is 98 is
    ''' replaced by the previous bar's high.
    ''' </summary>
    Private Sub FilterData(ByVal lStartRec As Integer)

        Dim fTopLimit As Single
        Dim fBtmLimit As Single
        Dim i As Integer

        ' Starting at 1 at the earliest guarantees the i - 1 reads below; the loop ends at the
        ' second-to-last record because each test reads i + 1.
        If lStartRec <= 0 Then lStartRec = 1
        For i = lStartRec To mlNumRec - 2

            fTopLimit = mafHigh(mlNumRec - 1) * (1 + RANGELIMIT)
            fBtmLimit = mafLow(mlNumRec - 1) * (1 - RANGELIMIT)

            ' ** If the bar is completed, see that the highs and lows correspond with all the open, high,
            ' ** low and close prices in the bar.
            If mafOpen(i) > fTopLimit Or mafOpen(i) < fBtmLimit Then
                If mafOpen(i + 1) < fTopLimit And mafOpen(i + 1) > fBtmLimit Then mafOpen(i) = mafClose(i - 1)
            End If

            If mafHigh(i) > fTopLimit Or mafHigh(i) < fBtmLimit Then
                If mafHigh(i + 1) < fTopLimit And mafHigh(i + 1) > fBtmLimit Then mafHigh(i) = mafHigh(i - 1)
            End If

            If mafLow(i) > fTopLimit Or mafLow(i) < fBtmLimit Then
                If mafLow(i + 1) < fTopLimit And mafLow(i + 1) > fBtmLimit Then mafLow(i) = mafLow(i - 1)
            End If

            If mafClose(i) > fTopLimit Or mafClose(i) < fBtmLimit Then
                If mafClose(i + 1) < fTopLimit And mafClose(i + 1) > fBtmLimit Then mafClose(i) = mafOpen(i)
            End If

            ' ** Infer a high or low.
            mafHigh(i) = fMax(mafLow(i), fMax(mafClose(i), fMax(mafHigh(i), mafOpen(i))))
            ' High is widened before low, and low then includes the new high, which cannot lower
            ' the minimum. For O 10, H 9, L 8, C 11 the result is H 11, L 8.
            mafLow(i) = fMin(mafLow(i), fMin(mafClose(i), fMin(mafHigh(i), mafOpen(i))))
        Next i

        ' ** Infer a high or low.
        If mlNumRec > 0 Then
            ' The last record gets only the high/low widening, since it has no next bar for the
            ' outlier test.
            i = mlNumRec - 1
            mafHigh(i) = fMax(mafLow(i), fMax(mafClose(i), fMax(mafHigh(i), mafOpen(i))))
            mafLow(i) = fMin(mafLow(i), fMin(mafClose(i), fMin(mafHigh(i), mafOpen(i))))
        End If
    End Sub

    ' ** !!!!!!!!!!!!!!!!!!!!! Temp for filtering data. !!!!!!!!!!!!!!!!!!!!!
    Private Function fMax(ByVal fArg1 As Single, ByVal fArg2 As Single) As Single
        ' Plain maximum through IIf; on a tie the second argument is returned, which is the same
        ' value.
        Return CType(IIf(fArg1 > fArg2, fArg1, fArg2), Single)
    End Function

    ' ** !!!!!!!!!!!!!!!!!!!!! Temp for filtering data. !!!!!!!!!!!!!!!!!!!!!
    Private Function fMin(ByVal fArg1 As Single, ByVal fArg2 As Single) As Single
        Return CType(IIf(fArg1 < fArg2, fArg1, fArg2), Single)
    End Function

    ' ** Called internally only when we are creating bars from Ticks.
    Private Sub ProcessTick(ByVal dTickTime As Date, ByVal fPrice As Single, ByVal fVolume As Single, ByRef nNumBarsAdded As Integer)

        ' Folds one tick into the series. An in-session tick whose trade date is the last bar's
        ' extends that bar; a later trade date starts a new bar, which ProcessDP then validates.
        ' Ticks earlier than the last bar are ignored.
        Dim dTD As Date
        Dim lIndex As Integer

        ' When the trade period covers all sessions, the session check is skipped.
        If Not moTradePeriodPC.AllSessions Then
            If Not moTradePeriodPC.InSession(dTickTime) Then Exit Sub
        End If

        ' ** Determine the bar to which the tick is allocated.
        dTD = moTradePeriodPC.MakeTradeDate(dTickTime)

        ' ** Ignore out-of-sequence ticks.
        If mlNumRec > 0 Then
            ' Because earlier trade dates are rejected here, a match found below can only be the
            ' last bar, which is why that bar is updated rather than lIndex.
            If dTD < madDate(mlNumRec - 1) Then Exit Sub
        End If

        lIndex = FindDate(dTD, False)

        If lIndex >= 0 Then
            If dTD <= madDate(lIndex) Then

                ' ** Eliminate errant ticks.
                FilterTick(fPrice)

                ' ** The Tick is assigned to an existing end-of-day bar.
                If fPrice > mafHigh(mlNumRec - 1) Then mafHigh(mlNumRec - 1) = fPrice
                ' FilterTick may have swapped an outlier for the last close, in which case high
                ' and low stay unchanged and the close is rewritten with its own value. Volume
                ' accumulates in either case.
                If fPrice < mafLow(mlNumRec - 1) Then mafLow(mlNumRec - 1) = fPrice
                mafClose(mlNumRec - 1) = fPrice
                mafVolume(mlNumRec - 1) = mafVolume(mlNumRec - 1) + fVolume

                Exit Sub
            End If
        End If

        ' ** Tick falls outside any existing bar date, so add a new bar.
        Call ResizeArrays(True, mlNumRec + 1)

        ' ** Create a new bar.
        mlNumRec = mlNumRec + 1
        nNumBarsAdded = nNumBarsAdded + 1
        mafOpen(mlNumRec - 1) = fPrice
        mafHigh(mlNumRec - 1) = fPrice
        mafLow(mlNumRec - 1) = fPrice
        mafClose(mlNumRec - 1) = fPrice
        mafVolume(mlNumRec - 1) = fVolume
        madDate(mlNumRec - 1) = dTD
        ' Open interest is unknown for bars built from ticks. The ProcessDP call that follows
        ' recomputes dates and TBOs from the previous bar (start -1 is clamped to 0), so a new bar
        ' whose trade date fails ValidateDate or does not follow the prior bar is removed again.
        mafOpenInt(mlNumRec - 1) = 0

        ' ** Ensure datas properly structured.
        Call ProcessDP(True, True, mlNumRec - 2, False)

    End Sub

    ''' <summary>
    ''' Needs at least one bar, which ProcessTick guarantees before calling it. With last high 100,
    ''' low 80 and close 95, a tick at 160 becomes 95.
    ''' </summary>
    Private Sub FilterTick(ByRef fPrice As Single)

        Dim fTopLimit As Single = mafHigh(mlNumRec - 1) * (1 + RANGELIMIT)
        Dim fBtmLimit As Single = mafLow(mlNumRec - 1) * (1 - RANGELIMIT)

        If fPrice > fTopLimit Or fPrice < fBtmLimit Then
            fPrice = mafClose(mlNumRec - 1)
        End If
    End Sub


    ''' <summary>
    ''' Stored and returned without being used elsewhere in this class.
    ''' </summary>
    Public Property Name() As String
        Get
            Dim sStackTrace As String = String.Empty
            Dim sName As String

            Try
                sName = msName
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
            End Try

            Return sName
        End Get
        Set(ByVal Value As String)
            msName = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored and returned without being used elsewhere in this class.
    ''' </summary>
    Public Property Group() As String
        Get
            Dim sStackTrace As String = String.Empty
            Dim sGroup As String

            Try
                sGroup = msGroup
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
            End Try

            Return sGroup
        End Get
        Set(ByVal Value As String)
            msGroup = Value
        End Set
    End Property

    ''' <summary>
    ''' Keeps the newest lNumRec records by shifting them to the front and then trims the arrays.
    ''' With 10 records and lNumRec 4, six are dropped and records 6 to 9 move to 0 to 3. Returns
    ''' False when nothing needs dropping. Calculations and Dirty are not updated.
    ''' </summary>
    Public Function ReduceData(ByVal lNumRec As Integer) As Boolean
        Dim sStackTrace As String = String.Empty
        Try
            Dim x As Integer

            If lNumRec >= mlNumRec Then
                Return False
            End If

            Dim lRemoved As Integer = mlNumRec - lNumRec

            For x = 0 To lNumRec - 1
                mafOpen(x) = mafOpen(x + lRemoved)
                mafHigh(x) = mafHigh(x + lRemoved)
                mafLow(x) = mafLow(x + lRemoved)
                mafClose(x) = mafClose(x + lRemoved)
                mafVolume(x) = mafVolume(x + lRemoved)
                madDate(x) = madDate(x + lRemoved)
                malTBO(x) = malTBO(x + lRemoved)
                mafOpenInt(x) = mafOpenInt(x + lRemoved)
            Next

            mlNumRec = lNumRec
            ResizeArrays(True, lNumRec)

            Return True
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try

    End Function

    ''' <summary>
    ''' Merges incoming bars into the series and returns the change in record count. AdjustData
    ''' first normalises and compacts the input in place. If the series is empty, or the input
    ''' starts before the current first date, the series is replaced by the input arrays themselves.
    ''' Otherwise input dates equal to the current last date overwrite it, later ones are appended,
    ''' and earlier ones are skipped. ProcessDP then validates from the first new record without
    ''' recomputing TBOs.
    ''' </summary>
    Public Function AddBarsToDP(ByVal nNumBars As Integer, _
        ByRef afOpen() As Single, _
        ByRef afHigh() As Single, _
        ByRef afLow() As Single, _
        ByRef afClose() As Single, _
        ByRef afVolume() As Single, _
        ByRef adDate() As Date, _
        ByRef afOpenInt() As Single) As Integer

        ' ** Assumption:
        '       arrays are properly sized acc to nNumBars
        Dim sStackTrace As String = String.Empty
        Dim lNewNumRec As Integer

        Try
            If nNumBars <= 0 Or _
                mnPeriodicity = -1 Or mnPeriodicity = 255 Or _
                mnCompression <= 0 Then Exit Function

            ' Sized to the raw input count; AdjustData fills the leading entries with the TBOs of
            ' the bars it keeps.
            Dim alTBO(nNumBars - 1) As Integer

            ' ** Adjust dates and TBOs and remove sessionless bars
            ' ** Before calling this subroutine, make sure the array sizing is correct
            mafAdjustOpenInt = afOpenInt
            Try
                Call AdjustData(nNumBars, afOpen, afHigh, afLow, afClose, afVolume, adDate, alTBO)
            Finally
                mafAdjustOpenInt = Nothing
            End Try

            ' nNumBars now holds the count of bars AdjustData kept, which is 0 when every input
            ' bar was rejected.
            If nNumBars <= 0 Then Exit Function

            Dim InitialNumRec As Integer = mlNumRec

            Dim bFirstDate As Boolean
            If mlNumRec <= 0 Then
                bFirstDate = True
            ElseIf adDate(0) < madDate(0) Then
                bFirstDate = True
            End If

            If bFirstDate Then
                ' Setting lNewNumRec to the full count makes the ProcessDP call below start at 0,
                ' so the whole replacement series is validated.
                lNewNumRec = nNumBars

                ' ** Takes into account if nNumBars < mlNumRec
                ' ** Beyond the given input arrays values
                If nNumBars < mlNumRec Then
                    mlNumRec = nNumBars
                End If

                ' The caller's arrays are adopted by reference and may be longer than nNumBars;
                ' validation later trims them to the count.
                mafOpen = afOpen
                mafHigh = afHigh
                mafLow = afLow
                mafClose = afClose
                mafVolume = afVolume
                madDate = adDate
                malTBO = alTBO
                mafOpenInt = afOpenInt
                mlNumRec = nNumBars
            Else
                ' ** New bars to be added
                ' ** Assumption:
                '       dtOpenTimes is sorted ascending
                Call ResizeArrays(True, mlNumRec + nNumBars)
                For lIndex As Integer = 0 To nNumBars - 1

                    ' lNewNumRec counts the appends so far, so this index is the current last
                    ' record, whether existing or just appended. With last date D5 and input [D5,
                    ' D6, D7]: D5 overwrites the last record, D6 is appended, and D7 is compared
                    ' against D6 and appended.
                    If adDate(lIndex) = madDate(mlNumRec + lNewNumRec - 1) Then
                        ' ** If only OHLCV values should be replaced then for DT we should not replace
                        ' ** But for daily+ we should update the current one with new OHLCV values
                        ' ** nevertheless the date and TBO remains unchanged
                        mafOpen(mlNumRec + lNewNumRec - 1) = afOpen(lIndex)
                        mafHigh(mlNumRec + lNewNumRec - 1) = afHigh(lIndex)
                        mafLow(mlNumRec + lNewNumRec - 1) = afLow(lIndex)
                        mafClose(mlNumRec + lNewNumRec - 1) = afClose(lIndex)
                        mafVolume(mlNumRec + lNewNumRec - 1) = afVolume(lIndex)
                        mafOpenInt(mlNumRec + lNewNumRec - 1) = afOpenInt(lIndex)
                        malTBO(mlNumRec + lNewNumRec - 1) = alTBO(lIndex)
                    ElseIf adDate(lIndex) > madDate(mlNumRec + lNewNumRec - 1) Then
                        ' ** Incoming time larger ==> add bar
                        mafOpen(mlNumRec + lNewNumRec) = afOpen(lIndex)
                        mafHigh(mlNumRec + lNewNumRec) = afHigh(lIndex)
                        mafLow(mlNumRec + lNewNumRec) = afLow(lIndex)
                        mafClose(mlNumRec + lNewNumRec) = afClose(lIndex)
                        mafVolume(mlNumRec + lNewNumRec) = afVolume(lIndex)
                        madDate(mlNumRec + lNewNumRec) = adDate(lIndex)
                        mafOpenInt(mlNumRec + lNewNumRec) = afOpenInt(lIndex)
                        malTBO(mlNumRec + lNewNumRec) = alTBO(lIndex)
                        lNewNumRec += 1
                    Else
                        ' ** Incoming time smaller ==> do not add
                    End If
                Next

                ' When the input only overwrote the last bar, lNewNumRec stays 0: ProcessDP is
                ' skipped, calculations are not rerun and the arrays keep the spare slots reserved
                ' above.
                mlNumRec = mlNumRec + lNewNumRec
            End If

            If lNewNumRec > 0 Then
                Call ProcessDP(False, True, mlNumRec - lNewNumRec, False)
            End If

            ' In the replace branch this can be negative: 100 old records replaced by 80 returns
            ' -20.
            AddBarsToDP = mlNumRec - InitialNumRec

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Compacts the input arrays in place. Reads come from lIndex and writes go to lOutputIndex,
    ''' which never exceeds it, so unread entries are never overwritten. Bars that fail date
    ''' adjustment or validation are dropped. A bar in the same TBO as the last kept bar is merged
    ''' into it, and a bar with a lower TBO is dropped. The kept count is returned through nNumBars:
    ''' TBOs [7, 7, 8, 6, 9] leave three bars, 7 (merged), 8 and 9.
    ''' </summary>
    Public Sub AdjustData(ByRef nNumBars As Integer, _
        ByRef afOpen() As Single, _
        ByRef afHigh() As Single, _
        ByRef afLow() As Single, _
        ByRef afClose() As Single, _
        ByRef afVolume() As Single, _
        ByRef adDate() As Date, _
        ByRef alTBO() As Integer)

        Dim sStackTrace As String = String.Empty

        Try
            Dim bValidData As Boolean
            Dim dDate As Date
            Dim dToday As Date
            Dim lTBO As Integer
            Dim lIndex As Integer
            Dim lOutputIndex As Integer

            For lIndex = 0 To nNumBars - 1

                bValidData = True

                ' ** Only for Daily+ bars do we need to worry about moving the bar dates to midnight
                ' ** as this is the date that is returned to clients referencing the database
                ' ** Note that the DT bar dates remain unchanged and must be handled downstream
                If mnPeriodicity <> enuPeriodicity.OT_DT AndAlso _
                    mnPeriodicity <> enuPeriodicity.OT_MINUTE Then

                    ' ** Modify bar date for Daily+ charts to midnight (00:00:00)
                    If moTradePeriodPC.AdjustDailyDate(adDate(lIndex), False, dToday) Then
                        adDate(lIndex) = dToday
                    Else
                        bValidData = False
                    End If
                End If

                If bValidData Then
                    ' ** We have arrays and must calculate the TBO and possibly the bar date.
                    If Not moTradePeriodPC.ValidateDate(adDate(lIndex), dDate, lTBO) Then
                        ' ** Invalid bar
                        bValidData = False
                    Else
                        If lOutputIndex > 0 Then
                            ' Merging keeps the first bar's open, takes the highest high and
                            ' lowest low, sums the volumes, takes the later close and moves the
                            ' date to the later bar's. Open interest is not merged.
                            If lTBO = alTBO(lOutputIndex - 1) Then
                                ' ** This bar falls in the same TBO as the previous bar,
                                ' ** and should be collated with the previous bar
                                adDate(lOutputIndex - 1) = dDate
                                ' ** we need to add volumes
                                If afHigh(lIndex) > afHigh(lOutputIndex - 1) Then
                                    afHigh(lOutputIndex - 1) = afHigh(lIndex)
                                End If
                                If afLow(lIndex) < afLow(lOutputIndex - 1) Then
                                    afLow(lOutputIndex - 1) = afLow(lIndex)
                                End If
                                afVolume(lOutputIndex - 1) = afVolume(lOutputIndex - 1) + afVolume(lIndex)
                                afClose(lOutputIndex - 1) = afClose(lIndex)
                                bValidData = False
                            ElseIf lTBO <= alTBO(lOutputIndex - 1) Then
                                ' ** Reject this bar as its date has already been written,
                                ' ** or is out-of-date sequence.
                                bValidData = False
                            End If
                        End If
                        If bValidData Then
                            adDate(lOutputIndex) = dDate
                            alTBO(lOutputIndex) = lTBO
                            afOpen(lOutputIndex) = afOpen(lIndex)
                            afHigh(lOutputIndex) = afHigh(lIndex)
                            afLow(lOutputIndex) = afLow(lIndex)
                            afClose(lOutputIndex) = afClose(lIndex)
                            afVolume(lOutputIndex) = afVolume(lIndex)
                            ' The open interest field is set only while AddBarsToDP runs; when
                            ' AdjustData is called directly, open interest is not compacted.
                            If mafAdjustOpenInt IsNot Nothing Then mafAdjustOpenInt(lOutputIndex) = mafAdjustOpenInt(lIndex)
                            lOutputIndex = lOutputIndex + 1
                        End If
                    End If
                End If
            Next

            nNumBars = lOutputIndex

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' Truncates the series so that it ends just before lStartRec; a start outside 0 to count - 1
    ''' does nothing. ProcessDP then reruns calculations from the new last record without
    ''' recomputing TBOs or validating. With lStartRec 0 the arrays become empty and ProcessDP's
    ''' start of -1 is clamped to 0.
    ''' </summary>
    Public Sub DeleteData(ByVal lStartRec As Integer)

        Dim sStackTrace As String = String.Empty

        Try
            If lStartRec >= mlNumRec Or _
                lStartRec < 0 Then Exit Sub

            Dim nNumBars As Integer
            nNumBars = mlNumRec - lStartRec
            If nNumBars <= 0 Then
                Exit Sub
            End If

            mlNumRec = mlNumRec - nNumBars
            Call ResizeArrays(True, mlNumRec)

            Call ProcessDP(False, False, mlNumRec - 1, False)

            Exit Sub

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' Feeds the first nTicks entries of the three arrays to ProcessTick in order and returns how
    ''' many new bars were created. Dirty is set first, but every new bar runs ProcessDP, which
    ''' clears it. Dirty therefore stays True afterwards only when no tick opened a new bar.
    ''' </summary>
    Public Function ProcessTicks(ByRef adTimes() As Date, ByRef afPrices() As Single, ByRef afVolume() As Single, ByVal nTicks As Integer) As Integer


        Dim sStackTrace As String = String.Empty
        Dim nNumBarsAdded As Integer, nIndex As Integer

        Try
            If nTicks <= 0 Or _
                mnPeriodicity = -1 Or mnPeriodicity = 255 Or _
                mnCompression <= 0 Then Exit Function

            mbDirty = True

            ' ** Do the tick processing.
            For nIndex = 0 To nTicks - 1
                Call ProcessTick(adTimes(nIndex), afPrices(nIndex), afVolume(nIndex), nNumBarsAdded)
            Next nIndex

            Return nNumBarsAdded
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Disposes and removes calculations. When bIncludeNative is False, zigzag and trendline
    ''' calculations are kept. Keys are gathered first and removed after the loop, because changing
    ''' a SortedList while its Values are being enumerated makes the enumerator throw.
    ''' </summary>
    Public Overrides Sub RemoveCalculations(ByVal bIncludeNative As Boolean)

        Dim sStackTrace As String = String.Empty

        Try
            Dim sc As New System.Collections.Specialized.StringCollection

            For Each oCalc As INSCalculations In mcolCalculations.Values

                If bIncludeNative OrElse Not (TypeOf oCalc Is OTIndi2008.CCalc_DPZigZags OrElse TypeOf oCalc Is OTIndi2008.CCalc_DPTrendLines) Then
                    sc.Add(oCalc.UniqueID)
                    If TypeOf oCalc Is IDisposable Then
                        CType(oCalc, IDisposable).Dispose()
                    End If

                End If
            Next

            If bIncludeNative Then
                mcolCalculations.Clear()
            Else
                For Each sKey As String In sc
                    mcolCalculations.Remove(sKey)
                Next
            End If

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the count to 0 and replaces every array with an empty one (ReDim (-1) gives length
    ''' zero), so the array getters return empty arrays rather than Nothing. All calculations,
    ''' including zigzags and trendlines, are then disposed and removed. The shared manager and
    ''' trade-period references are left in place.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        Dim sStackTrace As String = String.Empty

        Try
            mlNumRec = 0

            mafOpen = Nothing
            ReDim mafOpen(-1)
            mafHigh = Nothing
            ReDim mafHigh(-1)
            mafLow = Nothing
            ReDim mafLow(-1)
            mafClose = Nothing
            ReDim mafClose(-1)
            mafVolume = Nothing
            ReDim mafVolume(-1)
            madDate = Nothing
            ReDim madDate(-1)
            mafOpenInt = Nothing
            ReDim mafOpenInt(-1)
            malTBO = Nothing
            ReDim malTBO(-1)

            RemoveCalculations(True)


        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try
    End Sub

End Class
