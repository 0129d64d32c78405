Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

''' <summary>
''' Read-only view of one open position (AlbeTix.IPosition) for scripts. Broker hands out one
''' wrapping Nothing where no position is open: its getters then give empty values (0 shares).
''' </summary>
Public Class PositionObject
    ''' <summary>
    ''' Every CProperty attribute in this class passes _CATEGORY as its category argument, which
    ''' groups all of the position properties under one category text.
    ''' </summary>
    <CLSCompliant(False)>
    Public Const _CATEGORY As String = "Position Object"
    Private Const _NAMESPACE As String = "oPosition"

    ''' <summary>
    ''' This field may hold Nothing. Each getter that reads a member of it tests for Nothing first,
    ''' so none of them dereferences a missing position.
    ''' </summary>
    Private moPosition As IPosition

    ''' <summary>
    ''' Nothing is stored as given, without validation, and the guards in the getters then take
    ''' over.
    ''' </summary>
    Public Sub New(ByVal oPosition As IPosition)
        moPosition = oPosition
    End Sub

    ''' <summary>The wrapped position (Nothing when none is open).</summary>
    <CLSCompliant(False)>
    Public ReadOnly Property _Position As IPosition
        Get
            Return moPosition
        End Get
    End Property

    <Editor.COTLanguageFunctions(), Editor.CProperty("Symbol", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property Symbol As String
        Get
            ' A missing position yields empty text rather than Nothing, so scripts can concatenate
            ' or compare the result directly.
            If moPosition Is Nothing Then Return ""
            Return moPosition.Symbol
        End Get
    End Property

    <Editor.COTLanguageFunctions(), Editor.CProperty("Country", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property Country As String
        Get
            If moPosition Is Nothing Then Return ""
            Return moPosition.Country
        End Get
    End Property

    <Editor.COTLanguageFunctions(), Editor.CProperty("AccountName", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property AccountName As String
        Get
            If moPosition Is Nothing Then Return ""
            Return moPosition.AccountName
        End Get
    End Property

    ''' <summary>The position's quantity: positive for a long position, negative for a short one.</summary>
    <Editor.COTLanguageFunctions(), Editor.CProperty("Shares", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property Shares As Single
        Get
            ' With no position, the Integer 0 widens to Single. Otherwise AggregateQuantity
            ' converts implicitly under Option Strict Off.
            If moPosition Is Nothing Then Return 0
            Return moPosition.AggregateQuantity
        End Get
    End Property

    <Editor.COTLanguageFunctions(), Editor.CProperty("IsLong", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property IsLong As Boolean
        Get
            ' This is derived from Shares, so the Nothing guard carries over: with no position,
            ' Shares is 0 and both IsLong and IsShort are False. For Shares of -200, IsLong is
            ' False and IsShort is True.
            Return Shares > 0
        End Get
    End Property

    <Editor.COTLanguageFunctions(), Editor.CProperty("IsShort", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property IsShort As Boolean
        Get
            ' A zero quantity counts as neither long nor short, so IsLong and IsShort can both be
            ' False, but never both True.
            Return Shares < 0
        End Get
    End Property

    <Editor.COTLanguageFunctions(), Editor.CProperty("LastPrice", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property LastPrice As Double
        Get
            ' Prices and P/L fall back to 0 for a missing position. From this value alone, a
            ' script cannot tell that case apart from a real zero.
            If moPosition Is Nothing Then Return 0
            Return moPosition.LastPrice
        End Get
    End Property

    <Editor.COTLanguageFunctions(), Editor.CProperty("EntryPrice", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property EntryPrice As Double
        Get
            If moPosition Is Nothing Then Return 0
            Return moPosition.EntryPrice
        End Get
    End Property

    <Editor.COTLanguageFunctions(), Editor.CProperty("EntryDate", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property EntryDate As Date
        Get
            ' Date is a value type, so returning Nothing here yields the default Date value
            ' (Date.MinValue), not a null reference.
            If moPosition Is Nothing Then Return Nothing
            Return moPosition.EntryDate
        End Get
    End Property

    <Editor.COTLanguageFunctions(), Editor.CProperty("CurrentPL", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property CurrentPL As Double
        Get
            If moPosition Is Nothing Then Return 0
            Return moPosition.CurrentPL
        End Get
    End Property

    <Editor.COTLanguageFunctions(), Editor.CProperty("RealizedPL", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property RealizedPL As Double
        Get
            If moPosition Is Nothing Then Return 0
            Return moPosition.RealizedPL
        End Get
    End Property

    <Editor.COTLanguageFunctions(), Editor.CProperty("BarsInTrade", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property BarsInTrade As Integer
        Get
            ' With no position this returns 0. Otherwise IPosition's bar count passes through
            ' unchanged.
            If moPosition Is Nothing Then Return 0
            Return moPosition.BarsInTrade
        End Get
    End Property

End Class
