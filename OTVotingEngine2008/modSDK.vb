' Builds and holds the in-memory registries of indicators, stops, filters, systems and strategy
' blocks that the voting engine can create, and maps names to ProgIDs and ProgIDs to the files
' that define them. Most Initialize routines follow the same path: recreate their global sorted
' lists, scan the product DLL under \Dlls\, raise CriticalError if that DLL yields nothing, then,
' when goSecurity.OTXpress is False, scan \Plugins\ and \SDK\ for *.nsl* files, and finally, when
' goSecurity.AuthorizedPRO is True, add VBA scripts. Indicator and system objects are kept alive
' in object lists until TerminateIndicators or TerminateSystems disposes them. Stop objects are
' disposed as soon as they are registered. The log file name must be set before any library object
' is created, because GetLibraryByPath hands it to each library.
Imports AlbeTix
Imports OTVBA2008
Imports OTSystems2008
Imports OTIndicators2008
Imports System.Collections.Generic
Imports System.Reflection
Imports System.IO
Imports System.Runtime.InteropServices
Imports OTUtility2008
Imports Microsoft.Win32


'**---------------------------------------------------------------------------------
'** OTVotingEngine
'** Defines the dll calls to the votingengine
'**---------------------------------------------------------------------------------

Public Module modSDK

    'OPTIMIZATIONS
    ' Will cache the list of available stops
    Public gcolAllStops As SortedList 'List of all registered stops. Key = stop name, Value = Program ID
    ''' <summary>
    ''' Filled by InitializeStopsByDllPath and AddVBAScript with each stop's ProgID as key and the
    ''' defining DLL or script path as value. It is recreated by InitializeStops.
    ''' </summary>
    Friend gcolAllStopsPath As SortedList 'key = dll path, value = # of stops in this dll/nsl
    ''' <summary>
    ''' Name-to-ProgID list that is filled only from VBA filter scripts. It compares keys
    ''' case-insensitively, so "MyFilter" and "myfilter" count as one name.
    ''' </summary>
    Friend gcolAllFilters As SortedList 'List of all registered filters. Key = filter name, Value = Program ID
    ''' <summary>
    ''' Filled by AddVBAScript, keyed by ProgID ("VBAFilter." plus the script file name without
    ''' extension), with the script path as value.
    ''' </summary>
    Friend gcolAllfiltersPath As SortedList 'key = dll path, value = # of filters in this dll/nsl

    ' Will cache the list of available Indicators
    Public gcolAllIndicators As SortedList 'List of all registered Indicators. Key = indicator name, Value = Program ID
    ''' <summary>
    ''' Keyed by each indicator's ProgID, with the DLL or script path as value. It is written
    ''' alongside gcolAllIndicators for every accepted DLL indicator.
    ''' </summary>
    Friend gcolAllIndicatorsPath As SortedList 'key = dll path, value = # of indicators in this dll/nsl
    ''' <summary>
    ''' Holds the live indicator instances created during the scan. They are not disposed until
    ''' TerminateIndicators runs, so entries stay usable for the life of the session.
    ''' </summary>
    Public gcolAllIndicatorsObjects As SortedList 'key = indicator name, value = cplottablebase = references to the actual objects, they are available at runtime
    ' Will cache the list of available Systems
    Public gcolAllSystems As SortedList 'List of all registered systems. Key = system name, Value = Program ID
    ''' <summary>
    ''' Keyed by each system's ProgID, with the defining DLL or script path as value.
    ''' </summary>
    Friend gcolAllSystemsPath As SortedList
    ''' <summary>
    ''' Keyed by system ShortName, not Name, because system registration and duplicate checks use
    ''' ShortName throughout.
    ''' </summary>
    Public gcolAllSystemObjects As SortedList 'key = system name, value = cplottablebase = references to the actual objects, they are available at runtime
    ''' <summary>
    ''' Unlike the non-generic lists, this uses the default string comparer, so strategy block names
    ''' that differ only in case are distinct keys.
    ''' </summary>
    Public gcolAllStrategyBlocks As SortedList(Of String, String) 'List of all registered strategy blocks. Key = stratgy blocks name, Value = Program ID
    ''' <summary>
    ''' Filled by InitializeStrategyBlocksByDllPath with the block's ProgID as key and the DLL path
    ''' as value.
    ''' </summary>
    Friend gcolAllStrategyBlocksPath As SortedList(Of String, String) 'key = object name, value = dll path
    ''' <summary>
    ''' Passed to every library's InitError by GetLibraryByPath. It is set either here or by
    ''' InitializeSystems before any library is created.
    ''' </summary>
    Dim msLogFileName As String

    ''' <summary>
    ''' Stores the log file name that later library objects receive. Call it before
    ''' InitializeIndicators, because that routine creates libraries without setting the name
    ''' itself.
    ''' </summary>
    Public Sub SetLogFileName(ByVal sLogFileName As String)
        Const cProcName As String = "SetLogFileName"
        Dim sNativeStack As String = String.Empty

        Try
            msLogFileName = sLogFileName
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            ' Reached only when FilterNativeException returns True. The When filter runs before
            ' the stack unwinds, and a False result lets the exception continue to the caller. The
            ' sNativeStack text given to the filter is appended after the managed trace in the
            ' logged details.
            LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Checks at startup that the TLI.TLIApplication object can be obtained, and stops the product
    ''' with CriticalError when it cannot.
    ''' </summary>
    Public Sub ValidateTLIIsInstalled()
        Const cProcName As String = "ValidateTLIIsInstalled"
        Dim sNativeStack As String = String.Empty

        Try

            Dim objTLI As Object

            objTLI = SafeGetObject("", "TLI.TLIApplication")

            ' SafeGetObject returning Nothing is the only failure this routine tests for. The
            ' message is logged first so the cause survives even if CriticalError ends the
            ' program.
            If objTLI Is Nothing Then
                Log("TLI.TLIApplication not found! Can't use VB system libraries!")
                CriticalError("TLI.TLIApplication (tlbinfo32.dll) not found! Reinstall the product, or contact technical support!")
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeStack, False)
        End Try
    End Sub

    Private Function IsDotNetPlugIn(ByVal sPath As String) As Boolean
        Dim sFileName As String = Path.GetFileName(sPath)
        ' Uppercasing makes the test case-insensitive. For example, "Foo.nsl.dll" gives True,
        ' while "Foo.nsl" and "Foo.dll" give False.
        Return sFileName.ToUpper.EndsWith(".NSL.DLL") '"NSL" extension
    End Function


    ''' <summary>
    ''' Joins the values with ", ". For example, {1, 2.5} becomes "1, 2.5" and an empty array gives
    ''' "". If the filter catches an exception, the function ends without a Return and yields
    ''' Nothing.
    ''' </summary>
    Public Function Parameters2String(ByVal afParams() As Single) As String
        Const cProcName As String = "Parameters2String"
        Dim sNativeStack As String = String.Empty

        Try
            Dim m As Integer
            Dim n As Integer
            Dim lpOutStr As String = ""

            If afParams.GetLength(0) > 0 Then
                For m = 0 To afParams.GetLength(0) - 1
                    lpOutStr = lpOutStr & afParams(m) & ", "
                Next
                ' Drops the trailing ", " that the loop adds after the last value. This is skipped
                ' for an empty array, where Len would be 0 and Left would get -2.
                lpOutStr = Left(lpOutStr, Len(lpOutStr) - 2)
            End If

            Return lpOutStr 'return the result
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeStack, False)
        End Try
    End Function
    ''' <summary>
    ''' Same joining as the array overload, but reads NumParameters and ParameterValue from the
    ''' plottable object. An object with no parameters gives "".
    ''' </summary>
    Public Function Parameters2String(ByVal oPlottable As CPlottableBase) As String
        Const cProcName As String = "Parameters2String"
        Dim sNativeStack As String = String.Empty

        Try
            Dim m As Integer
            Dim n As Integer
            Dim lpOutStr As String = ""

            If oPlottable.NumParameters > 0 Then
                For m = 0 To oPlottable.NumParameters - 1
                    lpOutStr = lpOutStr & oPlottable.ParameterValue(m) & ", "
                Next
                lpOutStr = Left(lpOutStr, Len(lpOutStr) - 2)
            End If

            Return lpOutStr 'return the result
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Overload for script types whose objects need not be kept. Passing Nothing as the object list
    ''' makes the main overload dispose every created object.
    ''' </summary>
    Friend Sub AddVBAScript(ByVal nType As enumVBAScriptType, ByVal colVBAObjects As System.Collections.SortedList, ByVal colVBAPaths As System.Collections.SortedList, ByVal sVBAProgIDPrefix As String)
        AddVBAScript(nType, colVBAObjects, colVBAPaths, Nothing, sVBAProgIDPrefix)
    End Sub

    ''' <summary>
    ''' Registers every script file that CIDE returns for the given type. It creates each object
    ''' once to read its name, records name-to-ProgID and ProgID-to-path, and either keeps the
    ''' object in colObjects or disposes it.
    ''' </summary>
    Friend Sub AddVBAScript(ByVal nType As enumVBAScriptType, ByVal colVBAObjects As System.Collections.SortedList, ByVal colVBAPaths As System.Collections.SortedList, ByVal colObjects As System.Collections.SortedList, ByVal sVBAProgIDPrefix As String)

        Dim sScriptFiles() As String = CIDE.GetScriptFiles(nType)
        Dim iLoop As Integer
        Dim oObj As CPlottableBase
        Dim sName, sProgId As String

        For iLoop = 0 To sScriptFiles.Length - 1

            ' The ProgID is the prefix plus the bare file name. For example, "VBAIndicator." with
            ' "C:\x\MyInd.bas" gives "VBAIndicator.MyInd". Two scripts with the same base name
            ' therefore share a ProgID, and only the first path is kept.
            sProgId = sVBAProgIDPrefix & Path.GetFileNameWithoutExtension(sScriptFiles(iLoop))
            If Not colVBAPaths.Contains(sProgId) Then colVBAPaths.Add(sProgId, sScriptFiles(iLoop))

            'created the object via progid w/constructor
            oObj = CVotingEngineLib.CreatePlottableObject(sScriptFiles(iLoop), sProgId)

            ' Systems are keyed by ShortName to match InitializeSystemsByDllPath and
            ' gcolAllSystems. Every other script type is keyed by Name.
            If nType = enumVBAScriptType.VBAScriptSystem Then
                sName = oObj.ShortName
            Else
                sName = oObj.Name
            End If

            ' A name that is already registered, for example by a DLL plugin, keeps its existing
            ' ProgID. The script's ProgID is still added to the path list.
            If Not colVBAObjects.ContainsKey(sName) Then colVBAObjects.Add(sName, sProgId)
            If colObjects IsNot Nothing Then
                ' The object is kept only when its name is new to colObjects. Otherwise it is
                ' disposed here, so no created instance is left without an owner.
                If Not colObjects.ContainsKey(sName) Then colObjects.Add(sName, oObj) Else oObj.Dispose()
            Else
                oObj.Dispose()
            End If

        Next
    End Sub

    ''' <summary>
    ''' Removes a script by ProgID from the name list and the path list, and disposes and removes
    ''' its live object when an object list is passed.
    ''' </summary>
    Friend Sub DeleteVBAScript(ByVal sProgId As String, ByVal colVBAObjects As System.Collections.SortedList, ByVal colVBAPaths As System.Collections.SortedList, ByVal colActualObjects As SortedList)
        Dim oObj As CPlottableBase
        Dim sName As String = ""

        If colVBAObjects.ContainsValue(sProgId) Then
            ' SortedList has no reverse index, so IndexOfValue scans the values and finds the
            ' first name whose ProgID matches.
            sName = colVBAObjects.GetKey(colVBAObjects.IndexOfValue(sProgId))
            colVBAObjects.Remove(sName)
            colVBAPaths.Remove(sProgId)

            ' The object list is keyed by the same name as colVBAObjects, so the name found above
            ' is used to locate the instance.
            If colActualObjects IsNot Nothing Then
                oObj = colActualObjects(sName)
                oObj.Dispose()
                colActualObjects.Remove(sName)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the indicator registry from scratch. The three lists are replaced, not cleared, so
    ''' any caller holding the old lists keeps the old contents.
    ''' </summary>
    Public Sub InitializeIndicators(ByVal sAppPath As String, ByVal colPaths As SortedList)
        Const cProcName As String = "InitializeIndicators"
        Dim sNativeStack As String = String.Empty

        Try
            gcolAllIndicators = New SortedList(New CaseInsensitiveComparer())
            gcolAllIndicatorsPath = New SortedList(New CaseInsensitiveComparer())
            gcolAllIndicatorsObjects = New SortedList(New CaseInsensitiveComparer())

            ' Any failure inside is rethrown as a plain Exception that carries only the message.
            ' The outer filtered handler then sees that new exception rather than the original
            ' type and stack.
            Try

                Dim oLibrary As CLibraryBase
                ' The library object is created first so that each indicator from this DLL can be
                ' linked to it. It is Nothing when the DLL holds no library type.
                oLibrary = GetLibraryByPath(sAppPath, sAppPath + "\Dlls\OTIndicators2008.dll")
                InitializeIndicatorsByDllPath(sAppPath + "\Dlls\OTIndicators2008.dll", oLibrary, False)

                ' Only the product DLL is checked here. An empty registry at this point means none
                ' of its indicators were accepted, even before any plugin or script adds more.
                If gcolAllIndicators.Count = 0 Then
                    CriticalError(TL("The installation is corrupt! %1 is missing or not properly registered. ", sAppPath + "\Dlls\OTIndicators2008.dll") + "Reinstall the product, or contact technical support.")
                End If

                ' Plugin DLLs are scanned only outside OTXpress mode. Only the \SDK\ pass asks for
                ' wrapper generation, so plugins in \Plugins\ get no script wrapper.
                If goSecurity.OTXpress = False Then
                    InitializeIndicatorsByPath(sAppPath, sAppPath + "\Plugins\", "*.nsl*", colPaths, False)
                    InitializeIndicatorsByPath(sAppPath, sAppPath + "\SDK\", "*.nsl*", colPaths, True) 'this creates a wrapper if any .dll is parsed
                End If

                ' Scripts run last, so a script indicator whose name matches a DLL indicator keeps
                ' the DLL's ProgID, as AddVBAScript skips names that already exist.
                If goSecurity.AuthorizedPRO = True Then
                    AddVBAScript(enumVBAScriptType.VBAScriptIndicator, gcolAllIndicators, gcolAllIndicatorsPath, "VBAIndicator.")
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Walks every file in sDir that matches sFile and registers its indicators. It adds the count
    ''' found to colPaths under the bare file name, and renames files that the type scan rejects.
    ''' </summary>
    Private Sub InitializeIndicatorsByPath(ByVal sAppPath As String, ByVal sDir As String, ByVal sFile As String, ByVal colPaths As SortedList, ByVal bGenerateWrapper As Boolean)
        If Not Directory.Exists(sDir) Then Exit Sub
        Try

            Dim sName As String
            Dim iPlugIns As Integer
            Dim sPath As String

            ' Dir$ starts a search and each later Dir() returns the next match, or "" when none
            ' remain. Nothing called inside the loop may start a new Dir search, or the
            ' enumeration would restart.
            sName = Dir$(sDir & sFile, FileAttribute.Normal)

            While Len(sName) > 0
                sPath = Path.GetExtension(sName)

                ' The "*.nsl*" pattern can also match names such as "a.nsl.bak". Only files whose
                ' last extension is .dll or .nsl, in any case, are loaded, so "a.nsl.dll" is
                ' accepted and "a.nsl.bak" is skipped.
                If StrComp(sPath, ".DLL", CompareMethod.Text) = 0 Or StrComp(sPath, ".nsl", CompareMethod.Text) = 0 Then

                    Dim oLibrary As CLibraryBase
                    oLibrary = GetLibraryByPath(sAppPath, sDir & sName)
                    iPlugIns = InitializeIndicatorsByDllPath(sDir & sName, oLibrary, bGenerateWrapper)

                    ' Counts add up under the bare file name. A "x.nsl.dll" with 3 indicators in
                    ' \Plugins\ and 2 in \SDK\ is stored as 5.
                    If iPlugIns >= 0 Then
                        If colPaths.ContainsKey(sName) Then
                            colPaths(sName) = CInt(colPaths(sName)) + iPlugIns
                        Else
                            colPaths.Add(sName, iPlugIns)
                        End If
                    Else
                        ' A -1 result means the type scan failed. Appending ".IncompatibleVersion"
                        ' leaves an extension that the check above rejects, so the file is skipped
                        ' on later scans.
                        System.IO.File.Move(sDir & sName, sDir & sName & ".IncompatibleVersion")
                    End If
                End If

                ' Continues the search that Dir$ started above.
                sName = Dir()
            End While
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Creates one instance of every CIndicatorBase type in the file, validates its name, and
    ''' registers it in the three indicator lists. It returns the number of types found, including
    ''' rejected ones, or -1 when the type scan fails.
    ''' </summary>
    Private Function InitializeIndicatorsByDllPath(ByVal sPath As String, ByVal oLibrary As CLibraryBase, ByVal bGenerateWrapper As Boolean) As Integer
        Try
            Dim oType As Type = GetType(CIndicatorBase)
            Dim sPluginName() As String
            Dim iNumPluggins As Short
            Dim iPlugIn As Integer
            Dim iOTXpress As Integer
            Dim oIndicator As CIndicatorBase
            Dim sIndicatorName As String

            ' Fills sPluginName with the ProgIDs of the matching types and iNumPluggins with their
            ' count.
            If modTypeLibUtils.GetObjectsByBaseTypeNET(sPath, oType, sPluginName, iNumPluggins) Then
                ' Read once per DLL, so every wrapper from this file carries the same modification
                ' time.
                Dim dLastwrite As Date = System.IO.File.GetLastWriteTime(sPath)
                For iPlugIn = 0 To iNumPluggins - 1

                    oIndicator = CVotingEngineLib.CreatePlottableObject(sPath, sPluginName(iPlugIn))
                    If oLibrary IsNot Nothing Then
                        oIndicator.Library = oLibrary
                    End If

                    ' Trim removes only leading and trailing spaces. For example, " RSI" fails the
                    ' check below and is rejected, while "My RSI" passes.
                    sIndicatorName = Trim(oIndicator.Name)

                    ' --- We protect the indicator creators from horrendous errors like
                    ' whitespace, duplicate names and name like Indicator and Float
                    If sIndicatorName <> oIndicator.Name Then
                        Log(TL("Indicator name cannot contain white space. Indicator '%1', defined in %2, is not valid!", oIndicator.Name, sPluginName(iPlugIn)))
                        MsgBox(TL("Indicator name cannot contain white space. Indicator '%1', defined in %2, is not valid!", oIndicator.Name, sPluginName(iPlugIn)), vbExclamation, "Invalid Indicator Name")
                        'Skip this!!
                        oIndicator.Dispose()
                    ElseIf StrComp(oIndicator.Name, "Indicator", CompareMethod.Text) = 0 Or StrComp(oIndicator.Name, "Float", CompareMethod.Text) = 0 Then
                        Log(TL("Indicator '%1', defined in %2, is not valid! 'Indicator', and 'Float' are reserved indicator names.", oIndicator.Name, sPluginName(iPlugIn)))
                        MsgBox(TL("Indicator '%1', defined in %2, is not valid! 'Indicator', and 'Float' are reserved indicator names.", oIndicator.Name, sPluginName(iPlugIn)), vbExclamation, "Invalid Indicator Name")
                        oIndicator.Dispose()
                    ElseIf gcolAllIndicators.Contains(oIndicator.Name) Then
                        Log(TL("Indicator name is not unique! Indicator '%1' is defined in: %2 and in %3", oIndicator.Name, gcolAllIndicators(oIndicator.Name), sPluginName(iPlugIn)))
                        MsgBox(TL("Indicator name is not unique! Indicator '%1' is defined in:\n- %2 \n\tand in \n- %3", oIndicator.Name, gcolAllIndicators(oIndicator.Name), sPluginName(iPlugIn)), vbExclamation, "Duplicate Indicator")
                        oIndicator.Dispose()
                    Else
                        ' The three lists must stay in step: name to ProgID, ProgID to path, and
                        ' name to live object. TerminateIndicators and the lookups rely on all
                        ' three.
                        gcolAllIndicators.Add(oIndicator.Name, sPluginName(iPlugIn))
                        gcolAllIndicatorsPath.Add(sPluginName(iPlugIn), sPath)
                        gcolAllIndicatorsObjects.Add(oIndicator.Name, oIndicator)
                        ' Only non-proprietary indicators are counted, and the count is used only
                        ' for the log line below.
                        If oIndicator.Proprietary = False Then iOTXpress += 1
                        ' Wrappers are produced only for accepted indicators, so a duplicate or an
                        ' invalid name generates no script code.
                        If bGenerateWrapper Then AddSDKWrapper(oIndicator, sPluginName(iPlugIn), dLastwrite)
                    End If
                Next
            Else
                Return -1
            End If
            If iOTXpress > 0 Then Log((sPath & ": ").PadRight(55) & "indicator-plugins: ".PadRight(25) & CStr(iOTXpress))
            ' Returns the number of types found, not the number accepted. A DLL whose indicators
            ' are all duplicates still returns a positive count and is not renamed.
            InitializeIndicatorsByDllPath = iNumPluggins

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Disposes every kept indicator instance and replaces the list with an empty one, so a second
    ''' call finds nothing to dispose twice. The name and path lists are left untouched.
    ''' </summary>
    Friend Sub TerminateIndicators()
        'Destroy Indicator objects
        If gcolAllIndicatorsObjects Is Nothing Then Exit Sub

        Dim oIndicator As CIndicatorBase
        ' Release the indicator objects
        For Each oIndicator In gcolAllIndicatorsObjects.Values
            ' --- Terminate the objects
            oIndicator.Dispose()
        Next

        ' --- Make sure everything is unloaded
        gcolAllIndicatorsObjects = New SortedList(New CaseInsensitiveComparer())
    End Sub

    ''' <summary>
    ''' Runs on one shared instance in a fixed order: Init with the indicator, GenerateWrapper, then
    ''' GetWrapper. The result is added to the script module together with the DLL's modification
    ''' time.
    ''' </summary>
    Private Sub AddSDKWrapper(ByVal oIndicator As CIndicatorBase, ByVal sProgID As String, ByVal dDllModified As Date)
        '--- This method creates script code for the indicator and generates a wrapper class (in IDE project)
        Dim oCWrapper As CCreateWrapper
        oCWrapper = CCreateWrapper.GetInstance
        oCWrapper.Init(oIndicator, sProgID)
        oCWrapper.GenerateWrapper()
        AddToModule(oCWrapper.GetWrapper, sProgID, dDllModified)
    End Sub

    ''' <summary>
    ''' Rebuilds the stop registry the same way as indicators, except that stops get no library
    ''' object and no live instances are kept.
    ''' </summary>
    Public Sub InitializeStops(ByVal sAppPath As String, ByVal colPaths As SortedList)
        Const cProcName As String = "InitializeStops"
        Dim sNativeStack As String = String.Empty

        Try
            gcolAllStops = New SortedList(New CaseInsensitiveComparer())
            gcolAllStopsPath = New SortedList(New CaseInsensitiveComparer())
            ' Stops in the product DLL are registered first, so a plugin stop with the same name
            ' is the one reported as a duplicate.
            InitializeStopsByDllPath(sAppPath + "\Dlls\OTStops2008.dll")
            If gcolAllStops.Count = 0 Then
                CriticalError(TL("The installation is corrupt! %1 is missing or not properly registered. ", sAppPath + "\Dlls\OTStops2008.dll") + "Reinstall the product, or contact technical support.")
            End If

            If goSecurity.OTXpress = False Then
                InitializeStopsByPath(sAppPath & "\Plugins\", "*.nsl*", colPaths)
                InitializeStopsByPath(sAppPath & "\SDK\", "*.nsl*", colPaths)
            End If

            If goSecurity.AuthorizedPRO = True Then
                AddVBAScript(enumVBAScriptType.VBAScriptStop, gcolAllStops, gcolAllStopsPath, "VBAStop.")
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Same file walk as InitializeIndicatorsByPath, without a library or wrapper step. A -1 result
    ''' renames the file with the ".IncompatibleVersion" suffix.
    ''' </summary>
    Private Sub InitializeStopsByPath(ByVal sDir As String, ByVal sFile As String, ByVal colPaths As SortedList)
        If Not Directory.Exists(sDir) Then Exit Sub
        Dim sName As String
        Dim iPlugIns As Integer
        Dim sPath As String

        sName = Dir$(sDir & sFile, FileAttribute.Normal)

        While Len(sName) > 0
            sPath = Path.GetExtension(sName)
            If StrComp(sPath, ".DLL", CompareMethod.Text) = 0 Or StrComp(sPath, ".nsl", CompareMethod.Text) = 0 Then
                iPlugIns = InitializeStopsByDllPath(sDir & sName)
                If iPlugIns >= 0 Then
                    If colPaths.ContainsKey(sName) Then
                        colPaths(sName) = CInt(colPaths(sName)) + iPlugIns
                    Else
                        colPaths.Add(sName, iPlugIns)
                    End If
                Else
                    System.IO.File.Move(sDir & sName, sDir & sName & ".IncompatibleVersion")
                End If

            End If

            sName = Dir()
        End While

    End Sub

    ''' <summary>
    ''' Creates each stop type once to read its name, and registers it unless the name is already
    ''' present in any case. Every instance is disposed afterwards. It returns the type count, or -1
    ''' if the scan fails.
    ''' </summary>
    Private Function InitializeStopsByDllPath(ByVal sPath As String) As Integer
        Dim oType As Type = GetType(CStopBase)
        Dim sPluginName() As String
        Dim iNumPluggins As Short
        Dim iPlugIn As Integer
        Dim iOTXpress As Integer
        Dim oStop As CStopBase

        If modTypeLibUtils.GetObjectsByBaseTypeNET(sPath, oType, sPluginName, iNumPluggins) Then
            For iPlugIn = 0 To iNumPluggins - 1
                oStop = CVotingEngineLib.CreatePlottableObject(sPath, sPluginName(iPlugIn))

                ' The first registration wins. The duplicate is reported with the ProgID already
                ' stored and the new one, and the new one is not added.
                If gcolAllStops.Contains(oStop.Name) Then
                    Log(TL("Stop name is not unique! Stop '%1' is defined in: %2 and in %3", oStop.Name, gcolAllStops(oStop.Name), sPluginName(iPlugIn)))
                    MsgBox(TL("Stop name is not unique! Stop '%1' is defined in:\n- %2 \n\tand in \n- %3", oStop.Name, gcolAllStops(oStop.Name), sPluginName(iPlugIn)), vbExclamation, "Duplicate Stop")
                Else
                    gcolAllStops.Add(oStop.Name, sPluginName(iPlugIn))
                    gcolAllStopsPath.Add(sPluginName(iPlugIn), sPath)
                    If oStop.Proprietary = False Then iOTXpress += 1
                End If
                ' Runs for registered and duplicate stops alike, since only names and paths are
                ' kept for stops.
                oStop.Dispose()
            Next
        Else
            Return -1
        End If

        If iOTXpress > 0 Then Log((sPath & ": ").PadRight(55) & "stop-plugins: ".PadRight(25) & CStr(iOTXpress))
        ' Returns the number of types found, including duplicates, so the caller's colPaths count
        ' can exceed the number of stops actually registered.
        Return iNumPluggins
    End Function

    ''' <summary>
    ''' Filters come only from VBA scripts. Without AuthorizedPRO, both filter lists stay empty, and
    ''' no CriticalError is raised for that.
    ''' </summary>
    Public Sub InitializeFilters(ByVal sAppPath As String, ByVal colPaths As SortedList)
        Const cProcName As String = "InitializeFilters"
        Dim sNativeStack As String = String.Empty

        Try
            gcolAllFilters = New SortedList(New CaseInsensitiveComparer())
            gcolAllfiltersPath = New SortedList(New CaseInsensitiveComparer())
            If goSecurity.AuthorizedPRO = True Then
                AddVBAScript(enumVBAScriptType.VBAScriptFilter, gcolAllFilters, gcolAllfiltersPath, "VBAFilter.")
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the system registry and keeps a live instance of each system. The log file name is
    ''' stored first so that every library created here, and later, receives it.
    ''' </summary>
    Public Sub InitializeSystems(ByVal sAppPath As String, ByVal colPaths As SortedList, ByVal sLogFileName As String)
        Const cProcName As String = "InitializeSystems"
        Dim sNativeStack As String = String.Empty

        Try
            gcolAllSystems = New SortedList(New CaseInsensitiveComparer())
            gcolAllSystemsPath = New SortedList(New CaseInsensitiveComparer())
            gcolAllSystemObjects = New SortedList(New CaseInsensitiveComparer())

            ' Must precede GetLibraryByPath below, which passes msLogFileName to the library's
            ' InitError.
            msLogFileName = sLogFileName

            Dim oLibrary As CLibraryBase

            oLibrary = GetLibraryByPath(sAppPath, sAppPath + "\Dlls\OTSystems2008.dll")
            ' Passes False for bAuthorize, so systems in the product DLL skip the per-library
            ' authorization that plugin DLLs go through.
            InitializeSystemsByDllPath(sAppPath + "\Dlls\OTSystems2008.dll", oLibrary, False)
            If gcolAllSystems.Count = 0 Then
                CriticalError(TL("The installation is corrupt! %1 is missing or not properly registered. ", sAppPath + "\Dlls\OTSystems2008.dll") + "Reinstall the product, or contact technical support.")
            End If

            If goSecurity.OTXpress = False Then
                ' Plugin systems are loaded with bAuthorize True, which can trigger
                ' SystemsAuthorization once per DLL.
                InitializeSystemsByPath(sAppPath, sAppPath & "\Plugins\", "*.nsl*", colPaths)
                InitializeSystemsByPath(sAppPath, sAppPath & "\SDK\", "*.nsl*", colPaths)
            End If

            If goSecurity.AuthorizedPRO = True Then
                AddVBAScript(enumVBAScriptType.VBAScriptSystem, gcolAllSystems, gcolAllSystemsPath, gcolAllSystemObjects, "VBASystem.")
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Public version of the shared file walk for systems. It has its own filtered handler, so a
    ''' failure here is logged and ends only the scan of this directory.
    ''' </summary>
    Public Sub InitializeSystemsByPath(ByVal sAppPath As String, ByVal sDir As String, ByVal sFile As String, ByVal colPaths As SortedList)
        Const cProcName As String = "InitializeSystemsByPath"
        Dim sNativeStack As String = String.Empty

        Try
            ' Returning inside the Try still passes through the handler setup, but a missing
            ' directory simply registers nothing.
            If Not Directory.Exists(sDir) Then Exit Sub

            Dim sName As String
            Dim iPlugIns As Integer
            Dim sPath As String

            sName = Dir$(sDir & sFile, FileAttribute.Normal)

            While Len(sName) > 0
                sPath = Path.GetExtension(sName)

                If StrComp(sPath, ".DLL", CompareMethod.Text) = 0 Or StrComp(sPath, ".nsl", CompareMethod.Text) = 0 Then
                    Dim oLibrary As CLibraryBase
                    oLibrary = GetLibraryByPath(sAppPath, sDir & sName)
                    ' Each system is linked to the library found in its own file.
                    iPlugIns = InitializeSystemsByDllPath(sDir & sName, oLibrary, True)

                    If iPlugIns >= 0 Then
                        If colPaths.ContainsKey(sName) Then
                            colPaths(sName) = CInt(colPaths(sName)) + iPlugIns
                        Else
                            colPaths.Add(sName, iPlugIns)
                        End If
                    Else
                        System.IO.File.Move(sDir & sName, sDir & sName & ".IncompatibleVersion")
                    End If
                End If

                sName = Dir()
            End While

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Creates one instance of every CSystemBase type in the file, optionally runs library
    ''' authorization, and registers unique ShortNames with their live object. It returns the type
    ''' count, or -1 on scan failure.
    ''' </summary>
    Public Function InitializeSystemsByDllPath(ByVal sPath As String, ByVal oLibrary As CLibraryBase, ByVal bAuthorize As Boolean) As Integer
        Const cProcName As String = "InitializeSystemsByDllPath"
        Dim sNativeStack As String = String.Empty

        Try

            Dim bFirstAuthorization As Boolean = True
            Dim oType As Type = GetType(CSystemBase)
            Dim sPluginName() As String
            Dim iNumPluggins As Short
            Dim iPlugIn As Integer
            Dim iOTXpress As Integer
            Dim oSys As CSystemBase
            Dim iLibraryID As Integer

            If modTypeLibUtils.GetObjectsByBaseTypeNET(sPath, oType, sPluginName, iNumPluggins) Then
                For iPlugIn = 0 To iNumPluggins - 1
                    oSys = CVotingEngineLib.CreatePlottableObject(sPath, sPluginName(iPlugIn))
                    If oLibrary IsNot Nothing Then
                        oSys.Library = oLibrary
                    End If

                    ' bFirstAuthorization is local, so the flag resets for each DLL that is
                    ' processed.
                    If bAuthorize Then
                        iLibraryID = oSys.LibraryID
                        ' --- This call to AuthorizedSystem is actually to force mkprotect to populate its internal authorization array
                        If goSecurity.AuthorizedSystem(iLibraryID) = False And bFirstAuthorization Then
                            ' --- When the user has access to a library it does not mean that he can access only the systems
                            ' --- he/she has access to, but also everything inside that library. So, if checking library access makes sense
                            goSecurity.SystemsAuthorization(oLibrary, iLibraryID, sPath)
                            ' After the first unauthorized library triggers SystemsAuthorization,
                            ' later systems in the same DLL skip it. The And operator does not
                            ' short-circuit, however, so AuthorizedSystem is still called for each
                            ' of them.
                            bFirstAuthorization = False
                        End If
                    End If

                    ' Uniqueness is checked on ShortName, case-insensitively. A duplicate is
                    ' disposed at once, while an accepted system stays alive in
                    ' gcolAllSystemObjects.
                    If gcolAllSystems.Contains(oSys.ShortName) Then
                        Log(TL("System name is not unique! System '%1' is defined in: %2 and in %3", oSys.ShortName, gcolAllSystems(oSys.ShortName), sPluginName(iPlugIn)))
                        MsgBox(TL("System name is not unique! System '%1' is defined in: %2 and in %3", oSys.ShortName, gcolAllSystems(oSys.ShortName), sPluginName(iPlugIn)), vbExclamation, TL("Duplicate System"))
                        oSys.Dispose()
                    Else
                        gcolAllSystems.Add(oSys.ShortName, sPluginName(iPlugIn))
                        gcolAllSystemsPath.Add(sPluginName(iPlugIn), sPath)
                        ' Ownership of oSys passes to the object list, and TerminateSystems
                        ' disposes it later.
                        gcolAllSystemObjects.Add(oSys.ShortName, oSys)

                        If oSys.Proprietary = False Then iOTXpress += 1
                    End If
                Next

            Else
                Return -1
            End If

            If iOTXpress > 0 Then Log((sPath & ": ").PadRight(55) & "system-plugins: ".PadRight(25) & CStr(iOTXpress))
            InitializeSystemsByDllPath = iNumPluggins

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Instantiates the first library type found in the file and prepares it with the application
    ''' path and the log file name. It returns Nothing when the file holds none.
    ''' </summary>
    Private Function GetLibraryByPath(ByVal sAppPath As String, ByVal sPath As String) As CLibraryBase
        Dim oType As Type = GetType(CLibraryBase)
        Dim sPluginName() As String
        Dim iNumPluggins As Short
        Dim oLibrary As CLibraryBase
        Dim oObjHandle As System.Runtime.Remoting.ObjectHandle

        ' Searches the file for CLibraryBase types that match the given interface identifier and
        ' fills sPluginName and iNumPluggins with the results.
        GetObjectsByInterface(sPath, "{06A77A0C-5B15-46C0-87A8-3F52C664A888}", "", oType, False, True, sPluginName, iNumPluggins)
        If iNumPluggins > 0 Then
            ' CreateInstanceFrom loads the type from the file path and returns an ObjectHandle.
            ' Unwrap yields the object itself. Any further library types in the file are ignored.
            oObjHandle = System.Activator.CreateInstanceFrom(sPath, sPluginName(0))
            oLibrary = oObjHandle.Unwrap()
            oLibrary.AppPath = sAppPath
            ' msLogFileName is read at this moment, so a library created before SetLogFileName or
            ' InitializeSystems receives whatever value the field holds then.
            oLibrary.InitError(sAppPath, msLogFileName)
            Return oLibrary
        Else
            'no library on disk 
            Return Nothing
        End If


    End Function

    ''' <summary>
    ''' Disposes every kept system instance and replaces the list with an empty one. Repeated calls
    ''' are harmless, and the name and path lists survive.
    ''' </summary>
    Friend Sub TerminateSystems()
        'Destroy System objects
        If gcolAllSystemObjects Is Nothing Then Exit Sub

        Dim oSys As CSystemBase
        ' Release the system objects
        For Each oSys In gcolAllSystemObjects.Values
            ' --- Terminate the objects
            oSys.Dispose()

        Next

        ' --- Make sure everything is unloaded
        gcolAllSystemObjects = New SortedList(New CaseInsensitiveComparer())
    End Sub

    ''' <summary>
    ''' Reverse lookup from ProgID to the registered name, by linear value search. Only Indicator
    ''' and System are handled. Other plot types return Nothing, with bFound left False.
    ''' </summary>
    Public Function GetNameFromProgId(ByVal sProgId As String, ByVal nType As enuPlotType, ByRef bFound As Boolean) As String
        Const cProcName As String = "GetNameFromProgId"
        Dim sNativeStack As String = String.Empty

        Try
            Dim sName As String = Nothing

            bFound = False

            ' bFound is cleared before the lookup, so the caller sees False for every type without
            ' a branch here.
            Select Case nType
                Case enuPlotType.Indicator
                    If gcolAllIndicators.ContainsValue(sProgId) Then
                        sName = gcolAllIndicators.GetKey(gcolAllIndicators.IndexOfValue(sProgId))
                        bFound = True
                    End If
                Case enuPlotType.System
                    If gcolAllSystems.ContainsValue(sProgId) Then
                        sName = gcolAllSystems.GetKey(gcolAllSystems.IndexOfValue(sProgId))
                        bFound = True
                    End If
                ' These plot types have no registry here, so they fall through with no result.
                Case enuPlotType.Analyst
                Case enuPlotType.Custom
                Case enuPlotType.Telechart
            End Select

            Return sName
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Name-to-ProgID lookup. Keys compare case-insensitively, so "rsi" finds an entry stored as
    ''' "RSI". Plot types other than Indicator and System return Nothing with bFound False.
    ''' </summary>
    Public Function GetProgIDFromName(ByVal sName As String, ByVal nType As enuPlotType, ByRef bFound As Boolean) As String
        Const cProcName As String = "GetProgIDFromName"
        Dim sNativeStack As String = String.Empty

        Try
            Dim sProgID As String = Nothing
            bFound = False
            Select Case nType
                Case enuPlotType.Indicator
                    If gcolAllIndicators.ContainsKey(sName) Then
                        sProgID = gcolAllIndicators.Item(sName)
                        bFound = True
                    End If
                Case enuPlotType.System
                    If gcolAllSystems.ContainsKey(sName) Then
                        sProgID = gcolAllSystems.Item(sName)
                        bFound = True
                    End If
                Case enuPlotType.Analyst
                Case enuPlotType.Custom
                Case enuPlotType.Telechart
            End Select

            Return sProgID
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the strategy block registry from the voting engine's own DLL and, outside OTXpress,
    ''' from plugin directories. No VBA scripts are added for strategy blocks.
    ''' </summary>
    Public Sub InitializeStrategyBlocks(ByVal sAppPath As String, ByVal colPaths As SortedList)
        Const cProcName As String = "InitializeStrategyBlocks"
        Dim sNativeStack As String = String.Empty

        Try
            ' These generic lists use the default string comparer, so duplicate detection for
            ' blocks is case-sensitive, unlike every other registry in this module.
            gcolAllStrategyBlocks = New SortedList(Of String, String)
            gcolAllStrategyBlocksPath = New SortedList(Of String, String)
            ' The engine's own DLL is scanned first, and CriticalError follows if it yields no
            ' block.
            InitializeStrategyBlocksByDllPath(sAppPath + "\Dlls\OTVotingEngine2008.dll")
            If gcolAllStrategyBlocks.Count = 0 Then
                CriticalError(TL("The installation is corrupt! %1 is missing or not properly registered. ", sAppPath + "\Dlls\OTVotingEngine2008.dll") + "Reinstall the product, or contact technical support.")
            End If

            If goSecurity.OTXpress = False Then
                InitializeStrategyBlocksByPath(sAppPath + "\Plugins\", "*.nsl*", colPaths)
                InitializeStrategyBlocksByPath(sAppPath + "\SDK\", "*.nsl*", colPaths)
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Same file walk as the stop version. Counts accumulate under the bare file name, and files
    ''' that fail the scan are renamed with the ".IncompatibleVersion" suffix.
    ''' </summary>
    Private Sub InitializeStrategyBlocksByPath(ByVal sDir As String, ByVal sFile As String, ByVal colPaths As SortedList)
        If Not Directory.Exists(sDir) Then Exit Sub
        Dim sName As String
        Dim iPlugIns As Integer
        Dim sPath As String

        sName = Dir$(sDir & sFile, FileAttribute.Normal)

        While Len(sName) > 0
            sPath = Path.GetExtension(sName)
            If StrComp(sPath, ".DLL", CompareMethod.Text) = 0 Or StrComp(sPath, ".nsl", CompareMethod.Text) = 0 Then
                iPlugIns = InitializeStrategyBlocksByDllPath(sDir & sName)
                If iPlugIns >= 0 Then
                    If colPaths.ContainsKey(sName) Then
                        colPaths(sName) = CInt(colPaths(sName)) + iPlugIns
                    Else
                        colPaths.Add(sName, iPlugIns)
                    End If
                Else
                    System.IO.File.Move(sDir & sName, sDir & sName & ".IncompatibleVersion")
                End If

            End If

            sName = Dir()
        End While

    End Sub

    ''' <summary>
    ''' Creates each strategy block type to read its name and registers unique names with their
    ''' ProgID and path. It returns the type count, or -1 when the scan fails.
    ''' </summary>
    Private Function InitializeStrategyBlocksByDllPath(ByVal sPath As String) As Integer
        Dim oType As Type = GetType(CStrategyBlockBase)
        Dim sPluginName() As String
        Dim iNumPluggins As Short
        Dim iPlugIn As Integer
        Dim iOTXpress As Integer
        Dim oStrategyBlock As CStrategyBlockBase

        ' An early return keeps the loop below free of nesting. The -1 result tells the caller to
        ' rename the file.
        If Not modTypeLibUtils.GetObjectsByBaseTypeNET(sPath, oType, sPluginName, iNumPluggins) Then
            Return -1
        End If
        For iPlugIn = 0 To iNumPluggins - 1
            oStrategyBlock = CVotingEngineLib.CreateStrategyBlock(sPath, sPluginName(iPlugIn))

            If gcolAllStrategyBlocks.ContainsKey(oStrategyBlock.Name) Then
                Log(TL("StrategyBlock name is not unique! StrategyBlock '%1' is defined in: %2 and in %3", oStrategyBlock.Name, gcolAllStrategyBlocks.Item(oStrategyBlock.Name), sPluginName(iPlugIn)))
                MsgBox(TL("StrategyBlock name is not unique! StrategyBlock '%1' is defined in:\n- %2 \n\tand in \n- %3", oStrategyBlock.Name(), gcolAllStrategyBlocks.Item(oStrategyBlock.Name), sPluginName(iPlugIn)), vbExclamation, "Duplicate StrategyBlock")
            Else
                gcolAllStrategyBlocks.Add(oStrategyBlock.Name(), sPluginName(iPlugIn))
                gcolAllStrategyBlocksPath.Add(sPluginName(iPlugIn), sPath)
                ' Unlike the other plugin kinds, every accepted block is counted for the log line,
                ' with no Proprietary test.
                iOTXpress += 1
            End If
        Next

        If iOTXpress > 0 Then Log((sPath & ": ").PadRight(55) & "stategyblock-plugins: ".PadRight(25) & CStr(iOTXpress))
        Return iNumPluggins

    End Function

    ''' <summary>
    ''' Moves the stored version value into General/StrategyVersion the first time it runs, then
    ''' always writes the fixed version string to Default/Version.
    ''' </summary>
    Public Sub UpdateVersion(ByRef oIni As CIni)
        Const cProcName As String = "UpdateVersion"
        Dim sNativeStack As String = String.Empty

        Try

            Dim sOldVersion As String
            Dim sVersion As String

            ' Both keys read "" when missing, so an absent StrategyVersion is treated the same as
            ' an empty one.
            sOldVersion = oIni.LoadData("Default", "Version", "")
            sVersion = oIni.LoadData("General", "StrategyVersion", "")

            ' Example: Default/Version "X" with no StrategyVersion leads to StrategyVersion "X"
            ' and Default/Version set to the fixed string. On the next run StrategyVersion is no
            ' longer empty, so only Default/Version is written.
            If sVersion = "" Then
                'We are updating from version prior to 2005R1 !!!
                oIni.SaveData("General", "StrategyVersion", sOldVersion)
                oIni.SaveData("Default", "Version", "2005 R1")
            Else
                oIni.SaveData("Default", "Version", "2005 R1")
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeStack, False)
        End Try
    End Sub
End Module
