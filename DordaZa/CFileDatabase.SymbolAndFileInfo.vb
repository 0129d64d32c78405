' Gives CFileDatabase its symbol and file information services over a directory tree rooted at
' msRootPath and split by country. Symbol info reads and writes go to the per-country, per-type
' CClientDatabase returned by GetSymbolsDatabase, and the overloads without a type walk
' manAllTypes and stop at the first match. Symbol lists and single-symbol info can also be built
' straight from binary history files under each country's History folder, where
' GetSymbolInfoFromFileInternal reads the header and the first, last and next-to-last bars. Quote,
' corrections, fundamentals, subscription and special-download folders are scanned for files whose
' names start with a yyyymmdd date, which FileToDate and the DateTo helpers convert in both
' directions, to find the newest dates, the latest write times and the files after a start date.
Imports AlbeTix
Imports OTUtility2008
Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip.Compression.Streams

Partial Public Class CFileDatabase
    Inherits COmniDatabase

    ''' <summary>
    ''' File extensions for quote, correction, history, split and symbol-update files; GetFileExt
    ''' maps each enuFileType to one of these, and the DateTo helpers append them to a yyyymmdd
    ''' name.
    ''' </summary>
    Public Const QUOTES_EXT As String = ".quo"
    Public Const CORRECTIONS_EXT As String = ".cor"
    Public Const CACHE_CORRECTIONS_EXT As String = ".ccr"
    Public Const HISTORY_EXT As String = ".his"
    Public Const SPLITS_EXT As String = ".spl"
    Public Const SYMUPD_EXT As String = ".ca"
    Public Const SYMUPDV2_EXT As String = ".ca2"

    ''' <summary>
    ''' Extensions for the fundamentals family of files, also returned by GetFileExt.
    ''' </summary>
    Public Const FUNDAMENTAL_EXT As String = ".fun"
    Public Const FUNCRITERIA_EXT As String = ".fcr"
    Public Const FUNINDGROUP_EXT As String = ".fgp"
    Public Const FUNLISTCAT_EXT As String = ".fct"
    Public Const FUNLISTS_EXT As String = ".fls"

    ''' <summary>
    ''' Extensions for upgrade, command and group files, mapped by GetFileExt like the others.
    ''' </summary>
    Public Const DBUPGRADE_EXT As String = ".dbu"
    Public Const SQLCMD_EXT As String = ".sql"
    Public Const FILECMD_EXT As String = ".fcm"
    Public Const GROUPTRADER_EXT As String = ".grp"

#Region " GetSymbolInfo methods "

    ''' <summary>
    ''' Tries the symbol databases of the country in manAllTypes order and returns True at the first
    ''' one that knows the symbol, so when a symbol exists under two types, the earlier type in
    ''' manAllTypes wins.
    ''' </summary>
    Public Function GetSymbolInfo(ByVal sCountry As String, ByVal sSymbol As String, ByRef tInfo As modNSDataStorage.TypeHistoryInfo) As Boolean
        Dim nType As Integer
        Dim oSymbolsDatabase As CClientDatabase

        For nType = 0 To manAllTypes.Length - 1
            ' GetSymbolsDatabase can return Nothing for a type that has no database, and such a
            ' type is simply skipped.
            oSymbolsDatabase = GetSymbolsDatabase(sCountry, manAllTypes(nType))
            If Not oSymbolsDatabase Is Nothing Then
                If oSymbolsDatabase.GetSymbolInfo(sSymbol, tInfo) Then Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Typed lookup: returns False both when no database exists for the country and type and when
    ''' that database lacks the symbol.
    ''' </summary>
    Public Function GetSymbolInfo(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal sSymbol As String, ByRef tInfo As modNSDataStorage.TypeHistoryInfo) As Boolean
        Dim oSymbolsDatabase As CClientDatabase

        oSymbolsDatabase = GetSymbolsDatabase(sCountry, nType)
        If oSymbolsDatabase Is Nothing Then Return False

        Return oSymbolsDatabase.GetSymbolInfo(sSymbol, tInfo)
    End Function

#End Region

