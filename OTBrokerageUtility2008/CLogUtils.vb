'**********************************************************************
'   Manages the log file
'**********************************************************************
Option Strict On

Imports AlbeTix.modOTError

Public Class CLogUtils

   Private Const BROKERAGELOG As String = "Brokerage.txt"
   Private Const ARCHIVE_FOLDER As String = "\Brokerage\Logs\"
   Private Const INI_SECTION_SETTINGS As String = "LogSettings"
   Private Const INI_ITEM_FREQUENCY As String = "Frequency"
   Private Const LOCK_TIME_OUT As Integer = 10000
   ''' <summary>
   ''' Size in bytes at which InitLogWriter archives the current log before opening it again.
   ''' </summary>
   Private Const MAX_LOG_SIZE As Integer = 20000000

   ''' <summary>
   ''' LogIt writes a line only when its frequency equals the configured one exactly, not when it is
   ''' lower or higher. Every name after enuHigh has the value 1, so those lines are written only
   ''' when enuNormal is configured.
   ''' </summary>
   Public Enum enuLogFrequency
      enuNormal = 1
      enuMedium = 2
      enuHigh = 3
      ' Further names that callers use: each logs at the normal frequency.
      Always = enuNormal
      EveryOccurence = enuNormal
      Normal = enuNormal
      lfNormal = enuNormal
      OneTime = enuNormal
      enuLogOnce = enuNormal
      otLogDaily = enuNormal
      cnEnd = enuNormal
      msGENERALINFO_LOG = enuNormal
   End Enum

   ''' <summary>
   ''' Shared writer: InitLogWriter opens it for each write and LogIt closes it afterwards, so the
   ''' file is not held open between lines.
   ''' </summary>
   Private Shared moLogFile As IO.StreamWriter
   Private Shared moLogLock As New System.Threading.ReaderWriterLock
   Private Shared moThreadLock As New CNSLock(String.Empty, "Brokerage Log Thread Lock", LOCK_TIME_OUT)
   ''' <summary>
   ''' Zero until Initialize loads a value. Zero matches no named member, so until then LogIt writes
   ''' nothing for any named frequency.
   ''' </summary>
   Private Shared mnFrequency As enuLogFrequency

   Public Shared Sub Initialize(ByVal oINI As OTUtility2008.CIni)
      Dim sError As String
      Dim oDir As System.IO.DirectoryInfo
      Dim oFileInfo As System.IO.FileInfo
      Dim dMaxAge As DateTime

      sError = String.Empty
      Try
         oDir = New System.IO.DirectoryInfo(OTUtility2008.modAppUtils.AppPath & ARCHIVE_FOLDER)
         ' Archives last written more than 15 days ago are deleted at each Initialize; a missing
         ' folder skips the cleanup.
         dMaxAge = Now.AddDays(-15)  'Keep 15 days worth of logs
         If oDir.Exists Then
            For Each oFileInfo In oDir.GetFiles
               If oFileInfo.LastWriteTime < dMaxAge Then
                  oFileInfo.Delete()
               End If
            Next
         End If
         ' With no INI object the frequency keeps its current value.
         If oINI IsNot Nothing Then
            mnFrequency = CType(oINI.LoadData(INI_SECTION_SETTINGS, INI_ITEM_FREQUENCY, enuLogFrequency.enuNormal), enuLogFrequency)
         End If

      Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sError)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)
      End Try
   End Sub

   Public Shared Sub LogIt(ByVal sLog As String, _
						   ByVal nFrequency As enuLogFrequency)
      Dim sError As String

      sError = String.Empty
      Try
         If nFrequency <> mnFrequency Then Exit Sub
         If sLog Is Nothing Then Exit Sub
         Try
            sLog = Format(Now, "MMM dd, HH:mm:ss").PadRight(10) & " " & sLog
            InitLogWriter()
            moLogFile.WriteLine(sLog)
         Catch ex As Exception
            Throw ex
         Finally
            ' Runs whether or not the write succeeded: the writer is closed and both locks are
            ' released. The reader-writer lock is released only if this thread still holds it,
            ' since releasing an unheld one throws.
            If moLogFile IsNot Nothing Then moLogFile.Close()
            moThreadLock.ReleaseWriterLock()
            If moLogLock.IsWriterLockHeld Then moLogLock.ReleaseWriterLock()
         End Try

      Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sError)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)
      End Try
   End Sub

    Private Shared Sub InitLogWriter()
        ' Locks are taken in this order: first the CNSLock, then the reader-writer lock with -1,
        ' an unlimited wait. LogIt's Finally releases both.
        moThreadLock.AcquireWriterLock()
        moLogLock.AcquireWriterLock(-1)

        Dim oFile = New IO.FileInfo(OTUtility2008.modAppUtils.AppPath & "\" & BROKERAGELOG)
        ' The size check and archive run under the locks; the locks are reentrant, so the
        ' LogIt in ArchiveLog takes them again on this thread.
        If oFile.Exists AndAlso oFile.Length >= MAX_LOG_SIZE Then
            ArchiveLog()
        End If

        ' Any writer still set, such as the one the nested LogIt in ArchiveLog opened and closed,
        ' is closed and dropped before a new one is opened.
        If moLogFile IsNot Nothing Then
            moLogFile.Close()
            moLogFile = Nothing
        End If

        ' Append mode creates the file if it is missing. FileShare.ReadWrite lets other readers
        ' and writers open it meanwhile, and AutoFlush sends each WriteLine straight to the file.
        moLogFile = New IO.StreamWriter(New IO.FileStream(OTUtility2008.modAppUtils.AppPath & "\" & BROKERAGELOG, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.ReadWrite))
        moLogFile.AutoFlush = True
    End Sub

   Public Shared Sub ArchiveLog()
      Dim sError As String
		Dim oDir As System.IO.DirectoryInfo
		Dim oFileInfo As System.IO.FileInfo
		Dim oFileInfoSrc As System.IO.FileInfo
		Dim sEasyName As String

      sError = String.Empty
      Try
         oDir = New System.IO.DirectoryInfo(OTUtility2008.modAppUtils.AppPath & ARCHIVE_FOLDER)
         oFileInfoSrc = New System.IO.FileInfo(OTUtility2008.modAppUtils.AppPath & "\" & BROKERAGELOG)
         If oDir.Exists = False Then
            oDir.Create()
			End If
			If oFileInfoSrc.Exists = False Then Exit Sub
			sEasyName = String.Format("{0:MMddyy_HHmmss}", Now())
			oFileInfo = New System.IO.FileInfo(OTUtility2008.modAppUtils.AppPath & ARCHIVE_FOLDER & sEasyName & "_" & BROKERAGELOG)
			' The archive name carries the time only to the second, so two archives in the same
			' second get the same name. The older copy is deleted first because CopyTo without
			' overwrite throws when the target exists.
			If oFileInfo.Exists() Then
				oFileInfo.Delete()
			End If
			oFileInfoSrc.CopyTo(OTUtility2008.modAppUtils.AppPath & ARCHIVE_FOLDER & sEasyName & "_" & BROKERAGELOG)
			' The source is deleted only after the copy succeeds. LogIt then starts a new file
			' with "Log Created", which is written only when the configured frequency is
			' enuNormal.
			oFileInfoSrc.Delete()
         LogIt("Log Created", enuLogFrequency.enuNormal)
			oFileInfoSrc.Refresh()
			' Refresh drops the cached state of the deleted file before the new file's creation
			' time is set to now. If LogIt wrote nothing, no file exists and this throws into the
			' handler below.
			oFileInfoSrc.CreationTime = Now

		Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sError)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)
		End Try
	End Sub

End Class
