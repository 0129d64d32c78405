' Holds the program's shared data state: a main file database at gsRootPath, an updates database
' in its Updates subfolder, the OmniScan scan objects, and an in-memory cache of dated quote,
' correction, cache-correction and split files for each symbol type. InitializeDataGlobals must
' run before the loading, saving and cache members, because they all go through goDBCD and
' goDBUpdates. Reads stitch main-file bars, update-file bars and cached-file bars into one
' ascending series, then apply the cached splits and corrections. Writes split new bars between
' the two databases and patch the cached files in RAM, saving each changed file back to
' goDBUpdates. Exceptions that FilterNativeException accepts are logged and swallowed, so a
' function then returns its type's default value.
#If VBA_ERROR Then
Imports ValneNix.UI
#End If
Imports DordaZa.modNSDataStorage
Imports OTNSDatastorage2008.CBreadthDatabase.modBreadthUtils
Imports AlbeTix.modOTError
Imports AlbeTix.modOTDebug
Imports AlbeTix.modOTString
Imports OTUtility2008.modAppUtils
Imports OTUtility2008.CCollectionUtils
Imports AlbeTix
Imports OTEditor2008.modIndicatorUtils
Imports OTEditor2008.modScriptUtils
Imports DordaZa.modGeneral
Imports DordaZa.modTemplates
Imports System.Runtime.InteropServices