#Region " SetSymbolInfo methods "

    ''' <summary>
    ''' Each setter below resolves the per-country, per-type database and silently does nothing when
    ''' none exists, so callers get no signal for a missing database except from the Boolean
    ''' SetHistoryInfo overload.
    ''' </summary>
    Public Sub SetSymbolInfo(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal sSymbol As String, ByVal tInfo As modNSDataStorage.TypeHistoryInfo, ByVal bRefresh As Boolean)
        Dim oSymbolsDatabase As CClientDatabase

        oSymbolsDatabase = GetSymbolsDatabase(sCountry, nType)
        If oSymbolsDatabase Is Nothing Then Exit Sub
        oSymbolsDatabase.SetSymbolInfo(sSymbol, tInfo, bRefresh)
    End Sub

    Public Sub SetHistoryStartDate(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal sSymbol As String, ByVal dStartDate As Date)
        Dim oSymbolsDatabase As CClientDatabase

        oSymbolsDatabase = GetSymbolsDatabase(sCountry, nType)
        If oSymbolsDatabase Is Nothing Then Exit Sub
        ' The False passed here means this path never asks the database to refresh, unlike
        ' SetSymbolInfo, which forwards bRefresh.
        oSymbolsDatabase.SetHistoryStartDate(sSymbol, dStartDate, False)
    End Sub

    ''' <summary>
    ''' Bulk form: only the first nNumSymbols entries of asSymbols and atInfo are meant, and both
    ''' arrays are passed through unchanged.
    ''' </summary>
    Public Sub SetSymbolInfo(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal asSymbols() As String, ByVal nNumSymbols As Integer, ByVal atInfo() As modNSDataStorage.TypeHistoryInfo)
        Dim oSymbolsDatabase As CClientDatabase

        oSymbolsDatabase = GetSymbolsDatabase(sCountry, nType)
        If oSymbolsDatabase Is Nothing Then Exit Sub
        oSymbolsDatabase.SetSymbolInfo(asSymbols, nNumSymbols, atInfo)
    End Sub

    Public Function SetHistoryInfo(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal sSymbol As String, ByVal tInfo As modNSDataStorage.TypeHistoryInfo, ByVal bRefresh As Boolean) As Boolean
        Dim oSymbolsDatabase As CClientDatabase

        oSymbolsDatabase = GetSymbolsDatabase(sCountry, nType)
        If oSymbolsDatabase Is Nothing Then Return False
        Return oSymbolsDatabase.SetHistoryInfo(sSymbol, tInfo, bRefresh)
    End Function

    ''' <summary>
    ''' Derives a history record from a bar array that is in date order and forwards it to the typed
    ''' SetHistoryInfo; with no bars it returns at once and stores nothing.
    ''' </summary>
    Public Sub SetHistoryInfo(ByVal tSymbol As modNSDataStorage.TypeSymbol, ByVal atBars() As modNSDataStorage.TypeBar, ByVal nNumBars As Integer, ByVal bStartDate As Boolean, ByVal bRefresh As Boolean)
        Dim tInfo As modNSDataStorage.TypeHistoryInfo

        If nNumBars = 0 Then Exit Sub

        tInfo.tSymbol = tSymbol

        If bStartDate Then
            ' The start date comes from the first bar only when bStartDate is set; otherwise the
            ' fixed early date below is stored.
            tInfo.dStartDate = atBars(0).dDate
        Else
            tInfo.dStartDate = #1/1/1900#
        End If

        ' The last bar gives the end date; with three bars, for instance, the end date is taken
        ' from atBars(2) and the previous close from atBars(1).
        tInfo.dEndDate = atBars(nNumBars - 1).dDate

        ' Set the Previous close.
        If nNumBars > 1 Then
            tInfo.fPrevClose = atBars(nNumBars - 2).tQuote.fClose
        Else
            ' With a single bar there is no previous close, and Single.MinValue marks that case
            ' here, whereas GetSymbolInfoFromFileInternal stores 0 for the same situation.
            tInfo.fPrevClose = Single.MinValue
        End If

        ' Set the last close and last volume.
        tInfo.tLastBar = atBars(nNumBars - 1).tQuote

        ' Routing uses the country and type inside tSymbol, so the symbol's own type decides which
        ' database receives the record.
        SetHistoryInfo(tSymbol.sCountry, tSymbol.nType, tSymbol.sSymbol, tInfo, bRefresh)
    End Sub

    Public Sub SetHistoryInfo(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal asSymbols() As String, ByVal nNumSymbols As Integer, ByVal atInfo() As modNSDataStorage.TypeHistoryInfo)
        Dim oSymbolsDatabase As CClientDatabase

        oSymbolsDatabase = GetSymbolsDatabase(sCountry, nType)
        If oSymbolsDatabase Is Nothing Then Exit Sub
        oSymbolsDatabase.SetHistoryInfo(asSymbols, nNumSymbols, atInfo)
    End Sub

#End Region

#Region " GetFieldDouble methods "

    ''' <summary>
    ''' Returns False when no database exists for the symbol's country and type; otherwise the
    ''' result and dValue come from that database's GetFieldDouble.
    ''' </summary>
    Public Function GetFieldDouble(ByVal tSymbol As modNSDataStorage.TypeSymbol, ByVal sField As String, ByRef dValue As Double) As Boolean
        Dim oSymbolsDatabase As CClientDatabase

        oSymbolsDatabase = GetSymbolsDatabase(tSymbol.sCountry, tSymbol.nType)
        If oSymbolsDatabase Is Nothing Then Return False
        Return oSymbolsDatabase.GetFieldDouble(tSymbol, sField, dValue)
    End Function

#End Region

#Region " RefreshSymbolInfo method "

    ''' <summary>
    ''' Asks the country and type database to reload, and does nothing when no such database exists.
    ''' </summary>
    Public Sub RefreshSymbolInfo(ByVal sCountry As String, ByVal nType As enuSymbolType)
        Dim oSymbolsDatabase As CClientDatabase

        oSymbolsDatabase = GetSymbolsDatabase(sCountry, nType)
        If oSymbolsDatabase Is Nothing Then Exit Sub
        oSymbolsDatabase.Refresh()
    End Sub

#End Region

