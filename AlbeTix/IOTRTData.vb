' Declares the COM-identified contract for one symbol's market data, extending IOTPrimitive. Typed
' getters read real-time fields by enuField, and LoadData, ReLoadData and SaveData move the data.
' Properties indexed by periodicity plus compression expose per-timeframe load state, data objects
' and trade periods. AddFieldInterest returns an Integer handle, which RemoveFieldInterest and
' UpdateFieldInterest take.
Imports System.Runtime.InteropServices

<Guid("ECBB538A-AB0E-462E-979B-88D8CCF9A701")> Public Interface IOTRTData
   Inherits IOTPrimitive
   ''' <summary>
   ''' The three getters split field reads by return type (Date, String, Double), so the caller
   ''' picks the one that matches the field.
   ''' </summary>
   Function GetRTFieldDate(ByVal nField As enuField) As Date
   Function GetRTFieldString(ByVal nField As enuField) As String
   Function GetRTFieldDouble(ByVal nField As enuField) As Double
   Function GetRTStatistic(ByVal nField As enuField) As String
   Function GetRTStatisticEx(ByVal nField As enuChartField, ByVal bShort As Boolean) As String
   ''' <summary>
   ''' The value comes back as a Single, and the time it belongs to comes back through the ByRef
   ''' dTimeStamp.
   ''' </summary>
   Function GetEODSingle(ByVal nField As enuField, ByRef dTimeStamp As Date) As Single
   Sub LoadData(ByVal sPath As String, ByVal nSourceIndex As Short)
   ''' <summary>
   ''' bDelete and bDownload are separate flags, so a reload can clear the data, download it, do
   ''' both or do neither.
   ''' </summary>
   Sub ReLoadData(ByVal bDelete As Boolean, ByVal bDownload As Boolean)
   Sub SaveData()
   Sub Dispose()
   Property Symbol() As String
   Property Name() As String
   Property Country() As String
   Property Exchange() As String
   Property SymbolType() As enuSymbolType
   Property Group() As String
   Property SymbolClass() As enuSymbolClass
   Property RelativeSymbol() As String
   ReadOnly Property DataLoadDone() As Boolean
   ''' <summary>
   ''' Being Default, data(periodicity, compression) reads this load-done flag for that timeframe.
   ''' </summary>
   Default ReadOnly Property DataLoadDonePC(ByVal nPeriodidicty As enuPeriodicity, ByVal nCompression As Short) As Boolean
   ReadOnly Property InitialDataLoaded() As Boolean
   ReadOnly Property InitialDataLoadedPC(ByVal nPeriodidicty As enuPeriodicity, ByVal nCompression As Short) As Boolean
   ReadOnly Property DataOutdated() As Boolean
   ReadOnly Property DataOutdatedPC(ByVal nPeriodidicty As enuPeriodicity, ByVal nCompression As Short) As Boolean
   ReadOnly Property DP(ByVal nPeriodidicty As enuPeriodicity, ByVal nCompression As Short) As IOTDP
   ReadOnly Property TradePeriodPC(ByVal nPeriodidicty As enuPeriodicity, ByVal nCompression As Short) As INSTradePeriodPC
   ReadOnly Property ReferenceCount() As Integer
   ' Members callers use (CRTData holds them).
   ReadOnly Property DPObject(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As IOTDP
   ReadOnly Property TP(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As INSTradePeriodPC
   ''' <summary>
   ''' Takes the same record index and timeframe as SetPriorBarCompletionStats, which is its
   ''' companion setter.
   ''' </summary>
   Function MustNotifyPriorBarCompletion(ByVal nIndex As Integer, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean
   Sub SetPriorBarCompletionStats(ByVal nIndex As Integer, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
    ' Members the implementers in the tree hold (aligned with them).
    Property BaseSymbol() As String
    ReadOnly Property IsGroupSymbol() As Boolean
    ReadOnly Property IsGroupSymbolClass() As Boolean
    Property Handle() As Integer
    ''' <summary>
    ''' The returned Integer is the handle that the remove and update calls below expect.
    ''' </summary>
    Function AddFieldInterest(ByVal lFieldInterest As enuField) As Integer
    Sub RemoveFieldInterest(ByVal lHandle As Integer)
    Sub UpdateFieldInterest(ByVal lHandle As Integer, ByVal lFieldInterest As enuField)
    Sub StartRT(ByVal bRequestData As Boolean)
    Sub RequestMissingData(ByVal bForce As Boolean)
    Sub RequestIntradayDataPCSpecific(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
    Sub UpdateSymbolPriceData(ByVal oSymbol As INSSymbol)
    Function CheckTimeOut() As Boolean
End Interface