Public Module modDataGlobal

  Public Const ONEFILE_MAX_BARS As Integer = 250
  ' Symbol sets
  Public Const OMNISCANS_ALL As String = "OS:All"
  Public Const OMNISCANS_STOCKS As String = "OS:Stock"

  Public Const FUTURES_ENTILEMENT As String = "EOD:Future"

  ''' <summary>
  ''' The main database. LoadHistory reads it as the oldest layer, and SaveNewHistory writes it the
  ''' bars up to the date it reports as last updated.
  ''' </summary>
  Public goDBCD As CFileDatabase
  ''' <summary>
  ''' The updates database. Every cached file is loaded from it, and every change made to the cache
  ''' is saved back to it.
  ''' </summary>
  Public goDBUpdates As CFileDatabase
  ''' <summary>
  ''' Set only outside maintenance mode, and only when the US stock database is installed. It keeps
  ''' the date part only.
  ''' </summary>
  Public gdStocksLastCompleteDate As Date
  ''' <summary>
  ''' Never created in this module. RefreshCache only calls RefreshCache on it when the entitlement
  ''' and type checks pass.
  ''' </summary>
  Friend goOneHistoryFile As COneHistoryFile
  Friend goTechnicalScans As CTechnicalScans
  Friend WithEvents goFundamentalScans As CFundamentalScans
  Friend WithEvents goBatchDownload As CBatchDownload


  ''' <summary>
  ''' Passed to the symbol list manager by InitializeOmniScans and cleared by TerminateOmniScans.
  ''' </summary>
  Public gsProfileDatabase As String = ""

  ' Cached files
  Private moListCachedTypes As New SortedList

  ''' <summary>
  ''' Set at startup from COmniScans.IsInstalled, and only when the US stock database is installed.
  ''' Otherwise it keeps its previous value.
  ''' </summary>
  Public gbOmniScanInstalled As Boolean
  ''' <summary>
  ''' Not assigned here. It gates loading, updating, renaming and deleting of the cache-correction
  ''' files, and the OneHistoryFile refresh in RefreshCache.
  ''' </summary>
  Public gbOmniScanEntitled As Boolean
  ''' <summary>
  ''' TerminateOmniScans resets this to "US".
  ''' </summary>
  Public gsCountry As String
  ''' <summary>
  ''' RefreshCache compares it with the mapped cache type to decide whether goOneHistoryFile is
  ''' refreshed.
  ''' </summary>
  Public gnSymbolType As enuSymbolType


  ''' <summary>
  ''' Guards InitializeDataGlobals and TerminateDataGlobals, so repeated calls do nothing until the
  ''' matching opposite call runs.
  ''' </summary>
  Private mbInitialized As Boolean
  ''' <summary>
  ''' Set only when OmniScans were enabled. TerminateOmniScans does nothing while it is False.
  ''' </summary>
  Private mbOmniScansInitialized As Boolean

  ''' <summary>
  ''' Opens the main and updates databases once. Later calls return at once until
  ''' TerminateDataGlobals clears mbInitialized. In maintenance mode the US stock check is skipped,
  ''' and the last Initialize argument becomes False.
  ''' </summary>
  Public Sub InitializeDataGlobals(ByVal bMaintenance As Boolean)

    Dim sError As String = String.Empty

    Try

      If mbInitialized Then
        Exit Sub
      End If

      goDBCD = New CFileDatabase
      ' The fourth argument is the inverse of bMaintenance, so maintenance runs open the database
      ' with that option off.
      goDBCD.Initialize(gsRootPath, True, False, Not (bMaintenance))

      If Not bMaintenance Then
        ' ONLY do this check for NON-Maintenance, we frequently don't have US-CD installed in Maintenance
        If goDBCD.IsDatabaseInstalled("US", enuSymbolType.Stock, False) Then
          ' Init Omniscan PER Country
          gdStocksLastCompleteDate = goDBCD.LastCompleteDate("US", enuSymbolType.Stock).Date
          ' gdStocksLastCompleteDate and gbOmniScanInstalled are both read from the US stock
          ' database. Other countries are not checked here.
          gbOmniScanInstalled = COmniScans.IsInstalled(goDBCD.GetSymbolsDatabase("US", enuSymbolType.Stock))
        End If
      End If

      goDBUpdates = New CFileDatabase
      ' The updates database lives under gsRootPath\Updates and is opened with the second argument
      ' False, unlike the main one.
      goDBUpdates.Initialize(gsRootPath & "\Updates", False, False, Not (bMaintenance))


      InitializeVendorUtils()

      ' Replacing the list drops any cache entries built before initialization. They are rebuilt
      ' lazily on first use.
      moListCachedTypes = New SortedList

      ' The flag is set last. If an earlier step throws and is logged, the flag stays False and
      ' the next call repeats every step with new database objects.
      mbInitialized = True

    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
      ' The filter fills sError with native exception details, which are appended to the managed
      ' stack trace in the log.
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

    End Try

  End Sub
  ''' <summary>
  ''' Terminates and releases both databases in the order they were opened. The data cache and the
  ''' OmniScan objects are not touched.
  ''' </summary>
  Public Sub TerminateDataGlobals()

    Dim sError As String = String.Empty

    Try

      If Not mbInitialized Then
        Exit Sub
      End If

      goDBCD.Terminate()
      goDBCD = Nothing

      goDBUpdates.Terminate()
      goDBUpdates = Nothing

      ' The flag is cleared only after both databases terminate. If Terminate throws, a later call
      ' will try again.
      mbInitialized = False

    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

    End Try

  End Sub

  ''' <summary>
  ''' With bEnable set and OmniScans already up, it returns True at once unless bForce is set.
  ''' Otherwise it always tears down the previous setup first. When bEnable is False it stops there
  ''' and returns True. When enabling, it loads the cache for nSymbolType and creates the scan
  ''' objects and the symbol list manager. Outside maintenance it also initializes them. It returns
  ''' False only when the symbol list manager fails to initialize, or when a logged exception ends
  ''' the call.
  ''' </summary>
  Public Function InitializeOmniScans(ByVal nSymbolType As enuSymbolType, ByVal bEnable As Boolean, ByVal bForce As Boolean, _
                                      ByVal bMaintenance As Boolean) As Boolean

    Dim sError As String = String.Empty

    Try

      Log(String.Format("Initializing OmniScans: SymbolType={0}, ProfileDb={1}, Enable={2}, Force={3}", nSymbolType, gsProfileDatabase, bEnable, bForce))

      ' Already Initialized
      If bEnable And mbOmniScansInitialized And Not bForce Then
        Log("OmniScan already initialized.")
        Return True
      End If

      ' Reset previous setup
      TraceInfo("Reseting previous initialization...")
      ' When a previous setup existed, this also clears gsProfileDatabase and sets gsCountry to
      ' "US". That happens before the profile database is passed to InitializeProfile below.
      TerminateOmniScans()
      TraceInfo("Previous initialization reset successfull.")

      ' Install access to Databases
      If bEnable = True Then

        ' InitializeCache maps OmniScanOnly and ManualIndex to Stock and loads the US files only
        ' if that type is not cached yet.
        TraceInfo("Initializing OmniData cache...")

        ' Initialize Global Cache (required for quotes and OmniScan Caching, not SCC-Only)
        InitializeCache(nSymbolType)

        TraceInfo("Initialize OmniData cache complete.")

        ' Initialize into global scope
        goTechnicalScans = New CTechnicalScans(nSymbolType)
        ' Both scan objects are created for the requested type. In maintenance mode the
        ' fundamental scans are never initialized.
        goFundamentalScans = New CFundamentalScans(nSymbolType)

        'THIS IS NOT PROFILE CHECKED HERE, soit may load listings from other profiles
        ' Very dangerous but this will be fixed when the SubLists get added
        ' Then they should be built from Profiles into OMNIScans
        ' For Eod, might need to be constrained to Location from Symbols List Manager

        'THIS New CSymbolListManager IS NOT PROFILE CHECKED HERE, soit may load listings from other profiles
        goSymbolListManager = New CSymbolListManager

        ' In maintenance mode the manager and scans stay created but uninitialized, yet the setup
        ' is still marked as initialized below.
        If Not bMaintenance Then

          TraceInfo("Initializing Symbols List Manager...")
          If Not goSymbolListManager.Initialize(True) Then
            Log("Initialize Symbols List Manager failed.")
            ' mbOmniScansInitialized stays False, so TerminateOmniScans will skip the objects
            ' created above, and a later call builds new ones.
            Return False
          End If
          TraceInfo("Initialize Symbols List Manager completed.")

          TraceInfo("Initializing Symbols List Manager for Profile...")
          goSymbolListManager.InitializeProfile(gsProfileDatabase)
          TraceInfo("Initialize Symbols List Manager for Profile completed.")

          TraceInfo("Initializing Fundamental Scans Manager...")
          goFundamentalScans.Initialize()
          TraceInfo("Initialize Fundamental Scans Manager completed.")

        End If

        ' Reached in maintenance mode too, so a later non-forced call returns early without
        ' running the skipped initializations.
        mbOmniScansInitialized = True

      End If

      ' Also returned when bEnable is False, after the teardown.
      Return True

    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

    End Try

  End Function
  ''' <summary>
  ''' Acts only after a successful enable. It terminates the technical scans, then the fundamental
  ''' scans, then the symbol list manager, and resets the profile and country globals. The data
  ''' cache is left loaded.
  ''' </summary>
  Public Sub TerminateOmniScans()

    Dim sError As String = String.Empty

    Try

      If Not mbOmniScansInitialized Then
        Exit Sub
      End If
      goTechnicalScans.Terminate()
      goFundamentalScans.Terminate()
      goSymbolListManager.Terminate()
      gsProfileDatabase = ""
      gsCountry = "US"

      ' The flag is cleared only after every Terminate call succeeds.
      mbOmniScansInitialized = False

    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

    End Try

  End Sub

  ''' <summary>
  ''' Loads the US data files for a type only when no cache entry exists for it. An existing entry
  ''' is never refreshed here; RefreshCache does that.
  ''' </summary>
  Public Sub InitializeCache(ByVal nSymbolType As enuSymbolType)

    Dim sError As String = String.Empty

    Try

      ' OmniScanOnly and ManualIndex share the Stock cache entry. TerminateCache and RefreshCache
      ' apply the same mapping, so all three use the same key.
      If nSymbolType = enuSymbolType.OmniScanOnly Or nSymbolType = enuSymbolType.ManualIndex Then
        nSymbolType = enuSymbolType.Stock

      End If

      ' If not already cached...
      If Not moListCachedTypes.Contains(nSymbolType) Then
        ' Cache...
        LoadAllDataFiles("US", nSymbolType)
      End If

    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

    End Try

  End Sub
  ''' <summary>
  ''' Drops one type's cached files and forces a garbage collection to release them. Nothing is
  ''' written to disk. The next LoadAllDataFiles, LoadCachedHistory or GetCachedInfo call reloads
  ''' that type from the updates database.
  ''' </summary>
  Public Sub TerminateCache(ByVal nSymbolType As enuSymbolType)

    Dim sError As String = String.Empty

    Try

      If nSymbolType = enuSymbolType.OmniScanOnly Or nSymbolType = enuSymbolType.ManualIndex Then
        nSymbolType = enuSymbolType.Stock

      End If

      If moListCachedTypes.Contains(nSymbolType) Then
        moListCachedTypes.Remove(nSymbolType)
        ' Collection runs only when an entry was actually removed.
        ForceGC()
      End If

    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

    End Try

  End Sub
  ''' <summary>
  ''' Drops every cached type at once. Later reads reload their type on first use.
  ''' </summary>
  Public Sub TerminateCache()

    Dim sError As String = String.Empty

    Try

      ' Clears the entire data cache
      moListCachedTypes.Clear()
      ForceGC()

    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

    End Try

  End Sub

  ''' <summary>
  ''' Unlike InitializeCache, this always calls LoadAllDataFiles. Its incremental reload picks up
  ''' files that are new or changed since the last load. goOneHistoryFile is then refreshed only
  ''' when the user is entitled, the caller asks for it, and the type matches gnSymbolType.
  ''' </summary>
  Public Sub RefreshCache(ByVal nSymbolType As enuSymbolType, ByVal bOneHistoryFile As Boolean)

    Dim sError As String = String.Empty

    Try
      If nSymbolType = enuSymbolType.OmniScanOnly Or nSymbolType = enuSymbolType.ManualIndex Then
        nSymbolType = enuSymbolType.Stock

      End If


      ' So far we only support 2 file types: Stocks and Futures
      ' This could be extended for different profiles and alike...
      LoadAllDataFiles("US", nSymbolType)

      If gbOmniScanEntitled = True Then
        If bOneHistoryFile Then
          ' The comparison uses the mapped type. When gnSymbolType is OmniScanOnly or ManualIndex,
          ' this test is False.
          If nSymbolType = gnSymbolType Then
            ' Refresh OneHistoryFile (whether updates took place or not)
            goOneHistoryFile.RefreshCache()
          End If
        End If
      End If

    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

    End Try

  End Sub
  ''' <summary>
  ''' Pushes a symbol's bars into the cached quote files in two passes, and expects atBars in
  ''' ascending date order. First, each cached file whose date has a bar gets the bar's quote, added
  ''' or replaced when different, and is saved to goDBUpdates. Second, the bars after the last
  ''' matched bar go to existing files with those date keys, or become new quote files. For example,
  ''' with cached files for Jan 2 to Jan 4 and bars for Jan 3 to Jan 5, the first pass updates Jan 3
  ''' and Jan 4. The second pass creates a Jan 5 file.
  ''' </summary>
  Public Sub UpdateCachedQuotes(ByVal tSymbol As TypeSymbol, ByVal atBars() As TypeBar, ByVal nNumBars As Integer)

    Dim sError As String = String.Empty

    Try
      ' The cache is keyed by file type, so every symbol type that maps to one file type shares an
      ' entry.
      Dim nFileType As enuSymbolType = SymbolTypeToFileType(tSymbol.nType)
      ' Load cached objects Hashtable
      Dim oCache As CCachedData = CType(moListCachedTypes(nFileType), CCachedData)

      ' Returns when the type was never cached, so bars are written to cached files only after the
      ' cache for this type has been loaded.
      If oCache Is Nothing Then
        Exit Sub
      End If

      Dim i As Integer
      Dim j As Integer
      Dim nLastFoundBar As Integer = -1
      Dim oCachedFile As CCachedFile
      Dim tQuote As CSymbolQuote
      Dim tQuoteClone As CSymbolQuote
      Dim tFileInfo As New TypeFileInfo

      ' Update all quotes with matching dates
      For i = 0 To oCache.QuoteFiles.Count - 1
        oCachedFile = DirectCast(oCache.QuoteFiles.GetByIndex(i), CCachedFile)

        ' FindBar returns a negative value when no bar falls on the file's date. Such files are
        ' left unchanged.
        j = FindBar(atBars, nNumBars, oCachedFile.FileDate, True)

        If j >= 0 Then
          ' SortedList returns Nothing for a missing key, which marks a symbol this file does not
          ' hold yet.
          tQuote = oCachedFile.Data(tSymbol.sSymbol)

          If tQuote Is Nothing Then
            tQuote = New CSymbolQuote
            tQuote.tSymbol = tSymbol
            tQuote.tQuote = atBars(j).tQuote

            ' dDatePosted records when the cached quote was last written.
            tQuote.dDatePosted = DateTime.Now

            ' NOTE: When saving, EOD will automatically replace acordingly if it already existed
            oCachedFile.Data.Add(tSymbol.sSymbol, tQuote)
            ' The whole file is saved for each symbol changed in it.
            oCachedFile.Save(goDBUpdates)

          ElseIf tQuote.tQuote.CompareTo(atBars(j).tQuote) <> 0 Then
            ' Only a quote that differs from the bar is rewritten and saved, so repeated calls
            ' with the same bars do not rewrite files.
            tQuote.tQuote = atBars(j).tQuote

            ' NOTE: When saving, EOD will automatically replace acordingly if it already existed

            tQuote.dDatePosted = DateTime.Now

            oCachedFile.Save(goDBUpdates)

          End If

          ' Record last found bar
          nLastFoundBar = j
        End If
      Next

      ' If no bar matched any cached file, the second pass is skipped and newer bars are not added
      ' to the cache.
      If nLastFoundBar >= 0 Then
        ' Save remaining as new data files
        ' In case of daily update, if only new data file:
        '   Also require:
        '     Save to HistoryDB
        '     Write new file/directory record in FileDB
        ' In case of Reloading a previously deleted file, it would only exist on disk and in the FileDB
        '   NO need for History
        '   NO need for FileDB
        ' If File/Directory already exists, it should be in the cache
        '   NO need for History
        '   NO need for FileDB
        '   Needs to be added to the Cache
        '   Needs to be added to a runtime UpdateList to be merged with the History when the update completes

        For j = nLastFoundBar + 1 To nNumBars - 1
          tQuote = New CSymbolQuote
          tQuote.tSymbol = tSymbol
          tQuote.tQuote = atBars(j).tQuote

          tQuote.dDatePosted = DateTime.Now

          ' The lookup needs the bar's date to equal a file-date key exactly. A missing key gives
          ' Nothing and takes the new-file branch.
          oCachedFile = DirectCast(oCache.QuoteFiles(atBars(j).dDate), CCachedFile)

          ' A new file is written through SaveQuote and then loaded into the cache. It is not
          ' built in memory, so the cached copy matches what is on disk.
          If oCachedFile Is Nothing OrElse oCachedFile.Data Is Nothing Then
            ' Save to History and to Updates
            goDBUpdates.SaveQuote(atBars(j).dDate, tQuote)

            ' Update file info
            tFileInfo.dFileDate = atBars(j).dDate
            ' The file name comes from the updates database for the bar's date, so AddFilesToCache
            ' can report decoding errors against the right file.
            tFileInfo.sFileName = goDBUpdates.GetQuotesFileName(tSymbol.sCountry, tSymbol.nType, atBars(j).dDate)
            tFileInfo.dLastUpdated = DateTime.Now

            ' Add file to list of Cached files
            AddFilesToCache(oCache.QuoteFiles, tSymbol.sCountry, tSymbol.nType, enuFileType.enuQuote, tFileInfo, True)

          Else
            ' An existing file for this date, for example one created for an earlier symbol in the
            ' same update, receives the quote in memory and is then saved.
            tQuoteClone = oCachedFile.Data(tSymbol.sSymbol)

            If tQuoteClone Is Nothing Then
              oCachedFile.Data.Add(tSymbol.sSymbol, tQuote)
              oCachedFile.Save(goDBUpdates)

            ElseIf tQuoteClone.tQuote.CompareTo(tQuote.tQuote) <> 0 Then
              ' Update cached quote
              tQuoteClone.tQuote = tQuote.tQuote

              tQuoteClone.dDatePosted = DateTime.Now

              oCachedFile.Save(goDBUpdates)

            End If
          End If
        Next

      End If

    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

    End Try

  End Sub
  ''' <summary>
  ''' Resyncs one symbol's stored corrections with newly saved history. Any correction whose date
  ''' has a bar in atBars with a different quote takes that bar, so the new history wins over the
  ''' older correction. bCacheCorr selects the cache-correction list instead of the regular one. A
  ''' file is saved only when at least one of its corrections changed, and the in-memory corrections
  ''' are modified in place.
  ''' </summary>
  Public Sub UpdateCachedCorrections(ByVal tSymbol As TypeSymbol, ByVal bCacheCorr As Boolean, ByVal atBars() As TypeBar, ByVal nNumBars As Integer)
    Dim sError As String = String.Empty

    Try
      Dim bModified As Boolean
      Dim k As Integer
      Dim dFileDate As Date
      Dim colData As SortedList
      Dim j As Integer
      Dim nBar As Integer
      Dim tCorrs As CSymbolCorrection

      Dim nFileType As enuSymbolType = SymbolTypeToFileType(tSymbol.nType)
      ' Load cached objects Hashtable
      Dim oCache As CCachedData = CType(moListCachedTypes(nFileType), CCachedData)

      ' Uncached types have no corrections in memory to resync.
      If oCache Is Nothing Then
        Exit Sub
      End If

      Dim colCorrFiles As SortedList
      If bCacheCorr Then
        colCorrFiles = oCache.CacheCorrectionFiles
      Else
        colCorrFiles = oCache.CorrectionFiles
      End If


      For j = 0 To colCorrFiles.Count - 1
        colData = CType(colCorrFiles.GetByIndex(j), CCachedFile).Data
        dFileDate = CType(colCorrFiles.GetKey(j), Date)
        ' Correction files map symbol strings to CSymbolCorrection objects. A missing symbol gives
        ' Nothing and the file is skipped.
        tCorrs = CType(colData(tSymbol.sSymbol), CSymbolCorrection)

        If Not tCorrs Is Nothing Then
          bModified = False

          For k = 0 To tCorrs.nNumCorrections - 1
            ' Sync Bar with New History Data, just in case something was missing that was corrected (i.e. Volume same but Ticker changed...)
            ' If difference between Corr data and new Hist data Then new Hist data is newer and must be used (Saved AFTER hist data so overides)
            nBar = FindBar(atBars, nNumBars, tCorrs.atCorrections(k).tBar.dDate, True)

            ' AndAlso keeps atBars(nBar) from being read when FindBar found no bar for the
            ' correction's date.
            If nBar >= 0 AndAlso tCorrs.atCorrections(k).tBar.tQuote.CompareTo(atBars(nBar).tQuote) <> 0 Then
              tCorrs.atCorrections(k).tBar = atBars(nBar)
              bModified = True
            End If
          Next

          If bModified Then
            ' Only this symbol's corrections are passed, with the file date and list kind, so the
            ' database can write them to the matching correction file.
            goDBUpdates.SaveCorrection(dFileDate, bCacheCorr, tCorrs)
          End If
        End If
      Next

    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

    End Try

  End Sub
  ''' <summary>
  ''' Copies data from old symbols to new symbols in every cached file dated on or before each
  ''' rename record's date. A copy is made only when the new symbol has no entry there yet, and the
  ''' old entry is kept. For example, with a rename date of Mar 10 and files for Mar 9, Mar 10 and
  ''' Mar 11, the first two files gain copies. Each changed file is saved whole. nSymbolType is used
  ''' directly as the cache key, without SymbolTypeToFileType.
  ''' </summary>
  Public Sub RenameCachedData(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal atRenRecs() As TypeRenameRec, ByVal nNumRenRecs As Integer)

    Dim sError As String = String.Empty

    Try
      Dim bModified As Boolean
      Dim bTimeStamps As Boolean
      Dim dFileDate As Date
      Dim colData As SortedList
      Dim i, j As Integer
      Dim oQuote As CSymbolQuote
      Dim oQuoteClone As CSymbolQuote
      Dim oSplits As CSymbolSplit
      Dim oSplitsClone As CSymbolSplit

      ' Load cached objects Hashtable
      Dim oCache As CCachedData = CType(moListCachedTypes(nSymbolType), CCachedData)

      ' A type that was never cached has nothing to rename.
      If oCache Is Nothing Then
        ' Nothing to update
        Exit Sub
      End If

      ' For Each cached quotes file
      ' Find the oldest symbol -> Store Name Date
      ' Insert new record with old symbols data
      ' Changed workflow so that both record are manually created so one item changed at a time
      ' Then replace old symbol in ALL files up to rename date
      For i = 0 To oCache.QuoteFiles.Count - 1
        colData = CType(oCache.QuoteFiles.GetByIndex(i), CCachedFile).Data
        dFileDate = CType(oCache.QuoteFiles.GetKey(i), Date)

        bModified = False

        For j = 0 To nNumRenRecs - 1

          ' The comparison includes the file dated on the rename date itself.
          If dFileDate <= atRenRecs(j).dRenameDate Then

            oQuoteClone = CType(colData(atRenRecs(j).tOldSym.sSymbol), CSymbolQuote)

            If Not oQuoteClone Is Nothing Then
              oQuote = CType(colData(atRenRecs(j).tNewSym.sSymbol), CSymbolQuote)

              ' An entry the new symbol already has is left as it is, so running the same renames
              ' again adds nothing and saves nothing.
              If oQuote Is Nothing Then
                oQuote = New CSymbolQuote
                oQuote.tSymbol = atRenRecs(j).tNewSym
                oQuoteClone.CopyTo(oQuote)

                ' The key is known to be absent because of the check above, so Add cannot fail on
                ' a duplicate key.
                colData.Add(oQuote.tSymbol.sSymbol, oQuote)

                ' Flag it as modified
                bModified = True
              End If
            End If
          End If
        Next

        If bModified Then
          ' EOD should replace any duplicate(s)
          bTimeStamps = goDBUpdates.QuotesTimeStamps(sCountry, nSymbolType, dFileDate)
          goDBUpdates.SaveQuotes(sCountry, nSymbolType, dFileDate, bTimeStamps, colData)
        End If
      Next

      ' Regular corrections are always renamed, and cache corrections only when entitled, matching
      ' the lists LoadAllDataFiles fills.
      RenameCorrectionsCachedData(sCountry, nSymbolType, False, oCache, atRenRecs, nNumRenRecs)

      If gbOmniScanEntitled Then
        RenameCorrectionsCachedData(sCountry, nSymbolType, True, oCache, atRenRecs, nNumRenRecs)
      End If

      ' Split files get the same copy rule, applied after the quotes and corrections.
      For i = 0 To oCache.SplitFiles.Count - 1
        colData = CType(oCache.SplitFiles.GetByIndex(i), CCachedFile).Data
        dFileDate = CType(oCache.SplitFiles.GetKey(i), Date)

        bModified = False

        For j = 0 To nNumRenRecs - 1

          If dFileDate <= atRenRecs(j).dRenameDate Then

            oSplits = CType(colData(atRenRecs(j).tOldSym.sSymbol), CSymbolSplit)

            If Not oSplits Is Nothing Then
              oSplitsClone = CType(colData(atRenRecs(j).tNewSym.sSymbol), CSymbolSplit)

              If oSplitsClone Is Nothing Then
                oSplitsClone = New CSymbolSplit
                oSplitsClone.tSymbol = atRenRecs(j).tNewSym
                oSplits.CopyTo(oSplitsClone)

                colData.Add(oSplitsClone.tSymbol.sSymbol, oSplitsClone)

                ' Flag it as modified
                bModified = True
              End If
            End If
          End If
        Next

        If bModified Then
          ' EOD should replace any duplicate(s)
          bTimeStamps = goDBUpdates.SplitsTimeStamps(sCountry, nSymbolType, dFileDate)
          goDBUpdates.SaveSplits(sCountry, nSymbolType, dFileDate, bTimeStamps, colData)
        End If
      Next

    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

    End Try

  End Sub
  ''' <summary>
  ''' Applies RenameCachedData's copy rule to the regular or cache correction list chosen by
  ''' bCacheCorr. It has no handler of its own, so its exceptions are logged by RenameCachedData.
  ''' </summary>
  Private Sub RenameCorrectionsCachedData(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal bCacheCorr As Boolean, _
                                           ByVal oCache As CCachedData, ByVal atRenRecs() As TypeRenameRec, ByVal nNumRenRecs As Integer)

    Dim bModified As Boolean
    Dim bTimeStamps As Boolean
    Dim dFileDate As Date
    Dim colData As SortedList
    Dim oCorr As CSymbolCorrection
    Dim oCorrClone As CSymbolCorrection
    Dim j As Integer, k As Integer
    Dim colCorrFiles As SortedList

    If bCacheCorr Then
      colCorrFiles = oCache.CacheCorrectionFiles
    Else
      colCorrFiles = oCache.CorrectionFiles
    End If

    ' Each correction file is checked against every rename record and saved at most once.
    For j = 0 To colCorrFiles.Count - 1
      colData = CType(colCorrFiles.GetByIndex(j), CCachedFile).Data
      dFileDate = CType(colCorrFiles.GetKey(j), Date)

      bModified = False

      For k = 0 To nNumRenRecs - 1

        If dFileDate <= atRenRecs(k).dRenameDate Then

          oCorrClone = CType(colData(atRenRecs(k).tOldSym.sSymbol), CSymbolCorrection)

          If Not oCorrClone Is Nothing Then
            oCorr = CType(colData(atRenRecs(k).tNewSym.sSymbol), CSymbolCorrection)

            If oCorr Is Nothing Then
              oCorr = New CSymbolCorrection
              oCorr.tSymbol = atRenRecs(k).tNewSym
              oCorrClone.CopyTo(oCorr)

              colData.Add(oCorr.tSymbol.sSymbol, oCorr)

              ' Flag it as modified
              bModified = True
            End If
          End If
        End If
      Next

      If bModified Then
        ' EOD should replace any duplicate(s)
        bTimeStamps = goDBUpdates.CorrectionsTimeStamps(sCountry, nSymbolType, bCacheCorr, dFileDate)
        goDBUpdates.SaveCorrections(sCountry, nSymbolType, bCacheCorr, dFileDate, bTimeStamps, colData)
      End If
    Next
  End Sub

  ''' <summary>
  ''' Removes the symbol from cached files dated from Date.MinValue through today. Cached files
  ''' dated after today keep it.
  ''' </summary>
  Public Sub DeleteCachedData(ByVal tSymbol As TypeSymbol)

    Dim sError As String = String.Empty

    Try

      DeleteCachedData(tSymbol, Date.MinValue, Date.Today)

    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

    End Try

  End Sub
  ''' <summary>
  ''' Removes a symbol from the cached quote and split files whose dates fall inside the inclusive
  ''' range, and saves each changed file to goDBUpdates. Correction files, and cache-correction
  ''' files when entitled, lose the symbol on every date regardless of the range. Files that do not
  ''' hold the symbol are not rewritten.
  ''' </summary>
  Public Sub DeleteCachedData(ByVal tSymbol As TypeSymbol, ByVal dStartDate As Date, ByVal dEndDate As Date)

    Dim sError As String = String.Empty

    Try

      Dim bTimeStamps As Boolean
      Dim dFileDate As Date
      Dim i As Integer
      Dim oRAM As SortedList
      Dim oCache As CCachedData

      Dim nFileType As enuSymbolType = SymbolTypeToFileType(tSymbol.nType)
      ' Load cached objects Hashtable
      oCache = CType(moListCachedTypes(nFileType), CCachedData)

      ' A type that was never cached has nothing to delete.
      If oCache Is Nothing Then
        ' Nothing to update
        Exit Sub
      End If

      For i = 0 To oCache.QuoteFiles.Count - 1
        oRAM = CType(oCache.QuoteFiles.GetByIndex(i), CCachedFile).Data
        dFileDate = CType(oCache.QuoteFiles.GetKey(i), Date)

        ' Both ends are inclusive, and the Contains check keeps untouched files from being saved
        ' again.
        If (dFileDate >= dStartDate) AndAlso (dFileDate <= dEndDate) AndAlso oRAM.Contains(tSymbol.sSymbol) Then
          oRAM.Remove(tSymbol.sSymbol)

          bTimeStamps = goDBUpdates.QuotesTimeStamps(tSymbol.sCountry, tSymbol.nType, dFileDate)
          ' The remaining data for the date is saved under the symbol's own type, not under the
          ' mapped cache type.
          goDBUpdates.SaveQuotes(tSymbol.sCountry, tSymbol.nType, dFileDate, bTimeStamps, oRAM)
        End If
      Next

      ' The corrections for this symbol are dropped from every file, even outside dStartDate to
      ' dEndDate.
      DeleteCorrectionsCachedData(oCache, False, tSymbol)

      If gbOmniScanEntitled Then
        DeleteCorrectionsCachedData(oCache, True, tSymbol)
      End If

      For i = 0 To oCache.SplitFiles.Count - 1
        oRAM = CType(oCache.SplitFiles.GetByIndex(i), CCachedFile).Data
        dFileDate = CType(oCache.SplitFiles.GetKey(i), Date)

        If (dFileDate >= dStartDate) AndAlso (dFileDate <= dEndDate) AndAlso oRAM.Contains(tSymbol.sSymbol) Then
          oRAM.Remove(tSymbol.sSymbol)

          bTimeStamps = goDBUpdates.SplitsTimeStamps(tSymbol.sCountry, tSymbol.nType, dFileDate)
          goDBUpdates.SaveSplits(tSymbol.sCountry, tSymbol.nType, dFileDate, bTimeStamps, oRAM)
        End If
      Next

    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

    End Try

  End Sub
  ''' <summary>
  ''' Removes the symbol from every file in the chosen correction list and saves each file that held
  ''' it. It has no handler of its own, so errors reach the caller's handler.
  ''' </summary>
  Private Sub DeleteCorrectionsCachedData(ByVal oCache As CCachedData, ByVal bCacheCorr As Boolean, ByVal tSymbol As TypeSymbol)
    Dim bTimeStamps As Boolean
    Dim dFileDate As Date
    Dim i As Integer
    Dim oRAM As SortedList
    Dim nFileType As enuSymbolType = SymbolTypeToFileType(tSymbol.nType)
    Dim colCorrFiles As SortedList

    If bCacheCorr Then
      colCorrFiles = oCache.CacheCorrectionFiles
    Else
      colCorrFiles = oCache.CorrectionFiles
    End If

    For i = 0 To colCorrFiles.Count - 1
      oRAM = CType(colCorrFiles.GetByIndex(i), CCachedFile).Data
      dFileDate = CType(colCorrFiles.GetKey(i), Date)

      If oRAM.Contains(tSymbol.sSymbol) Then
        oRAM.Remove(tSymbol.sSymbol)

        bTimeStamps = goDBUpdates.CorrectionsTimeStamps(tSymbol.sCountry, tSymbol.nType, bCacheCorr, dFileDate)
        goDBUpdates.SaveCorrections(tSymbol.sCountry, tSymbol.nType, bCacheCorr, dFileDate, bTimeStamps, oRAM)
      End If
    Next
  End Sub

  ''' <summary>
  ''' Splits a symbol's ascending bars at the main database's last update date. Bars up to and
  ''' including that date go to the main file, and later bars go to the updates file. With no bar on
  ''' that date, all bars go to the updates file. For example, if the main file was last updated on
  ''' Jan 10 and the bars run Jan 8 to Jan 12, FindBar gives 2. The main file gets Jan 8 to Jan 10,
  ''' and the updates file gets Jan 11 and Jan 12. With bUpdateCache set, the cache and the main
  ''' history info are updated afterwards.
  ''' </summary>
  Public Sub SaveNewHistory(ByVal tSymbol As TypeSymbol, ByVal atBars() As TypeBar, ByVal nNumBars As Integer, ByVal bUpdateCache As Boolean)

    Dim sError As String = String.Empty

    Dim atNewBars() As TypeBar
    Dim nNumNewBars As Integer
    Dim i As Integer

    Try

      ' Get the last date MAIN file was updated...
      ' NOTE: This must be per COUNTRY !!!
      Dim dLastDate As Date = goDBCD(tSymbol.sCountry, tSymbol.nType).Date

      ' This allows to SaveNewHistory for a particular date once for
      ' all symbols that traded SINCE the last update to the main
      ' file (this way we don't have duplicate bars)
      ' Note dates only to be consistant
      i = FindBar(atBars, nNumBars, dLastDate, False)

      ' Found the last bar date
      If i >= 0 Then
        ' Backup Updates
        nNumNewBars = nNumBars - i - 1

        ' When the last bar is on the main file's date there are no newer bars, and only the main
        ' file is written.
        If nNumNewBars > 0 Then
          ' The copy holds exactly the bars after index i.
          ReDim atNewBars(nNumNewBars - 1)
          Array.Copy(atBars, i + 1, atNewBars, 0, nNumNewBars)
          goDBUpdates.SaveHistory(tSymbol, atNewBars, nNumNewBars, False)
        End If

        ' Save new history to MAIN file
        goDBCD.SaveHistory(tSymbol, atBars, i + 1, False)
      Else
        ' Update new file
        goDBUpdates.SaveHistory(tSymbol, atBars, nNumBars, False)
      End If

      If bUpdateCache Then
        ' Give priority to updating the CACHE files
        UpdateCachedQuotes(tSymbol, atBars, nNumBars)
        ' Quotes are patched before the corrections, and the corrections are then resynced against
        ' the same bars.
        UpdateCachedCorrections(tSymbol, False, atBars, nNumBars)

        If gbOmniScanEntitled Then
          UpdateCachedCorrections(tSymbol, True, atBars, nNumBars)
        End If

        ' The history info is recorded on the main database from the full set of bars.
        goDBCD.SetHistoryInfo(tSymbol, atBars, nNumBars, True, False)
      End If


    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

    End Try

  End Sub

  ''' <summary>
  ''' Loads the symbol's complete history up to today and returns the date of the bar nNumBarsBack
  ''' from the end. For example, with 100 bars, 1 gives the last bar's date and 100 gives the first.
  ''' A count larger than the history, or a failed load, returns Date.MinValue. Counts from 1 up to
  ''' the number of bars are the meaningful range.
  ''' </summary>
  Public Function GetDateNBarsAgo(ByVal tSymbol As TypeSymbol, ByVal nNumBarsBack As Integer) As Date

    Dim sError As String = String.Empty

    Try

      Dim atBars() As TypeBar
      Dim nNumBars As Integer
      Dim dValue As Date = Date.MinValue

      ' default
      dValue = Date.MinValue

      ' Load symbol's complete history
      If LoadHistory(tSymbol, Date.Today, Integer.MaxValue, atBars, nNumBars) Then
        If nNumBarsBack <= nNumBars Then
          ' The bar index is nNumBars minus the count, since the newest bar is last.
          dValue = atBars(nNumBars - nNumBarsBack).dDate
        End If
      End If

      Return dValue

    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

    End Try

  End Function

  ''' <summary>
  ''' Deletes a symbol's history from dDeleteAfterDate through today in the cache, the updates
  ''' database and the main database. It does nothing when LoadHistory finds no bars up to that
  ''' date. The cache deletion includes a cached file dated exactly dDeleteAfterDate.
  ''' </summary>
  Public Sub DeleteHistory(ByVal tSymbol As TypeSymbol, ByVal dDeleteAfterDate As Date)

    Dim sError As String = String.Empty

    Dim atBars() As TypeBar
    Dim nNumBars As Integer

    Try

      If Not LoadHistory(tSymbol, dDeleteAfterDate, Integer.MaxValue, atBars, nNumBars) Then
        Exit Sub
      End If

      ' The cache is cleared first, then the updates database, then the main database.
      DeleteCachedData(tSymbol, dDeleteAfterDate, Date.Today)
      goDBUpdates.DeleteHistory(tSymbol, dDeleteAfterDate, Date.Today)
      goDBCD.DeleteHistory(tSymbol, dDeleteAfterDate, Date.Today)

    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

    End Try

  End Sub

#Region " FILE CACHING "

  ''' <summary>
  ''' Brings the cache for one file type in step with the updates database. It is incremental, so
  ''' calling it again reloads only new or changed files plus the newest one; correction files
  ''' are read again in full.
  ''' </summary>
  Public Sub LoadAllDataFiles(ByVal sCountry As String, ByVal nType As enuSymbolType)

    Dim sError As String = String.Empty

    Try

      ' GetCacheDataObject creates the entry if it is missing, so the type counts as cached even
      ' when the loads below find no files.
      Dim oCache As CCachedData = GetCacheDataObject(nType)

      ' Quote files are kept in memory between calls, and LoadDataFiles only reloads what changed.
      LoadDataFiles(sCountry, nType, enuFileType.enuQuote, oCache.QuoteFiles)
      ' Correction files are always read again, so split ratios are applied to unadjusted prices only.
      oCache.CorrectionFiles.Clear()
      ' Splits and corrections are loaded before the adjustment below, so every split file is
      ' applied to the freshly read corrections.
      LoadDataFiles(sCountry, nType, enuFileType.enuCorrections, oCache.CorrectionFiles)
      LoadDataFiles(sCountry, nType, enuFileType.enuSplits, oCache.SplitFiles)

      ' Corrections in a file older than a split file are scaled by that file's ratios.
      ApplySplitsFilesToCorrectionsFiles(oCache.SplitFiles, oCache.CorrectionFiles)

      ' Correction cache available only for enterprise users
      If gbOmniScanEntitled Then
        ' The cache-correction list is also cleared and reloaded, so the split adjustment is
        ' applied once per load.
        oCache.CacheCorrectionFiles.Clear()
        LoadDataFiles(sCountry, nType, enuFileType.enuCacheCorrections, oCache.CacheCorrectionFiles)
        ApplySplitsFilesToCorrectionsFiles(oCache.SplitFiles, oCache.CacheCorrectionFiles)
      End If

    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

    End Try

  End Sub

  ''' <summary>
  ''' Brings one sorted list of cached files in line with the files the updates database lists.
  ''' Entries whose dates are gone from the database are dropped. Entries whose LastUpdated differs
  ''' are reloaded, and missing dates are loaded. The file whose date matched the newest cached key
  ''' before the call is always reloaded. For example, if the cache holds Jan 2 and Jan 3 and the
  ''' database lists Jan 2 to Jan 4 with Jan 2 unchanged, Jan 2 is kept, Jan 3 is reloaded and Jan 4
  ''' is added.
  ''' </summary>
  Private Sub LoadDataFiles(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal nFileType As enuFileType, ByVal lstCachedFiles As SortedList)
    Dim colFiles() As TypeFileInfo
    Dim dLastRAMFile As Date
    Dim bLastFile As Boolean
    Dim bFileCached As Boolean
    Dim i, j As Integer

    If lstCachedFiles.Count > 0 Then
      ' Date keys sort ascending in a SortedList, so the last key is the newest cached file.
      dLastRAMFile = CType(lstCachedFiles.GetKey(lstCachedFiles.Count - 1), Date)
    Else
      ' With an empty list no database file counts as the last one, and each file is loaded
      ' because it is not cached.
      dLastRAMFile = Date.MinValue
    End If

    ' j receives the number of file records listed from Date.MinValue onward.
    goDBUpdates.GetFileInfo(nFileType, sCountry, nSymbolType, Date.MinValue, False, colFiles, j)

    Dim oCachedFile As CCachedFile

    ' Stale dates are removed before the loop, so the reload checks below only see files that
    ' still exist.
    CleanupNotFoundFiles(lstCachedFiles, colFiles, j)

    ' Loop through all files on disk
    For i = 0 To j - 1
      ' Verify if last file that was found on disk was cached into RAM
      bLastFile = (colFiles(i).dFileDate = dLastRAMFile)

      ' Check if Cached in RAM
      bFileCached = lstCachedFiles.Contains(colFiles(i).dFileDate)

      ' A file that is still cached and is also the last one is passed to AddFilesToCache with
      ' bRemoveOld set. Its old entry is then removed before Add, which would otherwise fail on
      ' the duplicate date.
      If bFileCached Then
        ' If cached, check if FileDB reflects change in updated time
        oCachedFile = CType(lstCachedFiles(colFiles(i).dFileDate), CCachedFile)

        ' IF the data was updated (modified) since the time we cached the info, reload data into memory
        If oCachedFile.LastUpdated <> colFiles(i).dLastUpdated Then
          ' Unload the file and reload it below (with any other files similarly modified)
          lstCachedFiles.Remove(colFiles(i).dFileDate)
          ' The entry was removed above, so AddFilesToCache can add the reloaded copy without a
          ' duplicate key.
          bFileCached = False
        End If
      End If

      ' If not cached, or if last cache file, then cache it
      ' Always cache the last file because we could have added data to it through corrections
      If bLastFile Or Not bFileCached Then
        ' If its not cached then add it to the list
        ' If last file then force the cache incase we modified it through data updates
        AddFilesToCache(lstCachedFiles, sCountry, nSymbolType, nFileType, colFiles(i), bLastFile)

      End If
    Next

  End Sub

  ''' <summary>
  ''' Returns the cache entry for a type, creating and registering an empty one on first use. A
  ''' missing key reads as Nothing from the SortedList.
  ''' </summary>
  Private Function GetCacheDataObject(ByVal nSymbolType As enuSymbolType) As CCachedData
    Dim oCache As CCachedData

    oCache = CType(moListCachedTypes(nSymbolType), CCachedData)
    If oCache Is Nothing Then
      ' Add object to list of cached files
      oCache = New CCachedData
      moListCachedTypes.Add(nSymbolType, oCache)
    End If

    Return oCache
  End Function
  ''' <summary>
  ''' Loads one file's contents from goDBUpdates into tFileInfo.colData and wraps it as a
  ''' CCachedFile keyed by file date. When LoadData returns False nothing changes, and an existing
  ''' entry is kept even with bRemoveOld set. A load exception is reported through the main
  ''' database's decoding handler, always as a US quote file, and then rethrown to the caller.
  ''' </summary>
  Private Sub AddFilesToCache(ByVal lstCachedFiles As SortedList, ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, _
                              ByVal nFileType As enuFileType, ByVal tFileInfo As TypeFileInfo, ByVal bRemoveOld As Boolean)

    Try
      If goDBUpdates.LoadData(nFileType, sCountry, nSymbolType, tFileInfo.dFileDate, tFileInfo.bTimeStamps, tFileInfo.colData) Then
        If bRemoveOld Then
          ' SortedList.Remove ignores a missing key, so this is harmless when the date was never
          ' cached.
          lstCachedFiles.Remove(tFileInfo.dFileDate)
        End If
        ' Add throws on a duplicate date, which is why callers either remove the old entry first
        ' or pass bRemoveOld.
        lstCachedFiles.Add(tFileInfo.dFileDate, New CCachedFile(sCountry, nSymbolType, nFileType, tFileInfo))
      End If

    Catch ex As Exception
      goDBCD.HandleDecodingException("LoadDataFiles", ex, "US", nSymbolType, tFileInfo.sFileName, enuFileType.enuQuote)
      Throw ex
    End Try

  End Sub

