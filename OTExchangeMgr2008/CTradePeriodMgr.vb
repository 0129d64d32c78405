Imports AlbeTix
Imports OTUtility2008

''' <summary>
''' The program's trade-period manager (OTUtility2008.modMain.goTradePeriodMgr): the exchanges
''' with their sessions and holidays, the default country and exchange, and a CTradePeriod per
''' exchange, periodicity and compression.
''' </summary>
Partial Public Class CTradePeriodMgr
    Implements ITradePeriodMgr

    Friend Const BASE_TBO_OFFSET As Integer = 1000

    Private msDefaultCountry As String = "US"
    Private msDefaultExchange As String = "NYSE"
    Private msSymbolsDBCountry As String = "US"
    Private mcolExchanges As New Dictionary(Of String, CExchangeInfo)(StringComparer.OrdinalIgnoreCase)
    Private mcolDefaultTPs As New Dictionary(Of String, CTradePeriod)

    ''' <summary>
    ''' The exchange of a country and exchange name, made with the default session when it is not
    ''' known yet. An empty exchange name means the country's default exchange.
    ''' </summary>
    Friend Function GetExchange(ByVal sCountry As String, ByVal sExchange As String) As CExchangeInfo
        Dim oExchange As CExchangeInfo = Nothing
        If String.IsNullOrEmpty(sCountry) Then sCountry = msDefaultCountry
        If String.IsNullOrEmpty(sExchange) Then sExchange = msDefaultExchange
        If Not mcolExchanges.TryGetValue(sCountry & ";" & sExchange, oExchange) Then
            oExchange = New CExchangeInfo(sCountry, sExchange)
            mcolExchanges.Add(sCountry & ";" & sExchange, oExchange)
        End If
        Return oExchange
    End Function

    Friend ReadOnly Property Exchanges() As IEnumerable(Of CExchangeInfo)
        Get
            Return mcolExchanges.Values.ToList
        End Get
    End Property

    ''' <summary>
    ''' Takes the settings window's exchanges and defaults. Exchanges already known are changed in
    ''' place, so the trade periods handed out before follow the new hours and holidays.
    ''' </summary>
    Friend Sub SetExchanges(ByVal colExchanges As IEnumerable(Of CExchangeInfo), ByVal sDefaultCountry As String, ByVal sDefaultExchange As String)
        For Each oEdited As CExchangeInfo In colExchanges
            Dim oExchange As CExchangeInfo = GetExchange(oEdited.Country, oEdited.Exchange)
            oExchange.OpenMinute = oEdited.OpenMinute
            oExchange.CloseMinute = oEdited.CloseMinute
            oExchange.TickSize = oEdited.TickSize
            oExchange.Zone = oEdited.Zone
            oExchange.Holidays.Clear()
            oExchange.Holidays.UnionWith(oEdited.Holidays)
        Next
        msDefaultCountry = sDefaultCountry
        msDefaultExchange = sDefaultExchange
        mcolDefaultTPs.Clear()
        Call SaveSettings()
    End Sub

    Default Public ReadOnly Property Item(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As INSTradePeriodPC Implements ITradePeriodMgr.Item
        Get
            Return DefaultTP(nPeriodicity, nCompression)
        End Get
    End Property

    Public Function DefaultTP(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As INSTradePeriodPC Implements ITradePeriodMgr.DefaultTP
        Dim oTP As CTradePeriod = Nothing
        Dim sKey As String = msDefaultCountry & ";" & msDefaultExchange & ";" & CInt(nPeriodicity) & ";" & nCompression
        If Not mcolDefaultTPs.TryGetValue(sKey, oTP) Then
            oTP = New CTradePeriod(GetExchange(msDefaultCountry, msDefaultExchange), "", nPeriodicity, nCompression, enuNSTimeZone.enuTZSystem)
            mcolDefaultTPs.Add(sKey, oTP)
        End If
        Return oTP
    End Function

    Public Function GetReference(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nTimeZone As enuNSTimeZone, ByVal oNotify As Object) As INSTradePeriodPC Implements ITradePeriodMgr.GetReference
        Return New CTradePeriod(GetExchange(sCountry, sExchange), sSymbol, nPeriodicity, nCompression, nTimeZone)
    End Function

    Public Function MakeTradeDate(ByVal sCountry As String, ByVal sExchange As String, ByVal dDate As Date, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Date Implements ITradePeriodMgr.MakeTradeDate
        Return GetReference("", sCountry, sExchange, nPeriodicity, nCompression, enuNSTimeZone.enuTZSystem, Nothing).MakeTradeDate(dDate)
    End Function

    ''' <summary>Number of bars from the first to the last date a trade period can hold.</summary>
    Public Function MaxTBOSize(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer Implements ITradePeriodMgr.MaxTBOSize
        Return DirectCast(DefaultTP(nPeriodicity, nCompression), CTradePeriod).MaxTBOSize()
    End Function

    Public ReadOnly Property BASETBOOFFSET() As Integer Implements ITradePeriodMgr.BASETBOOFFSET
        Get
            Return BASE_TBO_OFFSET
        End Get
    End Property

    Public ReadOnly Property DefaultCountry() As String Implements ITradePeriodMgr.DefaultCountry
        Get
            Return msDefaultCountry
        End Get
    End Property

    Public ReadOnly Property DefaultExchange() As String Implements ITradePeriodMgr.DefaultExchange
        Get
            Return msDefaultExchange
        End Get
    End Property

    Public ReadOnly Property SymbolsDBCountry() As String Implements ITradePeriodMgr.SymbolsDBCountry
        Get
            Return msSymbolsDBCountry
        End Get
    End Property

    ''' <summary>Edit > Exchange info: the exchange settings window.</summary>
    Public Sub DoExchangeSettings(ByVal bFirstTime As Boolean) Implements ITradePeriodMgr.DoExchangeSettings
        Using oForm As New frmExchangeSettings(Me, False)
            oForm.ShowDialog()
        End Using
    End Sub

    ''' <summary>Edit > Holiday info: the holidays of each exchange.</summary>
    Public Sub DoHolidaySettings() Implements ITradePeriodMgr.DoHolidaySettings
        Using oForm As New frmExchangeSettings(Me, True)
            oForm.ShowDialog()
        End Using
    End Sub

End Class
