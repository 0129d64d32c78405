' Implements the data-provider manager interface that the host calls to find and build per-symbol
' data providers. GetDPEx and GetDataReference both go through GetDP, which resolves the symbol,
' takes a reference from the global data server, loads data when no provider exists yet and clears
' cached calculations. GetDPEx keeps that reference, while GetDataReference hands it back so the
' caller can release it with FreeDataReference. CreateDP builds new providers with tick size, COT,
' seasonality and trade-period data. Other members pick confirming symbols, check scan-list
' membership and hold the currently plotted group and symbol in shared fields.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports AlbeTix
Imports OTUtility2008
Imports DordaZa
Imports OTVotingEngine2008
''' <summary>
''' The ComClass attribute exposes the class to COM under the given class and interface GUIDs.
''' </summary>
<Microsoft.VisualBasic.ComClass("C48FDE83-9F1F-4a90-9299-DF15C9B8F987", "2CAABFAD-7DFA-4e0b-83ED-FF094E2DA0AC")> Public Class CDPMgr
    Implements IOTDPMgr

    '****
    'SymbolExistsInScanList()
    '
    'Purpose:
    '
    'Returns True if a given symbol is in the named Omniscan list.
    '
    'Inputs:
    '   ByVal sListName As String
    '      The name of the scan list.
    '
    '   ByVal sSymbol As String
    '      The symbol of interest.
    '
    '   ByVal sCountry As String
    '      A country to include in the comparison.
    '      If this is empty the country is not checked.
    '
    '   ByVal sExchange as String
    '      An exchange to include in the comparison.
    '      If this is empty the exchange is not checked.
    '
    '   ByVal nSymbolType As enuSymbolType
    '      The symbol type.  Pass -1 to ignore the symbol type.
    '
    'Returns: A boolean to indicate if the symbol exists in the list.
    '
    Public Function SymbolExistsInScanList( _
            ByVal sListName As String, _
            ByVal sSymbol As String, _
            ByVal sCountry As String, _
            ByVal sExchange As String, _
            ByVal nSymbolType As AlbeTix.enuSymbolType) As Boolean

        Dim bGet As Boolean
        Dim nIndex As Integer
        Dim lCount As Integer
        ' Filled by GetSymbolsUsedInVb60 together with lCount, and only the first lCount entries
        ' are read.
        Dim tSymbols() As tSymbol
        Dim oList As CSymbolList
        Dim sNativeInfo As String = String.Empty

        ' Any exception that passes FilterNativeException is logged and the function returns its
        ' default of False.
        Try
            If (goOmniScans.IsInstalled) Then

                ' Get the list
                Dim oLists As CSymbolListCollection
                ' A list that is not in the returned collection leaves oList as Nothing, so the
                ' search is skipped and False is returned.
                oLists = goOmniScans.GetListsReferences(False, "")
                ' List names are compared case-insensitively and the first match wins.
                For nIndex = 0 To oLists.Count - 1
                    If StrComp(oLists.Item(nIndex).ListName, sListName, vbTextCompare) = 0 Then
                        oList = oLists.Item(nIndex)
                        Exit For
                    End If
                Next nIndex

                If Not oList Is Nothing Then
                    ' Get the symbols for the list
                    bGet = oList.GetSymbolsUsedInVb60(tSymbols, lCount)

                    For nIndex = 0 To lCount - 1
                        ' Empty country or exchange, or a type of -1, acts as a wildcard. For
                        ' example, "abc" with country "" and type -1 matches an entry ABC/US/NYSE
                        ' of any type, but not one listed on another exchange when sExchange is
                        ' "NYSE".
                        If (StrComp(tSymbols(nIndex).sSymbol, sSymbol, vbTextCompare) = 0) And _
                           ((StrComp(tSymbols(nIndex).sCountry, sCountry, vbTextCompare) = 0) Or _
                            (Len(sCountry) = 0)) And _
                           ((StrComp(tSymbols(nIndex).sExchange, sExchange, vbTextCompare) = 0) Or _
                            (Len(sExchange) = 0)) And _
                           ((tSymbols(nIndex).nSymbolType = nSymbolType) Or _
                           (nSymbolType = -1)) Then

                            SymbolExistsInScanList = True
                            ' Jumps past the error handler, leaving True as the result. Running
                            ' off the end of the loop returns False.
                            GoTo ExitProc
                        End If
                    Next nIndex
                End If
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            ' sNativeInfo holds whatever FilterNativeException wrote while deciding to handle the
            ' exception. It is appended to the managed stack trace.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

ExitProc:
    End Function

    '****
    'CurrentPlottingGroup / CurrentPlottingSymbol
    '
    'Purpose:
    '
    'Gets/sets the symbol for which data is being plotted (from the main plot window) so that any other GetDPEx
    'or GetDataReference calls within the Formulae do not affect the currently plotted symbol.
    '
    Public Shared Property CurrentPlottingGroup() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                CurrentPlottingGroup = msCurrentPlottingGroup
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal sNewValue As String)
            ' The setter has no error handling. Both values live in shared fields, so every CDPMgr
            ' instance in the process sees the same plotted symbol.
            msCurrentPlottingGroup = sNewValue
        End Set
    End Property
    Public Shared Property CurrentPlottingSymbol() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                CurrentPlottingSymbol = msCurrentplottingSymbol
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal sNewValue As String)
            msCurrentplottingSymbol = sNewValue
        End Set
    End Property
    ''' <summary>
    ''' Maps a data provider's symbol to the symbol used to confirm it and returns that symbol
    ''' through the ByRef outputs. For an nType not listed below, the outputs keep whatever the
    ''' caller passed in.
    ''' </summary>
    Private Sub IOTDPMgr_GetConfirmingSymbolOT(ByVal nType As AlbeTix.enuDPConfirmation, _
                     ByVal sDPSymbol As String, ByVal sDPCountry As String, ByVal sDPExchange As String, ByVal nDPSymbolType As AlbeTix.enuSymbolType, _
                     ByRef sSymbol As String, ByRef sCountry As String, ByRef sExchange As String, ByRef nSymbolType As AlbeTix.enuSymbolType) Implements AlbeTix.IOTDPMgr.GetConfirmingSymbolOT
        Dim oDPSymbol As CSymbol
        Dim oIndexSymbol As CSymbol

        oDPSymbol = New CSymbol
        oIndexSymbol = New CSymbol
        Select Case nType
            ' No confirmation: the provider's own symbol is echoed back unchanged.
            Case AlbeTix.enuDPConfirmation.CONFIRM_NONE
                sSymbol = sDPSymbol
                sCountry = sDPCountry
                sExchange = sDPExchange
                nSymbolType = nDPSymbolType
            Case AlbeTix.enuDPConfirmation.CONFIRM_INDEX
                oDPSymbol.Symbol = sDPSymbol
                ' The index symbol stored on the symbol's record is preferred. Its country,
                ' exchange and type come from a CSymbol set to that index symbol.
                Dim sIndexSymbol As String = oDPSymbol.GetFieldString("IndexSymbol")
                If Len(sIndexSymbol) > 0 Then
                    oIndexSymbol.Symbol = sIndexSymbol
                    sSymbol = sIndexSymbol
                    sCountry = oIndexSymbol.Country
                    sExchange = oIndexSymbol.Exchange
                    nSymbolType = oIndexSymbol.SymType
                Else
                    ' With no stored index, a fixed index is picked from the exchange, compared
                    ' case-insensitively. For example, exchange "nasdaq" gives "$INDU" with the
                    ' provider's country and exchange and type OT_INDEX.
                    Select Case UCase(sDPExchange)
                        Case "AMEX"
                            sSymbol = "$XAX"
                        Case "NASDAQ"
                            sSymbol = "$INDU"
                        Case "NYSE"
                            sSymbol = "$NYA"
                        Case Else
                            ' Exit Sub skips the shared cleanup at the end, so both symbols are
                            ' disposed here. The outputs are left as the caller passed them.
                            oDPSymbol.Dispose()
                            oIndexSymbol.Dispose()
                            Exit Sub 'should never happen....
                    End Select
                    sCountry = sDPCountry
                    sExchange = sDPExchange
                    nSymbolType = AlbeTix.enuSymbolType.OT_INDEX
                End If
            Case AlbeTix.enuDPConfirmation.CONFIRM_SECTOR, AlbeTix.enuDPConfirmation.CONFIRM_INDUSTRY, AlbeTix.enuDPConfirmation.CONFIRM_GROUP
                sSymbol = ""
                sCountry = ""
                sExchange = ""
                ' The outputs are cleared first, so they stay empty with type -1 unless the lookup
                ' below succeeds.
                nSymbolType = -1
                ' Sector data is looked up only when the global BatchDownload flag is set.
                If goGlobals.BatchDownload Then
                    Dim udtSymbolInfo As AlbeTix.TypeSymbolInfo

                    If goGlobals.goLSNSData.GetSymbolInfo("", sDPSymbol, udtSymbolInfo) Then
                        If nType = AlbeTix.enuDPConfirmation.CONFIRM_SECTOR Then
                            sSymbol = udtSymbolInfo.sSector
                        ElseIf nType = AlbeTix.enuDPConfirmation.CONFIRM_GROUP Then
                            sSymbol = udtSymbolInfo.sGroup
                        Else
                            ' CONFIRM_INDUSTRY falls to this branch and uses the sub-group field.
                            sSymbol = udtSymbolInfo.sSubGroup
                        End If
                        sCountry = udtSymbolInfo.sCountry
                        sExchange = udtSymbolInfo.sExchange
                        nSymbolType = AlbeTix.enuSymbolType.OT_SECTOR
                    End If
                End If
        End Select
        ' Runs for every handled case, so both CSymbol objects created at the top are disposed.
        If Not oDPSymbol Is Nothing Then
            oDPSymbol.Dispose()
        End If
        If Not oIndexSymbol Is Nothing Then
            oIndexSymbol.Dispose()
        End If

    End Sub
    ''' <summary>
    ''' Returns the provider for the given periodicity and compression, and passes the underlying
    ''' data reference back through oData. It returns Nothing when resolution fails, or when no
    ''' provider exists even after loading.
    ''' </summary>
    Private Function GetDP(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByRef tDPSymbol As AlbeTix.tSymbol, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal bUselDP As Boolean, ByVal bKeepReference As Boolean, ByRef oData As CRTData) As AlbeTix.IOTDP
        Dim tSymbol As AlbeTix.tSymbol
        Dim oSymbol As CSymbol
        Dim oDP As AlbeTix.IOTDP

        ' In this branch the symbol is used as given, without resolution, loading or clearing of
        ' calculations, and bKeepReference is ignored.
        If bUselDP Then
            oData = goDataServer.GetReference(sSymbol, sCountry, sExchange, nSymbolType, Nothing)
            ' A reference that is not kept is released by the caller through FreeDataReference.
            GetDP = oData.DPObject(nPeriodicity, nCompression)
        Else

            ' tDPSymbol is the reference symbol for resolution. On failure, control jumps to the
            ' end with a result of Nothing and no data-server reference taken.
            If Not goOTProcessCallback.ResolveSymbolEx(sSymbol, sCountry, sExchange, nSymbolType, tDPSymbol, tSymbol) Then GoTo ExitProc

            ' A kept reference is held by the data server for reuse. A plain reference is what
            ' GetDataReference returns for the caller to free.
            If bKeepReference Then
                oData = goDataServer.KeepGetReference(tSymbol.sSymbol, tSymbol.sCountry, tSymbol.sExchange, tSymbol.nSymbolType)
            Else
                oData = goDataServer.GetReference(tSymbol.sSymbol, tSymbol.sCountry, tSymbol.sExchange, tSymbol.nSymbolType, Nothing)
            End If

            ' *** This was done only after the reference was "kept".  I assume it should be done all the time.
            If (oData.DPObject(nPeriodicity, nCompression) Is Nothing) Then
                ' In release profile mode, data is loaded from the resolved symbol's own path and
                ' path index. Other modes pass an empty path and index 0.
                If goProfile.ProfileMode = enuProfileMode.RELEASE Then
                    oSymbol = New CSymbol
                    oSymbol.SymType = tSymbol.nSymbolType
                    oSymbol.Symbol = tSymbol.sSymbol
                    oData.LoadData(oSymbol.PathName(), oSymbol.PathIndex())
                Else
                    oData.LoadData("", 0)
                End If
            End If
            ' oSymbol is set only when the release-mode load ran, so this disposes it only in that
            ' case.
            If Not oSymbol Is Nothing Then
                oSymbol.Dispose()
            End If

            'Clear out the calculations of the other periodicity
            If (goProfile.ProfileMode = enuProfileMode.RELEASE) Then
                ' Requesting DAILY clears the INTRADAY provider of the same compression. Any other
                ' periodicity clears the DAILY one.
                If (nPeriodicity = enuPeriodicity.DAILY) Then
                    oDP = oData.DPObject(enuPeriodicity.INTRADAY, nCompression)
                Else
                    oDP = oData.DPObject(enuPeriodicity.DAILY, nCompression)
                End If
                If (Not oDP Is Nothing) Then
                    oDP.RemoveCalculations(False)
                End If
            End If
            ' Fetched again because LoadData above may have created the provider.
            oDP = oData.DPObject(nPeriodicity, nCompression)
            If (Not oDP Is Nothing) Then
                ' Calculations on the requested provider are also cleared in backtest mode, so the
                ' caller recalculates from fresh data.
                If (goProfile.ProfileMode = enuProfileMode.RELEASE) OrElse (goGlobals.Mode = enuMode.BACKTEST) Then
                    oDP.RemoveCalculations(False)
                End If
            End If
            GetDP = oDP

        End If
ExitProc:
    End Function

    Private Function IOTDPMgr_GetDPEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByRef tDPSymbol As AlbeTix.tSymbol, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal bUselDP As Boolean) As AlbeTix.IOTDP Implements AlbeTix.IOTDPMgr.GetDPEx
        Dim oData As CRTData
        ' Keeps the reference and discards the returned CRTData, so this path gives the caller
        ' nothing to free.
        IOTDPMgr_GetDPEx = GetDP(sSymbol, sCountry, sExchange, nSymbolType, tDPSymbol, nPeriodicity, nCompression, bUselDP, True, oData)
    End Function

    ''' <summary>
    ''' Takes an unkept reference and returns it through oData. The caller must hand that reference
    ''' to FreeDataReference when done.
    ''' </summary>
    Private Function IOTDPMgr_GetDataReference(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByRef tDPSymbol As AlbeTix.tSymbol, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal bUselDP As Boolean, ByRef oData As AlbeTix.IOTRTData) As AlbeTix.IOTDP Implements AlbeTix.IOTDPMgr.GetDataReference
        Dim oDP As AlbeTix.IOTDP
        Dim oRTData As CRTData

        oDP = GetDP(sSymbol, sCountry, sExchange, nSymbolType, tDPSymbol, nPeriodicity, nCompression, bUselDP, False, oRTData)
        ' A failed resolution leaves oRTData as Nothing, and oData is set to Nothing to match.
        If oRTData Is Nothing Then
            oData = Nothing
        Else
            oData = oRTData
        End If
        IOTDPMgr_GetDataReference = oDP

    End Function

    ''' <summary>
    ''' Releases a reference obtained from GetDataReference back to the global data server.
    ''' </summary>
    Private Sub IOTDPMgr_FreeDataReference(ByVal oRTData As AlbeTix.IOTRTData) Implements AlbeTix.IOTDPMgr.FreeDataReference
        goDataServer.FreeReference(oRTData, Nothing)
    End Sub

    ''' <summary>
    ''' Builds a new CSymbol from the provider's symbol, country, exchange and type. It is not
    ''' disposed here, so the caller owns it.
    ''' </summary>
    Private Function IOTDPMgr_GetSymbolObject(ByVal oDP As AlbeTix.IOTDP) As AlbeTix.INSSymbol Implements AlbeTix.IOTDPMgr.GetSymbolObject
        Dim oSymbol As AlbeTix.INSSymbol
        oSymbol = New CSymbol
        oSymbol.Initialize(oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType)
        IOTDPMgr_GetSymbolObject = oSymbol
    End Function

    ''' <summary>
    ''' Trade periods are always requested in the local time zone, the same way CreateDP requests
    ''' them.
    ''' </summary>
    Private Function IOTDPMgr_GetTradePeriod(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short) As INSTradePeriodPC Implements AlbeTix.IOTDPMgr.GetTradePeriod
        Return goTradePeriodMgr.GetReference(sSymbol, sCountry, sExchange, nPeriodicity, nCompression, enuNSTimeZone.OT_TIMEZONE_LOCAL, Nothing)
    End Function

    Private Function IOTDPMgr_CreateDP(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short) As AlbeTix.IOTDP Implements AlbeTix.IOTDPMgr.CreateDP
        Dim dTickSize As Double
        Dim oCOT As AlbeTix.IOTCOTCommodityData
        Dim oDP As AlbeTix.IOTDP
        Dim oSeasonalityData As AlbeTix.IOTSeasonalityData
        Dim oSymbol As INSSymbol

        'Calculate an average tick size
        If (nSymbolType = enuSymbolType.OT_COMMODITY) Or (nSymbolType = enuSymbolType.OT_CONTINUOUS_CONTRACT) Or (nSymbolType = enuSymbolType.OT_FIXED_INCOME_SECURITY) Or (nSymbolType = enuSymbolType.OT_CASH_RATE) Then
            ' A symbol object is created only for these four types, so every other type gets a
            ' tick size of 0.
            oSymbol = New CSymbol
            oSymbol.Initialize(sSymbol, sCountry, sExchange, nSymbolType)
            dTickSize = oSymbol.TickSize
        End If

        'If enuSymbolType.OT_COMMODITY then...
        If (nSymbolType = AlbeTix.enuSymbolType.OT_COMMODITY) Or (nSymbolType = AlbeTix.enuSymbolType.OT_CONTINUOUS_CONTRACT) Then
            ' Commodity and continuous contracts are a subset of the types above, so oSymbol is
            ' always set here. Its Commodity value keys both the COT and the seasonality lookups.
            oCOT = goCOTData.Item(oSymbol.Commodity, True)
            oSeasonalityData = goSeasonality.Item(oSymbol.Commodity, True)
        Else
            oCOT = Nothing
            oSeasonalityData = Nothing
        End If

        ' Disposed only after its Commodity value has been read above.
        If Not oSymbol Is Nothing Then
            oSymbol.Dispose()
        End If

        ' The new provider receives Me as its manager, along with the trade period, tick size, COT
        ' and seasonality data gathered above.
        oDP = New CDP
        Dim oTPC As AlbeTix.INSTradePeriodPC
        oTPC = goTradePeriodMgr.GetReference(sSymbol, sCountry, sExchange, nPeriodicity, nCompression, enuNSTimeZone.OT_TIMEZONE_LOCAL, Nothing)
        oDP.Initialize(sSymbol, sCountry, sExchange, nSymbolType, dTickSize, nPeriodicity, nCompression, oTPC, Me, oCOT, oSeasonalityData)
        IOTDPMgr_CreateDP = oDP

    End Function

    ''' <summary>
    ''' Exposes SymbolExistsInScanList through the interface, with the same wildcard rules.
    ''' </summary>
    Private Function IOTDPMgr_InList(ByVal sListName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType) As Boolean Implements AlbeTix.IOTDPMgr.InList

        IOTDPMgr_InList = SymbolExistsInScanList(sListName, sSymbol, sCountry, sExchange, nSymbolType)

    End Function

    ''' <summary>
    ''' Resolves one symbol against tRefSymbol through the process callback and writes the result to
    ''' tSymbolResolved.
    ''' </summary>
    Private Function IOTDPMgr_ResolveSymbol(ByRef tSymbolToResolve As tSymbol, ByRef tRefSymbol As tSymbol, ByRef tSymbolResolved As tSymbol) As Boolean Implements AlbeTix.IOTDPMgr.ResolveSymbol

        IOTDPMgr_ResolveSymbol = goOTProcessCallback.ResolveSymbolEx(tSymbolToResolve.sSymbol, tSymbolToResolve.sCountry, tSymbolToResolve.sExchange, tSymbolToResolve.nSymbolType, tRefSymbol, tSymbolResolved)

    End Function
    ''' <summary>
    ''' Backing fields for CurrentPlottingGroup and CurrentPlottingSymbol. They start as Nothing
    ''' until a setter runs.
    ''' </summary>
    Private Shared msCurrentPlottingGroup As String
    Private Shared msCurrentplottingSymbol As String
End Class
