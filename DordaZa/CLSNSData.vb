' Serves US end-of-day price history and symbol lists to a COM host through the INSLoadSave
' interface, as a read-only provider that cannot save or delete. Every data entry point first
' calls InitializeInternal, which sets up the globals once and reads the CacheTesting INI switch.
' GetLists returns list names by symbol type. GetSymbols strips an "ALL " prefix, maps the name
' back to a type and hands off to either the futures or the regular symbol builder, each of which
' fills a caption, type and value grid. LoadData converts the symbol to vendor form, then loads
' bars either from goOneHistoryFile or from modDataGlobal.LoadHistory followed by array conversion
' and an optional fix-up pass.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports AlbeTix
Imports DordaZa.modGeneral
Imports DordaZa.modDataGlobal
Imports DordaZa.modPrimateUtils
Imports DordaZa.modNSDataStorage

''' <summary>
''' The class and interface GUIDs are what COM clients register against, so changing them breaks
''' existing registrations.
''' </summary>
<ComClass("44D13405-A1E5-4070-B944-2C6AF556A579", "F717BDE1-98AF-4546-A51E-D8A3FA295A80")> _
Public Class CLSNSData
    Implements AlbeTix.INSLoadSave

#Region "INSLoadSave Implementation and Evil Cache COM Class Interface"

#Region "Private Classes Used as Cache Data Structures"

    ''' <summary>
    ''' Three sorted lists, each exposed through a read-only property that returns the list object
    ''' itself, so callers add and remove entries on the held instance.
    ''' </summary>
    Private Class CCachedData
        Private moListQuoteFiles As New SortedList
        Private moListCorrectionFiles As New SortedList
        Private moListSplitFiles As New SortedList

        Public ReadOnly Property QuoteFiles() As SortedList
            Get
                QuoteFiles = moListQuoteFiles
            End Get
        End Property

        Public ReadOnly Property CorrectionFiles() As SortedList
            Get
                CorrectionFiles = moListCorrectionFiles
            End Get
        End Property

        Public ReadOnly Property SplitFiles() As SortedList
            Get
                SplitFiles = moListSplitFiles
            End Get
        End Property
    End Class

