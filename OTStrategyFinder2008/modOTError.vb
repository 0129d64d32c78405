' Central error logging and tracing: errors are written to one log file, optionally shown to the
' user, and then either swallowed or passed back to the caller. InitError must run first to set
' the log folder, the file name and the product name. LogHeader then recreates the file with a
' header block, and Log, WLog and LogError append to it. Every write opens the file through
' InitLogWriter under a module-wide writer lock and closes it again in a Finally, so no handle
' stays open between calls. The Trace helpers write through System.Diagnostics.Trace, gated by a
' TraceSwitch named after the host executable.
Option Strict Off
Option Explicit On

Imports System.Reflection
Imports System.Runtime.InteropServices
Imports AlbeTix

Friend Module modOTError
    'The member returns a description of the exception accompanied with the native code exception
    <DllImport("Dlls\OTExceptionHandler2008", SetLastError:=True, CharSet:=CharSet.Ansi, ExactSpelling:=True)> _
    Public Function NSExceptionDescription(ByVal lExceptionPointers As Int32, <MarshalAs(UnmanagedType.AnsiBStr)> ByRef sDescription As String) As Boolean
    End Function
    'The member returns the stack trace ( exception list at the moment of the crash) accompanied with the native code exception
    <DllImport("Dlls\OTExceptionHandler2008", SetLastError:=True, CharSet:=CharSet.Ansi, ExactSpelling:=True)> _
    Public Function NSCallStack(ByVal lExceptionPointers As Int32, <MarshalAs(UnmanagedType.AnsiBStr)> ByRef sCallStack As String) As Boolean
    End Function


    Public Const E_NOTIMPL As Int32 = -2147467263 '&H80004001
    ''' <summary>
    ''' Created when the module first loads; its name comes from GetEXEName, so the level is looked
    ''' up in the application's diagnostics configuration under the host executable's name.
    ''' </summary>
    Private mtsTraceSwitch As TraceSwitch = New TraceSwitch(GetEXEName(), "Global Tracing Switch")
    ''' <summary>
    ''' Set by InitError; InitLogWriter and LogHeader join the path and this name as path &amp; "\"
    ''' &amp; name, so logging before InitError points at the wrong file.
    ''' </summary>
    Private msLogFileName As String = ""
    ''' <summary>
    ''' Read from the executing assembly's file version info in InitError; until then dialog titles
    ''' and log headers show an empty product.
    ''' </summary>
    Private msProductName As String = ""
    Private msModulesFileName As String
    Private msLogPath As String
    Private mbAutoFileName As Boolean
    Private mbHeaderCreated As Boolean
    ''' <summary>
    ''' Default for the LogError overloads that take no bSilent argument.
    ''' </summary>
    Private mbSilentReport As Boolean

    ''' <summary>
    ''' When True, an exception that LogError would rethrow for a non-top routine is swallowed after
    ''' logging instead.
    ''' </summary>
    Private mbStandalone As Boolean
    ''' <summary>
    ''' Only valid between InitLogWriter and the Finally block that closes it; each write gets a
    ''' fresh writer.
    ''' </summary>
    Private moLogFile As IO.StreamWriter
    ''' <summary>
    ''' Only the writer side is used; it is taken in InitLogWriter and released by each caller's
    ''' Finally.
    ''' </summary>
    Private moLogLock As New Threading.ReaderWriterLock
    ''' <summary>
    ''' Sticky flag: LogError only ever sets it, and it goes back to False only through ResetError
    ''' or SetErrorOccurred.
    ''' </summary>
    Private mbErrorsOccurred As Boolean
    Private mlErrorCount As Long
    Private msModule As String
    Private msMessage As String

    ''' <summary>
    ''' One filter entry: the short type name is compared case-insensitively, and an error number of
    ''' 0 matches any number.
    ''' </summary>
    Private Structure TypeFilterException
        Dim sExceptionTypeName As String
        Dim nErrorNr As Integer
    End Structure

    ''' <summary>
    ''' Starts as an empty array rather than Nothing, so .Length works in AddFilterException and
    ''' FilterException before any filter is added.
    ''' </summary>
    Private masExceptionType() As TypeFilterException = New TypeFilterException() {}

    ''' <summary>
    ''' Must be called before any other logging member, because it supplies the folder and file name
    ''' that every write uses.
    ''' </summary>
    Public Sub InitError(ByVal sPath As String, ByVal sLogFileName As String)
        'Set global variable from parameters
        Try
            msLogFileName = sLogFileName
            msLogPath = sPath
            msProductName = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).ProductName
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
        End Try
    End Sub

    Public Property SilentReport() As Boolean
        Get
            Return mbSilentReport
        End Get
        Set(ByVal vNewValue As Boolean)
            mbSilentReport = vNewValue
        End Set
    End Property

    Public Property Standalone() As Boolean
        Get
            Return mbStandalone
        End Get
        Set(ByVal vNewValue As Boolean)
            mbStandalone = vNewValue
        End Set
    End Property

    Public Function ErrorOccurred() As Boolean
        Try
            Return mbErrorsOccurred
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
        End Try
    End Function

    Public Sub SetErrorOccurred(ByVal bErrorsOccurred As Boolean)
        Try
            mbErrorsOccurred = bErrorsOccurred
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the VB Err object as well as the sticky flag, so a later Err.Number read does not
    ''' pick up an old error.
    ''' </summary>
    Public Sub ResetError()
        Try
            Err.Clear()
            mbErrorsOccurred = False
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
        End Try
    End Sub

    Public Sub Report(ByVal sEntry As String)
        Dim frmMsg As frmMsgBox

        ' The dialog is titled with msProductName; Activate_Form gets 1 as its third argument when
        ' gbAutoTesting is set, and 60 otherwise.
        frmMsg = New frmMsgBox
        Try
            If gbAutoTesting Then
                frmMsg.Activate_Form(msProductName, sEntry, 1)
            Else
                frmMsg.Activate_Form(msProductName, sEntry, 60)
            End If
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
        End Try
    End Sub

    Public Sub Log(ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
        'This log function assumes that the module will not be included in the ClearScan module. Thus, WLog
        '  is called to actually write the log info
        Try
            ' Only an explicit Nothing skips String.Format; a call with no extra arguments passes
            ' an empty array, so braces in sFormat are still parsed as placeholders.
            If aoArg Is Nothing Then
                WLog(Now.ToString & " " & sFormat)
            Else
                WLog(Now.ToString & " " & String.Format(sFormat, aoArg))
            End If
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
        End Try
    End Sub

    Public Sub LogException(ByVal e As Exception, ByVal bReport As Boolean)
        ' bReport does not show a dialog: True writes a timestamped entry through Log (the "{0}"
        ' format keeps braces in the text from being parsed), while False writes the raw text with
        ' no timestamp.
        If bReport Then
            Log("{0}", e.ToString)
        Else
            WLog(e.ToString)
        End If
    End Sub

    ''' <summary>
    ''' The file is reopened in append mode for each line and closed at once, so other processes can
    ''' read it between writes and nothing stays buffered.
    ''' </summary>
    Public Sub WLog(ByVal sInfo As String)
        'Write to log file, create a new stream for each write operation.
        Try
            InitLogWriter()
            moLogFile.WriteLine(sInfo)
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
        Finally
            If moLogFile IsNot Nothing Then moLogFile.Close()
            If moLogLock.IsWriterLockHeld Then moLogLock.ReleaseWriterLock()
        End Try
    End Sub

    ''' <summary>
    ''' Uses the exception's own StackTrace and the module-wide SilentReport setting; bTopRoutine
    ''' True means handle it here, while False means log it and rethrow it to the caller.
    ''' </summary>
    Public Sub LogError(ByVal oException As Exception, ByVal nError As Integer, ByVal sErrorDescription As String, ByVal bTopRoutine As Boolean)
        LogError(oException, nError, sErrorDescription, oException.StackTrace, bTopRoutine, mbSilentReport)
    End Sub

    Public Sub LogError(ByVal oException As Exception, ByVal nError As Integer, ByVal sErrorDescription As String, ByVal bTopRoutine As Boolean, ByVal bSilent As Boolean)
        LogError(oException, nError, sErrorDescription, oException.StackTrace, bTopRoutine, bSilent)
    End Sub

    Public Sub LogError(ByVal oException As Exception, ByVal nError As Integer, ByVal sErrorDescription As String, ByVal sStack As String, ByVal bTopRoutine As Boolean)
        LogError(oException, nError, sErrorDescription, sStack, bTopRoutine, mbSilentReport)
    End Sub

    ''' <summary>
    ''' All overloads end here: filter, unwrap, parse the stack, write one entry, then report or
    ''' rethrow.
    ''' </summary>
    Public Sub LogError(ByVal oException As Exception, ByVal nError As Integer, ByVal sErrorDescription As String, ByVal sStack As String, ByVal bTopRoutine As Boolean, ByVal bSilent As Boolean)
        Dim sModule As String = ""
        Dim sRoutine As String = ""
        Dim sCallStack As String = ""
        Dim sError As String

        ' Filtered exceptions return before the file is opened or the lock is taken, so nothing is
        ' logged and nothing is rethrown.
        If FilterException(oException, nError) Then Exit Sub
        Try
            InitLogWriter()

            ' Uses the caller's number before GetInnerExceptionInfo may replace it, and only
            ' positive numbers set the flag.
            mbErrorsOccurred = mbErrorsOccurred Or (nError > 0)
            ' nError, sErrorDescription and sStack are ByRef here and may be replaced with values
            ' from the innermost exception, so the log shows the root cause.
            GetInnerExceptionInfo(oException, nError, sErrorDescription, sStack)
            ParseStack(sStack, sModule, sRoutine, sCallStack)
            sError = String.Format("{0} Error {1}: {2}." & vbCrLf & "Occured in routine - {3} .{4}" & vbCrLf & vbCrLf & "Process Sequence (" & msProductName & "): " & vbCrLf & "-----------------" & vbCrLf & "{5}" & vbCrLf, Now.ToString, nError, sErrorDescription, sModule, sRoutine, sCallStack)
            moLogFile.WriteLine(sError)

            ' Report runs while the log file is still open and the writer lock is still held; the
            ' Finally releases both after the dialog returns.
            If (bTopRoutine And (Not bSilent)) Then
                Report(sErrorDescription)
            End If
            If (Not bTopRoutine) Then
                ' This rethrow lands in the Catch below, where Standalone decides whether it
                ' leaves this routine.
                Throw oException
            Else
                Exit Sub
            End If
        Catch ex As Exception
            ' The logged exception itself is being passed on; anything else is
            ' a failure inside logging and gets its own entry.
            If ex Is oException Then
                ' In standalone mode a non-top error stops here, so the caller carries on as if it
                ' had been handled.
                If Not mbStandalone Then
                    Throw oException
                End If
            Else
                ' A failure inside logging itself gets its own entry, using Err values and the
                ' inner failure's stack, and is not rethrown.
                moLogFile.WriteLine("{0} Error {1}: {2}." & vbCrLf & "Occured in routine - {3} .{4}" & vbCrLf & vbCrLf & "Process Sequence (" & msProductName & "): " & vbCrLf & "-----------------" & vbCrLf & "{5}", Now.ToString, Err.Number, Err.Description, "modOTError", "LogError", ex.StackTrace)
            End If
        Finally
            If moLogFile IsNot Nothing Then moLogFile.Close()
            If moLogLock.IsWriterLockHeld Then moLogLock.ReleaseWriterLock()
        End Try
    End Sub

    Public Sub LogHeader(ByVal sHeader As String)
        Dim oFileVersion As System.Diagnostics.FileVersionInfo

        oFileVersion = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)
        ' The version is built as major.minor (build); for example, file parts 2 and 1 with
        ' product build 37 give "2.1 (37)".
        LogHeader(sHeader, msProductName, msProductName, Environment.OSVersion.ToString, String.Format("{0}.{1} ({2})", oFileVersion.FileMajorPart, oFileVersion.FileMinorPart, oFileVersion.ProductBuildPart))
    End Sub

    Public Sub LogHeader(ByVal sHeader As String, ByVal sProduct As String, ByVal sComponent As String, ByVal sSystem As String, ByVal sVersion As String)
        '****************************************************************************************
        'Desc: Initializes the log file by opening it for output.  The assumption of this module
        '      is that it is the first one opened in the application, or that the log info can be
        '      lost in all following modules by oppening the file for output.
        'Parms: Header to be displayed on the first line of the log info

        '****************************************************************************************
        Dim fi As IO.FileInfo

        Try
            fi = New IO.FileInfo(msLogPath & "\" & msLogFileName)
            ' Deleting the old file makes the header the first text of a new log, so earlier
            ' entries are lost.
            If fi.Exists Then
                fi.Delete()
            End If

            InitLogWriter()
            ' An empty sHeader leaves its line out entirely, and the header block ends with a
            ' dashed separator line.
            sHeader = String.Format(sProduct & " Log File" & vbCrLf & CStr(IIf(Len(sHeader) > 0, sHeader & vbCrLf, "")) & "Date/Time:" & vbTab & vbTab & "{0}" & vbCrLf & "Component:" & vbTab & vbTab & "{1}" & vbCrLf & "System:" & vbTab & vbTab & vbTab & "{2}" & vbCrLf & "Version:" & vbTab & vbTab & "{3}" & vbCrLf & "--------------------------------------------------------" & vbCrLf, Now, sComponent, sSystem, sVersion)
            moLogFile.WriteLine(sHeader)

            Exit Sub

        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
            Exit Sub
        Finally
            If moLogFile IsNot Nothing Then moLogFile.Close()
            If moLogLock.IsWriterLockHeld Then moLogLock.ReleaseWriterLock()
        End Try
    End Sub

    Public Sub CriticalError(ByVal sMessage As String)
        Try
            Report(sMessage)
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
        End Try
    End Sub

    Public Sub AddFilterException(ByVal sExceptionTypeName As String)
        AddFilterException(sExceptionTypeName, 0)
    End Sub

    Public Sub AddFilterException(ByVal sExceptionTypeName As String, ByVal nErrorNr As Integer)
        ' Grows the array by one slot: with Length n, ReDim to upper bound n gives n+1 elements,
        ' and the new entry fills index n. Duplicate entries are simply appended.
        ReDim Preserve masExceptionType(masExceptionType.Length)
        masExceptionType(masExceptionType.Length - 1).sExceptionTypeName = sExceptionTypeName
        masExceptionType(masExceptionType.Length - 1).nErrorNr = nErrorNr
    End Sub

    Private Function FilterException(ByVal oException As Exception, ByVal nErrorNr As Integer) As Boolean
        Dim i As Integer
        Dim oInnerException As Exception

        oInnerException = oException
        ' Matching uses the innermost exception, so a filter on a wrapped exception type still
        ' applies when that exception arrives inside a wrapper.
        Do While Not oInnerException.InnerException Is Nothing
            oInnerException = oInnerException.InnerException
        Loop
        For i = 0 To masExceptionType.Length - 1
            If StrComp(TypeName(oInnerException), masExceptionType(i).sExceptionTypeName, CompareMethod.Text) = 0 Then
                ' For example, AddFilterException("IOException") suppresses every IOException at
                ' the bottom of the chain, whatever its number. If no entry matches, the function
                ' falls through and returns False.
                If masExceptionType(i).nErrorNr = nErrorNr Or masExceptionType(i).nErrorNr = 0 Then
                    Return True
                End If
            End If
        Next i
    End Function


    Private Sub InitLogWriter()
        'Use a reader/write lock to allow multiple read and ensure one write
        moLogLock.AcquireWriterLock(-1)
        ' FileShare.ReadWrite lets other processes open the file while this process appends to it.
        moLogFile = New IO.StreamWriter(New IO.FileStream(msLogPath & "\" & msLogFileName, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.ReadWrite))
        moLogFile.AutoFlush = True
    End Sub

    ''' <summary>
    ''' Returns "N/A" for all three outputs when the stack is Nothing, blank, or does not begin with
    ''' an "   at " frame line.
    ''' </summary>
    Private Sub ParseStack(ByVal sFullStack As String, ByRef sModule As String, ByRef sRoutine As String, ByRef sCallStack As String)
        Dim asSeparators1() As Char = {Chr(&HA), Chr(&HD)}
        Dim asSeparators2() As Char = {".", "("}
        Dim asSplit1() As String
        Dim asSplit2() As String
        Dim asStack() As String
        Dim lCount As Integer
        Dim i As Integer
        Dim lCallStackBegin As Integer

        sModule = "N/A"
        sRoutine = "N/A"
        sCallStack = "N/A"

        If sFullStack Is Nothing Then Exit Sub
        asSplit1 = sFullStack.Split(asSeparators1)
        If asSplit1.Length = 0 Then Exit Sub

        ReDim asStack(asSplit1.Length - 1)
        For i = 0 To asSplit1.Length - 1
            ' Lines made only of whitespace, including the empty strings left between CR and LF by
            ' the split, are dropped and the rest are packed to the front.
            If asSplit1(i).Trim.Length Then
                asStack(lCount) = asSplit1(i)
                lCount = lCount + 1
            End If
        Next i

        If lCount = 0 Then Exit Sub
        'oly use the non empty entries
        ReDim Preserve asStack(lCount - 1)

        If asStack.Length <= 0 Then Exit Sub
        'expect the routine name at the first position
        If asStack(0).Length < 6 Then Exit Sub
        If String.Compare(asStack(0).Substring(0, 6), "   at ", True) <> 0 Then Exit Sub

        'expect that the first is the one where the error has been generated
        sCallStack = ""
        lCallStackBegin = -1
        For i = 0 To asStack.Length - 1
            ' One leading space is removed from each frame line before it is added to the call
            ' stack text.
            If asStack(i).Chars(0) = " "c Then
                sCallStack = sCallStack & asStack(i).Substring(1) & vbCrLf
            Else
                sCallStack = sCallStack & asStack(i) & vbCrLf
            End If
            If lCallStackBegin = -1 Then
                ' A frame such as "   at Ns.modMain.Run()" splits on '.' and '(' into "Ns",
                ' "modMain", "Run", ")": element 0 is the namespace, 1 the module and 2 the
                ' routine.
                asSplit1 = asStack(i).Substring(6).Split(asSeparators2)
                If asSplit1.Length >= 3 Then
                    'Check that the module is from our application
                    If asSplit1(0).ToLower <> "system" AndAlso _
                        asSplit1(0).ToLower <> "c1" AndAlso _
                        asSplit1(0).ToLower <> "microsoft" Then
                        ' Skips framework frames and frames from this module's own logging
                        ' routines, so the first remaining frame names where the error really
                        ' happened.
                        If asSplit1(1).ToLower <> "modoterror" OrElse (asSplit1(2).ToLower <> "logerror" AndAlso asSplit1(2).ToLower <> "logcompleteerror") Then
                            'Otherwise use it to return _
                            'sModule, sRoutine attributes  
                            lCallStackBegin = i
                        End If
                    End If
                End If
            End If
        Next i

        ' If every frame was skipped, the top frame is used.
        If lCallStackBegin = -1 Then lCallStackBegin = 0
        ' Cutting seven characters instead of six only shortens element 0, the namespace, which is
        ' not used here.
        asSplit1 = asStack(lCallStackBegin).Substring(7).Split(asSeparators2)
        If asSplit1.Length >= 3 Then
            sModule = asSplit1(1)
            sRoutine = asSplit1(2)
        End If
    End Sub

    ''' <summary>
    ''' Uses the entry assembly's folder, or this assembly's folder when there is no entry assembly;
    ''' a folder named plugins or dlls is replaced by its parent.
    ''' </summary>
    Private Function AppPath() As String
        If Assembly.GetEntryAssembly IsNot Nothing Then
            AppPath = Assembly.GetEntryAssembly.Location
        Else
            AppPath = Assembly.GetExecutingAssembly.Location
        End If

        AppPath = IO.Path.GetDirectoryName(AppPath)
        If IO.Path.GetFileName(AppPath).ToLower = "plugins" Or IO.Path.GetFileName(AppPath).ToLower = "dlls" Then
            AppPath = IO.Path.GetDirectoryName(AppPath)
        End If

    End Function


    Private Function GetEXEName() As String
        GetEXEName = IO.Path.GetFileNameWithoutExtension(System.Windows.Forms.Application.ExecutablePath)
        ' For Tests will always default to VB6
        If StrComp(GetEXEName, "VB6") = 0 Then
            Dim assem As Assembly = Assembly.GetExecutingAssembly
            Dim aType As Type = GetType(AssemblyProductAttribute)

            ' Get the product attribute.
            Dim aProdAttr As AssemblyProductAttribute = _
               CType(Attribute.GetCustomAttribute(assem, aType), AssemblyProductAttribute)
            ' Replaces the executable name with the product name from this assembly's
            ' AssemblyProductAttribute.
            GetEXEName = aProdAttr.Product
        End If
    End Function

    Public Sub EnterSub(ByVal sModule As String, ByVal sSub As String)
        ' EnterSub and ExitSub must be called in pairs, or the Trace indentation drifts for every
        ' later line.
        If mtsTraceSwitch.TraceVerbose Then
            Trace.WriteLine("Enter " & sModule & ":" & sSub)
            Trace.Indent()
        End If
    End Sub

    Public Sub ExitSub(ByVal sModule As String, ByVal sSub As String)
        If mtsTraceSwitch.TraceVerbose Then
            Trace.Unindent()
            Trace.WriteLine("Exit " & sModule & ":" & sSub)
        End If
    End Sub

    Public Sub TraceWarning(ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
        ' Writes when the switch level is Warning or higher; each entry is the timestamp, ": ,"
        ' and then the formatted text.
        If mtsTraceSwitch.TraceWarning Or mtsTraceSwitch.TraceInfo Or mtsTraceSwitch.TraceVerbose Then
            Trace.WriteLine(Now.ToString & ": ," & String.Format(sFormat, aoArg))
        End If
    End Sub

    Public Sub TraceInfo(ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
        If mtsTraceSwitch.TraceInfo Or mtsTraceSwitch.TraceVerbose Then
            Trace.WriteLine(Now.ToString & ": ," & String.Format(sFormat, aoArg))
        End If
    End Sub

    Public Sub TraceVerbose(ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
        If mtsTraceSwitch.TraceVerbose Then
            Trace.WriteLine(Now.ToString & ": ," & String.Format(sFormat, aoArg))
        End If
    End Sub

    Public Sub GetInnerExceptionInfo(ByVal ex As System.Exception, ByRef nErrNumber As Integer, ByRef sErrDesc As String, ByRef sStack As String)
        Dim lEx As Exception
        Dim lExA As CExceptionBase

        lEx = ex
        lExA = Nothing
        If Not ex Is Nothing Then
            ' An exception with no inner exception and a non-zero number is left as the caller
            ' passed it; otherwise the number, the description and the stack are rebuilt from the
            ' chain.
            If ex.InnerException Is Nothing And Not (nErrNumber = 0) Then
                Exit Sub
            Else
                'Get a complete stack information
                sStack = lEx.StackTrace
                Do
                    If TypeOf lEx Is CExceptionBase Then
                        lExA = lEx
                    End If
                    If lEx.InnerException Is Nothing Then Exit Do
                    lEx = lEx.InnerException
                    ' The stacks are joined with the innermost first and a dashed separator
                    ' between them, so the text reads from the root cause outward.
                    sStack = lEx.StackTrace & vbCrLf & "--------------------" & vbCrLf & sStack
                Loop
                ' The deepest CExceptionBase in the chain supplies its own ErrorCode only when its
                ' message matches the innermost exception's message.
                If Not lExA Is Nothing AndAlso lExA.Message = lEx.Message Then
                    nErrNumber = lExA.ErrorCode
                    sErrDesc = lExA.Message
                Else
                    Try
                        ' Throwing the innermost exception and catching it at once lets the VB Err
                        ' object turn it into a Number and a Description.
                        Throw lEx
                    Catch lexErr As Exception
                        nErrNumber = Err.Number
                        sErrDesc = Err.Description
                    End Try
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Asks the native handler DLL for a description and a call stack, putting "N/A" text in place
    ''' of either one it cannot supply, and joins them with a line break. The function returns True
    ''' in every case.
    ''' </summary>
    Public Function FilterNativeException(ByVal nExceptionPointers As IntPtr, ByRef sNativeExceptionInfo As String) As Boolean
        Dim returnedValue As Boolean
        Dim sDescription$ = "", sCallStack$ = ""

        returnedValue = modOTError.NSExceptionDescription(nExceptionPointers.ToInt32(), sDescription)
        If returnedValue = False Then sDescription = "Description N/A"
        returnedValue = modOTError.NSCallStack(nExceptionPointers.ToInt32(), sCallStack)
        If returnedValue = False Then sCallStack = "Call Stack N/A"
        sNativeExceptionInfo = sDescription & vbCrLf & sCallStack

        Return True
    End Function

End Module
