Option Strict Off
Option Explicit On

Imports Microsoft.Win32

''' <summary>
''' Which .NET Framework versions the machine reports as installed, and their service pack levels,
''' read from the registry keys the framework setups write (under Mono: Mono's own registry).
''' </summary>
Public Class CDotNetVersionInfo

    Public Enum FrameworkVersion
        Fx10
        Fx11
        Fx20
        Fx30
        Fx35
    End Enum

    Private Const NDP_KEY As String = "SOFTWARE\Microsoft\NET Framework Setup\NDP\"
    Private Const FX10_POLICY_KEY As String = "SOFTWARE\Microsoft\.NETFramework\Policy\v1.0"
    Private Const FX10_SETUP_KEY As String = "SOFTWARE\Microsoft\Active Setup\Installed Components\{78705f0d-e8db-4b2d-8193-982bdda15ecd}"

    Public Shared Function GetFrameworkName(ByVal v As FrameworkVersion) As String
        Select Case v
            Case FrameworkVersion.Fx10 : Return ".NET Framework 1.0"
            Case FrameworkVersion.Fx11 : Return ".NET Framework 1.1"
            Case FrameworkVersion.Fx20 : Return ".NET Framework 2.0"
            Case FrameworkVersion.Fx30 : Return ".NET Framework 3.0"
            Case Else : Return ".NET Framework 3.5"
        End Select
    End Function

    ''' <summary>The NDP subkey of a version (1.0 has none: its policy key tells).</summary>
    Private Shared Function GetNDPKey(ByVal v As FrameworkVersion) As String
        Select Case v
            Case FrameworkVersion.Fx11 : Return NDP_KEY & "v1.1.4322"
            Case FrameworkVersion.Fx20 : Return NDP_KEY & "v2.0.50727"
            Case FrameworkVersion.Fx30 : Return NDP_KEY & "v3.0"
            Case FrameworkVersion.Fx35 : Return NDP_KEY & "v3.5"
            Case Else : Return ""
        End Select
    End Function

    Private Shared Function ReadValue(ByVal sSubKey As String, ByVal sName As String) As Object
        Dim oKey As RegistryKey = Registry.LocalMachine.OpenSubKey(sSubKey, False)
        If oKey Is Nothing Then Return Nothing
        Try
            Return oKey.GetValue(sName)
        Finally
            oKey.Close()
        End Try
    End Function

    Public Shared Function IsInstalled(ByVal v As FrameworkVersion) As Boolean
        If v = FrameworkVersion.Fx10 Then
            Return ReadValue(FX10_POLICY_KEY, "3705") IsNot Nothing
        End If
        Dim oValue As Object = ReadValue(GetNDPKey(v), "Install")
        If oValue Is Nothing AndAlso v = FrameworkVersion.Fx30 Then
            oValue = ReadValue(GetNDPKey(v) & "\Setup", "InstallSuccess")
        End If
        Return oValue IsNot Nothing AndAlso IsNumeric(oValue) AndAlso CInt(oValue) = 1
    End Function

    ''' <summary>The service pack level of an installed version ("0" for none), Nothing when not installed.</summary>
    Public Shared Function GetSPLevel(ByVal v As FrameworkVersion) As String
        If Not IsInstalled(v) Then Return Nothing
        If v = FrameworkVersion.Fx10 Then
            ' "1,0,3705,n": n is the service pack.
            Dim oVersion As Object = ReadValue(FX10_SETUP_KEY, "Version")
            If oVersion Is Nothing Then Return "0"
            Dim asPart() As String = Split(CStr(oVersion), ",")
            Return asPart(UBound(asPart))
        End If
        Dim oSP As Object = ReadValue(GetNDPKey(v), "SP")
        If oSP Is Nothing Then Return "0"
        Return CStr(oSP)
    End Function

    ''' <summary>Fills oList with version -> service pack level for every installed version.</summary>
    Public Shared Sub GetAllInstalledFrameworkSPLevel(ByRef oList As SortedList)
        oList = New SortedList
        For Each v As FrameworkVersion In [Enum].GetValues(GetType(FrameworkVersion))
            Dim sSP As String = GetSPLevel(v)
            If sSP IsNot Nothing Then oList.Add(v, sSP)
        Next
    End Sub

End Class
