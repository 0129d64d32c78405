Option Explicit On

Imports System.IO

' The rest of CIni (VersionCheck\CIni.vb, joined into OTUtility2008): its constructors,
' LoadData(Of T), and the managed INI-file reading and writing that stands in for kernel32's
' Get/WritePrivateProfileString.
Partial Public Class CIni

  ''' <summary>Memory store: no database until SwitchToDB or Initialize.</summary>
  Public Sub New()
    MyBase.New()
    mcolData = New SortedList(New CaseInsensitiveComparer())
  End Sub

  ''' <summary>Opens (or creates) table sTable of the database at sPath; with oDB, that open handle is used and stays the caller's.</summary>
  <CLSCompliant(False)> _
  Public Sub New(ByVal sPath As String, ByVal sTable As String, Optional ByVal sPassword As String = "", Optional ByVal oDB As dao.Database = Nothing)
    Me.New()
    If oDB Is Nothing Then
      Initialize(sPath, sTable, sPassword)
    Else
      Initialize(sPath, sTable, sPassword, oDB, goDBEngine)
    End If
  End Sub

  <System.Runtime.InteropServices.ComVisible(False)> _
  Public Function LoadData(Of T)(ByVal sSection As String, ByVal sItem As String, ByVal oDefault As T) As T
    Dim sNativeInfo As String = String.Empty
    Try
      Return CType(LoadTypedData(sSection, sItem, oDefault), T)
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

#Region "Managed private profile strings"

  Private Shared ReadOnly moIniLock As New Object

  ''' <summary>
  ''' GetPrivateProfileString: with sItem Nothing copies every key of the section, each ended by a null,
  ''' plus a final null; otherwise the value (or sDefault). Returns the characters copied, as the API.
  ''' </summary>
  Private Shared Function GPPS(ByVal sSection As String, ByVal sItem As String, ByVal sDefault As String, ByRef lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Dim sResult As String = If(sDefault, "")
    Dim asLines() As String = ReadIniLines(lpFileName)
    Dim bInSection As Boolean = False
    Dim oKeys As New System.Text.StringBuilder
    For Each sLine As String In asLines
      Dim sTrim As String = sLine.Trim()
      If sTrim.StartsWith("[") AndAlso sTrim.EndsWith("]") Then
        bInSection = String.Equals(sTrim.Substring(1, sTrim.Length - 2).Trim(), sSection, StringComparison.OrdinalIgnoreCase)
      ElseIf bInSection AndAlso sTrim.Contains("=") AndAlso Not sTrim.StartsWith(";") Then
        Dim sKey As String = sTrim.Substring(0, sTrim.IndexOf("="c)).Trim()
        If sItem Is Nothing Then
          oKeys.Append(sKey).Append(vbNullChar)
        ElseIf String.Equals(sKey, sItem, StringComparison.OrdinalIgnoreCase) Then
          sResult = sTrim.Substring(sTrim.IndexOf("="c) + 1).Trim()
          If sResult.Length >= 2 AndAlso (sResult.StartsWith("""") AndAlso sResult.EndsWith("""")) Then sResult = sResult.Substring(1, sResult.Length - 2)
          Exit For
        End If
      End If
    Next
    If sItem Is Nothing Then
      Dim sKeys As String = oKeys.ToString()
      If sKeys.Length > nSize - 2 Then
        lpReturnedString = sKeys.Substring(0, Math.Max(nSize - 2, 0)) & vbNullChar & vbNullChar
        Return Math.Max(nSize - 2, 0)
      End If
      lpReturnedString = sKeys & vbNullChar
      Return sKeys.Length
    End If
    If sResult.Length > nSize - 1 Then sResult = sResult.Substring(0, Math.Max(nSize - 1, 0))
    lpReturnedString = sResult & vbNullChar
    Return sResult.Length
  End Function

  ''' <summary>WritePrivateProfileString: sets (or adds) sItem in sSection; returns 0 on failure.</summary>
  Private Shared Function WPPS(ByVal sSection As String, ByVal sItem As String, ByVal sNewValue As String, ByVal lpFileName As String) As Integer
    SyncLock moIniLock
      Try
        Dim oLines As New List(Of String)(ReadIniLines(lpFileName))
        Dim nSection As Integer = -1, nEnd As Integer = oLines.Count, nItem As Integer = -1
        For i As Integer = 0 To oLines.Count - 1
          Dim sTrim As String = oLines(i).Trim()
          If sTrim.StartsWith("[") AndAlso sTrim.EndsWith("]") Then
            If nSection >= 0 Then nEnd = i : Exit For
            If String.Equals(sTrim.Substring(1, sTrim.Length - 2).Trim(), sSection, StringComparison.OrdinalIgnoreCase) Then nSection = i
          ElseIf nSection >= 0 AndAlso sTrim.Contains("=") AndAlso String.Equals(sTrim.Substring(0, sTrim.IndexOf("="c)).Trim(), sItem, StringComparison.OrdinalIgnoreCase) Then
            nItem = i
          End If
        Next
        If nSection < 0 Then
          oLines.Add("[" & sSection & "]")
          oLines.Add(sItem & "=" & sNewValue)
        ElseIf nItem >= 0 Then
          ' The key keeps the spelling it has in the file.
          oLines(nItem) = oLines(nItem).Substring(0, oLines(nItem).IndexOf("="c)).Trim() & "=" & sNewValue
        Else
          Do While nEnd > nSection + 1 AndAlso oLines(nEnd - 1).Trim().Length = 0
            nEnd -= 1
          Loop
          oLines.Insert(nEnd, sItem & "=" & sNewValue)
        End If
        File.WriteAllLines(lpFileName, oLines.ToArray(), System.Text.Encoding.Default)
        Return 1
      Catch ex As IOException
        Return 0
      Catch ex As UnauthorizedAccessException
        Return 0
      End Try
    End SyncLock
  End Function

  Private Shared Function ReadIniLines(ByVal sPath As String) As String()
    If String.IsNullOrEmpty(sPath) OrElse Not File.Exists(sPath) Then Return New String() {}
    Return File.ReadAllLines(sPath, System.Text.Encoding.Default)
  End Function

#End Region

End Class
