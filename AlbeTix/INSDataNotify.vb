' Callback contract for receivers, identified by Name, that are handed a bar notification for a
' symbol, country, exchange, periodicity and compression.
Option Strict On
Imports System.Runtime.InteropServices
<Guid("45D44929-CBF6-4B3A-8741-CC807093B60B")> _
Public Interface INSDataNotify
    ReadOnly Property Name() As String
    Sub NotifyBars(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                   ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
End Interface
