Imports OTUtility2008
Imports System.IO
Imports System.Text.RegularExpressions
Imports AlbeTix

Partial Public Class CIDE

    ''' <summary>
    ''' Makes the IDE: its window, the compilers, notification lists, the line tables and the
    ''' Debug-tab listener; it becomes goIDE. Compiled scripts find each other and the program's
    ''' dlls through CVBCompiler.ResolveReferences.
    ''' </summary>
    Public Sub New()
        mcolVBCompilers = New CVBCompilers
        mcolCompileNotification = New Hashtable
        mcolNotify = New SortedList(Of Integer, IOTVBAScriptNotify)
        moHashNameLineTable = New Hashtable
        mcolProjectsCleanup = New Specialized.StringCollection
        If msStatsFile Is Nothing Then msStatsFile = AppPath & VBA_DIRECTORY & VBA_TEMPDIRECTORY & "\VBAStats.ini"
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf CVBCompiler.ResolveReferences
        mfrmIDE = New frmIDE
        moListener = New CListener(Sub(sMessage As String) mfrmIDE.ShowDebugMessage(sMessage, True))
        goIDE = Me
    End Sub

End Class

Partial Public Class CIDE

    ''' <summary>
    ''' The failed files of a build's error text ("FileName: f; Line: n; message" lines), one entry
    ''' each: the script's name, the line and the message of its first error. Nothing for none.
    ''' </summary>
    Public Shared Function GetFailedFileVBAErrorMsg(ByVal sErrors As String) As VBAErrorMsg()
        Dim colFailed As New List(Of VBAErrorMsg)
        Dim colNames As New List(Of String)
        For Each sLine As String In Split(If(sErrors, ""), vbCrLf)
            Dim oMatch As Match = Regex.Match(sLine, "^\s*" & sERRORFILENAME & sERRORVALUESEP & "\s*([^" & sERRORITEMSEP & "]+)" & sERRORITEMSEP & _
                "\s*(?:" & sERRORLINE & sERRORVALUESEP & "\s*(-?\d+)" & sERRORITEMSEP & ")?\s*(.*)$")
            If Not oMatch.Success Then Continue For
            Dim sName As String = Path.GetFileNameWithoutExtension(oMatch.Groups(1).Value.Trim())
            If colNames.Contains(sName.ToLowerInvariant()) Then Continue For
            colNames.Add(sName.ToLowerInvariant())
            Dim tError As VBAErrorMsg
            tError.sName = sName
            tError.nLine = If(oMatch.Groups(2).Success, CInt(oMatch.Groups(2).Value), 0)
            tError.sDescription = oMatch.Groups(3).Value.Trim()
            colFailed.Add(tError)
        Next
        If colFailed.Count = 0 Then Return Nothing
        Return colFailed.ToArray()
    End Function

End Class

Partial Public Class CIDE

    ''' <summary>
    ''' Translates a script with SyraTo's parser, the translator whose look-ups are this
    ''' class's GetArgType, GetVBAArgType, IsNETConstant and IsOmniLanguageKeyword, into the module
    ''' form ParseScript gives: "_mod&lt;name&gt;" with the typed wrapper and the procedure GetProcInfo
    ''' declares. '#NATIVE scripts pass unchanged. Errors come back as "Line n, message"; the
    ''' generated-line table is left in CLangParser.moSortedLineNumTable, where ParseDLL reads it.
    ''' </summary>
    Friend Function ParseScriptSyraTo(ByVal sScript As String, ByVal sPath As String, _
            ByRef sCode As String, ByRef sError As String, _
            ByVal delIsValidKeyword As DelegateIsValidKeyword, _
            ByVal delGetOriPrototype As DelegateGetOriFunctionPrototype, _
            ByVal delGetRealName As DelegateGetRealFuncName) As Boolean

        Dim sProcDeclaration As String = ""
        Dim sParamID As String = ""
        Dim sPlotFlag As String = ""
        Dim oReturnType As Type = Nothing
        Dim colLines As SortedList = Nothing

        sError = ""
        CLangParser.moSortedLineNumTable = New SortedList
        If Regex.IsMatch(sScript, "^\s*'#NATIVE", RegexOptions.Multiline Or RegexOptions.IgnoreCase) Then
            sCode = sScript
            Return True
        End If

        sCode = ""
        Dim sFileName As String = Path.GetFileNameWithoutExtension(sPath)
        Dim nScriptType As enumVBAScriptType = DetermineScriptType(sPath)
        If Not GetProcInfo(nScriptType, sPath, sFileName, sProcDeclaration, sParamID, oReturnType, sError, sPlotFlag) Then
            Return False
        End If
        ' The directive's line stays (empty), so the script's line numbers do not move.
        sScript = Regex.Replace(sScript, GetScriptDirective(nScriptType), "", RegexOptions.Multiline Or RegexOptions.IgnoreCase)

        Dim bWrapper As Boolean = nScriptType <> enumVBAScriptType.enuSymbolList AndAlso _
            nScriptType <> enumVBAScriptType.enumNamedFormula AndAlso nScriptType <> enumVBAScriptType.enuMeasurement
        Dim oStatus As New SyraTo.CParseStatus
        sCode = SyraTo.CParser.Parse("_mod" & sFileName, sPath, sScript, "0", "NumRec - 1", sProcDeclaration, sFileName, _
            sParamID, sPlotFlag, bWrapper, False, oReturnType, sPlotFlag.Length > 0, oStatus, colLines, _
            New SyraTo.CParser.DelegateTranslateFunctionName(AddressOf delGetRealName.Invoke), AddressOf GetArgType, AddressOf GetVBAArgType, _
            AddressOf IsNETConstant, AddressOf Editor.TextEditorControl.IsValidDotNetKeyWord, AddressOf IsOmniLanguageKeyword)
        If colLines IsNot Nothing Then CLangParser.moSortedLineNumTable = colLines
        If Not oStatus.bOK Then
            sError = "Line " & (oStatus.nLine + 1) & ", " & If(oStatus.sErrorMsg, "").Trim() & vbCrLf
            Return False
        End If
        Return True
    End Function

End Class

Partial Public Class CIDE

    ''' <summary>
    ''' The compiled technical formula sFormulaName of the symbol list sListName (the scripts DordaZa
    ''' writes to VBA\Lists\&lt;list&gt;\&lt;list&gt;_&lt;i&gt;.TXT, compiled as the list's project),
    ''' or Nothing when the list's dll holds no such formula.
    ''' </summary>
    Public Function GetTechnicalFormula(ByVal sListName As String, ByVal sFormulaName As String) As CVBATechnicalFormula
        ' The key CompileDLL stores the list's compiler under (VBATempFileName drops the spaces).
        Dim sAssemblyName As String = ScriptNameFix(AppName() & "_" & Replace(PREFIX & AppName() & "_" & sListName, " ", ""))
        Dim sName As String = ScriptFileName(sFormulaName)
        If Not mcolVBCompilers.ContainsKey(sAssemblyName) OrElse Not mcolVBCompilers.Item(sAssemblyName).Compiled Then Return Nothing
        If Not mcolVBCompilers.Item(sAssemblyName).MethodExistsInAssembly(MODULEPREFIX & sName, sName, {GetType(Single())}) Then Return Nothing
        Return New CVBATechnicalFormula(sName)
    End Function

End Class
