' Holds six pattern records, one slot per enuPatternPower value, each with a pattern name, short
' name, direction, strength and date. New sizes the slot array and calls Reset, which fills every
' slot with defaults. The indexed properties then read or write one field of the slot chosen by
' their strength argument. Getters log exceptions through LogError only when FilterNativeException
' accepts them; setters have no handler.
Option Strict Off
Option Explicit On

Imports AlbeTix
Imports AlbeTix.modOTError
Imports System.Runtime.InteropServices

''' <summary>
''' The two GUIDs fix the class and interface identities seen by COM clients, so changing them
''' breaks existing registrations.
''' </summary>
<ComClass("07558A94-6E3E-4E6D-8568-59185E4CCD41", "852A5B43-05B5-47B8-AE3B-DEE88BF2A316")> Public Class CPatternInfo
	'-- information in this class is used to calculate pattern last/high/low values
	
	Private Structure TypePatternInfo
		Dim sPattern As String
		Dim sShortName As String
		Dim nDirection As enuPatternDirection
		Dim nStrength As enuPatternPower
		Dim dDate As Date
	End Structure
	
	''' <summary>
	''' The array is indexed by an enuPatternPower value used directly as an Integer, so only values
	''' 0 through 5 reach a slot.
	''' </summary>
	Private matPatternInfo() As TypePatternInfo
	
	Public Sub New()
		' ReDim(5) gives six elements, 0 through 5, matching Reset's loop. Reset must follow so no
		' slot keeps Nothing strings or an empty date.
		ReDim matPatternInfo(5)
		Reset()
	End Sub
	
	Public Sub Reset()
		
		Dim sNatExData As String = String.Empty
		Try
			Dim nPower As Integer
			For nPower = 0 To 5
				matPatternInfo(nPower).sPattern = ""
				matPatternInfo(nPower).sShortName = ""
				matPatternInfo(nPower).nDirection = enuPatternDirection.NoDirection
				matPatternInfo(nPower).nStrength = enuPatternPower.Low
				' Every slot reads back this date until FinalDate is set for it.
				matPatternInfo(nPower).dDate = #1/1/1970#
			Next nPower
			
		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNatExData)
			' sNatExData was filled by the filter call just before this handler ran.
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatExData, False)
		End Try
	End Sub
	
	Public Property FinalPattern(ByVal nStrength As enuPatternPower) As String
		Get
			
			Dim sNatExData As String = String.Empty
			Try
				' If the handler runs instead, the getter returns Nothing.
				FinalPattern = matPatternInfo(nStrength).sPattern
				
			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNatExData)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatExData, False)
			End Try
		End Get
		
		Set(ByVal sFinalPattern As String)
			
			' With no handler here, a strength outside 0 to 5 raises its exception to the caller.
			matPatternInfo(nStrength).sPattern = sFinalPattern
			
		End Set
		
	End Property
	
	Public Property FinalShortName(ByVal nStrength As enuPatternPower) As String
		Get
			
			Dim sNatExData As String = String.Empty
			Try
				FinalShortName = matPatternInfo(nStrength).sShortName
				
			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNatExData)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatExData, False)
			End Try
		End Get
		
		Set(ByVal sFinalShortName As String)
			
			matPatternInfo(nStrength).sShortName = sFinalShortName
			
		End Set
		
	End Property

	
	Public Property FinalDirection(ByVal nStrength As enuPatternPower) As enuPatternDirection
		Get
			
			Dim sNatExData As String = String.Empty
			Try
				FinalDirection = matPatternInfo(nStrength).nDirection
				
			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNatExData)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatExData, False)
			End Try
		End Get
		
		Set(ByVal nFinalDirection As enuPatternDirection)
			
			matPatternInfo(nStrength).nDirection = nFinalDirection
			
		End Set
		
	End Property
	
	''' <summary>
	''' The argument picks the slot, while the value is a separate stored strength; after Reset
	''' every slot stores Low.
	''' </summary>
	Public Property FinalStrength(ByVal nStrength As enuPatternPower) As enuPatternPower
		Get
			
			Dim sNatExData As String = String.Empty
			Try
				FinalStrength = matPatternInfo(nStrength).nStrength
				
			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNatExData)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatExData, False)
			End Try
		End Get
		
		Set(ByVal nFinalStrength As enuPatternPower)
			
			matPatternInfo(nStrength).nStrength = nFinalStrength
			
		End Set
		
	End Property
	
	Public Property FinalDate(ByVal nStrength As enuPatternPower) As Date
		Get
			
			Dim sNatExData As String = String.Empty
			Try
				' If an exception is logged, this returns the default Date, not the 1970 value set
				' by Reset.
				FinalDate = matPatternInfo(nStrength).dDate
				
			Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNatExData)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatExData, False)
			End Try
		End Get
		
		Set(ByVal dFinalDate As Date)
			
			matPatternInfo(nStrength).dDate = dFinalDate
			
		End Set
		
	End Property
	
End Class
