Option Strict Off
Option Explicit On

''' <summary>
''' The bar container with its calculation cache, its data manager and the COT and seasonality data
''' (OTVotingEngine2008.CDP is the implementation). IOTDP reaches the same members through the
''' forwarders below, which take the interface types where the members take the base classes.
''' </summary>
Public MustInherit Class COTDPBase
    Inherits CNSDPBase
    Implements IOTDP

    ''' <summary>
    ''' The COT and seasonality data arrive here as the base classes. IOTDP callers reach this
    ''' method only through IOTDP_Initialize, so an override only ever sees objects that survived
    ''' that forwarder's run-time conversion.
    ''' </summary>
    Public MustOverride Sub Initialize(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal dTickSize As Double, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oTradePeriod As INSTradePeriodPC, ByVal oDPMgr As IOTDPMgr, ByVal oCOTCmdtyData As CCOTCommodityDataBase, ByVal oSeasonalityData As CSeasonalityBase)
    ''' <summary>
    ''' IOTDP can both read and write this property through IOTDP_InitialSize. That forwarder adds
    ''' no checks of its own, so any range rule on the size must live in the override.
    ''' </summary>
    Public MustOverride Property InitialSize() As Integer
    ''' <summary>
    ''' Read-only on both paths: IOTDP exposes only a getter, and nothing in this class assigns it.
    ''' </summary>
    Public MustOverride ReadOnly Property Dirty() As Boolean
    ''' <summary>
    ''' Periodicity and compression are passed in as arguments instead of being read from the
    ''' instance. The IOTDP forwarders pass them through unchanged, and ConvertTBOToDate takes the
    ''' same pair for the reverse conversion.
    ''' </summary>
    Public MustOverride Function ConvertDateToTBO(ByVal dDate As Date, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
    Public MustOverride Function ConvertTBOToDate(ByVal lTBO As Integer, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Date
    Public MustOverride Sub RemoveCalculations(ByVal bIncludeNative As Boolean)
    ''' <summary>
    ''' Takes CCalculationsBase, but IOTDP callers hand in INSCalculations. Such an object is
    ''' converted in IOTDP_AddCalculation, and if it is not a CCalculationsBase the conversion fails
    ''' there, before this override runs.
    ''' </summary>
    Public MustOverride Sub AddCalculation(ByVal oCalculation As CCalculationsBase)
    ''' <summary>
    ''' CalculationExist and GetCalculation share the same string key, while RemoveCalculation takes
    ''' the calculation object itself.
    ''' </summary>
    Public MustOverride Function CalculationExist(ByVal sIdentifier As String) As Boolean
    Public MustOverride Function GetCalculation(ByVal sIdentifier As String) As CCalculationsBase
    Public MustOverride Sub RemoveCalculation(ByVal oCalculation As CCalculationsBase)
    Public MustOverride Sub UpdateCalculations(ByVal lStartRec As Integer)
    ''' <summary>
    ''' afParam is ByRef here and in the forwarder. If an override assigns a new array to it, the
    ''' IOTDP caller's variable changes too, not just its elements.
    ''' </summary>
    Public MustOverride Function GetDPCalculation(ByVal nType As enuDPCalculationType, ByVal nTerm As enuTerm, ByRef afParam() As Single) As CCalculationsBase
    ''' <summary>
    ''' Returns IOTDP rather than COTDPBase, so the forwarder hands the copy back with no
    ''' conversion.
    ''' </summary>
    Public MustOverride Function Copy(ByVal nNumRec As Integer) As IOTDP
    ''' <summary>
    ''' The parameters are the same, in the same order, as IOTDP.AddBar, and the forwarder copies
    ''' them across position by position. Reordering them here means reordering that call as well.
    ''' </summary>
    Public MustOverride Sub AddBar(ByVal dDate As Date, ByVal lTBO As Integer, ByVal fOpen As Single, ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single, ByVal fVolume As Single, ByVal fOpenInt As Single, ByVal bLastBar As Boolean)
    Public MustOverride Function GetSymbolObject() As INSSymbol
    Public MustOverride Function GetPivotPointForDate(ByVal dMarketDate As Date, ByVal nPivotPointType As enuPivotPointType) As Integer
    ''' <summary>
    ''' GetDPMgr, COTCmdtyData, SeasonalityData, UpdateCOTData and ProcessDP have no IOTDP forwarder
    ''' in this class. A caller holding only an IOTDP therefore cannot reach them through it. The
    ''' first three return the manager and data in the same types Initialize receives them.
    ''' </summary>
    Public MustOverride Function GetDPMgr() As IOTDPMgr
    Public MustOverride Function COTCmdtyData() As CCOTCommodityDataBase
    Public MustOverride Function SeasonalityData() As CSeasonalityBase
    Public MustOverride Sub UpdateCOTData(ByVal oCOTData As CCOTCommodityDataBase)
    Public MustOverride Sub ProcessDP(ByVal bCalcTBO As Boolean, ByVal bValidate As Boolean, ByVal lStartRec As Integer, ByVal bTraceData As Boolean)

#Region "   Implements IOTDP"

	''' <summary>
	''' Each IOTDP member is implemented by a Private forwarder, so it is reached only through an
	''' IOTDP reference. Each forwarder calls the member of the same name, and for the MustOverride
	''' ones that call goes to the derived class's override, so the behaviour seen through IOTDP is
	''' the override's.
	''' </summary>
	Private Sub IOTDP_Initialize(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal dTickSize As Double, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oTradePeriod As INSTradePeriodPC, ByVal oDPMgr As IOTDPMgr, ByVal oCOTCmdtyData As IOTCOTCommodityData, ByVal oSeasonalityData As IOTSeasonalityData) Implements IOTDP.Initialize
		' Under Option Strict Off the interface-typed oCOTCmdtyData and oSeasonalityData are
		' converted to CCOTCommodityDataBase and CSeasonalityBase at run time. Nothing passes
		' through as Nothing. An object that implements the interface but does not derive from the
		' base class raises an InvalidCastException here, before Initialize runs.
		Initialize(sSymbol, sCountry, sExchange, nSymbolType, dTickSize, nPeriodicity, nCompression, oTradePeriod, oDPMgr, oCOTCmdtyData, oSeasonalityData)
	End Sub
	Private ReadOnly Property IOTDP_Symbol() As String Implements IOTDP.Symbol
		Get
			Return Symbol
		End Get
	End Property
	Private ReadOnly Property IOTDP_Country() As String Implements IOTDP.Country
		Get
			Return Country
		End Get
	End Property
	Private ReadOnly Property IOTDP_Exchange() As String Implements IOTDP.Exchange
		Get
			Return Exchange
		End Get
	End Property
	Private ReadOnly Property IOTDP_SymbolType() As enuSymbolType Implements IOTDP.SymbolType
		Get
			Return SymbolType
		End Get
	End Property
	Private ReadOnly Property IOTDP_Periodicity() As enuPeriodicity Implements IOTDP.Periodicity
		Get
			Return Periodicity
		End Get
	End Property
	Private ReadOnly Property IOTDP_Compression() As Short Implements IOTDP.Compression
		Get
			Return Compression
		End Get
	End Property
	Private ReadOnly Property IOTDP_TickSize() As Double Implements IOTDP.TickSize
		Get
			Return TickSize
		End Get
	End Property
	''' <summary>
	''' Both accessors go to the MustOverride InitialSize property, so the override alone decides
	''' what a set through IOTDP does.
	''' </summary>
	Private Property IOTDP_InitialSize() As Integer Implements IOTDP.InitialSize
		Get
			Return InitialSize
		End Get
		Set(ByVal Value As Integer)
			InitialSize = Value
		End Set
	End Property
	Private ReadOnly Property IOTDP_TradePeriodPC() As INSTradePeriodPC Implements IOTDP.TradePeriodPC
		Get
			Return TradePeriodPC
		End Get
	End Property
	Private ReadOnly Property IOTDP_NumRec() As Integer Implements IOTDP.NumRec
		Get
			Return NumRec
		End Get
	End Property
	''' <summary>
	''' The array getters make no copy. Whether an IOTDP caller can change stored bars through the
	''' returned array depends on what the member returns.
	''' </summary>
	Private ReadOnly Property IOTDP_ArrOpen() As Single() Implements IOTDP.ArrOpen
		Get
			Return ArrOpen()
		End Get
	End Property
	Private ReadOnly Property IOTDP_ArrHigh() As Single() Implements IOTDP.ArrHigh
		Get
			Return ArrHigh()
		End Get
	End Property
	Private ReadOnly Property IOTDP_ArrLow() As Single() Implements IOTDP.ArrLow
		Get
			Return ArrLow()
		End Get
	End Property
	Private ReadOnly Property IOTDP_ArrClose() As Single() Implements IOTDP.ArrClose
		Get
			Return ArrClose()
		End Get
	End Property
	Private ReadOnly Property IOTDP_ArrVolume() As Single() Implements IOTDP.ArrVolume
		Get
			Return ArrVolume()
		End Get
	End Property
	Private ReadOnly Property IOTDP_ArrDate() As Date() Implements IOTDP.ArrDate
		Get
			Return ArrDate()
		End Get
	End Property
	Private ReadOnly Property IOTDP_ArrTBO() As Integer() Implements IOTDP.ArrTBO
		Get
			Return ArrTBO
		End Get
	End Property
	Private ReadOnly Property IOTDP_ArrOpenInt() As Single() Implements IOTDP.ArrOpenInt
		Get
			Return ArrOpenInt
		End Get
	End Property
	''' <summary>
	''' lRec goes through without any range check, so an out-of-range record behaves exactly as the
	''' underlying indexed member does.
	''' </summary>
	Private ReadOnly Property IOTDP_Open(ByVal lRec As Integer) As Single Implements IOTDP.Open
		Get
			Return Open(lRec)
		End Get
	End Property
	Private ReadOnly Property IOTDP_High(ByVal lRec As Integer) As Single Implements IOTDP.High
		Get
			Return High(lRec)
		End Get
	End Property
	Private ReadOnly Property IOTDP_Low(ByVal lRec As Integer) As Single Implements IOTDP.Low
		Get
			Return Low(lRec)
		End Get
	End Property
	Private ReadOnly Property IOTDP_Close(ByVal lRec As Integer) As Single Implements IOTDP.Close
		Get
			Return Close(lRec)
		End Get
	End Property
	Private ReadOnly Property IOTDP_Volume(ByVal lRec As Integer) As Single Implements IOTDP.Volume
		Get
			Return Volume(lRec)
		End Get
	End Property
	Private ReadOnly Property IOTDP_Date(ByVal lRec As Integer) As Date Implements IOTDP.Date
		Get
			' Date is a VB keyword, so the member call needs brackets to compile.
			Return [Date](lRec)
		End Get
	End Property
	''' <summary>
	''' The only indexed IOTDP property with a setter: writing through IOTDP stores Value at record
	''' lRec via TBO(lRec).
	''' </summary>
	Private Property IOTDP_TBO(ByVal lRec As Integer) As Integer Implements IOTDP.TBO
		Get
			Return TBO(lRec)
		End Get
		Set(ByVal Value As Integer)
			TBO(lRec) = Value
		End Set
	End Property
	Private ReadOnly Property IOTDP_OpenInt(ByVal lRec As Integer) As Single Implements IOTDP.OpenInt
		Get
			Return OpenInt(lRec)
		End Get
	End Property
	Private Property IOTDP_ProfitData() As IProfitData Implements IOTDP.ProfitData
		Get
			Return ProfitData
		End Get
		Set(ByVal Value As IProfitData)
			ProfitData = Value
		End Set
	End Property
	Private ReadOnly Property IOTDP_Dirty() As Boolean Implements IOTDP.Dirty
		Get
			Return Dirty
		End Get
	End Property
	''' <summary>
	''' The record index, including whatever is returned when no record matches, comes straight from
	''' the member called, unchanged.
	''' </summary>
	Private Function IOTDP_FindRecordByDate(ByVal dDate As Date) As Integer Implements IOTDP.FindRecordByDate
		Return FindRecordByDate(dDate)
	End Function
	Private Function IOTDP_FindRecordByTBO(ByVal lTBO As Integer) As Integer Implements IOTDP.FindRecordByTBO
		Return FindRecordByTBO(lTBO)
	End Function
	''' <summary>
	''' The caller's periodicity and compression reach the override unchanged in both conversion
	''' directions.
	''' </summary>
	Private Function IOTDP_ConvertDateToTBO(ByVal dDate As Date, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer Implements IOTDP.ConvertDateToTBO
		Return ConvertDateToTBO(dDate, nPeriodicity, nCompression)
	End Function
	Private Function IOTDP_ConvertTBOToDate(ByVal lTBO As Integer, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Date Implements IOTDP.ConvertTBOToDate
		Return ConvertTBOToDate(lTBO, nPeriodicity, nCompression)
	End Function
	Private Sub IOTDP_RemoveCalculations(ByVal bIncludeNative As Boolean) Implements IOTDP.RemoveCalculations
		RemoveCalculations(bIncludeNative)
	End Sub
	''' <summary>
	''' INSCalculations is converted to CCalculationsBase at run time. An object that is not a
	''' CCalculationsBase raises InvalidCastException before AddCalculation runs, and
	''' IOTDP_RemoveCalculation below converts its argument the same way.
	''' </summary>
	Private Sub IOTDP_AddCalculation(ByVal oCalculations As INSCalculations) Implements IOTDP.AddCalculation
		AddCalculation(oCalculations)
	End Sub
	Private Function IOTDP_CalculationExist(ByVal sIdentifier As String) As Boolean Implements IOTDP.CalculationExist
		Return CalculationExist(sIdentifier)
	End Function
	Private Function IOTDP_GetCalculation(ByVal sIdentifier As String) As INSCalculations Implements IOTDP.GetCalculation
		' The CCalculationsBase result goes back typed as INSCalculations, and Nothing from the
		' override comes back as Nothing.
		Return GetCalculation(sIdentifier)
	End Function
	Private Sub IOTDP_RemoveCalculation(ByVal oCalculations As INSCalculations) Implements IOTDP.RemoveCalculation
		RemoveCalculation(oCalculations)
	End Sub
	Private Sub IOTDP_UpdateCalculations(ByVal lStartRec As Integer) Implements IOTDP.UpdateCalculations
		UpdateCalculations(lStartRec)
	End Sub
	Private Function IOTDP_GetDPCalculation(ByVal nType As enuDPCalculationType, ByVal nTerm As enuTerm, ByRef afParam() As Single) As INSCalculations Implements IOTDP.GetDPCalculation
		' Because afParam is ByRef at both levels, a replacement array assigned by the override
		' travels back to the IOTDP caller.
		Return GetDPCalculation(nType, nTerm, afParam)
	End Function
	Private Function IOTDP_Copy(ByVal lNumRec As Integer) As IOTDP Implements IOTDP.Copy
		' The record count is named lNumRec here and nNumRec on Copy; the value is passed
		' unchanged.
		Return Copy(lNumRec)
	End Function
	Private Sub IOTDP_AddBar(ByVal dDate As Date, ByVal lTBO As Integer, ByVal fOpen As Single, ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single, ByVal fVolume As Single, ByVal fOpenInt As Single, ByVal bLastBar As Boolean) Implements IOTDP.AddBar
		AddBar(dDate, lTBO, fOpen, fHigh, fLow, fClose, fVolume, fOpenInt, bLastBar)
	End Sub
	Private Function IOTDP_GetDP(ByVal nType As enuDPConfirmation, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As IOTDP Implements IOTDP.GetDP
		Return GetDP(nType, nPeriodicity, nCompression)
	End Function
	Private Function IOTDP_GetDPEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As IOTDP Implements IOTDP.GetDPEx
		Return GetDPEx(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression)
	End Function
	Private Sub IOTDP_SetPriceArr(ByVal lNumRec As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef adDate() As Date, ByRef afOpenInt() As Single) Implements IOTDP.SetPriceArr
		' All seven arrays are ByRef on both sides, so if SetPriceArr assigns a new array to a
		' parameter, the interface caller's variable is replaced too. SetArrTBO and SetDate
		' forward ByRef in the same way.
		SetPriceArr(lNumRec, afOpen, afHigh, afLow, afClose, afVolume, adDate, afOpenInt)
	End Sub
	Private Sub IOTDP_SetArrTBO(ByRef alTBO() As Integer) Implements IOTDP.SetArrTBO
		SetArrTBO(alTBO)
	End Sub
	Private Sub IOTDP_SetNumRec(ByVal lNumRec As Integer) Implements IOTDP.SetNumRec
		SetNumRec(lNumRec)
	End Sub
	Private Sub IOTDP_SetPrice(ByVal lNumRec As Integer, ByVal fOpen As Single, ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single, ByVal fVolume As Single, ByVal fOpenInt As Single) Implements IOTDP.SetPrice
		SetPrice(lNumRec, fOpen, fHigh, fLow, fClose, fVolume, fOpenInt)
	End Sub
	Private Sub IOTDP_SetDate(ByVal lNumRec As Integer, ByRef dDate As Date) Implements IOTDP.SetDate
		SetDate(lNumRec, dDate)
	End Sub
	Private Function IOTDP_GetSymbolObject() As INSSymbol Implements IOTDP.GetSymbolObject
		Return GetSymbolObject()
	End Function
	Private Sub IOTDP_SetSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) Implements IOTDP.SetSymbol
		SetSymbol(sSymbol, sCountry, sExchange, nSymbolType)
	End Sub
	Private Function IOTDP_GetPivotPointForDate(ByVal dMarketDate As Date, ByVal nPivotPointType As enuPivotPointType) As Integer Implements IOTDP.GetPivotPointForDate
		Return GetPivotPointForDate(dMarketDate, nPivotPointType)
	End Function
#End Region
End Class
