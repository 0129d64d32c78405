' Builds subscription file paths under a root folder, opens files with an optional cooperative
' lock kept in an OpenFiles.INI file in the same folder as each file, and reads INI values.
' OpenFile retries File.Open every 10 ms until its timeout, calling LockFile first when locking is
' on; CloseFile closes the stream and then UnlockFile removes this machine from the entry. A lock
' entry joins machine names, a share-mode code and a timestamp with the two shared separator
' characters; BuildShareString writes it and ParseShareString reads it back. The symbol-tracking
' methods pass file-request and corruption records to a client database chosen by country and
' symbol type, and HandleDecodingException moves an undecodable file into a backup folder before
' rethrowing.
Imports System.IO
Imports System.Runtime.InteropServices
Imports AlbeTix
Imports AlbeTix.OT
Imports AlbeTix.modFileHeaders
Imports AlbeTix.modOTFunctions
Imports AlbeTix.Constants
Imports AlbeTix.modOTError
Imports OTUtility2008.EncodingStream
Imports OTVBA2008.modVBA
Imports AlbeTix.modAppConstants
Imports AlbeTix.modOTTypes
Imports AlbeTix.modOTSymbology
Imports AlbeTix.modAppTypes
Imports OTUtility2008.modDBUtils
Imports OTVBA2008.MSODict
Imports OTUtility2008.modAppUtils
Imports System.Threading


Partial Public Class CFileDatabase
  Inherits COmniDatabase

#Region " Constants/Private Declarations "

  ''' <summary>
  ''' Added after the subscription name in every file name built by GetSubscriptionsFileName.
  ''' </summary>
  Public Const SUBSCRIPTIONS_EXT As String = ".ps"
  ''' <summary>
  ''' Root folder used by the instance path overloads and by HandleDecodingException for the
  ''' ERRFILES! backup folder.
  ''' </summary>
  Private msRootPath As String

  ''' <summary>
  ''' Separates the three fields of a lock entry, while MACHINE_SEPARATOR separates names inside the
  ''' first field; the two must differ and must not occur in machine names or in the date text, or
  ''' ParseShareString splits an entry wrongly.
  ''' </summary>
  Public Shared SHARE_SEPARATOR As Char
  Public Shared MACHINE_SEPARATOR As Char

#End Region

