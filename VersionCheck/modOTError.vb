Option Strict On
Option Explicit On 

Imports System.IO
Imports System.Threading
Imports System.Reflection

Public Module modOTError

    Public Declare Function NSExceptionDescription Lib "Dlls\OTExceptionHandler2008" (ByVal lExceptionPointers As Int32, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.AnsiBStr)> ByRef sDescription As String) As Boolean
    Public Declare Function NSCallStack Lib "Dlls\OTExceptionHandler2008" (ByVal lExceptionPointers As Int32, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.AnsiBStr)> ByRef sCallStack As String) As Boolean

    Private Declare Function GetCurrentThreadId Lib "kernel32" () As Int32

    Public Const E_NOTIMPL As Int32 = CType(&H80004001, Int32)

    ''' <summary>
    ''' The switch is named after the executable, so the switch entry in the configuration file must
    ''' use that name.
    ''' </summary>
    Public goTraceSwitch As New TraceSwitch(GetEXEName(), "Global Tracing Switch")

    Private moLogFile As StreamWriter
    Private msLogFileName As String
    Private msLogPath As String
    Private msProductName As String
    Private moLogLock As New ReaderWriterLock()
    Private mcolClients As New Dictionary(Of String, CErrorData)
    ''' <summary>
    ''' Silent reporting applies module-wide, unlike Standalone and the error flag, which are kept
    ''' per calling assembly.
    ''' </summary>
    Private mbSilentReport As Boolean
    Private Class CErrorData
        Public ErrorsOccurred As Boolean
        Public ErrorCount As Long
        Public Standalone As Boolean
        ' The log file that InitError named for this assembly (Nothing: the first one named).
        Public LogPath As String
        Public LogFileName As String
        Private Structure TypeFilterException
            Dim sExceptionTypeName As String
            Dim nErrorNr As Integer
        End Structure
        Private masExceptionType() As TypeFilterException = New TypeFilterException() {}

        ''' <summary>
        ''' Each call grows the array by one. Duplicates are kept and are harmless because the first
        ''' match returns.
        ''' </summary>
        Public Sub AddFilterException(ByVal sExceptionTypeName As String, ByVal nErrorNr As Integer)
            ReDim Preserve masExceptionType(masExceptionType.Length)
            masExceptionType(masExceptionType.Length - 1).sExceptionTypeName = sExceptionTypeName
            masExceptionType(masExceptionType.Length - 1).nErrorNr = nErrorNr
        End Sub

        ''' <summary>
        ''' Only the innermost exception is matched. TypeName gives the short class name, and the
        ''' comparison ignores case.
        ''' </summary>
        Public Function FilterException(ByVal oException As Exception, ByVal nErrorNr As Integer) As Boolean
            Dim nIdx As Integer
            Dim oInnerMost As Exception = oException

            While oInnerMost.InnerException IsNot Nothing
                oInnerMost = oInnerMost.InnerException

            End While
            For nIdx = 0 To masExceptionType.Length - 1
                If StrComp(TypeName(oInnerMost), masExceptionType(nIdx).sExceptionTypeName, CompareMethod.Text) = 0 Then
                    ' A filter number of 0 matches every error number for that type.
                    If nErrorNr = masExceptionType(nIdx).nErrorNr Or masExceptionType(nIdx).nErrorNr = 0 Then
                        Return True
                    End If
                End If
            Next
            Return False
        End Function
    End Class

    '' Initialize logging
    ''  Inputs:
    ''      sPath           Path to place the log file
    ''      sLogFilename    Name of the log file
    ''      oAssembly       The assembly whose errors go there (by default the caller's)
    Public Sub InitError(ByVal sPath As String, ByVal sLogFileName As String, Optional ByVal oAssembly As Assembly = Nothing)
        Try
            With ErrorData(If(oAssembly, Assembly.GetCallingAssembly).FullName)
                .LogPath = sPath
                .LogFileName = sLogFileName
            End With
            ' The first log named (the program's) takes the entries of assemblies that name none.
            If msLogPath Is Nothing Then msLogPath = sPath : msLogFileName = sLogFileName

            Dim sProductName As String = FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly.Location).ProductName
            msProductName = sProductName
        Catch oExcept As Exception
            LogError(oExcept, Err.Number, Err.Description, True)
        End Try
    End Sub

    ' Gets and set the TRUE local report status.
    Public Property SilentReport() As Boolean
        Get
            Return mbSilentReport
        End Get
        Set(ByVal bVal As Boolean)
            mbSilentReport = bVal
        End Set
    End Property

    ''' <summary>
    ''' When true, errors logged from non-top routines of the calling assembly are not rethrown.
    ''' </summary>
    Public Property Standalone() As Boolean
        Get
            ' GetCallingAssembly is evaluated here in each public member, not inside ErrorData, so
            ' that it names the assembly that called into this module.
            Return ErrorData(Assembly.GetCallingAssembly.FullName).Standalone
        End Get
        Set(ByVal bVal As Boolean)
            ErrorData(Assembly.GetCallingAssembly.FullName).Standalone = bVal
        End Set
    End Property

    '' Determine if error has occurred (for this session)
    '
    Public Function ErrorOccurred() As Boolean
        Try
            Dim bContainsKey As Boolean
            moLogLock.AcquireReaderLock(-1)
            ' Checks the key under the reader lock first because ErrorData would add an entry for
            ' an assembly that has never logged. An unknown assembly therefore reads as no error
            ' without being registered.
            bContainsKey = mcolClients.ContainsKey(Assembly.GetCallingAssembly.FullName)
            moLogLock.ReleaseReaderLock()
            If Not bContainsKey Then
                ErrorOccurred = False
                Exit Function
            End If

            ErrorOccurred = ErrorData(Assembly.GetCallingAssembly.FullName).ErrorsOccurred

        Catch e As Exception
            If moLogLock.IsReaderLockHeld() Then moLogLock.ReleaseReaderLock()
            LogError(e, Err.Number, Err.Description, True)
        End Try
    End Function

    '' Set error flag to true
    '
    Public Sub SetErrorOccurred(ByVal bErrorsOccurred As Boolean)
        Try
            ErrorData(Assembly.GetCallingAssembly.FullName).ErrorsOccurred = bErrorsOccurred
        Catch oExcept As Exception
            LogError(oExcept, Err.Number, Err.Description, True)
        End Try
    End Sub

    '' Reset error flag for this session
    Public Sub ResetError()
        Try
            Err.Clear()     ' Clear any VB error (on the main thread).

            Dim bContainsKey As Boolean
            moLogLock.AcquireReaderLock(-1)
            ' Same check as in ErrorOccurred, so resetting an unknown assembly adds no entry for
            ' it.
            bContainsKey = mcolClients.ContainsKey(Assembly.GetCallingAssembly.FullName)
            moLogLock.ReleaseReaderLock()
            If Not bContainsKey Then
                Exit Sub
            End If

            ErrorData(Assembly.GetCallingAssembly.FullName).ErrorsOccurred = False

        Catch e As Exception
            If moLogLock.IsReaderLockHeld() Then moLogLock.ReleaseReaderLock()
            LogError(e, Err.Number, Err.Description, True)
        End Try
    End Sub

    '' Wrapper to add a pop-up user report to a hig-level call.
    Public Sub Report(ByVal sEntry As String)
        '' Allow user report to display.
        Dim f As New frmMsgBox
        Try
            If gbAutoTesting Then
                f.Activate_Form(msProductName, sEntry, 1)
            Else
                f.Activate_Form(msProductName, sEntry, 60)
            End If
        Catch oExcept As Exception
            LogError(oExcept, Err.Number, Err.Description, True)
        End Try
    End Sub

    ''' <summary>
    ''' Log information in the log file. No error condition is assumed.
    ''' </summary>
    ''' <param name="sFormat">The primary message (a format item) to write to the log file. </param>
    ''' <param name="aoArg">An array of objects to write to the log file. </param>
    ''' <remarks>This string should be created using the appropriate string resource constant.</remarks>
    Public Sub Log(ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
        Try
            ' With no arguments the text is written verbatim, so braces in an unformatted message
            ' cannot make String.Format throw.
            If aoArg Is Nothing OrElse aoArg.Length = 0 Then
                WLog(Now.ToString & " " & sFormat)
            Else
                WLog(Now.ToString & " " & String.Format(sFormat, aoArg))
            End If
        Catch oExcept As Exception
            LogError(oExcept, Err.Number, Err.Description, True)
        End Try
    End Sub

    ''' <summary>
    ''' Raw information to log file (no date and time). A log must be initiated earlier.
    ''' </summary>
    ''' <param name="sInfo">The information to write to the log file. </param>
    ''' <remarks>If the log file was not initiated use the sub-routine InitError</remarks>
    Public Sub WLog(ByVal sInfo As String)

        Try
            InitLogWriter()
            moLogFile.WriteLine(sInfo)

        Catch oExcept As Exception
            LogError(oExcept, Err.Number, Err.Description, True)
        Finally
            moLogFile.Close()
            If moLogLock.IsWriterLockHeld Then
                moLogLock.ReleaseWriterLock()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Log exception information to the log file.
    ''' </summary>
    ''' <param name="e">The exception to log. </param>
    ''' <param name="bReport">Whether to write the exception information with date and time or as raw information.</param>
    ''' <remarks>The exception information is logged only. The user is not notified in any way.</remarks>
    Public Sub LogException(ByVal e As System.Exception, ByVal bReport As Boolean)
        If bReport Then
            ' The exception text is passed as a format string with no arguments, so its braces are
            ' written as they are.
            Log(e.ToString)
        Else
            '' Exceptions are considered incidental and logged only.
            WLog(e.ToString)
        End If
    End Sub

    '' Write an error to the log file (the exception's own message and stack).
    '
    Public Sub LogError(ByVal oException As Exception)
        LogErrorInternal(ErrorData(Assembly.GetCallingAssembly.FullName), oException, Err.Number, oException.Message, oException.StackTrace, False, mbSilentReport)
    End Sub
    '' Write an error to the log file.
    '
    Public Sub LogError(ByVal oException As Exception, ByVal nError As Integer, ByVal sErrorDescription As String, ByVal bTopRoutine As Boolean)
        LogErrorInternal(ErrorData(Assembly.GetCallingAssembly.FullName), oException, nError, sErrorDescription, oException.StackTrace, bTopRoutine, mbSilentReport)
    End Sub
    Public Sub LogError(ByVal oException As Exception, ByVal nError As Integer, ByVal sErrorDescription As String, ByVal bTopRoutine As Boolean, ByVal bSilent As Boolean)
        LogErrorInternal(ErrorData(Assembly.GetCallingAssembly.FullName), oException, nError, sErrorDescription, oException.StackTrace, bTopRoutine, bSilent)
    End Sub

    '' Write an error to the log file (with its stack, not a top routine).
    '
    Public Sub LogError(ByVal oException As Exception, ByVal nError As Integer, ByVal sErrorDescription As String, ByVal sStack As String)
        LogErrorInternal(ErrorData(Assembly.GetCallingAssembly.FullName), oException, nError, sErrorDescription, sStack, False, mbSilentReport)
    End Sub
    '' Write an error to the log file.
    '
    Public Sub LogError(ByVal oException As Exception, ByVal nError As Integer, ByVal sErrorDescription As String, ByVal sStack As String, ByVal bTopRoutine As Boolean)
        LogErrorInternal(ErrorData(Assembly.GetCallingAssembly.FullName), oException, nError, sErrorDescription, sStack, bTopRoutine, mbSilentReport)
    End Sub
    '' Write an error to the log file.
    '
    Public Sub LogError(ByVal oException As Exception, ByVal nError As Integer, ByVal sErrorDescription As String, ByVal sStack As String, ByVal bTopRoutine As Boolean, ByVal bSilent As Boolean)
        LogErrorInternal(ErrorData(Assembly.GetCallingAssembly.FullName), oException, nError, sErrorDescription, sStack, bTopRoutine, bSilent)
    End Sub

    '' Log a header (once) to the log file.
    '
    Public Sub LogHeader(ByVal sHeader As String)
        Dim oInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly.Location)
        ' Example: file version 4.5 with product build 12 gives "4.5 (12)". The product name fills
        ' both the product and component fields.
        LogHeader(sHeader, msProductName, msProductName, Environment.OSVersion.ToString(), _
                    String.Format("{0}.{1} ({2})", oInfo.FileMajorPart, oInfo.FileMinorPart, oInfo.ProductBuildPart))
    End Sub

    Public Sub LogHeader(ByVal sHeader As String, ByVal sProduct As String, ByVal sComponent As String, ByVal sSystem As String, ByVal sVersion As String)
        Try
            ' Deleting first makes every header start a new log file. msLogPath and msLogFileName
            ' must already be set by InitError.
            Dim oFI As New FileInfo(msLogPath & "\" & msLogFileName)

            If oFI.Exists Then
                oFI.Delete()
            End If

            InitLogWriter()
            sHeader = String.Format( _
                            sProduct & " Log File" & vbCrLf & _
                            CStr(IIf(Len(sHeader) > 0, sHeader & vbCrLf, "")) & _
                            "Date/Time:" & vbTab & vbTab & "{0}" & vbCrLf & _
                            "Component:" & vbTab & vbTab & "{1}" & vbCrLf & _
                            "System:" & vbTab & vbTab & vbTab & "{2}" & vbCrLf & _
                            "Version:" & vbTab & vbTab & "{3}" & vbCrLf & _
                            "--------------------------------------------------------" & vbCrLf, _
                            Now, sComponent, sSystem, sVersion)
            moLogFile.WriteLine(sHeader)

        Catch oExcept As Exception
            LogError(oExcept, Err.Number, Err.Description, True)
        Finally
            moLogFile.Close()
            If moLogLock.IsWriterLockHeld Then
                moLogLock.ReleaseWriterLock()
            End If
        End Try
    End Sub

    ''Report a critical error in a pop-up message box.
    Public Sub CriticalError(ByVal sMessage As String)
        Try
            Report(sMessage)
        Catch oExcept As Exception
            LogError(oExcept, Err.Number, Err.Description, True)
        End Try
    End Sub

    Public Sub AddFilterException(ByVal sExceptionTypeName As String)
        ErrorData(Assembly.GetCallingAssembly.FullName).AddFilterException(sExceptionTypeName, 0)
    End Sub

    Public Sub AddFilterException(ByVal sExceptionTypeName As String, ByVal nErrorNr As Integer)
        ErrorData(Assembly.GetCallingAssembly.FullName).AddFilterException(sExceptionTypeName, nErrorNr)
    End Sub

    '' Common trace entry
    '
    Public Sub EnterSub(ByVal sModule As String, ByVal sSub As String)
        ' Indentation changes only at verbose level. Each EnterSub must be paired with an ExitSub
        ' at the same level, or later trace output stays shifted.
        If goTraceSwitch.TraceVerbose Then
            Trace.WriteLine("Enter " & sModule & ":" & sSub)
            Trace.Indent()
        End If
    End Sub

    '' Common trace exit
    '
    Public Sub ExitSub(ByVal sModule As String, ByVal sSub As String)
        If goTraceSwitch.TraceVerbose Then
            Trace.Unindent()
            Trace.WriteLine("Exit " & sModule & ":" & sSub)
        End If
    End Sub

    '' Trace a warning
    '
    Public Sub TraceWarning(ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
        If goTraceSwitch.TraceWarning Or goTraceSwitch.TraceInfo Or goTraceSwitch.TraceVerbose Then
            Trace.WriteLine(Now.ToString & ": ," & String.Format(sFormat, aoArg))
        End If
    End Sub

    '' Trace some information
    '
    Public Sub TraceInfo(ByVal sFormat As String, ByVal ParamArray aoArg() As Object)

        If goTraceSwitch.TraceInfo Or goTraceSwitch.TraceVerbose Then
            Trace.WriteLine(Now.ToString & ": ," & String.Format(sFormat, aoArg))
        End If

    End Sub

    '' Trace an error condition
    '
    Public Sub TraceError(ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
        ' Errors are traced at every switch level, including Off.
        Trace.WriteLine(Now.ToString & ": ," & String.Format(sFormat, aoArg))
    End Sub

    '' Trace some verbose information
    '
    Public Sub TraceVerbose(ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
        If goTraceSwitch.TraceVerbose Then
            Trace.WriteLine(Now.ToString & ": ," & String.Format(sFormat, aoArg))
        End If
    End Sub

    '' Retrieve the innermost exception information
    Public Sub GetInnerExceptionInfo(ByVal ex As Exception, ByRef nErrNumber As Int32, ByRef sErrDesc As String, ByRef sStack As String)

        Dim oInnerEx As Exception = ex
        Dim oCorEx As CExceptionBase = Nothing

        ' With no inner exception and a non-zero number already supplied, the caller's number,
        ' description and stack are kept unchanged.
        If ex Is Nothing OrElse (ex.InnerException Is Nothing And nErrNumber <> 0) Then
            Return
        End If

        sStack = oInnerEx.StackTrace
        Do While True
            If TypeOf oInnerEx Is CExceptionBase Then
                oCorEx = CType(oInnerEx, CExceptionBase)
            End If
            If oInnerEx.InnerException Is Nothing Then
                Exit Do
            Else
                oInnerEx = oInnerEx.InnerException
                ' The stacks are stacked innermost first, each older one below a dashed separator.
                sStack = oInnerEx.StackTrace & vbCrLf & "--------------------" & vbCrLf & sStack
            End If
        Loop
        ' A CExceptionBase error code is used only when that exception's message equals the
        ' innermost message, meaning it wraps nothing more specific.
        If oCorEx IsNot Nothing AndAlso oCorEx.Message = oInnerEx.Message Then
            nErrNumber = oCorEx.ErrorCode
            sErrDesc = oCorEx.Message
        Else
            ' Throwing and catching the innermost exception fills the VB Err object, so Err.Number
            ' and Err.Description reflect that exception.
            Try
                Throw oInnerEx
            Catch exIn As Exception

                nErrNumber = Err.Number
                sErrDesc = Err.Description

            End Try

        End If

        Return
    End Sub

    '' Filter native exception
    '  Exceptions that are being tossed around the framework (handled exceptions) should be filtered.
    ' Native exceptions however specifically get preserved so the filtering should be turned off.

    Public Function FilterNativeException(ByVal nExceptionPointers As IntPtr, ByRef sNativeExceptionInfo As String) As Boolean
        Dim sDescription As String = ""
        Dim sCallStack As String = ""

        ' A failed native call still yields text, so this always returns True with both a
        ' description and a call-stack part.
        If nExceptionPointers = IntPtr.Zero OrElse Not NSExceptionDescription(nExceptionPointers.ToInt32(), sDescription) Then
            sDescription = "Description N/A"
        End If

        If nExceptionPointers = IntPtr.Zero OrElse Not NSCallStack(nExceptionPointers.ToInt32(), sCallStack) Then
            sCallStack = "Call Stack N/A"
        End If

        sNativeExceptionInfo = sDescription & vbCrLf & sCallStack
        Return True
    End Function

    Private Function FilterException(ByVal oErrorData As CErrorData, ByVal oException As Exception, ByVal nErrorNr As Integer) As Boolean
        Return oErrorData.FilterException(oException, nErrorNr)

    End Function

    Private Sub InitLogWriter(Optional ByVal oErrorData As CErrorData = Nothing)
        Try
            ' An assembly's errors go to the log InitError named for it.
            Dim sLogFile As String = msLogPath & "\" & msLogFileName
            If oErrorData IsNot Nothing AndAlso oErrorData.LogPath IsNot Nothing Then sLogFile = oErrorData.LogPath & "\" & oErrorData.LogFileName
            ' Each write opens the file in Append mode and closes it in the caller's Finally.
            ' FileShare.ReadWrite lets other processes read or write the file meanwhile, and
            ' AutoFlush pushes every WriteLine to disk. A failure here is traced, not thrown.
            moLogFile = New StreamWriter(New FileStream(sLogFile, FileMode.Append, FileAccess.Write, FileShare.ReadWrite))
            moLogFile.AutoFlush = True
        Catch oExcept As Exception
            If moLogLock.IsWriterLockHeld Then
                moLogLock.ReleaseWriterLock()
            End If
            TraceError("InitLogWriter - Failed to create the log file: {0}\{1} - {2}", msLogPath, msLogFileName, oExcept.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Every output stays "N/A" unless the first non-blank line starts with "at " after its indent. The routine
    ''' is taken from the first frame outside system, c1, microsoft, mono and the LogError entry points and
    ''' GetInnerExceptionInfo (whose throw restarts an inner exception's stack) of this module.
    ''' </summary>
    Private Sub ParseStack(ByVal sFullStack As String, ByRef sAssembly As String, ByRef sModule As String, ByRef sRoutine As String, ByRef sCallStack As String)
        Dim nIdx As Integer
        Dim aCRLF() As Char = {ControlChars.Lf, ControlChars.Cr}
        Dim aPeriodParen() As Char = {"."c, "("c, " "c}
        Dim asStackLines() As String
        Dim asParts() As String
        Dim asStack() As String
        Dim nInsertIdx As Integer
        Dim nStart As Integer

        sAssembly = "N/A"
        sModule = "N/A"
        sRoutine = "N/A"
        sCallStack = "N/A"

        If sFullStack Is Nothing Then
            Exit Sub
        End If

        ' Splitting on both CR and LF leaves empty strings between them. Those and whitespace-only
        ' lines are dropped below.
        asStackLines = sFullStack.Split(aCRLF)
        If (asStackLines.Length = 0) Then
            Exit Sub
        End If

        ReDim asStack(asStackLines.Length - 1)

        For nIdx = 0 To asStackLines.Length - 1
            If asStackLines(nIdx).Trim.Length <> 0 Then
                ' Mono indents its frames by two spaces ("  at X (args)"), Windows by three.
                asStack(nInsertIdx) = "   " & asStackLines(nIdx).TrimStart()
                nInsertIdx += 1
            End If
        Next

        If nInsertIdx = 0 Then
            Exit Sub
        End If
        ReDim Preserve asStack(nInsertIdx - 1)

        If asStack.Length <= 0 Then
            Exit Sub
        End If

        If asStack(0).Length < 6 Then
            Exit Sub
        End If
        If String.Compare(asStack(0).Substring(0, 6), "   at ", True) <> 0 Then
            Exit Sub
        End If

        sCallStack = ""
        nStart = -1
        For nIdx = 0 To asStack.Length - 1
            ' One leading space is removed from each kept line: "   at X" is written as "  at X".
            If asStack(nIdx).Chars(0) = " "c Then
                sCallStack = sCallStack & asStack(nIdx).Substring(1) & vbCrLf
            Else
                sCallStack = sCallStack & asStack(nIdx) & vbCrLf
            End If
            If nStart = -1 Then
                ' Example: "   at VersionCheck.modOTError.LogError(Exception e)" splits into
                ' "VersionCheck", "modOTError", "LogError", ... and is skipped. Only the first
                ' three dotted segments are used, so deeper namespaces shift what lands in
                ' assembly, module and routine.
                asParts = asStack(nIdx).Substring(6).Split(aPeriodParen)
                If asParts.Length >= 3 AndAlso asParts(0).Length > 0 AndAlso _
                        Not (asParts(0).ToLower() = "system" OrElse asParts(0).ToLower() = "c1" OrElse asParts(0).ToLower() = "microsoft" OrElse asParts(0).ToLower() = "mono") Then
                    If Not (asParts(1).ToLower() = "modoterror" AndAlso _
                            (asParts(2).ToLower() = "logerror" OrElse asParts(2).ToLower() = "logerrorinternal" OrElse _
                            asParts(2).ToLower() = "logcompleteerror" OrElse asParts(2).ToLower() = "getinnerexceptioninfo") _
                            ) Then
                        nStart = nIdx
                    End If
                End If
            End If
        Next

        ' When every frame is framework or logging code, the top frame is used instead.
        If nStart = -1 Then
            nStart = 0
        End If

        asParts = asStack(nStart).Substring(6).Split(aPeriodParen)
        If asParts.Length < 3 Then
            Exit Sub
        End If

        sAssembly = asParts(0)
        sModule = asParts(1)
        sRoutine = asParts(2)

    End Sub

    Private Function AppPath() As String
        Dim sPath As String
        If (Not (Assembly.GetEntryAssembly() Is Nothing)) Then
            sPath = Assembly.GetEntryAssembly().Location
        Else
            sPath = Assembly.GetExecutingAssembly.Location
        End If
        sPath = Path.GetDirectoryName(sPath)
        ' A folder named plugins or dlls counts as a subfolder of the application, and its parent
        ' is returned.
        If Path.GetFileName(sPath).ToLower = "plugins" Or Path.GetFileName(sPath).ToLower = "dlls" Then
            sPath = Path.GetDirectoryName(sPath)
        End If
        AppPath = sPath
    End Function

    Private Function GetEXEName() As String
        Dim sFile As String = System.IO.Path.GetFileNameWithoutExtension(System.Windows.Forms.Application.ExecutablePath)
        ' When the executable is named VB6 (case-sensitive binary compare), the product attribute
        ' of this assembly names the switch instead.
        If StrComp(sFile, "VB6") = 0 Then
            ' Use the AppName
            Dim info As AssemblyProductAttribute = CType(Attribute.GetCustomAttribute(Assembly.GetExecutingAssembly, GetType(AssemblyProductAttribute)), AssemblyProductAttribute)
            sFile = info.Product
        End If
        Return sFile
    End Function

    ''' <summary>
    ''' Returns the error state for one calling assembly, creating it on first use, so every
    ''' assembly keeps its own error flag, Standalone setting and filter list. The dictionary is
    ''' guarded by the writer lock; -1 waits without timeout.
    ''' </summary>
    Private Function ErrorData(ByVal sCallingAssembly As String) As CErrorData
        Dim oStackTrace As New Diagnostics.StackTrace(True)
        ErrorData = Nothing
        ' Frame 0 is this function and frame 2 is whoever called the public member. When both come
        ' from this module, the public member was reached from inside this module, and
        ' GetCallingAssembly would key on this module's own assembly.
        If oStackTrace.FrameCount > 2 AndAlso oStackTrace.GetFrame(0).GetMethod().DeclaringType Is oStackTrace.GetFrame(2).GetMethod().DeclaringType Then
            Throw New ApplicationException("This method should not be called from within this module.")
        End If
        moLogLock.AcquireWriterLock(-1)
        Try
            If Not mcolClients.TryGetValue(sCallingAssembly, ErrorData) Then
                ErrorData = New CErrorData()
                mcolClients.Add(sCallingAssembly, ErrorData)
            End If
        Finally
            moLogLock.ReleaseWriterLock()
        End Try

    End Function

    ''' <summary>
    ''' Order matters: filtering runs before the log file is opened, and GetInnerExceptionInfo may
    ''' overwrite nError, sErrorDescription and sStack before they are parsed and written.
    ''' </summary>
    Private Sub LogErrorInternal(ByVal oErrorData As CErrorData, ByVal oException As Exception, ByVal nError As Integer, ByVal sErrorDescription As String, ByVal sStack As String, ByVal bTopRoutine As Boolean, ByVal bSilent As Boolean)
        Dim sAssembly As String = ""
        Dim sMessage As String
        Dim sModule As String = ""
        Dim sRoutine As String = ""
        Dim sCallStack As String = ""

        '' Assume for now that all errors are to be reported.


        If FilterException(oErrorData, oException, nError) Then
            Exit Sub
        End If

        Try
            InitLogWriter(oErrorData)

            ' The flag is sticky and only positive error numbers set it. Zero or negative numbers
            ' are logged without marking the session.
            oErrorData.ErrorsOccurred = oErrorData.ErrorsOccurred Or nError > 0

            GetInnerExceptionInfo(oException, nError, sErrorDescription, sStack)

            ParseStack(sStack, sAssembly, sModule, sRoutine, sCallStack)

            Dim sThreadID As String
            Dim nThreadID As Integer
            If Not (System.Threading.Thread.CurrentThread Is Nothing) Then
                nThreadID = System.Threading.Thread.CurrentThread.ManagedThreadId
                sThreadID = nThreadID.ToString
            Else
                sThreadID = "N/A"
            End If
            ' GetCurrentThreadId gives the OS thread id, which differs from ManagedThreadId, so
            ' both are written.
            sMessage = String.Format( _
                       "{0} Error {1}: {2}." + vbCrLf + "Occured in routine - {3} .{4}" + vbCrLf + vbCrLf + "Process Sequence (" + msProductName + "): " + vbCrLf + "-----------------" + vbCrLf + "{5}" + vbCrLf + "CurrentThreadId: Managed={6}, Non-managed={7}" + vbCrLf, _
                       Now.ToString, nError, sErrorDescription, sModule, sRoutine, sCallStack, sThreadID, AppDomain.GetCurrentThreadId)
            moLogFile.WriteLine(sMessage)

            If bTopRoutine And Not bSilent Then
                Report(sErrorDescription)
            End If

            ' For a non-top routine the exception is tagged with the parsed assembly and rethrown.
            ' The Catch below sees the same Source and rethrows it to the caller unless the
            ' assembly is Standalone, in which case it is logged and swallowed.
            If Not (bTopRoutine) Then
                oException.Source = sAssembly
                Throw oException
            End If
        Catch e As Exception
            If e.Source = oException.Source Then
                '' To prevent a loop, check to see if we have already been here.
                If Not (oErrorData.Standalone) Then
                    oException.Source = sAssembly
                    Throw oException
                End If
            Else
                ' Any other exception means logging itself failed. That failure is written as a
                ' second entry attributed to modOTError.LogError, with no thread line.
                moLogFile.WriteLine( _
                           "{0} Error {1}: {2}." + vbCrLf + "Occured in routine - {3} .{4}" + vbCrLf + vbCrLf + "Process Sequence (" + msProductName + "): " + vbCrLf + "-----------------" + vbCrLf + "{5}", _
                           Now.ToString, Err.Number, Err.Description, "modOTError", "LogError", _
                           e.StackTrace)
            End If

        Finally
            moLogFile.Close()
            If moLogLock.IsWriterLockHeld Then
                moLogLock.ReleaseWriterLock()
            End If
        End Try
    End Sub

    '' The following method tricks .NET into preserving stack information during the exception handlers
    Private Sub PreserveStackTrace(ByVal ex As Exception)
        Dim prepForRemoting As MethodInfo = GetType(Exception). _
          GetMethod("InternalPreserveStackTrace", _
          BindingFlags.Instance Or BindingFlags.NonPublic)

        prepForRemoting.Invoke(ex, Nothing)
    End Sub

End Module