#Region " GetSymbolListFromFiles methods "

    ''' <summary>
    ''' Concatenates the per-type lists for every entry of manAllTypes into one array; atSymbols is
    ''' reset to Nothing first, so it stays Nothing when no type yields any symbol.
    ''' </summary>
    Public Sub GetSymbolListFromFiles(ByVal sCountry As String, ByRef atSymbols() As modNSDataStorage.TypeHistoryInfo, ByRef nNumSymbols As Integer, ByVal oThread As CThread)
        Dim nType As Integer
        Dim atTemp() As modNSDataStorage.TypeHistoryInfo
        Dim nNumTemp As Integer

        nNumSymbols = 0
        atSymbols = Nothing
        For nType = 0 To manAllTypes.Length - 1
            GetSymbolListFromFiles(sCountry, manAllTypes(nType), atTemp, nNumTemp, oThread)
            If nNumTemp > 0 Then
                ' Grows the result by exactly the number of new entries and copies them after
                ' those already gathered, keeping earlier types first.
                ReDim Preserve atSymbols(nNumSymbols + nNumTemp - 1)
                atTemp.CopyTo(atSymbols, nNumSymbols)
                nNumSymbols += nNumTemp
            End If
        Next

    End Sub

    ''' <summary>
    ''' Maps the symbol type to its list folder name and delegates to the folder-based overload.
    ''' </summary>
    Public Sub GetSymbolListFromFiles(ByVal sCountry As String, ByVal nType As enuSymbolType, ByRef atSymbols() As modNSDataStorage.TypeHistoryInfo, ByRef nNumSymbols As Integer, ByVal oThread As CThread)
        GetSymbolListFromFiles(sCountry, SymbolTypeToList(nType), atSymbols, nNumSymbols, oThread)
    End Sub

    ''' <summary>
    ''' Scans &lt;root&gt;&lt;country&gt;\History\&lt;list&gt;\ where each subfolder holds .his
    ''' files, reading the header and bars of each file into one TypeHistoryInfo; a missing list
    ''' folder yields zero symbols.
    ''' </summary>
    Public Sub GetSymbolListFromFiles(ByVal sCountry As String, ByVal sList As String, ByRef atSymbols() As modNSDataStorage.TypeHistoryInfo, ByRef nNumSymbols As Integer, ByVal oThread As CThread)
        Dim nFile As Integer
        Dim asFiles() As System.IO.FileInfo
        Dim sPath As String
        Dim oDirInfo As System.IO.DirectoryInfo
        Dim oListInfo As System.IO.DirectoryInfo
        Dim nType As enuSymbolType

        nNumSymbols = 0

        sPath = msRootPath & sCountry & "\History\" & sList

        oListInfo = New System.IO.DirectoryInfo(sPath)
        If Not oListInfo.Exists Then Exit Sub

        ' The type is derived once from the list name and passed to every file read, where a $ or
        ' MG-digit symbol can still override it.
        nType = SymbolListToTypeEx(sList)

        For Each oDirInfo In oListInfo.GetDirectories

            ' Only files directly inside each subfolder are read; the list folder itself is not
            ' searched for .his files.
            asFiles = oDirInfo.GetFiles("*.his")

            ' Resize the data array so it can store the following results.
            ReDim Preserve atSymbols(nNumSymbols + asFiles.Length - 1)

            For nFile = 0 To asFiles.Length - 1

                ' Files that fail to read do not advance nNumSymbols, so the next file overwrites
                ' the slot, and the trim at the end drops unused slots.
                If GetSymbolInfoFromFileInternal(asFiles(nFile).FullName, nType, atSymbols(nNumSymbols)) Then
                    nNumSymbols += 1
                End If

                If Not oThread Is Nothing Then
                    ' Every hundredth file of a folder (nFile 0, 100, 200 and so on) yields the
                    ' worker thread for a moment; nFile restarts at each subfolder.
                    If nFile Mod 100 = 0 Then oThread.Sleep(1)
                End If

            Next

        Next

        ' Resize the data array to the actual number of results
        If nNumSymbols > 0 AndAlso atSymbols.Length <> nNumSymbols Then
            ' Trims the array to the symbols actually read, since the array was sized by file
            ' counts.
            ReDim Preserve atSymbols(nNumSymbols - 1)
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Builds the history path from the symbol's country, type folder, SymbolToPath subfolder and
    ''' SymbolToFile name plus .his, then reads its header and bars.
    ''' </summary>
    Public Function GetSymbolInfoFromFile(ByVal tSymbol As modNSDataStorage.TypeSymbol, ByRef tInfo As modNSDataStorage.TypeHistoryInfo) As Boolean
        Dim sFile As String

        sFile = msRootPath & tSymbol.sCountry & "\History\" & SymbolTypeToList(tSymbol.nType) & "\" & SymbolToPath(tSymbol.sSymbol) & "\" & SymbolToFile(tSymbol.sSymbol) & HISTORY_EXT

        Return GetSymbolInfoFromFileInternal(sFile, tSymbol.nType, tInfo)
    End Function

    ''' <summary>
    ''' Type-less lookup that searches the US tree only, trying each type in manAllTypes order and
    ''' returning at the first file that exists and reads.
    ''' </summary>
    Public Function GetSymbolInfoFromFile(ByVal sSymbol As String, ByRef tInfo As modNSDataStorage.TypeHistoryInfo) As Boolean
        Dim nType As Integer
        Dim sFile As String

        For nType = 0 To manAllTypes.Length - 1
            sFile = msRootPath & "US\History\" & SymbolTypeToList(manAllTypes(nType)) & "\" & SymbolToPath(sSymbol) & "\" & SymbolToFile(sSymbol) & HISTORY_EXT
            If GetSymbolInfoFromFileInternal(sFile, manAllTypes(nType), tInfo) Then Return True
        Next

        Return False
    End Function

#Region " GetLastQuotesDate methods "

    ''' <summary>
    ''' Newest quote or correction file date across all types of the US tree; it returns
    ''' Date.MinValue when no type has a dated file.
    ''' </summary>
    Public Function GetLastQuotesDate(ByVal bCorrections As Boolean) As Date
        Dim nType As Integer
        Dim dQuotesDate As Date
        Dim dLastQuotesDate As Date

        dLastQuotesDate = Date.MinValue

        For nType = 0 To manAllTypes.Length - 1
            dQuotesDate = GetLastQuotesDate(bCorrections, "US", manAllTypes(nType))
            If dQuotesDate > dLastQuotesDate Then dLastQuotesDate = dQuotesDate
        Next

        Return dLastQuotesDate
    End Function

#End Region

