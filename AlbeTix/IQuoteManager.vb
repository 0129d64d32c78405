' Declares a quote feed connection and the data shapes it delivers. A client calls Connect, which
' returns a Boolean, and the connect, logon and disconnect events each carry a success flag and
' error text. AdviseSymbol subscribes one listener to one symbol and service. The listener then
' receives TypeQuote, TypeLevel2Quote or TypeTSQuote data through IQuoteEventsNotify. Inheriting
' IDisposable lets the connection be released with Dispose or a Using block.
Option Strict On
Option Explicit On

<System.Runtime.InteropServices.Guid("8E528CA7-E827-4833-A10F-28958B3DB423")> _
Public Interface IQuoteManager
    Inherits IDisposable

#Region "Enumerations"
    <System.Runtime.InteropServices.Guid("B9ADB4E2-E213-4922-8913-5EFE358EBF24")> _
    Enum enuQuoteService
        enuLevelOne
        enuLevelTwo
        enuTimeSales
        enuOptions
    End Enum

    <System.Runtime.InteropServices.Guid("8CFD8754-4E41-4679-AE2B-56D81249CA54")> _
    Enum enuMarketSide
        enuBid
        enuAsk
    End Enum

    <System.Runtime.InteropServices.Guid("F75C45D1-AAF6-48C7-BDF8-30859C01CCA9")> _
    Enum enuPutCall
        enuCall
        enuPut
        enuBoth
    End Enum

    <System.Runtime.InteropServices.Guid("E27EF735-CE1D-45FD-8BA6-FB7F4E9D5EE7")> _
    Enum enuTSType
        enuTSFormat
        enuTSNormal
    End Enum

#End Region

#Region "Structures"
    <System.Runtime.InteropServices.Guid("6AB2CC7F-A05A-4999-8AB2-A4736791CE7B")> _
    Structure TypeQuote
        ''' <summary>
        ''' MarshalAs BStr makes each string cross to COM as a BSTR.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Public sSymbol As String 'L, L2, T, O [UPPER]
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Public sCountry As String 'L, L2, T, O [UPPER]
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Public sExchange As String 'L, L2
        Public nSymbolType As enuSymbolType 'L, L2, T, O
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Public sCompany As String 'L
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Public sUnderlying As String 'O
        ''' <summary>
        ''' VariantBool marshals the Boolean as a 16-bit VARIANT_BOOL, where True is -1, rather than
        ''' as a 4-byte Win32 BOOL.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VariantBool)> Public bMarginable As Boolean 'L
        Public dDate As Date 'T
        Public dLast As Double 'L, T, O (option price)
        Public dBid As Double 'L, L2, O
        Public dAsk As Double 'L, L2, O
        Public nBidSize As Integer 'L, L2
        Public nAskSize As Integer 'L, L2
        Public nLastSize As Integer 'L
        Public nVolume As Integer 'L, T
        Public nContractSize As Integer 'O
        Public nExpMonth As Integer 'O
        Public nExpYear As Integer 'O
        Public dPrevClose As Double 'O
        Public dOpen As Double 'L, T, O
        Public dHigh As Double
        Public dLow As Double
        Public dStrikePrice As Double 'O
        Public nPutCall As enuPutCall 'O
        Public nOpenInterest As Integer 'O
    End Structure

    <System.Runtime.InteropServices.Guid("F6B39CA4-63FF-40FE-8526-BE6F2D41B250")> _
    Structure TypeLevel2Quote
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Public sSymbol As String 'LEVEL2
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Public sMMID As String 'LEVEL2
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Public sSource As String 'LEVEL2
        Public nSide As enuMarketSide 'LEVEL2
        Public dPrice As Double 'LEVEL2
        Public nSize As Integer 'LEVEL2
        Public dTime As Date 'LEVEL2
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VariantBool)> Public bClosed As Boolean 'LEVEL2
    End Structure

    <System.Runtime.InteropServices.Guid("581B1CE4-0674-4004-8737-0ABB1FFABDFE")> _
    Structure TypeTSQuote
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Public sSymbol As String 'TIMESALES
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Public sExchange As String 'TIMESALES
        Public dTime As Date 'TIMESALES
        Public dPrice As Double 'TIMESALES
        Public nSize As Integer 'TIMESALES
        Public nType As enuTSType 'TIMESALES
    End Structure

#End Region

#Region "Events"
    ''' <summary>
    ''' Each event reports success and an error string together, so a handler can tell a failure
    ''' apart without querying Connected.
    ''' </summary>
    Event OnConnect(ByVal bSucceeded As Boolean, ByVal sError As String)
    Event OnLogon(ByVal bSucceeded As Boolean, ByVal sError As String)
    Event OnDisconnect(ByVal bSucceeded As Boolean, ByVal sError As String)

#End Region

#Region "Methods"
    Function Connect(ByVal sUserID As String, ByVal sPassword As String) As Boolean
    Function Disconnect() As Boolean
    ''' <summary>
    ''' A subscription is described by six values: symbol, country, exchange, symbol type, service
    ''' and listener. UnadviseSymbol takes the same six, so callers must keep them to end the
    ''' subscription.
    ''' </summary>
    Sub AdviseSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, _
                     ByVal nQuoteService As enuQuoteService, ByVal oNotify As IQuoteEventsNotify)

    Sub UnadviseSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, _
                       ByVal nQuoteService As enuQuoteService, ByVal oNotify As IQuoteEventsNotify)
    ''' <summary>
    ''' Takes only the listener, with no symbol or service.
    ''' </summary>
    Sub UnadviseAll(ByVal oNotify As IQuoteEventsNotify)

#End Region

#Region "Properties"
    ReadOnly Property Connected() As Boolean

#End Region

End Interface
