Option Strict On
Option Explicit On

''' <summary>
''' Represents a base class for COT functionality
''' </summary>
<Runtime.InteropServices.Guid("49250AFC-1B34-4059-A665-476248A41922")> _
Public Interface IOTCot
	''' <summary>
	''' Initialize reports success through its return value, so check it before calling Update.
	''' </summary>
	Function Initialize(ByVal sdbFileName As String) As Boolean
	Sub Update()
	Sub Terminate()
	ReadOnly Property Initialized() As Boolean
	ReadOnly Property DBFileName() As String
	ReadOnly Property CurrentDBStamp() As String
End Interface
