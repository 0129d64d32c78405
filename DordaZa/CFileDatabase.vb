' Stores market data on disk: fundamentals tables (industry groups, lists, folders, criteria) as
' text files, per-symbol price history as binary files, and raw byte blobs. Text tables and blobs
' are first written to the target name plus "TMP". The target is then locked, deleted and replaced
' by a rename, and any leftover temp file is removed in a Finally block. A history file is a
' header followed by equal-sized bars in date order; loads find bars by binary search or byte
' offset, and appends write in place. Out-of-order data goes through UpdateHistory, which merges
' in memory and rewrites the whole file with SaveHistory. Symbol metadata goes to the
' CClientDatabase that GetSymbolsDatabase returns for a country and symbol type.
Imports System.IO
Imports AlbeTix
Imports OTUtility2008.modAppUtils

Partial Public Class CFileDatabase
	Inherits COmniDatabase

#Region " Constants "
	''' <summary>
	''' Wait in milliseconds passed to LockFile and OpenFile when acquiring a file; 15000 means a
	''' caller may block for up to 15 seconds on a busy file.
	''' </summary>
	Public Const LOCK_TIMEOUT As Integer = 15000 'ms

#End Region

#Region " IIDataStorage interface implementation "

#Region " Fundamentals "

	''' <summary>
	''' Locking flag handed to OpenFile and CloseFile on the history paths that write or do a
	''' counted read; the whole-file read passes False instead.
	''' </summary>
	Private mbFileLocking As Boolean
	''' <summary>
	''' Funds grouping copied onto the symbols database just before a funds list is fetched, so the
	''' listing of funds follows it.
	''' </summary>
	Private mnFundsGroups As enuFundsGroups

	''' <summary>
	''' Symbol types walked in order by the country-wide GetSymbolList; an empty array yields no
	''' symbols.
	''' </summary>
	Private manAllTypes() As enuSymbolType

	''' <summary>
	''' Client fields are taken to be the columns before "DatePosted", so the last one sits at its
	''' ordinal minus one: with DatePosted at ordinal 7 the result is 6. A table without that column
	''' makes the lookup return Nothing and the call fails.
	''' </summary>
	Public Function GetLastClientFieldPosition(ByVal dccDataColumn As DataColumnCollection) As Integer
		Return dccDataColumn("DatePosted").Ordinal - 1
	End Function

	''' <summary>
	''' Writes an industry-group table as text: a header, then either every row or only the changed
	''' rows, into a temp file that replaces the target under an exclusive lock. Industry groups
	''' pass no ordinals to SaveChangedDataSet, unlike the other fundamentals savers.
	''' </summary>
	Public Sub SaveIndustryGroups(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As DateTime, ByVal bInitDataSet As Boolean, ByVal dtDataRows As DataTable)
		Dim nLastClientFieldPosition As Integer
		Dim fsFile As StreamWriter
		Dim sFileName As String
		Dim sDirName As String = GetFundamentalsPath(sCountry, nType)
		Dim sTmpFile As String

		'Ensure that a Fundamentals subfolder exists
		If Not DirectoryExists(sDirName) Then
			MkDir(sDirName)
		End If

		sFileName = GetIndustryGroupFileName(sCountry, nType, dDate)

		'Backup the file in case of IOException
		sTmpFile = sFileName & "TMP"
		If File.Exists(sFileName) Then File.Copy(sFileName, sTmpFile)

		'Lock the file
		fsFile = New StreamWriter(sTmpFile, False)
		' AutoFlush pushes each write straight to the temp file, so its content is on disk before
		' the writer is closed and the file renamed.
		fsFile.AutoFlush = True

		Try
			' The header needs the boundary between client fields and the rest, so it is computed
			' once here from the table's columns.
			nLastClientFieldPosition = Me.GetLastClientFieldPosition(dtDataRows.Columns)
			'Save data info - filename depends on the fileinfo config
			Me.SaveHeaderData(fsFile, nLastClientFieldPosition, dtDataRows.Columns)

			'Save record data
			If bInitDataSet Then
				Me.SaveInitialDataSet(dtDataRows, fsFile)
			Else
				Me.SaveChangedDataSet(dtDataRows, fsFile, Nothing)
			End If

			' The target is held exclusively, waiting up to LOCK_TIMEOUT, while it is deleted and
			' replaced, so other processes don't open it mid-swap.
			LockFile(sFileName, FileShare.None, LOCK_TIMEOUT)
			File.Delete(sFileName)
			If fsFile IsNot Nothing Then
				' The writer must be closed before the rename, because its open handle on the temp
				' file would block the rename.
				fsFile.Close()
			End If
			' After the rename the temp name no longer exists, so the cleanup below finds nothing
			' to delete; if an earlier step threw, the leftover temp file is deleted there.
			Rename(sTmpFile, sFileName)
		Finally
			' Runs on both paths, so the unlock happens even when writing failed.
			If fsFile IsNot Nothing Then fsFile.Close()
			If File.Exists(sTmpFile) Then File.Delete(sTmpFile)
			UnlockFile(sFileName)
		End Try

	End Sub

	''' <summary>
	''' Resolves the date to the fundamentals file and delegates to the path-based overload.
	''' </summary>
	Public Function UpdateIndustryGroupInfo(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As Boolean
		Return UpdateIndustryGroupInfo(sCountry, nType, Me.GetFundamentalsFileName(sCountry, nType, dDate))
	End Function

	''' <summary>
	''' Pushes the industry-group section of an info file into the symbols database, keyed by
	''' GroupID. Returns False only when the file is missing; without a symbols database it still
	''' returns True with nothing updated.
	''' </summary>
	Public Function UpdateIndustryGroupInfo(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal sInfoFile As String) As Boolean
		Dim sTable As String = "IndustryGroups"
		Dim sIDMember As String = "GroupID"
		Dim dbSymbols As CClientDatabase

		'Make sure the file exists
		If Not File.Exists(sInfoFile) Then
			Return False
		End If

		dbSymbols = GetSymbolsDatabase(sCountry, nType)
		If dbSymbols IsNot Nothing Then
			dbSymbols.UpdateIndustryGroupInfo(sInfoFile, sTable, sIDMember)
		End If

		Return True

	End Function

	''' <summary>
	''' Same date-to-file resolution as UpdateIndustryGroupInfo, for the lists table.
	''' </summary>
	Public Function UpdateListsInfo(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As Boolean
		Return UpdateListsInfo(sCountry, nType, Me.GetFundamentalsFileName(sCountry, nType, dDate))
	End Function

	''' <summary>
	''' Fills the "Lists" table keyed by ListID from the info file; True means only that the file
	''' existed.
	''' </summary>
	Public Function UpdateListsInfo(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal sInfoFile As String) As Boolean
		Dim sTable As String = "Lists"
		Dim sIDMember As String = "ListID"
		Dim dbSymbols As CClientDatabase

		'Make sure the file exists
		If Not File.Exists(sInfoFile) Then
			Return False
		End If

		dbSymbols = GetSymbolsDatabase(sCountry, nType)
		If dbSymbols IsNot Nothing Then
			dbSymbols.UpdateListsInfo(sInfoFile, sTable, sIDMember)
		End If

		Return True

	End Function

	''' <summary>
	''' Reads the whole lists file for a date as one string. A missing file sets the output to a
	''' single quote character, logs and returns False; an existing but empty file also returns
	''' False.
	''' </summary>
	Public Function LoadFundamentalLists(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As DateTime, ByRef sFunListData As String) As Boolean
		Dim fsFile As StreamReader
		Dim sFileName As String = GetFundamentalListsFileName(sCountry, nType, dDate)

		If Not File.Exists(sFileName) Then
			sFunListData = "'"
			LogMsg("LoadFundamentals", " {0}: No FundamentalLists for this date.", sFileName)
			Return False
		End If

		fsFile = New StreamReader(sFileName)
		Try
			sFunListData = fsFile.ReadToEnd
		Finally
			fsFile.Close()
		End Try

		If sFunListData IsNot Nothing AndAlso sFunListData.Length > 0 Then
			Return True
		End If

		Return False

	End Function

	''' <summary>
	''' Same temp-file-then-swap save as SaveIndustryGroups, aimed at the lists file; change-only
	''' saves pass the given ordinals to SaveChangedDataSet along with the rows.
	''' </summary>
	Public Sub SaveFundamentalLists(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As DateTime, ByVal bInitDataSet As Boolean, ByVal anFunListsOrdinals() As Integer, ByVal dtDataRows As DataTable)
		Dim nLastClientFieldPosition As Integer
		Dim fsFile As StreamWriter
		Dim sFileName As String
		Dim sDirName As String = GetFundamentalsPath(sCountry, nType)
		Dim sTmpFile As String

		'Ensure that a Fundamentals subfolder exists
		If Not DirectoryExists(sDirName) Then
			MkDir(sDirName)
		End If

		sFileName = GetFundamentalListsFileName(sCountry, nType, dDate)

		'Backup the file in case of IOException
		sTmpFile = sFileName & "TMP"
		If File.Exists(sFileName) Then File.Copy(sFileName, sTmpFile)

		'Lock the file
		fsFile = New StreamWriter(sTmpFile, False)
		fsFile.AutoFlush = True

		Try
			nLastClientFieldPosition = Me.GetLastClientFieldPosition(dtDataRows.Columns)
			'Save data info - filename depends on the fileinfo config
			Me.SaveHeaderData(fsFile, nLastClientFieldPosition, dtDataRows.Columns)

			'Save record data
			If bInitDataSet Then
				Me.SaveInitialDataSet(dtDataRows, fsFile)
			Else
				Me.SaveChangedDataSet(dtDataRows, fsFile, anFunListsOrdinals)
			End If

			LockFile(sFileName, FileShare.None, LOCK_TIMEOUT)
			File.Delete(sFileName)
			If fsFile IsNot Nothing Then
				fsFile.Close()
			End If
			Rename(sTmpFile, sFileName)
		Finally
			If fsFile IsNot Nothing Then fsFile.Close()
			If File.Exists(sTmpFile) Then File.Delete(sTmpFile)
			UnlockFile(sFileName)
		End Try

	End Sub

	''' <summary>
	''' Resolves the date to the fundamentals file and delegates.
	''' </summary>
	Public Function UpdateFoldersInfo(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As Boolean
		Return UpdateFoldersInfo(sCountry, nType, Me.GetFundamentalsFileName(sCountry, nType, dDate))
	End Function
	''' <summary>
	''' Fills the "Folders" table keyed by FolderID from the info file; False only when the file is
	''' missing.
	''' </summary>
	Public Function UpdateFoldersInfo(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal sInfoFile As String) As Boolean
		Dim sTable As String = "Folders"
		Dim sIDMember As String = "FolderID"
		Dim dbSymbols As CClientDatabase

		'Make sure the file exists
		If Not File.Exists(sInfoFile) Then
			Return False
		End If

		dbSymbols = GetSymbolsDatabase(sCountry, nType)
		If dbSymbols IsNot Nothing Then
			dbSymbols.UpdateFoldersInfo(sInfoFile, sTable, sIDMember)
		End If

		Return True

	End Function

	''' <summary>
	''' Same save sequence as SaveFundamentalLists, writing the folders file and passing the
	''' ordinals through for change-only saves.
	''' </summary>
	Public Sub SaveFundamentalFolders(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As DateTime, ByVal bInitDataSet As Boolean, ByVal anFunListsOrdinals() As Integer, ByVal dtDataRows As DataTable)
		Dim nLastClientFieldPosition As Integer
		Dim fsFile As StreamWriter
		Dim sFileName As String
		Dim sDirName As String = GetFundamentalsPath(sCountry, nType)
		Dim sTmpFile As String

		'Ensure that a Fundamentals subfolder exists
		If Not DirectoryExists(sDirName) Then
			MkDir(sDirName)
		End If

		sFileName = GetFundamentalFoldersFileName(sCountry, nType, dDate)

		'Backup the file in case of IOException
		sTmpFile = sFileName & "TMP"
		If File.Exists(sFileName) Then File.Copy(sFileName, sTmpFile)

		'Lock the file
		fsFile = New StreamWriter(sTmpFile, False)
		fsFile.AutoFlush = True

		Try
			nLastClientFieldPosition = Me.GetLastClientFieldPosition(dtDataRows.Columns)
			'Save data info - filename depends on the fileinfo config
			Me.SaveHeaderData(fsFile, nLastClientFieldPosition, dtDataRows.Columns)

			'Save record data
			If bInitDataSet Then
				Me.SaveInitialDataSet(dtDataRows, fsFile)
			Else
				Me.SaveChangedDataSet(dtDataRows, fsFile, anFunListsOrdinals)
			End If

			LockFile(sFileName, FileShare.None, LOCK_TIMEOUT)
			File.Delete(sFileName)
			If fsFile IsNot Nothing Then
				fsFile.Close()
			End If
			Rename(sTmpFile, sFileName)
		Finally
			If fsFile IsNot Nothing Then fsFile.Close()
			If File.Exists(sTmpFile) Then File.Delete(sTmpFile)
			UnlockFile(sFileName)
		End Try

	End Sub

	''' <summary>
	''' Same save sequence, writing the criteria file and passing the criteria ordinals for
	''' change-only saves.
	''' </summary>
	Public Sub SaveFundamentalCriteria(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As DateTime, ByVal bInitDataSet As Boolean, ByVal anFunCriteriaOrdinals() As Integer, ByVal dtDataRows As DataTable)
		Dim nLastClientFieldPosition As Integer
		Dim fsFile As StreamWriter
		Dim sFileName As String
		Dim sDirName As String = GetFundamentalsPath(sCountry, nType)
		Dim sTmpFile As String

		'Ensure that a Fundamentals subfolder exists
		If Not DirectoryExists(sDirName) Then
			MkDir(sDirName)
		End If

		sFileName = GetFundamentalCriteriaFileName(sCountry, nType, dDate)

		'Backup the file in case of IOException
		sTmpFile = sFileName & "TMP"
		If File.Exists(sFileName) Then File.Copy(sFileName, sTmpFile)

		'Lock the file
		fsFile = New StreamWriter(sTmpFile, False)
		fsFile.AutoFlush = True

		Try
			nLastClientFieldPosition = Me.GetLastClientFieldPosition(dtDataRows.Columns)
			'Save data info - filename depends on the fileinfo config
			Me.SaveHeaderData(fsFile, nLastClientFieldPosition, dtDataRows.Columns)

			'Save record data
			If bInitDataSet Then
				Me.SaveInitialDataSet(dtDataRows, fsFile)
			Else
				Me.SaveChangedDataSet(dtDataRows, fsFile, anFunCriteriaOrdinals)
			End If

			LockFile(sFileName, FileShare.None, LOCK_TIMEOUT)
			File.Delete(sFileName)
			If fsFile IsNot Nothing Then
				fsFile.Close()
			End If
			Rename(sTmpFile, sFileName)
		Finally
			If fsFile IsNot Nothing Then fsFile.Close()
			If File.Exists(sTmpFile) Then File.Delete(sTmpFile)
			UnlockFile(sFileName)
		End Try

	End Sub

	''' <summary>
	''' Resolves the date to the fundamentals file; criteria are matched by ShortName rather than a
	''' numeric ID.
	''' </summary>
	Public Function UpdateFundamentalCriteria(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As Boolean
		Dim sFunFile As String

		sFunFile = Me.GetFundamentalsFileName(sCountry, nType, dDate)
		Return UpdateFundamentalCriteriaInformation(sCountry, nType, sFunFile)
	End Function

	''' <summary>
	''' Fills the "FundamentalCriteria" table in the symbols database keyed by ShortName; returns
	''' False only when the info file is missing.
	''' </summary>
	Public Function UpdateFundamentalCriteriaInformation(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal sInfoFile As String) As Boolean
		Dim sTable As String = "FundamentalCriteria"
		Dim sIDMember As String = "ShortName"
		Dim dbSymbols As CClientDatabase

		If Not File.Exists(sInfoFile) Then
			Return False
		End If

		dbSymbols = GetSymbolsDatabase(sCountry, nType)
		If dbSymbols IsNot Nothing Then
			dbSymbols.UpdateFundamentalCriteriaInfo(sInfoFile, sTable, sIDMember)
		End If

		Return True

	End Function

	''' <summary>
	''' Mirror of LoadFundamentalLists for the criteria file: a single quote plus a log entry when
	''' it is missing, True only for non-empty content.
	''' </summary>
	Public Function LoadFundamentalCriteria(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As DateTime, ByRef sFunCriteriaData As String) As Boolean
		Dim fsFile As StreamReader
		Dim sFileName As String = GetFundamentalCriteriaFileName(sCountry, nType, dDate)

		If Not File.Exists(sFileName) Then
			sFunCriteriaData = "'"
			LogMsg("LoadFundamentalCriteria", " {0}: No Fundamental Criteria for this date.", sFileName)
			Return False
		End If

		fsFile = New StreamReader(sFileName)
		Try
			sFunCriteriaData = fsFile.ReadToEnd
		Finally
			fsFile.Close()
		End Try

		If sFunCriteriaData IsNot Nothing AndAlso sFunCriteriaData.Length > 0 Then
			Return True
		End If

		Return False
	End Function

#End Region

#Region " Historical data "

	'Overload that finds the file itself
	Public Function LoadHistory(ByVal tSymbol As TypeSymbol, ByRef atBars() As TypeBar, ByRef nNumBars As Integer) As Boolean
		' Resolves the symbol's history file name and defers to the file-name overload.
		Dim sFileName As String = Me.GetHistoryFileName(tSymbol)
		Return LoadHistory(tSymbol, sFileName, atBars, nNumBars)
	End Function

	''' <summary>
	''' Loads every bar of a history file. The outputs are reset first, so every False return leaves
	''' zero bars and an empty array.
	''' </summary>
	Public Function LoadHistory(ByVal tSymbol As TypeSymbol, ByVal sFileName As String, ByRef atBars() As TypeBar, ByRef nNumBars As Integer) As Boolean
		Dim fsFile As FileStream

		nNumBars = 0
		ReDim atBars(-1)

		If Not File.Exists(sFileName) Then Return False

		' Opened for reading with ReadWrite sharing and without the locking flag, so a writer
		' holding the file does not make this read wait.
		fsFile = Me.OpenFile(sFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, False, CFileDatabase.LOCK_TIMEOUT)

		If fsFile.Length = 0 Then
			'Bad history file. Not even a header is present
			Me.CloseFile(fsFile, False)
			Return False
		End If

		Try
			' The stream overload does the decoding; Finally closes the file whatever it returns
			' or throws.
			Return LoadHistory(fsFile, tSymbol, sFileName, atBars, nNumBars)
		Finally
			Me.CloseFile(fsFile, False)
		End Try

	End Function

	''' <summary>
	''' Loads all bars and slices out those dated from dStartDate to dEndDate, both ends included;
	''' the binary searches need the bars in date order.
	''' </summary>
	Public Function LoadHistory(ByVal tSymbol As TypeSymbol, ByVal dStartDate As Date, ByVal dEndDate As Date, ByRef atBars() As TypeBar, ByRef nNumBars As Integer) As Boolean
		Dim atAllBars() As TypeBar
		Dim nStartPos, nEndPos, nNumAllBars As Integer

		If Not Me.LoadHistory(tSymbol, atAllBars, nNumAllBars) Then Return False

		'Find the range
		nStartPos = Array.BinarySearch(atAllBars, dStartDate)
		' A miss returns the complement of the insertion point, so Not gives the first bar after
		' the start date: with bars on days 1, 2, 3, 5 and a start of day 4, the search returns -4
		' and nStartPos becomes 3.
		If nStartPos < 0 Then nStartPos = Not nStartPos
		nEndPos = Array.BinarySearch(atAllBars, dEndDate)
		If nEndPos < 0 Then
			' For the end, the bar before the insertion point is the last one in range: an end of
			' day 4 with the same bars gives Not(-4) - 1 = 2, the day-3 bar.
			nEndPos = (Not nEndPos) - 1
			If nEndPos >= nNumAllBars Then nEndPos = nNumAllBars - 1
		End If
		' Both ends count, so positions 1 to 3 give 3 bars.
		nNumBars = nEndPos - nStartPos + 1

		' An empty selection reports False.
		If nNumBars = 0 Then
			Return False

		ElseIf nNumBars = nNumAllBars Then
			'All bars selected
			atBars = atAllBars

		Else
			'Need to return a selection of bars
			ReDim atBars(nNumBars - 1)
			' A partial range is copied into a new array, so the caller gets only the bars inside
			' the range.
			Array.Copy(atAllBars, nStartPos, atBars, 0, nNumBars)

		End If

		Return True
	End Function

	''' <summary>
	''' Reads only the last nNumBarsToLoad bars ending at dEndDate by seeking straight to their
	''' bytes instead of loading the whole file. This relies on every bar after the header having
	''' the same size for the header's price type.
	''' </summary>
	Public Function LoadHistory(ByVal tSymbol As TypeSymbol, ByVal dEndDate As Date, ByVal nNumBarsToLoad As Integer, ByRef atBars() As TypeBar, ByRef nNumBars As Integer) As Boolean
		Dim nEndPos As Long
		Dim tHeader As TypeHistHeader
		Dim abyData() As Byte
		Dim brFile As BinaryReader = Nothing
		Dim fsFile As FileStream
		Dim brData As BinaryReader = Nothing
		Dim msData As MemoryStream
		Dim nStartPos As Long
		Dim nNumBarsLoad As Integer

		nNumBars = 0
		ReDim atBars(-1)

		' A zero or negative count, or a missing history, returns False with empty outputs.
		If nNumBarsToLoad <= 0 OrElse Not HistoryExists(tSymbol) Then Return False

		Dim sHistoryFile As String = GetHistoryFileName(tSymbol)

		' Opened with no sharing, so no writer can change the file while byte offsets are computed
		' and read.
		fsFile = OpenFile(sHistoryFile, FileMode.Open, FileAccess.Read, FileShare.None, mbFileLocking, CFileDatabase.LOCK_TIMEOUT)

		Try
			brFile = New BinaryReader(fsFile, System.Text.Encoding.ASCII)

			'Find needed position in file
			If Not GetBarPosition(sHistoryFile, brFile, dEndDate, tHeader, nEndPos) Then
				' When the bar for dEndDate can't be located, the file and reader are closed here
				' and no bars are returned.
				Me.CloseFile(fsFile, mbFileLocking)
				brFile.Close()
				Return False
			End If

			'Move position after the bar
			nEndPos += TypeBar.Size(tHeader.nPriceType)

			'Navigate to start of requested data
			If nNumBarsToLoad >= Integer.MaxValue \ 2 Then
				'Request to load all data
				nStartPos = -1
			Else
				' Example with a 100-byte header and 20-byte bars: an end bar at offset 160 moves
				' to 180, and asking for 3 bars starts at 180 - 60 = 120.
				nStartPos = nEndPos - nNumBarsToLoad * TypeBar.Size(tHeader.nPriceType)
			End If
			' Both the load-all marker (-1) and counts larger than the file land before the header
			' end; asking for 5 bars in the example gives 80, clamped to 100, so (180 - 100) / 20
			' = 4 bars are read.
			If nStartPos < tHeader.nSize Then
				'Don't try to read past start of history
				nStartPos = tHeader.nSize
				nNumBarsLoad = (nEndPos - nStartPos) / TypeBar.Size(tHeader.nPriceType)
			Else
				nNumBarsLoad = nNumBarsToLoad
			End If
			' The seek is from the file start, so offsets include the header bytes.
			brFile.BaseStream.Seek(nStartPos, SeekOrigin.Begin)

			'Read requested amount of data
			ReDim abyData(nNumBarsLoad * TypeBar.Size(tHeader.nPriceType))
			brFile.BaseStream.Read(abyData, 0, nNumBarsLoad * TypeBar.Size(tHeader.nPriceType))
			' The raw bytes are decoded from memory through a second reader, separate from the
			' file reader.
			msData = New MemoryStream(abyData)
			brData = New BinaryReader(msData)

			' The reader overload converts nNumBarsLoad raw bars at the header's price type into
			' atBars and nNumBars.
			LoadHistory(brData, nNumBarsLoad, tHeader.nPriceType, atBars, nNumBars)

			Me.CloseFile(fsFile, mbFileLocking)
			brFile.Close()
			brData.Close()

		Catch ex As Exception
			Me.CloseFile(fsFile, mbFileLocking)
			If brFile IsNot Nothing Then brFile.Close()
			If brData IsNot Nothing Then brData.Close()
			' Any read or decode error closes everything and is reported to
			' HandleDecodingException with the symbol's country, type and file.
			Me.HandleDecodingException("LoadHistory", ex, tSymbol.sCountry, tSymbol.nType, sHistoryFile, enuFileType.enuHistory)
		End Try

		' Success means at least one bar was decoded.
		Return nNumBars > 0
	End Function

	''' <summary>
	''' A zero count returns without touching the disk; otherwise the path is resolved and the
	''' file-name overload writes.
	''' </summary>
	Public Sub SaveHistory(ByVal tSymbol As TypeSymbol, ByVal atBars() As TypeBar, ByVal nNumBars As Integer, ByVal bAppend As Boolean)
		Dim sHistFile As String

		If nNumBars = 0 Then Exit Sub

		sHistFile = Me.GetHistoryFileName(tSymbol)
		Me.SaveHistory(tSymbol, sHistFile, atBars, nNumBars, bAppend)
	End Sub

	''' <summary>
	''' Writes bars to a history file, creating its folder first. Appending opens with OpenOrCreate
	''' and read access as well, while a full save uses Create, which truncates any existing file.
	''' </summary>
	Public Sub SaveHistory(ByVal tSymbol As TypeSymbol, ByVal sHistFile As String, ByVal atBars() As TypeBar, ByVal nNumBars As Integer, ByVal bAppend As Boolean)
		Dim tInfo As TypeHistoryInfo
		Dim fsFile As FileStream
		Dim sHistPath As String
		Dim dbSymbols As CClientDatabase

		If nNumBars = 0 Then Exit Sub

		' Ensure that the directory exists
		sHistPath = Me.GetHistoryPath(tSymbol)
		If Not DirectoryExists(sHistPath) Then
			MkDir(sHistPath)
		End If

		If bAppend Then
			fsFile = Me.OpenFile(sHistFile, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None, mbFileLocking, CFileDatabase.LOCK_TIMEOUT)
		Else
			fsFile = Me.OpenFile(sHistFile, FileMode.Create, FileAccess.Write, FileShare.None, mbFileLocking, CFileDatabase.LOCK_TIMEOUT)
		End If

		Try
			' The stream overload writes the bars and fills tInfo, which is copied into the
			' symbols database only when the symbol is already listed there.
			Me.SaveHistory(fsFile, tSymbol, sHistFile, atBars, nNumBars, tInfo)

			dbSymbols = Me.GetSymbolsDatabase(tSymbol.sCountry, tSymbol.nType)
			If dbSymbols IsNot Nothing AndAlso dbSymbols.Contains(tSymbol.sSymbol) Then
				dbSymbols.SetHistoryInfo(tSymbol.sSymbol, tInfo, False)
			End If
		Finally
			' The file is closed even when writing or the database update fails.
			Me.CloseFile(fsFile, mbFileLocking)
		End Try

	End Sub

	''' <summary>
	''' Adds one bar. If GetLastBarPosition finds a spot in an existing file, the bar is written at
	''' that offset. A bar dated before the current last bar goes through UpdateHistory as a sorted
	''' insert; otherwise it is appended to the end.
	''' </summary>
	Public Sub AppendBar(ByVal tSymbol As TypeSymbol, ByVal tBar As TypeBar)
		Dim atBars(0) As TypeBar
		Dim dLastBarDate As Date
		Dim nBarPos As Long
		Dim bw As BinaryWriter = Nothing
		Dim fsFile As FileStream
		Dim sHistoryFile As String

		Dim sHistPath As String = Me.GetHistoryPath(tSymbol)
		If Not DirectoryExists(sHistPath) Then
			MkDir(sHistPath)
		End If

		sHistoryFile = Me.GetHistoryFileName(tSymbol)

		Dim tHeader As TypeHistHeader
		' dLastBarDate is tested against 1/1/1900, which this code treats as no last bar reported.
		If Me.GetLastBarPosition(tSymbol, tBar.dDate, tHeader, dLastBarDate, nBarPos) Then
			'File exists. OK to append
			fsFile = Me.OpenFile(sHistoryFile, FileMode.Open, FileAccess.Write, FileShare.None, mbFileLocking, CFileDatabase.LOCK_TIMEOUT)

		ElseIf dLastBarDate <> #1/1/1900# AndAlso tBar.dDate < dLastBarDate Then
			'Current history belongs after this bar. Do a proper insertion
			atBars(0) = tBar
			' A one-bar merge keeps the file sorted and rewrites it whole, so the writing steps
			' below are skipped.
			Me.UpdateHistory(tSymbol, atBars, 1, False)
			Exit Sub

		Else
			'Need to insert at the end
			fsFile = Me.OpenFile(sHistoryFile, FileMode.Append, FileAccess.Write, FileShare.None, mbFileLocking, CFileDatabase.LOCK_TIMEOUT)

		End If

		Try
			bw = New BinaryWriter(fsFile, System.Text.Encoding.ASCII)

			' An empty file, whether new or opened for Append, gets a version 2 header whose price
			' type comes from the symbol type; that price type also sets the size of the bar
			' written next.
			If fsFile.Length = 0 Then
				'New file. Fill the header
				tHeader.nVersion = 2
				tHeader.nPriceType = SymbolTypeToPriceType(tSymbol.nType)
				tHeader.tSymbol = tSymbol
				tHeader.ToBinary(bw)
			ElseIf nBarPos > 0 Then
				' A positive offset from the position lookup writes at that point; zero leaves the
				' stream where opening put it, which is the end in Append mode.
				bw.BaseStream.Seek(nBarPos, SeekOrigin.Begin)
			End If

			' For an existing file the price type comes from the header filled by the position
			' lookup.
			tBar.ToBinary(bw, tHeader.nPriceType)

		Finally
			Me.CloseFile(fsFile, mbFileLocking) : fsFile = Nothing
			If bw IsNot Nothing Then bw.Close() : bw = Nothing
		End Try
	End Sub

	''' <summary>
	''' Appends a run of bars, which must be non-empty and in date order because atBars(0) decides
	''' the position. If the first bar is earlier than the last stored bar, the whole run is merged
	''' through UpdateHistory instead of being written in place.
	''' </summary>
	Public Sub AppendHistory(ByVal tSymbol As TypeSymbol, ByVal atBars() As TypeBar, ByVal nNumBars As Integer)
		Dim bUpdateInstead As Boolean
		Dim dLastBarDate As Date
		Dim nBarPos As Long
		Dim i As Integer
		Dim bw As BinaryWriter
		Dim fsFile As FileStream = Nothing
		bw = Nothing
		Dim sHistoryFile As String

		Dim sHistPath As String = Me.GetHistoryPath(tSymbol)
		If Not DirectoryExists(sHistPath) Then
			MkDir(sHistPath)
		End If

		sHistoryFile = Me.GetHistoryFileName(tSymbol)

		Dim tHeader As TypeHistHeader
		If Me.GetBarPosition(tSymbol, atBars(0).dDate, tHeader, dLastBarDate, nBarPos) Then
			' A located file whose last bar is later than the first new bar can't take a plain
			' write, so the merge path is chosen.
			If atBars(0).dDate < dLastBarDate Then
				bUpdateInstead = True
			Else
				fsFile = Me.OpenFile(sHistoryFile, FileMode.Open, FileAccess.Write, FileShare.None, mbFileLocking, CFileDatabase.LOCK_TIMEOUT)
			End If

		ElseIf dLastBarDate <> #1/1/1900# AndAlso atBars(0).dDate < dLastBarDate Then
			bUpdateInstead = True

		Else
			' With no position found, the file is opened in Append mode, which writes at its end
			' or creates it.
			fsFile = Me.OpenFile(sHistoryFile, FileMode.Append, FileAccess.Write, FileShare.None, mbFileLocking, CFileDatabase.LOCK_TIMEOUT)

		End If

		' No file has been opened on the merge path, so returning here leaves nothing to close.
		If bUpdateInstead Then
			Me.UpdateHistory(tSymbol, atBars, nNumBars, False)
			Exit Sub
		End If

		Try
			bw = New BinaryWriter(fsFile, System.Text.Encoding.ASCII)

			If fsFile.Length = 0 Then
				'New file. Fill the header
				tHeader.nVersion = 2
				tHeader.nPriceType = SymbolTypeToPriceType(tSymbol.nType)
				tHeader.tSymbol = tSymbol
				tHeader.ToBinary(bw)
			ElseIf nBarPos > 0 Then
				bw.BaseStream.Seek(nBarPos, SeekOrigin.Begin)
			End If

			' Each bar uses the header's price type, so all bars in one file share one size.
			For i = 0 To nNumBars - 1
				atBars(i).ToBinary(bw, tHeader.nPriceType)
			Next

		Finally
			' fsFile stays Nothing when no file was opened, hence the check.
			If fsFile IsNot Nothing Then Me.CloseFile(fsFile, mbFileLocking) : fsFile = Nothing
			If bw IsNot Nothing Then bw.Close() : bw = Nothing
		End Try
	End Sub

	''' <summary>
	''' Wraps one bar in an array so it follows the multi-bar rules, including the fallback to
	''' UpdateHistory.
	''' </summary>
	Public Sub AppendHistory(ByVal tSymbol As TypeSymbol, ByVal tBar As TypeBar)
		Dim atBars(0) As TypeBar

		atBars(0) = tBar
		Me.AppendHistory(tSymbol, atBars, 1)
	End Sub

	''' <summary>
	''' Merges bars into the stored history and rewrites the file only when something changed,
	''' returning whether it did. With no existing history the bars are saved as given and True is
	''' returned. With bAppendOnly, the new bars replace everything from their first date on.
	''' </summary>
	Public Function UpdateHistory(ByVal tSymbol As TypeSymbol, ByVal atBars() As TypeBar, ByVal nNumBars As Integer, ByVal bAppendOnly As Boolean) As Boolean
		If nNumBars = 0 Then Return False

		Dim atAllBars() As TypeBar
		Dim bInsertBar, bModify As Boolean
		Dim i, nTargetPos, nNumAllBars As Integer

		Dim sHistPath As String = Me.GetHistoryPath(tSymbol)
		If Not DirectoryExists(sHistPath) Then
			MkDir(sHistPath)
		End If

		If Not Me.LoadHistory(tSymbol, atAllBars, nNumAllBars) Then
			'History file doesn't exist yet - create it and save all bars
			Me.SaveHistory(tSymbol, atBars, nNumBars, False)

			Return True
		End If

		'Merge original bars and specified bars
		If bAppendOnly Then
			'Modifying existing history
			nTargetPos = Array.BinarySearch(atAllBars, atBars(0).dDate)
			If nTargetPos < 0 Then
				' With stored days 1 to 5 and new bars starting on day 3, the search gives 2, so
				' two bars stay.
				nTargetPos = Not nTargetPos
			End If
			' The bars before the first new date stay; the new bars replace those from it on.
			If nTargetPos < nNumAllBars Then
				nNumAllBars = nTargetPos
				' If the first new date precedes every stored bar, this leaves an empty array and
				' every new bar is inserted below.
				ReDim Preserve atAllBars(nNumAllBars - 1)
				bModify = True
			End If
		End If

		For i = 0 To nNumBars - 1
			' The array length is kept equal to nNumAllBars, so the search sees only real bars and
			' each insert keeps the date order.
			nTargetPos = Array.BinarySearch(atAllBars, atBars(i).dDate)
			If nTargetPos < 0 Then
				'Need to insert new bar
				nTargetPos = Not nTargetPos
				If nTargetPos < 0 Then
					nTargetPos = 0
				End If
				ReDim Preserve atAllBars(nNumAllBars)
				' The tail moves one place right to open a slot at nTargetPos; inserting day 4
				' into days 1, 2, 3, 5 moves day 5 from index 3 to 4.
				Array.Copy(atAllBars, nTargetPos, atAllBars, nTargetPos + 1, nNumAllBars - nTargetPos)
				nNumAllBars += 1
				bInsertBar = True

			Else
				bInsertBar = False
			End If

			' A bar is written when it is new or when CompareTo with True reports a difference
			' from the stored bar of the same date; identical bars leave bModify alone, so no
			' rewrite happens.
			If bInsertBar OrElse atAllBars(nTargetPos).CompareTo(atBars(i), True) <> 0 Then
				'Replace the bar
				atAllBars(nTargetPos) = atBars(i)
				bModify = True
			End If
		Next

		' A full rewrite rather than an append is used because inserts can land anywhere in the
		' file.
		If bModify Then
			'Save the whole file
			Me.SaveHistory(tSymbol, atAllBars, nNumAllBars, False)
		End If

		Return bModify
	End Function

	''' <summary>
	''' Removes bars dated from dStartDate to dEndDate, both ends included, by compacting the loaded
	''' array. It then rewrites the file, or deletes it when no bars remain.
	''' </summary>
	Public Sub DeleteHistory(ByVal tSymbol As TypeSymbol, ByVal dStartDate As Date, ByVal dEndDate As Date)
		Dim atBars() As TypeBar
		Dim bModify As Boolean
		Dim nTargetPos, nNumBars As Integer

		If Not Me.LoadHistory(tSymbol, atBars, nNumBars) Then Exit Sub

		'Shift all bars that belong after the deleted range backwards
		nTargetPos = Array.BinarySearch(atBars, dStartDate)
		If nTargetPos < 0 Then
			nTargetPos = Not nTargetPos
			' A start after the last bar means nothing falls in the range.
			If nTargetPos >= nNumBars Then Exit Sub
			If nTargetPos < 0 Then nTargetPos = 0
		End If

		' VB evaluates the For bound once, so the check below stops the loop when removals shrink
		' nNumBars.
		For i As Integer = nTargetPos To nNumBars - 1
			If i >= nNumBars Then Exit For
			If atBars(i).dDate > dEndDate Then
				'This bar distance and all after it should be preserved
				Exit For

			ElseIf atBars(i).dDate >= dStartDate Then
				' Removing shifts the later bars left by one; the last bar needs no shift, since
				' dropping the count removes it.
				If i + 1 < nNumBars Then
					'This is not the last element, kill it
					Array.Copy(atBars, i + 1, atBars, i, nNumBars - i - 1)
				End If
				nNumBars -= 1
				' i steps back so the bar moved into this slot is tested next.
				i -= 1
				bModify = True
			End If
		Next i

		If bModify Then
			' When every bar was removed the file itself is deleted without a backup; otherwise
			' only the first nNumBars entries are saved, dropping the stale copies at the tail.
			If nNumBars <= 0 Then
				Me.DeleteHistory(tSymbol, False, False)
			Else
				Me.SaveHistory(tSymbol, atBars, nNumBars, False)
			End If
		End If
	End Sub

	''' <summary>
	''' Removes the symbol from its symbols database when there is one, then deletes its history
	''' file without a backup.
	''' </summary>
	Public Sub DeleteSymbol(ByVal tSymbol As TypeSymbol)
		Dim dbSymbols As CClientDatabase

		dbSymbols = GetSymbolsDatabase(tSymbol.sCountry, tSymbol.nType)
		If dbSymbols IsNot Nothing Then
			dbSymbols.DeleteSymbol(tSymbol)
		End If
		Me.DeleteHistory(tSymbol, False, False)
	End Sub

	''' <summary>
	''' Returns False when no history file exists; otherwise it optionally backs the file up,
	''' deletes it and returns True.
	''' </summary>
	Public Function DeleteHistory(ByVal tSymbol As TypeSymbol, ByVal bBackupOriginal As Boolean, ByVal bForceBackup As Boolean) As Boolean
		Dim sFileName As String

		sFileName = Me.GetHistoryFileName(tSymbol)
		If Not File.Exists(sFileName) Then Return False

		If bBackupOriginal Then Me.BackupHistory(tSymbol, bForceBackup)

		File.Delete(sFileName)

		Return True
	End Function

	''' <summary>
	''' Copies the history file to its name plus ".bak". An existing backup is kept and counted as
	''' success unless bForceBackup replaces it; False only when there is no history file.
	''' </summary>
	Public Function BackupHistory(ByVal tSymbol As TypeSymbol, ByVal bForceBackup As Boolean) As Boolean
		Dim sBakFile As String
		Dim sFileName As String

		sFileName = Me.GetHistoryFileName(tSymbol)
		If Not File.Exists(sFileName) Then Return False

		sBakFile = sFileName & ".bak"
		If File.Exists(sBakFile) Then
			If bForceBackup Then
				File.Delete(sBakFile)
			Else
				Return True
			End If
		End If

		File.Copy(sFileName, sBakFile)

		Return True
	End Function

#End Region

#Region " Non-symbol data "

	''' <summary>
	''' Resolves the name from file type, country, symbol type and date; null or empty data is
	''' logged and refused, so this overload does not replace a file with nothing.
	''' </summary>
	Public Function SaveBinaryData(ByVal nFileType As enuFileType, ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal dDate As Date, ByVal abyData() As Byte) As Boolean
		Dim sFileName As String

		sFileName = Me.GetFileName(nFileType, sCountry, nSymbolType, dDate)

		If abyData Is Nothing OrElse abyData.Length = 0 Then
			LogMsg("SaveBinaryData", "Empty file. Data not saved (" & sFileName & ").")
			Return False
		End If

		Return SaveBinaryData(sFileName, abyData)
	End Function

	''' <summary>
	''' Writes the bytes to a temp file, then deletes the target and renames the temp into place
	''' while the target is locked. This is the same swap the fundamentals savers use. Failures
	''' surface as exceptions rather than a False return.
	''' </summary>
	Public Function SaveBinaryData(ByVal sFileName As String, ByVal abyData() As Byte) As Boolean
		Dim fsBinary As FileStream
		Dim sTmpFile As String

		'Backup the file in case of IOException
		sTmpFile = sFileName & "TMP"
		fsBinary = New FileStream(sTmpFile, FileMode.Create, FileAccess.Write)
		Try
			fsBinary.Write(abyData, 0, abyData.Length)

			LockFile(sFileName, FileShare.None, LOCK_TIMEOUT)
			File.Delete(sFileName)
			' Closing before the rename releases the handle on the temp file, which the rename
			' needs.
			fsBinary.Close()
			Rename(sTmpFile, sFileName)
		Finally
			fsBinary.Close()
			' Deletes the temp file left behind when a step failed before the rename; the lock is
			' released either way.
			If File.Exists(sTmpFile) Then File.Delete(sTmpFile)
			Me.UnlockFile(sFileName)
		End Try

		Return True
	End Function