#Region " Subscriptions File Helper Functions "
  ''' <summary>
  ''' Any subscription type other than the two listed gives an empty descriptor.
  ''' </summary>
  Public Shared Function GetSubscriptionsFileDescriptor(ByVal nPSType As enuSubscriptionType) As String
    Select Case nPSType
      Case enuSubscriptionType.enuSqueezeTrigger
        Return ".SqueezeTrigger"
      Case enuSubscriptionType.enuPatternScans
        Return ".PatternScans"
    End Select
    Return ""
  End Function
  Public Function GetSubscriptionsFileName(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal sSubscription As String, ByVal dDate As Date) As String
    Return GetSubscriptionsFileName(msRootPath, sCountry, nType, sSubscription, dDate)
  End Function
  ''' <summary>
  ''' The result has the form
  ''' &lt;root&gt;\&lt;country&gt;\Subscriptions\&lt;subscription&gt;\&lt;list
  ''' folder&gt;\&lt;DateToFile text&gt;.&lt;subscription&gt;.ps, with the folder part taken from
  ''' GetSubscriptionsPath.
  ''' </summary>
  Public Shared Function GetSubscriptionsFileName(ByVal sRootPath As String, ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal sSubscription As String, ByVal dDate As Date) As String
    Return GetSubscriptionsPath(sRootPath, sCountry, nType, sSubscription) & "\" & DateToFile(dDate) & "." & sSubscription & SUBSCRIPTIONS_EXT
  End Function
  Public Function GetSubscriptionsPath(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal sSubscription As String) As String
    Return GetSubscriptionsPath(msRootPath, sCountry, nType, sSubscription)
  End Function
  ''' <summary>
  ''' An empty subscription name leaves out the subscription folder level; a Nothing name throws on
  ''' .Length.
  ''' </summary>
  Public Shared Function GetSubscriptionsPath(ByVal sRootPath As String, ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal sSubscription As String) As String
    If sSubscription.Length = 0 Then Return sRootPath & "\" & sCountry & "\Subscriptions\" & SymbolTypeToList(nType)
    Return sRootPath & "\" & sCountry & "\Subscriptions\" & sSubscription & "\" & SymbolTypeToList(nType)
  End Function
  Public Function GetRootSubscriptionsPath(ByVal sCountry As String) As String
    Return msRootPath & "\" & sCountry & "\Subscriptions"
  End Function
  ''' <summary>
  ''' Each IOException from LockFile or File.Open is logged and counted, then the loop sleeps 10 ms
  ''' and tries again until more than nTimeout ms have passed; there is always at least one attempt,
  ''' even when nTimeout is 0.
  ''' </summary>
  Public Shared Function OpenFile(ByVal sPath As String, ByVal nMode As FileMode, ByVal nAccess As FileAccess, ByVal nShare As FileShare, ByVal bUseFileLocking As Boolean, ByVal nTimeout As Integer) As FileStream
    Dim dStartTime As Date = Date.Now
    Dim nNumTrials As Integer
    Dim span As TimeSpan = TimeSpan.FromMilliseconds(nTimeout)
    Do
      Try
        If bUseFileLocking Then
          LockFile(sPath, nShare, nTimeout)
        End If
        ' The lock entry is written before the open, so cooperating processes see it before the
        ' stream exists.
        Return File.Open(sPath, nMode, nAccess, nShare)
      Catch ex As IOException
        NSLogException(ex)
        nNumTrials += 1
      End Try
      System.Threading.Thread.Sleep(10)
    Loop While span >= Date.Now.Subtract(dStartTime)

    ' Reached only when no attempt succeeded inside the time window; the trial count goes into the
    ' message.
    Throw New CNSException(enuNSError.enuTimeout, $"Access to {sPath} timeout. NumTrials={nNumTrials}")
  End Function
  ''' <summary>
  ''' The path is read before Close, so the lock entry is still released when Close throws; if
  ''' reading oFile.Name fails, sPath stays Nothing and no unlock is done.
  ''' </summary>
  Public Shared Sub CloseFile(ByVal oFile As FileStream, ByVal bUseFileLocking As Boolean)
    Dim sPath As String = Nothing
    Try
      sPath = oFile.Name
      oFile.Close()
    Finally
      If bUseFileLocking And (sPath IsNot Nothing) Then UnlockFile(sPath)
    End Try
  End Sub
  ''' <summary>
  ''' The key is the file name and the value is a lock entry. The lock is taken when there is no
  ''' entry, when the entry is more than 120 seconds old, or when both the held and the wanted share
  ''' are Read. Otherwise it retries every 10 ms until the timeout. Example: an entry stamped
  ''' 10:00:00 checked at 10:02:01 gives 121 &gt; 120 and is taken over; at 10:02:00 it gives 120,
  ''' so the loop waits.
  ''' </summary>
  Public Shared Sub LockFile(ByVal sPath As String, ByVal nShare As FileShare, ByVal nTimeout As Integer)
    Dim sMachines() As String
    Dim dAccessDate As Date, dOpenDate As Date
    Dim nCurrentShare As FileShare
    Dim nNumTrials As Integer
    Dim sLockedBy As String = Nothing
    dOpenDate = Date.Now
    Dim span As TimeSpan = TimeSpan.FromMilliseconds(nTimeout)
    Dim tInfo As New FileInfo(sPath)
    Do
      Try
        ' Read again on each pass so that releases by other machines are seen.
        sLockedBy = LoadStringFromIni(tInfo.DirectoryName & "\OpenFiles.INI", "OpenFiles", tInfo.Name, "")
        If sLockedBy.Length = 0 Then
          'Nobody has this file open
          WPPS("OpenFiles", tInfo.Name, BuildShareString(Nothing, nShare, Now), tInfo.DirectoryName & "\OpenFiles.INI")
          Exit Sub
        End If
        ' An entry with fewer than three fields makes ParseShareString throw an exception that is
        ' not an IOException, so it is not caught here.
        Call ParseShareString(sLockedBy, sMachines, nCurrentShare, dAccessDate)
        If DateDiff(DateInterval.Second, dAccessDate, Now()) > 120 Then
          'File was opened more than two minutes ago. Overwrite lock
          LogMsg("LockFile", "{0} unlocked because it was kept locked too long by {1}", sPath, sLockedBy)
          WPPS("OpenFiles", tInfo.Name, BuildShareString(Nothing, nShare, Now), tInfo.DirectoryName & "\OpenFiles.INI")
          Exit Sub
        ElseIf nCurrentShare = FileShare.Read AndAlso nShare = FileShare.Read Then
          'Shared read locking. Go ahead
          AddThisMachineToShare(sMachines)
          ' The timestamp is set to now, which restarts the 120-second window for every reader
          ' listed.
          WPPS("OpenFiles", tInfo.Name, BuildShareString(sMachines, nShare, Now), tInfo.DirectoryName & "\OpenFiles.INI")
          Exit Sub
        End If
        nNumTrials += 1
      Catch ex As IOException
        NSLogException(ex)
        nNumTrials += 1
      End Try
      System.Threading.Thread.Sleep(10)
    Loop While span >= Date.Now.Subtract(dOpenDate)

    Throw New CNSException(enuNSError.enuTimeout, $"Lock {sPath} timeout. Locket By={sLockedBy}, NumTrials={nNumTrials}")
  End Sub
  ''' <summary>
  ''' Removes this machine from the file's entry. The entry is cleared when no machine is left;
  ''' otherwise it is rewritten with the same share mode and a new timestamp. If this machine was
  ''' not listed, only the timestamp changes.
  ''' </summary>
  Public Shared Sub UnlockFile(ByVal sPath As String)
    Dim sMachines() As String
    Dim dAccessDate As Date, nCurrentShare As FileShare
    Dim tInfo As New FileInfo(sPath)
    Dim sLockedBy As String = LoadStringFromIni(tInfo.DirectoryName & "\OpenFiles.INI", "OpenFiles", tInfo.Name, "")
    ' Nothing is recorded for this file, so there is nothing to release.
    If sLockedBy.Length = 0 Then Exit Sub
    Call ParseShareString(sLockedBy, sMachines, nCurrentShare, dAccessDate)
    Call RemoveThisMachineFromShare(sMachines)
    If sMachines.Length = 0 Then
      ' Clears the entry, so the next LockFile finds it empty and takes the lock at once.
      Call WPPS("OpenFiles", tInfo.Name, Nothing, tInfo.DirectoryName & "\OpenFiles.INI")
    Else
      Call WPPS("OpenFiles", tInfo.Name, BuildShareString(sMachines, nCurrentShare, Now), tInfo.DirectoryName & "\OpenFiles.INI")
    End If
  End Sub
    ''' <summary>
    ''' Runs over every entry in the folder's OpenFiles.INI and removes this machine from each.
    ''' Entries left with no machine are cleared; the others are rewritten, and both cases are
    ''' logged.
    ''' </summary>
    Public Shared Sub UnlockAllFiles(ByVal sPath As String)
        Dim tInfo As SortedList, sLockedBy As String, sFile As String
        Dim sMachines() As String
        Dim dAccessDate As Date, i As Integer, nCurrentShare As FileShare

        tInfo = LoadSectionFromIni(sPath & "\OpenFiles.INI", "OpenFiles")
        For i = 0 To tInfo.Count - 1
            sFile = CStr(tInfo.GetKey(i))
            sLockedBy = CStr(tInfo.GetByIndex(i))
            Call ParseShareString(sLockedBy, sMachines, nCurrentShare, dAccessDate)
            Call RemoveThisMachineFromShare(sMachines)
            If sMachines.Length = 0 Then
                LogMsg("UnlockAllFiles", "Unlocked the file {0}, locked by {1}", sFile, sLockedBy)
                Call WPPS("OpenFiles", sFile, Nothing, sPath & "\OpenFiles.INI")
            Else
                ' Keeps the old timestamp rather than Now, so a surviving entry still expires on
                ' its original 120-second schedule.
                sLockedBy = BuildShareString(sMachines, nCurrentShare, dAccessDate)
                Call WPPS("OpenFiles", sFile, sLockedBy, sPath & "\OpenFiles.INI")
                LogMsg("UnlockAllFiles", "Couldn't unlock the file {0}, locked by {1}", sFile, sLockedBy)
            End If
        Next i
    End Sub
  ''' <summary>
  ''' The buffer grows by 50 characters per pass, and a returned length of nSize - 1 or more is
  ''' treated as possibly truncated. Example: a 70-character value gives 49 at size 50, so the loop
  ''' repeats; at size 100 it gives 70 &lt; 99 and the value is returned.
  ''' </summary>
  Public Shared Function LoadStringFromIni(ByVal sPath As String, ByVal sSection As String, ByVal sItem As String, ByVal   sDefault As String) As String
    Dim nSize As Integer, sBuff As String
    Do
      nSize += 50
      sBuff = New String(Chr(0), nSize)
      Dim nLength As Integer = GPPS(sSection, sItem, sDefault, sBuff, nSize, sPath)
      If nLength < nSize - 1 Then
        ' Cut at the first Chr(0), then spaces trimmed.
        Return Trim(CString(sBuff))
      End If
    Loop
  End Function
  Public Shared Sub SaveStringToIni(ByVal sPath As String, ByVal sSection As String, ByVal sItem As String, ByVal sValue As String)
    Call WPPS(sSection, sItem, sValue, sPath)
  End Sub
  ''' <summary>
  ''' The buffer grows by 256 characters until the returned length is below nSize - 2. The text is
  ''' split on Chr(0) into key names, and each value is then read with LoadStringFromIni. A repeated
  ''' key name would make SortedList.Add throw.
  ''' </summary>
  Public Shared Function LoadSectionFromIni(ByVal sPath As String, ByVal sSection As String) As SortedList
    Dim sBuff As String, i As Integer, nLength As Integer, nSize As Integer
    Dim sValues() As String, sName As String
    Dim oSectionList As New SortedList

    Do
      nSize += 256
      sBuff = New String(Chr(0), nSize)
      nLength = GPPS(sSection, Nothing, "", sBuff, nSize, sPath)
    Loop While nLength >= nSize - 2

    ' A missing or empty section gives an empty list.
    If nLength <= 0 Then Return oSectionList
    ' Drops the final terminator so Split yields no empty last name. Example: "A" & Chr(0) & "B" &
    ' Chr(0) has length 4, becomes "A" & Chr(0) & "B", and splits into "A" and "B".
    sBuff = Left(sBuff, nLength - 1)
    sValues = Split(sBuff, Chr(0))

    For i = 0 To sValues.GetLength(0) - 1
      sName = CStr(LoadStringFromIni(sPath, sSection, sValues(i), ""))
      oSectionList.Add(sValues(i), sName)
    Next i

    Return oSectionList
  End Function
  ''' <summary>
  ''' Returns the text before the first Chr(0), or the whole string if there is none. Example: "abc"
  ''' followed by two Chr(0) gives "abc".
  ''' </summary>
  Public Shared Function CString(ByVal sz As String) As String
    Dim nPos As Integer

    nPos = InStr(sz, Chr(0))
    If nPos > 0 Then
      sz = Left(sz, nPos - 1)
    End If
    CString = sz
  End Function

  ''' <summary>
  ''' Nothing means "this machine only". A non-empty array is joined with MACHINE_SEPARATOR and the
  ''' trailing separator removed. An empty, non-Nothing array leaves sMachines Nothing, so Substring
  ''' would throw; UnlockFile tests Length = 0 before calling.
  ''' </summary>
  Private Shared Function BuildShareString(ByVal asMachines() As String, ByVal nShare As FileShare, ByVal dTimeStamp As Date) As String
    Dim j As Integer, i As Integer
    Dim sMachines As String = Nothing

    If asMachines Is Nothing Then
      sMachines = Environment.MachineName
    Else
      For i = 0 To asMachines.Length - 1
        sMachines = sMachines & asMachines(i) & MACHINE_SEPARATOR
      Next i
      sMachines = sMachines.Substring(0, sMachines.Length - 1)
    End If

    ' Example: machines {"A","B"} with FileShare.Read give A, MACHINE_SEPARATOR, B,
    ' SHARE_SEPARATOR, R, SHARE_SEPARATOR and the date text from DateFormatToUS.
    Return sMachines & SHARE_SEPARATOR & FileShareToString(nShare) & SHARE_SEPARATOR & DateFormatToUS(dTimeStamp)

  End Function
  ''' <summary>
  ''' Reverses BuildShareString; any fields after the third are ignored.
  ''' </summary>
  Private Shared Sub ParseShareString(ByVal sShare As String, ByRef asMachines() As String, ByRef nShare As FileShare, ByRef dTimestamp As Date)
    Dim asParts() As String
    asParts = sShare.Split(SHARE_SEPARATOR)
    asMachines = asParts(0).Split(MACHINE_SEPARATOR)
    nShare = StringToFileShare(asParts(1))
    dTimestamp = DateStringToUS(asParts(2))
  End Sub
  ''' <summary>
  ''' A Nothing or empty list becomes a one-element list holding this machine; otherwise the name is
  ''' appended only if FindString does not find it, so duplicates are not added.
  ''' </summary>
  Private Shared Sub AddThisMachineToShare(ByRef asMachines() As String)

    If (asMachines Is Nothing) OrElse (asMachines.Length = 0) Then
      ReDim asMachines(0)
      asMachines(0) = Environment.MachineName
      Exit Sub
    End If

    Dim sMachineName As String = Environment.MachineName
    Dim i As Integer = FindString(asMachines, sMachineName, True)
    If i >= 0 Then Exit Sub
    ReDim Preserve asMachines(asMachines.Length)
    asMachines(asMachines.Length - 1) = Environment.MachineName

  End Sub
  ''' <summary>
  ''' Moves the elements after the match down by one and then shrinks the array. Example:
  ''' {"A","ME","B"} with the match at 1 becomes {"A","B","B"} and then {"A","B"}. A one-element
  ''' list shrinks to an empty array, which callers test with Length = 0.
  ''' </summary>
  Private Shared Sub RemoveThisMachineFromShare(ByRef asMachines() As String)
    If asMachines Is Nothing OrElse asMachines.Length = 0 Then Exit Sub

    Dim sMachineName As String = Environment.MachineName
    Dim i As Integer = FindString(asMachines, sMachineName, True)
    If i < 0 Then Exit Sub

    For j As Integer = i To asMachines.Length - 2
      asMachines(j) = asMachines(j + 1)
    Next

    ReDim Preserve asMachines(asMachines.Length - 2)

  End Sub
  ''' <summary>
  ''' Combined flags such as Read Or Inheritable are not matched and are written as "NONE";
  ''' StringToFileShare likewise reads any unknown code as None.
  ''' </summary>
  Private Shared Function FileShareToString(ByVal nShare As FileShare) As String
    Select Case nShare
      Case FileShare.Read : Return "R"
      Case FileShare.ReadWrite : Return "RW"
      Case FileShare.Write : Return "W"
      Case FileShare.None : Return "NONE"
      Case FileShare.Inheritable : Return "I"
      Case Else : Return "NONE"
    End Select
  End Function
  Private Shared Function StringToFileShare(ByVal sShare As String) As FileShare
    Select Case sShare
      Case "R" : Return FileShare.Read
      Case "RW" : Return FileShare.ReadWrite
      Case "W" : Return FileShare.Write
      Case "NONE" : Return FileShare.None
      Case "I" : Return FileShare.Inheritable
      Case Else : Return FileShare.None
    End Select
  End Function

