' Shared helpers for INI settings, the OmniData folder location, a per-machine identifier, vendor
' symbol translation, connection handles and exception triage. The INI path comes from
' GetNirvanaIniFile and flows through GetOmniDataPath and SetOmniDataPath into the Load/Save
' helpers, which call GPPS, WPPS and GPPI. InitializeGlobals and TerminateGlobals bracket a
' session: the first registers the vendor database in mnTranslation and moTranslation, caches
' gsComputerId and starts the data globals, and the second unregisters and clears them. Every
' method except GetDefaultOmniDataPath and CheckException uses the same filtered Try/Catch, which
' logs through LogError and then returns the type's default value.
Option Explicit On

Imports System.Math
Imports System.Collections.Generic
Imports System.Runtime.InteropServices

Imports AlbeTix.modOTError

Module modGeneral

    ''' <summary>
    ''' Members take the implicit values 0, 1 and 2 in declaration order, so reordering them changes
    ''' any number already stored or compared.
    ''' </summary>
    Public Enum enuFundsGroups
        All
        AL
        MZ
    End Enum

#Region "INI File Load/Save Functions"

#Region "*** Dll Declares for Load/Save INI ***"
    'Dll declarations for loading/saving data to/from the INI files
#If False Then ' kernel32 is not here: GPPS, WPPS and GPPI are managed, in modGeneral.IniFiles.vb
    ''' <summary>
    ''' The #If False block keeps these Declare lines out of the build, so the GPPS, WPPS and GPPI
    ''' calls below bind to other definitions with these same parameter lists.
    ''' </summary>
    Private Declare Function GPPS Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal sSection As String, ByVal sItem As String, ByVal sDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Private Declare Function WPPS Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal sSection As String, ByVal sItem As String, ByVal sValue As String, ByVal sFileName As String) As Integer
    Private Declare Function GPPI Lib "kernel32" Alias "GetPrivateProfileIntA" (ByVal sSection As String, ByVal sItem As String, ByVal nDefault As Integer, ByVal lpFileName As String) As Integer