#Region " GetFundamentalFileInfo/GetSubscriptionFileInfo/GetFileInfo methods "

    ''' <summary>
    ''' The three wrappers below differ only in the folder they scan: fundamentals, a named
    ''' subscription, or quotes.
    ''' </summary>
    Public Function GetFundamentalFileInfo(ByVal nFileType As enuFileType, ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal dStartDate As Date, ByVal bModifiedDate As Boolean, ByRef atFileInfo() As modNSDataStorage.TypeFileInfo, ByRef nNumFiles As Integer) As Boolean
        Return GetFileInfoInternal(GetFundamentalsPath(sCountry, nSymbolType), nFileType, sCountry, nSymbolType, dStartDate, bModifiedDate, atFileInfo, nNumFiles)
    End Function

    Public Function GetSubscriptionFileInfo(ByVal nFileType As enuFileType, ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal sSubscription As String, ByVal dStartDate As Date, ByVal bModifiedDate As Boolean, ByRef atFileInfo() As modNSDataStorage.TypeFileInfo, ByRef nNumFiles As Integer) As Boolean
        Return GetFileInfoInternal(GetSubscriptionsPath(sCountry, nSymbolType, sSubscription), nFileType, sCountry, nSymbolType, dStartDate, bModifiedDate, atFileInfo, nNumFiles)
    End Function

    Public Function GetFileInfo(ByVal nFileType As enuFileType, ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal dStartDate As Date, ByVal bModifiedDate As Boolean, ByRef atFileInfo() As modNSDataStorage.TypeFileInfo, ByRef nNumFiles As Integer) As Boolean
        Return GetFileInfoInternal(GetQuotesPath(sCountry, nSymbolType), nFileType, sCountry, nSymbolType, dStartDate, bModifiedDate, atFileInfo, nNumFiles)
    End Function

    ''' <summary>
    ''' Gathers .ZIP files newer than dStartDate from four special-download folders into one array,
    ''' in this order: unversioned tables, protocol-versioned tables, unversioned product files,
    ''' then product files for the given version.
    ''' </summary>
    Public Function GetSpecialDownloadsFileInfo(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal sProtocolVersion As String, ByVal sProductName As String, ByVal sProductVersion As String, ByVal dStartDate As Date, ByVal bModifiedDate As Boolean, ByRef atFileInfo() As modNSDataStorage.TypeFileInfo, ByRef nNumFiles As Integer) As Boolean
        Dim sPath As String

        nNumFiles = 0

        ' Get the tables of non versioned releases.
        sPath = GetSpecialDownloadsPath(sCountry, nSymbolType)
        ' nNumFiles is passed ByRef, so each call appends after the entries of the previous
        ' folders instead of replacing them.
        GetDirectoryFileInfo(sPath, ".ZIP", dStartDate, bModifiedDate, atFileInfo, nNumFiles)

        ' Get the tables of versioned releases.
        sPath = GetSpecialDownloadsPathForProtocol(sCountry, nSymbolType, sProtocolVersion)
        GetDirectoryFileInfo(sPath, ".ZIP", dStartDate, bModifiedDate, atFileInfo, nNumFiles)

        ' Get the program of non versioned releases.
        sPath = GetSpecialDownloadsPathForProduct(sCountry, nSymbolType, sProductName, "")
        GetDirectoryFileInfo(sPath, ".ZIP", dStartDate, bModifiedDate, atFileInfo, nNumFiles)

        ' Get the program of versioned releases.
        sPath = GetSpecialDownloadsPathForProduct(sCountry, nSymbolType, sProductName, sProductVersion)
        GetDirectoryFileInfo(sPath, ".ZIP", dStartDate, bModifiedDate, atFileInfo, nNumFiles)

        ' True when any of the four folders contributed at least one file.
        Return nNumFiles > 0
    End Function

#End Region

#Region " GetFileInfoInternal methods "

    ''' <summary>
    ''' Appends to atFileInfo, from index nNumFiles on, every sExt file whose date CompareDates
    ''' ranks after dStartDate, then sorts the whole array, including entries appended by earlier
    ''' calls; it returns False with the array untouched when the folder is missing or has no
    ''' matching files.
    ''' </summary>
    Public Function GetDirectoryFileInfo(ByVal sPath As String, ByVal sExt As String, ByVal dStartDate As Date, ByVal bModifiedDate As Boolean, ByRef atFileInfo() As modNSDataStorage.TypeFileInfo, ByRef nNumFiles As Integer) As Boolean
        Dim oDirInfo As System.IO.DirectoryInfo
        Dim aoFiles() As System.IO.FileInfo
        Dim nFile As Integer
        Dim dFileDate As Date

        dFileDate = Date.MinValue

        oDirInfo = New System.IO.DirectoryInfo(sPath)
        If Not oDirInfo.Exists Then Return False

        ' GetFiles with a three-letter extension pattern can also return files whose extension
        ' only starts with it, so the exact extension is rechecked below with a case-insensitive
        ' compare.
        aoFiles = oDirInfo.GetFiles("*" & sExt)
        If aoFiles.Length = 0 Then Return False

        ' The array is first sized for every candidate file and trimmed after filtering.
        ReDim Preserve atFileInfo(nNumFiles + aoFiles.Length - 1)

        For nFile = 0 To aoFiles.Length - 1
            If String.Compare(aoFiles(nFile).Extension, sExt, True) = 0 Then

                If bModifiedDate Then
                    ' With bModifiedDate the file's last write time is the date; otherwise the
                    ' date is parsed from the name, and names not starting with a digit give
                    ' Date.MinValue and are left out.
                    dFileDate = aoFiles(nFile).LastWriteTime
                Else
                    dFileDate = FileToDate(aoFiles(nFile).Name)
                End If

                ' Only files strictly after the start date are kept, as judged by CompareDates
                ' returning a positive value.
                If dFileDate <> Date.MinValue AndAlso CompareDates(dFileDate, dStartDate) > 0 Then
                    atFileInfo(nNumFiles).sFileName = aoFiles(nFile).FullName
                    atFileInfo(nNumFiles).dFileDate = dFileDate
                    atFileInfo(nNumFiles).nFileSize = aoFiles(nFile).Length
                    atFileInfo(nNumFiles).dLastUpdated = aoFiles(nFile).LastWriteTime
                    nNumFiles += 1
                End If

            End If
        Next

        ' Resize the array to the actual number of entries.
        ReDim Preserve atFileInfo(nNumFiles - 1)

        ' Sort the values in increasing date order.
        Array.Sort(atFileInfo)

        Return nNumFiles > 0
    End Function

#End Region

#Region " GetQuoteUpdateTime methods "

    ''' <summary>
    ''' Latest write time of any .quo file across all types of the US tree; dLastUpdateTime starts
    ''' at the Date default, which is Date.MinValue, so the result is Date.MinValue when nothing is
    ''' found.
    ''' </summary>
    Public Function GetQuoteUpdateTime() As Date
        Dim nType As Integer
        Dim dModifiedTime As Date
        Dim dLastUpdateTime As Date

        For nType = 0 To manAllTypes.Length - 1
            dModifiedTime = GetQuoteUpdateTime("US", manAllTypes(nType))
            If dModifiedTime > dLastUpdateTime Then dLastUpdateTime = dModifiedTime
        Next

        Return dLastUpdateTime
    End Function

    ''' <summary>
    ''' Returns the newest LastWriteTime among the .quo files of the country and type quotes folder,
    ''' or Date.MinValue when the folder is missing or holds none.
    ''' </summary>
    Public Function GetQuoteUpdateTime(ByVal sCountry As String, ByVal nType As enuSymbolType) As Date
        Dim sQuotesPath As String
        Dim nFile As Integer
        Dim aoFiles() As System.IO.FileInfo
        Dim oDirInfo As System.IO.DirectoryInfo
        Dim dLastUpdateTime As Date

        sQuotesPath = GetQuotesPath(sCountry, nType)

        dLastUpdateTime = Date.MinValue

        oDirInfo = New System.IO.DirectoryInfo(sQuotesPath)
        If Not oDirInfo.Exists Then Return Date.MinValue

        aoFiles = oDirInfo.GetFiles("*.quo")

        For nFile = 0 To aoFiles.Length - 1
            ' Rechecks the exact extension, because the wildcard search can also match longer
            ' extensions that begin with .quo.
            If String.Compare(aoFiles(nFile).Extension, QUOTES_EXT, True) = 0 Then
                If aoFiles(nFile).LastWriteTime > dLastUpdateTime Then dLastUpdateTime = aoFiles(nFile).LastWriteTime
            End If
        Next

        Return dLastUpdateTime
    End Function

