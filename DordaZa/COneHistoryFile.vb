Imports System.IO
Imports AlbeTix
Imports AlbeTix.modLocalize

''' <summary>
''' The OmniScan cache: one file holding the last bars (MaxNumBars, ONEFILE_MAX_BARS by default)
''' of every symbol of the list, built from the history database and read by the technical scans
''' and, when loaded, used to check a chart's data. Status callbacks report its building.
''' </summary>
Public Class COneHistoryFile

    Public Delegate Sub DelegateStatus(ByVal sMessage As String)
    Public Delegate Sub DelegateProgress(ByVal nProgress As Integer)
    Public Delegate Function DelegateIsCancelled() As Boolean
    Public Delegate Sub DelegateEnableCancel(ByVal bEnable As Boolean)

    Private mbInitialized As Boolean
    Private mbLoaded As Boolean
    Private mbReadOnly As Boolean
    Private mnMaxNumBars As Integer = ONEFILE_MAX_BARS
    Private moStatus As DelegateStatus
    Private moProgress As DelegateProgress
    Private moIsCancelled As DelegateIsCancelled
    Private moEnableCancel As DelegateEnableCancel
    ' The loaded bars of each symbol (ascending), keyed by upper-case symbol.
    Private mcolBars As New Dictionary(Of String, TypeBar())
    Private mdEndDate As Date = #1/1/1900#

    Private Const ONEFILE_VERSION As Short = 1

    Public Sub Initialize(ByVal bReadOnly As Boolean)
        mbReadOnly = bReadOnly
        mbInitialized = True
    End Sub

    Public Sub InitializeStatus(ByVal oStatus As DelegateStatus, ByVal oProgress As DelegateProgress, ByVal oIsCancelled As DelegateIsCancelled, ByVal oEnableCancel As DelegateEnableCancel)
        moStatus = oStatus
        moProgress = oProgress
        moIsCancelled = oIsCancelled
        moEnableCancel = oEnableCancel
    End Sub

    Public Sub Terminate()
        Unload()
        mbInitialized = False
    End Sub

    Public ReadOnly Property Initialized() As Boolean
        Get
            Return mbInitialized
        End Get
    End Property

    Public ReadOnly Property Loaded() As Boolean
        Get
            Return mbLoaded
        End Get
    End Property

    Public Property MaxNumBars() As Integer
        Get
            Return mnMaxNumBars
        End Get
        Set(ByVal Value As Integer)
            mnMaxNumBars = Value
        End Set
    End Property

    Public Sub Unload()
        mcolBars = New Dictionary(Of String, TypeBar())
        mbLoaded = False
    End Sub

    ''' <summary>
    ''' Brings the cache up to the latest quotes, corrections and splits.
    ''' </summary>
    Public Sub RefreshCache()
        ' modDataGlobal.LoadHistory merges the cached quotes and applies splits and corrections,
        ' so rebuilding from it brings every symbol up to date.
        Create()
    End Sub

    ''' <summary>
    ''' The file of the list: &lt;root&gt;\&lt;Country&gt;\&lt;List&gt;.ohf, beside its symbols database.
    ''' </summary>
    Public Function FileName() As String
        Return goDBCD.RootPath & ListCountry() & "\" & SymbolTypeToList(ListType()) & ".ohf"
    End Function

    Private Function ListCountry() As String
        If String.IsNullOrEmpty(gsCountry) Then Return "US"
        Return gsCountry
    End Function

    Private Function ListType() As enuSymbolType
        If gnSymbolType = enuSymbolType.OmniScanOnly OrElse gnSymbolType = enuSymbolType.ManualIndex OrElse gnSymbolType = 0 Then Return enuSymbolType.Stock
        Return gnSymbolType
    End Function

    Public Function Exists() As Boolean
        Return File.Exists(FileName())
    End Function

    ''' <summary>
    ''' Builds the file from the last MaxNumBars bars of every active symbol of the list, then
    ''' holds them loaded. Cancelling leaves the file as it was.
    ''' </summary>
    Public Sub Create()
        Dim oDB As CClientDatabase
        Dim atInfo() As TypeHistoryInfo = Nothing
        Dim nNumSymbols As Integer
        Dim atBars() As TypeBar = Nothing
        Dim nNumBars As Integer
        Dim colBars As New Dictionary(Of String, TypeBar())
        Dim dEndDate As Date = #1/1/1900#
        Dim sFile As String = FileName()
        Dim nIdx As Integer

        oDB = goDBCD.GetSymbolsDatabase(ListCountry(), ListType())
        If oDB Is Nothing Then Exit Sub

        If Not moStatus Is Nothing Then moStatus(TL("Building OmniScan history file..."))
        If Not moEnableCancel Is Nothing Then moEnableCancel(True)
        oDB.GetSymbolList(ListType(), atInfo, nNumSymbols)
        For nIdx = 0 To nNumSymbols - 1
            If Not moIsCancelled Is Nothing AndAlso moIsCancelled() Then Exit Sub
            If modDataGlobal.LoadHistory(atInfo(nIdx).tSymbol, Date.MaxValue, mnMaxNumBars, atBars, nNumBars) AndAlso nNumBars > 0 Then
                ReDim Preserve atBars(nNumBars - 1)
                colBars(atInfo(nIdx).tSymbol.sSymbol.ToUpper) = atBars
                If atBars(nNumBars - 1).dDate > dEndDate Then dEndDate = atBars(nNumBars - 1).dDate
            End If
            If Not moProgress Is Nothing Then moProgress(CInt((nIdx + 1) * 100 \ nNumSymbols))
        Next nIdx
        If Not moEnableCancel Is Nothing Then moEnableCancel(False)

        If Not Directory.Exists(Path.GetDirectoryName(sFile)) Then Directory.CreateDirectory(Path.GetDirectoryName(sFile))
        Using bw As New BinaryWriter(File.Open(sFile, FileMode.Create, FileAccess.Write, FileShare.None), System.Text.Encoding.ASCII)
            ' Int16 version, Int32 bars kept, Double end date, Int32 symbols; each symbol: its name
            ' (length-prefixed), Int32 bars, then OHLCV bars as in the history files.
            bw.Write(ONEFILE_VERSION)
            bw.Write(mnMaxNumBars)
            bw.Write(dEndDate.ToOADate)
            bw.Write(colBars.Count)
            For Each oPair As KeyValuePair(Of String, TypeBar()) In colBars
                bw.Write(oPair.Key)
                bw.Write(oPair.Value.Length)
                For Each tBar As TypeBar In oPair.Value
                    tBar.ToBinary(bw, enuPriceType.enuOHLC)
                Next tBar
            Next oPair
        End Using

        mcolBars = colBars
        mdEndDate = dEndDate
        mbLoaded = True
        If Not moStatus Is Nothing Then moStatus(TL("OmniScan history file built."))
    End Sub

    Public Sub Load()
        Dim colBars As New Dictionary(Of String, TypeBar())
        Dim atBars() As TypeBar
        Dim sSymbol As String
        Dim nNumSymbols As Integer

        Unload()
        If Not Exists() Then Exit Sub
        Using br As New BinaryReader(File.Open(FileName(), FileMode.Open, FileAccess.Read, FileShare.Read), System.Text.Encoding.ASCII)
            If br.ReadInt16() > ONEFILE_VERSION Then Exit Sub
            br.ReadInt32()
            mdEndDate = Date.FromOADate(br.ReadDouble())
            nNumSymbols = br.ReadInt32()
            For nIdx As Integer = 0 To nNumSymbols - 1
                sSymbol = br.ReadString()
                ReDim atBars(br.ReadInt32() - 1)
                For nBar As Integer = 0 To atBars.Length - 1
                    atBars(nBar).FromBinary(br, enuPriceType.enuOHLC)
                Next nBar
                colBars(sSymbol) = atBars
            Next nIdx
        End Using
        mcolBars = colBars
        mbLoaded = True
    End Sub

    ''' <summary>
    ''' The newest bar date in the file (1/1/1900 when there is none).
    ''' </summary>
    Public Function EndDate() As Date
        If Not mbLoaded Then Load()
        If Not mbLoaded Then Return #1/1/1900#
        Return mdEndDate
    End Function

    ''' <summary>
    ''' The symbol's cached bars up to dDate (all of them when dDate is Date.MinValue). False
    ''' when the symbol has no bars there.
    ''' </summary>
    Public Function LoadHistory(ByVal tSymbol As TypeSymbol, ByVal dDate As Date, ByRef adDate() As Date, ByRef afOpen() As Single, _
        ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, _
        ByRef afOpenInt() As Single, ByRef nNumBars As Integer) As Boolean
        Dim atBars() As TypeBar = Nothing

        nNumBars = 0
        If Not mbLoaded Then Load()
        If Not mcolBars.TryGetValue(tSymbol.sSymbol.ToUpper, atBars) Then atBars = New TypeBar(-1) {}
        nNumBars = atBars.Length
        If dDate <> Date.MinValue Then
            Do While nNumBars > 0 AndAlso atBars(nNumBars - 1).dDate.Date > dDate.Date
                nNumBars -= 1
            Loop
        End If
        ConvertBarsToArrays(atBars, nNumBars, adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt)
        Return nNumBars > 0
    End Function

    ''' <summary>
    ''' Compares a chart's bars with the cached ones: where the cache holds the symbol and a bar
    ''' differs over the dates both hold, the cache entry is replaced by the chart's last
    ''' MaxNumBars bars, so scans see the data the chart shows. The chart's bars stay as loaded.
    ''' </summary>
    Public Sub CheckFixSymbolData(ByVal tSymbol As TypeSymbol, ByRef nNumBars As Integer, ByRef adDate() As Date, ByRef afOpen() As Single, _
        ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single)
        Dim atCached() As TypeBar = Nothing
        Dim atBars() As TypeBar
        Dim nFirst As Integer
        Dim nIdx As Integer
        Dim nCached As Integer
        Dim bDiffer As Boolean

        If Not mbLoaded OrElse nNumBars <= 0 Then Exit Sub
        If Not mcolBars.TryGetValue(tSymbol.sSymbol.ToUpper, atCached) Then Exit Sub

        nFirst = Math.Max(0, nNumBars - mnMaxNumBars)
        For nIdx = nFirst To nNumBars - 1
            Do While nCached < atCached.Length AndAlso atCached(nCached).dDate.Date < adDate(nIdx).Date
                nCached += 1
            Loop
            If nCached >= atCached.Length Then Exit For
            With atCached(nCached)
                If .dDate.Date <> adDate(nIdx).Date OrElse .tQuote.fClose <> afClose(nIdx) OrElse .tQuote.fOpen <> afOpen(nIdx) _
                    OrElse .tQuote.fHigh <> afHigh(nIdx) OrElse .tQuote.fLow <> afLow(nIdx) OrElse .tQuote.fVolume <> afVolume(nIdx) Then
                    bDiffer = True
                    Exit For
                End If
            End With
        Next nIdx
        If Not bDiffer Then Exit Sub

        ReDim atBars(nNumBars - nFirst - 1)
        For nIdx = nFirst To nNumBars - 1
            atBars(nIdx - nFirst).dDate = adDate(nIdx)
            atBars(nIdx - nFirst).tQuote.fOpen = afOpen(nIdx)
            atBars(nIdx - nFirst).tQuote.fHigh = afHigh(nIdx)
            atBars(nIdx - nFirst).tQuote.fLow = afLow(nIdx)
            atBars(nIdx - nFirst).tQuote.fClose = afClose(nIdx)
            atBars(nIdx - nFirst).tQuote.fVolume = afVolume(nIdx)
        Next nIdx
        mcolBars(tSymbol.sSymbol.ToUpper) = atBars
    End Sub

End Class
