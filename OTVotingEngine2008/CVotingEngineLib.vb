Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports AlbeTix
Imports OTUtility2008

''' <summary>
''' The voting engine's entry object. Creating it sets goSecurity and goIndiLib and registers the
''' indicators, stops, filters, systems and strategy blocks of &lt;app&gt;\Dlls, \Plugins and \SDK
''' (modSDK). Its Shared members create plottables, stops, systems and strategy blocks by ProgID.
''' </summary>
<ComClass(CVotingEngineLibClassId, CVotingEngineLibInterfaceId)> Public Class CVotingEngineLib

    Private mcolPaths As New SortedList

    Public Sub New()
        Dim sError As String = String.Empty
        Dim sAppPath As String
        Try
            If goSecurity Is Nothing Then
                goSecurity = New CSecurity
                goSecurity.Initialize()
            End If
            If goIndiLib Is Nothing Then goIndiLib = New OTIndi2008.CIndicatorLib

            sAppPath = OTUtility2008.modAppUtils.AppPath()
            ' The plug-ins are .NET libraries found by reflection, so modSDK.ValidateTLIIsInstalled
            ' (a check for the COM type-library reader) is not asked for here.
            modSDK.SetLogFileName(PROJECT_NAME_SHORT & ".log")
            modSDK.InitializeIndicators(sAppPath, mcolPaths)
            modSDK.InitializeStops(sAppPath, mcolPaths)
            modSDK.InitializeFilters(sAppPath, mcolPaths)
            modSDK.InitializeSystems(sAppPath, mcolPaths, PROJECT_NAME_SHORT & ".log")
            modSDK.InitializeStrategyBlocks(sAppPath, mcolPaths)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

    ''' <summary>The registered stops, indicators and systems (name to ProgID).</summary>
    Public Sub GetSDKCollections(ByRef colStops As SortedList, ByRef colIndicators As SortedList, ByRef colSystems As SortedList)
        colStops = modSDK.gcolAllStops
        colIndicators = modSDK.gcolAllIndicators
        colSystems = modSDK.gcolAllSystems
    End Sub

    Public Sub ForceGC()
        ForceGCShared()
    End Sub

    Public Shared Sub ForceGCShared()
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Maps a ProgID saved by an older version ("VotingEngine.CBlockVoting") to this part's
    ''' namespace when the class is one of its own; other ProgIDs are returned unchanged.
    ''' </summary>
    Public Shared Function ProgIDFixup(ByVal sProgID As String, ByVal sNamespace As String) As String
        Dim sClass As String
        If sProgID Is Nothing OrElse sProgID.IndexOf("."c) < 0 Then Return sProgID
        sClass = sProgID.Substring(sProgID.LastIndexOf("."c) + 1)
        If GetType(CVotingEngineLib).Assembly.GetType(sNamespace & "." & sClass, False, True) IsNot Nothing Then
            Return sNamespace & "." & sClass
        End If
        Return sProgID
    End Function

    Public Shared Function CreatePlottableObject(ByVal sProgID As String) As CPlottableBase
        Return CType(CreateByProgID(sProgID), CPlottableBase)
    End Function

    Public Shared Function CreatePlottableObject(ByVal sPath As String, ByVal sProgID As String) As CPlottableBase
        Return CType(CreateFromFile(sPath, sProgID), CPlottableBase)
    End Function

    Public Shared Function CreateStopObject(ByVal sProgID As String) As CStopBase
        Return CType(CreateByProgID(sProgID), CStopBase)
    End Function

    Public Shared Function CreateSystemObject(ByVal sProgID As String) As CSystemBase
        Return CType(CreateByProgID(sProgID), CSystemBase)
    End Function

    Public Shared Function CreateStrategyBlock(ByVal sProgID As String) As CStrategyBlockBase
        Return CType(CreateByProgID(sProgID), CStrategyBlockBase)
    End Function

    Public Shared Function CreateStrategyBlock(ByVal sPath As String, ByVal sProgID As String) As CStrategyBlockBase
        Return CType(CreateFromFile(sPath, sProgID), CStrategyBlockBase)
    End Function

    ''' <summary>A ProgID registered from a plug-in file is made from that file; any other by its class.</summary>
    Private Shared Function CreateByProgID(ByVal sProgID As String) As Object
        Dim oType As Type = modTypeLibUtils.FindProgIDType(sProgID)
        If oType Is Nothing Then
            For Each colPaths As IDictionary In New IDictionary() {modSDK.gcolAllIndicatorsPath, modSDK.gcolAllStopsPath, modSDK.gcolAllSystemsPath, modSDK.gcolAllStrategyBlocksPath}
                If colPaths IsNot Nothing AndAlso colPaths.Contains(sProgID) Then Return CreateFromFile(CStr(colPaths(sProgID)), sProgID)
            Next
            Throw New TypeLoadException("Cannot create object " & sProgID)
        End If
        Return Activator.CreateInstance(oType)
    End Function

    Private Shared Function CreateFromFile(ByVal sPath As String, ByVal sProgID As String) As Object
        Dim oAssembly As Reflection.Assembly = modTypeLibUtils.LoadAssemblyFile(sPath)
        Dim oType As Type
        If oAssembly Is Nothing Then
            oType = modTypeLibUtils.FindProgIDType(sProgID)
            If oType Is Nothing Then Throw New IO.FileNotFoundException("Cannot create object " & sProgID, sPath)
        Else
            oType = oAssembly.GetType(sProgID, True, True)
        End If
        Return Activator.CreateInstance(oType)
    End Function

End Class