#End Region

#Region " GetLastQuotesDate method "

    ''' <summary>
    ''' Finds the newest date encoded in quote file names, or in correction file names when
    ''' bCorrections is set; this uses the name's yyyymmdd prefix, not the file's write time.
    ''' </summary>
    Public Function GetLastQuotesDate(ByVal bCorrections As Boolean, ByVal sCountry As String, ByVal nType As enuSymbolType) As Date
        Dim sQuotesPath As String
        Dim aoFiles() As System.IO.FileInfo
        Dim dFileDate As Date
        Dim dLastQuotesDate As Date
        Dim nFile As Integer
        Dim oDirInfo As System.IO.DirectoryInfo
        Dim sExt As String

        sQuotesPath = GetQuotesPath(sCountry, nType)

        dLastQuotesDate = Date.MinValue

        oDirInfo = New System.IO.DirectoryInfo(sQuotesPath)
        If Not oDirInfo.Exists Then Return Date.MinValue

        ' The extension is chosen once and used both for the search pattern and for the exact
        ' extension check.
        sExt = IIf(bCorrections, CORRECTIONS_EXT, QUOTES_EXT)

        aoFiles = oDirInfo.GetFiles("*" & sExt)

        For nFile = 0 To aoFiles.Length - 1
            If String.Compare(aoFiles(nFile).Extension, sExt, True) = 0 Then
                dFileDate = FileToDate(aoFiles(nFile).Name)

                ' Names without a leading digit parse to Date.MinValue and so never raise the
                ' result.
                If dFileDate <> Date.MinValue And dFileDate > dLastQuotesDate Then dLastQuotesDate = dFileDate
            End If
        Next

        Return dLastQuotesDate
    End Function

#End Region

