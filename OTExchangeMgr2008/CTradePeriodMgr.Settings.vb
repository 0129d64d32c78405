Imports System.Globalization
Imports OTUtility2008

' The piece of CTradePeriodMgr that keeps the exchanges and their holidays in the application INI, read with the
' defaults (which the Edit > Exchange Info menu saves) when the program starts, and written when the settings
' window's OK hands them over.
Partial Public Class CTradePeriodMgr

    Private Const INI_SECT_EXCHANGES As String = "Exchanges"
    ' The options the Edit > Exchange Info menu saves the defaults under (OTCore2008 frmOptions' names).
    Private Const INI_SECT_OPTIONS As String = "Options"
    Private Const INI_ITEM_DEFAULTCOUNTRY As String = "Default Country"
    Private Const INI_ITEM_DEFAULTEXCHANGENAME As String = "Default Exchange Name"

    Private moIni As CIni

    ''' <summary>
    ''' Reads the defaults and the exchanges kept in the INI, and keeps the INI for saving. An exchange is the item
    ''' "country;exchange" of section Exchanges: "open minute;close minute;tick size;time zone;holidays" with the
    ''' holidays as yyyyMMdd joined by commas.
    ''' </summary>
    Public Sub LoadSettings(ByVal oIni As CIni)
        Dim colItems As SortedList = Nothing
        moIni = oIni
        msDefaultCountry = oIni.LoadData(INI_SECT_OPTIONS, INI_ITEM_DEFAULTCOUNTRY, msDefaultCountry)
        msDefaultExchange = oIni.LoadData(INI_SECT_OPTIONS, INI_ITEM_DEFAULTEXCHANGENAME, msDefaultExchange)
        msSymbolsDBCountry = oIni.LoadData(INI_SECT_OPTIONS, "CountrySymbolsDB", msSymbolsDBCountry)
        If Not oIni.GetItemListInSection(INI_SECT_EXCHANGES, colItems) Then Exit Sub
        For Each sKey As String In colItems.Keys
            Dim asName() As String = sKey.Split(";"c)
            Dim asValue() As String = oIni.LoadData(INI_SECT_EXCHANGES, sKey, "").Split(";"c)
            If asName.Length < 2 OrElse asValue.Length < 5 Then Continue For
            Dim oExchange As CExchangeInfo = GetExchange(asName(0), asName(1))
            oExchange.OpenMinute = CInt(asValue(0))
            oExchange.CloseMinute = CInt(asValue(1))
            oExchange.TickSize = Double.Parse(asValue(2), CultureInfo.InvariantCulture)
            oExchange.Zone = CExchangeInfo.FindZone(asValue(3), asValue(3))
            For Each sHoliday As String In asValue(4).Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                oExchange.Holidays.Add(Date.ParseExact(sHoliday, "yyyyMMdd", CultureInfo.InvariantCulture))
            Next
        Next
    End Sub

    Private Sub SaveSettings()
        If moIni Is Nothing Then Exit Sub
        moIni.DeleteSection(INI_SECT_EXCHANGES)
        For Each oExchange As CExchangeInfo In mcolExchanges.Values
            moIni.SaveData(INI_SECT_EXCHANGES, oExchange.Country & ";" & oExchange.Exchange, String.Join(";", oExchange.OpenMinute, oExchange.CloseMinute, _
                oExchange.TickSize.ToString(CultureInfo.InvariantCulture), oExchange.Zone.Id, String.Join(",", oExchange.Holidays.Select(Function(d) d.ToString("yyyyMMdd", CultureInfo.InvariantCulture)))))
        Next
    End Sub

End Class
