Imports System.IO

''' <summary>
''' The private-profile (INI file) calls of this library, in managed code with the Windows API's
''' behaviour: keys and sections match without regard to case, a value Nothing deletes the key and
''' an item Nothing deletes the section (or, when reading, lists the section's keys).
''' </summary>
Partial Module modGeneral

    Private ReadOnly moIniLock As New Object

    Private Function ReadIniLines(ByVal sPath As String) As List(Of String)
        If String.IsNullOrEmpty(sPath) OrElse Not File.Exists(sPath) Then Return New List(Of String)
        Return New List(Of String)(File.ReadAllLines(sPath, System.Text.Encoding.Default))
    End Function

    Private Function IsSectionLine(ByVal sLine As String, ByRef sName As String) As Boolean
        Dim sTrim As String = sLine.Trim()
        If Not (sTrim.StartsWith("[") AndAlso sTrim.EndsWith("]")) Then Return False
        sName = sTrim.Substring(1, sTrim.Length - 2).Trim()
        Return True
    End Function

    Private Function KeyOf(ByVal sLine As String) As String
        Dim sTrim As String = sLine.Trim()
        If sTrim.StartsWith(";") OrElse Not sTrim.Contains("=") Then Return Nothing
        Return sTrim.Substring(0, sTrim.IndexOf("="c)).Trim()
    End Function

    ''' <summary>
    ''' GetPrivateProfileString: the value (or sDefault) in lpReturnedString, ended by a null; with
    ''' sItem Nothing the section's keys, each ended by a null, plus a final null. Returns the
    ''' characters copied, at most nSize - 1 (nSize - 2 for the key list).
    ''' </summary>
    Friend Function GPPS(ByVal sSection As String, ByVal sItem As String, ByVal sDefault As String, ByRef lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
        Dim sResult As String = If(sDefault, "")
        Dim oKeys As New System.Text.StringBuilder
        Dim bInSection As Boolean
        Dim sName As String = Nothing
        SyncLock moIniLock
            For Each sLine As String In ReadIniLines(lpFileName)
                If IsSectionLine(sLine, sName) Then
                    bInSection = String.Equals(sName, sSection, StringComparison.OrdinalIgnoreCase)
                ElseIf bInSection AndAlso KeyOf(sLine) IsNot Nothing Then
                    If sItem Is Nothing Then
                        oKeys.Append(KeyOf(sLine)).Append(vbNullChar)
                    ElseIf String.Equals(KeyOf(sLine), sItem, StringComparison.OrdinalIgnoreCase) Then
                        sResult = sLine.Substring(sLine.IndexOf("="c) + 1).Trim()
                        If sResult.Length >= 2 AndAlso sResult.StartsWith("""") AndAlso sResult.EndsWith("""") Then sResult = sResult.Substring(1, sResult.Length - 2)
                        Exit For
                    End If
                End If
            Next
        End SyncLock
        If sItem Is Nothing Then
            Dim sKeys As String = oKeys.ToString()
            If sKeys.Length > nSize - 2 Then sKeys = sKeys.Substring(0, Math.Max(nSize - 2, 0))
            lpReturnedString = sKeys & vbNullChar & vbNullChar
            Return sKeys.Length
        End If
        If sResult.Length > nSize - 1 Then sResult = sResult.Substring(0, Math.Max(nSize - 1, 0))
        lpReturnedString = sResult & vbNullChar
        Return sResult.Length
    End Function

    ''' <summary>
    ''' WritePrivateProfileString: sets or adds sItem in sSection (creating file and section);
    ''' sValue Nothing removes the key, sItem Nothing removes the section. 0 on failure.
    ''' </summary>
    Friend Function WPPS(ByVal sSection As String, ByVal sItem As String, ByVal sValue As String, ByVal sFileName As String) As Integer
        SyncLock moIniLock
            Try
                Dim oLines As List(Of String) = ReadIniLines(sFileName)
                Dim nSection As Integer = -1, nEnd As Integer = oLines.Count, nItem As Integer = -1
                Dim sName As String = Nothing
                For i As Integer = 0 To oLines.Count - 1
                    If IsSectionLine(oLines(i), sName) Then
                        If nSection >= 0 Then nEnd = i : Exit For
                        If String.Equals(sName, sSection, StringComparison.OrdinalIgnoreCase) Then nSection = i
                    ElseIf nSection >= 0 AndAlso sItem IsNot Nothing AndAlso String.Equals(KeyOf(oLines(i)), sItem, StringComparison.OrdinalIgnoreCase) Then
                        nItem = i
                    End If
                Next
                If sItem Is Nothing Then
                    If nSection >= 0 Then oLines.RemoveRange(nSection, nEnd - nSection)
                ElseIf sValue Is Nothing Then
                    If nItem >= 0 Then oLines.RemoveAt(nItem)
                ElseIf nSection < 0 Then
                    oLines.Add("[" & sSection & "]")
                    oLines.Add(sItem & "=" & sValue)
                ElseIf nItem >= 0 Then
                    oLines(nItem) = KeyOf(oLines(nItem)) & "=" & sValue
                Else
                    Do While nEnd > nSection + 1 AndAlso oLines(nEnd - 1).Trim().Length = 0
                        nEnd -= 1
                    Loop
                    oLines.Insert(nEnd, sItem & "=" & sValue)
                End If
                Dim sDir As String = Path.GetDirectoryName(sFileName)
                If sDir.Length > 0 AndAlso Not Directory.Exists(sDir) Then Directory.CreateDirectory(sDir)
                File.WriteAllLines(sFileName, oLines.ToArray(), System.Text.Encoding.Default)
                Return 1
            Catch ex As IOException
                Return 0
            Catch ex As UnauthorizedAccessException
                Return 0
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' GetPrivateProfileInt: the leading digits of the value as a number, else nDefault.
    ''' </summary>
    Friend Function GPPI(ByVal sSection As String, ByVal sItem As String, ByVal nDefault As Integer, ByVal lpFileName As String) As Integer
        Dim sValue As String = Nothing
        GPPS(sSection, sItem, Nothing, sValue, 4096, lpFileName)
        sValue = sValue.TrimEnd(vbNullChar.ToCharArray())
        If sValue.Length = 0 Then Return nDefault
        Dim nLen As Integer = 0
        If sValue.StartsWith("-") Then nLen = 1
        Do While nLen < sValue.Length AndAlso Char.IsDigit(sValue.Chars(nLen))
            nLen += 1
        Loop
        Dim nValue As Integer
        If Integer.TryParse(sValue.Substring(0, nLen), nValue) Then Return nValue
        Return nDefault
    End Function

End Module