#Region " GetLastUpdateTime methods "

    ''' <summary>
    ''' Latest write time of any file across the quotes folder and the four special-download
    ''' folders, plus the fundamentals folder when bFundamentals is set; missing folders contribute
    ''' Date.MinValue.
    ''' </summary>
    Public Function GetLastUpdateTime(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal bFundamentals As Boolean, ByVal sProtocolVersion As String, ByVal sProductName As String, ByVal sProductVersion As String) As Date
        Dim dDirectoryTime As Date
        Dim dLastUpdateTime As Date
        Dim nDir As Integer
        Dim nNumDirs As Integer
        ' The array holds eleven slots, of which five or six are filled here.
        Dim sPath(10) As String

        sPath(0) = GetQuotesPath(sCountry, nType)
        sPath(1) = GetSpecialDownloadsPath(sCountry, nType)
        sPath(2) = GetSpecialDownloadsPathForProtocol(sCountry, nType, sProtocolVersion)
        sPath(3) = GetSpecialDownloadsPathForProduct(sCountry, nType, sProductName, "")
        sPath(4) = GetSpecialDownloadsPathForProduct(sCountry, nType, sProductName, sProductVersion)

        ' Counts the fixed folders above so the optional fundamentals folder lands in the next
        ' free slot.
        nNumDirs = 5

        If bFundamentals Then
            sPath(nNumDirs) = GetFundamentalsPath(sCountry, nType)
            nNumDirs += 1
        End If

        dLastUpdateTime = Date.MinValue
        For nDir = 0 To nNumDirs - 1
            dDirectoryTime = GetDirectoryLastUpdateTime(sPath(nDir), "*.*")
            If dDirectoryTime > dLastUpdateTime Then dLastUpdateTime = dDirectoryTime
        Next

        Return dLastUpdateTime
    End Function

    ''' <summary>
    ''' Latest write time among files of one file type in the quotes folder only, found with the
    ''' wildcard mask built from GetFileExt.
    ''' </summary>
    Public Function GetLastUpdateTime(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal nFileType As enuFileType) As Date
        Dim dDirectoryTime As Date
        Dim dLastUpdateTime As Date
        Dim nDir As Integer
        Dim nNumDirs As Integer
        Dim sPath(10) As String

        sPath(0) = GetQuotesPath(sCountry, nType)
        nNumDirs = 1

        dLastUpdateTime = Date.MinValue
        For nDir = 0 To nNumDirs - 1
            ' GetFileExt throws for an unmapped enuFileType, so an unsupported type raises an
            ' exception here instead of returning Date.MinValue.
            dDirectoryTime = GetDirectoryLastUpdateTime(sPath(nDir), "*" & GetFileExt(nFileType))
            If dDirectoryTime > dLastUpdateTime Then dLastUpdateTime = dDirectoryTime
        Next

        Return dLastUpdateTime
    End Function

    ''' <summary>
    ''' Latest write time of any file in the given subscription folder.
    ''' </summary>
    Public Function GetSubscriptionFilesLastUpdated(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal sSubscription As String) As Date
        Return GetDirectoryLastUpdateTime(GetSubscriptionsPath(sCountry, nType, sSubscription), "*.*")
    End Function

#End Region

#Region " GetDirectoryLastUpdateTime method "

    ''' <summary>
    ''' Newest LastWriteTime among the files in sDir matching sMask, or Date.MinValue when the
    ''' folder is missing or empty.
    ''' </summary>
    Public Function GetDirectoryLastUpdateTime(ByVal sDir As String, ByVal sMask As String) As Date
        Dim nFile As Integer
        Dim aoFiles() As System.IO.FileInfo
        Dim oDirInfo As System.IO.DirectoryInfo
        Dim dLastUpdateTime As Date

        dLastUpdateTime = Date.MinValue

        oDirInfo = New System.IO.DirectoryInfo(sDir)
        If Not oDirInfo.Exists Then Return Date.MinValue

        ' sMask is used directly as the search pattern, so a mask without wildcards only matches a
        ' file named exactly like the mask.
        aoFiles = oDirInfo.GetFiles(sMask)

        For nFile = 0 To aoFiles.Length - 1
            ' Make sure we are checking for files that have either a extension or
            ' a wildcard.
            If sMask.IndexOfAny("*?".ToCharArray) >= 0 OrElse _
                    String.Compare(aoFiles(nFile).Extension, sMask, True) = 0 Then
                If aoFiles(nFile).LastWriteTime > dLastUpdateTime Then dLastUpdateTime = aoFiles(nFile).LastWriteTime
            End If
        Next

        Return dLastUpdateTime
    End Function

#End Region

