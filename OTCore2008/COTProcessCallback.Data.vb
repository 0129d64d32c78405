Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008
Imports OTUtility2008.modMain
Imports OTProcess2008.modMain

' The price data of the open profile: its store (the file database in the profile's folder), the loaders of the
' data sources, the data items of the symbol queue, and the data settings and periods (Edit menu).
Partial Public Class COTProcessCallback

    Private Const OMNIDATA_SOURCE As String = "OmniData"

    Private moProfileData As DordaZa.CFileDatabase
    Private moOmniData As DordaZa.CLSNSData

    ''' <summary>The folder of the profile's price data, beside its database.</summary>
    Public Function ProfileDataFolder(ByVal sProfile As String) As String
        Return ProfileFolder() & "\" & sProfile
    End Function

    ''' <summary>
    ''' The open profile becomes the world the data layer sees, its data settings are read, and its store is
    ''' opened; an RT or TEST profile's data server saves and loads its bars there (goRTLoadSave).
    ''' </summary>
    Private Sub OpenProfileData(ByVal sProfile As String)
        goWorld = goProfile
        moProfileData = New DordaZa.CFileDatabase
        moProfileData.Initialize(ProfileDataFolder(sProfile), False, True, False)
        goGlobals.goLSNSData = moProfileData
        If goDataServer Is Nothing Then Exit Sub
        goDataServer.LoadSettings(goProfileIni)
        If goProfile.IsUsingRTLoadSave Then goDataServer.goRTLoadSave = moProfileData
        Call SetSymbolsDataSource()
    End Sub

    ''' <summary>The data layer that symbols look themselves up in (CSymbol.InDatabase): the profile's data source.</summary>
    Private Sub SetSymbolsDataSource()
        goGlobals.goLSNSData = GetLoadSave(goDataServer.DataSource, goDataServer.DataPath)
    End Sub

    Private Sub CloseProfileData()
        If Not goDataServer Is Nothing Then goDataServer.goRTLoadSave = Nothing
        goGlobals.goLSNSData = Nothing
        If Not moProfileData Is Nothing Then moProfileData.Terminate()
        moProfileData = Nothing
        goWorld = Nothing
    End Sub

    ''' <summary>The loader of a data source: the profile's own store (NATIVEDATASOURCE, or none named), or the end-of-day database.</summary>
    Public Function GetLoadSave(ByVal sDataSource As String, ByVal sDataPath As String) As INSLoadSave Implements IOTProcessCallback.GetLoadSave
        If Len(sDataSource) = 0 OrElse StrComp(sDataSource, NATIVEDATASOURCE, CompareMethod.Text) = 0 Then Return moProfileData
        If StrComp(sDataSource, OMNIDATA_SOURCE, CompareMethod.Text) = 0 Then
            If moOmniData Is Nothing Then moOmniData = New DordaZa.CLSNSData
            Return moOmniData
        End If
        Return Nothing
    End Function

    Public Function GetLoadSaveDataSources() As String() Implements IOTProcessCallback.GetLoadSaveDataSources
        Return New String() {NATIVEDATASOURCE, OMNIDATA_SOURCE}
    End Function

    ''' <summary>
    ''' Loads the symbol's bars up to the market date from the profile's data source into a new data packet and
    ''' returns its handle (0 when there is no loader).
    ''' </summary>
    Public Function LoadOTData(ByVal oSymbol As INSSymbol, ByVal dMarketDate As Date, ByVal nDataType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer Implements IOTProcessCallback.LoadOTData
        Dim oLoadSave As INSLoadSave = GetLoadSave(goDataServer.DataSource, goDataServer.DataPath)
        Dim adDate() As Date = Nothing, afOpen() As Single = Nothing, afHigh() As Single = Nothing, afLow() As Single = Nothing
        Dim afClose() As Single = Nothing, afVolume() As Single = Nothing, afOpenInt() As Single = Nothing
        Dim dLastUpdated As Date
        Dim nNumRecs, lDP, lFirstChanged As Integer

        If oLoadSave Is Nothing Then Return 0
        nNumRecs = oLoadSave.LoadData(oSymbol.Symbol, oSymbol.Country, oSymbol.Exchange, oSymbol.SymbolType, goDataServer.DataPath, goWorld.ProfileMode, -1, dMarketDate, nPeriodicity, nCompression, adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, dLastUpdated)
        lDP = OTProcess2008.modDLLs.AllocDP(oSymbol.Symbol, oSymbol.Country, oSymbol.Exchange, oSymbol.SymbolType, goTradePeriodMgr.GetReference(oSymbol.Symbol, oSymbol.Country, oSymbol.Exchange, nPeriodicity, nCompression, enuNSTimeZone.None, Nothing), nPeriodicity, nCompression, nNumRecs)
        If nNumRecs > 0 Then OTProcess2008.modDLLs.AddBarsToDP(lDP, nPeriodicity, nCompression, adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, nNumRecs, True, lFirstChanged)
        Return lDP
    End Function

    ''' <summary>
    ''' The symbol whose data serves a request: the one asked for, its country, exchange and type taken from the
    ''' reference symbol (tDPSymbol) where the request leaves them empty. False without a symbol.
    ''' </summary>
    Public Function ResolveSymbolEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByRef tDPSymbol As tSymbol, ByRef tSymbol As tSymbol) As Boolean Implements IOTProcessCallback.ResolveSymbolEx
        If Len(Trim(sSymbol)) = 0 Then Return False
        tSymbol.sSymbol = Trim(sSymbol)
        tSymbol.sCountry = If(Len(sCountry) > 0, sCountry, If(tDPSymbol.sCountry, ""))
        tSymbol.sExchange = If(Len(sExchange) > 0, sExchange, If(tDPSymbol.sExchange, ""))
        tSymbol.nSymbolType = If(nSymbolType > 0, nSymbolType, tDPSymbol.nSymbolType)
        Return True
    End Function

    ''' <summary>A data item (CmdRequestAddDataItem): the symbol opened at the real-time provider, or its data requested.</summary>
    Private Sub ExecuteDataItem(ByVal oItem As TypeSymbolItem)
        Dim oData As OTProcess2008.CRTData = TryCast(oItem.oRTData, OTProcess2008.CRTData)
        If oData Is Nothing OrElse goDataServer Is Nothing Then Exit Sub
        If oItem.nDataCommand = enuCommandId.RTAddDataItem Then
            goDataServer.OpenHandle(oData, oData.Symbol, oData.Country, oData.Exchange, oData.SymbolType)
            oData.RequestMissingData(False)
        Else
            goDataServer.RequestData(oData, oItem.dStartDate, oItem.dEndDate, oItem.nNumRecs, oItem.nPeriodicity, oItem.nCompression)
        End If
    End Sub

    ''' <summary>Edit > Data Settings: the open profile's data settings, kept in its INI.</summary>
    Private Sub EditDataSettings()
        If goProfile Is Nothing OrElse goDataServer Is Nothing Then Exit Sub
        Using oDialog As New frmDataSettings
            If oDialog.DisplayForm(GetLoadSaveDataSources(), goProfileIni) Then Call SetSymbolsDataSource()
        End Using
    End Sub

    ''' <summary>Edit > Data Periods: the open profile's data periods; the strategy manager reads them again once they change.</summary>
    Public Sub ViewDataPeriod() Implements IOTProcessCallback.ViewDataPeriod
        If goProfile Is Nothing Then Exit Sub
        Using oDialog As New frmDataPeriods
            If oDialog.DisplayForm(goGlobals.gdbProfile) AndAlso Not goVote Is Nothing Then goProfile.LoadPeriods()
        End Using
    End Sub

    ''' <summary>
    ''' Starts the real-time data feed of the last login (the provider its ProgID names, e.g. stubs/RTProvider's tick
    ''' replay) when the licence covers real time; a start for RT profiles only when an RT profile is open. The data
    ''' server logs in and asks to try again while the login fails and the user wants to retry.
    ''' </summary>
    Public Sub StartupRealtime(ByVal nStartupType As enuRTStartup) Implements IOTProcessCallback.StartupRealtime
        Dim sService As String = "", sUserName As String = "", sPassword As String = "", sProgID As String = ""
        Dim sDatafeedName As String = "", sHostName As String = "", nTimeout As Short = 30

        If goDataServer Is Nothing Then Exit Sub
        If goSecurity Is Nothing OrElse Not goSecurity.AuthorizedRT() Then
            If nStartupType = enuRTStartup.StartupRTFromMenu Then MsgBox(TL("This copy is not licensed for real-time data."), MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        If nStartupType = enuRTStartup.enuRTProfile AndAlso (goProfile Is Nothing OrElse Not goProfile.IsRTProfile) Then Exit Sub
        Call GetLoginInfo(sService, sUserName, sPassword, sProgID, sDatafeedName, sHostName, nTimeout)
        Do While goDataServer.InitializeRealtime(sService, sDatafeedName, sProgID, sHostName, sUserName, sPassword, nTimeout)
        Loop
        If goDataServer.RTInitialized Then goDataServer.StartRTProcessing(True)
    End Sub

    ''' <summary>
    ''' The To Do list's download step: once the end-of-day download server's login (the last login's user) grants the open
    ''' profile's data, every data object of the data server loads again and asks its provider for the missing bars. True
    ''' when the download was asked for.
    ''' </summary>
    Public Function DownloadAllData() As Boolean
        Dim sService As String = "", sUserName As String = "", sPassword As String = "", sProgID As String = ""
        Dim sDatafeedName As String = "", sHostName As String = "", nTimeout As Short = 30

        If goProfile Is Nothing OrElse goDataServer Is Nothing Then Return False
        Call GetLoginInfo(sService, sUserName, sPassword, sProgID, sDatafeedName, sHostName, nTimeout)
        If Not DordaZa.modEntitlementsUtils.IsEntitledToDownload(sUserName, sPassword, DordaZa.modDataGlobal.gsCountry, goProfile.SymbolTypeEnum) Then Return False
        Return goDataServer.ReloadAllData(False, True)
    End Function

End Class
