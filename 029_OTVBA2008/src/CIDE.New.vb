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
