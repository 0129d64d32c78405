Option Explicit On
Option Strict On
Imports System.Runtime.InteropServices

''' <summary>
''' The two ComClass GUIDs identify the class and its interface to COM clients. Changing them breaks
''' clients registered against the old ones.
''' </summary>
<System.Serializable(), _
Microsoft.VisualBasic.ComClass("48650E54-4688-491B-A5B8-7B3F4DEA7E0A", "F6999F22-D258-4681-8E43-261C7642ABB9")> _
Public Class CSFData
	
	''' <summary>
	''' Both lists stay Nothing until their setter is called, so the getters can return Nothing.
	''' </summary>
	Private mcolParam As SortedList
	Private mcolReportData As SortedList
	
	Public Function GetParameterData() As SortedList
		'********************************************************************
		'Notes:             This function gets the collection of parameter values
		'                   used in the dialog box and returns it as a SortedList.
		'********************************************************************
		
		Dim cSysErr As String = String.Empty
		Try
			' This returns the stored reference, not a copy, so changes made by the caller are
			' visible here.
			GetParameterData = mcolParam
		Catch ex As Exception When FilterNativeException(IntPtr.Zero, cSysErr)
			' After a logged exception the function returns Nothing.
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & cSysErr, False)
		End Try
	End Function
	
	Public Sub SetParameterData(ByVal colParam As SortedList)
		'********************************************************************
		'Notes:             This method Sets the collection of parameter
		'                   values into the module level sorted list
		'********************************************************************
		Dim cSysErr As String = String.Empty
		Try
			' This stores the caller's list by reference, and later changes to it are shared.
			mcolParam = colParam
		Catch ex As Exception When FilterNativeException(IntPtr.Zero, cSysErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & cSysErr, False)
		End Try
	End Sub
	
	Public Function GetReportData() As SortedList
		'********************************************************************
		'Notes:             This function gets the collection of report values
		'                   used in the dialog box and returns it as a SortedList.
		'********************************************************************
		
		Dim cSysErr As String = String.Empty
		Try
			GetReportData = mcolReportData
		Catch ex As Exception When FilterNativeException(IntPtr.Zero, cSysErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & cSysErr, False)
		End Try
	End Function
	
	Public Sub SetReportData(ByVal colParam As SortedList)
		'********************************************************************
		'Notes:             This method Sets the collection of report
		'                   values into the module level sorted list
		'********************************************************************
		Dim cSysErr As String = String.Empty
		Try
			' The list passed in replaces any earlier report list without merging.
			mcolReportData = colParam
		Catch ex As Exception When FilterNativeException(IntPtr.Zero, cSysErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & cSysErr, False)
		End Try
	End Sub
End Class