#End Region

#Region " HISTORY LOADING "

  ''' <summary>
  ''' Builds a symbol's history from three layers, from oldest to newest: the main database, the
  ''' updates database and the cached quote files. Each older layer is cut to the bars before the
  ''' first bar of the next newer layer. The combined series then gets splits and corrections and is
  ''' trimmed to the newest nMaxNumBars. For example, with cached bars Jan 5 to Jan 7, update bars
  ''' Jan 3 to Jan 6 and main bars Jan 1 to Jan 4, the result is Jan 1 and Jan 2 from main, Jan 3
  ''' and Jan 4 from updates, and Jan 5 to Jan 7 from the cache.
  ''' </summary>
  Public Function LoadHistory(ByVal tSymbol As TypeSymbol, ByVal dEndDate As Date, ByVal nMaxNumBars As Integer, ByRef atBars() As TypeBar, ByRef nNumBars As Integer) As Boolean

    Dim sError As String = String.Empty

    Dim atCachedBars() As TypeBar
    Dim atMainBars() As TypeBar
    Dim atUpdateBars() As TypeBar
    Dim nNumCachedBars As Integer
    Dim nNumMainBars As Integer
    Dim nNumUpdateBars As Integer

    Try

      nNumBars = 0
      ' An empty array is set first, so an early False return still leaves the caller a
      ' non-Nothing array.
      atBars = New TypeBar(-1) {}

      ' Most recent data comes from the cached files
      LoadCachedHistory(tSymbol, dEndDate.Date, nMaxNumBars, atCachedBars, nNumCachedBars)

      ' LoadCachedHistory loads this type's cache on first use, so the cache is populated after
      ' any LoadHistory call.
      Dim i As Integer
      Dim nOffset As Integer

      ' Load the updates file
      Try
        ' If reading the updates file fails, the failure goes to the main database's decoding
        ' handler and loading continues with whatever update bars the call left.
        goDBUpdates.LoadHistory(tSymbol, dEndDate.Date, nMaxNumBars, atUpdateBars, nNumUpdateBars)

        If nNumUpdateBars > 0 Then
          ' Sorting is required because the Array.BinarySearch calls below assume ascending order.
          Array.Sort(atUpdateBars)
        End If

      Catch exLoad As Exception
        Dim sFileName As String = goDBUpdates.GetHistoryFileName(tSymbol)
        goDBCD.HandleDecodingException("INSLoadSave.LoadData", exLoad, tSymbol.sCountry, tSymbol.nType, sFileName, enuFileType.enuHistory)
      End Try

      ' Only keep the updates before the first cached bar
      If nNumUpdateBars > 0 And nNumCachedBars > 0 Then
        ' BinarySearch returns the index of a matching bar or the complement of the insertion
        ' point. Either way, the result becomes the count of update bars ahead of the first cached
        ' bar.
        nNumUpdateBars = Array.BinarySearch(atUpdateBars, atCachedBars(0))
        If nNumUpdateBars < 0 Then
          nNumUpdateBars = Not (nNumUpdateBars)
        End If
      End If

      ' When cached and update bars already reach nMaxNumBars, the main file is not read at all.
      If nNumCachedBars + nNumUpdateBars < nMaxNumBars Then
        ' Load the main file
        goDBCD.LoadHistory(tSymbol, dEndDate.Date, nMaxNumBars, atMainBars, nNumMainBars)

        If nNumMainBars = 0 And nNumUpdateBars = 0 And nNumCachedBars = 0 Then
          ' Returns False only when all three sources are empty.
          Return False
        End If

        ' Only keep the main bars before the first newer bar
        If nNumMainBars > 0 Then
          ' The main file is cut at the first update bar, or at the first cached bar when there
          ' are no update bars.
          If nNumUpdateBars > 0 Then
            nNumMainBars = Array.BinarySearch(atMainBars, atUpdateBars(0))
            If nNumMainBars < 0 Then
              nNumMainBars = Not (nNumMainBars)
            End If
          ElseIf nNumCachedBars > 0 Then
            nNumMainBars = Array.BinarySearch(atMainBars, atCachedBars(0))
            If nNumMainBars < 0 Then
              nNumMainBars = Not (nNumMainBars)
            End If
          End If
        End If
      End If

      ' Combine main, updates and cached bars
      nNumBars = nNumMainBars + nNumUpdateBars + nNumCachedBars
      ReDim atBars(nNumBars - 1)

      For i = 0 To nNumMainBars - 1
        atBars(i) = atMainBars(i)
      Next

      For i = 0 To nNumUpdateBars - 1
        atBars(nNumMainBars + i) = atUpdateBars(i)
      Next

      For i = 0 To nNumCachedBars - 1
        atBars(nNumMainBars + nNumUpdateBars + i) = atCachedBars(i)
      Next

      ' Splits are applied before corrections. Correction bars were already split-adjusted when
      ' loaded, and this order keeps them from being adjusted again.
      ApplySplits(tSymbol, atBars, nNumBars)
      ' Date.MinValue as the minimum date lets corrections older than every loaded bar be inserted
      ' at the front.
      ApplyCorrections(tSymbol, False, Date.MinValue, atBars, nNumBars)

      ' Keep only the most recent bars
      If nNumBars > nMaxNumBars Then
        ' Trimming comes after the corrections because they can add or remove bars. For example,
        ' 300 bars with a maximum of 250 gives an offset of 50, and bars 50 to 299 move to the
        ' front.
        nOffset = nNumBars - nMaxNumBars
        Array.Copy(atBars, nOffset, atBars, 0, nNumBars - nOffset)
        nNumBars = nMaxNumBars
        ReDim Preserve atBars(nNumBars - 1)
      End If

      ' The temporary arrays are released explicitly once copied into atBars.
      Erase atMainBars
      atMainBars = Nothing
      Erase atUpdateBars
      atUpdateBars = Nothing
      Erase atCachedBars
      atCachedBars = Nothing

      Return nNumBars > 0

    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

    End Try

  End Function

  ''' <summary>
  ''' Like LoadHistory but without the cached quote files: only the updates and main databases are
  ''' read. Splits and corrections are applied only when bApplyCachedData is set. The main file is
  ''' asked for just enough bars to fill nMaxNumBars after the update bars, and its bars from the
  ''' first update date onward are dropped.
  ''' </summary>
  Public Function LoadSavedHistory(ByVal tSymbol As TypeSymbol, ByVal dEndDate As Date, ByVal nMaxNumBars As Integer, ByVal bApplyCachedData As Boolean, _
                                   ByRef atBars() As TypeBar, ByRef nNumBars As Integer) As Boolean

    Dim sError As String = String.Empty

    Dim atMainBars() As TypeBar
    Dim atUpdateBars() As TypeBar
    Dim nNumMainBars As Integer
    Dim nNumUpdateBars As Integer

    Try

      Dim i As Integer

      ' Load the updates file
      Try
        ' A failed updates read is reported and loading continues with the main file alone.
        goDBUpdates.LoadHistory(tSymbol, dEndDate.Date, nMaxNumBars, atUpdateBars, nNumUpdateBars)

        If nNumUpdateBars > 0 Then
          Array.Sort(atUpdateBars)
        End If

      Catch exLoad As Exception
        Dim sFileName As String = goDBUpdates.GetHistoryFileName(tSymbol)
        goDBCD.HandleDecodingException("INSLoadSave.LoadData", exLoad, tSymbol.sCountry, tSymbol.nType, sFileName, enuFileType.enuHistory)
      End Try

      ' Load the main file
      goDBCD.LoadHistory(tSymbol, dEndDate.Date, nMaxNumBars - nNumUpdateBars, atMainBars, nNumMainBars)

      If nNumMainBars = 0 And nNumUpdateBars = 0 Then
        Return False
      End If

      ' Only keep the main bars before the first update bar
      If nNumUpdateBars > 0 And nNumMainBars > 0 Then
        ' Main bars on or after the first update bar's date are replaced by the update bars.
        nNumMainBars = Array.BinarySearch(atMainBars, atUpdateBars(0))
        If nNumMainBars < 0 Then
          nNumMainBars = Not (nNumMainBars)
        End If
      End If

      ' Combine main and updates bars
      nNumBars = nNumMainBars + nNumUpdateBars
      ReDim atBars(nNumBars - 1)

      For i = 0 To nNumMainBars - 1
        atBars(i) = atMainBars(i)
      Next

      For i = 0 To nNumUpdateBars - 1
        atBars(nNumMainBars + i) = atUpdateBars(i)
      Next

      If bApplyCachedData Then
        ApplySplits(tSymbol, atBars, nNumBars)
        ApplyCorrections(tSymbol, False, Date.MinValue, atBars, nNumBars)
      End If

      Erase atMainBars
      atMainBars = Nothing
      Erase atUpdateBars
      atUpdateBars = Nothing

      Return nNumBars > 0

    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

    End Try

  End Function

  ''' <summary>
  ''' Reads the complete updates and main histories without a date limit, then keeps only the newest
  ''' nMaxNumBars through start offsets into each array. When the update bars alone reach the
  ''' maximum, the main file is skipped and the oldest update bars are dropped. Splits and
  ''' corrections are optional, as in LoadSavedHistory.
  ''' </summary>
  Public Function LoadSavedHistoryEx(ByVal tSymbol As TypeSymbol, ByVal nMaxNumBars As Integer, ByVal bApplyCachedData As Boolean, _
                                     ByRef atBars() As TypeBar, ByRef nNumBars As Integer) As Boolean

    Dim sError As String = String.Empty

    Dim atMainBars() As TypeBar
    Dim atUpdateBars() As TypeBar
    Dim nNumMainBars As Integer
    Dim nNumUpdateBars As Integer
    Dim nMainOffset As Integer
    Dim nUpdateOffset As Integer

    Try

      Dim i As Integer

      ' Load the complete updates file
      Try
        goDBUpdates.LoadHistory(tSymbol, atUpdateBars, nNumUpdateBars)

        If nNumUpdateBars > 0 Then
          Array.Sort(atUpdateBars)
        End If

      Catch exLoad As Exception
        Dim sFileName As String = goDBUpdates.GetHistoryFileName(tSymbol)
        goDBCD.HandleDecodingException("INSLoadSave.LoadData", exLoad, tSymbol.sCountry, tSymbol.nType, sFileName, enuFileType.enuHistory)
      End Try

      ' The main file is read only when the update bars leave room. Otherwise nNumMainBars stays
      ' 0.
      If nNumUpdateBars < nMaxNumBars Then
        ' Load the complete main file
        goDBCD.LoadHistory(tSymbol, atMainBars, nNumMainBars)

        If nNumMainBars = 0 And nNumUpdateBars = 0 Then
          Return False
        End If
      Else
        ' Updates alone fill the requested bars
        nUpdateOffset = nNumUpdateBars - nMaxNumBars
        nNumUpdateBars -= nUpdateOffset
      End If

      If nNumUpdateBars > 0 And nNumMainBars > 0 Then
        ' Only keep the main bars before the first update bar
        nNumMainBars = Array.BinarySearch(atMainBars, atUpdateBars(0))
        If nNumMainBars < 0 Then
          nNumMainBars = Not (nNumMainBars)
        End If

        ' Main bars fill whatever room the update bars leave. For example, with a maximum of 250,
        ' 40 update bars and 480 main bars before the first update, the offset is 270 and main
        ' bars 270 to 479 are kept.
        nMainOffset = nNumMainBars - (nMaxNumBars - nNumUpdateBars)
        If nMainOffset < 0 Then
          nMainOffset = 0
        Else
          nNumMainBars -= nMainOffset
        End If

      ElseIf nNumMainBars > nMaxNumBars Then
        ' With no update bars, only the newest nMaxNumBars main bars are kept.
        nMainOffset = nNumMainBars - nMaxNumBars
        nNumMainBars -= nMainOffset
      End If

      ' Combine main and updates bars
      nNumBars = nNumMainBars + nNumUpdateBars
      ReDim atBars(nNumBars - 1)

      For i = 0 To nNumMainBars - 1
        ' Both copies start at their offsets, so the dropped bars are always the oldest.
        atBars(i) = atMainBars(nMainOffset + i)
      Next

      For i = 0 To nNumUpdateBars - 1
        atBars(nNumMainBars + i) = atUpdateBars(nUpdateOffset + i)
      Next

      If bApplyCachedData Then
        ApplySplits(tSymbol, atBars, nNumBars)
        ApplyCorrections(tSymbol, False, Date.MinValue, atBars, nNumBars)
      End If

      Erase atMainBars
      atMainBars = Nothing
      Erase atUpdateBars
      atUpdateBars = Nothing

      Return nNumBars > 0

    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

    End Try

  End Function

  ''' <summary>
  ''' Returns one bar per cached quote file that holds the symbol, dated by the file's date key, in
  ''' ascending order and up to dEndDate. Only the newest nMaxNumBars are kept. The type's cache is
  ''' loaded for the US on first use. The array starts sized to the number of files, which is the
  ''' most bars possible.
  ''' </summary>
  Public Function LoadCachedHistory(ByVal tSymbol As TypeSymbol, ByVal dEndDate As Date, ByVal nMaxNumBars As Integer, ByRef atBars() As TypeBar, ByRef nNumBars As Integer) As Boolean

    Dim sError As String = String.Empty

    Try

      Dim colData As SortedList
      Dim i As Integer
      Dim nFileType As enuSymbolType = SymbolTypeToFileType(tSymbol.nType)

      If Not moListCachedTypes.Contains(nFileType) Then
        LoadAllDataFiles("US", nFileType)
      End If

      ' Load cached objects Hashtable
      Dim oCache As CCachedData = CType(moListCachedTypes(nFileType), CCachedData)

      ReDim atBars(oCache.QuoteFiles.Count - 1)
      nNumBars = 0

      Dim oQuote As CSymbolQuote

      For i = 0 To oCache.QuoteFiles.Count - 1
        colData = CType(oCache.QuoteFiles.GetByIndex(i), CCachedFile).Data
        oQuote = CType(colData(tSymbol.sSymbol), CSymbolQuote)

        If Not oQuote Is Nothing Then
          ' The date is written before the end-date test. A bar that fails the test is left
          ' uncounted and is overwritten or trimmed later.
          atBars(nNumBars).dDate = CType(oCache.QuoteFiles.GetKey(i), Date)

          If atBars(nNumBars).dDate > dEndDate Then
            ' Files are in ascending date order, so no later file can fall within dEndDate.
            Exit For
          End If

          atBars(nNumBars).tQuote = oQuote.tQuote
          nNumBars += 1
        End If
      Next

      ' Keep only the most recent bars
      If nNumBars > nMaxNumBars Then
        ' For example, 300 found bars with a maximum of 250 keep bars 50 to 299.
        Array.Copy(atBars, nNumBars - nMaxNumBars, atBars, 0, nMaxNumBars)
        nNumBars = nMaxNumBars
        ReDim Preserve atBars(nNumBars - 1)
      End If

      Return nNumBars > 0

    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

    End Try

  End Function

