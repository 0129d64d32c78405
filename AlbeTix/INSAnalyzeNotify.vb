' Callback contract for receivers that identify themselves by Name and are handed a vote for one
' symbol at a periodicity and compression, under a named profile and strategy.
Option Strict On
Imports System.Runtime.InteropServices
<Guid("69F05194-0408-4A92-997C-558B641273DC")> _
Public Interface INSAnalyzeNotify
    ReadOnly Property Name() As String

    ''' <summary>
    ''' Current and previous signals arrive together with their Short companions and with separate
    ''' unmasked signal values, so one call carries both bars in both masked and unmasked form.
    ''' </summary>
    Sub NotifyVote(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                   ByVal nSymbolType As enuSymbolType, _
                   ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, _
                   ByVal sProfile As String, ByVal sStrategy As String, _
                   ByVal nCurrentSignal As Integer, ByVal nCurrentAdv As Short, _
                   ByVal nPreviousSignal As Integer, ByVal nPreviousAdv As Short, _
                   ByVal nCurrentSignalUnMasked As Integer, ByVal nPreviousSignalUnMasked As Integer)
End Interface
