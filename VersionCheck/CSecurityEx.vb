Friend Class CSecurityEx
Private msPath As String
Public Function LoadLngKey(ByVal lID As Byte) As String
' Converted to the string "0", which is returned when the path is empty or the entry isn't
' numeric.
LoadLngKey = 0
Dim s As String
	GetPath()
	If Len(msPath) Then
		s = Trim(CIni.LoadStringFromIni(msPath, "KEYS_LNG", CStr(lID), ""))
		If IsNumeric(s) Then LoadLngKey = s
	End If
End Function
Private Sub GetPath()
Dim s As String = CIni.LoadStringFromIni(gsAppPath & "\Database\otcln.ini", "GENERAL", "LicFile", "")
Dim p As String = GetDirectoryCommonApplicationData & "\" & s
	' A file with a Date entry is taken as in use, and the application data copy wins over the
	' Windows directory copy.
	If Len(Trim(CIni.LoadStringFromIni(p, "GENERAL", "Date", ""))) = 0 Then
		Dim pw As String = GetWinDir() & s
		If Len(Trim(CIni.LoadStringFromIni(pw, "GENERAL", "Date", ""))) = 0 Then
			msPath = p
			' Neither file has a Date yet, so stamp the application data file; if that write
			' raises an error, stamp the Windows directory file instead.
			On Error Resume Next
			CIni.SaveStringToIni(msPath, "GENERAL", "Date", Now)
			If Err.Number Then
				Err.Clear()
				On Error GoTo 0
				msPath = pw
				CIni.SaveStringToIni(msPath, "GENERAL", "Date", Now)
			Else
				On Error GoTo 0
			End If
		Else
			msPath = pw
		End If
	Else
		msPath = p
	End If
End Sub
Public Function CustName(ByVal lID As Byte) As String
CustName = ""
Dim s As String
	GetPath()
	If Len(msPath) Then
		s = Trim(CIni.LoadStringFromIni(msPath, "KEYS_STR", CStr(lID), ""))
		' Numeric entries yield an empty string.
		If Not IsNumeric(s) Then CustName = s
	End If
End Function
End Class
