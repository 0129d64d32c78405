Imports AlbeTix

''' <summary>
''' The library's entry class: the host hands in its data-packet manager, indicator library,
''' security object and main window, and the module globals that the rest of the library reads
''' are set here before the data globals are opened.
''' </summary>
<ComClass(CNSDataLibClassId, CNSDataLibInterfaceId)> Public Class CNSDataLib

    ''' <summary>
    ''' Where this library writes its error log (called by the host before Initialize).
    ''' </summary>
    Public Sub InitError(ByVal sPath As String, ByVal sLogFileName As String)
        Dim sNativeInfo As String = String.Empty

        Try
            modOTError.InitError(sPath, sLogFileName)
        Catch excep As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Sub Initialize(ByVal oDPMgr As IOTDPMgr, ByVal oIndiLib As CIndicatorLibBase, ByVal oSecurity As CSecurity, ByVal nAppWindow As IntPtr)
        Dim sNativeInfo As String = String.Empty

        Try
            gsPath = OTUtility2008.AppPath
            gsNirvanaINI = GetNirvanaIniFile()
            gsRootPath = GetOmniDataPath()
            goDPMgr = oDPMgr
            goIndiLib = oIndiLib
            goSecurity = oSecurity
            gnAppWindow = nAppWindow

            InitializeGlobals(True, False)

            goOneHistoryFile = New COneHistoryFile
            goBatchDownload = New CBatchDownload
            goGroupsManager = New CCustomGroupManager

        Catch excep As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Sub Terminate()
        Dim sNativeInfo As String = String.Empty

        Try
            If Not goOneHistoryFile Is Nothing Then goOneHistoryFile.Terminate()
            goOneHistoryFile = Nothing
            goBatchDownload = Nothing
            goGroupsManager = Nothing
            TerminateGlobals()

        Catch excep As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' The OmniScan control the host placed; the library's lists and scans report to it.
    ''' </summary>
    Public Property OmniScansControl() As ctlOmniScans
        Get
            Return gctlOmniScans
        End Get
        Set(ByVal Value As ctlOmniScans)
            gctlOmniScans = Value
        End Set
    End Property

End Class