#End If
#End Region

    ''' <summary>
    ''' If the MsgBox call fails and the exception is caught, the result stays at its default of 0,
    ''' which matches no named MsgBoxResult member, so checks against Yes, No, OK or Cancel all
    ''' fail.
    ''' </summary>
    Public Function NSMsgBox(ByVal sMessage As String, ByVal nStyle As MsgBoxStyle, ByVal sTitle As String) As MsgBoxResult

        Dim sNativeInfo As String = String.Empty

        Try

            NSMsgBox = gctlOmniScans.MsgBox(sMessage, nStyle, sTitle)

            Exit Function
        Catch excep As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            ' This handler runs only when FilterNativeException returns True. Whatever sNativeInfo
            ' holds after the filter has run is appended to the logged stack, and the exception is
            ' not rethrown, so the caller gets the default result.
            LogError(excep, _
                     Err.Number, _
                     Err.Description, _
                     excep.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & _
                     sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' A new CUtility is created on every call, and NIRVANA.INI is placed directly in the folder
    ''' returned by GetDirectoryCommonApplicationData. A caught failure yields Nothing.
    ''' </summary>
    Public Function GetNirvanaIniFile() As String
        Dim sNativeInfo As String = String.Empty

        Try
            Dim oUtl As OTUtility2008.CUtility

            oUtl = New OTUtility2008.CUtility
            GetNirvanaIniFile = oUtl.GetDirectoryCommonApplicationData & "\NIRVANA.INI"

            Exit Function
        Catch excep As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(excep, _
                     Err.Number, _
                     Err.Description, _
                     excep.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & _
                     sNativeInfo, False)
        End Try

    End Function
    ''' <summary>
    ''' Reads the Path key of the OmniData section, the same key that SetOmniDataPath writes.
    ''' </summary>
    Public Function GetOmniDataPath() As String

        Dim sNativeInfo As String = String.Empty

        Try

            ' GetDefaultOmniDataPath is evaluated as an argument on every call, even when the key
            ' exists. Because it has no Try block of its own, any exception it raises lands in the
            ' handler below.
            GetOmniDataPath = LoadStringFromIni(GetNirvanaIniFile(), "OmniData", "Path", GetDefaultOmniDataPath)

            Exit Function
        Catch excep As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(excep, _
                     Err.Number, _
                     Err.Description, _
                     excep.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & _
                     sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Writes to the same section and key that GetOmniDataPath reads, so a later GetOmniDataPath
    ''' returns this value in place of the default.
    ''' </summary>
    Public Sub SetOmniDataPath(ByVal sPath As String)
        Dim sNativeInfo As String = String.Empty

        Try
            SaveStringToIni(GetNirvanaIniFile(), "OmniData", "Path", sPath)

            Exit Sub
        Catch excep As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(excep, _
                     Err.Number, _
                     Err.Description, _
                     excep.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & _
                     sNativeInfo, False)
        End Try

    End Sub

#Region "*** Save/Load to/from Int/String INIs ***"

    ''' <summary>
    ''' The buffer grows in steps of 50 characters until the value fits. nStringSize starts at 0, so
    ''' the first pass uses 50.
    ''' </summary>
    Public Function LoadStringFromIni(ByVal sPath As String, ByVal sSection As String, ByVal sItem As String, ByVal sDefault As String) As String
        'Load the String individual value from the filename passed
        Dim nStringSize As Integer
        Dim nRetVal As Integer
        Dim sBuffer As String

        Dim sNativeInfo As String = String.Empty

        Try
            Do
                ' The loop relies on GPPS following GetPrivateProfileString's rule that a
                ' truncated value returns nSize - 1. For a 70-character value, the 50-character
                ' pass returns 49, so the loop repeats. The 100-character pass returns 70, which
                ' is less than 99, so the loop stops. A value of exactly 49 characters also costs
                ' one extra pass.
                nStringSize += 50
                sBuffer = New String(Chr(0), nStringSize)
                nRetVal = GPPS(sSection, sItem, sDefault, sBuffer, nStringSize, sPath)
            Loop While nRetVal >= nStringSize - 1

            ' The buffer is cut at its first NUL by CString and then trimmed of surrounding
            ' spaces, so leading or trailing blanks in the stored value are lost.
            LoadStringFromIni = Trim(CString(sBuffer))

            Exit Function
        Catch excep As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(excep, _
                     Err.Number, _
                     Err.Description, _
                     excep.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & _
                     sNativeInfo, False)
        End Try

    End Function

    Public Sub SaveStringToIni(ByVal sPath As String, ByVal sSection As String, ByVal sItem As String, ByVal sValue As String)
        'Save the String to an individual value from the filename passed
        Dim sNativeInfo As String = String.Empty

        Try
            ' The return value of WPPS is discarded, so the caller gets no indication of whether
            ' the write happened.
            WPPS(sSection, sItem, sValue, sPath)

            Exit Sub
        Catch excep As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(excep, _
                     Err.Number, _
                     Err.Description, _
                     excep.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & _
                     sNativeInfo, False)
        End Try

    End Sub

    Public Function LoadIntFromIni(ByVal sPath As String, ByVal sSection As String, ByVal sItem As String, ByVal nDefault As Integer) As Integer
        'Load the Integer individual value from the filename passed
        Dim sNativeInfo As String = String.Empty
        Try
            ' The value comes straight from GPPI. With GetPrivateProfileInt semantics, nDefault is
            ' returned when the key is absent.
            LoadIntFromIni = GPPI(sSection, sItem, nDefault, sPath)

            Exit Function
        Catch excep As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(excep, _
                     Err.Number, _
                     Err.Description, _
                     excep.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & _
                     sNativeInfo, False)
        End Try

    End Function

    Public Sub SaveIntToIni(ByVal sPath As String, ByVal sSection As String, ByVal sItem As String, ByVal nValue As Integer)
        'Save the Integer to an individual value from the filename passed
        Dim sNativeInfo As String = String.Empty

        Try
            ' The integer is stored as the text produced by OTUtility2008.NumericToUS, and that
            ' text is what LoadIntFromIni later parses through GPPI.
            WPPS(sSection, sItem, OTUtility2008.NumericToUS(nValue), sPath)

            Exit Sub
        Catch excep As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(excep, _
                     Err.Number, _
                     Err.Description, _
                     excep.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & _
                     sNativeInfo, False)
        End Try

    End Sub


#End Region

#End Region

    Public Function CString(ByVal sz As String) As String
        'Function for coverting a "Z" string to a VB String
        '       A "Z" String is one returned from a Windows API function.
        '       The string buffer may be larger than the returned string so we
        '       have to truncate the string buffer starting at the terminator

        Dim nNullPos As Integer
        Dim sNativeInfo As String = String.Empty

        Try

            ' InStr is 1-based and returns 0 when there is no NUL. For "abc" followed by two NULs,
            ' nNullPos is 4 and Left keeps 3 characters, giving "abc". A string without a NUL, or
            ' Nothing, is returned as it came in.
            nNullPos = InStr(sz, Chr(0))

            If nNullPos > 0 Then
                sz = Left(sz, nNullPos - 1)
            End If
            CString = sz

            Exit Function
        Catch excep As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(excep, _
                     Err.Number, _
                     Err.Description, _
                     excep.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & _
                     sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' The order is fixed: vendor utilities first, then the computer id, then the data globals,
    ''' which receive bMaintenance as well.
    ''' </summary>
    Public Sub InitializeGlobals(ByVal bData As Boolean, ByVal bMaintenance As Boolean)
        Dim sNativeInfo As String = String.Empty

        Try

            ' InitializeVendorUtils handles its own exceptions, including its own missing-file
            ' throw when the filter accepts it. In that case the steps below still run.
            InitializeVendorUtils()

            ' The computer id is cached only outside maintenance mode.
            If Not bMaintenance Then SetComputerId()

            ' NS Data initialization
            If bData Then InitializeDataGlobals(bMaintenance)

            Exit Sub
        Catch excep As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(excep, _
                     Err.Number, _
                     Err.Description, _
                     excep.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & _
                     sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Releases in the same order that InitializeGlobals acquires. gsComputerId is left as it is,
    ''' so it survives a terminate and a later initialize.
    ''' </summary>
    Public Sub TerminateGlobals()
        Dim sNativeInfo As String = String.Empty

        Try

            TerminateVendorUtils()

            ' NS Data termination
            TerminateDataGlobals()

            Exit Sub
        Catch excep As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(excep, _
                     Err.Number, _
                     Err.Description, _
                     excep.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & _
                     sNativeInfo, False)
        End Try

    End Sub

#Region "OTVendorUtils"

    ''' <summary>
    ''' Registers the vendor translation database once and keeps its handle in mnTranslation. A
    ''' handle of 0 means not registered, and VendorSymbol then passes symbols through unchanged.
    ''' </summary>
    Public Sub InitializeVendorUtils()

        Dim sNativeInfo As String = String.Empty

        Try
            ' A non-zero handle means registration already succeeded, so repeated calls do nothing
            ' until TerminateVendorUtils resets the handle.
            If mnTranslation <> 0 Then Exit Sub

            moTranslation = New OTVendorUtils2008.OTVendorUtilsClass

            Dim sTransDBName As String = gsPath & "\Dlls\Vendors.otd"

            ' Dir returns an empty string when the file is missing, so a length above 0 means the
            ' database exists under gsPath.
            If Len(Dir(sTransDBName, vbNormal)) > 0 Then
                mnTranslation = CType(moTranslation, OTVendorUtils2008.IOTVendorUtils).RegisterDatabase(sTransDBName)
            Else
                ' moTranslation stays assigned here while the handle stays 0. Later calls
                ' therefore build a new object and check for the file again.
                mnTranslation = 0
                Throw New System.IO.FileNotFoundException("Vendors translation database not found(" & sTransDBName & "). Indexes will not work!!!", sTransDBName)
            End If

            Exit Sub
        Catch excep As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(excep, _
                     Err.Number, _
                     Err.Description, _
                     excep.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & _
                     sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Fills gsComputerId once per process. An empty string counts as unset, and the string must
    ''' not be Nothing, because .Length would throw.
    ''' </summary>
    Public Sub SetComputerId()

        Dim sNativeInfo As String = String.Empty

        Try
            ' GetComputerID returns "ERROR!" on failure, which is non-empty, so a failed lookup is
            ' cached and not retried.
            If gsComputerId.Length > 0 Then Exit Sub

            gsComputerId = GetComputerID()

            Exit Sub
        Catch excep As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(excep, _
                     Err.Number, _
                     Err.Description, _
                     excep.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & _
                     sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Both values are cleared even when nothing was registered, so the next InitializeVendorUtils
    ''' starts from scratch.
    ''' </summary>
    Public Sub TerminateVendorUtils()

        Dim sNativeInfo As String = String.Empty

        Try

            If Not moTranslation Is Nothing And mnTranslation <> 0 Then
                CType(moTranslation, OTVendorUtils2008.IOTVendorUtils).UnregisterDatabase(mnTranslation)
            End If

            moTranslation = Nothing
            mnTranslation = 0

            Exit Sub
        Catch excep As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(excep, _
                     Err.Number, _
                     Err.Description, _
                     excep.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & _
                     sNativeInfo, False)
        End Try

    End Sub

#Region "Symbol translation from Win code (gsSymbol) to NS Code and vice versa"

    Public Function VendorSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As String
        Dim sNativeInfo As String = String.Empty

        Try
            ' Translation needs both a registered handle and the object. Otherwise the symbol
            ' comes back untouched.
            If mnTranslation <> 0 And Not moTranslation Is Nothing Then
                ' Unit-of-measure symbols are looked up with the "NSData" code, and every other
                ' symbol type uses "11".
                If nSymbolType = enuSymbolType.enuUOM Then
                    VendorSymbol = CType(moTranslation, OTVendorUtils2008.IOTVendorUtils).VendorSymbol(mnTranslation, "NSData", sSymbol, sCountry, sExchange, nSymbolType)
                Else
                    VendorSymbol = CType(moTranslation, OTVendorUtils2008.IOTVendorUtils).VendorSymbol(mnTranslation, "11", sSymbol, sCountry, sExchange, nSymbolType)
                End If
            Else
                VendorSymbol = sSymbol
            End If

            Exit Function
        Catch excep As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(excep, _
                     Err.Number, _
                     Err.Description, _
                     excep.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & _
                     sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns sSymbol exactly as given. The country, exchange and type arguments do not affect the
    ''' result.
    ''' </summary>
    Public Function NirvanaSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As String
        Dim sNativeInfo As String = String.Empty

        Try
            NirvanaSymbol = sSymbol

            Exit Function
        Catch excep As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(excep, _
                     Err.Number, _
                     Err.Description, _
                     excep.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & _
                     sNativeInfo, False)
        End Try

    End Function

#End Region

#End Region

    ''' <summary>
    ''' Prefers the MAC address of an IP-enabled adapter, using "-" as the delimiter. If none is
    ''' found, it falls back to the first address that the host name resolves to.
    ''' </summary>
    Public Function GetComputerID() As String
        Dim sNativeInfo As String = String.Empty

        Try
            Try
                Dim sID As String = GetMACAddress("-")
                Dim oHostEntry As System.Net.IPHostEntry

                ' GetMACAddress returns "" both when no adapter qualifies and when it fails, and
                ' both cases lead to the DNS fallback.
                If sID.Length = 0 Then
                    oHostEntry = System.Net.Dns.GetHostByName(System.Net.Dns.GetHostName)

                    If oHostEntry Is Nothing Then
                        ' A missing host entry, an empty address list or an empty address string
                        ' all yield the literal "ERROR!" instead of an exception.
                        Return "ERROR!"
                    ElseIf oHostEntry.AddressList.Length = 0 Then
                        Return "ERROR!"
                    End If

                    sID = oHostEntry.AddressList(0).ToString

                    If sID.Length = 0 Then Return "ERROR!"

                End If

                Return sID
            Catch ex As Exception
                ' The inner Catch takes every exception, so the outer filtered handler sees only
                ' failures raised inside this block. On a Win32Windows platform, a fixed message
                ' is logged instead of ex.Message.
                If System.Environment.OSVersion.Platform = PlatformID.Win32Windows Then
                    modOTError.Log("GetComputerID error: WIN95/98 OS, so the actual error is not logged.")
                Else
                    modOTError.Log("GetComputerID error: " & ex.Message)
                End If
                Return "ERROR!"
            End Try

            Exit Function
        Catch excep As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(excep, _
                     Err.Number, _
                     Err.Description, _
                     excep.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & _
                     sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Queries WMI for network adapter configurations and returns the MacAddress of the first
    ''' IP-enabled one that is enumerated, with each colon replaced by cDelimiter. For example,
    ''' "00:1A:2B:3C:4D:5E" becomes "00-1A-2B-3C-4D-5E" with "-".
    ''' </summary>
    Public Function GetMACAddress(ByVal cDelimiter As Char) As String
        Dim sNativeInfo As String = String.Empty

        Try
            Try
                Dim oObjos As System.Management.ManagementObjectSearcher
                Dim oObjs As System.Management.ManagementObjectCollection
                Dim oMgt As System.Management.ManagementObject

                oObjos = New System.Management.ManagementObjectSearcher( _
                                      "SELECT * FROM Win32_NetworkAdapterConfiguration")
                ' The Using blocks dispose the searcher and the collection even when the Return
                ' inside the loop leaves early.
                Using oObjos

                oObjs = oObjos.Get()
                Using oObjs

                For Each oMgt In oObjs
                    If CType(oMgt("IPEnabled"), Boolean) Then
                        ' If an IP-enabled adapter reports no MacAddress, sMAC is Nothing, and the
                        ' Replace call throws. The Catch below then leads to the empty result.
                        Dim sMAC As String = CType(oMgt("MacAddress"), String)
                        Return sMAC.Replace(":", cDelimiter)
                    End If
                Next
                End Using
                End Using
            Catch ex As Exception
                If System.Environment.OSVersion.Platform = PlatformID.Win32Windows Then
                    modOTError.Log("GetMACAddress error: WIN95/98 OS, so the actual error is not logged.")
                Else
                    modOTError.Log("GetMACAddress error: " & ex.Message)
                End If
            End Try
            ' Reached when no adapter is IP-enabled or the query failed. The empty string tells
            ' GetComputerID to use DNS instead.
            Return ""

            Exit Function
        Catch excep As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(excep, _
                     Err.Number, _
                     Err.Description, _
                     excep.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & _
                     sNativeInfo, False)
        End Try
    End Function

    Public Function GetConnectionHandle() As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            ' Interlocked.Increment updates the shared counter atomically and returns the new
            ' value, so concurrent callers never receive the same handle. After Integer.MaxValue
            ' it wraps to Integer.MinValue without raising an error.
            Return Threading.Interlocked.Increment(mnConnectionHandle)

            Exit Function
        Catch excep As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(excep, _
                     Err.Number, _
                     Err.Description, _
                     excep.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & _
                     sNativeInfo, False)
        End Try

    End Function

    'Return the product name to be used on the Splash Screen
    Public Function GetOmniScanProductName() As String

        Dim sNativeInfo As String = String.Empty

        Try

            Dim sProductName As String = OTUtility2008.GetProductName

            ' Both Nothing and an empty product name fall back to the executable name.
            If sProductName Is Nothing OrElse sProductName.Length = 0 Then
                sProductName = OTUtility2008.GetEXEName
            End If

            GetOmniScanProductName = sProductName

            Exit Function
        Catch excep As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(excep, _
                     Err.Number, _
                     Err.Description, _
                     excep.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & _
                     sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' This method has no Try block. Its exceptions surface in whichever caller's handler is
    ''' active, which for GetOmniDataPath is that method's own handler.
    ''' </summary>
    Private Function GetDefaultOmniDataPath() As String

        GetDefaultOmniDataPath = OTUtility2008.AppPath

        ' The path is trimmed back one character at a time to the last backslash (or slash, as
        ' AppPath has on Linux). "C:\Prog\App" becomes "C:\Prog\" and then
        ' "C:\Prog\OmniData". "C:\Prog\App\" is kept whole and becomes "C:\Prog\App\OmniData".
        Do Until Right(GetDefaultOmniDataPath, 1) = "\" OrElse Right(GetDefaultOmniDataPath, 1) = "/"
            GetDefaultOmniDataPath = Left(GetDefaultOmniDataPath, Len(GetDefaultOmniDataPath) - 1)
        Loop

        GetDefaultOmniDataPath &= "OmniData"

    End Function

    ''' <summary>
    ''' Decides whether an exception is rethrown to the caller or only reported. Checks run in
    ''' order, and the first match wins.
    ''' </summary>
    Friend Sub CheckException(ByVal e As Exception, ByVal bReport As Boolean, ByVal bGenerateError As Boolean, ByVal sTitle As String)

        Dim bThrow As Boolean
        Dim enuErrorNumber As enuNSError

        If bGenerateError Then

            ' bGenerateError forces a rethrow even for socket or NS errors.
            bThrow = True

        ElseIf CNSException.IsSocketException(e) Then

            ' Socket exceptions are swallowed here but may still be reported below.
            bThrow = False

        ElseIf CNSException.IsNSError(e, enuErrorNumber) Then

            bThrow = False
            ' The code reads enuErrorNumber after IsNSError returns True. A user abort is
            ' swallowed without a report.
            If enuErrorNumber = enuNSError.enuUserAbort Then bReport = False

        Else
            ' Any exception not recognised above is rethrown.
            bThrow = True
        End If

        If bThrow Then
            ' The original exception becomes the inner exception of the new CException. Because
            ' the Throw leaves the sub, Report never runs for a rethrown exception.
            Throw New OTUtility2008.CException( _
                e.Message, e)
        End If

        ' The report text is the title followed by " - " and the exception message, for example
        ' "Load - Timeout" for the title "Load" and the message "Timeout".
        If bReport Then Report(sTitle & " - " & e.Message)

    End Sub

End Module
