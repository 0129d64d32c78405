''' <summary>
''' Exposes per-symbol analysis results: signals by strategy and bar size, backtest and forward-test
''' dates, and a data object that can be fetched, checked and released. Clients register with
''' AddReference and leave with FreeReference, and ReferenceCount reports how many are held.
''' IAnalyzeManager separately registers INSAnalyzeNotify listeners through Notify and UnNotify.
''' </summary>
<System.Runtime.InteropServices.Guid("05825D13-B414-4628-A95B-121643C67B15")> _
Public Interface IAnalyze
    ReadOnly Property Symbol() As String
    ReadOnly Property Country() As String
    ReadOnly Property Exchange() As String
    ReadOnly Property SymbolType() As enuSymbolType
    ReadOnly Property BacktestOutOfDate() As Boolean
    ''' <summary>
    ''' Returns all its results through the ByRef arguments: the signal and its advance value for
    ''' the current and previous bar, the unmasked forms of both signals, and the strategy name.
    ''' </summary>
    Sub GetSignalInfo(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef lSignalCurrent As Integer, _
                      ByRef nCurrentAdv As Short, ByRef lSignalPreviousBar As Integer, ByRef nPreviousAdv As Short, _
                      ByRef nSignalCurrentUnMasked As Integer, ByRef nSignalPreviousUnMasked As Integer, _
                      ByRef sStrategy As String)
    Function CurrentSignal(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
    ' Members the implementers in the tree hold (aligned with them).
    ReadOnly Property Signals(ByVal sStrategy As String) As SortedList
    ReadOnly Property SignalsPC(ByVal sStrategy As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As INSVotingSignals
    ReadOnly Property MinPeriodicity() As enuPeriodicity
    ReadOnly Property MinCompression() As Short
    ReadOnly Property BacktestEndDate() As DateTime
    ReadOnly Property ForwardTestStart(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As DateTime
    ReadOnly Property ForwardTestEnd(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As DateTime
    Sub AddReference(ByVal oNotify As IOTAnalyzeNotify)
    Sub FreeReference(ByVal oNotify As IOTAnalyzeNotify)
    ReadOnly Property ReferenceCount() As Integer
    Function DataObjectExists() As Boolean
    Sub GetDataObject()
    Function ReleaseDataObject() As Boolean
    Sub RunAnalysisAsNeeded(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
    Sub NotifyClients()
    Sub NotifyClientsPC(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
End Interface

''' <summary>
''' As an IDisposable, the manager should be disposed when the application stops using it.
''' </summary>
<System.Runtime.InteropServices.Guid("3290523D-A22A-4F04-9E66-3AE2E896AC10")> _
Public Interface IAnalyzeManager
    Inherits IDisposable
    Sub Notify(ByVal oNotify As INSAnalyzeNotify)
    Sub UnNotify(ByVal oNotify As INSAnalyzeNotify)
End Interface
