' Builds user script projects into assemblies and keeps the script IDE form, the loaded assemblies
' and the registered listeners in step. A build request from InitCompileGlobals, CompileAll, the
' form's Compile event or Compile goes through CompileDLLs, which picks the project folders.
' CompileDLL then either reloads a saved DLL that IsOutdatedDLL finds current in the INI stats
' file, or runs ParseDLL to write parsed copies into the Temp folder and hands them to a
' CVBCompiler. After a build, UpdateDelegates and NotifyAllChanges push the result to compile
' notifications and to script listeners, walked by priority. The global project must be built
' before projects linked to it, because they read its compiler entry and its stats; shared helpers
' map script types to folders, directives and IDs, encode names, and save or delete scripts with
' their parsed copies.
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices
Imports AlbeTix
Imports OTEditor2008
Imports OTUtility2008

''' <summary>
''' Exposes the class to COM with fixed class, interface and event identifiers, in that order;
''' changing any of them breaks existing COM clients that were registered against them.
''' </summary>
<ComClass("C2EC77BF-7D49-4F4E-8AEE-61FE01D39DC4", "9F3B5DEF-9F62-4811-9EBD-5924D07B8033", "984558B9-D9F6-4779-ABDF-3E24E9FEFDE9")> _
Public Class CIDE
    Implements IDisposable

    'Runtime Error File Attribute
    Public Const sERRORFILENAME As String = "FileName"
    Public Const sERRORLINE As String = "Line"
    Public Const sERRORITEMSEP As String = ";"
    Public Const sERRORVALUESEP As String = ":"

    ''' <summary>
    ''' Prefixes that GetVBAProgID puts in front of a script's base file name, e.g. an indicator
    ''' file RSI2.txt gets the ID 'VBAIndicator.RSI2'.
    ''' </summary>
    Public Const VBAINDICATORID As String = "VBAIndicator."
    Public Const VBASYSTEMID As String = "VBASystem."
    Public Const VBASTOPID As String = "VBAStop."
    Public Const VBAFILTERID As String = "VBAFilter."
    Public Const VBAMEASUREMENTID As String = "VBAMeasurement."

    Public Const MODULEPREFIX As String = "_mod"

    ''' <summary>
    ''' Folder parts appended to AppPath: scripts live under AppPath\VBA, parsed copies, DLLs and
    ''' PDBs under AppPath\VBA\Temp, and project-scoped script kinds in the named subfolders.
    ''' </summary>
    Public Const VBA_DIRECTORY As String = "\VBA"
    Public Const VBA_EXTENSION As String = ".txt"
    Public Const VBNET_EXTENSION As String = ".vb"
    Friend Const VBA_TEMPDIRECTORY As String = "\Temp"
    Friend Const VBA_STRATEGIES As String = "\Strategies"
    Friend Const VBA_LISTS As String = "\Lists"
    Friend Const VBA_COLORCHARTS As String = "\ColorCharts"
    Friend Const VBA_TRADEPLANS As String = "\TradePlans"
    ''' <summary>
    ''' Project name and INI section name of the shared global assembly, which other projects can
    ''' reference when built with bLinkToGlobal.
    ''' </summary>
    Private Const msGLOBAL As String = "Global"

    ''' <summary>
    ''' Start of every temporary DLL base name, giving e.g. 'tmpVBA' &amp; AppName &amp; '_' &amp;
    ''' project, to which VBATempFileName adds a counter.
    ''' </summary>
    Friend Const PREFIX As String = "tmpVBA"

    ''' <summary>
    ''' Compilers keyed by namespace name; CompileDLL replaces the entry on every build, GetDelegate
    ''' searches the compiled ones, and GlobalCompiled looks up the global one.
    ''' </summary>
    Private mcolVBCompilers As CVBCompilers
    ''' <summary>
    ''' Compile notifications keyed by their Key; AddCompileNotification uses Hashtable.Add, which
    ''' throws if that key is already present.
    ''' </summary>
    Private mcolCompileNotification As Hashtable
    ''' <summary>
    ''' Last ID handed out by AddVBAScriptNotification; IDs start at 1, and
    ''' RemoveVBAScriptNotification resets a listener's ID to 0.
    ''' </summary>
    Private mnNotifyUniqueID As Integer
    ''' <summary>
    ''' Declared WithEvents so the form's Compile and Delete events reach mfrmIDE_Compile and
    ''' mfrmIDE_Delete.
    ''' </summary>
    Friend WithEvents mfrmIDE As frmIDE
    Private moListener As CListener
    ''' <summary>
    ''' Script listeners keyed by their unique ID; enumeration follows ascending key, so within one
    ''' priority listeners are called in registration order.
    ''' </summary>
    Private mcolNotify As SortedList(Of Integer, IOTVBAScriptNotify)
    ''' <summary>
    ''' For each parsed file name, e.g. 'RSI2.txt', a SortedList mapping parsed-code line numbers to
    ''' script lines; filled by ParseDLL, handed to the compiler and read by AddRuntimeError.
    ''' </summary>
    Private moHashNameLineTable As Hashtable

    ''' <summary>
    ''' Path of the INI file with one section per project plus '_General_'; if the file is missing
    ''' every stored Version reads as '', so every project counts as outdated.
    ''' </summary>
    Private Shared msStatsFile As String
    ''' <summary>
    ''' Projects whose older numbered temp files this instance has already pruned, so
    ''' DeleteFilesExcept runs at most once per project.
    ''' </summary>
    Private mcolProjectsCleanup As Specialized.StringCollection

    ''' <summary>
    ''' One failed script: DeleteFailedScripts uses sName as a file name, and
    ''' ConvertErrorMsgIntoString shows it with nLine and sDescription.
    ''' </summary>
    Public Structure VBAErrorMsg
        Dim sName As String
        Dim nLine As Integer
        Dim sDescription As String
    End Structure

    ''' <summary>
    ''' States of the decoder in RestoreFromUniqueVBAIdentifier: plain text, just after an
    ''' underscore, or inside a decimal character code.
    ''' </summary>
    Private Enum enuVBAIdentifierState
        enuNone
        enuCharDigit
        enuUnderscore
        enuCharCode
    End Enum

    ''' <summary>
    ''' Startup build: refreshes installed scripts first, wipes Temp and the stats file when the
    ''' assembly version differs from the one stored under '_General_', then builds the global and
    ''' all user projects (enuRapidSettings) without debug, strict, partial or force. Passing
    ''' Nothing as the date gives Ticks 0, so IsOutdatedDLL reads the file dates itself.
    ''' </summary>
    Public Function InitCompileGlobals() As Boolean

        Dim sNativeStack As String = String.Empty

        Try

            'Temporary until enableconfiguration changed.
            UpdateNirvanaScripts()

            If Directory.Exists(AppPath & VBA_DIRECTORY & VBA_TEMPDIRECTORY) Then
                ' DeleteAllVBAFiles with True also deletes the stats file, so UpdateVersion has to
                ' run after it, or the version just written would be lost with the file.
                If VersionChanged() Then
                    goProcess.ProcessMajor = "Cleaning up temporary files..."
                    DeleteAllVBAFiles(AppPath & VBA_DIRECTORY & VBA_TEMPDIRECTORY, True)
                    UpdateVersion()
                    goProcess.ProcessMajor = ""
                End If
            End If

            Dim sErrorLog As String
            Return Compile(enuVBACompileProject.enuRapidSettings, "", False, False, False, False, Nothing, sErrorLog)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Function

