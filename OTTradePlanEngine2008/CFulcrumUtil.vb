' Shared defaults for a symbol's country, exchange and type, a label for all symbols, and a
' builder of one string key from a symbol's four identifying parts.
Imports AlbeTix

Friend Class CFulcrumUtil
	' --------------------------------------------------------------------
	Friend Shared ReadOnly Property AllSymbols() As String
		Get
			Return "ALL Symbols"
		End Get
	End Property

	' --------------------------------------------------------------------
	Friend Shared ReadOnly Property DefaultCountry() As String
		Get
			Return "US"
		End Get
	End Property

	' --------------------------------------------------------------------
	Friend Shared ReadOnly Property DefaultExchange() As String
		Get
			Return "NYSE"
		End Get
	End Property

	' --------------------------------------------------------------------
	Friend Shared ReadOnly Property DefaultSymbolType() As enuSymbolType
		Get
			Return enuSymbolType.Equity
		End Get
	End Property

	' --------------------------------------------------------------------
	Friend Shared Function CollectionKey(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As String
		' Parts are joined by hyphens with the type written as its integer value, so "IBM", "US",
		' "NYSE" and a type valued 1 give "IBM-US-NYSE-1".
		Return sSymbol & "-" & sCountry & "-" & sExchange & "-" & CStr(CInt(nSymbolType))
	End Function

End Class
