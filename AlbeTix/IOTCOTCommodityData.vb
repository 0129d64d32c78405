Option Strict On
Option Explicit On

''' <summary>
''' Represents the COT symbol info.
''' </summary>
<Runtime.InteropServices.Guid("1C22AFDD-BE11-4785-819D-311073BB914C")> _
Public Interface IOTCOTCommodityData
	''' <summary>
	''' All three members are read-only through this interface.
	''' </summary>
	ReadOnly Property Commodity() As String
	ReadOnly Property Exchange() As String
	ReadOnly Property Description() As String
End Interface
