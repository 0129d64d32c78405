Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

''' <summary>
''' The symbol a script works on (Broker.Buy/Sell/CloseTradeplan, the collections' Contains and
''' Get...Object) and that the OmniPilot events hand to the script: symbol and country name it.
''' </summary>
Public Class SymbolObject
    <CLSCompliant(False)>
    Public Const _CATEGORY As String = "Symbol Object"
    Private Const _NAMESPACE As String = "oSymbol"

    ''' <summary>
    ''' The four fields are set only in the constructors and are exposed through read-only
    ''' properties, so a SymbolObject does not change after it is created.
    ''' </summary>
    Private msSymbol As String
    Private msCountry As String
    Private msExchange As String
    Private mnSymbolType As enuSymbolType

    ''' <summary>
    ''' Exchange starts as empty text and mnSymbolType keeps its enum default, the zero value,
    ''' because this overload takes no arguments for them.
    ''' </summary>
    Public Sub New(ByVal sSymbol As String, ByVal sCountry As String)
        msSymbol = sSymbol
        msCountry = sCountry
        msExchange = ""
    End Sub

    Public Sub New(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
        ' This chains to the two-argument constructor first, then overwrites the empty Exchange
        ' and the default SymbolType with the values given.
        Me.New(sSymbol, sCountry)
        msExchange = sExchange
        mnSymbolType = nSymbolType
    End Sub

    ''' <summary>
    ''' The orders and positions collections build their keys from Symbol and Country only. Two
    ''' objects that differ only in Exchange or SymbolType therefore find the same entry.
    ''' </summary>
    <Editor.COTLanguageFunctions(), Editor.CProperty("Symbol", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property Symbol As String
        Get
            ' The value is returned as stored, including Nothing if New received Nothing. In that
            ' case the collections' Key joins it as empty text, for example ";US".
            Return msSymbol
        End Get
    End Property

    <Editor.COTLanguageFunctions(), Editor.CProperty("Country", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property Country As String
        Get
            Return msCountry
        End Get
    End Property

    <Editor.COTLanguageFunctions(), Editor.CProperty("Exchange", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property Exchange As String
        Get
            Return msExchange
        End Get
    End Property

    <Editor.COTLanguageFunctions(), Editor.CProperty("SymbolType", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property SymbolType As enuSymbolType
        Get
            Return mnSymbolType
        End Get
    End Property

End Class