#Region "IDisposable Support"
    ''' <summary>
    ''' Shuts the language module down first, then replaces the compiler and listener collections
    ''' with empty ones and releases the listener, the shared goIDE reference and the form;
    ''' GetInstance returns Nothing afterwards.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose

        Dim sNativeStack As String = String.Empty

        Try

            OTLanguage2008._modMain._Terminate()

            mcolVBCompilers = New CVBCompilers

            mcolCompileNotification = Nothing

            moListener.Dispose()
            moListener = Nothing

            mcolNotify = New SortedList(Of Integer, IOTVBAScriptNotify)
            goIDE = Nothing

            mfrmIDE.Dispose()
            mfrmIDE = Nothing

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Sub
#End Region

    Private Function DumpNotifyObjects() As Boolean

        Dim oNotify As ICompileNotification
        For Each oNotify In mcolCompileNotification.Values

        Next oNotify

        Return True

    End Function

    Public Function NumNotifyObjects() As Integer

        Dim sNativeStack As String = String.Empty

        Try
            Return mcolCompileNotification.Count

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Function

    ''' <summary>
    ''' Builds diagnostic text with one block per compile notification: a header line with the
    ''' object's Name and Key, then its StackTrace. Every notification must also be a
    ''' CPlottableBase, since DirectCast throws otherwise; block order follows the Hashtable and is
    ''' not fixed.
    ''' </summary>
    Public Function NotifyObjectsStackTrace() As String

        Dim sNativeStack As String = String.Empty
        Dim sStack As String
        Dim oNotify As ICompileNotification

        Try
            sStack = ""

            For Each oNotify In mcolCompileNotification.Values
                sStack &= "--- " & DirectCast(oNotify, CPlottableBase).Name & "; " & oNotify.Key() & " ---------------------------------------" & vbCrLf
                sStack &= oNotify.StackTrace & vbCrLf & vbCrLf
            Next oNotify

            Return sStack

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Function

    ''' <summary>
    ''' Rebuild requested from the form; the error log is not needed here because CompileDLL and
    ''' ParseDLL already write every error to the form's build tab.
    ''' </summary>
    Private Sub mfrmIDE_Compile(ByVal sender As Object, _
            ByVal nCompileType As enuVBACompileProject, ByVal sProject As String, ByVal bForce As Boolean) _
            Handles mfrmIDE.Compile

        Dim sNativeStack As String = String.Empty

        Try

            Dim sErrorLog As String
            Compile(nCompileType, sProject, False, False, False, bForce, Nothing, sErrorLog)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)

        End Try
    End Sub

    Private Sub mfrmIDE_Delete(ByVal sFileFullPath As String) _
            Handles mfrmIDE.Delete

        Dim sNativeStack As String = String.Empty

        Try
            ' Type and ID are worked out before the file is deleted, because DetermineScriptType
            ' may have to read the file's contents to classify it.
            Dim nType As enumVBAScriptType = DetermineScriptType(sFileFullPath)
            Dim sID As String = GetVBAProgID(sFileFullPath)

            'Delete files
            If File.Exists(sFileFullPath) Then
                File.Delete(sFileFullPath)
            End If

            'Delete parsed file.
            Dim sParsedFileFullPath As String
            ' The parsed copy is looked up by base name plus '.txt' in Temp, e.g.
            ' AppPath\VBA\Indicators\RSI2.txt maps to AppPath\VBA\Temp\RSI2.txt.
            sParsedFileFullPath = AppPath & VBA_DIRECTORY & VBA_TEMPDIRECTORY & "\" & Path.GetFileNameWithoutExtension(sFileFullPath) & VBA_EXTENSION
            If File.Exists(sParsedFileFullPath) Then
                File.Delete(sParsedFileFullPath)
            End If

            'Notify that a script was deleted
            For nPriority As enumNotifyPriority = enumNotifyPriority.enuCoreObjects To enumNotifyPriority.enuVeryLast Step -1
                Dim oNotify As IOTVBAScriptNotify
                For Each oNotify In mcolNotify.Values
                    If oNotify.VBAScriptNotifyPriority = nPriority Then
                        oNotify.VBAScriptDeleted(nType, sID)
                    End If
                Next oNotify
            Next nPriority

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)

        End Try
    End Sub

    Public Sub UpdateEditorCollection(ByVal sDllPath As String)

        Dim sNativeStack As String = String.Empty

        Try
            mfrmIDE.GetEditor.AddSDKWrapperIntoCollection(sDllPath)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Registers a listener under a fresh ID that is written back into the object, so
    ''' RemoveVBAScriptNotification can find it again; Nothing is ignored.
    ''' </summary>
    Public Sub AddVBAScriptNotification(ByVal oNotify As IOTVBAScriptNotify)

        Dim sNativeStack As String = String.Empty

        Try

            If oNotify Is Nothing Then
                Exit Sub
            End If

            mnNotifyUniqueID += 1
            oNotify.VBAScriptNotifyUniqueID = mnNotifyUniqueID

            mcolNotify.Add(oNotify.VBAScriptNotifyUniqueID, oNotify)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Sub

    ''' <summary>
    ''' Removes by the ID stored on the listener and resets it to 0; a listener that was never added
    ''' or has already been removed is left alone.
    ''' </summary>
    Public Sub RemoveVBAScriptNotification(ByVal oNotify As IOTVBAScriptNotify)

        Dim sNativeStack As String = String.Empty

        Try

            If mcolNotify Is Nothing Then
                Exit Sub
            End If

            If mcolNotify.ContainsKey(oNotify.VBAScriptNotifyUniqueID) Then
                mcolNotify.Remove(oNotify.VBAScriptNotifyUniqueID)
                oNotify.VBAScriptNotifyUniqueID = 0
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Sub

    Public Sub ShowIDE()

        Dim sNativeStack As String = String.Empty

        Try

            ' Initialize and SetFiles run only while the form is hidden, so showing an IDE that is
            ' already visible keeps its state and only restores and focuses it.
            If Not mfrmIDE.Visible Then
                mfrmIDE.Initialize()
                mfrmIDE.SetFiles(GetScriptFiles(enumVBAScriptType.enuAll))
            End If

            mfrmIDE.Show()

            If mfrmIDE.WindowState = FormWindowState.Minimized Then
                mfrmIDE.WindowState = FormWindowState.Normal
            End If

            mfrmIDE.Focus()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Sub

    Public Sub HideIDE()

        Dim sNativeStack As String = String.Empty

        Try
            mfrmIDE.Hide()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Sub

    ''' <summary>
    ''' Has no error handler: a duplicate Key makes Hashtable.Add throw to the caller, while
    ''' removing an absent key with Hashtable.Remove does nothing.
    ''' </summary>
    Friend Sub AddCompileNotification(ByVal oNotify As ICompileNotification)
        mcolCompileNotification.Add(oNotify.Key, oNotify)
    End Sub

    Friend Sub RemoveCompileNotification(ByVal oNotify As ICompileNotification)
        mcolCompileNotification.Remove(oNotify.Key)
    End Sub

    ''' <summary>
    ''' Returns the first non-Nothing delegate found in any compiled assembly, trying compilers in
    ''' the collection's order; compilers that are not compiled are skipped, and Nothing means no
    ''' assembly provides the method.
    ''' </summary>
    Friend Function GetDelegate(ByVal sModuleName As String, _
                    ByVal sMethodName As String, _
                    ByVal typeDelegate As System.Type, _
                    ByVal atParamType As System.Type(), _
                    ByVal tReturnType As System.Type) _
                    As System.Delegate

        Dim oCompiler As CVBCompiler
        Dim oReturnDelegate As [Delegate]

        For Each oCompiler In mcolVBCompilers
            If oCompiler.Compiled Then
                oReturnDelegate = oCompiler.GetDelegateFromAssembly(sModuleName, sMethodName, _
                        typeDelegate, atParamType, tReturnType)

                If Not oReturnDelegate Is Nothing Then
                    Return oReturnDelegate
                End If
            End If

        Next oCompiler

        Return Nothing

    End Function

    ''' <summary>
    ''' Turns a script exception into lines on the runtime tab. Stack frames are read from the throw
    ''' point until the first frame whose method's type lies in this class's namespace; each earlier
    ''' frame adds 'FileName: &lt;sName&gt;; Line: &lt;n&gt;;  Symbol :&lt;sSymbol&gt;;
    ''' &lt;message&gt;'. The frame's line number is mapped back through the file's table in
    ''' moHashNameLineTable, and numbers not in the table are shown unchanged.
    ''' </summary>
    Friend Sub AddRuntimeError(ByVal sSymbol As String, ByVal sName As String, ByVal oEx As Exception)
        Dim sFileError As String = ""
        Dim nLine As Integer
        Dim oListing As SortedList
        Dim bAddError As Boolean = True
        Dim nCountRec As Integer
        Dim Sf As StackFrame
        Dim St As StackTrace

        St = New StackTrace(oEx, True)
        ' sName must be the parsed file name with extension, the same key that ParseDLL stores; an
        ' unknown name gets an empty table, so no line is remapped.
        If moHashNameLineTable.ContainsKey(sName) Then
            oListing = CType(moHashNameLineTable(sName), SortedList)
        Else
            oListing = New SortedList
        End If
        While bAddError And nCountRec < St.FrameCount
            Sf = St.GetFrame(nCountRec)
            ' Once a host frame is seen, bAddError stays False and the loop ends, so frames from
            ' the host caller outward are never reported.
            bAddError = bAddError And Sf.GetMethod.ReflectedType.FullName.IndexOf(Me.GetType.Namespace) < 0

            If bAddError Then
                sFileError &= sERRORFILENAME & sERRORVALUESEP & " " & sName & sERRORITEMSEP & " "
                nLine = CVBCompiler.GetFileLineNumber(Sf)
                If oListing.ContainsKey(nLine) Then
                    nLine = CInt(oListing(nLine))
                End If
                sFileError &= sERRORLINE & sERRORVALUESEP & " " & nLine & sERRORITEMSEP & " "
                sFileError &= " Symbol " & sERRORVALUESEP & sSymbol & sERRORITEMSEP & "  "
                sFileError &= oEx.Message & vbNewLine
            End If
            nCountRec += 1
        End While


        'manage exception
        mfrmIDE.SwitchToTab(frmIDE.enuSwitchToTab.enuRuntime)
        mfrmIDE.ShowRuntimeMessage(sFileError, True) 'Describes the current exception.

    End Sub

    ''' <summary>
    ''' Full rebuild entry: enuAll makes Compile delete all of Temp, including the stats file, so
    ''' every group is built from scratch.
    ''' </summary>
    Public Function CompileAll(ByVal bDebug As Boolean, ByVal bForce As Boolean) As Boolean

        Dim sNativeStack As String = String.Empty

        Try
            Dim sErrorLog As String
            Return Compile(enuVBACompileProject.enuAll, "", bDebug, False, False, bForce, Nothing, sErrorLog)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Function

    ''' <summary>
    ''' Common entry for every build: clears Temp for enuAll, empties the form's message tabs
    ''' (except for enuDev, so earlier output stays visible), builds through CompileDLLs, then
    ''' refreshes delegates and notifies listeners. sErrorLog gathers parse and compile errors from
    ''' every project built, and the result is the combined success from CompileDLLs.
    ''' </summary>
    Public Function Compile(ByVal nCompileType As enuVBACompileProject, _
                    ByVal sProject As String, ByVal bDebug As Boolean, ByVal bStrict As Boolean, _
                    ByVal bAllowPartialCompile As Boolean, _
                    ByVal bForce As Boolean, ByVal dKnownModified As Date, ByRef sErrorLog As String) _
                    As Boolean

        Dim sNativeStack As String = String.Empty
        Dim bSuccess As Boolean

        Try
            Dim lStartTime As Long = Now.Ticks

            sErrorLog = ""

            goMouse.Busy()

            ' Deleting the stats file together with the DLLs makes IsOutdatedDLL report every
            ' project as outdated, so an enuAll build never reuses a saved DLL.
            If nCompileType = enuVBACompileProject.enuAll AndAlso Directory.Exists(AppPath & VBA_DIRECTORY & VBA_TEMPDIRECTORY) Then
                DeleteAllVBAFiles(AppPath & VBA_DIRECTORY & VBA_TEMPDIRECTORY, True)
            End If

            mfrmIDE.SwitchToTab(frmIDE.enuSwitchToTab.enuBuild)
            If nCompileType <> enuVBACompileProject.enuDev Then
                mfrmIDE.ShowBuildMessage("", False)
                mfrmIDE.ShowRuntimeMessage("", False)
                mfrmIDE.ShowDebugMessage("", False)
            End If

            'Check does directory exists
            If Not Directory.Exists(AppPath & VBA_DIRECTORY) Then
                Throw New DirectoryNotFoundException(TL("Directory '%1' does not exist!", AppPath & VBA_DIRECTORY))
            End If

            bSuccess = CompileDLLs(nCompileType, sProject, bDebug, bStrict, bAllowPartialCompile, dKnownModified, bForce, sErrorLog)

            ' Colour chart builds skip UpdateDelegates; every other build type lets compile
            ' notifications and listeners refresh their delegates.
            If nCompileType <> enuVBACompileProject.enuColorChart Then
                UpdateDelegates(nCompileType)
            End If

            ' Only these build types announce every script to the listeners; other types such as
            ' enuList, enuDev, enuColorChart and enuTradePlan do not.
            If nCompileType = enuVBACompileProject.enuAll OrElse _
                    nCompileType = enuVBACompileProject.enuAllProjects OrElse _
                    nCompileType = enuVBACompileProject.enuRapidSettings OrElse _
                    nCompileType = enuVBACompileProject.enuGlobal OrElse _
                    nCompileType = enuVBACompileProject.enuProject Then
                NotifyAllChanges()
            End If

            goMouse.Done()
            goProcess.ProcessMajor = ""
            TraceTiming(lStartTime, "Total build time: ")

            Return bSuccess

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Function

    ''' <summary>
    ''' Looks up the global compiler under the name pattern CompileDLL uses for the global project,
    ''' passed through ScriptNameFix; the key must match the NameSpaceName that CVBCompiler derives
    ''' from that name. Returns False when there is no such entry.
    ''' </summary>
    Public Function GlobalCompiled() As Boolean

        Dim sNativeStack As String = String.Empty
        Dim oCompiler As CVBCompiler

        Try
            Dim sAssemblyName As String = ScriptNameFix(AppName() & "_" & PREFIX & AppName() & "_" & msGLOBAL)

            If mcolVBCompilers.ContainsKey(sAssemblyName) Then
                oCompiler = mcolVBCompilers.Item(sAssemblyName)
                Return oCompiler.Compiled
            Else
                Return False
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Function

    ''' <summary>
    ''' Same lookup as GlobalCompiled; returns the global compiler's CompileErrorString, or an empty
    ''' string when there is no global entry.
    ''' </summary>
    Public Function GlobalErrorString() As String

        Dim sNativeStack As String = String.Empty
        Dim oCompiler As CVBCompiler

        Try
            Dim sAssemblyName As String = ScriptNameFix(AppName() & "_" & PREFIX & AppName() & "_" & msGLOBAL)

            If mcolVBCompilers.ContainsKey(sAssemblyName) Then
                oCompiler = mcolVBCompilers.Item(sAssemblyName)
                Return oCompiler.CompileErrorString
            Else
                Return ""
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Function

    ''' <summary>
    ''' Maps a build type to one or more CompileDLL calls. Single types build one assembly named
    ''' after the project, with a folder prefix such as 'Strategies' for some kinds. Group types
    ''' loop over subfolders or call CompileDLLs again for each part. enuEditorOnly and unknown
    ''' types build nothing and return False.
    ''' </summary>
    Private Function CompileDLLs(ByVal nCompileType As enuVBACompileProject, ByVal sProject As String, _
            ByVal bDebug As Boolean, ByVal bStrict As Boolean, _
            ByVal bAllowPartialCompile As Boolean, _
            ByVal dKnownModified As Date, ByVal bForce As Boolean, ByRef sErrorLog As String) _
            As Boolean

        Dim asPaths() As String
        Dim bSuccess As Boolean = True
        Dim nIndex As Integer

        Select Case nCompileType
            Case enuVBACompileProject.enuGlobal
                ' The global assembly links to no other assembly (bLinkToGlobal False) and is the
                ' only one that reports 'No script files to compile' when its folders are empty.
                bSuccess = CompileDLL(msGLOBAL, msGLOBAL, GetScriptFilesForProject(nCompileType, sProject), _
                    False, bDebug, bStrict, bAllowPartialCompile, True, dKnownModified, bForce, sErrorLog)

            Case enuVBACompileProject.enuOmniPilot
                bSuccess = CompileDLL("OmniPilot", "OmniPilot", GetScriptFilesForProject(nCompileType, sProject), _
                    False, bDebug, bStrict, bAllowPartialCompile, False, dKnownModified, bForce, sErrorLog)

            Case enuVBACompileProject.enuProject
                bSuccess = CompileDLL(sProject, sProject, GetScriptFilesForProject(nCompileType, sProject), _
                    True, bDebug, bStrict, bAllowPartialCompile, False, dKnownModified, bForce, sErrorLog)

            Case enuVBACompileProject.enuDev
                ' Example: strategy folder S1 gives the project and display name 'StrategiesS1',
                ' which is also its stats section and temp file name part.
                bSuccess = CompileDLL("Strategies" & sProject, "Strategies" & sProject, GetScriptFilesForProject(nCompileType, sProject), _
                        True, bDebug, bStrict, bAllowPartialCompile, False, _
                        dKnownModified, bForce, sErrorLog)

            Case enuVBACompileProject.enuList
                ' List folder names are stored encoded, so the display name is decoded, e.g.
                ' folder '_My_45_List' is shown as 'My-List'.
                bSuccess = CompileDLL(sProject, RestoreFromUniqueVBAIdentifier(sProject), GetScriptFilesForProject(nCompileType, sProject), True, bDebug, bStrict, _
                        bAllowPartialCompile, False, _
                        dKnownModified, bForce, sErrorLog)

            Case enuVBACompileProject.enuColorChart
                bSuccess = CompileDLL("ColorCharts" & sProject, "ColorCharts" & sProject, GetScriptFilesForProject(nCompileType, sProject), True, bDebug, bStrict, _
                        bAllowPartialCompile, False, _
                        dKnownModified, bForce, sErrorLog)

            Case enuVBACompileProject.enuTradePlan
                bSuccess = CompileDLL("TradePlans" & sProject, "TradePlans" & sProject, GetScriptFilesForProject(nCompileType, sProject), True, bDebug, bStrict, _
                        bAllowPartialCompile, False, _
                        dKnownModified, bForce, sErrorLog)


            Case enuVBACompileProject.enuAllProjects
                ' Every top-level folder under VBA that IsReservedDirectory does not claim is
                ' treated as a user project named after the folder.
                asPaths = Directory.GetDirectories(AppPath & VBA_DIRECTORY)
                For nIndex = 0 To asPaths.Length - 1
                    If Not IsReservedDirectory(asPaths(nIndex)) Then
                        sProject = Path.GetFileNameWithoutExtension(asPaths(nIndex))
                        ' VB's And does not short-circuit, so CompileDLL still runs for the
                        ' remaining projects after a failure, and bSuccess ends False if any
                        ' project failed.
                        bSuccess = bSuccess And _
                                CompileDLL(sProject, sProject, GetScriptFilesForProject(enuVBACompileProject.enuProject, sProject), _
                                True, bDebug, bStrict, _
                                bAllowPartialCompile, False, dKnownModified, bForce, sErrorLog)
                    End If
                Next nIndex

            Case enuVBACompileProject.enuAllStrategies
                If Directory.Exists(AppPath & VBA_DIRECTORY & VBA_STRATEGIES) Then
                    asPaths = Directory.GetDirectories(AppPath & VBA_DIRECTORY & VBA_STRATEGIES)
                    For nIndex = 0 To asPaths.Length - 1
                        sProject = Path.GetFileNameWithoutExtension(asPaths(nIndex))
                        bSuccess = bSuccess And _
                                CompileDLL(sProject, sProject, GetScriptFilesForProject(enuVBACompileProject.enuDev, sProject), _
                                True, bDebug, bStrict, _
                                bAllowPartialCompile, False, dKnownModified, bForce, sErrorLog)
                    Next nIndex
                End If

            Case enuVBACompileProject.enuAllLists
                If Directory.Exists(AppPath & VBA_DIRECTORY & VBA_LISTS) Then
                    asPaths = Directory.GetDirectories(AppPath & VBA_DIRECTORY & VBA_LISTS)
                    For nIndex = 0 To asPaths.Length - 1
                        sProject = Path.GetFileNameWithoutExtension(asPaths(nIndex))
                        bSuccess = bSuccess And _
                                CompileDLL(sProject, RestoreFromUniqueVBAIdentifier(sProject), GetScriptFilesForProject(enuVBACompileProject.enuList, sProject), _
                                True, bDebug, bStrict, _
                                bAllowPartialCompile, False, dKnownModified, bForce, sErrorLog)
                    Next nIndex
                End If

            Case enuVBACompileProject.enuAll
                ' Global is built first so the projects that follow can reference it and store its
                ' current Modified and Hash; each later group still runs when an earlier one
                ' fails, because And evaluates both sides.
                bSuccess = CompileDLLs(enuVBACompileProject.enuGlobal, "", bDebug, bStrict, _
                        bAllowPartialCompile, dKnownModified, bForce, sErrorLog) _
                        And _
                        CompileDLLs(enuVBACompileProject.enuAllProjects, "", bDebug, bStrict, _
                        bAllowPartialCompile, dKnownModified, bForce, sErrorLog) _
                        And _
                        CompileDLLs(enuVBACompileProject.enuAllStrategies, "", bDebug, bStrict, _
                        bAllowPartialCompile, dKnownModified, bForce, sErrorLog) _
                        And _
                        CompileDLLs(enuVBACompileProject.enuAllLists, "", bDebug, bStrict, _
                        bAllowPartialCompile, dKnownModified, bForce, sErrorLog)

            ' Startup subset: the global assembly plus the user projects, leaving strategies and
            ' lists out.
            Case enuVBACompileProject.enuRapidSettings
                bSuccess = CompileDLLs(enuVBACompileProject.enuGlobal, "", bDebug, bStrict, _
                        bAllowPartialCompile, dKnownModified, bForce, sErrorLog) _
                        And _
                        CompileDLLs(enuVBACompileProject.enuAllProjects, "", bDebug, bStrict, _
                        bAllowPartialCompile, dKnownModified, bForce, sErrorLog)

            Case enuVBACompileProject.enuEditorOnly
                Return False

            Case Else
                Return False

        End Select

        Return bSuccess

    End Function

    ''' <summary>
    ''' Builds or reloads one project's assembly. A new CVBCompiler is registered first, replacing
    ''' any earlier one of that name. A project with no files returns True at once. Unless forced, a
    ''' DLL that IsOutdatedDLL finds current is reloaded. Otherwise the files are parsed into Temp
    ''' and compiled against the base references, the global DLL when linking and the SDK wrapper
    ''' when it is built. Success saves the stats and returns True; failures go to the build tab and
    ''' sErrorLog and return False.
    ''' </summary>
    Private Function CompileDLL(ByVal sProjectName As String, _
            ByVal sProjectDisplayName As String, ByVal asPaths() As String, _
            ByVal bLinkToGlobal As Boolean, ByVal bDebug As Boolean, ByVal bStrict As Boolean, _
            ByVal bAllowPartialCompile As Boolean, ByVal bDislayNoFilesMessage As Boolean, _
            ByVal dKnownModified As Date, ByVal bForce As Boolean, _
            ByRef sErrorLog As String) As Boolean

        Dim sErrors() As String
        Dim sErrorLocal As String
        Dim bHasAnyFailure As Boolean
        Dim bSuccess As Boolean
        Dim sVersion As String
        Dim lModified As Long
        Dim lStartTime As Long = Now.Ticks
        Dim sTempPath As String
        Dim nCount As Integer
        Dim nHash As Integer
        Dim sTempFileName As String
        Dim oCompiler As CVBCompiler
        Dim sNewOmniLanguageDllName As String
        Dim sNewSwitchLanguageDllName As String
        ' Base reference and import lists; the branches below rebuild these strings from the same
        ' base text, which has to stay identical for the length test on the SDK branch to work.
        Dim sReferences As String = "Microsoft.VisualBasic.dll,System.dll,System.Data.dll,System.Drawing.dll,System.Windows.Forms.dll,System.XML.dll,AlbeTix.dll,OTLanguage2008.dll"
        Dim sImports As String = "Microsoft.VisualBasic,System,System.Collections,System.Data,System.Diagnostics,System.Drawing,System.Windows.Forms,System.Drawing.Color,AlbeTix,OTLanguage2008,OTLanguage2008.Signal"
        Dim sDll As String
        Dim sdllReference() As String

        sTempPath = AppPath & VBA_DIRECTORY & VBA_TEMPDIRECTORY
        ' The ByRef name comes back as the spaceless file base without counter, e.g.
        ' 'tmpVBAApp_Proj', and names the compiler as AppName_<that name>.
        sTempFileName = VBATempFileName(sTempPath, PREFIX & AppName() & "_" & sProjectName, ".dll", _
                sNewOmniLanguageDllName)
        oCompiler = New CVBCompiler(AppName() & "_" & sNewOmniLanguageDllName)
        mcolVBCompilers.Item(oCompiler.NameSpaceName) = oCompiler

        ' The compiler entry was already replaced above, so an empty project also leaves a fresh,
        ' unbuilt compiler registered.
        If asPaths.Length <= 0 Then
            If bDislayNoFilesMessage Then
                mfrmIDE.ShowBuildMessage(TL("Build (%1): No script files to compile", sProjectDisplayName) & vbNewLine, True)
            End If
            Return True
        End If

        If Not Directory.Exists(AppPath & VBA_DIRECTORY & VBA_TEMPDIRECTORY) Then
            Directory.CreateDirectory(AppPath & VBA_DIRECTORY & VBA_TEMPDIRECTORY)
        End If

        ' And rather than AndAlso: IsOutdatedDLL runs even when bForce is True, because it fills
        ' sDll, lModified, nHash and sVersion, which SetCompiledStats needs after a forced build.
        If Not bForce And Not IsOutdatedDLL(sProjectName, bLinkToGlobal, True, asPaths, dKnownModified.Ticks, sDll, lModified, nHash, sVersion) Then
            ' If the saved DLL cannot be loaded, control falls through to a normal parse and
            ' compile.
            If oCompiler.LoadAssembly(sDll) Then
                If Not mcolProjectsCleanup.Contains(sProjectName) Then
                    ' Removes older numbered temp files of this project except those with the
                    ' loaded DLL's base name, e.g. with 'tmpVBAApp_Proj7.dll' loaded,
                    ' 'tmpVBAApp_Proj3.dll' and its '.pdb' go while 'tmpVBAApp_Proj7.pdb' stays.
                    DeleteFilesExcept(sTempPath, VBATempFileNameRoot(PREFIX & AppName() & "_" & sProjectName), sDll)
                    mcolProjectsCleanup.Add(sProjectName)
                End If

                Return True
            End If
        End If
        goProcess.ProcessMajor = TL("Parsing: %1", sProjectDisplayName)

        ' sErrors receives only the Temp paths of files that parsed, and nCount their number;
        ' parse errors are already shown and appended to sErrorLog inside ParseDLL.
        ParseDLL(asPaths, sErrors, nCount, sErrorLog, bHasAnyFailure)
        ' Compiling goes ahead when every file parsed, or, with bAllowPartialCompile, when at
        ' least one did; the files that failed are then simply left out.
        If Not bHasAnyFailure Or (bAllowPartialCompile AndAlso nCount > 0) Then
            goProcess.ProcessMajor = TL("Compiling: %1", sProjectDisplayName)
            ' Directories searched for referenced DLLs; AppPath\Dlls is always the first.
            sdllReference = {AppPath & "\Dlls"}

            'Apply Global DLL reference.
            If bLinkToGlobal Then
                Dim oCompilerGlobal As CVBCompiler
                Dim SAssebmlyNameGlobal As String = ScriptNameFix(AppName() & "_" & PREFIX & AppName() & "_" & msGLOBAL)
                oCompilerGlobal = mcolVBCompilers.Item(SAssebmlyNameGlobal)
                ' The global DLL is referenced only if its compiler is compiled in this session;
                ' its namespace is added to the imports so its members can be used without
                ' qualification.
                If oCompilerGlobal.Compiled Then
                    sReferences = "Microsoft.VisualBasic.dll,System.dll,System.Data.dll,System.Drawing.dll,System.Windows.Forms.dll,System.XML.dll,AlbeTix.dll,OTLanguage2008.dll," & _
                                  Path.GetFileName(oCompilerGlobal.DLLPath) & ""
                    sImports = "Microsoft.VisualBasic,System,System.Collections,System.Data,System.Diagnostics,System.Drawing,System.Windows.Forms,System.Drawing.Color,AlbeTix,OTLanguage2008,OTLanguage2008.Signal," & oCompilerGlobal.NameSpaceName
                    sdllReference = {AppPath & "\Dlls", Path.GetDirectoryName(oCompilerGlobal.DLLPath)}
                End If
            End If

            'Apply SDK DLL reference
            If SDKCompiled Then
                ' A second search directory is added only if the global branch did not already add
                ' one.
                If sdllReference.Length < 2 Then
                    sdllReference = {AppPath & "\Dlls", Path.GetDirectoryName(OutPutDllPath)}
                End If
                ' A reference list longer than the base list means the global DLL was appended, so
                ' the SDK DLL goes after it; otherwise both lists are rebuilt as the base plus the
                ' SDK wrapper.
                If sReferences.Length > "Microsoft.VisualBasic.dll,System.dll,System.Data.dll,System.Drawing.dll,System.Windows.Forms.dll,System.XML.dll,AlbeTix.dll,OTLanguage2008.dll".Length Then
                    sReferences = sReferences & "," & Path.GetFileName(OutPutDllPath) & ""
                    sImports = sImports & ",SDKWrapper"
                Else
                    sReferences = "Microsoft.VisualBasic.dll,System.dll,System.Data.dll,System.Drawing.dll,System.Windows.Forms.dll,System.XML.dll,AlbeTix.dll,OTLanguage2008.dll," & Path.GetFileName(OutPutDllPath) & ""
                    sImports = "Microsoft.VisualBasic,System,System.Collections,System.Data,System.Diagnostics,System.Drawing,System.Windows.Forms,System.Drawing.Color,AlbeTix,OTLanguage2008,OTLanguage2008.Signal,SDKWrapper"
                End If
            End If

            ' sTempFileName is the output DLL path; the same path is stored as 'Dll' in the stats
            ' so a later IsOutdatedDLL and LoadAssembly can reuse it.
            If oCompiler.Compile(True, sErrors, bDebug, bStrict, sReferences, sImports, sdllReference, sTempFileName, sNewSwitchLanguageDllName, sErrorLocal, _
                    moHashNameLineTable, False) Then

                ' The saved stats record this build's source date, path-list hash and version,
                ' plus the current global and SDK values, so the next IsOutdatedDLL can detect a
                ' change in any of them.
                SetCompiledStats(sProjectName, sTempFileName, Now, lModified, nHash, sVersion)

                TraceTiming(lStartTime, TL("Build (%1): succeeded", sProjectDisplayName))
                mfrmIDE.ShowBuildMessage(TL("Build (%1): succeeded.", sProjectDisplayName) & vbNewLine, True)
                sErrorLog += sErrorLocal

                goProcess.ProcessMajor = ""

                Return True

            Else
                mfrmIDE.ShowBuildMessage(sErrorLocal, True)
                sErrorLog += sErrorLocal
            End If

        Else
            mfrmIDE.ShowBuildMessage(sErrorLocal, True)
            sErrorLog += sErrorLocal
        End If

        goProcess.ProcessMajor = ""

        Return bSuccess

    End Function

    ''' <summary>
    ''' Decides whether a project must be rebuilt, checking in order: stored assembly version,
    ''' existence of the saved DLL, DLL write time against the newest source time, the global
    ''' snapshot (when linked), the SDK wrapper snapshot (when linked), and the stored source time
    ''' and hash. Any difference returns True; only a full match returns False. lNewModified,
    ''' nNewHash and sNewVersion are filled before any return, so callers always get the new values.
    ''' </summary>
    Friend Shared Function IsOutdatedDLL(ByVal sProjectName As String, ByVal bLinkToGlobal As Boolean, ByVal bLinkToSDK As Boolean, ByVal asPaths() As String, ByVal lKnownModified As Long, ByRef sSavedDll As String, ByRef lNewModified As Long, ByRef nNewHash As Integer, ByRef sNewVersion As String) As Boolean
        Dim sArray(asPaths.Length - 1) As String
        Dim lExistingModified As Long
        Dim lSavedGlobalHash As Long
        Dim lSavedGlobalModified As Long
        Dim lGlobalModified As Long
        Dim nGlobalHash As Integer
        Dim nOldHash As Integer
        Dim lOldModified As Long
        Dim sOldVersion As String
        Dim sExistingDll As String
        Dim lSDKModified As Long
        Dim lSavedSDKModified As Long
        Dim nSDKHash As Integer
        Dim nSavedSDKHash As Integer

        sSavedDll = ""
        ' try to grab the project source files modified date if we already know it
        If (lKnownModified > 0) Then
            lNewModified = lKnownModified
        Else
            lNewModified = GetLastModifiedDate(asPaths).Ticks
        End If

        ' Hashing a sorted copy means the same set of paths gives the same hash whatever order
        ' they were listed in, and the caller's array is left unsorted.
        asPaths.CopyTo(sArray, 0)
        Array.Sort(sArray)
        nNewHash = CalculateHash(sArray)

        sOldVersion = CIni.LoadStringFromIni(msStatsFile, sProjectName, "Version", "")
        sNewVersion = Assembly.GetExecutingAssembly.GetName.Version.ToString
        If Not (sNewVersion = sOldVersion) Then
            Return True
        End If


        ' sSavedDll is returned even when that file no longer exists, so the caller sees the path
        ' that was recorded.
        sExistingDll = CIni.LoadStringFromIni(msStatsFile, sProjectName, "Dll", "")
        sSavedDll = sExistingDll
        If Not File.Exists(sExistingDll) Then
            Return True
        End If

        ' and the dll modified date
        lExistingModified = File.GetLastWriteTime(sExistingDll).Ticks

        ' the dll is out of date if the existing source files are newer
        If lExistingModified < lNewModified Then
            ' Example: a script saved after the DLL was written has a larger Ticks value than the
            ' DLL's write time, so the DLL is outdated.
            Return True
        End If

        ' Did the global dll change?
        If bLinkToGlobal Then
            ' Compares the global section's current Modified and Hash with the copies saved in
            ' this project's section at its last build; a global rebuild from changed sources
            ' alters them and forces dependents to rebuild.
            lGlobalModified = ParseLong(CIni.LoadStringFromIni(msStatsFile, msGLOBAL, "Modified", "0"))
            lSavedGlobalModified = ParseLong(CIni.LoadStringFromIni(msStatsFile, sProjectName, "GlobalModified", "0"))
            If Not (lGlobalModified = lSavedGlobalModified) Then
                Return True
            End If


            nGlobalHash = ParseInteger(CIni.LoadStringFromIni(msStatsFile, msGLOBAL, "Hash", "0"))
            lSavedGlobalHash = ParseInteger(CIni.LoadStringFromIni(msStatsFile, sProjectName, "GlobalHash", "0"))
            If Not (nGlobalHash = lSavedGlobalHash) Then
                Return True
            End If

        End If

        'Compare sdkwrapper assembly
        If bLinkToSDK Then
            ' Same snapshot comparison against the 'SDKWrapper' section; CompileDLL always passes
            ' True for bLinkToSDK.
            lSDKModified = ParseLong(CIni.LoadStringFromIni(msStatsFile, "SDKWrapper", "Modified", "0"))
            lSavedSDKModified = ParseLong(CIni.LoadStringFromIni(msStatsFile, sProjectName, "SDKModified", "0"))
            If Not (lSDKModified = lSavedSDKModified) Then
                Return True
            End If

            nSDKHash = ParseInteger(CIni.LoadStringFromIni(msStatsFile, "SDKWrapper", "Hash", "0"))
            nSavedSDKHash = ParseInteger(CIni.LoadStringFromIni(msStatsFile, sProjectName, "SDKHash", "0"))
            If Not (nSDKHash = nSavedSDKHash) Then
                Return True
            End If
        End If

        lOldModified = ParseLong(CIni.LoadStringFromIni(msStatsFile, sProjectName, "Modified", "0"))
        nOldHash = ParseInteger(CIni.LoadStringFromIni(msStatsFile, sProjectName, "Hash", "0"))

        ' Example: stored Modified 638000 and Hash 42 with newly computed 638000 and 42 means the
        ' DLL is current; any other pair means rebuild.
        If (lNewModified = lOldModified) AndAlso (nNewHash = nOldHash) Then
            Return False
        End If

        Return True


    End Function

    ''' <summary>
    ''' Writes the project's section after a successful build: source date, hash, DLL path and
    ''' version, plus copies of the global and SDKWrapper sections' Modified and Hash as they stand
    ''' now. When the project is the global one, its own Modified and Hash are written first, so the
    ''' copies it stores match them.
    ''' </summary>
    Friend Shared Sub SetCompiledStats(ByVal sProjectName As String, ByVal sDll As String, ByVal dLastCompiled As Date, ByVal lLastModified As Long, _
    ByVal nHashcode As Integer, ByVal sVersion As String)
        Dim sGlobalModifiedDate As String
        Dim sGlobalHashCode As String


        CIni.SaveStringToIni(msStatsFile, sProjectName, "Modified", lLastModified.ToString)
        CIni.SaveStringToIni(msStatsFile, sProjectName, "Hash", nHashcode.ToString)
        CIni.SaveStringToIni(msStatsFile, sProjectName, "Dll", sDll)
        CIni.SaveStringToIni(msStatsFile, sProjectName, "Version", sVersion)
        sGlobalModifiedDate = CIni.LoadStringFromIni(msStatsFile, msGLOBAL, "Modified", "0")
        CIni.SaveStringToIni(msStatsFile, sProjectName, "GlobalModified", sGlobalModifiedDate)
        sGlobalHashCode = CIni.LoadStringFromIni(msStatsFile, msGLOBAL, "Hash", "0")
        CIni.SaveStringToIni(msStatsFile, sProjectName, "GlobalHash", sGlobalHashCode)
        sGlobalModifiedDate = CIni.LoadStringFromIni(msStatsFile, "SDKWrapper", "Modified", "0")
        CIni.SaveStringToIni(msStatsFile, sProjectName, "SDKModified", sGlobalModifiedDate)
        sGlobalHashCode = CIni.LoadStringFromIni(msStatsFile, "SDKWrapper", "Hash", "0")
        CIni.SaveStringToIni(msStatsFile, sProjectName, "SDKHash", sGlobalHashCode)
    End Sub

    ''' <summary>
    ''' Compares the running assembly's version with the one stored under '_General_'; a missing
    ''' stats file reads as '' and counts as changed.
    ''' </summary>
    Friend Shared Function VersionChanged() As Boolean
        Dim sNewVersion As String
        Dim sOldVersion As String

        sOldVersion = CIni.LoadStringFromIni(msStatsFile, "_General_", "Version", "")
        sNewVersion = Assembly.GetExecutingAssembly.GetName.Version.ToString

        Return Not (sNewVersion = sOldVersion)

    End Function

    Friend Shared Sub UpdateVersion()
        CIni.SaveStringToIni(msStatsFile, "_General_", "Version", _
                    Assembly.GetExecutingAssembly.GetName.Version.ToString)
    End Sub

    ''' <summary>
    ''' Parses each script into AppPath\VBA\Temp under its own file name and records its line map.
    ''' Files whose base name fails IsValidFileName are skipped, logged and listed once in a message
    ''' box. asParsedPaths is first sized for every input and finally cut to the nParsedPathCount
    ''' Temp paths that parsed; bHasAnyFailure is set if any file failed.
    ''' </summary>
    Private Sub ParseDLL(ByVal asPaths() As String, ByRef asParsedPaths() As String, _
            ByRef nParsedPathCount As Integer, ByRef sErrorLog As String, _
            ByRef bHasAnyFailure As Boolean)

        Dim nIndex As Integer
        Dim sScript As String
        Dim bFailure As Boolean
        Dim sParsedPerror As String
        Dim sParsedCode As String
        Dim sParsedPath As String
        Dim sInvalidFileNames As String
        Dim sParserFailled As String

        ReDim asParsedPaths(asPaths.Length - 1)
        For nIndex = 0 To asPaths.Length - 1

            sScript = CFile.Load(asPaths(nIndex))
            sParsedPath = Path.GetFileName(asPaths(nIndex))

            If IsValidFileName(Path.GetFileNameWithoutExtension(asPaths(nIndex))) Then

                ' bFailure carries only the current file's result: it is reset after a failure has
                ' been reported below.
                bFailure = bFailure Or _
                        Not ParseScriptSyraTo(sScript, asPaths(nIndex), sParsedCode, sParsedPerror, _
                            AddressOf Editor.TextEditorControl.IsValidKeyWord, _
                            AddressOf Editor.TextEditorControl.GetOriginalPrototype, _
                            AddressOf Editor.TextEditorControl.GetOtherName)
                ' Copies the parser's shared line table right after this file's parse, before the
                ' next file's parse replaces it.
                Dim oListingLine As SortedList = New SortedList(CLangParser.moSortedLineNumTable)

                Dim sFullParsedPath As String = AppPath & VBA_DIRECTORY & VBA_TEMPDIRECTORY & "\" & sParsedPath
                ' The Temp copy keeps the script's file name and extension, which is also the key
                ' stored in moHashNameLineTable and expected by AddRuntimeError.
                CFile.Save(sFullParsedPath, sParsedCode)

                'Link the hash table of specified file with realline-parseline.
                If moHashNameLineTable.ContainsKey(sParsedPath) Then
                    moHashNameLineTable(sParsedPath) = oListingLine
                Else
                    moHashNameLineTable.Add(sParsedPath, oListingLine)
                End If

                If bFailure Then

                    sParserFailled = FormParsingErrors(sParsedPerror, sParsedPath)
                    mfrmIDE.ShowBuildMessage(sParserFailled, True)
                    sErrorLog += sParserFailled
                    bFailure = False
                    bHasAnyFailure = True

                Else
                    asParsedPaths(nParsedPathCount) = sFullParsedPath
                    nParsedPathCount += 1
                End If
            Else
                sInvalidFileNames &= sParsedPath & "; "
                Log(asPaths(nIndex) & " is invalid script file name, so it is not compiled")
            End If
        Next nIndex

        ' Each name was appended with '; ', so the last two characters are cut, e.g. 'a b.txt;
        ' c-d.txt; ' becomes 'a b.txt; c-d.txt'.
        If sInvalidFileNames IsNot Nothing AndAlso sInvalidFileNames.Length > 2 Then

            sInvalidFileNames = sInvalidFileNames.Substring(0, sInvalidFileNames.Length - 2)

            MessageBox.Show(TL(String.Format("These files '{0}' have invalid file names and are not compiled", sInvalidFileNames)), "Files Not Compiled", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        ' With nothing parsed this gives an empty array with upper bound -1, not Nothing.
        ReDim Preserve asParsedPaths(nParsedPathCount - 1)

    End Sub

    Public Function IsNETConstant(ByVal sToken As String, ByRef oType As System.Type) As Boolean

        Dim sNativeStack As String = String.Empty

        Try

            oType = Nothing
            Return Editor.TextEditorControl.IsValidConstant(sToken, oType)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Function


    ''' <summary>
    ''' Takes the first editor signature of sFuncName with exactly nNumArgs parameters; overloads
    ''' with other counts are ignored, and False is returned when none fits.
    ''' </summary>
    Public Function GetArgType(ByVal sScriptPath As String, ByVal sFuncName As String, ByVal nNumArgs As Integer, ByRef aoArgTypes() As System.Type, ByRef oReturnType As System.Type) _
            As Boolean

        Dim sNativeStack As String = String.Empty
        Dim asForms() As Editor.CMethodSignature
        Dim nIndex As Integer

        Try

            If Not Editor.TextEditorControl.GetSignatures(sFuncName, asForms) Then
                Return False
            End If


            For nIndex = 0 To asForms.Length - 1
                If asForms(nIndex).ParamTypes.Length = nNumArgs Then
                    aoArgTypes = asForms(nIndex).ParamTypes
                    oReturnType = asForms(nIndex).ReturnType
                    Return True
                End If

            Next nIndex

            Return False

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try
    End Function

    Public Function IsOmniLanguageKeyword(ByVal sToken As String) As Boolean

        Dim sNativeStack As String = String.Empty
        Dim asForms() As Editor.CMethodSignature

        Try

            If Editor.TextEditorControl.GetSignatures(sToken, asForms) Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Function

    ''' <summary>
    ''' Answers argument and return types for a script function from file lookups alone: every
    ''' argument is Single and the result Single(), if the file is in the indicators folder or next
    ''' to the calling script. A named formula of that name returns Boolean() instead. If no file
    ''' matches, the arrays are emptied and False is returned.
    ''' </summary>
    Public Function GetVBAArgType(ByVal sScriptPath As String, ByVal sFuncName As String, ByVal nNumArgs As Integer, ByRef aoArgTypes() As System.Type, ByRef oReturnType As System.Type) _
            As Boolean

        Dim sNativeStack As String = String.Empty
        Dim sScriptFile As String

        Try

            ' Example: nNumArgs 2 gives {Single, Single}, and nNumArgs 0 gives an empty array.
            ReDim aoArgTypes(nNumArgs - 1)
            Dim i As Integer
            For i = 0 To nNumArgs - 1
                aoArgTypes(i) = GetType(Single)
            Next i

            oReturnType = GetType(Single())
            Dim sDir As String = AppPath & VBA_DIRECTORY

            'Search in regular VBA folder
            sScriptFile = sDir & GetScriptDirectory(enumVBAScriptType.enuIndicator, "") & "\" & sFuncName & VBA_EXTENSION
            If File.Exists(sScriptFile) Then
                Return True
            End If

            'Search in VBA Demo folder
            sScriptFile = Path.GetDirectoryName(sScriptPath) & "\" & sFuncName & VBA_EXTENSION
            If File.Exists(sScriptFile) Then
                Return True
            End If

            sScriptFile = sDir & GetScriptDirectory(enumVBAScriptType.enumNamedFormula, "") & "\" & sFuncName & VBA_EXTENSION
            If File.Exists(sScriptFile) Then
                oReturnType = GetType(Boolean())
                Return True
            End If

            ReDim aoArgTypes(-1)
            oReturnType = Nothing
            Return False

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try
    End Function

    Private Function FormParsingErrors(ByVal sPerror As String, _
            ByVal sFileName As String) As String

        Dim sReturnPerror As String = Nothing
        Dim asErrors() As String
        Dim nIndex As Integer
        Dim nIndexComma As Integer

        'Transform to single line each error.
        'Seperate them by "."
        asErrors = Split(sPerror, vbCrLf)
        If asErrors.Length <= 1 Then
            sReturnPerror = sPerror
            Return sReturnPerror
        End If

        For nIndex = 0 To asErrors.Length - 2
            sReturnPerror &= sERRORFILENAME & sERRORVALUESEP & " " & sFileName
            ' Lines that start with 'Line' (any case) need a comma after the number; 'Line: 5,
            ' ...' is accepted too because a leading colon is stripped, and other lines get only
            ' the file name part.
            If asErrors(nIndex).ToUpper.StartsWith("LINE") Then
                nIndexComma = asErrors(nIndex).IndexOf(",")
                Dim sLineNumber As String = asErrors(nIndex).Substring(0, nIndexComma).Trim
                sLineNumber = Right(sLineNumber, sLineNumber.Length - "line".Length).Trim
                If sLineNumber.StartsWith(":") Then
                    sLineNumber = Right(sLineNumber, sLineNumber.Length - 1)
                End If
                Dim sErrorNum As String = sERRORLINE & sERRORVALUESEP & " " & sLineNumber
                sReturnPerror &= sERRORITEMSEP & " " & sErrorNum
            End If
            sReturnPerror &= sERRORITEMSEP & " " & asErrors(nIndex).Trim & vbCrLf
        Next nIndex

        Return sReturnPerror
    End Function

    ''' <summary>
    ''' Lets every compile notification rebuild its delegates for the build type that just finished,
    ''' then calls DelegatesUpdated on script listeners by descending priority; compile
    ''' notifications run in Hashtable order, which is not fixed.
    ''' </summary>
    Public Sub UpdateDelegates(ByVal nCompileType As enuVBACompileProject)

        Dim sNativeStack As String = String.Empty

        Try
            goProcess.ProcessMajor = "Updating Delegates"
            For Each oNotify As ICompileNotification In mcolCompileNotification.Values
                oNotify.UpdateDelegate(nCompileType)
            Next
            goProcess.ProcessMajor = ""
            Dim oObject As IOTVBAScriptNotify
            For nPriority As enumNotifyPriority = enumNotifyPriority.enuCoreObjects To enumNotifyPriority.enuVeryLast Step -1
                For Each oObject In mcolNotify.Values
                    If oObject.VBAScriptNotifyPriority = nPriority Then
                        oObject.DelegatesUpdated(nCompileType)
                    End If
                Next oObject
            Next nPriority

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Sub

    ''' <summary>
    ''' Sends the type and ID of every script to each listener in one call, then a second full
    ''' priority pass calls VBAScriptChangedFinalCall, so every listener has seen the changes before
    ''' any gets the final call. Nothing is sent when no scripts exist.
    ''' </summary>
    Private Sub NotifyAllChanges()

        Dim asPaths() As String = GetScriptFiles(enumVBAScriptType.enuAll)
        Dim anVBAScriptType() As enumVBAScriptType
        Dim nIndex As Integer
        Dim asVBAScriptID() As String
        Dim oNotify As IOTVBAScriptNotify
        Dim nPriority As enumNotifyPriority

        If asPaths.Length <= 0 Then
            Exit Sub
        End If

        ' Parallel arrays: index i of both refers to asPaths(i); scripts whose type gets no ID,
        ' such as named formulas, appear with an empty string.
        ReDim anVBAScriptType(asPaths.Length - 1)
        ReDim asVBAScriptID(asPaths.Length - 1)
        For nIndex = 0 To asPaths.Length - 1
            anVBAScriptType(nIndex) = DetermineScriptType(asPaths(nIndex))
            asVBAScriptID(nIndex) = GetVBAProgID(asPaths(nIndex), anVBAScriptType(nIndex))
        Next nIndex

        For nPriority = enumNotifyPriority.enuCoreObjects To enumNotifyPriority.enuVeryLast Step -1
            For Each oNotify In mcolNotify.Values
                If oNotify.VBAScriptNotifyPriority = nPriority Then
                    oNotify.VBAScriptChanged(anVBAScriptType, asVBAScriptID)
                End If
            Next oNotify
        Next nPriority

        For nPriority = enumNotifyPriority.enuCoreObjects To enumNotifyPriority.enuVeryLast Step -1
            For Each oNotify In mcolNotify.Values
                If oNotify.VBAScriptNotifyPriority = nPriority Then
                    oNotify.VBAScriptChangedFinalCall()
                End If
            Next oNotify
        Next nPriority


    End Sub

    ''' <summary>
    ''' Registers or replaces a compiler under its namespace name, the same slot CompileDLL writes
    ''' to.
    ''' </summary>
    Friend Sub AddVBCompiler(ByVal oVBCompiler As CVBCompiler)
        mcolVBCompilers.Item(oVBCompiler.NameSpaceName) = oVBCompiler
    End Sub

    ''' <summary>
    ''' Runs CUtility.ReplaceFiles on the stop, indicator and MyProject script folders, each with
    ''' its own version key (StopsVersion, IndicatorsVersion, DemoVersion) in AppPath's OT.otd and a
    ''' translated notice; InitCompileGlobals calls it before any build so replaced scripts are
    ''' compiled.
    ''' </summary>
    Friend Shared Sub UpdateNirvanaScripts()
        Dim oUtility As CUtility = New CUtility

        'Copy Replaced Stop Scripts
        Dim sStartDir As String = AppPath & VBA_DIRECTORY & GetScriptDirectory(enumVBAScriptType.enuStop, "") & "\"
        oUtility.ReplaceFiles(sStartDir, "ReplacedScriptFiles", _
        ".txt", AppPath & "\\OT.otd", "INI", "StopsVersion", _
        TL("Nirvana has made some important improvements to the installed OmniLanguage Stops Scripts:"), _
        TL("Replaced Scripts"))

        'Copy Replaced Indicator Scripts
        sStartDir = AppPath & VBA_DIRECTORY & GetScriptDirectory(enumVBAScriptType.enuIndicator, "") & "\"
        oUtility.ReplaceFiles(sStartDir, "ReplacedScriptFiles", _
                ".txt", AppPath & "\\OT.otd", "INI", "IndicatorsVersion", _
                TL("Nirvana has made some important improvements to the installed OmniLanguage Indicators Scripts:"), _
                TL("Replaced Scripts"))

        'Copy Replaced MyProject folder
        sStartDir = AppPath & "\VBA\MyProject\"
        oUtility.ReplaceFiles(sStartDir, "ReplacedScriptFiles", _
                 ".txt", AppPath & "\\OT.otd", "INI", "DemoVersion", _
                TL("Nirvana has made some important improvements to the installed OmniLanguage MyProject Scripts:"), _
                TL("Replaced Scripts"))

    End Sub

#Region " VBA Script Name Helper Functions"
    ''' <summary>
    ''' Encodes the text with MakeValidUniqueVBAIdentifier, then passes the result through
    ''' CheckReservedFileName.
    ''' </summary>
    Public Shared Function MakeValidVBAFileName(ByVal sString As String) _
            As String

        Dim sNativeStack As String = String.Empty

        Try
            Return CheckReservedFileName(MakeValidUniqueVBAIdentifier(sString))

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try
    End Function

    ''' <summary>
    ''' Reversible encoding into an identifier: a leading '_' marks the encoded form, letters and
    ''' digits stay, '_' is doubled, and every other character becomes '_&lt;decimal code&gt;_'.
    ''' Example: 'My-List_1' gives '_My_45_List__1', which RestoreFromUniqueVBAIdentifier turns back
    ''' into 'My-List_1'.
    ''' </summary>
    Public Shared Function MakeValidUniqueVBAIdentifier(ByVal sString As String) _
            As String

        Dim sNativeStack As String = String.Empty
        Dim achChars() As Char
        Dim sValidName As String
        Dim nIndex As Integer

        Try
            achChars = sString.ToCharArray
            sValidName = "_"
            For nIndex = 0 To sString.Length - 1
                If Char.IsLetterOrDigit(achChars(nIndex)) Then
                    sValidName &= achChars(nIndex)
                ElseIf achChars(nIndex) = "_"c Then
                    sValidName &= "__"
                Else
                    sValidName &= "_" & (Convert.ToInt32(achChars(nIndex))).ToString() & "_"
                End If
            Next nIndex
            Return sValidName

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Function


    ''' <summary>
    ''' Decodes MakeValidUniqueVBAIdentifier output with a small state machine; text without the
    ''' leading '_' is returned as is, and an unexpected character in the plain or after-underscore
    ''' state returns the input unchanged. Tracing '_My_45_List__1': 'My' is copied, '_4' opens a
    ''' code, '5' extends it, '_' emits ChrW(45) '-', 'List' is copied, '__' emits '_', '1' is
    ''' copied, giving 'My-List_1'.
    ''' </summary>
    Public Shared Function RestoreFromUniqueVBAIdentifier(ByVal sString As String) _
            As String

        Dim sNativeStack As String = String.Empty
        Dim achChars() As Char
        Dim eCurState As enuVBAIdentifierState
        Dim nIndex As Integer
        Dim sCharCode As String = Nothing
        Dim sRestoredString As String

        Try

            If sString.Length = 0 Then
                Return ""
            End If

            'If the unique identifier doesn't start with
            ' underscore then it is an ordinary Omni script name.
            'Ignore a potential underscore errors in the original script name.
            If sString.Chars(0) <> "_"c Then
                Return sString
            End If

            achChars = sString.ToCharArray
            sRestoredString = ""
            eCurState = enuVBAIdentifierState.enuNone

            'Unique identifier has to start with a letter or underscore(Fixed#190)
            For nIndex = 1 To sString.Length - 1
                Select Case eCurState
                    Case enuVBAIdentifierState.enuNone
                        If Char.IsLetterOrDigit(achChars(nIndex)) Then
                            sRestoredString &= achChars(nIndex)
                        ElseIf achChars(nIndex) = "_"c Then
                            eCurState = enuVBAIdentifierState.enuUnderscore
                        Else
                            Return sString
                        End If

                    Case enuVBAIdentifierState.enuUnderscore
                        If achChars(nIndex) = "_"c Then
                            sRestoredString &= "_"
                            eCurState = enuVBAIdentifierState.enuNone
                        ElseIf Char.IsDigit(achChars(nIndex)) Then
                            sCharCode &= achChars(nIndex)
                            eCurState = enuVBAIdentifierState.enuCharCode
                        Else
                            Return sString
                        End If

                    ' Inside a code, characters that are neither digits nor '_' are skipped, and a
                    ' code still open at the end of the string is dropped.
                    Case enuVBAIdentifierState.enuCharCode
                        If achChars(nIndex) = "_"c Then
                            sRestoredString &= Strings.ChrW(Int32.Parse(sCharCode))
                            sCharCode = ""
                            eCurState = enuVBAIdentifierState.enuNone
                        ElseIf Char.IsDigit(achChars(nIndex)) Then
                            sCharCode &= achChars(nIndex)
                        End If

                    Case Else
                        'internal error
                        Return sString

                End Select
            Next nIndex

            Return sRestoredString

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Function


    ''' <summary>
    ''' True for a letter followed by letters, digits or '_' after trimming; \w also admits
    ''' non-ASCII letters, which IsValidFileName rejects.
    ''' </summary>
    Public Shared Function IsValidNETName(ByVal sName As String) _
            As Boolean

        Dim sNativeStack As String = String.Empty

        Try
            Dim oRegEx As Regex
            Dim sPattern As String = "^[a-zA-Z]\w*$"
            oRegEx = New Regex(sPattern, RegexOptions.IgnoreCase)
            Return oRegEx.IsMatch(sName.Trim())

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Function

    ''' <summary>
    ''' Rejects editor keywords, then allows only ASCII letters, digits and '_' with no leading
    ''' digit, e.g. 'RSI2' and '_X' pass while '2RSI' and 'My List' fail;
    ''' MakeValidUniqueVBAIdentifier output passes when all its letters are ASCII.
    ''' </summary>
    Public Shared Function IsValidFileName(ByVal sName As String) _
            As Boolean

        Dim sNativeStack As String = String.Empty

        Try
            If IsNirvanaKeyword(sName) Then
                Return False
            End If

            Dim oRegEx As New Regex("^[_a-z][a-z0-9_]*$", RegexOptions.IgnoreCase)
            Return oRegEx.IsMatch(sName.Trim())

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Function

    Public Shared Function IsNirvanaKeyword(ByVal sName As String) _
            As Boolean

        Dim sNativeStack As String = String.Empty

        Try
            If Editor.TextEditorControl.IsValidKeyWord(sName) Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Function


#End Region

#Region " VBA Script Name Helper Functions"
    ''' <summary>
    ''' Same as the two-argument overload with underscore doubling switched on.
    ''' </summary>
    Public Shared Function ScriptNameFix(ByVal sString As String) _
            As String

        Dim sNativeStack As String = String.Empty

        Try
            Return ScriptNameFix(sString, True)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Makes text usable as an identifier: optionally doubles each '_', then replaces every
    ''' character other than ASCII letters, digits and '_' with '_', then puts '_' before a leading
    ''' digit. Example with doubling: 'My_App 2' gives 'My__App_2', and '2nd' gives '_2nd'; Nothing
    ''' and '' are returned unchanged.
    ''' </summary>
    Public Shared Function ScriptNameFix(ByVal sString As String, ByVal bUnderscoreReplace As Boolean) _
            As String

        Dim sNativeStack As String = String.Empty

        Try

            If sString Is Nothing OrElse sString.Length = 0 Then
                Return sString
            End If

            If bUnderscoreReplace = True Then
                sString = sString.Replace("_", "__")
            End If

            'Also replace all foreign letters.
            sString = Regex.Replace(sString, "[^A-Z_0-9]{1}", "_", _
                                RegexOptions.IgnoreCase)

            'Existing file name can start with underscores.
            sString = Regex.Replace(sString, "^([0-9])", "_$&", _
                                RegexOptions.IgnoreCase)

            Return sString

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Function

    ''' <summary>
    ''' Builds one line per entry from TL templates: file type and name, then the line number and
    ''' description when asked, joined by '; ' and ended with CRLF; Nothing gives ''.
    ''' </summary>
    Public Shared Function ConvertErrorMsgIntoString(ByVal aoErrMsg() As VBAErrorMsg, _
            ByVal bShowLineNum As Boolean, _
            ByVal bShowDesc As Boolean, ByVal sFileType As String) As String

        Dim sNativeStack As String = String.Empty
        Dim sErrMsg As String
        Dim nIndex As Integer

        Try
            sErrMsg = ""
            If aoErrMsg Is Nothing Then
                Return ""
            End If

            For nIndex = 0 To aoErrMsg.Length - 1
                sErrMsg &= TL(" %1: %2", sFileType, aoErrMsg(nIndex).sName)
                If bShowLineNum Then
                    sErrMsg &= "; " & (TL(" Line Num : %1", aoErrMsg(nIndex).nLine))
                End If
                If bShowDesc Then
                    sErrMsg &= "; " & (TL(" Description: %1", aoErrMsg(nIndex).sDescription))
                End If
                sErrMsg &= vbCrLf
            Next nIndex

            Return sErrMsg

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Function
#End Region

#Region " Path values"
    ''' <summary>
    ''' Returns the shared goIDE instance, which Dispose sets to Nothing.
    ''' </summary>
    Public Shared Function GetInstance() As CIDE

        Dim sNativeStack As String = String.Empty

        Try
            Return goIDE

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Function

    ''' <summary>
    ''' Relative folder under AppPath\VBA for a script type. Strategy functions, lists, colour
    ''' charts and trade plans include sProject; with an empty project, colour charts and trade
    ''' plans give their root folder while strategy types give '\Strategies\\Float' or
    ''' '\Strategies\\Boolean'. Unknown types give '\'.
    ''' </summary>
    Public Shared Function GetScriptDirectory(ByVal nScriptType As enumVBAScriptType, ByVal sProject As String) As String

        Dim sNativeStack As String = String.Empty

        Try

            Select Case nScriptType
                Case enumVBAScriptType.enuIndicator
                    Return "\Indicators"
                Case enumVBAScriptType.enuSystem
                    Return "\Systems"
                Case enumVBAScriptType.enuStop
                    Return "\Stops"
                Case enumVBAScriptType.enumNamedFormula
                    Return "\NamedFormulas"
                Case enumVBAScriptType.enuFloatFunc
                    Return "\Strategies\" & sProject & "\Float"
                Case enumVBAScriptType.enuBooleanFunc, enumVBAScriptType.enuFilterFunc
                    Return "\Strategies\" & sProject & "\Boolean"
                Case enumVBAScriptType.enuSymbolList
                    Return "\Lists\" & sProject
                Case enumVBAScriptType.enuMeasurement
                    Return "\Measurements"
                Case enumVBAScriptType.enuOmniPilot
                    Return "\OmniPilot"
                Case enumVBAScriptType.enuColorChartFunc
                    Return VBA_COLORCHARTS & CStr(IIf(sProject = "", "", "\" & sProject))
                Case enumVBAScriptType.enuTradePlan
                    Return VBA_TRADEPLANS & CStr(IIf(sProject = "", "", "\" & sProject))
                Case enumVBAScriptType.Formula
                    Return "\Formulas"
                Case enumVBAScriptType.Condition
                    Return "\Conditions"
                Case enumVBAScriptType.Command
                    Return "\Commands"
                Case Else
                    Return "\"
            End Select

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Function


    ''' <summary>
    ''' Directive text that DetermineScriptType looks for at a line start and that ParseScript
    ''' strips from the script; types without a directive get '', which the content check skips.
    ''' </summary>
    Public Shared Function GetScriptDirective(ByVal nScriptType As enumVBAScriptType) _
            As String

        Dim sNativeStack As String = String.Empty

        Try
            Select Case nScriptType
                Case enumVBAScriptType.enuIndicator
                    Return "#Indicator"
                Case enumVBAScriptType.enuSystem
                    Return "#System"
                Case enumVBAScriptType.enuStop
                    Return "#Stop"
                Case enumVBAScriptType.enumNamedFormula
                    Return "#NamedFormula"
                Case enumVBAScriptType.enuFloatFunc
                    Return "#Float"
                Case enumVBAScriptType.enuBooleanFunc
                    Return "#Boolean"
                Case enumVBAScriptType.enuFilterFunc
                    Return "#Filter"
                Case enumVBAScriptType.enuColorChartFunc
                    Return "#ColorCharts"
                Case enumVBAScriptType.enuTradePlan
                    Return "#TradePlans"
                Case enumVBAScriptType.enuSymbolList
                    Return "#TechnicalFormula"
                Case enumVBAScriptType.enuMeasurement
                    Return "#Measurement"
                Case enumVBAScriptType.enuOmniPilot
                    Return "#OmniPilot"
                Case Else
                    Return ""
            End Select

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Function


    ''' <summary>
    ''' Classifies a .txt or .vb file; other extensions give enuNone. First by location, for each
    ''' type from enuIndicator through enuMeasurement: the parent folder equals the type folder
    ''' (e.g. '\Indicators'), or the full folder equals the VBA root plus the type folder built from
    ''' the parent name (VBA\Lists\L1) or the grandparent name (VBA\Strategies\S1\Float). Files in
    ''' Temp give enuNone. Otherwise the first type whose directive starts a line, optionally after
    ''' an apostrophe, wins.
    ''' </summary>
    Public Shared Function DetermineScriptType(ByVal sPath As String) _
            As enumVBAScriptType

        Dim sNativeStack As String = String.Empty
        Dim nScriptType As enumVBAScriptType
        Dim sDirective As String
        Dim sDirectory As String
        Dim sScript As String
        Dim sName As String

        Try
            If StrComp(Path.GetExtension(sPath), VBA_EXTENSION, CompareMethod.Text) <> 0 AndAlso _
                    StrComp(Path.GetExtension(sPath), VBNET_EXTENSION, CompareMethod.Text) <> 0 Then
                Return enumVBAScriptType.enuNone
            End If

            ' Slashes are normalised to backslashes so forward-slash paths still compare equal;
            ' all comparisons here ignore case.
            Dim sDirectory1 As String = (AppPath & VBA_DIRECTORY).Replace("/", "\")
            sDirectory = Path.GetFileName(Path.GetDirectoryName(sPath))

            sName = Path.GetFileName(Path.GetDirectoryName(Path.GetDirectoryName(sPath)))

            'First try folder check, if fails content check
            For nScriptType = enumVBAScriptType.enuIndicator To enumVBAScriptType.enuMeasurement
                If StrComp(("\" & sDirectory), GetScriptDirectory(nScriptType, ""), CompareMethod.Text) = 0 OrElse StrComp(Path.GetDirectoryName(sPath).Replace("/", "\"), sDirectory1 & GetScriptDirectory(nScriptType, sDirectory), CompareMethod.Text) = 0 OrElse StrComp(Path.GetDirectoryName(sPath).Replace("/", "\"), sDirectory1 & GetScriptDirectory(nScriptType, sName), CompareMethod.Text) = 0 Then
                    Return nScriptType
                End If
            Next

            If StrComp(Path.GetDirectoryName(sPath).Replace("/", "\"), sDirectory1 & VBA_TEMPDIRECTORY, CompareMethod.Text) = 0 Then
                Return enumVBAScriptType.enuNone
            End If

            'Content check
            sScript = CFile.Load(sPath)
            For nScriptType = enumVBAScriptType.enuIndicator To enumVBAScriptType.enuMeasurement
                sDirective = GetScriptDirective(nScriptType)
                If sDirective.Length > 0 Then
                    If Regex.IsMatch(sScript, "^\s*" & sDirective, _
                            RegexOptions.Multiline Or RegexOptions.IgnoreCase) OrElse _
                            Regex.IsMatch(sScript, "^\s*'" & sDirective, _
                            RegexOptions.Multiline Or RegexOptions.IgnoreCase) Then
                        Return nScriptType
                    End If
                End If
            Next nScriptType

            'I haven't found a VBA ScriptType for this file.
            AlbeTix.modOTError.Log("No VBA script type defined for: '" & sPath & "'. This file will be ignored")
            Return enumVBAScriptType.enuNone

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Function

    ''' <summary>
    ''' Finds the script file for a function name: first &lt;name&gt;.txt or .vb in sDirectory, then
    ''' in each global type folder under the VBA root found inside sDirectory, and classifies the
    ''' first match.
    ''' </summary>
    Public Shared Function DetermineScriptTypeFromFunctionName(ByVal sFunctionName As String, ByVal sDirectory As String) As enumVBAScriptType

        Dim sNativeStack As String = String.Empty
        Dim sPath As String

        Try

            sPath = sDirectory & "\" & sFunctionName & VBA_EXTENSION
            If File.Exists(sPath) Then
                Return DetermineScriptType(sPath)
            End If

            sPath = sDirectory & "\" & sFunctionName & VBNET_EXTENSION
            If File.Exists(sPath) Then
                Return DetermineScriptType(sPath)
            End If

            'Get main directory
            Dim nIndex As Integer = InStr(sDirectory, VBA_DIRECTORY & "\", CompareMethod.Text) - 1
            Dim sFunctionTypeFolder As String = sDirectory.Substring(0, nIndex + VBA_DIRECTORY.Length)

            For nScriptType As enumVBAScriptType = enumVBAScriptType.enuIndicator To enumVBAScriptType.enuMeasurement
                sPath = sFunctionTypeFolder & GetScriptDirectory(nScriptType, "") & "\" & sFunctionName & VBA_EXTENSION
                If File.Exists(sPath) Then
                    Return DetermineScriptType(sPath)
                End If

                sPath = sFunctionTypeFolder & GetScriptDirectory(nScriptType, "") & "\" & sFunctionName & VBNET_EXTENSION
                If File.Exists(sPath) Then
                    Return DetermineScriptType(sPath)
                End If
            Next nScriptType

            Return enumVBAScriptType.enuNone

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Function

    Public Shared Function GetVBAProgID(ByVal sPath As String) As String

        Dim sNativeStack As String = String.Empty

        Try
            Return GetVBAProgID(sPath, DetermineScriptType(sPath))

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Function


    ''' <summary>
    ''' Only indicators, systems, stops, filter functions and measurements get an ID, the prefix
    ''' plus the base file name, e.g. 'VBAStop.Trail' for ...\Stops\Trail.txt; every other type
    ''' gives ''.
    ''' </summary>
    Public Shared Function GetVBAProgID(ByVal sPath As String, ByVal nType As enumVBAScriptType) _
            As String

        Dim sNativeStack As String = String.Empty

        Try
            If nType = enumVBAScriptType.enuNone Then
                Return ""
            ElseIf nType = enumVBAScriptType.enuIndicator Then
                Return VBAINDICATORID & System.IO.Path.GetFileNameWithoutExtension(sPath)
            ElseIf nType = enumVBAScriptType.enuSystem Then
                Return VBASYSTEMID & System.IO.Path.GetFileNameWithoutExtension(sPath)
            ElseIf nType = enumVBAScriptType.enuStop Then
                Return VBASTOPID & System.IO.Path.GetFileNameWithoutExtension(sPath)
            ElseIf nType = enumVBAScriptType.enuFilterFunc Then
                Return VBAFILTERID & System.IO.Path.GetFileNameWithoutExtension(sPath)
            ElseIf nType = enumVBAScriptType.enuMeasurement Then
                Return VBAMEASUREMENTID & System.IO.Path.GetFileNameWithoutExtension(sPath)
            ElseIf nType = enumVBAScriptType.enumNamedFormula Then
                Return ""
            ElseIf nType = enumVBAScriptType.enuSymbolList Then
                Return ""
            ElseIf nType = enumVBAScriptType.enuFloatFunc Then
                Return ""
            ElseIf nType = enumVBAScriptType.enuBooleanFunc Then
                Return ""
            ElseIf nType = enumVBAScriptType.enuColorChartFunc Then
                Return ""
            ElseIf nType = enumVBAScriptType.enuOmniPilot Then
                Return ""
            ElseIf nType = enumVBAScriptType.enuNone Then
                Return ""
            ElseIf nType = enumVBAScriptType.enuAll Then
                Return ""
            Else
                Return ""
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Function

#End Region

#Region " DLL File Helper Functions"
    ''' <summary>
    ''' A single type is delegated to GetScriptFilesForSpecificType, limited to global type folders
    ''' for one type only. For enuAll it gathers .txt and .vb files directly inside every top-level
    ''' VBA folder except Temp, then appends list scripts and strategy scripts from their project
    ''' subfolders.
    ''' </summary>
    Public Shared Function GetScriptFiles(ByVal nType As enumVBAScriptType) As String()

        Dim sNativeStack As String = String.Empty
        Dim asScripts() As String
        Dim asDirs() As String
        Dim asFiles() As String
        Dim nIndex As Integer
        Dim nTotal As Integer

        Try
            'First get the plain scripts
            If nType <> enumVBAScriptType.enuAll Then
                Dim bGlobalOnly As Boolean = (nType = enumVBAScriptType.enuOmniPilot)
                Return GetScriptFilesForSpecificType(nType, bGlobalOnly)
            End If

            ReDim asScripts(-1)
            If Not Directory.Exists(AppPath & VBA_DIRECTORY) Then
                Return asScripts
            End If

            asDirs = Directory.GetDirectories(AppPath & VBA_DIRECTORY)
            For nIndex = 0 To asDirs.Length - 1
                If StrComp(asDirs(nIndex).Replace("/", "\"), (AppPath & VBA_DIRECTORY & VBA_TEMPDIRECTORY).Replace("/", "\"), CompareMethod.Text) = 0 Then
                    Continue For
                End If
                asFiles = GetScriptFiles(asDirs(nIndex), True)
                ' The array grows by this folder's file count before copying, while nTotal tracks
                ' how many slots are filled.
                ReDim Preserve asScripts(nTotal + asFiles.Length - 1)
                Dim nSubIndex As Integer
                For nSubIndex = 0 To asFiles.Length - 1
                    asScripts(nTotal) = asFiles(nSubIndex)
                    nTotal += 1
                Next nSubIndex
            Next nIndex

            'Then add the enuList scripts
            asFiles = GetScriptFilesForProject(enuVBACompileProject.enuAllLists, "")
            ReDim Preserve asScripts(nTotal + asFiles.Length - 1)
            Array.Copy(asFiles, 0, asScripts, nTotal, asFiles.Length)
            nTotal += asFiles.Length

            'Then add the strategy scripts
            asFiles = GetScriptFilesForProject(enuVBACompileProject.enuAllStrategies, "")
            ReDim Preserve asScripts(nTotal + asFiles.Length - 1)
            Array.Copy(asFiles, 0, asScripts, nTotal, asFiles.Length)
            nTotal += asFiles.Length


            ReDim Preserve asScripts(nTotal - 1)

            Return asScripts

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Function

    ''' <summary>
    ''' Joins indicator, system, stop and named-formula scripts from the global type folders, in
    ''' that order; each ReDim grows the array and CopyTo fills the new tail.
    ''' </summary>
    Private Shared Function GetScriptFilesGlobal() As String()

        Dim asScripts(-1) As String
        Dim asSomeScripts As String()

        asSomeScripts = GetScriptFilesForSpecificType(enumVBAScriptType.enuIndicator, True)
        ReDim Preserve asScripts(asScripts.Length + asSomeScripts.Length - 1)
        asSomeScripts.CopyTo(asScripts, asScripts.Length - asSomeScripts.Length)

        asSomeScripts = GetScriptFilesForSpecificType(enumVBAScriptType.enuSystem, True)
        ReDim Preserve asScripts(asScripts.Length + asSomeScripts.Length - 1)
        asSomeScripts.CopyTo(asScripts, asScripts.Length - asSomeScripts.Length)

        asSomeScripts = GetScriptFilesForSpecificType(enumVBAScriptType.enuStop, True)
        ReDim Preserve asScripts(asScripts.Length + asSomeScripts.Length - 1)
        asSomeScripts.CopyTo(asScripts, asScripts.Length - asSomeScripts.Length)

        asSomeScripts = GetScriptFilesForSpecificType(enumVBAScriptType.enumNamedFormula, True)
        ReDim Preserve asScripts(asScripts.Length + asSomeScripts.Length - 1)
        asSomeScripts.CopyTo(asScripts, asScripts.Length - asSomeScripts.Length)

        Return asScripts

    End Function

    ''' <summary>
    ''' Scans every top-level VBA folder, or only the global type folders, and keeps the files
    ''' DetermineScriptType assigns to nScriptType, which may read each file. Project-scoped types
    ''' and enuAll return Nothing, so callers must handle Nothing as well as an empty array.
    ''' </summary>
    Private Shared Function GetScriptFilesForSpecificType(ByVal nScriptType As enumVBAScriptType, ByVal bGlobalOnly As Boolean) As String()

        Dim asScripts() As String
        Dim nIndex As Integer
        Dim nDirIndex As Integer
        Dim nCount As Integer
        Dim sCurFile As String
        Dim asDirs() As String
        Dim asFiles() As String

        If nScriptType = enumVBAScriptType.enuAll Or nScriptType = enumVBAScriptType.enuBooleanFunc Or nScriptType = enumVBAScriptType.enuFloatFunc Or nScriptType = enumVBAScriptType.enuSymbolList Or nScriptType = enumVBAScriptType.enuColorChartFunc Or nScriptType = enumVBAScriptType.enuTradePlan Then
            Return Nothing
        End If

        If Directory.Exists(AppPath & VBA_DIRECTORY) Then
            asDirs = Directory.GetDirectories(AppPath & VBA_DIRECTORY)
            For nDirIndex = 0 To asDirs.Length - 1
                If bGlobalOnly AndAlso Not IsGlobalDirectory(asDirs(nDirIndex)) Then
                    Continue For
                End If
                asFiles = GetScriptFiles(asDirs(nDirIndex), True)
                ' The array grows by each folder's full file count and is cut to the matches at
                ' the end, e.g. 5 files with 2 matches end as 2 entries.
                ReDim Preserve asScripts(nCount + asFiles.Length - 1)
                For nIndex = 0 To asFiles.Length - 1
                    sCurFile = asFiles(nIndex)
                    If DetermineScriptType(sCurFile) = nScriptType Then
                        asScripts(nCount) = sCurFile
                        nCount += 1
                    End If
                Next nIndex
            Next nDirIndex
        End If

        ReDim Preserve asScripts(nCount - 1)
        Return asScripts

    End Function

    ' Return a list of paths to the script files in the given directory.

    Private Shared Function GetScriptFiles(ByVal sDirectory As String, ByVal bIncludeVBNetFiles As Boolean) _
            As String()

        ' .txt files come before .vb files in the result.
        ' The extension is compared without case (DordaZa writes list formulas as .TXT), also where file names keep case.
        Dim asfiles() As String = Array.FindAll(Directory.GetFiles(sDirectory), Function(sFile) StrComp(Path.GetExtension(sFile), VBA_EXTENSION, CompareMethod.Text) = 0)
        ' .vb files come from a plain search pattern and are appended after the .txt entries.
        If bIncludeVBNetFiles Then
            Dim asfiles2() As String = Directory.GetFiles(sDirectory, "*" & VBNET_EXTENSION)
            ReDim Preserve asfiles(asfiles.Length + asfiles2.Length - 1)
            Array.Copy(asfiles2, 0, asfiles, asfiles.Length - asfiles2.Length, asfiles2.Length)
        End If

        Return asfiles

    End Function

    ''' <summary>
    ''' Lists script files for a build type. Lists, colour charts and trade plans read only .txt
    ''' from their project folder, user projects also read .vb, strategies read their Boolean then
    ''' Float subfolders, and group types concatenate one call per subfolder. A missing folder or
    ''' enuAll gives an empty array; the global type gives the four global script kinds.
    ''' </summary>
    Public Shared Function GetScriptFilesForProject(ByVal nCompileType As enuVBACompileProject, ByVal sProject As String) As String()

        Dim sNativeStack As String = String.Empty
        Dim asDirs() As String
        Dim asProjects() As String
        Dim asTempProjects() As String
        Dim nIndex As Integer
        Dim nScriptCount As Integer
        Dim sPath As String

        Try
            ReDim asProjects(-1)
            ReDim asTempProjects(-1)

            If (nCompileType = enuVBACompileProject.enuAll) Then
                Return asProjects
            Else
                Select Case nCompileType
                    Case enuVBACompileProject.enuGlobal
                        Return GetScriptFilesGlobal()
                    Case enuVBACompileProject.enuOmniPilot
                        Return GetScriptFilesForSpecificType(enumVBAScriptType.enuOmniPilot, True)

                    Case enuVBACompileProject.enuAllLists
                        If Directory.Exists(AppPath & VBA_DIRECTORY & VBA_LISTS) Then
                            asDirs = Directory.GetDirectories(AppPath & VBA_DIRECTORY & VBA_LISTS)
                            For nIndex = 0 To asDirs.Length - 1
                                asTempProjects = GetScriptFilesForProject(enuVBACompileProject.enuList, Path.GetFileNameWithoutExtension(asDirs(nIndex)))
                                ReDim Preserve asProjects(asProjects.Length + asTempProjects.Length - 1)
                                Array.Copy(asTempProjects, 0, asProjects, asProjects.Length - asTempProjects.Length, asTempProjects.Length)
                            Next nIndex
                        End If

                    Case enuVBACompileProject.enuList
                        sPath = AppPath & VBA_DIRECTORY & VBA_LISTS & "\" & sProject
                        If Directory.Exists(sPath) Then
                            Return GetScriptFiles(sPath, False)
                        End If

                    Case enuVBACompileProject.enuColorChart
                        sPath = AppPath & VBA_DIRECTORY & VBA_COLORCHARTS & "\" & sProject
                        If Directory.Exists(sPath) Then
                            Return GetScriptFiles(sPath, False)
                        End If

                    Case enuVBACompileProject.enuTradePlan
                        sPath = AppPath & VBA_DIRECTORY & VBA_TRADEPLANS & "\" & sProject
                        If Directory.Exists(sPath) Then
                            Return GetScriptFiles(sPath, False)
                        End If

                    Case enuVBACompileProject.enuProject
                        sPath = AppPath & VBA_DIRECTORY & "\" & sProject
                        If Directory.Exists(sPath) Then
                            Return GetScriptFiles(sPath, True)
                        End If

                    Case enuVBACompileProject.enuAllStrategies
                        If Directory.Exists(AppPath & VBA_DIRECTORY & VBA_STRATEGIES) Then
                            asDirs = Directory.GetDirectories(AppPath & VBA_DIRECTORY & VBA_STRATEGIES)
                            For nIndex = 0 To asDirs.Length - 1
                                asTempProjects = GetScriptFilesForProject(enuVBACompileProject.enuDev, Path.GetFileNameWithoutExtension(asDirs(nIndex)))
                                ReDim Preserve asProjects(asProjects.Length + asTempProjects.Length - 1)
                                Array.Copy(asTempProjects, 0, asProjects, asProjects.Length - asTempProjects.Length, asTempProjects.Length)
                            Next nIndex
                        End If

                    Case enuVBACompileProject.enuDev
                        sPath = AppPath & VBA_DIRECTORY & VBA_STRATEGIES & "\" & sProject
                        ' Boolean scripts come first, then Float; either subfolder may be missing,
                        ' and the other is still listed.
                        If Directory.Exists(sPath & "\Boolean") Then
                            asProjects = GetScriptFiles(sPath & "\Boolean", False)
                        End If
                        If Directory.Exists(sPath & "\Float") Then
                            asTempProjects = GetScriptFiles(sPath & "\Float", False)
                        End If

                        nScriptCount = asProjects.Length
                        ReDim Preserve asProjects(asProjects.Length + asTempProjects.Length - 1)
                        Array.Copy(asTempProjects, 0, asProjects, nScriptCount, asTempProjects.Length)

                    Case enuVBACompileProject.enuAll
                        Return asProjects
                    Case enuVBACompileProject.enuEditorOnly
                        Return asProjects
                    Case Else
                        Return asProjects

                End Select

                Return asProjects

            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Function

    ''' <summary>
    ''' A folder is global only if it equals the VBA root plus a type folder computed with an empty
    ''' project name, e.g. AppPath\VBA\Indicators; case and slash style are ignored.
    ''' </summary>
    Friend Shared Function IsGlobalDirectory(ByVal sDirectory As String) As Boolean

        Dim sRoot As String = AppPath & VBA_DIRECTORY
        For nScriptType As enumVBAScriptType = enumVBAScriptType.enuIndicator To enumVBAScriptType.enuMeasurement
            If StrComp(sDirectory.Replace("/", "\"), (sRoot & GetScriptDirectory(nScriptType, "")).Replace("/", "\"), CompareMethod.Text) = 0 Then
                Return True
            End If
        Next nScriptType

        Return False

    End Function

    ''' <summary>
    ''' Folders that enuAllProjects must not build as user projects: the global type folders, Temp,
    ''' Strategies and Lists.
    ''' </summary>
    Private Shared Function IsReservedDirectory(ByVal sDirectory As String) As Boolean
        Dim sRoot As String = AppPath & VBA_DIRECTORY

        For nScriptType As enumVBAScriptType = enumVBAScriptType.enuIndicator To enumVBAScriptType.enuMeasurement
            If StrComp(sDirectory.Replace("/", "\"), (sRoot & GetScriptDirectory(nScriptType, "")).Replace("/", "\"), CompareMethod.Text) = 0 Then
                Return True
            End If
        Next nScriptType

        If StrComp(sDirectory.Replace("/", "\"), (AppPath & VBA_DIRECTORY & VBA_TEMPDIRECTORY).Replace("/", "\"), CompareMethod.Text) = 0 Then
            Return True
        End If
        If StrComp(sDirectory.Replace("/", "\"), (sRoot & VBA_STRATEGIES).Replace("/", "\"), CompareMethod.Text) = 0 Then
            Return True
        End If
        If StrComp(sDirectory.Replace("/", "\"), (sRoot & VBA_LISTS).Replace("/", "\"), CompareMethod.Text) = 0 Then
            Return True
        End If

        Return False

    End Function


    ''' <summary>
    ''' Deletes .dll, .pdb and .txt files directly inside sPath, and first the stats file when
    ''' asked, which makes every project outdated afterwards.
    ''' </summary>
    Public Shared Sub DeleteAllVBAFiles(ByVal sPath As String, ByVal bDeletteStatsFile As Boolean)

        Dim sNativeStack As String = String.Empty

        Try

            If bDeletteStatsFile AndAlso File.Exists(msStatsFile) Then
                File.Delete(msStatsFile)
            End If

            DeleteAllFilesWithExtension(sPath, ".dll")
            DeleteAllFilesWithExtension(sPath, ".pdb")
            DeleteAllFilesWithExtension(sPath, VBA_EXTENSION)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Sub

    ''' <summary>
    ''' The extension is checked again because a three-character search pattern such as '*.dll' also
    ''' matches longer extensions that begin with it; files refused with UnauthorizedAccessException
    ''' are left in place, and other errors reach the caller.
    ''' </summary>
    Private Shared Sub DeleteAllFilesWithExtension(ByVal sPath As String, ByVal sExtension As String)

        Dim dirInfo As New DirectoryInfo(sPath)
        Dim vFiles() As FileInfo = dirInfo.GetFiles("*" & sExtension)
        For nIndex As Integer = 0 To vFiles.Length - 1
            If StrComp(Path.GetExtension(vFiles(nIndex).FullName), sExtension, CompareMethod.Text) = 0 Then
                Try
                    vFiles(nIndex).Delete()
                Catch ex As UnauthorizedAccessException
                End Try
            End If
        Next nIndex

    End Sub

    ''' <summary>
    ''' Returns a free path sPath\&lt;name without spaces&gt;&lt;counter&gt;&lt;extension&gt;. The
    ''' counter is a Static shared by all calls in the process and only grows, so each call gets a
    ''' higher number than the one before. Example: 'tmpVBAApp_My Proj', counter 3 and '.dll' try
    ''' 'tmpVBAApp_MyProj3.dll', then 4 if that file exists; sProjectName returns
    ''' 'tmpVBAApp_MyProj'.
    ''' </summary>
    Public Shared Function VBATempFileName(ByVal sPath As String, ByVal sFileName As String, _
            ByVal sExtension As String, ByRef sProjectName As String) _
            As String

        Dim sNativeStack As String = String.Empty

        Try
            Static Bid As Integer = 1

            sProjectName = Replace(sFileName, " ", "")

            If Not sPath.EndsWith("\") Then
                sPath &= "\"
            End If

            Dim sFullFile As String
            Do
                sFullFile = sProjectName & Bid.ToString & sExtension
                Bid += 1
            Loop While File.Exists(sPath & sFullFile)

            Return sPath & sFullFile

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Function

    ''' <summary>
    ''' Spaceless name prefix shared by every temp file of a project, matching the names
    ''' VBATempFileName builds.
    ''' </summary>
    Private Shared Function VBATempFileNameRoot(ByVal sFileName As String) _
            As String

        Return Replace(sFileName, " ", "")

    End Function

#End Region

#Region "Parsing and Wrapper Helper Functions"
    ''' <summary>
    ''' Prepares the parser for one script procedure. The prologue (declaration, NumRec and the
    ''' Open/High/Low/Close/Volume arrays from SymbolData, or from oDp for tests, cut to NumRec)
    ''' goes into FunctName and the closing text into ReturnType. With bPushPop the body is wrapped
    ''' so PushPlotFlag runs first and PopPlotFlag runs in Finally even if the script throws.
    ''' </summary>
    Friend Shared Sub InitializeParser(ByVal oParser As CLangParser, _
                            ByVal bFunction As Boolean, ByVal sProcDeclaration As String, _
                            ByVal sFuncName As String, ByVal bPushPop As Boolean, _
                            ByVal bUseTestDp As Boolean)

        Dim ShortCutKey As New SortedList
        Dim sDPName As String
        Dim sEnd As String
        Dim sCode As String

        If bUseTestDp Then
            sDPName = "oDp"
        Else
            sDPName = "SymbolData"
        End If

        sCode = sProcDeclaration & _
            vbCrLf & _
            "        Dim NumRec      As Integer = " & sDPName & ".NumRec" & _
            vbCrLf & _
            "        Dim Open()" & vbTab & "    As Single = " & sDPName & ".ArrOpen" & _
            vbCrLf & _
            "        Dim High()" & vbTab & "    As Single = " & sDPName & ".ArrHigh" & _
            vbCrLf & _
            "        Dim Low()" & vbTab & "    As Single = " & sDPName & ".ArrLow" & _
            vbCrLf & _
            "        Dim Close()" & vbTab & "    As Single = " & sDPName & ".ArrClose" & _
            vbCrLf & _
            "        Dim Volume()    As Single = " & sDPName & ".ArrVolume" & _
            vbCrLf & vbCrLf & _
            "        ' In certain cases the arrays are bigger than actual number of records. Resize them so they are correct." & _
            vbCrLf & _
            "        If NumRec < Close.Length Then" & _
            vbCrLf & _
            "            ReDim Preserve Open(NumRec-1)" & _
            vbCrLf & _
            "            ReDim Preserve High(NumRec-1)" & _
            vbCrLf & _
            "            ReDim Preserve Low(NumRec-1)" & _
            vbCrLf & _
            "            ReDim Preserve Close(NumRec-1)" & _
            vbCrLf & _
            "            ReDim Preserve Volume(NumRec-1)" & _
            vbCrLf & _
            "        End If" & _
            vbCrLf & vbCrLf

        If bPushPop Then
            sCode &= "        PushPlotFlag(_bPlotFlag)" & vbCrLf & _
                    "        Try " & vbCrLf
        End If

        ' Pairs handed to the parser as KeyReplacePair, e.g. 'Signal' with 'Signal.Type(Bar)'.
        ShortCutKey.Add("Signal", "Signal.Type(Bar)")
        ShortCutKey.Add("ExitLevel", "Signal.ExitLevel(Bar)")
        ShortCutKey.Add("ProfitLevel", "Signal.ProfitLevel(Bar)")


        oParser.FunctPrototypeOnly = sProcDeclaration
        oParser.InitGlobalVariablesNames("Open", "Close", "High", "Low", _
            "Volume", "Bar", "NumRec", sFuncName)
        oParser.KeyReplacePair = ShortCutKey

        oParser.OTObjects = {"Debug", "Trace"}

        If bFunction Then
            sEnd = "End Function"

        Else
            sEnd = "End Sub"
        End If

        If bPushPop Then
            sEnd = "     Finally " & vbCrLf & _
                    "         PopPlotFlag() " & vbCrLf & _
                    "     End Try" & vbCrLf & _
                    sEnd
        End If

        oParser.FunctName = sCode
        oParser.ReturnType = sEnd

    End Sub

    ''' <summary>
    ''' Turns a script into a VB module. A script with a line starting '#NATIVE is returned
    ''' unchanged. Otherwise GetProcInfo supplies the declaration for the script type, the directive
    ''' is removed, a typed wrapper is added for parameterised types, and PreProcess output is
    ''' wrapped in 'Public Module _mod&lt;name&gt;' and 'End Module'. The generated header itself
    ''' starts with '#NATIVE, so parsing the output again leaves it as is.
    ''' </summary>
    Friend Shared Function ParseScript(ByVal sScript As String, ByVal sPath As String, _
            ByRef sCode As String, ByRef sError As String, _
            ByVal delIsValidKeyword As DelegateIsValidKeyword, _
            ByVal delGetOriPrototype As DelegateGetOriFunctionPrototype, _
            ByVal delGetRealName As DelegateGetRealFuncName) _
            As Boolean

        Dim oLangParser As New CLangParser(delIsValidKeyword, delGetOriPrototype, delGetRealName)
        Dim oParamParser As New CParamParser
        Dim aoArgType As System.Type
        Dim sProcDeclaration As String = ""
        Dim sParamID As String = ""
        Dim sPlotFlag As String = ""
        Dim bNoError As Boolean = True
        Dim nLineCount As Integer
        Dim nScriptType As enumVBAScriptType
        Dim sHeader As String
        Dim sWrapper As String = ""
        Dim sFileName As String
        Dim alWarning As ArrayList
        Dim nCurParsingWarning As Integer

        sError = ""

        'Check for native code
        If System.Text.RegularExpressions.Regex.IsMatch(sScript, "^\s*'#NATIVE", _
                System.Text.RegularExpressions.RegexOptions.Multiline Or System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
            sCode = sScript
            Return True
        End If

        sCode = ""
        sFileName = Path.GetFileNameWithoutExtension(sPath)

        nScriptType = DetermineScriptType(sPath)
        If Not GetProcInfo(nScriptType, sPath, sFileName, sProcDeclaration, sParamID, _
                aoArgType, sError, sPlotFlag) Then
            Return False
        End If

        sScript = Regex.Replace(sScript, GetScriptDirective(nScriptType), "", RegexOptions.Multiline Or RegexOptions.IgnoreCase)

        ' An empty plot flag turns off the PushPlotFlag/PopPlotFlag wrapping, because bNoError is
        ' passed as bPushPop.
        If sPlotFlag.Length = 0 Then
            bNoError = False
        End If

        ' A non-Nothing return type selects 'End Function' over 'End Sub' in InitializeParser.
        InitializeParser(oLangParser, Not aoArgType Is Nothing, _
            sProcDeclaration, sFileName, bNoError, False)

        If nScriptType <> enumVBAScriptType.enuSymbolList And _
                nScriptType <> enumVBAScriptType.enumNamedFormula And _
                nScriptType <> enumVBAScriptType.enuMeasurement Then
            'Return aoParam
            oParamParser.CollectDirectives(sScript)
            'Create a wrapper with typed params calling it.
            sWrapper = MakeWrapper(sProcDeclaration, sFileName, sParamID, aoArgType, oParamParser.Parameters, sPlotFlag) & vbNewLine
        End If

        'Parse has to start with sHeader value, 
        sHeader = "'#NATIVE                 ' This is native .Net code, and will not be parsed" & vbCrLf & _
                     "Option Compare Text      ' String comparison is case-insensitive." & vbCrLf & vbCrLf & _
                     "Public Module _mod" & sFileName & vbCrLf & _
                     sWrapper

        ' Counts the header's newline-ended lines, passed to PreProcess as the number of lines
        ' before the parsed code. Example: a four-line wrapper plus the added newline gives 4 + 5
        ' = 9 lines.
        nLineCount = Regex.Matches(sHeader, ".*\n").Count

        Try
            sCode = oLangParser.PreProcess(sScript, False, alWarning, nScriptType, sFileName, nLineCount, sPath)


            ' Nothing means parsing failed; the parser's warnings become the error text, one per
            ' line.
            If sCode Is Nothing Then
                If Not alWarning Is Nothing Then
                    For nCurParsingWarning = 0 To alWarning.Count - 1
                        sError &= CType(alWarning(nCurParsingWarning), String) & vbCrLf
                    Next nCurParsingWarning
                End If
                Return False
            End If

        Catch ex As Exception
            ' Parser exceptions are logged together with the full script text and reported as one
            ' generic parse error rather than propagating.
            Log("CLangParser.PreProcess (" & sFileName & "): " & ex.Message)
            Log("=== Script parsed:" & vbCrLf & sScript & vbCrLf & "=== end script")
            LogError(New ApplicationException("Parsing errors: " & sFileName, ex), Err.Number, Err.Description, True, True)
            sError &= TL("The parser generated an error.") & vbCrLf
            Return False

        End Try


        sCode = sHeader & sCode & vbCrLf & "End Module" & vbCrLf

        Return True

    End Function

    ' Load the user scripts from a file and parse the code for the correct format and display any errors
    Public Shared Function GetProcInfo(ByVal nScriptType As enumVBAScriptType, _
            ByVal sPath As String, _
            ByVal sFileName As String, _
            ByRef sProcDeclaration As String, ByRef sParamID As String, _
            ByRef oReturnType As System.Type, _
            ByRef sError As String, ByRef sPlotFlag As String) _
            As Boolean

        Dim sNativeStack As String = String.Empty

        Try
            Select Case nScriptType
                Case enumVBAScriptType.enuIndicator
                    CVBAIndicator.GetProcInfo(sFileName, sProcDeclaration, sParamID, oReturnType, sPlotFlag)

                Case enumVBAScriptType.enuStop
                    CVBAStop.GetProcInfo(sFileName, sProcDeclaration, sParamID, oReturnType, sPlotFlag)

                Case enumVBAScriptType.enuSystem
                    CVBASystem.GetProcInfo(sFileName, sProcDeclaration, sParamID, oReturnType, sPlotFlag)

                Case enumVBAScriptType.enuBooleanFunc, enumVBAScriptType.enuFilterFunc
                    CVBAFuncBool.GetProcInfo(sFileName, sProcDeclaration, sParamID, oReturnType, sPlotFlag)

                Case enumVBAScriptType.enuFloatFunc
                    CVBAFuncFloat.GetProcInfo(sFileName, sProcDeclaration, sParamID, oReturnType, sPlotFlag)

                Case enumVBAScriptType.enuColorChartFunc
                    CVBAFuncBool.GetProcInfo(sFileName, sProcDeclaration, sParamID, oReturnType, sPlotFlag) 'copy from boolean function

                Case enumVBAScriptType.enuTradePlan
                    CVBAFuncBool.GetProcInfo(sFileName, sProcDeclaration, sParamID, oReturnType, sPlotFlag) 'Leave it as a copy from boolean function, but it must be'measurements

                Case enumVBAScriptType.enuSymbolList
                    CVBATechnicalFormula.GetProcInfo(sFileName, sProcDeclaration, sParamID, oReturnType)

                Case enumVBAScriptType.enumNamedFormula
                    ' Example: a named formula file 'Breakout' gives 'Public Overloads Function
                    ' Breakout() As Boolean()', with no parameter placeholder.
                    sProcDeclaration = "Public Overloads Function _NamedFormula() As Boolean()". _
                        Replace("_NamedFormula", sFileName)
                    sParamID = ""
                    oReturnType = GetType(Boolean())

                Case enumVBAScriptType.enuNone
                    sError = "Line 1, " & TL("Script type needs to be defined (e.g. #Indicator, #System, etc).") & vbCrLf
                    Return False

                Case enumVBAScriptType.enuOmniPilot
                    'At the time of implementation the OmniPilot scripts were not supported
                    sError = "Line 1, " & TL("ParseScript: Script Type not implemented! (OmniPilot)") & vbCrLf
                    Return False

                Case Else
                    sError = "Line 1, " & TL("ParseScript: Script Type not implemented!") & vbCrLf
                    Return False

            End Select

            Return True

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Function

    ''' <summary>
    ''' Builds a typed overload that takes each directive parameter as a Single and forwards them as
    ''' one array. After the plot flag text is removed, sParamID in the declaration is replaced,
    ''' ignoring case, by the typed list. Example: parameters {Period, Level} for RSI2 give 'ByVal
    ''' Period As Single, ByVal Level As Single' and 'Return RSI2(New Single() {Period, Level},
    ''' False)', or 'Call' and End Sub when oReturnType is Nothing.
    ''' </summary>
    Public Shared Function MakeWrapper(ByVal sProcDeclaration As String, _
            ByVal sProcName As String, ByVal sParamID As String, _
            ByVal oReturnType As System.Type, _
            ByVal asParameters() As String, _
            ByVal sPlotFlag As String) As String

        Dim sNativeStack As String = String.Empty
        Dim nCount As Integer
        Dim sReturn As String
        Dim sParams As String = ""

        Try
            'remove the plot flag from the function declaration if it is there
            If sPlotFlag.Length > 0 Then
                sProcDeclaration = sProcDeclaration.Replace(sPlotFlag, "")
            End If

            For nCount = 0 To asParameters.Length - 1
                sParams &= "ByVal " & asParameters(nCount) & " As Single"
                If nCount < asParameters.Length - 1 Then
                    sParams &= ", "
                End If
            Next nCount
            sReturn = vbTab & "' Typed wrapper which takes the individual parameters, instead of an array of parameters. So it can be called from within VBA code." & vbNewLine
            sReturn &= vbTab & _
                    Replace(sProcDeclaration, sParamID, sParams, 1, -1, CompareMethod.Text) & vbNewLine
            If (Not oReturnType Is Nothing) Then
                sReturn &= vbTab & vbTab & "Return " & sProcName & "(New Single() {" & String.Join(", ", asParameters) & "}, False)" & vbNewLine & _
                    vbTab & "End Function" & vbNewLine
            Else
                sReturn &= vbTab & vbTab & "Call " & sProcName & "(New Single() {" & String.Join(", ", asParameters) & "}, False)" & vbNewLine & _
                    vbTab & "End Sub" & vbNewLine
            End If
            Return sReturn
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

#End Region

#Region " Delegate Helper Functions"
    ''' <summary>
    ''' Delegate types matching the editor's static lookup methods; these getters and ParseDLL hand
    ''' the same methods to the parser.
    ''' </summary>
    Delegate Function DelegateGetOriFunctionPrototype(ByVal sName As String) As String
    Friend Function GetDelegateGetOriFnPrototype() As DelegateGetOriFunctionPrototype
        Return AddressOf Editor.TextEditorControl.GetOriginalPrototype
    End Function

    Delegate Function DelegateIsValidKeyword(ByVal sName As String) As Boolean
    Friend Function GetDelegateIsValidKeyword() As DelegateIsValidKeyword
        Return AddressOf Editor.TextEditorControl.IsValidKeyWord
    End Function

    Delegate Function DelegateIsValidDotNetKeyword(ByVal sName As String) As Boolean
    Friend Function GetDelegateIsValidDotNetKeyword() As DelegateIsValidDotNetKeyword
        Return AddressOf Editor.TextEditorControl.IsValidDotNetKeyWord
    End Function

    Delegate Function DelegateGetRealFuncName(ByVal sName As String, ByVal bLong As Boolean) As String
    Friend Function GetDelegateGetRealFnName() As DelegateGetRealFuncName
        Return AddressOf Editor.TextEditorControl.GetOtherName
    End Function

#End Region

#Region " File Save/Delete helper Functions"
    ''' <summary>
    ''' Writes a script into its type folder, creating the folder, and returns the full path either
    ''' way. '.txt' is appended unless the name already contains '.txt' or '.vb' anywhere, compared
    ''' with case. An existing file is kept unless bOverwrite is True.
    ''' </summary>
    Public Shared Function SaveScript(ByVal nType As enumVBAScriptType, ByVal sProject As String, _
            ByVal sFileName As String, ByVal sScript As String, ByVal bOverwrite As Boolean) As String

        Dim sNativeStack As String = String.Empty

        Try

            If sFileName.IndexOf(VBA_EXTENSION) = -1 AndAlso sFileName.IndexOf(VBNET_EXTENSION) = -1 Then
                sFileName &= VBA_EXTENSION
            End If

            Dim sFilePath As String
            sFilePath = AppPath & VBA_DIRECTORY & GetScriptDirectory(nType, sProject) & "\"

            If Not Directory.Exists(sFilePath) Then
                Directory.CreateDirectory(sFilePath)
            End If

            sFilePath &= sFileName
            If bOverwrite Then
                CFile.Save(sFilePath, sScript)
            ElseIf Not File.Exists(sFilePath) Then
                CFile.Save(sFilePath, sScript)
            End If

            Return sFilePath

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Function

    ''' <summary>
    ''' Deletes a script from its type folder together with its parsed copy in Temp; a name without
    ''' an extension gets '.txt'. True only when the script existed and the deletes succeeded; a
    ''' blank name, a missing file or a delete error gives False.
    ''' </summary>
    Public Shared Function DeleteScript(ByVal sFileName As String, ByVal nType As enumVBAScriptType, ByVal sProject As String) _
            As Boolean

        Dim sNativeStack As String = String.Empty
        Dim sFullFilePath As String
        Dim sParsedFilePath As String

        Try
            If sFileName Is Nothing OrElse sFileName.Trim.Length = 0 Then
                Return False
            End If

            If Path.GetExtension(sFileName).Length = 0 Then
                sFileName &= VBA_EXTENSION
            End If

            sFullFilePath = AppPath & VBA_DIRECTORY & GetScriptDirectory(nType, sProject) & "\" & sFileName
            sParsedFilePath = GetRightParsedFilePath(sFullFilePath)

            If File.Exists(sFullFilePath) Then
                Try
                    File.Delete(sFullFilePath)
                    If File.Exists(sParsedFilePath) Then
                        File.Delete(sParsedFilePath)
                    End If
                    Return True
                Catch e As Exception
                    Return False
                End Try
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Function

    ''' <summary>
    ''' Deletes all scripts of this prefix/project from the scripts directory
    ''' </summary>
    ''' <param name="nCompileType"></param>
    ''' <param name="sProject"></param>
    ''' <remarks></remarks>
    Public Shared Sub DeleteProjectScripts(ByVal nCompileType As enuVBACompileProject, ByVal sProject As String)

        Dim sNativeStack As String = String.Empty

        Try
            For Each filepath As String In GetScriptFilesForProject(nCompileType, sProject)
                Dim filePathArray() As String = Strings.Split(filepath, "\")
                ' Only files whose name starts with '_<project>_', compared in upper case, are
                ' deleted, e.g. for project 'Abc' '_ABC_Rule.txt' goes and 'Rule.txt' stays.
                If filePathArray(filePathArray.Length - 1).ToUpper.StartsWith("_" & sProject.ToUpper & "_") Then
                    DeleteScriptWithFullPath(filepath)
                End If
            Next
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Same as DeleteScript, but takes the script's full path instead of a type and project.
    ''' </summary>
    Public Shared Function DeleteScriptWithFullPath(ByVal sPath As String) _
            As Boolean

        Dim sNativeStack As String = String.Empty
        Dim sFullFilePath As String
        Dim sParsedFilePath As String

        Try
            If sPath Is Nothing OrElse sPath.Trim.Length = 0 Then
                Return False
            End If

            sFullFilePath = sPath
            sParsedFilePath = GetRightParsedFilePath(sFullFilePath)

            If File.Exists(sPath) Then
                Try
                    File.Delete(sPath)
                    If File.Exists(sParsedFilePath) Then
                        File.Delete(sParsedFilePath)
                    End If
                    Return True
                Catch e As Exception
                    Return False
                End Try
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Function

    ''' <summary>
    ''' Maps a script path to its parsed copy by replacing the part between the VBA folder and the
    ''' file name with '\Temp'. Example: 'C:\App\VBA\Strategies\S1\Float\X.txt' gives
    ''' 'C:\App\VBA\Temp\X.txt'.
    ''' </summary>
    Private Shared Function GetRightParsedFilePath(ByVal sFullPath As String) As String
        Dim index As Integer = sFullPath.LastIndexOf("\"c)
        Dim nStartPosition As Integer = InStr(sFullPath, VBA_DIRECTORY & "\", CompareMethod.Text) - 1
        Dim sFolder As String = sFullPath.Substring(nStartPosition + VBA_DIRECTORY.Length, index - nStartPosition - VBA_DIRECTORY.Length)
        Return sFullPath.Replace(sFolder, VBA_TEMPDIRECTORY)
    End Function

    ''' <summary>
    ''' Deletes the script named in each error entry from the given type folder; Nothing is ignored.
    ''' </summary>
    Public Shared Sub DeleteFailedScripts(ByVal aoErrMsg() As VBAErrorMsg, ByVal nType As enumVBAScriptType, ByVal sProject As String)

        Dim sNativeStack As String = String.Empty
        Dim nCount As Integer

        Try
            If aoErrMsg Is Nothing Then
                Exit Sub
            End If

            For nCount = 0 To aoErrMsg.Length - 1
                DeleteScript(aoErrMsg(nCount).sName, nType, sProject)
            Next nCount

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Sub

    ''' <summary>
    ''' Deletes files in sPath named sRoot plus a numeric suffix, keeping any whose base name equals
    ''' the base name of sExceptRoot. Names no longer than sRoot, or with a non-numeric tail, are
    ''' kept. A failed delete is logged and the loop goes on.
    ''' </summary>
    Private Sub DeleteFilesExcept(ByVal sPath As String, ByVal sRoot As String, ByVal sExceptRoot As String)

        Dim asFiles() As String = Directory.GetFiles(sPath, sRoot & "*.*", SearchOption.TopDirectoryOnly)
        Dim nIndex As Integer
        Dim sName As String

        sExceptRoot = Path.GetFileNameWithoutExtension(sExceptRoot)

        For nIndex = 0 To asFiles.Length - 1
            sName = Path.GetFileNameWithoutExtension(asFiles(nIndex))

            If (0 = String.Compare(sName, sExceptRoot, True)) OrElse (sName.Length <= sRoot.Length) OrElse (Not IsNumeric(sName.Substring(sRoot.Length))) Then
                Continue For
            End If

            Try
                File.Delete(asFiles(nIndex))
            Catch ex As Exception
                Log("Failed to delete {0}: {1}.", asFiles(nIndex), ex.ToString)
            End Try
        Next

    End Sub
#End Region

#Region " INI File Helper Functions"

    ''' <summary>
    ''' Parses stats values and accepts surrounding spaces, a sign and the current culture's
    ''' thousands separators; non-numeric text throws FormatException, while the '0' defaults cover
    ''' missing keys.
    ''' </summary>
    Private Shared Function ParseLong(ByVal sValue As String) As Long

        Return Long.Parse(sValue, Globalization.NumberStyles.AllowLeadingWhite _
            Or Globalization.NumberStyles.AllowTrailingWhite _
            Or Globalization.NumberStyles.AllowLeadingSign _
            Or Globalization.NumberStyles.AllowThousands)

    End Function

    Private Shared Function ParseInteger(ByVal sValue As String) As Integer

        Return Integer.Parse(sValue, Globalization.NumberStyles.AllowLeadingWhite _
            Or Globalization.NumberStyles.AllowTrailingWhite _
            Or Globalization.NumberStyles.AllowLeadingSign _
            Or Globalization.NumberStyles.AllowThousands)

    End Function

#End Region

End Class
