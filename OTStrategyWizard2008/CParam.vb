' Describes one tunable parameter by its path segments and its type, and also holds a
' min/max/increment range, a multiplier and a current value. FullName and ShortName build display
' names from the segments, and NumSteps counts how many increments fit in the range. Clone copies
' every field, and Load and Save read and write the same seven INI keys under a shared prefix, so
' a Save followed by a Load gives back the same values.
Option Strict Off
Option Explicit On

Imports AlbeTix

Public Class CParam
	
	''' <summary>
	''' Segments of the parameter's path, split and joined on "\"; FullName leaves out element 0.
	''' </summary>
	Public asParam() As String
	Public nType As AlbeTix.enuFieldType
       Public fMin As Single
       Public fMax As Single
       Public fIncrement As Single
	
	Public nMultiplier As Integer
	Public fValue As Single
	
	
	''' <summary>
	''' Joins every segment except the first, so {"A","B","C"} gives "B\C", and a single-segment
	''' array gives "".
	''' </summary>
	Function FullName() As String
		
		'--- Error Handling Code ---
		Dim sCurrentError As String = ""
           '--- End of Error Handling Code ---

           Try

			Dim sDummy() As String
               ' ReDim to UBound-1 gives one fewer slot than asParam; for UBound 2 that is indices
               ' 0..1, which are filled from source index 1.
               ReDim sDummy(UBound(asParam) - 1)
               Array.Copy(asParam, 1, sDummy, 0, UBound(asParam))
			FullName = String.Join("\", sDummy)

           Catch oEx As Exception When FilterNativeException(IntPtr.Zero, sCurrentError)
               LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
           End Try
		
       End Function
	
	
	
	''' <summary>
	''' Returns at most the last two segments, so {"A","B","C"} gives "B\C", {"C"} gives "C", and an
	''' empty array (UBound -1) gives "".
	''' </summary>
	Function ShortName() As String
		
		'--- Error Handling Code ---
		Dim sCurrentError As String = ""
           '--- End of Error Handling Code ---

           Try

               If UBound(asParam) >= 1 Then
                   ShortName = asParam(UBound(asParam) - 1) & "\" & asParam(UBound(asParam))
               ElseIf UBound(asParam) >= 0 Then
                   ShortName = asParam(UBound(asParam))
               Else
                   ShortName = ""
               End If

           Catch oEx As Exception When FilterNativeException(IntPtr.Zero, sCurrentError)
               LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
           End Try
		
       End Function

       ''' <summary>
       ''' Array.Clone gives the copy its own segment array, so replacing segments in the copy
       ''' leaves this instance's array alone.
       ''' </summary>
       Function Clone() As CParam

           '--- Error Handling Code ---
           Dim sCurrentError As String = ""
           '--- End of Error Handling Code ---

           Try

               Dim oTemp As CParam

               oTemp = New CParam()

               oTemp.fMin = fMin
               oTemp.fMax = fMax
               oTemp.fIncrement = fIncrement
               oTemp.nType = nType
               oTemp.asParam = asParam.Clone
               oTemp.fValue = fValue
               oTemp.nMultiplier = nMultiplier

               Clone = oTemp

           Catch oEx As Exception When FilterNativeException(IntPtr.Zero, sCurrentError)
               LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
           End Try

       End Function

       ''' <summary>
       ''' Counts whole increments between fMin and fMax, truncated toward zero by Fix; a zero
       ''' increment returns 0 rather than dividing by zero.
       ''' </summary>
       Public Function NumSteps() As Long

           '--- Error Handling Code ---
           Dim sCurrentError As String = ""
           '--- End of Error Handling Code ---

           Try

               If fIncrement = 0 Then
                   NumSteps = 0
               Else

                   ' The 0.00001 lets a quotient that falls just below a whole number because of
                   ' Single rounding, such as 9.999999, count as 10 instead of 9.
                   NumSteps = Fix(0.00001 + (fMax - fMin) / fIncrement)
               End If

           Catch oEx As Exception When FilterNativeException(IntPtr.Zero, sCurrentError)
               LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
           End Try

       End Function

       ''' <summary>
       ''' Each numeric key falls back to the field's current value, so a key missing from the
       ''' section leaves that field unchanged.
       ''' </summary>
       Public Sub Load(ByVal oIni As OTUtility2008.CIni, ByVal sSection As String, ByVal sItemPrefix As String)

           '--- Error Handling Code ---
           Dim sCurrentError As String = ""
           '--- End of Error Handling Code ---

           Try

               ' Splitting an empty or missing name gives a one-element array holding "", not an
               ' empty array.
               asParam = oIni.LoadData(sSection, sItemPrefix & " Name", "").Split("\"c)
               fMin = oIni.LoadData(sSection, sItemPrefix & " Min", fMin)
               fMax = oIni.LoadData(sSection, sItemPrefix & " Max", fMax)
               fIncrement = oIni.LoadData(sSection, sItemPrefix & " Increment", fIncrement)
               nType = oIni.LoadData(sSection, sItemPrefix & " Type", CInt(nType))
               nMultiplier = oIni.LoadData(sSection, sItemPrefix & " Multiplier", nMultiplier)
               fValue = oIni.LoadData(sSection, sItemPrefix & " Value", fValue)

           Catch oEx As Exception When FilterNativeException(IntPtr.Zero, sCurrentError)
               LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
           End Try

       End Sub

       ''' <summary>
       ''' Writes the keys that Load reads, and rejoins the segments with "\" so Load's Split
       ''' restores them.
       ''' </summary>
       Public Sub Save(ByVal oIni As OTUtility2008.CIni, ByVal sSection As String, ByVal sItemPrefix As String)

           '--- Error Handling Code ---
           Dim sCurrentError As String = ""
           '--- End of Error Handling Code ---

           Try

               oIni.SaveData(sSection, sItemPrefix & " Name", Join(asParam, "\"))
               oIni.SaveData(sSection, sItemPrefix & " Min", fMin)
               oIni.SaveData(sSection, sItemPrefix & " Max", fMax)
               oIni.SaveData(sSection, sItemPrefix & " Increment", fIncrement)
               oIni.SaveData(sSection, sItemPrefix & " Type", CInt(nType))
               oIni.SaveData(sSection, sItemPrefix & " Multiplier", nMultiplier)
               oIni.SaveData(sSection, sItemPrefix & " Value", fValue)

           Catch oEx As Exception When FilterNativeException(IntPtr.Zero, sCurrentError)
               LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
           End Try

       End Sub

   End Class
