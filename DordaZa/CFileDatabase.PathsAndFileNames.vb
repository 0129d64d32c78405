' Maps a country, symbol type, date or symbol to the folders and file names of a file-based market
' database, and copies, finds, reads or deletes files by those names. Most builders come in pairs:
' a Shared version takes an explicit root, and an instance version supplies msRootPath. The
' quotes, corrections, splits, corporate-action and command files all share one Quotes folder per
' country and list, told apart only by extension. History files sit under History, in a subfolder
' from SymbolToPath, and are named by SymbolToFile. The bar-search helpers read a history header
' and then walk fixed-size bars backward from the end of the file.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Text
Imports AlbeTix

Partial Public Class CFileDatabase
    Inherits COmniDatabase

    '########################################################################################################################
    ' Constants
    '########################################################################################################################

    Public Const INVALID_FILE_CHARS As String = "\/:*?""<>|"

    '########################################################################################################################
    ' Member variables
    '########################################################################################################################

    Private madbSymbols() As CClientDatabase ' Symbol info databases
    ''' <summary>
    ''' Reserved names that SymbolToFile must not produce. An entry ending in "?" is a template
    ''' matched against its stem plus each digit 1 to 9. The array must be filled before
    ''' SymbolToFile runs, because that method reads its Length.
    ''' </summary>
    Private Shared masInvalidFileName() As String


    '########################################################################################################################
    ' Public interface
    '########################################################################################################################

    Public Function CopyHistory(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal sDstDbDir As String) As Integer
        ' Ensures a trailing backslash so the relative folder can be appended directly. An empty
        ' sDstDbDir makes Chars(-1) throw.
        If sDstDbDir.Chars(sDstDbDir.Length - 1) <> "\" Then sDstDbDir &= "\"
        Dim asSrcHistFiles() As String, nNumFiles As Integer, nFile As Integer
        ' Collects every *.his file one folder level below the type's History folder; nNumFiles is
        ' the count to copy and the value returned.
        Call GetHistoryFiles(sCountry, nType, asSrcHistFiles, nNumFiles)
        For nFile = 0 To nNumFiles - 1
            Dim ofiSrcHistFile As New FileInfo(asSrcHistFiles(nFile))
            Dim sDstPath As String, sDstHistFile As String
            ' The destination folder is sDstDbDir plus the source folder name with its first
            ' msRootPath.Length + 1 characters removed. This keeps the subfolder structure under
            ' the new root.
            sDstPath = sDstDbDir & ofiSrcHistFile.DirectoryName.Substring(msRootPath.Length + 1)
            If Not OTUtility2008.modAppUtils.DirectoryExists(sDstPath) Then MkDir(sDstPath)
            sDstHistFile = sDstPath & "\" & ofiSrcHistFile.Name
            ' Overwrite is True, so copying into an existing database replaces older history files
            ' instead of throwing.
            ofiSrcHistFile.CopyTo(sDstHistFile, True)
        Next nFile
        Return nNumFiles
    End Function

    Public Sub CopyHistory(ByVal tSrcSym As TypeSymbol, ByVal tDstSym As TypeSymbol)
        ' A missing source history is a silent no-op, and the destination is left as it was.
        If Not HistoryExists(tSrcSym) Then Exit Sub
        Dim sSrcHistFile As String, sDstHistFile As String
        sSrcHistFile = GetHistoryFileName(tSrcSym)
        sDstHistFile = GetHistoryFileName(tDstSym)
        ' File.Copy is called without the overwrite flag, so an existing destination must be
        ' deleted first or the copy would throw.
        If System.IO.File.Exists(sDstHistFile) Then System.IO.File.Delete(sDstHistFile)
        System.IO.File.Copy(sSrcHistFile, sDstHistFile)
    End Sub

    Public Sub CopyHistoryUpdateFile(ByVal sCountry As String, ByVal nType As AlbeTix.enuSymbolType, ByVal sHistFile As String)
        ' Get symbol from file and separate it into components
        Dim dDate As Date = Nothing, sSymbol As String
        ' The parsed date is not used here; only the symbol decides the target history file.
        ParseHistoryUpdateFile(sHistFile, dDate, sSymbol)

        ' Construct symbol out of its components
        Dim tSymbol As TypeSymbol
        ' The exchange argument is left empty, so the target path depends only on symbol, country
        ' and type.
        tSymbol = New TypeSymbol(sSymbol, sCountry, "", nType)

        ' Copy history file to history database
        Dim sHist As String
        sHist = GetHistoryFileName(tSymbol)
        ' The update file replaces the whole history file for that symbol (overwrite True).
        File.Copy(sHistFile, sHist, True)
    End Sub

    ''' <summary>
    ''' Reads back names of the form GetHistoryUpdateFileName writes: date, dot, file-safe symbol,
    ''' extension. The symbol is returned as it appears in the file name, and no "{code}" escapes
    ''' are decoded.
    ''' </summary>
    Public Shared Sub ParseHistoryUpdateFile(ByVal sFile As String, ByRef dDate As Date, ByRef sSymbol As String)
        Dim ofi As New FileInfo(sFile)
        Dim sParts() As String = ofi.Name.Split("."c)
        ' With three or more dot-separated parts, the first is the date and the last is the
        ' extension. Everything in between is the symbol. For example, "D.AB.C.his" gives date
        ' part "D" and symbol "AB.C".
        If sParts.Length > 2 Then
            ' Get date
            dDate = FileToDate(sParts(0))

            ' Get symbol
            sSymbol = sParts(1)
            For i As Integer = 2 To sParts.Length - 2
                sSymbol &= "." & sParts(i)
            Next i
        Else
            ' Two parts or fewer, such as "ABC.his", means there is no date part. The 1/1/1900
            ' sentinel is returned, and the first part is the symbol.
            dDate = #1/1/1900#
            sSymbol = sParts(0)
        End If
    End Sub

    Public Sub GetHistoryFiles(ByVal sCountry As String, ByVal nType As AlbeTix.enuSymbolType, ByRef asFiles() As String, ByRef nNumFiles As Integer)
        ' Converts the type to its list folder name and delegates to the string overload.
        GetHistoryFiles(sCountry, SymbolTypeToList(nType), asFiles, nNumFiles)
    End Sub

    ''' <summary>
    ''' Scans only the immediate subfolders of History\list, which are the per-initial folders from
    ''' SymbolToPath. Files lying directly in the list folder are not collected. If the folder does
    ''' not exist, nNumFiles is 0 and asFiles is returned unchanged.
    ''' </summary>
    Public Sub GetHistoryFiles(ByVal sCountry As String, ByVal sList As String, ByRef asFiles() As String, ByRef nNumFiles As Integer)
        Dim odiHistPath As DirectoryInfo, odiSubPaths() As DirectoryInfo, odiSubPath As DirectoryInfo
        Dim oFiles() As FileInfo, nFile As Integer
        Dim sHistPath As String
        nNumFiles = 0
        ' msRootPath is joined to the country directly, with no separator added, unlike the Shared
        ' path builders that insert "\".
        sHistPath = msRootPath & sCountry & "\History\" & sList
        odiHistPath = New DirectoryInfo(sHistPath)
        If Not odiHistPath.Exists Then Exit Sub
        odiSubPaths = odiHistPath.GetDirectories
        For Each odiSubPath In odiSubPaths
            ' The .NET "*.his" pattern also matches longer extensions that begin with ".his", such
            ' as ".hist".
            oFiles = odiSubPath.GetFiles("*.his")
            ' Grows the array by this folder's file count while keeping earlier entries. An empty
            ' folder when nothing has been found yet produces a zero-length array.
            ReDim Preserve asFiles(nNumFiles + oFiles.Length - 1)
            For nFile = 0 To oFiles.Length - 1
                asFiles(nNumFiles) = oFiles(nFile).FullName
                nNumFiles = nNumFiles + 1
            Next nFile
        Next odiSubPath
        ' Leaves asFiles as a zero-length array, not Nothing, when subfolders exist but contain no
        ' history files.
        If asFiles Is Nothing OrElse asFiles.Length <> nNumFiles Then ReDim Preserve asFiles(nNumFiles - 1)
    End Sub

    ''' <summary>
    ''' Returns the folder holding a file type. Only enuHistory uses sSymbol, adding the symbol's
    ''' initial subfolder. Symbol info, SQL and file commands all share the quotes folder, and
    ''' corrections and cache corrections resolve to it through GetCorrectionsPath.
    ''' </summary>
    Public Overloads Function GetPath(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal nFileType As enuFileType, ByVal sSymbol As String) As String
        Select Case nFileType
            Case enuFileType.enuQuote
                Return GetQuotesPath(sCountry, nType)
            Case enuFileType.enuCorrections
                Return GetCorrectionsPath(sCountry, nType)
            Case enuFileType.enuCacheCorrections
                Return GetCorrectionsPath(sCountry, nType)
            Case enuFileType.enuSplits
                Return GetSplitsPath(sCountry, nType)
            Case enuFileType.enuSymbolInfo
                Return GetQuotesPath(sCountry, nType)
            Case enuFileType.enuSymbolInfoV2
                Return GetQuotesPath(sCountry, nType)
            Case enuFileType.enuSQLCommands
                Return GetQuotesPath(sCountry, nType)
            Case enuFileType.enuFileCommands
                Return GetQuotesPath(sCountry, nType)
            Case enuFileType.enuFundamental
                Return GetFundamentalsPath(sCountry, nType)
            Case enuFileType.enuGroupTrader
                Return GetFundamentalsPath(sCountry, nType)
            Case enuFileType.enuSubscriptions
                Return GetSubscriptionsPath(sCountry, nType, "")
            Case enuFileType.enuHistory
                Dim tSymbol As New TypeSymbol(sSymbol, sCountry, "", nType)
                Return GetHistoryPath(tSymbol)
            Case Else
                ' Any type with no folder mapping throws, and the message includes the numeric
                ' enum value.
                Throw New ApplicationException("Invalid file type: " & CStr(CInt(nFileType)))
        End Select
    End Function

    Public Function GetQuotesPath(ByVal sCountry As String, ByVal nType As enuSymbolType) As String
        Return GetQuotesPath(msRootPath, sCountry, nType)
    End Function

    ''' <summary>
    ''' For example, root "C:\Db", country "US" and list L give "C:\Db\US\Quotes\L". A root that
    ''' already ends in "\" gets a doubled separator.
    ''' </summary>
    Public Shared Function GetQuotesPath(ByVal sRootPath As String, ByVal sCountry As String, ByVal nType As enuSymbolType) As String
        Return sRootPath & "\" & sCountry & "\Quotes\" & SymbolTypeToList(nType)
    End Function

    Public Function GetFundamentalsPath(ByVal sCountry As String, ByVal nType As enuSymbolType) As String
        Return GetFundamentalsPath(msRootPath, sCountry, nType)
    End Function

    ''' <summary>
    ''' nType is not part of the result, so every symbol type of a country shares one Fundamentals
    ''' folder. The path already ends in "\".
    ''' </summary>
    Public Shared Function GetFundamentalsPath(ByVal sRootPath As String, ByVal sCountry As String, ByVal nType As enuSymbolType) As String
        Return sRootPath & "\" & sCountry & "\Fundamentals\"
    End Function

    ''' <summary>
    ''' Corrections live beside the quote files and are told apart only by extension in
    ''' GetCorrectionsFileName.
    ''' </summary>
    Public Function GetCorrectionsPath(ByVal sCountry As String, ByVal nType As enuSymbolType) As String
        Return GetQuotesPath(sCountry, nType)
    End Function

    Public Shared Function GetCorrectionsPath(ByVal sRootPath As String, ByVal sCountry As String, ByVal nType As enuSymbolType) As String
        Return GetQuotesPath(sRootPath, sCountry, nType)
    End Function

    Public Function GetDBUpgradePath(ByVal sCountry As String, ByVal nType As enuSymbolType) As String
        Return GetDBUpgradePath(msRootPath, sCountry, nType)
    End Function

    ''' <summary>
    ''' DB upgrade files are stored in the fundamentals folder.
    ''' </summary>
    Public Shared Function GetDBUpgradePath(ByVal sRootPath As String, ByVal sCountry As String, ByVal nType As enuSymbolType) As String
        Return GetFundamentalsPath(sRootPath, sCountry, nType)
    End Function

    Public Function GetHistoryPath(ByVal sCountry As String, ByVal nType As AlbeTix.enuSymbolType) As String
        Return msRootPath & sCountry & "\History\" & SymbolTypeToList(nType)
    End Function

    Public Shared Function GetHistoryPath(ByVal sRootPath As String, ByVal sCountry As String, ByVal nType As AlbeTix.enuSymbolType) As String
        Return sRootPath & "\" & sCountry & "\History\" & SymbolTypeToList(nType)
    End Function

    ''' <summary>
    ''' Adds the single-character subfolder from SymbolToPath, which spreads history files across
    ''' folders by the symbol's first letter or digit.
    ''' </summary>
    Private Function GetHistoryPath(ByVal tSymbol As TypeSymbol) As String
        Return GetHistoryPath(tSymbol.sCountry, tSymbol.nType) & "\" & SymbolToPath(tSymbol.sSymbol)
    End Function

    Public Function GetSplitsPath(ByVal sCountry As String, ByVal nType As enuSymbolType) As String
        Return GetSplitsPath(msRootPath, sCountry, nType)
    End Function

    Public Shared Function GetSplitsPath(ByVal sRootPath As String, ByVal sCountry As String, ByVal nType As enuSymbolType) As String
        Return sRootPath & "\" & sCountry & "\Quotes\" & SymbolTypeToList(nType)
    End Function

    Public Function GetSpecialDownloadsPath(ByVal sCountry As String, ByVal nType As enuSymbolType) As String
        Return msRootPath & "\" & sCountry & "\SpecialDownloads\" & SymbolTypeToList(nType)
    End Function

    ''' <summary>
    ''' Appends the protocol version as a subfolder only when it is non-empty. Length is used as a
    ''' Boolean, where nonzero is true, under Option Strict Off.
    ''' </summary>
    Public Function GetSpecialDownloadsPathForProtocol(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal sProtocolVersion As String) As String
        Dim sPath As String
        sPath = GetSpecialDownloadsPath(sCountry, nType)
        If sProtocolVersion.Length Then sPath &= "\" & sProtocolVersion
        Return sPath
    End Function

    Public Function GetSpecialDownloadsPathForProduct(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal sProductName As String, ByVal sProductVersion As String) As String
        Dim sPath As String
        sPath = GetSpecialDownloadsPath(sCountry, nType)
        ' The product version is only used inside a product folder. A version with an empty
        ' product name is ignored.
        If sProductName.Length Then
            sPath &= "\" & sProductName
            If sProductVersion.Length Then sPath &= "\" & sProductVersion
        End If
        Return sPath
    End Function

    Public Function GetQuotesFileName(ByVal sCountry As String, ByVal nType As enuSymbolType, _
        ByVal dDate As Date) As String
        Return GetQuotesPath(sCountry, nType) & "\" & DateToFile(dDate) & CFileDatabase.QUOTES_EXT
    End Function

    Public Function GetCorrectionsFileName(ByVal sCountry As String, ByVal nType As enuSymbolType, _
        ByVal bCacheCorr As Boolean, ByVal dDate As Date) As String
        ' IIf picks the cache or the regular corrections extension. Both files share the same
        ' date-based base name in the quotes folder.
        Return GetQuotesPath(sCountry, nType) & "\" & DateToFile(dDate) & _
            IIf(bCacheCorr, CFileDatabase.CACHE_CORRECTIONS_EXT, CFileDatabase.CORRECTIONS_EXT)
    End Function

    Public Function GetHistoryFileName(ByVal tSymbol As TypeSymbol) As String
        ' For example, symbol "A/B" gives subfolder "A" and file name "A{47}B" plus the history
        ' extension.
        Return GetHistoryPath(tSymbol) & "\" & SymbolToFile(tSymbol.sSymbol) & CFileDatabase.HISTORY_EXT
    End Function

    Public Function GetHistoryUpdateFileName(ByVal dDate As Date, ByVal tSymbol As TypeSymbol) As String
        ' Update files sit in the quotes folder, not under History. The date prefix and dot
        ' separator are what ParseHistoryUpdateFile splits on.
        Return GetQuotesPath(tSymbol.sCountry, tSymbol.nType) & "\" & DateToFile(dDate) & "." & _
            SymbolToFile(tSymbol.sSymbol) & CFileDatabase.HISTORY_EXT
    End Function

    Public Shared Function GetCorporateActionsFileName(ByVal sRootPath As String, ByVal sCountry As String, ByVal nType As enuSymbolType, _
        ByVal dDate As Date) As String
        Return GetQuotesPath(sRootPath, sCountry, nType) & "\" & DateToFile(dDate) & CFileDatabase.SYMUPD_EXT
    End Function

    Public Function GetCorporateActionsFileName(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As String
        Return CFileDatabase.GetCorporateActionsFileName(msRootPath, sCountry, nType, dDate)
    End Function

    Public Function GetCorporateActionsFileNameV2(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As String
        Return GetCorporateActionsFileNameV2(msRootPath, sCountry, nType, dDate)
    End Function

    Public Shared Function GetCorporateActionsFileNameV2(ByVal sRootPath As String, ByVal sCountry As String, ByVal nType As enuSymbolType, _
        ByVal dDate As Date) As String
        Return GetQuotesPath(sRootPath, sCountry, nType) & "\" & DateToFile(dDate) & CFileDatabase.SYMUPDV2_EXT
    End Function

    Public Shared Function GetDBUpgradeFileName(ByVal sRootPath As String, ByVal sCountry As String, ByVal nType As enuSymbolType, _
        ByVal dDate As Date) As String
        Return CFileDatabase.GetFundamentalsPath(sRootPath, sCountry, nType) & "\" & CFileDatabase.DateToFile(dDate) & CFileDatabase.DBUPGRADE_EXT
    End Function

    Public Function GetDBUpgradeFileName(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As String
        Return GetDBUpgradeFileName(msRootPath, sCountry, nType, dDate)
    End Function

    Public Shared Function GetFundamentalCriteriaFileName(ByVal sRootPath As String, ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As String
        Return CFileDatabase.GetFundamentalsPath(sRootPath, sCountry, nType) & "\" & CFileDatabase.DateToFile(dDate) & CFileDatabase.FUNCRITERIA_EXT
    End Function

    Public Function GetFundamentalCriteriaFileName(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As String
        Return GetFundamentalCriteriaFileName(msRootPath, sCountry, nType, dDate)
    End Function

    Public Function GetFundamentalFoldersFileName(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As String
        Return GetFundamentalFoldersFileName(msRootPath, sCountry, nType, dDate)
    End Function

    Public Shared Function GetFundamentalFoldersFileName(ByVal sRootPath As String, ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As String
        Return CFileDatabase.GetFundamentalsPath(sRootPath, sCountry, nType) & "\" & CFileDatabase.DateToFile(dDate) & CFileDatabase.FUNLISTCAT_EXT
    End Function

    Public Function GetFundamentalListsFileName(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As String
        Return GetFundamentalListsFileName(msRootPath, sCountry, nType, dDate)
    End Function

    Public Shared Function GetFundamentalListsFileName(ByVal sRootPath As String, ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As String
        Return CFileDatabase.GetFundamentalsPath(sRootPath, sCountry, nType) & "\" & CFileDatabase.DateToFile(dDate) & CFileDatabase.FUNLISTS_EXT
    End Function

    Public Shared Function GetIndustryGroupFileName(ByVal sRootPath As String, ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As String
        Return CFileDatabase.GetFundamentalsPath(sRootPath, sCountry, nType) & "\" & CFileDatabase.DateToFile(dDate) & CFileDatabase.FUNINDGROUP_EXT
    End Function

    Public Function GetIndustryGroupFileName(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As String
        Return GetIndustryGroupFileName(msRootPath, sCountry, nType, dDate)
    End Function

    Public Shared Function GetFundamentalsFileName(ByVal sRootPath As String, ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As String
        Return CFileDatabase.GetFundamentalsPath(sRootPath, sCountry, nType) & "\" & CFileDatabase.DateToFile(dDate) & CFileDatabase.FUNDAMENTAL_EXT
    End Function

    Public Function GetFundamentalsFileName(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As String
        Return GetFundamentalsFileName(msRootPath, sCountry, nType, dDate)
    End Function

    Public Shared Function GetGroupTraderFileName(ByVal sRootPath As String, ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As String
        Return CFileDatabase.GetFundamentalsPath(sRootPath, sCountry, nType) & "\" & CFileDatabase.DateToFile(dDate) & CFileDatabase.GROUPTRADER_EXT
    End Function

    Public Function GetGroupTraderFileName(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As String
        Return GetGroupTraderFileName(msRootPath, sCountry, nType, dDate)
    End Function

    Public Function GetSplitsFileName(ByVal sCountry As String, ByVal nType As enuSymbolType, _
        ByVal dDate As Date) As String
        Return GetSplitsFileName(msRootPath, sCountry, nType, dDate)
    End Function

    Public Shared Function GetSplitsFileName(ByVal sRootPath As String, ByVal sCountry As String, ByVal nType As enuSymbolType, _
        ByVal dDate As Date) As String
        Return GetSplitsPath(sRootPath, sCountry, nType) & "\" & DateToFile(dDate) & CFileDatabase.SPLITS_EXT
    End Function

    Public Function GetSQLCommandsFileName(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As String
        Return GetSQLCommandsFileName(msRootPath, sCountry, nType, dDate)
    End Function

    Public Shared Function GetSQLCommandsFileName(ByVal sRootPath As String, ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As String
        Return CFileDatabase.GetQuotesPath(sRootPath, sCountry, nType) & "\" & CFileDatabase.DateToFile(dDate) & CFileDatabase.SQLCMD_EXT
    End Function

    Public Function GetFileCommandsFileName(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As String
        Return GetFileCommandsFileName(msRootPath, sCountry, nType, dDate)
    End Function

    Public Shared Function GetFileCommandsFileName(ByVal sRootPath As String, ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As String
        Return GetQuotesPath(sRootPath, sCountry, nType) & "\" & DateToFile(dDate) & FILECMD_EXT
    End Function

    ''' <summary>
    ''' Date-keyed file names per type. enuSymbolInfo and enuSymbolInfoV2 map to the two
    ''' corporate-actions formats. enuHistory and enuSubscriptions have no case here, because their
    ''' names are not date-based, so they throw like any other unmapped type.
    ''' </summary>
    Public Function GetFileName(ByVal nFileType As enuFileType, ByVal sCountry As String, ByVal nType As enuSymbolType, _
        ByVal dDate As Date) As String
        Select Case nFileType
            Case enuFileType.enuQuote
                Return GetQuotesFileName(sCountry, nType, dDate)
            Case enuFileType.enuCorrections
                Return GetCorrectionsFileName(sCountry, nType, False, dDate)
            Case enuFileType.enuCacheCorrections
                Return GetCorrectionsFileName(sCountry, nType, True, dDate)
            Case enuFileType.enuSplits
                Return GetSplitsFileName(sCountry, nType, dDate)
            Case enuFileType.enuSymbolInfo
                Return GetCorporateActionsFileName(sCountry, nType, dDate)
            Case enuFileType.enuSymbolInfoV2
                Return GetCorporateActionsFileNameV2(sCountry, nType, dDate)
            Case enuFileType.enuFundamental
                Return GetFundamentalsFileName(sCountry, nType, dDate)
            Case enuFileType.enuSQLCommands
                Return GetSQLCommandsFileName(sCountry, nType, dDate)
            Case enuFileType.enuFileCommands
                Return GetFileCommandsFileName(sCountry, nType, dDate)
            Case enuFileType.enuGroupTrader
                Return GetGroupTraderFileName(sCountry, nType, dDate)
            Case Else
                Throw New ApplicationException("Invalid file type: " & CInt(nFileType))
        End Select
    End Function

    ''' <summary>
    ''' Returns the first letter or digit of the symbol as a one-character folder name, skipping
    ''' leading punctuation. For example, "^ABC" gives "A", "3M" gives "3", and a symbol with no
    ''' letters or digits gives "(Other)".
    ''' </summary>
    Public Shared Function SymbolToPath(ByVal sSymbol As String) As String
        For i As Integer = 0 To sSymbol.Length - 1
            If System.Char.IsLetterOrDigit(sSymbol, i) AndAlso CFileDatabase.INVALID_FILE_CHARS.IndexOf(sSymbol.Chars(i)) < 0 Then
                Return sSymbol.Chars(i)
            End If
        Next i
        Return "(Other)"
    End Function

    Public Shared Function SymbolToFile(ByVal sSymbol As String) As String
        ' Replace invalid characters
        Dim sFile As String = Nothing, nLetter As Integer
        For nLetter = 0 To sSymbol.Length - 1
            If CFileDatabase.INVALID_FILE_CHARS.IndexOf(sSymbol.Chars(nLetter)) >= 0 Then
                ' Replaces each character from INVALID_FILE_CHARS with its character code in
                ' braces, so "A:B" becomes "A{58}B". Distinct symbols stay distinct on disk.
                sFile &= "{" & Asc(sSymbol.Chars(nLetter)).ToString & "}"
            Else
                sFile &= sSymbol.Chars(nLetter)
            End If
        Next

        ' Check for reserved DOS file names
        For nLetter = 0 To masInvalidFileName.Length - 1
            ' A trailing "?" marks a numbered family of reserved names. Each stem plus digit 1 to
            ' 9 is checked against the escaped name.
            If masInvalidFileName(nLetter).Chars(masInvalidFileName(nLetter).Length - 1) = "?" Then
                For nFileNum As Integer = 1 To 9
                    Dim sReserved As String
                    sReserved = masInvalidFileName(nLetter).Substring(0, masInvalidFileName(nLetter).Length - 1) & nFileNum.ToString
                    ' Comparisons ignore case. A match is made usable by prefixing an underscore,
                    ' so a reserved "X1" or "x1" becomes "_x1".
                    If String.Compare(sFile, sReserved, True) = 0 Then Return "_" & sFile
                Next nFileNum
            Else
                If String.Compare(sFile, masInvalidFileName(nLetter), True) = 0 Then Return "_" & sFile
            End If
        Next
        Return sFile
    End Function

    Public Shared Function FileToSymbol(ByVal sCountry As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByVal sFile As String) As TypeSymbol
        ' Only the directory and extension are stripped. The SymbolToFile escapes and any "_"
        ' prefix remain in the symbol returned.
        Return New TypeSymbol(System.IO.Path.GetFileNameWithoutExtension(sFile), sCountry, "", nSymbolType)
    End Function

    '########################################################################################################################
    ' Utility functions
    '########################################################################################################################
    Private Function GetBarPosition(ByVal tSymbol As TypeSymbol, ByVal dBarDate As Date, ByRef tHeader As TypeHistHeader, _
        ByRef dLastDate As Date, ByRef lBarPos As Long) As Boolean
        ' bStartSet ensures dLastDate records only the first bar read, which is the last bar in
        ' the file.
        Dim bFound As Boolean, bStartSet As Boolean
        Dim oReader As BinaryReader = Nothing

        ' 1/1/1900 is the "no bars" value for dLastDate when the file is missing, empty or has no
        ' rows.
        dLastDate = #1/1/1900#
        Dim sHistFile As String = GetHistoryFileName(tSymbol)
        If Not File.Exists(sHistFile) Then Return False

        Dim xFile As FileStream
        ' The file is opened read-only with FileShare.None, so no other handle can use it during
        ' the scan. If OpenFile throws, the Finally block below is not reached.
        xFile = OpenFile(sHistFile, _
                         FileMode.Open, _
                         FileAccess.Read, _
                         FileShare.None, _
                         mbFileLocking, _
                         CFileDatabase.LOCK_TIMEOUT)

        Try
            'Open file and read header
            oReader = New BinaryReader(xFile, System.Text.Encoding.ASCII)

            ' An empty file has no header. Exit Try runs the cleanup and returns False.
            If xFile.Length = 0 Then Exit Try

            ' Read file and split header
            tHeader.FromBinary(oReader)

            ' Calculate number of rows to find
            Dim nTotal As Long = xFile.Length - tHeader.nSize
            ' The row count uses "/" with CInt rounding. It only tests whether at least one full
            ' bar follows the header.
            Dim nNumRows As Integer = CInt(nTotal / modNSDataStorage.TypeBar.Size(tHeader.nPriceType))

            If nNumRows = 0 Then
                Exit Try
            End If

            'Search the file from the bottom up 
            With oReader
                Dim OffSet As Long = modNSDataStorage.TypeBar.Size(tHeader.nPriceType)
                ' Walks backward one bar size at a time until the header boundary, which assumes
                ' bars are stored in ascending date order.
                While OffSet <= nTotal And Not bFound
                    ' For example, with a 40-byte header, 20-byte bars and a 100-byte file, the
                    ' reads start at 80, 60 and then 40.
                    .BaseStream.Seek(-OffSet, SeekOrigin.End)
                    Dim tBar As modNSDataStorage.TypeBar
                    tBar.FromBinary(oReader, tHeader.nPriceType)
                    If Not bStartSet Then
                        dLastDate = tBar.dDate
                        bStartSet = True
                    End If
                    ' Bars are ascending, so reaching an older bar means the date is absent.
                    ' Returning from inside Try still closes the file in Finally.
                    If tBar.dDate < dBarDate Then Return False
                    If tBar.dDate = dBarDate Then
                        ' After reading, Position is one bar past the start. In the 100-byte
                        ' example, the last bar reads from 80 to 100, so lBarPos is 100 - 20 = 80,
                        ' the start of the matching bar.
                        lBarPos = .BaseStream.Position - modNSDataStorage.TypeBar.Size(tHeader.nPriceType)
                        bFound = True
                    Else
                        OffSet += modNSDataStorage.TypeBar.Size(tHeader.nPriceType)
                    End If
                End While
            End With
        Finally
            CloseFile(xFile, mbFileLocking)
            xFile = Nothing
            If Not oReader Is Nothing Then
                oReader.Close()
                oReader = Nothing
            End If
        End Try
        Return bFound
    End Function

    ''' <summary>
    ''' Works on a reader the caller owns. Unlike the overload above, it finds the last bar dated on
    ''' or before dBarDate rather than an exact match. The header is read from the stream's current
    ''' position, so the caller must position it at the header.
    ''' </summary>
    Private Function GetBarPosition(ByVal sHistFile As String, ByVal oReader As BinaryReader, ByVal dBarDate As Date, _
        ByRef tHeader As TypeHistHeader, ByRef lBarPos As Long) As Boolean

        ' An empty stream cannot hold a header, so this returns False before touching the
        ' position.
        If oReader.BaseStream.Length = 0 Then Return False

        Dim lStoredPosition As Long
        Try
            lStoredPosition = oReader.BaseStream.Position
            tHeader.FromBinary(oReader)

            ' Header versions above 2 are rejected as corrupted before any bar is interpreted.
            If tHeader.nVersion > 2 Then Throw New ApplicationException(sHistFile & ": Invalid file version (" & tHeader.nVersion & "). Possible corrupted file.")
            Dim nTotal As Long = oReader.BaseStream.Length - tHeader.nSize
            Dim nNumRows As Integer = CInt(nTotal / modNSDataStorage.TypeBar.Size(tHeader.nPriceType))
            ' Calculate number of rows to find
            If nNumRows = 0 Then
                ' Nothing converts to False in this Boolean function. lBarPos is left unchanged.
                Return Nothing
            End If

            Dim OffSet As Long = modNSDataStorage.TypeBar.Size(tHeader.nPriceType)
            While OffSet <= nTotal
                oReader.BaseStream.Seek(-OffSet, SeekOrigin.End)
                Dim tBar As modNSDataStorage.TypeBar
                tBar.FromBinary(oReader, tHeader.nPriceType)
                ' For bars dated the 1st, 3rd and 5th with a target of the 4th, the 5th is skipped
                ' and the 3rd matches. A target before the first bar ends the loop and returns
                ' False.
                If tBar.dDate <= dBarDate Then
                    lBarPos = oReader.BaseStream.Position - modNSDataStorage.TypeBar.Size(tHeader.nPriceType)
                    Return True
                End If
                OffSet += modNSDataStorage.TypeBar.Size(tHeader.nPriceType)
            End While
        Finally
            ' Restores the caller's stream position on every exit path, including exceptions, so
            ' the reader can keep being used after the search.
            oReader.BaseStream.Position = lStoredPosition
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads only the final bar. dLastSavedDate receives its date, and the result is True only when
    ''' that date equals dBarDate, with lBarPos pointing at the start of that bar.
    ''' </summary>
    Private Function GetLastBarPosition(ByVal tSymbol As TypeSymbol, ByVal dBarDate As Date, ByRef tHeader As TypeHistHeader, _
        ByRef dLastSavedDate As Date, ByRef lBarPos As Long) As Boolean
        Dim bFound As Boolean
        Dim oReader As BinaryReader = Nothing

        dLastSavedDate = #1/1/1900#
        Dim sHistFile As String = GetHistoryFileName(tSymbol)
        If Not File.Exists(sHistFile) Then Return False
        Dim xFile As FileStream = OpenFile(sHistFile, _
                                           FileMode.Open, _
                                           FileAccess.Read, _
                                           FileShare.None, _
                                           mbFileLocking, _
                                           CFileDatabase.LOCK_TIMEOUT)
        Dim nNumRows As Integer

        Try
            oReader = New BinaryReader(xFile, System.Text.Encoding.ASCII)

            If xFile.Length = 0 Then Exit Try

            tHeader.FromBinary(oReader)

            If tHeader.nVersion > 2 Then Throw New ApplicationException(sHistFile & ": Invalid history file version (" & tHeader.nVersion & "). Possible corrupted file.")
            ' Uses integer division, so a partial trailing bar is not counted. Zero or negative
            ' counts skip the read.
            nNumRows = CInt((xFile.Length - tHeader.nSize) \ modNSDataStorage.TypeBar.Size(tHeader.nPriceType))
            If nNumRows <= 0 Then
                Exit Try
            End If

            ' Seeks one bar size back from the end, which is the start of the last complete-size
            ' bar.
            oReader.BaseStream.Seek(-modNSDataStorage.TypeBar.Size(tHeader.nPriceType), SeekOrigin.End)
            Dim tBar As modNSDataStorage.TypeBar
            tBar.FromBinary(oReader, tHeader.nPriceType)
            dLastSavedDate = tBar.dDate

            If dLastSavedDate = dBarDate Then
                lBarPos = oReader.BaseStream.Position - modNSDataStorage.TypeBar.Size(tHeader.nPriceType)
                bFound = True
            End If

        Finally
            CloseFile(xFile, mbFileLocking)
            xFile = Nothing
            If Not oReader Is Nothing Then
                oReader.Close()
                oReader = Nothing
            End If
        End Try

        Return bFound
    End Function

    Public Function GetSymbolsDatabaseName(ByVal sCountry As String, ByVal nType As enuSymbolType) As String
        Return GetSymbolsDatabaseName(msRootPath, sCountry, nType, False)
    End Function

    Public Shared Function GetSymbolsDatabaseName(ByVal sDBPath As String, ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal bOriginal As Boolean) As String
        ' Adds a trailing backslash so the country folder is appended cleanly. An empty sDBPath
        ' makes Chars(-1) throw.
        If sDBPath.Chars(sDBPath.Length - 1) <> "\"c Then sDBPath &= "\"
        If bOriginal Then
            ' bOriginal selects a "~"-prefixed copy next to the live database. For example,
            ' "C:\Db" with country "US" and list L gives "C:\Db\US\~L.OTD".
            Return sDBPath & sCountry & "\~" & SymbolTypeToList(nType) & ".OTD"
        Else
            Return sDBPath & sCountry & "\" & SymbolTypeToList(nType) & ".OTD"
        End If
    End Function

    ''' <summary>
    ''' Returns only the bare file name, with no folder, for callers that already know the
    ''' directory.
    ''' </summary>
    Private Function GetSymbolsDatabaseName(ByVal nType As enuSymbolType) As String
        Return SymbolTypeToList(nType) & ".OTD"
    End Function

    'Fix to allow types to query which database to use (*.otd).
    'FP products always use symbol type 1 regardless of stock or future
    'Non-FP products will always use the actual symbol type
    Public Function GetSymbolsDatabase(ByVal sCountry As String, ByVal nType As enuSymbolType) As CClientDatabase
        ' Futures are folded onto the stock type as well as fixed-percentage, so both share the
        ' stock symbols database.
        If nType = AlbeTix.enuSymbolType.enuFixedPercentage Or nType = AlbeTix.enuSymbolType.enuFuture Then
            nType = AlbeTix.enuSymbolType.enuStock
        End If
        ' Linear search of the parallel type array. A type not present returns Nothing, so callers
        ' must handle a missing database.
        For nITem As Integer = 0 To manAllTypes.Length - 1
            If manAllTypes(nITem) = nType Then
                Return madbSymbols(nITem)
            End If
        Next nITem
        Return Nothing
    End Function

    Public Sub DeleteFiles(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal nFileType As enuFileType)
        Dim atFiles() As TypeFileInfo, nNumFiles As Integer
        Dim nFile As Integer
        ' Lists every file of the type through GetFileInfo, passing a 1/1/1970 date and False. An
        ' exception from File.Delete stops the loop, and later files stay on disk.
        GetFileInfo(nFileType, sCountry, nSymbolType, #1/1/1970#, False, atFiles, nNumFiles)
        For nFile = 0 To nNumFiles - 1
            IO.File.Delete(atFiles(nFile).sFileName)
        Next nFile
    End Sub

    Public Sub LoadDataFiles(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal nFileType As enuFileType, _
        ByRef atDataFiles() As TypeFileInfo, ByRef nNumDataFiles As Integer)
        Dim nFile As Integer, atFiles() As TypeFileInfo, nNumFiles As Integer

        ' Counts only files whose data loaded. If no files are listed, atDataFiles is returned
        ' untouched.
        nNumDataFiles = 0

        GetFileInfo(nFileType, sCountry, nSymbolType, #1/1/1970#, False, atFiles, nNumFiles)
        If nNumFiles = 0 Then Exit Sub
        ' Sized for the worst case of all files loading, then trimmed below.
        ReDim Preserve atDataFiles(nNumFiles - 1)
        For nFile = 0 To nNumFiles - 1
            ' Each entry's colData and bTimeStamps go to LoadData. An entry is kept only when
            ' LoadData returns True, and the kept entries stay in the order GetFileInfo listed
            ' them.
            If LoadData(nFileType, sCountry, nSymbolType, atFiles(nFile).dFileDate, _
                atFiles(nFile).bTimeStamps, atFiles(nFile).colData) Then
                atDataFiles(nNumDataFiles) = atFiles(nFile)
                nNumDataFiles = nNumDataFiles + 1
            End If
        Next nFile
        If nNumFiles <> nNumDataFiles Then
            ' Shrinks to the loaded count. If none loaded, this becomes ReDim (-1), which leaves a
            ' zero-length array.
            ReDim Preserve atDataFiles(nNumDataFiles - 1)
        End If
    End Sub
End Class
