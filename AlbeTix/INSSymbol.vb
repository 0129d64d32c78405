' Declares a symbol descriptor: its identity (symbol, country, exchange, type), contract
' attributes such as tick size, margin, pip, spread and leverage, and a store of named fields. The
' store has a Get and Set pair per value type. GetSymbol and GetConfirmSymbol return another
' INSSymbol for the identity passed in rather than changing this one. BeginUpdate and EndUpdate
' are a parameterless pair of calls.
Option Strict On
Option Explicit On

<Runtime.InteropServices.Guid("D02A85B6-292B-425F-BEBE-2E7A1B6BB5C8")> _
Public Interface INSSymbol
	Sub Initialize(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
	Function GetSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As INSSymbol
	Sub Dispose()
	Sub BeginUpdate()
	Sub EndUpdate()
	ReadOnly Property Symbol() As String
	ReadOnly Property Country() As String
	ReadOnly Property Exchange() As String
	ReadOnly Property MainExchange() As String
	ReadOnly Property BrokerRoute() As String
	ReadOnly Property SymbolType() As enuSymbolType
	ReadOnly Property TickSize() As Double
	ReadOnly Property Commodity() As String
	ReadOnly Property PriceFactor() As Double
	ReadOnly Property Margin() As Double
	ReadOnly Property TypicalPrice() As Single
	ReadOnly Property FirstNoticeDate() As Date
	ReadOnly Property Pip() As Double
	ReadOnly Property Spread() As Double
	ReadOnly Property Leverage() As Double
	ReadOnly Property GlobalCurrencyIndicator() As enuGlobalCurrencyIndicator
	ReadOnly Property CurrencyRate() As Double
	''' <summary>
	''' FieldExists takes both a field name and an enuFieldType, matching the typed Get and Set
	''' pairs below.
	''' </summary>
	Function FieldExists(ByVal sField As String, ByVal nType As enuFieldType) As Boolean
	Function GetString(ByVal sField As String) As String
	Sub SetString(ByVal sField As String, ByVal sValue As String)
	Function GetLong(ByVal sField As String) As Integer
	Sub SetLong(ByVal sField As String, ByVal lValue As Integer)
	Function GetDouble(ByVal sField As String) As Double
	Sub SetDouble(ByVal sField As String, ByVal dValue As Double)
	''' <summary>
	''' Only the date pair takes the extra bConfirm flag; the other typed accessors take just the
	''' field name.
	''' </summary>
	Function GetDate(ByVal sField As String, ByVal bConfirm As Boolean) As Date
	Sub SetDate(ByVal sField As String, ByVal bConfirm As Boolean, ByVal dValue As Date)
	Function GetBoolean(ByVal sField As String) As Boolean
	Sub SetBoolean(ByVal sField As String, ByVal bValue As Boolean)
	Function SymbolExistsInFL(ByVal sSymbol As String, ByVal bAdd As Boolean) As Boolean
	''' <summary>
	''' tDPSymbol is ByRef, so this call can hand back the data-side symbol along with the returned
	''' object.
	''' </summary>
	Function GetConfirmSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByRef tDPSymbol As tSymbol, ByVal bAddd As Boolean) As INSSymbol
End Interface
