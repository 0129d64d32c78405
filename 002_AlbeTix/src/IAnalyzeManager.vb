<System.Runtime.InteropServices.Guid("05825D13-B414-4628-A95B-121643C67B15")> _
Public Interface IAnalyze
    ReadOnly Property Symbol() As String
    ReadOnly Property Country() As String
    ReadOnly Property Exchange() As String
    ReadOnly Property SymbolType() As enuSymbolType
    ReadOnly Property BacktestOutOfDate() As Boolean
    ''' <summary>
    ''' Every result comes back through ByRef arguments: current and previous-bar signals, masked
    ''' and unmasked, plus the strategy name.
    ''' </summary>
    Sub GetSignalInfo(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef lSignalCurrent As Integer, _
                      ByRef nCurrentAdv As Short, ByRef lSignalPreviousBar As Integer, ByRef nPreviousAdv As Short, _
                      ByRef nSignalCurrentUnMasked As Integer, ByRef nSignalPreviousUnMasked As Integer, _
                      ByRef sStrategy As String)
    ''' <summary>
    ''' The signal is per periodicity and compression pair, not per symbol alone.
    ''' </summary>
    Function CurrentSignal(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
End Interface

<System.Runtime.InteropServices.Guid("3290523D-A22A-4F04-9E66-3AE2E896AC10")> _
Public Interface IAnalyzeManager
    Inherits IDisposable
    ''' <summary>
    ''' Pair each Notify with an UnNotify on the same object.
    ''' </summary>
    Sub Notify(ByVal oNotify As INSAnalyzeNotify)
    Sub UnNotify(ByVal oNotify As INSAnalyzeNotify)
End Interface