#Region " file to date functions "

    ''' <summary>
    ''' Reads a date from a file name whose first eight characters are four year digits, two month
    ''' digits and two day digits; a name that does not start with a digit gives Date.MinValue
    ''' instead.
    ''' </summary>
    Public Shared Function FileToDate(ByVal sFile As String) As Date
        Dim nYear As Integer
        Dim nMonth As Integer
        Dim nDay As Integer

        If Not Char.IsDigit(sFile.Chars(0)) Then
            Return Date.MinValue
        End If

        ' Only the first character is checked for a digit, so a name shorter than eight characters
        ' or with non-digits later makes Substring, Integer.Parse or the Date constructor throw.
        nYear = Integer.Parse(sFile.Substring(0, 4))
        nMonth = Integer.Parse(sFile.Substring(4, 2))
        nDay = Integer.Parse(sFile.Substring(6, 2))

        Return New Date(nYear, nMonth, nDay)
    End Function

    ''' <summary>
    ''' Inverse of FileToDate: year padded to four digits, month and day to two, then the quote
    ''' extension, so the name sorts in date order.
    ''' </summary>
    Public Shared Function DateToQuoteFile(ByVal dDate As Date) As String
        Return Format(dDate.Year, "0000") & Format(dDate.Month, "00") & Format(dDate.Day, "00") & QUOTES_EXT
    End Function

    Public Shared Function DateToFundamentalFile(ByVal dDate As Date) As String
        Return Format(dDate.Year, "0000") & Format(dDate.Month, "00") & Format(dDate.Day, "00") & FUNDAMENTAL_EXT
    End Function

    Public Shared Function DateToFunCriteriaFile(ByVal dDate As Date) As String
        Return Format(dDate.Year, "0000") & Format(dDate.Month, "00") & Format(dDate.Day, "00") & FUNCRITERIA_EXT
    End Function

    Public Shared Function DateToFundamentalListFile(ByVal dDate As Date) As String
        Return Format(dDate.Year, "0000") & Format(dDate.Month, "00") & Format(dDate.Day, "00") & FUNLISTS_EXT
    End Function

    ''' <summary>
    ''' Same yyyymmdd form with no extension, for callers that add their own suffix.
    ''' </summary>
    Public Shared Function DateToFile(ByVal dDate As Date) As String
        Return Format(dDate.Year, "0000") & Format(dDate.Month, "00") & Format(dDate.Day, "00")
    End Function

    ''' <summary>
    ''' Yields yyyymmdd, a dot, the subscription name, then the subscriptions extension; FileToDate
    ''' can read such names back since the date still leads.
    ''' </summary>
    Public Shared Function DateToSubscriptionsFile(ByVal dDate As Date, ByVal sSubscription As String) As String
        Return Format(dDate.Year, "0000") & Format(dDate.Month, "00") & Format(dDate.Day, "00") & "." & sSubscription & SUBSCRIPTIONS_EXT
    End Function


    ''' <summary>
    ''' Maps a subscription type to the name used in subscription files, and throws CNSException
    ''' with enuInvalidArgument for any type not listed.
    ''' </summary>
    Public Shared Function SubscriptionsTypeToString(ByVal nSubscriptionType As enuSubscriptionType) As String
        Select Case nSubscriptionType

            Case enuSubscriptionType.enuNone
                Return "NONE"

            Case enuSubscriptionType.enuSqueezeTrigger
                Return "SqueezeTrigger"

            Case enuSubscriptionType.enuPatternScans
                ' Do not remove this case, it just ensures backward compatibility
                ' with existing subscription files.
                Return "PatternScans"

            Case Else
                Throw New CNSException(enuNSError.enuInvalidArgument, "Invalid Subscription Type.")

        End Select
    End Function

    ''' <summary>
    ''' Maps a subscription term to its upper-case name, and throws CNSException for any term not
    ''' listed.
    ''' </summary>
    Public Shared Function SubscriptionsTermToString(ByVal nTerm As enuSubscriptionTerm) As String
        Select Case nTerm

            Case enuSubscriptionTerm.enuNone
                Return "NONE"

            Case enuSubscriptionTerm.enuAll
                Return "ALL"

            Case enuSubscriptionTerm.enuLongTerm
                Return "LONG"

            Case enuSubscriptionTerm.enuShortTerm
                Return "SHORT"

            Case Else
                Throw New CNSException(enuNSError.enuInvalidArgument, "Invalid  Subscription Term.")

        End Select
    End Function

    ''' <summary>
    ''' Formats as MM/dd/yyyy whatever the current culture, adding a 24-hour HH:mm:ss part only when
    ''' the time of day is not exactly midnight.
    ''' </summary>
    Public Shared Function DateFormatToUS(ByVal dDate As Date) As String
        Dim sDate As String

        sDate = Format(Month(dDate), "00") & "/" & Format(dDate.Day, "00") & "/" & Format(dDate.Year, "0000")
        ' A date at exactly midnight therefore comes out with no time part at all.
        If dDate.TimeOfDay.Ticks <> 0 Then sDate &= " " & Format(dDate.Hour, "00") & ":" & Format(dDate.Minute, "00") & ":" & Format(dDate.Second, "00")

        Return sDate
    End Function

    ''' <summary>
    ''' Returns the extension for a file type; types without a Case fall out of the Select and reach
    ''' the Throw below, so the function never returns Nothing.
    ''' </summary>
    Public Shared Function GetFileExt(ByVal nFileType As enuFileType) As String
        Select Case nFileType
            Case enuFileType.enuQuote
                Return QUOTES_EXT
            Case enuFileType.enuCorrections
                Return CORRECTIONS_EXT
            Case enuFileType.enuCacheCorrections
                Return CACHE_CORRECTIONS_EXT
            Case enuFileType.enuSplits
                Return SPLITS_EXT
            Case enuFileType.enuHistory
                Return HISTORY_EXT
            Case enuFileType.enuSymbolInfo
                Return SYMUPD_EXT
            Case enuFileType.enuSymbolInfoV2
                Return SYMUPDV2_EXT

            Case enuFileType.enuFundamental
                Return FUNDAMENTAL_EXT
            Case enuFileType.enuFunCriteria
                Return FUNCRITERIA_EXT
            Case enuFileType.enuFunIndustryGroup
                Return FUNINDGROUP_EXT
            Case enuFileType.enuFunLists
                Return FUNLISTS_EXT
            Case enuFileType.enuFunFolders
                Return FUNLISTCAT_EXT

            Case enuFileType.enuDatabaseUpdate
                Return DBUPGRADE_EXT
            Case enuFileType.enuSQLCommands
                Return SQLCMD_EXT
            Case enuFileType.enuFileCommands
                Return FILECMD_EXT
            Case enuFileType.enuGroupTrader
                Return GROUPTRADER_EXT
            Case enuFileType.enuSubscriptions
                Return SUBSCRIPTIONS_EXT
        End Select

        Throw New CNSException(enuNSError.enuInvalidArgument, "Invalid file type.")
    End Function

#End Region

