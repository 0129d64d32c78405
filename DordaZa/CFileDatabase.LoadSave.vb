Imports System.IO
Imports AlbeTix
Imports DordaZa.modNSDataStorage

''' <summary>
''' The file database as the program's own load/save store (INSLoadSave, vendor "Nirvana", the native data
''' source): the price data of the open profile (its real-time and test bars, and the bars File > Import > Data
''' File brings in) under the database's root, which the program sets to the profile's data folder. Each data
''' period has its own folder in the place of the country ("P2C1" daily), and a symbol's bars of that period are
''' one history file there, whatever country, exchange or type the caller names.
''' </summary>
Partial Public Class CFileDatabase
    Implements INSLoadSave

    Public Const NATIVE_VENDOR As String = "Nirvana"

    ''' <summary>The history file's symbol of a symbol at a data period.</summary>
    Private Shared Function StoreSymbol(ByVal sSymbol As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As TypeSymbol
        Return New TypeSymbol(UCase(Trim(sSymbol)), "P" & CInt(nPeriodicity) & "C" & nCompression, "", enuSymbolType.enuStock)
    End Function

    Private Sub INSLoadSave_Initialize() Implements INSLoadSave.Initialize
    End Sub

    Private Sub INSLoadSave_Terminate() Implements INSLoadSave.Terminate
        Terminate()
    End Sub

    Private ReadOnly Property INSLoadSave_VendorName() As String Implements INSLoadSave.VendorName
        Get
            Return NATIVE_VENDOR
        End Get
    End Property

    Private ReadOnly Property INSLoadSave_ReadOnly() As Boolean Implements INSLoadSave.ReadOnly
        Get
            Return False
        End Get
    End Property

    Private ReadOnly Property INSLoadSave_DirectoryBased() As Boolean Implements INSLoadSave.DirectoryBased
        Get
            Return False
        End Get
    End Property

    Private ReadOnly Property INSLoadSave_IsDatabaseInstalled(ByVal nSymbolType As enuSymbolType, ByVal bFuzzyAnswer As Boolean) As Boolean Implements INSLoadSave.IsDatabaseInstalled
        Get
            Return DirectoryExists(msRootPath)
        End Get
    End Property

    Private Function INSLoadSave_VendorSymbol(ByVal sOTSymbol As String, ByVal sCountry As String, ByVal sOTExchange As String, ByVal nSymbolType As enuSymbolType) As String Implements INSLoadSave.VendorSymbol
        Return sOTSymbol
    End Function

    Private Function INSLoadSave_ValidPath(ByVal sPath As String) As Boolean Implements INSLoadSave.ValidPath
        Return DirectoryExists(sPath)
    End Function

    Private ReadOnly Property INSLoadSave_DataPath(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sPath As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As String Implements INSLoadSave.DataPath
        Get
            Return GetHistoryFileName(StoreSymbol(sSymbol, nPeriodicity, nCompression))
        End Get
    End Property

    ''' <summary>
    ''' The symbol's bars of the period up to the market date (the whole day; none given: all), the newest
    ''' lMaxNumRec of them when above 0. Returns their number.
    ''' </summary>
    Private Function INSLoadSave_LoadData(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sPath As String, ByVal nProfileMode As enuProfileMode, ByVal lMaxNumRec As Integer, ByVal dMarketDate As Date, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef adDate() As Date, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single, ByRef dLastUpdated As Date) As Integer Implements INSLoadSave.LoadData
        Dim tSymbol As TypeSymbol = StoreSymbol(sSymbol, nPeriodicity, nCompression)
        Dim atBars() As TypeBar = Nothing
        Dim nNumBars, nFirst As Integer

        If Not LoadHistory(tSymbol, atBars, nNumBars) Then nNumBars = 0
        If dMarketDate > Date.MinValue Then
            Do While nNumBars > 0 AndAlso atBars(nNumBars - 1).dDate >= dMarketDate.Date.AddDays(1)
                nNumBars -= 1
            Loop
        End If
        If lMaxNumRec > 0 AndAlso nNumBars > lMaxNumRec Then nFirst = nNumBars - lMaxNumRec
        If nFirst > 0 Then Array.Copy(atBars, nFirst, atBars, 0, nNumBars - nFirst)
        nNumBars -= nFirst
        ConvertBarsToArrays(atBars, nNumBars, adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt)
        If nNumBars > 0 Then dLastUpdated = File.GetLastWriteTime(GetHistoryFileName(tSymbol))
        Return nNumBars
    End Function

    ''' <summary>
    ''' Stores lNumRec bars of the symbol at the period: appended, they are merged into its bars by date (a bar of
    ''' a date already held replaces it); else they replace its bars, the newest nBarsSaved of them when above 0.
    ''' Returns the number of bars given that were stored.
    ''' </summary>
    Private Function INSLoadSave_SaveData(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sName As String, ByVal sPath As String, ByVal nProfileMode As enuProfileMode, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal bAppend As Boolean, ByVal lNumRec As Integer, ByRef adDate() As Date, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single, ByVal nBarsSaved As Integer) As Integer Implements INSLoadSave.SaveData
        Dim tSymbol As TypeSymbol = StoreSymbol(sSymbol, nPeriodicity, nCompression)
        Dim atBars() As TypeBar = Nothing
        Dim nFirst As Integer

        If lNumRec <= 0 Then Return 0
        ConvertArraysToBars(adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, lNumRec, atBars)
        Array.Sort(atBars)
        If bAppend Then
            UpdateHistory(tSymbol, atBars, lNumRec, False)
            Return lNumRec
        End If
        If nBarsSaved > 0 AndAlso lNumRec > nBarsSaved Then nFirst = lNumRec - nBarsSaved
        If nFirst > 0 Then Array.Copy(atBars, nFirst, atBars, 0, lNumRec - nFirst)
        SaveHistory(tSymbol, atBars, lNumRec - nFirst, False)
        Return lNumRec - nFirst
    End Function

    Private Sub INSLoadSave_DeleteSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sPath As String, ByVal nProfileMode As enuProfileMode, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements INSLoadSave.DeleteSymbol
        DeleteSymbol(StoreSymbol(sSymbol, nPeriodicity, nCompression))
    End Sub

    ''' <summary>The store has no countries, lists or symbol lists of its own: the profile's lists name its symbols.</summary>
    Private Sub INSLoadSave_GetCountries(ByRef lNumCountries As Short, ByRef asCountries() As String) Implements INSLoadSave.GetCountries
        lNumCountries = 0
    End Sub

    Private Sub INSLoadSave_GetLists(ByVal nSymbolType As enuSymbolType, ByRef lNumLists As Integer, ByRef asLists() As String) Implements INSLoadSave.GetLists
        lNumLists = 0
    End Sub

    Private Sub INSLoadSave_GetSymbols(ByVal sList As String, ByRef lNumSymbols As Integer, ByRef nNumFields As Short, ByRef asCaption() As String, ByRef anType() As enuFieldType, ByRef avInfo(,) As Object) Implements INSLoadSave.GetSymbols
        lNumSymbols = 0
    End Sub

    ''' <summary>
    ''' The symbol (its name, country and type), the dates and last bar of its daily bars; False when it has none. The store keeps
    ''' no country or type: a symbol is the US stock the focus list's lists make of a symbol the symbols database lacks.
    ''' </summary>
    Private Function INSLoadSave_GetSymbolInfo(ByVal sPath As String, ByVal sSymbol As String, ByRef tSymbolInfo As TypeSymbolInfo) As Boolean Implements INSLoadSave.GetSymbolInfo
        Dim atBars() As TypeBar = Nothing
        Dim nNumBars As Integer

        If Not LoadHistory(StoreSymbol(sSymbol, enuPeriodicity.enuPeriodDaily, 1), atBars, nNumBars) Then Return False
        tSymbolInfo.sName = UCase(Trim(sSymbol))
        tSymbolInfo.sCountry = "US"
        tSymbolInfo.nSymbolType = enuSymbolType.enuStock
        tSymbolInfo.dStartDate = atBars(0).dDate
        tSymbolInfo.dEndDate = atBars(nNumBars - 1).dDate
        With atBars(nNumBars - 1).tQuote
            tSymbolInfo.fOpen = .fOpen
            tSymbolInfo.fhigh = .fHigh
            tSymbolInfo.fLow = .fLow
            tSymbolInfo.fClose = .fClose
            tSymbolInfo.fVOlume = .fVolume
        End With
        If nNumBars > 1 Then tSymbolInfo.fPrevClose = atBars(nNumBars - 2).tQuote.fClose
        Return True
    End Function

    Private Sub INSLoadSave_Refresh(ByVal nSymbolType As enuSymbolType) Implements INSLoadSave.Refresh
    End Sub

    Private Function INSLoadSave_GetOtherFormat(ByVal sFormatName As String) As INSLoadSave Implements INSLoadSave.GetOtherFormat
        Return Nothing
    End Function

End Class