#End Region

#Region " Symbol Tracking "
  ''' <summary>
  ''' Loads up to 1,000,000 bars of the old symbol, using the day before the rename date, and saves
  ''' them under the new symbol. Nothing is saved when the load fails, and the old symbol's history
  ''' is left in place.
  ''' </summary>
  Public Sub RenameSymbol(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal sOldSymbol As String, ByVal sNewSymbol As String, ByVal dRenameDate As Date)
    Dim tPS() As TypeBar, nNumPS As Integer
    Dim tOldSymbol As New TypeSymbol(sOldSymbol, sCountry, "", nType)
    Dim tNewSymbol As New TypeSymbol(sNewSymbol, sCountry, "", nType)
    dRenameDate = dRenameDate.AddDays(-1)
    If Not LoadHistory(tOldSymbol, dRenameDate, 1000000, tPS, nNumPS) Then Exit Sub
    Call SaveHistory(tNewSymbol, tPS, nNumPS, False)
  End Sub
  ''' <summary>
  ''' This method and those after it look up the client database for the country and symbol type and
  ''' pass the call on. With no database, the subs do nothing and the functions return 0, leaving
  ''' the ByRef arrays untouched.
  ''' </summary>
  Public Sub AddFileRequest(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal nFileType As enuFileType, ByVal sFileName As String, ByVal sReason As String)
    Dim oDB As CClientDatabase = GetSymbolsDatabase(sCountry, nType)
    If oDB Is Nothing Then Exit Sub
    oDB.AddFileRequest(nFileType, sFileName, sReason)
  End Sub
  Public Function GetFileRequests(ByVal sCountry As String, ByVal nType As enuSymbolType, ByRef adDateRecorded() As Date, ByRef asFileNames() As String, ByRef anFileTypes() As enuFileType, ByRef asReasons() As String) As Integer
    Dim oDB As CClientDatabase = GetSymbolsDatabase(sCountry, nType)
    If oDB Is Nothing Then Return 0
    Return oDB.GetFileRequests(adDateRecorded, asFileNames, anFileTypes, asReasons)
  End Function
  Public Function GetFileRequests(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal nFileType As enuFileType, ByRef adDateRecorded() As Date, ByRef asFileNames() As String, ByRef asReasons() As String) As Integer
    Dim oDB As CClientDatabase = GetSymbolsDatabase(sCountry, nType)
    If oDB Is Nothing Then Return 0
    Return oDB.GetFileRequests(nFileType, adDateRecorded, asFileNames, asReasons)
  End Function
  Public Sub DeleteFileRequests(ByVal sCountry As String, ByVal nType As enuSymbolType)
    Dim oDB As CClientDatabase = GetSymbolsDatabase(sCountry, nType)
    If oDB Is Nothing Then Exit Sub
    oDB.DeleteFileRequests()
  End Sub
  Public Sub DeleteFileRequests(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal nFileType As enuFileType)
    Dim oDB As CClientDatabase = GetSymbolsDatabase(sCountry, nType)
    If oDB Is Nothing Then Exit Sub
    oDB.DeleteFileRequests(nFileType)
  End Sub
  Public Sub DeleteFileRequest(ByVal tSymbol As TypeSymbol)
    Dim oDB As CClientDatabase = GetSymbolsDatabase(tSymbol.sCountry, tSymbol.nType)
    If oDB Is Nothing Then Exit Sub
    oDB.DeleteFileRequest(tSymbol)
  End Sub
  Public Sub SetSymbolCacheCorrupted(ByVal tSymbol As TypeSymbol, ByVal nCorrupted As enuCorruptedData, ByVal sDescription As String)
    Dim oDB As CClientDatabase = GetSymbolsDatabase(tSymbol.sCountry, tSymbol.nType)
    If oDB Is Nothing Then Exit Sub
    oDB.SetSymbolCacheCorrupted(tSymbol, nCorrupted, sDescription)
  End Sub
  Public Function GetSymbolCorruptedRecords(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByRef adDateRecorded() As Date, ByRef atSymbol() As TypeSymbol, ByRef anCorruptedFlag() As enuCorruptedData, ByRef asDescription() As String) As Integer
    Dim oDB As CClientDatabase = GetSymbolsDatabase(sCountry, nSymbolType)
    If oDB Is Nothing Then Return 0
    Return oDB.GetSymbolCorruptedRecords(adDateRecorded, atSymbol, anCorruptedFlag, asDescription)
  End Function
  Public Sub DeleteSymbolCorruptedRecords(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType)
    Dim oDB As CClientDatabase = GetSymbolsDatabase(sCountry, nSymbolType)
    If oDB Is Nothing Then Exit Sub
    oDB.DeleteSymbolCorruptedRecords()
  End Sub
  Public Sub DeleteSymbolCorruptedRecord(ByVal tSymbol As TypeSymbol)
    Dim oDB As CClientDatabase = GetSymbolsDatabase(tSymbol.sCountry, tSymbol.nType)
    If oDB Is Nothing Then Exit Sub
    oDB.DeleteSymbolCorruptedRecord(tSymbol)
  End Sub
  ''' <summary>
  ''' Matches files by the type's extension and checks the extension again exactly, because GetFiles
  ''' with a three-letter extension pattern also matches longer extensions. Each file's date comes
  ''' from LastWriteTime or from its name; files dated Date.MinValue, or not later than dStartDate
  ''' by CompareDates, are skipped. The array is sized for every file, trimmed to the kept count
  ''' (empty when none are kept) and sorted with TypeFileInfo's own ordering. Returns False when the
  ''' folder is missing or no file is kept.
  ''' </summary>
  Private Function GetFileInfoInternal(ByVal sPath As String, ByVal nFileType As enuFileType, ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal dStartDate As Date, ByVal bModifiedDate As Boolean, ByRef atFileInfo() As TypeFileInfo, ByRef nNumFiles As Integer) As Boolean
    nNumFiles = 0
    Dim oDirectoryInfo As New DirectoryInfo(sPath)
    If Not oDirectoryInfo.Exists Then Return False

    Dim oFiles() As FileInfo
    Dim dDate As Date = Nothing
    Dim sExtension As String = GetFileExt(nFileType)
    oFiles = oDirectoryInfo.GetFiles("*" & sExtension)
    ReDim atFileInfo(oFiles.Length - 1)
    For i As Integer = 0 To oFiles.Length - 1
      If String.Compare(oFiles(i).Extension, sExtension, True) = 0 Then
        If bModifiedDate Then
          dDate = oFiles(i).LastWriteTime
        Else
          dDate = FileToDate(oFiles(i).Name)
        End If
        If dDate <> Date.MinValue And CompareDates(dDate, dStartDate) > 0 Then
          atFileInfo(nNumFiles).sFileName = oFiles(i).FullName
          atFileInfo(nNumFiles).dFileDate = dDate
          atFileInfo(nNumFiles).nFileSize = oFiles(i).Length
          atFileInfo(nNumFiles).dLastUpdated = oFiles(i).LastWriteTime
          nNumFiles += 1
        End If
      End If
    Next i

    ReDim Preserve atFileInfo(nNumFiles - 1)
    Array.Sort(atFileInfo)
    Return nNumFiles > 0
  End Function
  ''' <summary>
  ''' For a decoding error, it records a file request, copies the file into
  ''' &lt;root&gt;\&lt;country&gt;\ERRFILES!\ (replacing any backup with the same name) and deletes
  ''' the original, so later loads do not hit it again. In every case it ends by throwing an
  ''' ApplicationException that wraps the original exception.
  ''' </summary>
  Friend Overrides Sub HandleDecodingException(ByVal sSource As String, ByVal e As Exception, ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal sFileName As String, ByVal nFileType As enuFileType)
    If IsDecodingException(e) Then
      LogMsg(sSource, "Failed to load the file {0}. Possible corrupted file. Backing up the file...", sFileName)
      AddFileRequest(sCountry, nSymbolType, nFileType, sFileName, "DECODING ERROR: " & e.ToString)
      If System.IO.File.Exists(sFileName) Then
        Dim sBackupFile As String
        Dim sBackupPath As String = msRootPath & "\" & sCountry & "\ERRFILES!\"
        If Not DirectoryExists(sBackupPath) Then MkDir(sBackupPath)
        sBackupFile = sBackupPath & System.IO.Path.GetFileName(sFileName)
        File.Copy(sFileName, sBackupFile, True)
        File.Delete(sFileName)
        LogMsg(sSource, "{0} file successfully backed up.", sFileName)
      Else
        LogMsg(sSource, "{0} file not found !!!.", sFileName)
      End If
    End If

    Throw New System.ApplicationException("DECODING FILE ERROR: " & e.Message, e)
  End Sub