#End Region

#Region " Enumeration "

	''' <summary>
	''' Concatenates each type's symbols for the country in manAllTypes order, growing the output by
	''' each batch; with no symbols the output stays Nothing and the count 0.
	''' </summary>
	Public Sub GetSymbolList(ByVal sCountry As String, ByRef atSymbols() As TypeHistoryInfo, ByRef nNumSymbols As Integer)
		nNumSymbols = 0
		atSymbols = Nothing

		Dim atTypeSymbols() As TypeHistoryInfo
		Dim nType, nTypeSymbols As Integer

		For nType = 0 To manAllTypes.Length - 1
			Me.GetSymbolList(sCountry, manAllTypes(nType), atTypeSymbols, nTypeSymbols)
			If nTypeSymbols > 0 Then
				' The array grows to hold the new batch, which is copied in after the existing
				' entries.
				ReDim Preserve atSymbols(nNumSymbols + nTypeSymbols - 1)
				atTypeSymbols.CopyTo(atSymbols, nNumSymbols)
				nNumSymbols += nTypeSymbols
			End If
		Next
	End Sub

	''' <summary>
	''' Converts a list name to a symbol type with SymbolListToTypeEx and uses the per-type
	''' overload.
	''' </summary>
	Public Sub GetSymbolList(ByVal sCountry As String, ByVal sList As String, ByRef atSymbols() As TypeHistoryInfo, ByRef nNumSymbols As Integer)
		Me.GetSymbolList(sCountry, SymbolListToTypeEx(sList), atSymbols, nNumSymbols)
	End Sub

	''' <summary>
	''' Lists the symbols of one type from its symbols database; with no database the outputs are
	''' left as they were.
	''' </summary>
	Public Sub GetSymbolList(ByVal sCountry As String, ByVal nType As enuSymbolType, ByRef atSymbols() As TypeHistoryInfo, ByRef nNumSymbols As Integer)
		Dim dbSymbols As CClientDatabase

		dbSymbols = GetSymbolsDatabase(sCountry, nType)
		If dbSymbols Is Nothing Then
			Exit Sub
		End If

		If nType = enuSymbolType.enuFunds Then
			dbSymbols.FundsGroups = mnFundsGroups
		End If

		dbSymbols.GetSymbolList(nType, atSymbols, nNumSymbols)
	End Sub

	''' <summary>
	''' Passes the filter text and the active-only flag straight to the symbols database; with no
	''' database nothing is returned.
	''' </summary>
	Public Overloads Sub GetSymbolListSQL(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal sFilter As String, ByVal bActiveOnly As Boolean, ByRef atSymbols() As TypeSymbol, ByRef nNumSymbols As Integer)
		Dim dbSymbols As CClientDatabase

		dbSymbols = GetSymbolsDatabase(sCountry, nType)
		If dbSymbols Is Nothing Then Exit Sub

		dbSymbols.GetSymbolList(sFilter, bActiveOnly, atSymbols, nNumSymbols)
	End Sub

	''' <summary>
	''' Same lookup as GetSymbolListSQL, but it returns history info records.
	''' </summary>
	Public Overloads Sub GetHistoryInfoSQL(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal sFilter As String, ByVal bActiveOnly As Boolean, ByRef atSymbols() As TypeHistoryInfo, ByRef nNumSymbols As Integer)
		Dim dbSymbols As CClientDatabase

		dbSymbols = GetSymbolsDatabase(sCountry, nType)
		If dbSymbols Is Nothing Then
			Exit Sub
		End If

		dbSymbols.GetHistoryInfoSQL(sFilter, bActiveOnly, atSymbols, nNumSymbols)
	End Sub

	''' <summary>
	''' Counts the matching symbols through a symbols database, leaving nNumSymbols unchanged when
	''' none is available.
	''' </summary>
	Public Overloads Sub GetNumSymbolSQL(ByVal nType As enuSymbolType, ByVal sFilter As String, ByVal bActiveOnly As Boolean, ByRef nNumSymbols As Integer)
		Dim dbSymbols As CClientDatabase

		'nCountry is ignored.  Set it to an empty string.
		dbSymbols = GetSymbolsDatabase("", nType)
		If dbSymbols Is Nothing Then
			Exit Sub
		End If

		dbSymbols.GetNumberOfSymbols(sFilter, bActiveOnly, nNumSymbols)
	End Sub

#End Region

#End Region

End Class
