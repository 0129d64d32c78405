Imports AlbeTix

''' <summary>
''' Generates the script wrapper class for an indicator of an SDK library, so scripts in the IDE
''' can call it (modSDK.AddSDKWrapper).
''' </summary>
Friend Class CCreateWrapper

    Private Shared moInstance As CCreateWrapper
    Private moIndicator As CIndicatorBase
    Private msProgID As String
    Private msWrapper As String = ""

    Friend Shared Function GetInstance() As CCreateWrapper
        If moInstance Is Nothing Then moInstance = New CCreateWrapper
        Return moInstance
    End Function

    Friend Sub Init(ByVal oIndicator As CIndicatorBase, ByVal sProgID As String)
        moIndicator = oIndicator
        msProgID = sProgID
        msWrapper = ""
    End Sub

    ''' <summary>
    ''' The wrapper: a script function named after the indicator, one Single argument per parameter (named after it),
    ''' that hands them in their order to the plug-in look-up of the language (PluginData) under the indicator's name.
    ''' </summary>
    Friend Sub GenerateWrapper()
        Dim oCode As New System.Text.StringBuilder
        Dim asParams As New List(Of String)
        Dim sParam As String
        For nIndex As Integer = 0 To moIndicator.NumParameters - 1
            sParam = Identifier(moIndicator.ParameterName(nIndex), "Param" & nIndex)
            If asParams.Contains(sParam, StringComparer.OrdinalIgnoreCase) Then sParam &= nIndex
            asParams.Add(sParam)
        Next
        oCode.AppendLine("    ''' <summary>" & moIndicator.Name & " (" & msProgID & ")</summary>")
        oCode.AppendLine("    Public Function " & Identifier(moIndicator.Name, "Indicator") & "(" & String.Join(", ", asParams.Select(Function(s As String) "ByVal " & s & " As Single")) & ") As Single()")
        oCode.AppendLine("        Dim afParams() As Single = New Single() {" & String.Join(", ", asParams) & "}")
        oCode.AppendLine("        Return OTLanguage2008._modMain.PluginData(""" & moIndicator.Name.Replace("""", """""") & """, True, afParams)")
        oCode.AppendLine("    End Function")
        msWrapper = oCode.ToString()
    End Sub

    ''' <summary>sName as a script identifier: letters, digits and underscores, not starting with a digit (sDefault if none is left).</summary>
    Private Shared Function Identifier(ByVal sName As String, ByVal sDefault As String) As String
        Dim sIdentifier As String = New String(If(sName, "").Where(Function(c As Char) Char.IsLetterOrDigit(c) OrElse c = "_"c).ToArray())
        If sIdentifier.Length = 0 Then Return sDefault
        If Char.IsDigit(sIdentifier(0)) Then sIdentifier = "_" & sIdentifier
        Return sIdentifier
    End Function

    Friend Function GetWrapper() As String
        Return msWrapper
    End Function

End Class

Partial Module modSDK

    ''' <summary>The SDK wrappers generated so far (ProgID to code) and the newest plug-in's date.</summary>
    Private ReadOnly mcolSDKWrappers As New SortedList(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private mdSDKModified As Date

    ''' <summary>
    ''' Adds the wrapper code of the indicator sProgID to the IDE's SDK module: the module SDKWrapper of all wrappers, in
    ''' VBA\SDK\SDKWrapper.vb, dated like the newest plug-in.
    ''' </summary>
    Friend Sub AddToModule(ByVal sWrapper As String, ByVal sProgID As String, ByVal dDllModified As Date)
        Dim sFolder As String = OTUtility2008.modAppUtils.AppPath() & OTVBA2008.CIDE.VBA_DIRECTORY & "\SDK"
        Dim sPath As String = sFolder & "\SDKWrapper.vb"
        mcolSDKWrappers(sProgID) = sWrapper
        If dDllModified > mdSDKModified Then mdSDKModified = dDllModified
        System.IO.Directory.CreateDirectory(sFolder)
        System.IO.File.WriteAllText(sPath, "Public Module SDKWrapper" & vbCrLf & String.Join(vbCrLf, mcolSDKWrappers.Values) & "End Module" & vbCrLf)
        System.IO.File.SetLastWriteTime(sPath, mdSDKModified)
    End Sub

End Module
