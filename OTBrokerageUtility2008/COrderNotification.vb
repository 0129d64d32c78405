' Holds one order notification's account, symbol, country, exchange, symbol type, periodicity,
' compression, date, stop levels and acknowledged flag, all reached only through the
' IOrderNotification interface. The string fields start empty, and the Symbol, Country and
' Exchange setters turn Nothing into an empty string. CompareTo orders notifications by checking a
' fixed sequence of fields and stopping at the first that differs.
Option Strict On
Option Explicit On

Imports AlbeTix.enuPeriodicity
Imports AlbeTix.enuSymbolType
Imports AlbeTix.modOTError

Public Class COrderNotification
	Implements AlbeTix.IOrderNotification

	Private msAccountName As String
	Private msSymbol As String
	Private msCountry As String
	Private msExchange As String
	Private mnSymbolType As AlbeTix.enuSymbolType
	Private mnPeriodicity As AlbeTix.enuPeriodicity
	Private mnCompression As Short
	Private mdDate As System.DateTime
	Private mdProfitStopLevel As Double
	Private mdLossStopLevel As Double
	Private mbAcknowledged As Boolean

	Public Sub New()
		MyBase.New()

		' Starting the strings at "" rather than Nothing means an unset notification's string
		' properties read back as empty.
		msAccountName = ""
		msSymbol = ""
		msCountry = ""
		msExchange = ""
	End Sub

	Public Function CompareTo(ByVal oObject As Object) As Integer Implements IComparable.CompareTo
		Dim sNativeStack As String = String.Empty

		Try
			' A Nothing argument, or one that is not an IOrderNotification, returns -1 instead of
			' throwing.
			If oObject Is Nothing Then
				CompareTo = -1
				Exit Function
			ElseIf Not TypeOf oObject Is AlbeTix.IOrderNotification Then
				CompareTo = -1
				Exit Function
			Else
				'Cast to the specific object
				Dim oNotice As AlbeTix.IOrderNotification = CType(oObject, AlbeTix.IOrderNotification)
				Dim nCompare As Integer

				'check the account first
				nCompare = oNotice.AccountName.CompareTo(msAccountName)
				If nCompare <> 0 Then
					CompareTo = nCompare
					Exit Function
				End If

				'check acknowledged
				nCompare = oNotice.Acknowledged.CompareTo(mbAcknowledged)
				If nCompare <> 0 Then
					CompareTo = nCompare
					Exit Function
				End If

				'check the country
				nCompare = oNotice.Country.CompareTo(msCountry)
				If nCompare <> 0 Then
					CompareTo = nCompare
					Exit Function
				End If

				'check the date
				nCompare = oNotice.Date.CompareTo(mdDate)
				If nCompare <> 0 Then
					CompareTo = nCompare
					Exit Function
				End If

				'check the loss stop
				nCompare = oNotice.LossStopLevel.CompareTo(mdLossStopLevel)
				If nCompare <> 0 Then
					CompareTo = nCompare
					Exit Function
				End If

				'check the profit stop level 
				nCompare = oNotice.ProfitStopLevel.CompareTo(mdProfitStopLevel)
				If nCompare <> 0 Then
					CompareTo = nCompare
					Exit Function
				End If

				'check the exchange
				nCompare = oNotice.Exchange.CompareTo(msExchange)
				If nCompare <> 0 Then
					CompareTo = nCompare
					Exit Function
				End If

				'check the symbol
				nCompare = oNotice.Symbol.CompareTo(msSymbol)
				If nCompare <> 0 Then
					CompareTo = nCompare
					Exit Function
				End If

				'check the symbol type
				nCompare = oNotice.SymbolType.CompareTo(mnSymbolType)
				If nCompare <> 0 Then
					CompareTo = nCompare
					Exit Function
				End If

				' Reaching this point means every checked field matched, so nCompare is 0.
				CompareTo = nCompare
			End If
		Catch oExcept As System.Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
			LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try

	End Function

	''' <summary>
	''' Unlike Symbol, Country and Exchange, this setter stores Nothing exactly as given.
	''' </summary>
	Private Property AccountName() As String Implements AlbeTix.IOrderNotification.AccountName
		Get
			AccountName = msAccountName
		End Get
		Set(ByVal Value As String)
			msAccountName = Value
		End Set
	End Property

	Private Property Symbol() As String Implements AlbeTix.IOrderNotification.Symbol
		Get
			Symbol = msSymbol
		End Get
		Set(ByVal Value As String)
			' Nothing is stored as "", so this field always holds a string.
			If Value Is Nothing Then
				msSymbol = ""
			Else
				msSymbol = Value
			End If
		End Set
	End Property

	Private Property Country() As String Implements AlbeTix.IOrderNotification.Country
		Get
			Country = msCountry
		End Get
		Set(ByVal Value As String)
			If Value Is Nothing Then
				msCountry = ""
			Else
				msCountry = Value
			End If
		End Set
	End Property

	Private Property Exchange() As String Implements AlbeTix.IOrderNotification.Exchange
		Get
			Exchange = msExchange
		End Get
		Set(ByVal Value As String)
			If Value Is Nothing Then
				msExchange = ""
			Else
				msExchange = Value
			End If
		End Set
	End Property

	Private Property SymbolType() As AlbeTix.enuSymbolType Implements AlbeTix.IOrderNotification.SymbolType
		Get
			SymbolType = mnSymbolType
		End Get
		Set(ByVal Value As AlbeTix.enuSymbolType)
			mnSymbolType = Value
		End Set
	End Property

	Private Property Periodicity() As AlbeTix.enuPeriodicity Implements AlbeTix.IOrderNotification.Periodicity
		Get
			Periodicity = mnPeriodicity
		End Get
		Set(ByVal Value As AlbeTix.enuPeriodicity)
			mnPeriodicity = Value
		End Set
	End Property

	Private Property Compression() As Short Implements AlbeTix.IOrderNotification.Compression
		Get
			Compression = mnCompression
		End Get
		Set(ByVal Value As Short)
			mnCompression = Value
		End Set
	End Property

	Private Property [Date]() As Date Implements AlbeTix.IOrderNotification.Date
		Get
			[Date] = mdDate
		End Get
		Set(ByVal Value As Date)
			mdDate = Value
		End Set
	End Property

	Private Property ProfitStopLevel() As Double Implements AlbeTix.IOrderNotification.ProfitStopLevel
		Get
			ProfitStopLevel = mdProfitStopLevel
		End Get
		Set(ByVal Value As Double)
			mdProfitStopLevel = Value
		End Set
	End Property

	Private Property LossStopLevel() As Double Implements AlbeTix.IOrderNotification.LossStopLevel
		Get
			LossStopLevel = mdLossStopLevel
		End Get
		Set(ByVal Value As Double)
			mdLossStopLevel = Value
		End Set
	End Property

	Private Property Acknowledged() As Boolean Implements AlbeTix.IOrderNotification.Acknowledged
		Get
			Acknowledged = mbAcknowledged
		End Get
		Set(ByVal value As Boolean)
			mbAcknowledged = value
		End Set
	End Property
End Class