#End Region

  ''' <summary>
  ''' One cached file: the TypeFileInfo loaded from the updates database, plus the country, symbol
  ''' type and file type needed to save it back. Data returns the stored list itself, so edits made
  ''' through Data are what Save writes.
  ''' </summary>
  Private Class CCachedFile
    Private msCountry As String
    Private mnSymbolType As enuSymbolType
    Private mnFileType As enuFileType
    Private mtFileInfo As TypeFileInfo

    Public Sub New(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal nFileType As enuFileType, ByVal tFileInfo As TypeFileInfo)
      msCountry = sCountry
      mnSymbolType = nSymbolType
      mnFileType = nFileType
      mtFileInfo = tFileInfo
    End Sub

    Public ReadOnly Property Data() As SortedList
      Get
        Return mtFileInfo.colData
      End Get
    End Property
    Public ReadOnly Property LastUpdated() As Date
      Get
        Return mtFileInfo.dLastUpdated
      End Get
    End Property
    Public ReadOnly Property FileDate() As Date
      Get
        Return mtFileInfo.dFileDate
      End Get
    End Property

    ''' <summary>
    ''' Saves the whole file with its original time-stamp flag, to whichever database is passed. The
    ''' callers here pass goDBUpdates.
    ''' </summary>
    Public Sub Save(ByVal oDB As CFileDatabase)
      With mtFileInfo
        oDB.SaveData(mnFileType, msCountry, mnSymbolType, .dFileDate, .bTimeStamps, .colData)
      End With
    End Sub
  End Class

  ''' <summary>
  ''' The cache for one file type: four SortedLists keyed by file date, holding CCachedFile values.
  ''' Date keys keep each list in ascending order, and the GetByIndex loops elsewhere rely on that
  ''' order.
  ''' </summary>
  Private Class CCachedData
    ' Quotes by each file date
    Private moListQuoteFiles As New SortedList
    ' Corrections by each file date
    Private moListCorrectionFiles As New SortedList
    ' Cache corrections by each file date
    Private moListCacheCorrectionFiles As New SortedList
    ' Splits by each file date
    Private moListSplitFiles As New SortedList

    Public ReadOnly Property QuoteFiles() As SortedList
      Get
        Return moListQuoteFiles
      End Get
    End Property
    Public ReadOnly Property CorrectionFiles() As SortedList
      Get
        Return moListCorrectionFiles
      End Get
    End Property
    Public ReadOnly Property CacheCorrectionFiles() As SortedList
      Get
        Return moListCacheCorrectionFiles
      End Get
    End Property
    Public ReadOnly Property SplitFiles() As SortedList
      Get
        Return moListSplitFiles
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Applies every split the cached split files hold for the symbol to parallel price and volume
  ''' arrays. Each split's own date and ratio are passed to AdjustForSplit over the first nNumRec
  ''' records. It does nothing when there are no records or the type was never cached, and it does
  ''' not load the cache itself.
  ''' </summary>
  Public Sub ApplySplits(ByVal tSymbol As TypeSymbol, ByVal nNumRec As Integer, _
                         ByRef adDate() As Date, ByRef afOpen() As Single, ByRef afHigh() As Single, _
                         ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single)

    Dim sError As String = String.Empty

    Try

      Dim dDate As Date
      Dim colData As SortedList
      Dim i, nSplit As Integer
      Dim nFileType As enuSymbolType = SymbolTypeToFileType(tSymbol.nType)
      Dim oSplit As CSymbolSplit

      If nNumRec = 0 Then
        Exit Sub
      End If

      ' Load cached objects Hashtable
      Dim oCache As CCachedData = CType(moListCachedTypes(nFileType), CCachedData)

      If oCache Is Nothing Then
        ' Nothing in the cache, so no need to apply splits
        Exit Sub
      End If

      For i = 0 To oCache.SplitFiles.Count - 1
        colData = CType(oCache.SplitFiles.GetByIndex(i), CCachedFile).Data
        oSplit = CType(colData(tSymbol.sSymbol), CSymbolSplit)
        dDate = CType(oCache.SplitFiles.GetKey(i), Date)

        If Not oSplit Is Nothing Then
          For nSplit = 0 To oSplit.nNumSplits - 1
            ' Every split in every split file is applied, in ascending file order.
            AdjustForSplit(adDate, afOpen, afHigh, afLow, afClose, afVolume, nNumRec, oSplit.atSplits(nSplit).dDate, oSplit.atSplits(nSplit).fRatio, False)
          Next
        End If
      Next

    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

    End Try

  End Sub
  ''' <summary>
  ''' The same split pass as the array overload, applied to bars 0 through nNumBars - 1 of a TypeBar
  ''' array.
  ''' </summary>
  Public Sub ApplySplits(ByVal tSymbol As TypeSymbol, ByVal atBars() As TypeBar, ByVal nNumBars As Integer)

    Dim sError As String = String.Empty

    Try

      Dim dDate As Date
      Dim colData As SortedList
      Dim i, nSplit As Integer
      Dim nFileType As enuSymbolType = SymbolTypeToFileType(tSymbol.nType)
      Dim oSplit As CSymbolSplit

      If nNumBars = 0 Then
        Exit Sub
      End If

      ' Load cached objects Hashtable
      Dim oCache As CCachedData = CType(moListCachedTypes(nFileType), CCachedData)

      If oCache Is Nothing Then
        ' Nothing in the cache, so no need to apply splits
        Exit Sub
      End If

      For i = 0 To oCache.SplitFiles.Count - 1
        colData = CType(oCache.SplitFiles.GetByIndex(i), CCachedFile).Data
        oSplit = CType(colData(tSymbol.sSymbol), CSymbolSplit)
        dDate = CType(oCache.SplitFiles.GetKey(i), Date)

        If Not oSplit Is Nothing Then
          For nSplit = 0 To oSplit.nNumSplits - 1
            AdjustForSplit(atBars, 0, nNumBars, oSplit.atSplits(nSplit).dDate, oSplit.atSplits(nSplit).fRatio, False)
          Next
        End If
      Next

    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

    End Try

  End Sub

  ''' <summary>
  ''' Applies the symbol's cached corrections to an ascending bar array, file by file in ascending
  ''' date order, so a newer file's correction wins. A correction with a null quote removes the bar
  ''' on its date. Any other correction replaces that bar, or is inserted at its sorted position. An
  ''' insert at the front is skipped when it is dated before dMinDate. atBars and nNumBars are ByRef
  ''' because the count and the array length change.
  ''' </summary>
  Public Sub ApplyCorrections(ByVal tSymbol As TypeSymbol, ByVal bCacheCorr As Boolean, ByVal dMinDate As Date, ByRef atBars() As TypeBar, ByRef nNumBars As Integer)

    Dim sError As String = String.Empty

    Try

      Dim j As Integer
      Dim k As Integer
      Dim nFileType As enuSymbolType = SymbolTypeToFileType(tSymbol.nType)
      Dim colData As SortedList
      Dim oCorrs As CSymbolCorrection
      Dim nPos As Integer


      ' Load cached objects Hashtable
      Dim oCache As CCachedData = CType(moListCachedTypes(nFileType), CCachedData)

      If oCache Is Nothing Then
        ' Nothing in the cache, so no need to apply corretions
        Exit Sub
      End If

      Dim colCorrFiles As SortedList
      If bCacheCorr Then
        colCorrFiles = oCache.CacheCorrectionFiles
      Else
        colCorrFiles = oCache.CorrectionFiles
      End If


      For j = 0 To colCorrFiles.Count - 1
        colData = CType(colCorrFiles.GetByIndex(j), CCachedFile).Data
        oCorrs = CType(colData(tSymbol.sSymbol), CSymbolCorrection)

        If Not oCorrs Is Nothing Then
          For k = 0 To oCorrs.nNumCorrections - 1
            ' The search compares bars against a Date. The ReDim Preserve calls below keep the
            ' array length equal to nNumBars, so only live bars are searched.
            nPos = Array.BinarySearch(atBars, oCorrs.atCorrections(k).tBar.dDate)

            If oCorrs.atCorrections(k).tBar.tQuote.IsNullQuote Then
              If (nPos >= 0) Then

                ' Remove the bar
                Array.Copy(atBars, nPos + 1, atBars, nPos, nNumBars - nPos - 1)
                nNumBars -= 1
                ' Setting -1 skips the overwrite step below, since nothing remains to correct.
                nPos = -1

                ReDim Preserve atBars(nNumBars - 1)
              End If

            ElseIf nPos < 0 Then
              nPos = Not (nPos)

              ' Position 0 means the correction would become the new oldest bar. For example, with
              ' bars starting Jan 5 and a correction for Jan 3, it is inserted when dMinDate is on
              ' or before Jan 3 and skipped otherwise.
              If nPos <= 0 Then
                ' If nPos <=0 then the corection occured on or before the oldest record in the DB or no records in the DB
                ' We will add that data for now as long as it is not BEFORE the time period we are scanning
                ' Must check for = or > as  must keep starting bar so not skipped

                If oCorrs.atCorrections(k).tBar.dDate >= dMinDate Then
                  nPos = 0
                Else
                  nPos = -1
                End If
              End If

              If nPos >= 0 Then
                ' The array grows by one, and later bars shift right to open the slot. A position
                ' equal to nNumBars appends at the end.
                ReDim Preserve atBars(nNumBars)

                ' Copy everything D+ up to be at the next ordinal number
                Array.Copy(atBars, nPos, atBars, nPos + 1, nNumBars - nPos)

                nNumBars += 1

              End If
            End If

            ' If not in our bar limit then ignore
            If nPos >= 0 Then
              atBars(nPos) = oCorrs.atCorrections(k).tBar

              ' After the matched or inserted slot, any following bars with the same calendar date
              ' also take the correction's bar.
              nPos += 1

              ' Make sure later duplicate dates (OHLCV for each exchance) are corrected
              Do While nPos < nNumBars AndAlso atBars(nPos).dDate.Date = oCorrs.atCorrections(k).tBar.dDate
                atBars(nPos) = oCorrs.atCorrections(k).tBar

                nPos += 1
              Loop
            End If
          Next
        End If
      Next

    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

    End Try

  End Sub
  ''' <summary>
  ''' An overload for parallel arrays. It converts them to bars, applies the corrections, and
  ''' converts back. The arrays are ByRef because the corrections may change the bar count.
  ''' </summary>
  Public Sub ApplyCorrections(ByVal tSymbol As TypeSymbol, ByVal bCacheCorr As Boolean, ByVal dMinDate As Date, ByRef nNumBars As Integer, _
                              ByRef adDate() As Date, ByRef afOpen() As Single, ByRef afHigh() As Single, _
                              ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single)

    Dim sError As String = String.Empty

    Dim atBars() As TypeBar

    Try

      ConvertArraysToBars(adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, nNumBars, atBars)
      ApplyCorrections(tSymbol, bCacheCorr, dMinDate, atBars, nNumBars)
      ConvertBarsToArrays(atBars, nNumBars, adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt)

    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

    End Try

  End Sub

  ''' <summary>
  ''' Reads a symbol's history info from the main database, then overlays the newer values found in
  ''' the cached quote files. It returns False for an empty symbol or when the main database has no
  ''' info. GetCachedInfo's result is ignored, so a symbol with no cached quotes still returns True.
  ''' </summary>
  Public Function GetSymbolInfo(ByVal sCountry As String, ByVal sSymbol As String, ByRef tInfo As TypeHistoryInfo) As Boolean

    Dim sError As String = String.Empty

    Try

      If sSymbol Is Nothing OrElse sSymbol.Length = 0 Then
        Return False
      End If

      If Not goDBCD.GetSymbolInfo(sCountry, sSymbol, tInfo) Then
        Return False
      End If

      ' Note: equal or greater dates always overload older
      GetCachedInfo(tInfo)

      Return True

    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

    End Try

  End Function

  ''' <summary>
  ''' Walks the cached quote files in ascending order and updates tInfo from each file holding the
  ''' symbol. The start date is set from the first such file only if tInfo has none yet past the
  ''' cutoff literal. The last bar, the end date and the previous close follow each later file. For
  ''' example, files for Jan 2 with close 10 and Jan 3 with close 11 give Jan 3 as the last bar and
  ''' 10 as fPrevClose. It returns True when any file held the symbol.
  ''' </summary>
  Public Function GetCachedInfo(ByRef tInfo As TypeHistoryInfo) As Boolean
    Dim sError As String = String.Empty

    Try

      Dim oCache As CCachedData
      Dim nFileType As enuSymbolType = SymbolTypeToFileType(tInfo.tSymbol.nType)
      Dim i As Integer
      Dim oQuote As CSymbolQuote
      Dim oRAM As SortedList
      Dim fPrevClose As Single

      ' If not already cached, cache it
      If Not moListCachedTypes.Contains(nFileType) Then
        LoadAllDataFiles("US", nFileType)
      End If

      ' Load cached objects Hashtable
      oCache = CType(moListCachedTypes(nFileType), CCachedData)

      GetCachedInfo = False

      ' Note: equal or greater dates always overload older
      ' Loop forward through the cached quote files and keep the last traded bar
      fPrevClose = Single.MinValue

      For i = 0 To oCache.QuoteFiles.Count - 1
        oRAM = CType(oCache.QuoteFiles.GetByIndex(i), CCachedFile).Data

        oQuote = CType(oRAM(tInfo.tSymbol.sSymbol), CSymbolQuote)

        If Not oQuote Is Nothing Then
          If tInfo.dStartDate <= #1/1/1900# Then
            tInfo.dStartDate = DirectCast(oCache.QuoteFiles.GetKey(i), Date)
          End If

          tInfo.tLastBar = oQuote.tQuote

          If fPrevClose <> Single.MinValue Then
            tInfo.fPrevClose = fPrevClose
          End If

          fPrevClose = tInfo.tLastBar.fClose

          tInfo.dEndDate = DirectCast(oCache.QuoteFiles.GetKey(i), Date)

          GetCachedInfo = True
        End If
      Next

    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

    End Try

  End Function

#Region " CLEANUP AND UPDATE HELPER FUNCTIONS "
  ''' <summary>
  ''' Removes each cached date that is not among the first nNumFiles file records. Dates are
  ''' collected first and removed afterwards, because removing inside the index loop would shift the
  ''' remaining indexes. Each cached date is compared with every record.
  ''' </summary>
  Public Sub CleanupNotFoundFiles(ByVal oListFiles As SortedList, ByVal atFileInfo() As TypeFileInfo, ByVal nNumFiles As Integer)

    Dim sError As String = String.Empty

    Dim aremove() As Object
    Dim bfound As Boolean
    Dim dFileDate As Date
    Dim i As Integer
    Dim j As Integer
    Dim nNumRemove As Integer = 0

    Try

      ' reserve room for all without knowledge, but cut back after
      ReDim aremove(oListFiles.Count - 1)
      For i = 0 To oListFiles.Count - 1

        dFileDate = CType(oListFiles.GetKey(i), Date)

        ' Search for file date in database array
        bfound = False

        For j = 0 To nNumFiles - 1

          If atFileInfo(j).dFileDate = dFileDate Then
            ' Flag that file was found in database
            bfound = True

            ' Exit the loop
            Exit For

          End If
        Next

        ' If file was in hash table but not in file database
        If Not (bfound) Then
          ' Remove entry from RAM Hash Table
          aremove(nNumRemove) = dFileDate
          nNumRemove += 1
        End If
      Next

      For i = 0 To nNumRemove - 1
        oListFiles.Remove(aremove(i))
      Next

    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

    End Try

  End Sub
  ''' <summary>
  ''' Applies every symbol's split record in one split file to that symbol's corrections in one
  ''' correction file, and returns True if any correction changed. The non-short-circuit Or keeps
  ''' later symbols from being skipped once one returns True.
  ''' </summary>
  Public Function ApplySplitsToCorrectionsData(ByVal colSplits As SortedList, ByVal dSplitsDate As Date, _
                                               ByVal colCorrData As SortedList, ByVal dCorrDate As Date) As Boolean
    Dim sError As String = String.Empty

    Try

      Dim oSplit As CSymbolSplit
      Dim bReturnVal As Boolean

      If colCorrData Is Nothing OrElse colSplits Is Nothing Then
        Return False
      End If

      For Each oSplit In colSplits.Values
        bReturnVal = bReturnVal Or ApplySplitToCorrectionsData(oSplit, dSplitsDate, colCorrData, dCorrDate)
      Next

      ApplySplitsToCorrectionsData = bReturnVal

    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

    End Try

  End Function
  ''' <summary>
  ''' Adjusts every non-null correction quote of the split's symbol by each split ratio in the
  ''' record, but only when the split file is dated strictly after the correction file. Individual
  ''' split dates are not checked. For example, a corrections file dated Jan 10 is adjusted by a
  ''' split file dated Jan 15 and not by one dated Jan 5. It returns False when the symbol has no
  ''' corrections.
  ''' </summary>
  Public Function ApplySplitToCorrectionsData(ByVal oSplit As CSymbolSplit, ByVal dSplitsDate As Date, _
                                              ByVal colCorrData As SortedList, ByVal dCorrDate As Date) As Boolean
    Dim sError As String = String.Empty

    Try

      Dim i As Integer
      Dim oCorrs As CSymbolCorrection
      Dim bIsModified As Boolean

      oCorrs = CType(colCorrData(oSplit.tSymbol.sSymbol), CSymbolCorrection)

      ' If Splits file is before the Corrections file, then the Corr data must still be unadjusted, skip, else adjust for any additional splits
      If (oCorrs Is Nothing) OrElse (oCorrs.nNumCorrections = 0) Then
        Return False
      End If

      For j As Integer = 0 To oSplit.nNumSplits - 1
        For i = 0 To oCorrs.nNumCorrections - 1
          ' Null quotes mark deletions and carry no prices, so they are not scaled.
          If Not oCorrs.atCorrections(i).tBar.tQuote.IsNullQuote AndAlso dSplitsDate > dCorrDate Then
            ' If Any is Splits data is newer then after the corr date then must adjust
            AdjustForSplit(oCorrs.atCorrections(i).tBar.tQuote, oSplit.atSplits(j).fRatio, False)

            bIsModified = True
          End If
        Next
      Next

      Return bIsModified

    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

    End Try

  End Function
  ''' <summary>
  ''' Pairs every split file with every correction file, so each correction file receives every
  ''' split file dated after it. The combined result is returned, although LoadAllDataFiles ignores
  ''' it.
  ''' </summary>
  Private Function ApplySplitsFilesToCorrectionsFiles(ByVal colSplitFiles As SortedList, ByVal colCorrFiles As SortedList) As Boolean
    Dim oSplitFile As CCachedFile
    Dim oCorrFile As CCachedFile

    For Each oSplitFile In colSplitFiles.Values
      For Each oCorrFile In colCorrFiles.Values

        ApplySplitsFilesToCorrectionsFiles = ApplySplitsFilesToCorrectionsFiles Or _
                                             ApplySplitsToCorrectionsData(oSplitFile.Data, oSplitFile.FileDate, oCorrFile.Data, oCorrFile.FileDate)
      Next
    Next
  End Function
#End Region


#Region " COMBINE BARS "
  ''' <summary>
  ''' Merges two date-ascending bar arrays into one. When CompareDates reports equal dates, the bar
  ''' from atBars1 is kept and the one from atBars2 is dropped. For example, Jan 1 and Jan 3 merged
  ''' with Jan 2 and Jan 3 gives three bars, with Jan 3 taken from the first array. It returns False
  ''' when both inputs are empty.
  ''' </summary>
  Public Function CombineBars(ByVal atBars1() As TypeBar, ByVal nNumBars1 As Integer, ByVal atBars2() As TypeBar, ByVal nNumBars2 As Integer, ByRef atBars As TypeBar(), ByRef nNumBars As Integer) As Boolean
    Dim sError As String = String.Empty

    Dim i1 As Integer
    Dim i2 As Integer

    Try

      Dim nCompare As Integer

      nNumBars = 0

      ' The output is sized for the case with no shared dates and shrunk below when dates
      ' coincided.
      ReDim atBars(nNumBars1 + nNumBars2 - 1)

      While (i1 < nNumBars1) And (i2 < nNumBars2)
        nCompare = CompareDates(atBars1(i1).dDate, atBars2(i2).dDate)

        If nCompare = 0 Then
          ' Dates can dup 252.MST
          atBars(nNumBars) = atBars1(i1)

          i1 += 1
          i2 += 1
          nNumBars += 1
        ElseIf nCompare < 0 Then
          atBars(nNumBars) = atBars1(i1)
          i1 += 1
          nNumBars += 1
        Else
          atBars(nNumBars) = atBars2(i2)
          i2 += 1
          nNumBars += 1
        End If
      End While

      ' Once either input runs out, the rest of the other input is already in order and is
      ' appended unchanged.
      While i1 < nNumBars1
        atBars(nNumBars) = atBars1(i1)
        i1 += 1
        nNumBars += 1
      End While

      While i2 < nNumBars2
        atBars(nNumBars) = atBars2(i2)
        i2 += 1
        nNumBars += 1
      End While

      ' Shrinking happens only when equal dates made the result shorter than the two inputs
      ' combined.
      If nNumBars <> (nNumBars1 + nNumBars2) Then
        ReDim Preserve atBars(nNumBars - 1)
      End If

      CombineBars = nNumBars > 0

    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

    End Try

  End Function
#End Region


End Module