#End Region

    ''' <summary>
    ''' Returns Nothing for every format string, so no alternate loader is offered.
    ''' </summary>
    Private Function INSLoadSave_GetOtherFormat(ByVal sFormat As String) As AlbeTix.INSLoadSave Implements AlbeTix.INSLoadSave.GetOtherFormat
        INSLoadSave_GetOtherFormat = Nothing
    End Function

    ''' <summary>
    ''' Set by InitializeInternal and cleared by Terminate; it makes the global setup run once per
    ''' initialized lifetime.
    ''' </summary>
    Private mbInitialized As Boolean
    ''' <summary>
    ''' Read from the INI file during InitializeInternal; it selects which branch LoadData takes.
    ''' </summary>
    Private mbCacheTesting As Boolean

    ''' <summary>
    ''' Provider setup happens lazily in InitializeInternal, which the data entry points call.
    ''' </summary>
    Public Sub Initialize() Implements AlbeTix.INSLoadSave.Initialize
        Dim sNativeStackInfo As String = String.Empty

        Try


        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeStackInfo)
            ' Reached only when the When filter, FilterNativeException, accepts the exception; the
            ' filter runs before the stack unwinds, and its native details are logged after the
            ' managed trace. Exceptions it rejects propagate to the caller.
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try

    End Sub

    Public Sub Terminate() Implements AlbeTix.INSLoadSave.Terminate
        Dim sNativeStackInfo As String = String.Empty

        Try
            ' An early exit lets repeated Terminate calls pass harmlessly. Clearing the flag means
            ' the next data call re-runs InitializeInternal and rereads the INI switch.
            If Not mbInitialized Then Exit Sub

            mbInitialized = False

        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeStackInfo)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try

    End Sub

    Public ReadOnly Property VendorName() As String Implements AlbeTix.INSLoadSave.VendorName
        Get
            Dim sNativeStackInfo As String = String.Empty

            Try

                ' The same fixed string is returned as the DataPath for every symbol.
                VendorName = "OmniData"


            Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeStackInfo)
                LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Reports read-only, in line with SaveData and DeleteSymbol, which raise errors.
    ''' </summary>
    Private ReadOnly Property INSLoadSave_ReadOnly() As Boolean Implements INSLoadSave.ReadOnly
        Get
            INSLoadSave_ReadOnly = True
        End Get
    End Property

    ''' <summary>
    ''' Not directory based, so ValidPath is never needed for path checks.
    ''' </summary>
    Private ReadOnly Property INSLoadSave_DirectoryBased() As Boolean Implements INSLoadSave.DirectoryBased
        Get
            INSLoadSave_DirectoryBased = False
        End Get
    End Property

    Private ReadOnly Property INSloadSave_IsDatabaseInstalled(ByVal nSymbolType As AlbeTix.enuSymbolType, _
        ByVal bFuzzeAnswer As Boolean) As Boolean _
            Implements INSLoadSave.IsDatabaseInstalled
        Get

            ' bFuzzeAnswer is ignored; the check always looks for the "US" database under
            ' gsRootPath and passes True as its last argument.
            INSloadSave_IsDatabaseInstalled = _
                CFileDatabase.IsDatabaseInstalled(gsRootPath, "US", nSymbolType, True)

        End Get
    End Property

    Private Function INSLoadSave_ValidPath(ByVal sPath As String) As Boolean Implements INSLoadSave.ValidPath
        ' Any call raises an error back to the COM caller.
        Err.Raise(-2147467263, "CLSNSData.ValidPath", "ValidPath() should not be called")
    End Function

#Region "Get Symbols/Info Functions"

    Private Sub INSLoadSave_GetCountries(ByRef nNumCountries As Short, ByRef asCountries() As String) _
        Implements AlbeTix.INSLoadSave.GetCountries

        ' Only one country is offered, and nNumCountries must stay equal to this array's length.
        Dim asCountriesReturn() As String = New String() {"US"}

        InitializeInternal()

        asCountries = asCountriesReturn
        nNumCountries = 1

    End Sub

    Private Sub INSLoadSave_GetLists(ByVal nSymbolType As AlbeTix.enuSymbolType, ByRef nNumLists As Integer, _
        ByRef asLists() As String) Implements AlbeTix.INSLoadSave.GetLists
        Dim sLists() As String = Nothing

        InitializeInternal()

        ' Each name here must map back to a type in GetSymbols after the "ALL " prefix is
        ' stripped; for example, "ALL Funds" becomes "Funds".
        Select Case nSymbolType
            Case enuSymbolType.All
                nNumLists = 4
                ReDim sLists(nNumLists - 1)
                sLists(0) = "Stocks"
                sLists(1) = "Indexes"
                sLists(2) = "Funds"
                sLists(3) = "Industry Groups"

            Case enuSymbolType.Stock
                nNumLists = 3
                ReDim sLists(nNumLists - 1)
                sLists(0) = "Stocks"
                sLists(1) = "Indexes"
                sLists(2) = "Industry Groups"
            Case enuSymbolType.Fund
                nNumLists = 1
                ReDim sLists(nNumLists - 1)
                sLists(0) = "ALL Funds"

            Case enuSymbolType.Indexes
                nNumLists = 1
                ReDim sLists(nNumLists - 1)
                sLists(0) = "All Indexes"

            Case enuSymbolType.Contract
                nNumLists = 2
                ReDim sLists(nNumLists - 1)
                sLists(0) = "Contracts"
                sLists(1) = "Continuous Contracts"

            ' Unsupported types report zero lists.
            Case Else
                nNumLists = 0
        End Select

        ' With zero lists the caller's array is left as it was passed in.
        If nNumLists > 0 Then asLists = sLists

    End Sub

    Private Sub INSLoadSave_GetSymbols(ByVal sList As String, ByRef nNumSymbols As Integer, _
        ByRef nNumFields As Short, ByRef asCaption() As String, ByRef anType() As AlbeTix.enuFieldType, _
            ByRef avInfo(,) As Object) Implements AlbeTix.INSLoadSave.GetSymbols
        InitializeInternal()

        nNumSymbols = 0

        ' The Len check needs at least one character after the prefix, so "All Indexes" becomes
        ' "Indexes", while the bare string "ALL " is kept unchanged.
        If Len(sList) > 4 Then
            If Left$(sList, 4).ToUpper = "ALL " Then
                sList = sList.Substring(4)
            End If
        End If

        Dim enFundsGroups As enuFundsGroups
        ' enFundsGroups is set only for fund lists; for other types it stays at its default value.
        Dim nSymbolType As AlbeTix.enuSymbolType = SymbolListToTypeEx(sList)

        Select Case nSymbolType
            ' Commodity lists return zero symbols and leave the output arrays untouched.
            Case AlbeTix.enuSymbolType.Commodity
                Exit Sub
            Case AlbeTix.enuSymbolType.Contract
                ' "Continuous Contracts" selects continuous contracts, and "Contracts" selects
                ' ordinary ones; the check ignores case.
                GetFutureSymbols("US", sList.ToUpper.StartsWith("CONTINUOUS"), nNumSymbols, nNumFields, _
                    asCaption, anType, avInfo)

            Case Else

                If nSymbolType = AlbeTix.enuSymbolType.Fund Then
                    ' IndexOf must be greater than 0, so the range text has to follow other text.
                    ' For example, "Funds A-L" matches at position 6, but a name that begins with
                    ' "A-L" falls through to All.
                    If sList.IndexOf("A-L", StringComparison.CurrentCultureIgnoreCase) > 0 Then
                        enFundsGroups = enuFundsGroups.AL
                    ElseIf sList.IndexOf("M-Z", StringComparison.CurrentCultureIgnoreCase) > 0 Then
                        enFundsGroups = enuFundsGroups.MZ
                    Else
                        enFundsGroups = enuFundsGroups.All
                    End If
                End If

                GetRegularSymbols("US", nSymbolType, enFundsGroups, nNumSymbols, nNumFields, asCaption, anType, avInfo)

        End Select

    End Sub

    Private Function INSLoadSave_GetSymbolInfo(ByVal sPath As String, ByVal sSymbol As String, _
        ByRef tInfo As AlbeTix.TypeSymbolInfo) As Boolean Implements AlbeTix.INSLoadSave.GetSymbolInfo
        Dim tHistoryInfo As TypeHistoryInfo

        ' sPath is ignored and the lookup always uses "US"; when the lookup fails, tInfo is
        ' returned unchanged along with False.
        InitializeInternal()

        If Not modDataGlobal.GetSymbolInfo("US", sSymbol, tHistoryInfo) Then
            Return False
        End If

        tInfo.sName = tHistoryInfo.tSymbol.sName
        tInfo.sCountry = tHistoryInfo.tSymbol.sCountry
        tInfo.sExchange = tHistoryInfo.tSymbol.sExchange
        tInfo.nSymbolType = tHistoryInfo.tSymbol.nType
        tInfo.sSector = tHistoryInfo.sSector
        tInfo.sGroup = tHistoryInfo.sGroup
        tInfo.sSubGroup = tHistoryInfo.sSubGroup
        tInfo.dStartDate = tHistoryInfo.dStartDate
        tInfo.dEndDate = tHistoryInfo.dEndDate
        tInfo.fPrevClose = tHistoryInfo.fPrevClose
        ' The open, high, low, close and volume come from the last stored bar, not from a separate
        ' quote.
        tInfo.fOpen = tHistoryInfo.tLastBar.fOpen
        tInfo.fhigh = tHistoryInfo.tLastBar.fHigh
        tInfo.fLow = tHistoryInfo.tLastBar.fLow
        tInfo.fClose = tHistoryInfo.tLastBar.fClose
        ' Volume is narrowed to Single, so very large volumes lose low-order digits.
        tInfo.fVOlume = CSng(tHistoryInfo.tLastBar.fVolume)

        Return True

    End Function

#End Region

#Region "Data Path and Symbol Functions (see INSLoadSave methods)"

    Private Function INSLoadSave_VendorSymbol(ByVal sOTSymbol As String, ByVal sCountry As String, _
        ByVal sOTExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType) As String _
            Implements INSLoadSave.VendorSymbol
        InitializeInternal()

        ' The conversion is delegated unchanged, so this method and LoadData translate symbols the
        ' same way.
        Return modGeneral.VendorSymbol(sOTSymbol, sCountry, sOTExchange, nSymbolType)
    End Function

    Private ReadOnly Property _
        INSLoadSave_DataPath(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
        ByVal nSymbolType As AlbeTix.enuSymbolType, ByVal sPath As String, ByVal nPeriodicity As enuPeriodicity, _
            ByVal nCompression As Short) As String Implements INSLoadSave.DataPath
        Get

            ' Every argument is ignored, so all symbols share one "path", namely the vendor name.
            INSLoadSave_DataPath = VendorName

        End Get
    End Property

#End Region

#Region "Load Data Functions"

    Private Function INSLoadSave_LoadData(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
        ByVal nSymbolType As AlbeTix.enuSymbolType, ByVal sPath As String, ByVal nProfileMode As AlbeTix.enuProfileMode, _
            ByVal nMaxNumRec As Integer, ByVal dMarketDate As Date, ByVal nPeriodicity As enuPeriodicity, _
            ByVal nCompression As Short, ByRef adDate() As Date, ByRef afOpen() As Single, _
            ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, _
            ByRef afVolume() As Single, ByRef afOpenInt() As Single, ByRef dLastSaved As Date) As Integer _
                Implements INSLoadSave.LoadData

        ' Intraday requests return -1 before any initialization, which keeps "unsupported
        ' periodicity" apart from the 0 returned when history cannot be loaded.
        If nPeriodicity = enuPeriodicity.Intraday Then Return -1
        InitializeInternal()

        ' The symbol is translated to vendor form before TypeSymbol is built, so every lookup
        ' below uses the vendor spelling.
        sSymbol = VendorSymbol(sSymbol, sCountry, sExchange, nSymbolType)

        Dim atBars() As TypeBar
        Dim nNumBars As Integer
        Dim tSymbol As New TypeSymbol(sSymbol, sCountry, sExchange, nSymbolType)

        ' In cache-testing mode the arrays are filled straight from goOneHistoryFile, which is
        ' initialized on first use; nMaxNumRec is not applied on this path.
        If mbCacheTesting Then
            If Not goOneHistoryFile.Initialized Then goOneHistoryFile.Initialize(True)
            goOneHistoryFile.LoadHistory(tSymbol, dMarketDate.Date, adDate, afOpen, afHigh, afLow, _
                afClose, afVolume, afOpenInt, nNumBars)

        Else
            ' A failed load returns 0 bars, and the output arrays are left as passed.
            If Not modDataGlobal.LoadHistory(tSymbol, dMarketDate.Date, nMaxNumRec, _
                atBars, nNumBars) Then Return 0

            ConvertBarsToArrays(atBars, nNumBars, adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt)

            ' The fix-up runs only when the entitlement flag is set and the one-history file
            ' exists and is loaded; AndAlso stops the check before a Nothing object is touched.
            If gbOmniScanEntitled AndAlso Not goOneHistoryFile Is Nothing AndAlso goOneHistoryFile.Loaded Then
                goOneHistoryFile.CheckFixSymbolData(tSymbol, nNumBars, adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt)
            End If
        End If

        Return nNumBars

    End Function

#End Region

#Region "Functions not Implemented"

    Private Function INSLoadSave_SaveData(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
        ByVal nSymbolType As AlbeTix.enuSymbolType, ByVal sName As String, ByVal sPath As String, _
            ByVal nProfileMode As AlbeTix.enuProfileMode, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, _
                ByVal bAppend As Boolean, ByVal lNumRec As Integer, ByRef adDate() As Date, _
                    ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, _
                        ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single, _
                            ByVal nBarsToSave As Integer) As Integer Implements INSLoadSave.SaveData
        ' Saving always raises an error, as ReadOnly reports.
        Err.Raise(-2147467263, "CLSNSData.SaveData", "Can't save data")
    End Function

    Private Sub INSLoadSave_DeleteSymbol(ByVal sSymbol As String, ByVal sCountry As String, _
        ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, _
            ByVal sPath As String, ByVal nProfileMode As AlbeTix.enuProfileMode, _
                ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) _
                    Implements INSLoadSave.DeleteSymbol
        ' Deleting raises an error too, with the same message as SaveData.
        Err.Raise(-2147467263, "CLSNSData.DeleteSymbol", "Can't save data")
    End Sub

#End Region

#Region "Refresh Functions"

    Public Sub Refresh(ByVal nSymbolType As AlbeTix.enuSymbolType) Implements INSLoadSave.Refresh
        Dim sNativeStackInfo As String = String.Empty

        Try
            ' Initialization must come first, because RefreshCache depends on the globals that
            ' InitializeInternal sets up.
            InitializeInternal()
            RefreshCache(nSymbolType, True)
        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeStackInfo)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    End Sub

#End Region

#End Region

#Region " Get symbol functions "

    Private Sub GetRegularSymbols(ByVal sCountry As String, ByVal nSymbolType As AlbeTix.enuSymbolType, _
        ByVal nFundsGroups As enuFundsGroups, ByRef nNumSymbols As Integer, _
        ByRef nNumFields As Short, ByRef asCaption() As String, _
            ByRef anType() As AlbeTix.enuFieldType, ByRef avInfo(,) As Object)
        Dim atSymbols() As TypeHistoryInfo
        Dim nIndex As Integer

        ' The funds group is set on the shared goDBCD object before the list is requested, so that
        ' GetSymbolList returns the matching fund subset.
        goDBCD.FundsGroups = nFundsGroups

        goDBCD.GetSymbolList("US", nSymbolType, atSymbols, nNumSymbols)

        ' With no symbols, the caption, type and value arrays are not built.
        If nNumSymbols = 0 Then Exit Sub

        nNumFields = 4
        ReDim asCaption(nNumFields - 1)
        ReDim anType(nNumFields - 1)
        asCaption(0) = "Symbol"
        anType(0) = enuFieldType.StringType
        asCaption(1) = "Name"
        anType(1) = enuFieldType.StringType
        asCaption(2) = "Start Date"
        anType(2) = enuFieldType.ShortDateType
        asCaption(3) = "End Date"
        anType(3) = enuFieldType.ShortDateType

        ' Rows match the symbols, and columns 0 to 3 line up with the four captions above; for
        ' example, 250 symbols give a 250 by 4 grid.
        ReDim avInfo(nNumSymbols - 1, 3)
        For nIndex = 0 To nNumSymbols - 1
            ' Each record passes through GetCachedInfo before its name and dates are copied into
            ' the grid.
            GetCachedInfo(atSymbols(nIndex))
            ' The symbol column holds the converted form produced by SymbolPrimateToNirvana from
            ' the stored symbol and its type, not the stored symbol itself.
            avInfo(nIndex, 0) = SymbolPrimateToNirvana(atSymbols(nIndex).tSymbol.sSymbol, atSymbols(nIndex).tSymbol.nType)
            avInfo(nIndex, 1) = atSymbols(nIndex).tSymbol.sName
            avInfo(nIndex, 2) = atSymbols(nIndex).dStartDate
            avInfo(nIndex, 3) = atSymbols(nIndex).dEndDate
        Next nIndex

    End Sub


#End Region

#Region " Local Utilities "

    ''' <summary>
    ''' mbInitialized is set only after the setup succeeds, so if InitializeGlobals throws, the next
    ''' call tries again. A CacheTesting value other than 0 turns cache-testing mode on, and the
    ''' default of 0 leaves it off.
    ''' </summary>
    Private Sub InitializeInternal()
        If mbInitialized Then Exit Sub
        InitializeGlobals(True, False)
        mbCacheTesting = LoadIntFromIni(gsNirvanaINI, "Internal", "CacheTesting", 0) <> 0
        mbInitialized = True
    End Sub

    Private Function CheckDataIntegrity(ByVal tSymbol As TypeSymbol, ByVal adDate() As Date, _
        ByVal afOpen() As Single, ByVal afHigh() As Single, ByVal afLow() As Single, _
        ByVal afClose() As Single, ByVal afVolume() As Single, ByVal afOpenInt() As Single, _
        ByVal nNumBars As Integer) As Boolean

        Dim nBar As Integer

        ' Consecutive bars are compared by calendar date only, so two bars on the same day with
        ' different times are logged as duplicates. Starting at 1 means that 0 or 1 bars log
        ' nothing.
        For nBar = 1 To nNumBars - 1
            If adDate(nBar).Date = adDate(nBar - 1).Date Then
                ' Placeholder {12} is the symbol, {0} to {5} describe the earlier bar, and {6} to
                ' {11} describe the later one.
                Log("{12} - Found duplicate bar: {0},{1},{2},{3},{4},{5} = {6},{7},{8},{9},{10},{11}", _
                    adDate(nBar - 1), afOpen(nBar - 1), afHigh(nBar - 1), afLow(nBar - 1), _
                    afClose(nBar - 1), afVolume(nBar - 1), _
                    adDate(nBar), afOpen(nBar), afHigh(nBar), afLow(nBar), _
                    afClose(nBar), afVolume(nBar), tSymbol.sSymbol)
            End If
        Next nBar

    End Function

#End Region

End Class
