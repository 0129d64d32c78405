' Declares a COM-identified interface exposing only a read-only Commodity string.
Imports System.Runtime.InteropServices

<Guid("FD176855-AF99-4011-8183-D3206F46E147")> Public Interface IOTSeasonalityData
   ReadOnly Property Commodity() As String
End Interface