#End Region
End Class

#Region " Omni Field Functions "
''' <summary>
''' Field description; the three strings are marshalled as BSTR for native interop.
''' </summary>
Public Structure TypeOmniField
  <MarshalAs(UnmanagedType.BStr)> Dim sName As String
  <MarshalAs(UnmanagedType.BStr)> Dim sAbbreviation As String
  <MarshalAs(UnmanagedType.BStr)> Dim sDescription As String
  Dim nType As enuFieldType
  Dim nDisplayType As enuFieldDisplayType
  Dim nWidth As Integer
  Dim decMin As Decimal
  Dim decMax As Decimal
  Dim nNumPoints As Integer
  Dim adPointValues() As Double

  ''' <summary>
  ''' enuNone (-1) sits below the default value 0.
  ''' </summary>
  Public Enum enuFieldDisplayType
    enuNone = -1
    enuDefault = 0
    enuRange = 1
    enuCheck = 2
    enuRadio = 3
    enuCombo = 4
    enuList = 5
  End Enum

  ''' <summary>
  ''' True only for currency, percentage and numeric field types. FilterNativeException runs before
  ''' the catch and decides whether the exception is handled here; when it is, the error is logged
  ''' and the property returns the default False.
  ''' </summary>
  Public ReadOnly Property IsNumeric() As Boolean
    Get
      Dim sNativeInfo As String = String.Empty
      Try
        Dim ret As Boolean
        If (nType = enuFieldType.enuCurrency) OrElse (nType = enuFieldType.enuPercentage) OrElse (nType = enuFieldType.enuNumeric) Then
          ret = True
        Else : ret = False
        End If
        Return ret
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try

    End Get
  End Property

End Structure
#End Region