#Region " SaveCorporateActionsRecord method "

    ''' <summary>
    ''' Appends one record to the corporate-actions file of a day by copying the current file to a
    ''' TMP sibling, appending to the copy, then swapping it in, so the file is only replaced after
    ''' the write succeeds.
    ''' </summary>
    Public Sub SaveCorporateActionsRecord(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date, ByVal oRow As System.Data.DataRow, ByVal sExceptColumns As String)
        Dim swFile As System.IO.StreamWriter
        Dim sFile As String
        Dim sTempFile As String
        Dim sQuotesPath As String

        sQuotesPath = GetQuotesPath(sCountry, nType)

        ' The quotes folder is created on first use so the temporary file can be written there.
        If Not DirectoryExists(sQuotesPath) Then
            MkDir(sQuotesPath)
        End If

        sFile = GetCorporateActionsFileName(sCountry, nType, dDate)

        sTempFile = sFile & "TMP"

        ' Without an existing file the temporary file starts empty, and the StreamWriter below
        ' creates it.
        If File.Exists(sFile) Then File.Copy(sFile, sTempFile)

        ' The True argument opens the writer in append mode, so the new record follows the copied
        ' content.
        swFile = New StreamWriter(sTempFile, True)
        Try

            SaveCorporateActionsRecord(swFile, oRow, sExceptColumns)

            ' Lock the file after creation to ensure file consistency.
            LockFile(sFile, FileShare.None, LOCK_TIMEOUT)

            ' The old file is removed and the writer closed before the rename, since Rename needs
            ' the target name free and the source no longer open.
            File.Delete(sFile)

            swFile.Close()

            Rename(sTempFile, sFile)

        Finally
            ' Cleanup runs on every path: after a successful rename the TMP file no longer exists,
            ' while after a failure the partial TMP copy is deleted and the original file is left
            ' in place.
            swFile.Close()
            If File.Exists(sTempFile) Then File.Delete(sTempFile)
            UnlockFile(sFile)
        End Try
    End Sub

#End Region

#Region " GetSymbolInfoFromFileInternal method "

    ''' <summary>
    ''' Reads a history file's header, first bar, last bar and next-to-last bar to fill tInfo
    ''' without loading the bars in between; it returns False only when the file is missing, while a
    ''' read error or a header version above 2 throws.
    ''' </summary>
    Private Function GetSymbolInfoFromFileInternal(ByVal sFile As String, ByVal nSymbolType As enuSymbolType, ByRef tInfo As modNSDataStorage.TypeHistoryInfo) As Boolean
        Dim tBar As modNSDataStorage.TypeBar
        Dim tHeader As modNSDataStorage.TypeHistHeader

        If Not FileExists(sFile) Then Return False

        Dim oStream As Stream = New FileStream(sFile, FileMode.Open, FileAccess.Read)
        Dim oReader As BinaryReader = New BinaryReader(oStream, System.Text.Encoding.ASCII)
        Try

            tHeader.FromBinary(oReader)

            ' Versions above 2 are rejected as corrupt before any other header field is trusted.
            If tHeader.nVersion > 2 Then
                Throw New ApplicationException(sFile & ": Invalid file version (" & tHeader.nVersion & "). Possible corrupted file.")
            End If

            ' The symbol comes from the file header, but its type is first forced to the caller's
            ' type and then overridden by the name rules below.
            tInfo.tSymbol = tHeader.tSymbol

            ' Change the symbol type according to the caller's preference.
            tInfo.tSymbol.nType = nSymbolType

            ' Adjust the symbols' type.
            If tInfo.tSymbol.sSymbol.Chars(0) = "$"c Then
                ' A symbol beginning with $ is always treated as an index, whatever type the
                ' caller passed.
                tInfo.tSymbol.nType = enuSymbolType.enuIndex
            ElseIf tInfo.tSymbol.sSymbol.Length > 2 AndAlso tInfo.tSymbol.sSymbol.Substring(0, 2).ToUpper = "MG" AndAlso Char.IsDigit(tInfo.tSymbol.sSymbol.Chars(2)) Then
                ' A symbol starting with MG, in any case, followed by a digit is treated as a
                ' mutual fund; the Length check keeps Chars(2) in range.
                tInfo.tSymbol.nType = enuSymbolType.enuMutualFund
            End If

            tInfo.sFile = sFile

            ' Bars have a fixed size per price type, so the count is the data length after the
            ' header divided by that size; with a 1000-byte file, a 40-byte header and 32-byte
            ' bars it gives 960 \ 32 = 30 bars, and any trailing partial bar is ignored.
            tInfo.nNumBars = (oStream.Length - tHeader.nSize) \ modNSDataStorage.TypeBar.Size(tHeader.nPriceType)

            ' A file with a header but no bars gets the same fixed early start and end dates and
            ' keeps whatever tLastBar and fPrevClose tInfo already held.
            If tInfo.nNumBars = 0 Then
                tInfo.dStartDate = #1/1/1900#
                tInfo.dEndDate = #1/1/1900#
            Else
                ' The reader sits right after the header here, so the next read yields the first
                ' bar.
                tBar.FromBinary(oReader, tHeader.nPriceType)
                tInfo.dStartDate = tBar.dDate

                ' Seeking one bar size back from the end positions the reader on the last bar,
                ' independent of how many bars precede it.
                oReader.BaseStream.Seek(-modNSDataStorage.TypeBar.Size(tHeader.nPriceType), SeekOrigin.End)
                tBar.FromBinary(oReader, tHeader.nPriceType)
                tInfo.dEndDate = tBar.dDate

                tInfo.tLastBar = tBar.tQuote

                If tInfo.nNumBars > 1 Then
                    ' Two bar sizes back from the end gives the next-to-last bar, whose close
                    ' becomes the previous close.
                    oReader.BaseStream.Seek(-2 * modNSDataStorage.TypeBar.Size(tHeader.nPriceType), SeekOrigin.End)
                    tBar.FromBinary(oReader, tHeader.nPriceType)
                    tInfo.fPrevClose = tBar.tQuote.fClose
                Else
                    tInfo.fPrevClose = 0
                End If
            End If

        Finally
            ' Closing the reader also closes the FileStream under it, on success and on exception
            ' alike.
            oReader.Close()
        End Try

        Return True
    End Function

#End Region

End Class
