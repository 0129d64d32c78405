' Declares a price-data object for one symbol and bar size. It holds parallel arrays of open,
' high, low, close, volume, date, TBO and open interest indexed by record, with per-record
' accessors and lookups by date or TBO. Initialize supplies the identity, tick size, trading
' calendar, manager, COT data and seasonality data. Bars arrive one at a time through AddBar or in
' bulk through the Set members. Calculations can be attached, queried and updated from a start
' record.
Option Strict On
Option Explicit On

<Runtime.InteropServices.Guid("6E344A23-24C3-4D57-B0C0-FD0DFF896E67")> _
Public Interface IOTDP
	Sub Initialize(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal dTickSize As Double, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oTradePeriod As INSTradePeriodPC, ByVal oDPMgr As IOTDPMgr, ByVal oCOTCmdtyData As IOTCOTCommodityData, ByVal oSeasonalityData As IOTSeasonalityData)

	ReadOnly Property Symbol() As String
	ReadOnly Property Country() As String
	ReadOnly Property Exchange() As String
	ReadOnly Property SymbolType() As enuSymbolType
	ReadOnly Property Periodicity() As enuPeriodicity
	ReadOnly Property Compression() As Short
	ReadOnly Property TickSize() As Double
	Property InitialSize() As Integer

	ReadOnly Property TradePeriodPC() As INSTradePeriodPC
	ReadOnly Property NumRec() As Integer

	''' <summary>
	''' The Arr properties hand out whole arrays, while the per-record properties below read a
	''' single record.
	''' </summary>
	ReadOnly Property ArrOpen() As Single()
	ReadOnly Property ArrHigh() As Single()
	ReadOnly Property ArrLow() As Single()
	ReadOnly Property ArrClose() As Single()
	ReadOnly Property ArrVolume() As Single()
	ReadOnly Property ArrDate() As Date()
	ReadOnly Property ArrTBO() As Integer()
	ReadOnly Property ArrOpenInt() As Single()

	''' <summary>
	''' As the Default property, oDP(lRec) reads the open of record lRec.
	''' </summary>
	Default ReadOnly Property Open(ByVal lRec As Integer) As Single
	ReadOnly Property High(ByVal lRec As Integer) As Single
	ReadOnly Property Low(ByVal lRec As Integer) As Single
	ReadOnly Property Close(ByVal lRec As Integer) As Single
	ReadOnly Property Volume(ByVal lRec As Integer) As Single
	ReadOnly Property [Date](ByVal lRec As Integer) As Date
	''' <summary>
	''' TBO is the only per-record member that can also be written.
	''' </summary>
	Property TBO(ByVal lRec As Integer) As Integer
	ReadOnly Property OpenInt(ByVal lRec As Integer) As Single

	Property ProfitData() As IProfitData
	ReadOnly Property Dirty() As Boolean

	''' <summary>
	''' Both Find functions map a key to an Integer record.
	''' </summary>
	Function FindRecordByDate(ByVal dDate As Date) As Integer
	Function FindRecordByTBO(ByVal lTBO As Integer) As Integer
	Function ConvertDateToTBO(ByVal dDate As Date, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
	Function ConvertTBOToDate(ByVal lTBO As Integer, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Date

	Sub RemoveCalculations(ByVal bIncludeNative As Boolean)
	Sub AddCalculation(ByVal oCalculations As INSCalculations)
	Function CalculationExist(ByVal sIdentifier As String) As Boolean
	Function GetCalculation(ByVal sIdentifier As String) As INSCalculations
	Sub RemoveCalculation(ByVal oCalculations As INSCalculations)
	Sub UpdateCalculations(ByVal lStartRec As Integer)
	''' <summary>
	''' afParam is ByRef, so the parameters go in as an array the callee may change.
	''' </summary>
	Function GetDPCalculation(ByVal nType As enuDPCalculationType, ByVal nTerm As enuTerm, ByRef afParam() As Single) As INSCalculations

	''' <summary>
	''' Copy takes a record count and returns a new IOTDP.
	''' </summary>
	Function Copy(ByVal lNumRec As Integer) As IOTDP

	''' <summary>
	''' bLastBar marks whether the bar being added is the last one.
	''' </summary>
	Sub AddBar(ByVal dDate As Date, ByVal lTBO As Integer, ByVal fOpen As Single, ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single, ByVal fVolume As Single, ByVal fOpenInt As Single, ByVal bLastBar As Boolean)

	Function GetDP(ByVal nType As enuDPConfirmation, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As IOTDP
	Function GetDPEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As IOTDP

	''' <summary>
	''' All seven arrays are ByRef and share the count lNumRec; TBO values are set separately
	''' through SetArrTBO.
	''' </summary>
	Sub SetPriceArr(ByVal lNumRec As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef adDate() As Date, ByRef afOpenInt() As Single)
	Sub SetArrTBO(ByRef alTBO() As Integer)
	Sub SetNumRec(ByVal lNumRec As Integer)
	Sub SetPrice(ByVal lNumRec As Integer, ByVal fOpen As Single, ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single, ByVal fVolume As Single, ByVal fOpenInt As Single)
	Sub SetDate(ByVal lNumRec As Integer, ByRef dDate As Date)

	Function GetSymbolObject() As INSSymbol
	Sub SetSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)

	''' <summary>
	''' The result is an Integer for the given market date and pivot type.
	''' </summary>
	Function GetPivotPointForDate(ByVal dMarketDate As Date, ByVal nPivotPointType As enuPivotPointType) As Integer

End Interface
