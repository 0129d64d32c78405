' Collects diagnostic information about an installed product and writes it to the text log
' otclnlog.txt, driven by sections of Database\otcln.ini under gsAppPath. GetLists loads one INI
' section as a SortedList. GetRegistryValues treats each value as a registry path to log,
' CompareFileVersions treats each key as a file name and each value as a required version, and
' UpdateINIFile writes the versions found on disk back into the section. GetProductInfo must run
' before CompareFileVersions, because it fills the module fields that replace the tokens MainVer,
' VB6MainVer and InteropVer in required versions. Every output line goes through eLog, and each
' method except GetProductInfo wraps its body in a Try whose Catch runs only when
' FilterNativeException accepts the exception, then hands the stack and native text to LogError.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Strings
Imports System.Runtime.InteropServices
Imports dao
Imports VersionCheck.CDotNetVersionInfo
Imports System.Windows.Forms
Imports VersionCheck.CIni
Imports VersionCheck.modOTError

Public Module modMain

    Public gbAutoTesting As Boolean = False
    Public gnInternetTimeout As Integer = 10

    Private msVB6MainVer, msMainVer, msInteropVer As String

    ''' <summary>
    ''' The values match the classic Visual Basic MousePointer constants, 0 through 15 plus 99 for a
    ''' custom cursor.
    ''' </summary>
    Public Enum enuMousePointers
        enuDefault = 0
        enuArrow = 1
        enuCrossHair = 2
        enuIBeam = 3
        enuIconPointer = 4
        enuSizePointer = 5
        enuSizeNESW = 6
        enuSizeNS = 7
        enuSizeNWSE = 8
        enuSizeWE = 9
        enuUpArrow = 10
        enuHourGlass = 11
        enuNoDrop = 12
        enuArrowHourGlass = 13
        enuArrowQuestion = 14
        enuSizeAll = 15
        enuCustom = 99
    End Enum

    ''' <summary>
    ''' Stores the given DAO engine in goDBEngine; an exception from the assignment is logged only
    ''' if FilterNativeException accepts it.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Sub SetDBEngine(ByVal oDBEngine As DBEngine)
        Dim nativeInfoStack As String
        nativeInfoStack = String.Empty

        Try
            goDBEngine = oDBEngine
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, nativeInfoStack)
            ' This runs only when FilterNativeException returns True. The stack trace and whatever
            ' text nativeInfoStack then holds are combined into one log entry, and the exception
            ' is not rethrown.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeInfoStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the full executable path of each running process to the log, one line per process.
    ''' </summary>
    Public Sub LogRunningProcesses()
        Dim nativeInfoStack As String
        nativeInfoStack = String.Empty

        Try
            Dim i As Integer, p2Name As String
            ' Get processes list.
            Dim localAllProcesses As Process() = Process.GetProcesses()
            ' Loop through each process.
            For i = 0 To localAllProcesses.GetLength(0) - 1
                ' MainModule throws for processes the caller cannot open, such as some system
                ' processes; those get an empty name and are left out of the log.
                Try
                    p2Name = localAllProcesses(i).MainModule.FileName
                Catch ex As Exception
                    p2Name = ""
                End Try

                If p2Name <> "" Then
                    eLog(p2Name)
                End If
            Next i
            Exit Sub
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, nativeInfoStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeInfoStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Loads one section of otcln.ini as a SortedList ordered by key. When bKeys is True, oKeys
    ''' receives the list's key view, whose index i pairs with GetByIndex(i) on the returned list;
    ''' otherwise oKeys is left as passed.
    ''' </summary>
    Public Function GetLists(ByVal sSection As String, ByVal bKeys As Boolean, ByRef oKeys As IList) As SortedList
        Dim nativeInfoStack As String
        nativeInfoStack = String.Empty

        Try
            Dim oList As SortedList, sINIFile As String
            ' The INI path is fixed under gsAppPath\Database, and UpdateINIFile writes to the same
            ' file.
            sINIFile = gsAppPath & "\Database\otcln.ini"
            oList = LoadSectionFromIni(sINIFile, sSection, "")

            If bKeys = True Then
                oKeys = oList.GetKeyList
            End If

            GetLists = oList
            Exit Function
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, nativeInfoStack)
            ' If this Catch runs, the function returns Nothing, since GetLists was never assigned.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeInfoStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Opens sSubKey read-only under the hive named by sMainKey and returns the value named sKey; a
    ''' Nothing sKey reads the key's default value. An unknown hive name or a missing subkey both
    ''' give the text "not found", while a present key lacking the value gives Nothing. A caught
    ''' exception also returns Nothing.
    ''' </summary>
    Public Function ReadRegistry(ByVal sMainKey As String, ByVal sSubKey As String, ByVal sKey As String) As String
        Dim nativeInfoStack As String
        nativeInfoStack = String.Empty

        Try
            Dim oRegKey As Microsoft.Win32.RegistryKey
            Select Case sMainKey
                Case "HKEY_CLASSES_ROOT"
                    oRegKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(sSubKey, False)
                Case "HKEY_CURRENT_USER"
                    oRegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sSubKey, False)
                Case "HKEY_LOCAL_MACHINE"
                    oRegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sSubKey, False)
                Case "HKEY_USERS"
                    oRegKey = Microsoft.Win32.Registry.Users.OpenSubKey(sSubKey, False)
                Case "HKEY_PERFORMANCE_DATA"
                    oRegKey = Microsoft.Win32.Registry.PerformanceData.OpenSubKey(sSubKey, False)
                Case "HKEY_CURRENT_CONFIG"
                    oRegKey = Microsoft.Win32.Registry.CurrentConfig.OpenSubKey(sSubKey, False)
                Case "HKEY_DYN_DATA"
                    oRegKey = Microsoft.Win32.Registry.DynData.OpenSubKey(sSubKey, False)
            End Select
            If oRegKey Is Nothing = True Then
                ReadRegistry = "not found"
            Else
                ' With Option Strict Off, the Object from GetValue is converted to String
                ' implicitly; the key is opened, and so closed, only on this path.
                ReadRegistry = oRegKey.GetValue(sKey)
                oRegKey.Close()
            End If
            Exit Function
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, nativeInfoStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeInfoStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Logs registry data for each value in an INI section, framed by header and footer lines. With
    ''' bVersion True, each entry names a key whose default value is a file path, and that file's
    ''' four-part version is logged beside it. Otherwise the text after the last backslash is the
    ''' value name, and that value is logged.
    ''' </summary>
    Public Sub GetRegistryValues(ByVal sSection As String, ByVal bVersion As Boolean)
        Dim nativeInfoStack As String
        nativeInfoStack = String.Empty

        Try
            Dim oList As SortedList, i As Integer, sKey As String, sFileVersion As String
            Dim sMainKey As String, sSubKey As String
            Dim sValue As String
            Dim s As String, sType As String

            ' Only the INI values are used here; the INI key names play no part.
            oList = GetLists(sSection, False, Nothing)
            If oList.Count = 0 Then Exit Sub
            If bVersion = True Then
                sType = " VERSIONS"
            Else
                sType = " ENTRIES"
            End If
            eLog("")
            eLog("-----------------------------------------CHECKING REGISTRY" & sType & "------------------------------------------")
            eLog("")
            For i = 0 To oList.Count - 1
                ' sSubKey is rebuilt for each entry and keeps its trailing backslash.
                sSubKey = ""
                sKey = oList.GetByIndex(i)
                s = sKey
                ' Each entry must hold a hive name, a backslash and a path; e.g.
                ' HKEY_LOCAL_MACHINE\SOFTWARE\A\B gives hive HKEY_LOCAL_MACHINE and subkey
                ' SOFTWARE\A\, and the text after the last backslash is read as the value name for entries.
                sMainKey = Mid(s, 1, InStr(s, "\") - 1)
                s = Mid(s, InStr(s, "\") + 1)
                ' Moves every segment that still has a backslash after it into sSubKey, so s ends
                ' holding only the last segment.
                While InStr(s, "\") <> 0
                    sSubKey = sSubKey & Mid(s, 1, InStr(s, "\"))
                    s = Mid(s, InStr(s, "\") + 1)
                End While
                If bVersion = True Then
                    ' Passing Nothing asks ReadRegistry for the key's default value, which this
                    ' branch treats as a file path.
                    sValue = ReadRegistry(sMainKey, sSubKey, Nothing)
                    If sValue = "not found" Then
                        sFileVersion = "N/A"
                    Else
                        sFileVersion = CStr(FileVersionInfo.GetVersionInfo(sValue).FileMajorPart) & "." & CStr(FileVersionInfo.GetVersionInfo(sValue).FileMinorPart) & "." & CStr(FileVersionInfo.GetVersionInfo(sValue).FileBuildPart) & "." & CStr(FileVersionInfo.GetVersionInfo(sValue).FilePrivatePart)
                    End If
                    eLog("Registry key " & sKey)
                    eLog(vbTab & vbTab & sValue & " = " & sFileVersion)
                Else
                    sValue = ReadRegistry(sMainKey, sSubKey, s)
                    eLog(sKey)
                    eLog(vbTab & vbTab & sValue)
                End If
                eLog("")
            Next
            eLog("---------------------------------------END CHECKING REGISTRY" & sType & "----------------------------------------")
            eLog("")
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, nativeInfoStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeInfoStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Checks each file of an INI section against its required version and logs one aligned row per
    ''' file, with a result of current:, newer: or *error*. The section name picks the directory.
    ''' Keys are file names, and values are versions or the tokens MainVer, VB6MainVer and
    ''' InteropVer. The status label on oForm shows the file being checked.
    ''' </summary>
    Public Sub CompareFileVersions(ByVal sSection As String, ByVal bOptionalFiles As Boolean, ByRef oForm As frmMain)
        Dim nativeInfoStack As String
        nativeInfoStack = String.Empty

        Try
            Dim oKey As IList, oList As SortedList, sFileKey As String, sThisVer As String
            Dim sTestVer As String, sFileVer() As String
            Dim sKey As String, bTestVer As Boolean, bFileVer As Boolean, lFileVerNum As Integer
            Dim sTestVerNum As Integer, bInGac As Boolean, nCount As Integer, lFound As Integer
            Dim sProductDir As String, i As Integer, sLen25 As String, sNumber As String
            Dim sLen30 As String, sLen10 As String, sDac As String, sResult As String
            Dim asTempArr() As String
            Dim lCntr As Integer

            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

            ' oKey is the key view of oList, so oKey(lCntr) and oList.GetByIndex(lCntr) always
            ' refer to the same entry.
            oList = GetLists(sSection, True, oKey)
            If oList.Count = 0 Then Exit Sub
            nCount = oList.Count
            ' A section not listed here leaves sProductDir as Nothing, so the path becomes just a
            ' backslash plus the file name.
            Select Case sSection
                Case "WINSYSDIR"
                    sProductDir = gsWinSysDir
                Case "WINDIR"
                    sProductDir = gsWinDir
                Case "TEMPDIR"
                    sProductDir = gsTempDir
                Case "OTDIR"
                    sProductDir = gsProductDir
                Case "OTDIRDlls"
                    sProductDir = gsProductDir & "\Dlls"
                Case "PLUGINS"
                    sProductDir = gsProductDir & "\Plugins"
                Case "ROOTDIR"
                    sProductDir = gsWinDrive
                Case "MSADO"
                    sProductDir = gsCommonDir & "\microsoft shared\ADO"
                Case "SYSADO"
                    sProductDir = gsCommonDir & "\system\ado"
                Case "MSDAO"
                    sProductDir = gsCommonDir & "\microsoft shared\dao"
            End Select
            sProductDir = sProductDir & "\"

            eLog(" ")
            eLog("Beginning File Comparison [" & sProductDir & "]: " & Now())
            eLog(nCount & " Files to compare")
            eLog(" ")

            ' sets the length of fields to be line up the following sResult
            sResult = "Result".PadRight(12)
            sFileKey = "FileName".PadRight(33)
            sThisVer = "Current Version".PadRight(20)
            sTestVer = "Required Version".PadRight(20)
            ' PadRight never shortens a string, so ".Net - DAC" at width 4, and any file name over
            ' 33 characters, keep their full length and push later columns to the right.
            sDac = ".Net - DAC".PadRight(4)

            eLog(sResult & vbTab & sFileKey & sThisVer & sTestVer & sDac)
            sResult = "------".PadRight(12)
            sFileKey = "--------".PadRight(33)
            sThisVer = "---------------".PadRight(20)
            sTestVer = "----------------".PadRight(20)
            sDac = "----------".PadRight(4)
            eLog(sResult & vbTab & sFileKey & sThisVer & sTestVer & sDac)


            For lCntr = 0 To nCount - 1
                sDac = ""

                sFileKey = CStr(oKey(lCntr))
                oForm.lblstatus1.Text = sFileKey
                ' Refresh repaints the form so the label changes are visible while this loop runs.
                oForm.Refresh()

                sTestVer = CStr(oList.GetByIndex(lCntr))

                ' Tokens are swapped for the versions that GetProductInfo derived from the product
                ' executable.
                Select Case sTestVer
                    Case "MainVer"
                        sTestVer = msMainVer
                    Case "VB6MainVer"
                        sTestVer = msVB6MainVer
                    Case "InteropVer"
                        sTestVer = msInteropVer
                End Select

                If FileExists(sProductDir & sFileKey) = True Then
                    ' A file that IsValidTypeLibNET accepts is handled as a .NET assembly. Its DAC
                    ' column reads Yes, then Yes or No depending on IsAssemblyInGAC, and only
                    ' outside the GAC is its version read with GetAssemblyVersion.
                    bFileVer = IsValidTypeLibNET(sProductDir & sFileKey)
                    If bFileVer = False Then
                        sThisVer = CStr(FileVersionInfo.GetVersionInfo(sProductDir & sFileKey).FileMajorPart) & "." & CStr(FileVersionInfo.GetVersionInfo(sProductDir & sFileKey).FileMinorPart) & "." & CStr(FileVersionInfo.GetVersionInfo(sProductDir & sFileKey).FileBuildPart) & "." & CStr(FileVersionInfo.GetVersionInfo(sProductDir & sFileKey).FilePrivatePart)
                        sDac = " No"
                        bInGac = False
                    Else
                        bInGac = True
                        ' sThisVer is not assigned in this method on this branch, so the compared
                        ' version is whatever sThisVer holds after IsAssemblyInGAC returns.
                        If IsAssemblyInGAC(sFileKey, sThisVer) = True Then
                            bTestVer = True
                            sDac = " Yes - Yes"
                        Else
                            sThisVer = GetAssemblyVersion(sProductDir & sFileKey)
                            bTestVer = False
                            sDac = " Yes - No"
                        End If
                    End If
                Else
                    sThisVer = "N/A"
                    sDac = ""
                End If
                If sThisVer <> "N/A" Then
                    sFileVer = Split(sThisVer, ".")
                    asTempArr = Split(sTestVer, ".")

                    sResult = "current:"
                    lFound = 0
                    ' The loop runs over the parts of the current version and indexes the required
                    ' version at the same position.
                    For lFound = 0 To UBound(sFileVer)
                        If IsNumeric(sFileVer(lFound)) = True Then
                            ' Each part is converted with CInt, so it must lie in the Integer
                            ' range.
                            lFileVerNum = CInt(sFileVer(lFound))
                            sTestVerNum = CInt(asTempArr(lFound))
                            If lFileVerNum < sTestVerNum Then
                                sResult = "*error*"
                                Exit For
                            ElseIf lFileVerNum > sTestVerNum Then
                                sResult = "newer:"
                                Exit For
                            End If
                        Else
                            sResult = "*error*"
                            Exit For
                        End If
                    Next lFound
                Else
                    sResult = "*error*"
                End If

                sResult = sResult.PadRight(12)
                sFileKey = sFileKey.PadRight(33)
                sThisVer = sThisVer.PadRight(20)
                sTestVer = sTestVer.PadRight(20)
                ' With bOptionalFiles True, the rows are computed but not logged; only the two
                ' header lines are written.
                If bOptionalFiles = False Then
                    eLog(sResult & vbTab & sFileKey & sThisVer & sTestVer & sDac)
                End If
            Next

            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default


        Catch ex As Exception When FilterNativeException(IntPtr.Zero, nativeInfoStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeInfoStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Logs, for .NET Framework 1.0 through 3.5, whether each version is installed and its service
    ''' pack level. The level comes from the SortedList that GetAllInstalledFrameworkSPLevel fills,
    ''' keyed by FrameworkVersion.
    ''' </summary>
    Public Sub CheckDotNetVersions()
        Dim nativeInfoStack As String
        nativeInfoStack = String.Empty

        Try
            Dim d() As FrameworkVersion = {FrameworkVersion.Fx10, FrameworkVersion.Fx11, FrameworkVersion.Fx20, _
            FrameworkVersion.Fx30, FrameworkVersion.Fx35}

            Dim v As FrameworkVersion
            Dim p As String = ""
            Dim spinstalled As SortedList

            CDotNetVersionInfo.GetAllInstalledFrameworkSPLevel(spinstalled)
            eLog(New String("-"c, 40) & "Checking .NET Installs" & New String("-"c, 40))
            eLog(" ")
            For Each v In d
                p = CDotNetVersionInfo.GetFrameworkName(v) & "  -  "

                If CDotNetVersionInfo.IsInstalled(v) = True Then
                    p = p & "Installed"
                    ' A missing entry and a level of "0" both print the no-service-pack note; a
                    ' stored 1 prints ", SP 1".
                    If spinstalled.ContainsKey(v) AndAlso Not spinstalled.Item(v).ToString() = "0" Then
                        p = p & ", SP " & spinstalled.Item(v).ToString()
                    Else
                        p = p & " (No service pack installed)"
                    End If
                Else
                    p = p & "Not Installed"
                End If

                eLog(p)
            Next
            eLog(" ")
            eLog(New String("-"c, 39) & "Done Checking .NET Installs" & New String("-"c, 38))
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, nativeInfoStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeInfoStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the versions found on disk back into the INI section, so later comparisons use them
    ''' as the required versions. A key is rewritten only when its file exists, its version is
    ''' nonempty, and it differs from the stored text. A token such as MainVer never equals a
    ''' version string, so such entries are replaced whenever the file is present.
    ''' </summary>
    Public Sub UpdateINIFile(ByVal sSection As String, ByRef oForm As frmMain)
        Dim nativeInfoStack As String
        nativeInfoStack = String.Empty

        Try
            Dim oKey As IList, oList As SortedList, sFileKey As String, sThisVer As String
            Dim sTestVer As String, lCntr As Integer, nCount As Integer
            Dim sProductDir As String

            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

            oList = GetLists(sSection, True, oKey)
            If oList.Count = 0 Then Exit Sub
            nCount = oList.Count
            ' Only these six sections map to a directory here; any other section leaves
            ' sProductDir as Nothing, so the path starts with a bare backslash.
            Select Case sSection
                Case "WINSYSDIR"
                    sProductDir = gsWinSysDir
                Case "WINDIR"
                    sProductDir = gsWinDir
                Case "TEMPDIR"
                    sProductDir = gsTempDir
                Case "OTDIR"
                    sProductDir = gsProductDir
                Case "OTDIRDlls"
                    sProductDir = gsProductDir & "\Dlls"
                Case "ROOTDIR"
                    sProductDir = gsWinDrive
            End Select
            sProductDir = sProductDir & "\"
            eLog("File Comparison [" & sSection & "]: " & Now())
            eLog(nCount & " Files to compare")
            eLog("File Version, Reference Version ")
            eLog("--------------")
            For lCntr = 0 To nCount - 1
                sFileKey = CStr(oKey(lCntr))
                sTestVer = CStr(oList.GetByIndex(lCntr))
                oForm.lblstatus1.Text = sFileKey
                oForm.Refresh()
                If FileExists(sProductDir & sFileKey) = True Then
                    ' This is always the file version from the version resource, even for files
                    ' that CompareFileVersions would treat as .NET assemblies.
                    sThisVer = CStr(FileVersionInfo.GetVersionInfo(sProductDir & sFileKey).FileMajorPart) & "." & CStr(FileVersionInfo.GetVersionInfo(sProductDir & sFileKey).FileMinorPart) & "." & CStr(FileVersionInfo.GetVersionInfo(sProductDir & sFileKey).FileBuildPart) & "." & CStr(FileVersionInfo.GetVersionInfo(sProductDir & sFileKey).FilePrivatePart)
                Else
                    sThisVer = "N/A"
                End If
                If sThisVer <> sTestVer And sThisVer <> "N/A" And sThisVer <> "" Then
                    SaveStringToIni(gsAppPath & "\Database\otcln.ini", sSection, sFileKey, sThisVer)
                End If
            Next
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
            Exit Sub
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, nativeInfoStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeInfoStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Appends one line to otclnlog.txt under AppPath, not gsAppPath. The file is opened and closed
    ''' on each call, so every line is written out before the next. Trim removes leading and
    ''' trailing spaces, so a message of " " writes an empty line.
    ''' </summary>
    Public Sub eLog(ByVal sMsg As String)
        Dim nativeInfoStack As String
        nativeInfoStack = String.Empty

        Try
            Dim nFileNum As Integer

            sMsg = Trim(sMsg)
            nFileNum = FreeFile()
            FileOpen(nFileNum, AppPath & "\otclnlog.txt", OpenMode.Append)
            PrintLine(nFileNum, sMsg)
            FileClose(nFileNum)

            Exit Sub
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, nativeInfoStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeInfoStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the product executable name, display name and project INI name from the GENERAL
    ''' section of otcln.ini. It then looks up the executable's folder under the App Paths registry
    ''' key and derives the three token versions from the executable's file version. Unlike the
    ''' other methods it has no Try, so its exceptions go to the caller.
    ''' </summary>
    Friend Sub GetProductInfo(ByRef sProductExe As String, ByRef sProductName As String, ByRef sProductDir As String, ByRef sProductINI As String)
        sProductExe = LoadStringFromIni(gsAppPath & "\Database\otcln.ini", "GENERAL", "PRODUCT", "")
        sProductName = LoadStringFromIni(gsAppPath & "\Database\otcln.ini", "GENERAL", "ProductName", "")
        sProductINI = LoadStringFromIni(gsAppPath & "\Database\otcln.ini", "GENERAL", "ProjectINI", "")
        ' These defaults stay in place when the directory is not found, so tokens still resolve to
        ' 0.0.0.0.
        msMainVer = "0.0.0.0"
        msVB6MainVer = "0.0.0.0"
        msInteropVer = "0.0.0.0"
        sProductDir = ReadRegistry("HKEY_LOCAL_MACHINE", "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\" & sProductExe, "Path")

        If LCase(sProductDir) <> "not found" Then
            Log("OmniTrader(" & sProductExe & ") - Directory found")
            Log(sProductDir)

            Dim vmajor As String
            Dim vminor As String
            Dim vrevision As String
            Dim vBuild As String

            vmajor = CStr(FileVersionInfo.GetVersionInfo(sProductDir & "\" & sProductExe).FileMajorPart)
            vminor = CStr(FileVersionInfo.GetVersionInfo(sProductDir & "\" & sProductExe).FileMinorPart)
            vrevision = CStr(FileVersionInfo.GetVersionInfo(sProductDir & "\" & sProductExe).FileBuildPart)
            vBuild = CStr(FileVersionInfo.GetVersionInfo(sProductDir & "\" & sProductExe).FilePrivatePart)

            msVB6MainVer = vmajor & "." & vminor & "." & vrevision & "." & vBuild
            msMainVer = vmajor & "." & Mid(vBuild, 1, 1) & "." & vminor & "." & vrevision
            msInteropVer = vmajor & "." & vminor & ".0.0"

            If msMainVer = "0.0.0.0" Or msVB6MainVer = "0.0.0.0" Or msInteropVer = "0.0.0.0" Then
                Log("Unable To find default version")
            End If
        Else
            Log("OmniTrader Directory Not Found")
        End If
    End Sub

    ''' <summary>
    ''' Replaces occurrences of sChar in sStr in place. With bAll True, each pass searches again
    ''' from the start and stops after 200 replacements, so replacing "-" with "--" in "a-b" keeps
    ''' matching the first dash until that cap. With bAll False, the search resumes just after the
    ''' inserted text, so replacements are never rescanned and every later match is still replaced.
    ''' </summary>
    Public Sub ReplaceChar(ByRef sStr As String, ByVal sChar As String, ByVal sReplace As String, ByVal nCompareMode As CompareMethod, ByVal bAll As Boolean)
        Dim nativeInfoStack As String
        nativeInfoStack = String.Empty

        Try
            Dim sNewString As String, nPos As Integer, nCntr As Integer

            nCntr = 0
            nPos = InStr(1, sStr, sChar, nCompareMode)
            Do While nPos > 0 And nCntr < 200
                sNewString = Left(sStr, nPos - 1)
                sNewString = sNewString & sReplace
                sNewString = sNewString & Mid(sStr, nPos + Len(sChar))
                sStr = sNewString
                If bAll = True Then
                    nPos = InStr(1, sStr, sChar, nCompareMode)
                    nCntr = nCntr + 1
                Else
                    nPos = InStr(nPos + Len(sReplace), sStr, sChar, nCompareMode)
                End If
            Loop
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, nativeInfoStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeInfoStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Cuts sz at its first null character and then trims spaces; for example, "abc " followed by a
    ''' null and "xyz" becomes "abc".
    ''' </summary>
    Public Sub FixZStr(ByRef sz As String)
        Dim nativeInfoStack As String
        nativeInfoStack = String.Empty

        Try
            Dim i As Integer

            i = InStr(sz, vbNullChar)
            If i > 0 Then sz = Left(sz, i - 1)
            sz = Trim(sz)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, nativeInfoStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeInfoStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the machine-wide application data folder with \PriveRel appended, creating that
    ''' folder if needed. An empty system path returns an empty string, and a caught exception
    ''' returns Nothing.
    ''' </summary>
    Public Function GetDirectoryCommonApplicationData() As String
        Dim nativeInfoStack As String
        nativeInfoStack = String.Empty

        Try
            Dim sRetDir As String
            sRetDir = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)

            If sRetDir.Length = 0 Then
                GetDirectoryCommonApplicationData = ""
                Exit Function
            Else
                sRetDir += "\PriveRel"
                If System.IO.Directory.Exists(sRetDir) = False Then
                    System.IO.Directory.CreateDirectory(sRetDir)
                End If

                GetDirectoryCommonApplicationData = sRetDir
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, nativeInfoStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeInfoStack, False)
        End Try
    End Function
End Module
