Imports System.IO
Imports AlbeTix

''' <summary>
''' The members of CFileDatabase that the other pieces call and none holds: opening and closing the
''' database, the history stream readers and writer, and the daily quotes, corrections and splits
''' files (layouts in TypeQuotesHeader, TypeCorrectionsHeader, TypeSplitsHeader and the
''' CSymbolQuote, CSymbolCorrection and CSymbolSplit records).
''' </summary>
Partial Public Class CFileDatabase

    ''' <summary>
    ''' Runs once before the first use of CFileDatabase, so the separators and the reserved-name
    ''' table are set before any member reads them.
    ''' </summary>
    Shared Sub New()
        ' OpenFiles.INI lock value: machines<SHARE>R|RW|W|NONE<SHARE>timestamp, machines joined by MACHINE.
        SHARE_SEPARATOR = ";"c
        MACHINE_SEPARATOR = ","c
        ' DOS device names; "?" stands for the digits 1 to 9.
        masInvalidFileName = New String() {"CON", "PRN", "AUX", "NUL", "CLOCK$", "COM?", "LPT?"}
    End Sub

#Region " Initialize / Terminate "

    ''' <summary>
    ''' Sets the root (always ending in "\"), the symbol types of its lists and, when
    ''' bSymbolsDatabases, opens the symbols database of each list that is installed.
    ''' </summary>
    Public Sub Initialize(ByVal sRootPath As String, ByVal bSymbolsDatabases As Boolean, ByVal bCreate As Boolean, ByVal bFileLocking As Boolean)
        Dim nType As Integer
        Dim sDBName As String

        ' A Nothing root becomes "", which the next line turns into "\"; msRootPath therefore
        ' always ends in a backslash.
        If sRootPath Is Nothing Then sRootPath = ""
        If Not sRootPath.EndsWith("\") Then sRootPath &= "\"
        msRootPath = sRootPath
        mbFileLocking = bFileLocking

        ' manAllTypes and madbSymbols are parallel arrays: slot n of madbSymbols holds the
        ' database of manAllTypes(n), or Nothing when that database is not open.
        manAllTypes = New enuSymbolType() {enuSymbolType.enuStock, enuSymbolType.enuMutualFund, enuSymbolType.enuContinuousContract, enuSymbolType.enuForex}
        ReDim madbSymbols(manAllTypes.Length - 1)

        ' With bCreate, the root folder is made if it is missing; without it, a missing root
        ' leaves every database slot empty.
        If bCreate AndAlso Not DirectoryExists(msRootPath) Then MkDir(msRootPath)

        ' Only the US country is opened here; a type whose symbols database file is absent keeps a
        ' Nothing slot.
        If bSymbolsDatabases Then
            For nType = 0 To manAllTypes.Length - 1
                sDBName = GetSymbolsDatabaseName(msRootPath, "US", manAllTypes(nType), False)
                If File.Exists(sDBName) Then
                    madbSymbols(nType) = New CClientDatabase(sDBName, "US", manAllTypes(nType))
                End If
            Next nType
        End If
    End Sub

    Public Sub Terminate()
        Dim nType As Integer

        ' The Nothing check covers an instance on which Initialize has not run; clearing each slot
        ' after its Terminate makes a repeated call skip databases already closed.
        If Not madbSymbols Is Nothing Then
            For nType = 0 To madbSymbols.Length - 1
                If Not madbSymbols(nType) Is Nothing Then
                    madbSymbols(nType).Terminate()
                    madbSymbols(nType) = Nothing
                End If
            Next nType
        End If
    End Sub

    Friend Property FundsGroups() As enuFundsGroups
        Get
            Return mnFundsGroups
        End Get
        Set(ByVal Value As enuFundsGroups)
            mnFundsGroups = Value
        End Set
    End Property

    Public ReadOnly Property RootPath() As String
        Get
            Return msRootPath
        End Get
    End Property

    ''' <summary>
    ''' Installed means the list's symbols database exists; with bCheckHistory its history folder too.
    ''' </summary>
    Public Function IsDatabaseInstalled(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal bCheckHistory As Boolean) As Boolean
        Return IsDatabaseInstalled(msRootPath, sCountry, nType, bCheckHistory)
    End Function

    ''' <summary>
    ''' The shared form needs no open instance; it checks files on disk, not madbSymbols.
    ''' </summary>
    Public Shared Function IsDatabaseInstalled(ByVal sRootPath As String, ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal bCheckHistory As Boolean) As Boolean
        ' An empty or Nothing root means nothing is installed.
        If String.IsNullOrEmpty(sRootPath) Then Return False
        If Not File.Exists(GetSymbolsDatabaseName(sRootPath, sCountry, nType, False)) Then Return False
        If bCheckHistory Then
            ' The backslash is appended only before the history path is built; the
            ' symbols-database name above is built from the root as passed.
            If Not sRootPath.EndsWith("\") Then sRootPath &= "\"
            Return DirectoryExists(GetHistoryPath(sRootPath, sCountry, nType))
        End If
        Return True
    End Function

    Public Function LastCompleteDate(ByVal sCountry As String, ByVal nType As enuSymbolType) As Date
        Dim oDB As CClientDatabase = GetSymbolsDatabase(sCountry, nType)
        ' 1/1/1900 is returned when the list has no open database; LastUpdatedDate,
        ' FundamentalsDate and LastOmniScanEntitledDate use the same value.
        If oDB Is Nothing Then Return #1/1/1900#
        Return oDB.LastCompleteDate
    End Function

    ''' <summary>
    ''' The database read as goDBCD(country, type): the date through which its history is complete.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal sCountry As String, ByVal nType As enuSymbolType) As Date
        Get
            Return LastCompleteDate(sCountry, nType)
        End Get
    End Property

    Public Function LastUpdatedDate(ByVal sCountry As String, ByVal nType As enuSymbolType) As Date
        Dim oDB As CClientDatabase = GetSymbolsDatabase(sCountry, nType)
        If oDB Is Nothing Then Return #1/1/1900#
        Return oDB.LastUpdatedDate
    End Function

    ''' <summary>
    ''' The latest update of any list of the country.
    ''' </summary>
    Public Function LastUpdatedDate(ByVal sCountry As String) As Date
        ' Starts at 1/1/1900, so the result stays at that date when no list of the country has a
        ' database; otherwise it is the latest of the per-type dates. It walks manAllTypes, which
        ' Initialize fills.
        Dim dDate As Date = #1/1/1900#
        Dim dList As Date
        For nType As Integer = 0 To manAllTypes.Length - 1
            dList = LastUpdatedDate(sCountry, manAllTypes(nType))
            If dList > dDate Then dDate = dList
        Next nType
        Return dDate
    End Function

    Public Property FundamentalsDate(ByVal sCountry As String, ByVal nType As enuSymbolType) As Date
        Get
            Dim oDB As CClientDatabase = GetSymbolsDatabase(sCountry, nType)
            If oDB Is Nothing Then Return #1/1/1900#
            Return oDB.FundamentalsDate
        End Get
        Set(ByVal Value As Date)
            Dim oDB As CClientDatabase = GetSymbolsDatabase(sCountry, nType)
            ' Without a database the assignment is dropped silently, and the getter keeps
            ' returning 1/1/1900.
            If Not oDB Is Nothing Then oDB.FundamentalsDate = Value
        End Set
    End Property

    Public Function LastOmniScanEntitledDate(ByVal sCountry As String, ByVal nType As enuSymbolType) As Date
        Dim oDB As CClientDatabase = GetSymbolsDatabase(sCountry, nType)
        If oDB Is Nothing Then Return #1/1/1900#
        Return oDB.LastOmniScanEntitledDate
    End Function

    Public Function IsEntitledForOmniScan(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal sProduct As String) As Boolean
        Dim oDB As CClientDatabase = GetSymbolsDatabase(sCountry, nType)
        ' No database means not entitled, whatever sProduct is.
        If oDB Is Nothing Then Return False
        Return oDB.IsEntitledForOmniScan(sProduct)
    End Function

    Public Sub CompactDatabase(ByVal sCountry As String, ByVal nType As enuSymbolType)
        Dim oDB As CClientDatabase = GetSymbolsDatabase(sCountry, nType)
        If Not oDB Is Nothing Then oDB.CompactDatabase()
    End Sub

#End Region

#Region " History streams "

    Public Function HistoryExists(ByVal tSymbol As TypeSymbol) As Boolean
        Return File.Exists(GetHistoryFileName(tSymbol))
    End Function

    ''' <summary>
    ''' Reads the header and every bar of an open history file.
    ''' </summary>
    Private Function LoadHistory(ByVal fsFile As FileStream, ByVal tSymbol As TypeSymbol, ByVal sFileName As String, ByRef atBars() As TypeBar, ByRef nNumBars As Integer) As Boolean
        ' The reader is not closed here, because closing it would also close fsFile, which the
        ' caller passed in.
        Dim brFile As New BinaryReader(fsFile, System.Text.Encoding.ASCII)
        Dim tHeader As TypeHistHeader
        Dim nNumRows As Integer

        ' Reset first, so that a failure anywhere below leaves nNumBars at 0 and the function
        ' returns False.
        nNumBars = 0
        ReDim atBars(-1)
        Try
            tHeader.FromBinary(brFile)
            ' Files with a newer format version are refused; files with an older or equal version
            ' are read with the layout named by the header's price type.
            If tHeader.nVersion > HIST_FILE_VERSION Then Throw New ApplicationException(sFileName & ": Invalid history file version (" & tHeader.nVersion & "). Possible corrupted file.")
            ' Bars start nSize bytes from the beginning, after a header whose length the file
            ' itself records.
            fsFile.Seek(tHeader.nSize, SeekOrigin.Begin)
            ' Integer division drops a trailing partial bar: with a 940-byte file, nSize 64 and a
            ' bar size of 24, 876 \ 24 gives 36 bars, and the last 12 bytes are ignored.
            nNumRows = CInt((fsFile.Length - tHeader.nSize) \ TypeBar.Size(tHeader.nPriceType))
            LoadHistory(brFile, nNumRows, tHeader.nPriceType, atBars, nNumBars)
        Catch ex As Exception
            ' Any decoding error, including the version check above, is passed to
            ' HandleDecodingException with the country, type and file; if that call returns, the
            ' result is False unless every bar was read.
            HandleDecodingException("LoadHistory", ex, tSymbol.sCountry, tSymbol.nType, sFileName, enuFileType.enuHistory)
        End Try
        Return nNumBars > 0
    End Function

    ''' <summary>
    ''' Reads nNumRows bars of the given price type from the reader's position.
    ''' </summary>
    Private Sub LoadHistory(ByVal brData As BinaryReader, ByVal nNumRows As Integer, ByVal nPriceType As enuPriceType, ByRef atBars() As TypeBar, ByRef nNumBars As Integer)
        Dim i As Integer

        ' A negative count, as from a file shorter than its header, becomes 0 and gives an empty
        ' array.
        If nNumRows < 0 Then nNumRows = 0
        ReDim atBars(nNumRows - 1)
        For i = 0 To nNumRows - 1
            atBars(i).FromBinary(brData, nPriceType)
        Next i
        ' Set only after every bar is decoded, so a read error partway leaves the caller's count
        ' unchanged.
        nNumBars = nNumRows
    End Sub

    ''' <summary>
    ''' Writes the bars to an open history file. An empty file gets a header first (its price type
    ''' from the symbol type); a file that holds one gets the bars after its last bar. tInfo
    ''' describes the whole file afterwards.
    ''' </summary>
    Private Sub SaveHistory(ByVal fsFile As FileStream, ByVal tSymbol As TypeSymbol, ByVal sHistFile As String, ByVal atBars() As TypeBar, ByVal nNumBars As Integer, ByRef tInfo As TypeHistoryInfo)
        Dim tHeader As TypeHistHeader
        ' The writer is flushed but not closed, so fsFile stays open for the caller.
        Dim bw As New BinaryWriter(fsFile, System.Text.Encoding.ASCII)
        Dim nTotal As Integer
        Dim tFirst As TypeBar
        Dim i As Integer

        ' An empty file is new: the header goes first, and the first bar being written supplies
        ' the start date.
        If fsFile.Length = 0 Then
            tHeader.nVersion = HIST_FILE_VERSION
            tHeader.nPriceType = SymbolTypeToPriceType(tSymbol.nType)
            tHeader.tSymbol = tSymbol
            tHeader.ToBinary(bw)
            tFirst = atBars(0)
        Else
            Dim br As New BinaryReader(fsFile, System.Text.Encoding.ASCII)
            ' Seeks to 0 because the stream position on entry is not assumed; the stored header's
            ' price type then sets the layout of every appended bar.
            fsFile.Seek(0, SeekOrigin.Begin)
            tHeader.FromBinary(br)
            fsFile.Seek(tHeader.nSize, SeekOrigin.Begin)
            ' The file's first stored bar keeps the original start date; a file holding only a
            ' header takes the start date from atBars(0) instead.
            If fsFile.Length > tHeader.nSize Then tFirst.FromBinary(br, tHeader.nPriceType) Else tFirst = atBars(0)
            ' Writing at the end appends the new bars after the last stored bar without rereading
            ' them.
            fsFile.Seek(0, SeekOrigin.End)
        End If

        For i = 0 To nNumBars - 1
            atBars(i).ToBinary(bw, tHeader.nPriceType)
        Next i
        bw.Flush()

        ' Counted after the flush, so nTotal covers the old bars plus the new ones: a file that
        ' held 100 bars and gets 5 more reports 105.
        nTotal = CInt((fsFile.Length - tHeader.nSize) \ TypeBar.Size(tHeader.nPriceType))
        tInfo.tSymbol = tSymbol
        tInfo.sFile = sHistFile
        tInfo.nNumBars = nTotal
        tInfo.dStartDate = tFirst.dDate
        ' The end date and the last bar come from the bars just written, not from the file;
        ' fPrevClose is set only when at least two bars were written here, and with one bar tInfo
        ' keeps the value the caller passed in.
        tInfo.dEndDate = atBars(nNumBars - 1).dDate
        tInfo.tLastBar = atBars(nNumBars - 1).tQuote
        If nNumBars > 1 Then tInfo.fPrevClose = atBars(nNumBars - 2).tQuote.fClose
    End Sub

#End Region

#Region " Quotes, corrections and splits files "

    Public Function QuotesTimeStamps(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As Boolean
        Return FileTimeStamps(enuFileType.enuQuote, GetQuotesFileName(sCountry, nType, dDate))
    End Function

    Public Function CorrectionsTimeStamps(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal bCacheCorr As Boolean, ByVal dDate As Date) As Boolean
        Return FileTimeStamps(enuFileType.enuCorrections, GetCorrectionsFileName(sCountry, nType, bCacheCorr, dDate))
    End Function

    Public Function SplitsTimeStamps(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As Boolean
        Return FileTimeStamps(enuFileType.enuSplits, GetSplitsFileName(sCountry, nType, dDate))
    End Function

    ''' <summary>
    ''' The timestamp flag of an existing daily file; a new file is written with timestamps.
    ''' </summary>
    Private Function FileTimeStamps(ByVal nFileType As enuFileType, ByVal sFile As String) As Boolean
        ' A missing file answers True, matching the default that SaveQuote and SaveCorrection use
        ' for a file they create.
        If Not File.Exists(sFile) Then Return True
        Dim fsFile As FileStream = OpenFile(sFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, mbFileLocking, LOCK_TIMEOUT)
        Try
            ' A Return inside Try still runs the Finally, so the file is closed on every path,
            ' including a header read that throws.
            If fsFile.Length = 0 Then Return True
            Dim br As New BinaryReader(fsFile, System.Text.Encoding.ASCII)
            Select Case nFileType
                Case enuFileType.enuSplits
                    Dim tHeader As TypeSplitsHeader
                    tHeader.FromBinary(br)
                    Return tHeader.bTimeStamps
                ' Cache corrections share the corrections header layout.
                Case enuFileType.enuCorrections, enuFileType.enuCacheCorrections
                    Dim tHeader As TypeCorrectionsHeader
                    tHeader.FromBinary(br)
                    Return tHeader.bTimeStamps
                Case Else
                    Dim tHeader As TypeQuotesHeader
                    tHeader.FromBinary(br)
                    Return tHeader.bTimeStamps
            End Select
        Finally
            CloseFile(fsFile, mbFileLocking)
        End Try
    End Function

    ''' <summary>
    ''' Reads one daily quotes, corrections or splits file into colData (records keyed by symbol).
    ''' False when the file does not exist or is empty.
    ''' </summary>
    Public Function LoadData(ByVal nFileType As enuFileType, ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal dDate As Date, _
        ByRef bTimeStamps As Boolean, ByRef colData As SortedList) As Boolean
        Dim sFile As String = GetFileName(nFileType, sCountry, nSymbolType, dDate)
        Dim fsFile As FileStream
        Dim br As BinaryReader
        Dim i As Integer

        ' colData is always a new list, and it is empty when False is returned, so callers can add
        ' to it either way.
        colData = New SortedList
        If Not File.Exists(sFile) Then Return False

        fsFile = OpenFile(sFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, mbFileLocking, LOCK_TIMEOUT)
        Try
            ' An empty file returns False before bTimeStamps is touched, leaving the caller's
            ' value in place.
            If fsFile.Length = 0 Then Return False
            br = New BinaryReader(fsFile, System.Text.Encoding.ASCII)
            Select Case nFileType
                Case enuFileType.enuQuote
                    Dim tHeader As TypeQuotesHeader
                    tHeader.FromBinary(br)
                    bTimeStamps = tHeader.bTimeStamps
                    For i = 0 To tHeader.nNumQuotes - 1
                        Dim oQuote As New CSymbolQuote
                        oQuote.FromBinary(br, tHeader.nPriceType, tHeader.bTimeStamps)
                        ' Each record's country and type are taken from the call's arguments
                        ' rather than from what was decoded.
                        SetRecordSymbol(oQuote.tSymbol, sCountry, nSymbolType)
                        ' Records are keyed by symbol through assignment, so if a file holds the
                        ' same symbol twice, the later record replaces the earlier one.
                        colData(oQuote.tSymbol.sSymbol) = oQuote
                    Next i
                Case enuFileType.enuCorrections, enuFileType.enuCacheCorrections
                    Dim tHeader As TypeCorrectionsHeader
                    tHeader.FromBinary(br)
                    bTimeStamps = tHeader.bTimeStamps
                    For i = 0 To tHeader.nNumCorrections - 1
                        Dim oCorr As New CSymbolCorrection
                        oCorr.FromBinary(br, tHeader.nPriceType, tHeader.bTimeStamps)
                        SetRecordSymbol(oCorr.tSymbol, sCountry, nSymbolType)
                        colData(oCorr.tSymbol.sSymbol) = oCorr
                    Next i
                Case enuFileType.enuSplits
                    Dim tHeader As TypeSplitsHeader
                    tHeader.FromBinary(br)
                    bTimeStamps = tHeader.bTimeStamps
                    For i = 0 To tHeader.nNumSplits - 1
                        Dim oSplit As New CSymbolSplit
                        ' Split records are decoded without a price type, matching SaveSplits,
                        ' whose header carries none.
                        oSplit.FromBinary(br, tHeader.bTimeStamps)
                        SetRecordSymbol(oSplit.tSymbol, sCountry, nSymbolType)
                        colData(oSplit.tSymbol.sSymbol) = oSplit
                    Next i
                Case Else
                    ' Thrown inside Try, so the Finally still closes the file.
                    Throw New CNSException(enuNSError.enuInvalidArgument, "Invalid file type.")
            End Select
        Finally
            CloseFile(fsFile, mbFileLocking)
        End Try
        Return True
    End Function

    Private Shared Sub SetRecordSymbol(ByRef tSymbol As TypeSymbol, ByVal sCountry As String, ByVal nSymbolType As enuSymbolType)
        tSymbol.sCountry = sCountry
        tSymbol.nType = nSymbolType
    End Sub

    ''' <summary>
    ''' Writes a whole daily file from colData (CSymbolQuote, CSymbolCorrection or CSymbolSplit
    ''' records).
    ''' </summary>
    Public Sub SaveData(ByVal nFileType As enuFileType, ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal dDate As Date, _
        ByVal bTimeStamps As Boolean, ByVal colData As SortedList)
        ' Dispatches to the writer for the file type; each writer replaces the whole file.
        Select Case nFileType
            Case enuFileType.enuQuote
                SaveQuotes(sCountry, nSymbolType, dDate, bTimeStamps, colData)
            Case enuFileType.enuCorrections
                SaveCorrections(sCountry, nSymbolType, False, dDate, bTimeStamps, colData)
            Case enuFileType.enuCacheCorrections
                SaveCorrections(sCountry, nSymbolType, True, dDate, bTimeStamps, colData)
            Case enuFileType.enuSplits
                SaveSplits(sCountry, nSymbolType, dDate, bTimeStamps, colData)
            Case Else
                Throw New CNSException(enuNSError.enuInvalidArgument, "Invalid file type.")
        End Select
    End Sub

    Private Function CreateDataFile(ByVal sFile As String) As BinaryWriter
        Dim sDir As String = Path.GetDirectoryName(sFile)
        ' Missing folders, including parent folders, are created first.
        If Not DirectoryExists(sDir) Then Directory.CreateDirectory(sDir)
        ' FileMode.Create truncates an existing file, and FileShare.None keeps others from opening
        ' it while it is being written.
        Return New BinaryWriter(OpenFile(sFile, FileMode.Create, FileAccess.Write, FileShare.None, mbFileLocking, LOCK_TIMEOUT), System.Text.Encoding.ASCII)
    End Function

    Private Sub CloseDataFile(ByVal bw As BinaryWriter)
        ' Flushed first so buffered bytes reach the stream before CloseFile gets it; Close then
        ' releases the writer and its stream.
        bw.Flush()
        CloseFile(CType(bw.BaseStream, FileStream), mbFileLocking)
        bw.Close()
    End Sub

    Public Sub SaveQuotes(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal dDate As Date, ByVal bTimeStamps As Boolean, ByVal colData As SortedList)
        Dim tHeader As TypeQuotesHeader
        Dim bw As BinaryWriter = CreateDataFile(GetQuotesFileName(sCountry, nSymbolType, dDate))
        Try
            tHeader.nVersion = QUOTES_FILE_VERSION
            tHeader.nPriceType = SymbolTypeToPriceType(nSymbolType)
            ' The header count is colData.Count, so the loop writes exactly one record per entry,
            ' in the list's key order.
            tHeader.nNumQuotes = colData.Count
            tHeader.bTimeStamps = bTimeStamps
            tHeader.ToBinary(bw)
            For i As Integer = 0 To colData.Count - 1
                ' Every value must be a CSymbolQuote; the cast fails on any other record type, and
                ' the Finally still closes the file.
                CType(colData.GetByIndex(i), CSymbolQuote).ToBinary(bw, tHeader.nPriceType, bTimeStamps)
            Next i
        Finally
            CloseDataFile(bw)
        End Try
    End Sub

    Public Sub SaveCorrections(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal bCacheCorr As Boolean, ByVal dDate As Date, ByVal bTimeStamps As Boolean, ByVal colData As SortedList)
        Dim tHeader As TypeCorrectionsHeader
        Dim bw As BinaryWriter = CreateDataFile(GetCorrectionsFileName(sCountry, nSymbolType, bCacheCorr, dDate))
        Try
            tHeader.nVersion = CORR_FILE_VERSION
            tHeader.nPriceType = SymbolTypeToPriceType(nSymbolType)
            tHeader.nNumCorrections = colData.Count
            tHeader.bTimeStamps = bTimeStamps
            tHeader.ToBinary(bw)
            For i As Integer = 0 To colData.Count - 1
                ' As with quotes, every value must be a CSymbolCorrection, written in key order
                ' with the header's price type.
                CType(colData.GetByIndex(i), CSymbolCorrection).ToBinary(bw, tHeader.nPriceType, bTimeStamps)
            Next i
        Finally
            CloseDataFile(bw)
        End Try
    End Sub

    Public Sub SaveSplits(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal dDate As Date, ByVal bTimeStamps As Boolean, ByVal colData As SortedList)
        Dim tHeader As TypeSplitsHeader
        Dim bw As BinaryWriter = CreateDataFile(GetSplitsFileName(sCountry, nSymbolType, dDate))
        Try
            tHeader.nVersion = SPLITS_FILE_VERSION
            ' Unlike the quotes and corrections headers, the splits header records no price type.
            tHeader.nNumSplits = colData.Count
            tHeader.bTimeStamps = bTimeStamps
            tHeader.ToBinary(bw)
            For i As Integer = 0 To colData.Count - 1
                CType(colData.GetByIndex(i), CSymbolSplit).ToBinary(bw, bTimeStamps)
            Next i
        Finally
            CloseDataFile(bw)
        End Try
    End Sub

    ''' <summary>
    ''' Adds or replaces one symbol's quote in the quotes file of dDate.
    ''' </summary>
    Public Sub SaveQuote(ByVal dDate As Date, ByVal oQuote As CSymbolQuote)
        Dim colData As SortedList = Nothing
        Dim bTimeStamps As Boolean = True
        ' A missing or empty file gives an empty list and a new file written with timestamps;
        ' otherwise the file's own flag is kept, so existing records are rewritten in the same
        ' layout.
        If Not LoadData(enuFileType.enuQuote, oQuote.tSymbol.sCountry, oQuote.tSymbol.nType, dDate, bTimeStamps, colData) Then bTimeStamps = True
        ' Assignment adds the symbol or replaces its earlier quote, and the whole file is then
        ' rewritten.
        colData(oQuote.tSymbol.sSymbol) = oQuote
        SaveQuotes(oQuote.tSymbol.sCountry, oQuote.tSymbol.nType, dDate, bTimeStamps, colData)
    End Sub

    ''' <summary>
    ''' Adds or replaces one symbol's corrections in the (cache) corrections file of dFileDate.
    ''' </summary>
    Public Sub SaveCorrection(ByVal dFileDate As Date, ByVal bCacheCorr As Boolean, ByVal oCorr As CSymbolCorrection)
        Dim colData As SortedList = Nothing
        Dim bTimeStamps As Boolean = True
        ' IIf returns Object, hence the CType back to enuFileType.
        Dim nFileType As enuFileType = CType(IIf(bCacheCorr, enuFileType.enuCacheCorrections, enuFileType.enuCorrections), enuFileType)
        ' As in SaveQuote, a new or empty file gets timestamps, and an existing one keeps its
        ' flag.
        If Not LoadData(nFileType, oCorr.tSymbol.sCountry, oCorr.tSymbol.nType, dFileDate, bTimeStamps, colData) Then bTimeStamps = True
        colData(oCorr.tSymbol.sSymbol) = oCorr
        SaveCorrections(oCorr.tSymbol.sCountry, oCorr.tSymbol.nType, bCacheCorr, dFileDate, bTimeStamps, colData)
    End Sub

#End Region

#Region " Fundamentals text files "

    ''' <summary>
    ''' Header line of a fundamentals text file: the file version and the client columns, tab
    ''' separated, up to nLastClientFieldPosition.
    ''' </summary>
    Private Sub SaveHeaderData(ByVal swFile As StreamWriter, ByVal nLastClientFieldPosition As Integer, ByVal dccColumns As DataColumnCollection)
        ' The version comes first and each column name is preceded by a tab, so the header has one
        ' more field than the data lines.
        swFile.Write(FUN_FILE_VERSION)
        ' Columns 0 through nLastClientFieldPosition inclusive, the same range SaveRecord writes,
        ' so the header and the records line up.
        For nCol As Integer = 0 To nLastClientFieldPosition
            swFile.Write(vbTab & dccColumns(nCol).ColumnName)
        Next nCol
        swFile.WriteLine()
    End Sub

    ''' <summary>
    ''' Every row, its client columns in header order.
    ''' </summary>
    Private Sub SaveInitialDataSet(ByVal dtDataRows As DataTable, ByVal swFile As StreamWriter)
        Dim nLast As Integer = GetLastClientFieldPosition(dtDataRows.Columns)
        For Each oRow As DataRow In dtDataRows.Rows
            ' Deleted rows are skipped because reading the current values of a deleted DataRow
            ' throws.
            If oRow.RowState <> DataRowState.Deleted Then SaveRecord(swFile, oRow, nLast)
        Next oRow
    End Sub

    ''' <summary>
    ''' The added rows and the modified rows whose change is in one of the columns of anOrdinals
    ''' (any column when Nothing); deleted rows are not written.
    ''' </summary>
    Private Sub SaveChangedDataSet(ByVal dtDataRows As DataTable, ByVal swFile As StreamWriter, ByVal anOrdinals() As Integer)
        Dim nLast As Integer = GetLastClientFieldPosition(dtDataRows.Columns)
        Dim bChanged As Boolean
        For Each oRow As DataRow In dtDataRows.Rows
            Select Case oRow.RowState
                Case DataRowState.Added
                    SaveRecord(swFile, oRow, nLast)
                Case DataRowState.Modified
                    ' Nothing in anOrdinals means any modification counts; otherwise only a change
                    ' in a listed column does. bChanged is reset here for each modified row.
                    bChanged = (anOrdinals Is Nothing)
                    If Not bChanged Then
                        For Each nCol As Integer In anOrdinals
                            ' Object.Equals compares the boxed values, so a DBNull that is still
                            ' DBNull counts as unchanged.
                            If Not Object.Equals(oRow(nCol, DataRowVersion.Original), oRow(nCol, DataRowVersion.Current)) Then bChanged = True
                        Next nCol
                    End If
                    If bChanged Then SaveRecord(swFile, oRow, nLast)
            End Select
        Next oRow
    End Sub

    ''' <summary>
    ''' One corporate-actions record: the row's columns but those named in sExceptColumns.
    ''' </summary>
    Private Sub SaveCorporateActionsRecord(ByVal swFile As StreamWriter, ByVal oRow As DataRow, ByVal sExceptColumns As String)
        Dim colExcept As New List(Of String)
        Dim sHeader As String = CA_FILE_VERSION
        Dim sLine As String = ""
        Dim nNumCols As Integer
        If sExceptColumns IsNot Nothing Then
            ' Names in sExceptColumns may be separated by commas or semicolons and are matched
            ' ignoring case: "ID; Date" excludes ID and DATE.
            For Each sCol As String In sExceptColumns.Split(New Char() {","c, ";"c})
                colExcept.Add(sCol.Trim.ToUpper)
            Next sCol
        End If
        For Each oCol As DataColumn In oRow.Table.Columns
            If Not colExcept.Contains(oCol.ColumnName.ToUpper) Then
                sHeader &= vbTab & oCol.ColumnName
                ' A tab goes before every field but the first, while the header gets one before
                ' each name because it starts with the version.
                If nNumCols > 0 Then sLine &= vbTab
                nNumCols += 1
                sLine &= FieldText(oRow(oCol))
            End If
        Next oCol
        ' Each call writes two lines, a header naming the kept columns and then the row's values,
        ' so the header repeats with every record.
        swFile.WriteLine(sHeader)
        swFile.WriteLine(sLine)
    End Sub

    Private Sub SaveRecord(ByVal swFile As StreamWriter, ByVal oRow As DataRow, ByVal nLastClientFieldPosition As Integer)
        For nCol As Integer = 0 To nLastClientFieldPosition
            ' Tabs go only between fields, with none trailing.
            If nCol > 0 Then swFile.Write(vbTab)
            swFile.Write(FieldText(oRow(nCol)))
        Next nCol
        swFile.WriteLine()
    End Sub

    ''' <summary>
    ''' A value as written to the text files: empty for Null, dates as MM/dd/yyyy HH:mm:ss,
    ''' numbers in invariant form; tabs and line breaks become spaces.
    ''' </summary>
    Friend Shared Function FieldText(ByVal oValue As Object) As String
        Dim sText As String
        ' Nothing and DBNull both give an empty field.
        If oValue Is Nothing OrElse IsDBNull(oValue) Then Return ""
        If TypeOf oValue Is Date Then
            ' Month first, a 24-hour clock and the invariant culture, so the text does not change
            ' with regional settings.
            sText = CDate(oValue).ToString("MM/dd/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        Else
            ' The invariant culture keeps a decimal point: 1.5 is written as "1.5" even where the
            ' local separator is a comma.
            sText = Convert.ToString(oValue, Globalization.CultureInfo.InvariantCulture)
        End If
        ' Replacing tabs and line breaks keeps one value from splitting into extra columns or
        ' rows.
        Return sText.Replace(vbTab, " ").Replace(vbCr, " ").Replace(vbLf, " ")
    End Function

#End Region

End Class
