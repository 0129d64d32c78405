Option Strict Off
Option Explicit On

Imports AlbeTix
Imports AlbeTix.modOTError
Imports AlbeTix.modLocalize
Imports OTUtility2008
Imports OTUtility2008.modMain
Imports OTUtility2008.modAppUtils
Imports DordaZa

''' <summary>
''' The focus list's side of the callback: the focus-list window (frmFocusList), its symbols and lists (DordaZa's symbol
''' list manager), File > Import > Symbol List and the group symbols.
''' </summary>
Partial Public Class COTProcessCallback

    Private mfrmFocusList As frmFocusList

    ''' <summary>The focus-list window, made on first use.</summary>
    Private Function FocusList() As frmFocusList
        If mfrmFocusList Is Nothing OrElse mfrmFocusList.IsDisposed Then
            mfrmFocusList = New frmFocusList
            If Not gmdiMain Is Nothing AndAlso Not gmdiMain.IsDisposed Then
                mfrmFocusList.Owner = gmdiMain
                mfrmFocusList.Location = New System.Drawing.Point(Math.Max(0, gmdiMain.Right - mfrmFocusList.Width - 8), gmdiMain.Top + 80)
            End If
        End If
        Return mfrmFocusList
    End Function

    ''' <summary>True when the window exists (nothing to refresh otherwise).</summary>
    Private Function FocusListMade() As Boolean
        Return Not mfrmFocusList Is Nothing AndAlso Not mfrmFocusList.IsDisposed
    End Function

    Public Property FLVisible() As Boolean Implements IOTProcessCallback.FLVisible
        Get
            Return mbFLVisible
        End Get
        Set(ByVal Value As Boolean)
            mbFLVisible = Value
            If Value Then
                FocusList().Show()
            ElseIf FocusListMade() Then
                mfrmFocusList.Hide()
            End If
        End Set
    End Property

    ''' <summary>The lists and symbols read again (a profile opened, lists imported).</summary>
    Public Sub FLRefresh() Implements IOTProcessCallback.FLRefresh
        If FocusListMade() Then mfrmFocusList.ReloadLists()
    End Sub

    Public Sub FLSetFocus() Implements IOTProcessCallback.FLSetFocus
        If FocusListMade() AndAlso mfrmFocusList.Visible Then mfrmFocusList.Activate()
    End Sub

    Public Sub FLMove(ByVal fLeft As Single, ByVal fTop As Single)
        FocusList().Location = New System.Drawing.Point(CInt(fLeft), CInt(fTop))
    End Sub

    Public Sub frmFocusListDataChanged() Implements IOTProcessCallback.frmFocusListDataChanged
        If FocusListMade() Then mfrmFocusList.ReloadSymbols()
    End Sub

    Public Sub frmFocusListDateOfSignals(ByVal dDate As Date) Implements IOTProcessCallback.frmFocusListDateOfSignals
        FocusList().SetDateOfSignals(dDate)
    End Sub

    ''' <summary>A chart of the symbol closed. The focus list holds no data reference of its own, so its row is only shown again.</summary>
    Public Sub frmFocusListFreeObjectReference(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchangeName As String, ByVal nSymbolType As enuSymbolType) Implements IOTProcessCallback.frmFocusListFreeObjectReference
        If FocusListMade() Then mfrmFocusList.RefreshRow(sSymbol)
    End Sub

    Public Sub frmFocusListRefreshRow(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nType As enuSymbolType) Implements IOTProcessCallback.frmFocusListRefreshRow
        If FocusListMade() Then mfrmFocusList.RefreshRow(sSymbol)
    End Sub

    Public Sub frmFocusListApplyChartOptions() Implements IOTProcessCallback.frmFocusListApplyChartOptions
        If FocusListMade() Then mfrmFocusList.Refresh()
    End Sub

    Public Sub frmFocusListUpdateSymbolFilter(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nType As enuSymbolType) Implements IOTProcessCallback.frmFocusListUpdateSymbolFilter
        If FocusListMade() Then mfrmFocusList.RefreshRow(sSymbol)
    End Sub

    ''' <summary>Keys a chart left unused: Down/Page Down charts the next symbol of the focus list, Up/Page Up the one before.</summary>
    Public Sub frmFocusListCheckKeyDown(ByVal nKeyCode As Integer, ByVal nShift As Integer) Implements IOTProcessCallback.frmFocusListCheckKeyDown
        If Not FocusListMade() Then Exit Sub
        Select Case CType(nKeyCode, System.Windows.Forms.Keys)
            Case System.Windows.Forms.Keys.Down, System.Windows.Forms.Keys.PageDown
                mfrmFocusList.MoveSelection(1)
            Case System.Windows.Forms.Keys.Up, System.Windows.Forms.Keys.PageUp
                mfrmFocusList.MoveSelection(-1)
        End Select
    End Sub

    ''' <summary>
    ''' True when sSymbol is in the list sListID (by default My Symbols); with bAdd a missing symbol is added to it.
    ''' </summary>
    Public Function frmFocusListSymbolExists(ByVal sSymbol As String, ByVal bAdd As Boolean, ByVal sListID As String) As Boolean Implements IOTProcessCallback.frmFocusListSymbolExists
        Dim oList As CSymbolList = StaticList(sListID)
        If oList Is Nothing Then Return False
        If oList.StaticSymbols.Contains(sSymbol) Then Return True
        If Not bAdd OrElse Not DordaZa.modMain.goSymbolListManager.AddStaticSymbol(oList, New String() {sSymbol}) Then Return False
        Call FLRefresh()
        Return True
    End Function

    ''' <summary>The static list sListID; "" is the list shown in the focus list when static, else My Symbols. My Symbols is stored in the profile on first use.</summary>
    Private Function StaticList(ByVal sListID As String) As CSymbolList
        Dim oManager As CSymbolListManager = DordaZa.modMain.goSymbolListManager
        Dim oList As CSymbolList
        If oManager Is Nothing OrElse Not oManager.IsInitialized OrElse goGlobals.gdbProfile Is Nothing Then Return Nothing
        If Len(sListID) > 0 Then
            oList = oManager.FindListByID(sListID)
            If oList Is Nothing OrElse Not oList.IsStatic Then Return Nothing
        ElseIf FocusListMade() AndAlso Not mfrmFocusList.SelectedList Is Nothing AndAlso mfrmFocusList.SelectedList.IsStatic Then
            oList = mfrmFocusList.SelectedList
        Else
            oList = oManager.GetMySymbolsFolder().Lists(0)
        End If
        If oList.ListID = CSymbolListManager.MYSYMBOLS_LIST_ID AndAlso (Not DAOTableExists(goGlobals.gdbProfile, "Lists") OrElse goGlobals.gdbProfile.OpenRecordset("SELECT [ListID] FROM [Lists] WHERE [ListID] = " & CSymbolListManager.MYSYMBOLS_LIST_ID).EOF) Then
            If Not oManager.AddListToDB(oList) Then Return Nothing
        End If
        Return oList
    End Function

    ''' <summary>Asks the user for a symbol and adds it to the focus list's list; a symbol already there is refused.</summary>
    Public Function AddNewSymbol(ByVal nSymbolType As enuSymbolType, ByRef sSymbol As String, ByRef sCountry As String, ByRef sExchange As String) As Boolean Implements IOTProcessCallback.AddNewSymbol
        Dim oList As CSymbolList = StaticList("")
        If oList Is Nothing Then
            MsgBox(TL("Open a profile to add symbols."), MsgBoxStyle.Exclamation)
            Return False
        End If
        If Len(sSymbol) = 0 Then sSymbol = UCase(Trim(InputBox(TL("Symbol to add to %1:", oList.ListName), TL("Add Symbol"))))
        If Len(sSymbol) = 0 Then Return False
        If frmFocusListSymbolExists(sSymbol, False, oList.ListID) Then
            MsgBox(TL("The symbol %1 is already in %2.", sSymbol, oList.ListName), MsgBoxStyle.Exclamation, TL("Add Symbol"))
            Return False
        End If
        Return frmFocusListSymbolExists(sSymbol, True, oList.ListID)
    End Function

    ''' <summary>
    ''' Adds the symbols of a list file (a profile's FocusList table) to the list sListID, to My Symbols, or (slCustom
    ''' and no list) to a new list of the profile named after the file.
    ''' </summary>
    Public Function ImportSymbols(ByVal sPath As String, ByVal nImportList As enuScanList, ByVal sListID As String) As Boolean Implements IOTProcessCallback.ImportSymbols
        Dim oManager As CSymbolListManager = DordaZa.modMain.goSymbolListManager
        Dim oList As CSymbolList
        Dim oSource As dao.Database
        Dim oRS As dao.Recordset
        Dim asSymbols As New List(Of String)

        oSource = goDBEngine.OpenDatabase(sPath, False, True)
        Try
            If Not DAOTableExists(oSource, "FocusList") Then Return False
            oRS = oSource.OpenRecordset("SELECT [Symbol] FROM [FocusList]", dao.RecordsetTypeEnum.dbOpenSnapshot)
            Do While Not oRS.EOF
                If Not asSymbols.Contains(UCase(CStr(oRS.Fields("Symbol").Value))) Then asSymbols.Add(UCase(CStr(oRS.Fields("Symbol").Value)))
                oRS.MoveNext()
            Loop
            oRS.Close()
        Finally
            oSource.Close()
        End Try

        If oManager Is Nothing OrElse Not oManager.IsInitialized OrElse goGlobals.gdbProfile Is Nothing Then Return False
        If Len(sListID) = 0 AndAlso nImportList = enuScanList.slCustom Then
            oList = oManager.AddSymbolList(oManager.GetMySymbolsFolder(), enuListType.enuStaticSymbolList, "")
            If oList Is Nothing Then Return False
            oManager.RenameList(oList, oManager.FindNewListName(System.IO.Path.GetFileNameWithoutExtension(sPath), False))
        Else
            oList = StaticList(If(nImportList = enuScanList.enuScanListMySymbols, CSymbolListManager.MYSYMBOLS_LIST_ID, sListID))
            If oList Is Nothing Then Return False
        End If
        asSymbols.RemoveAll(Function(s As String) oList.StaticSymbols.Contains(s))
        If asSymbols.Count > 0 AndAlso Not oManager.AddStaticSymbol(oList, asSymbols.ToArray()) Then Return False
        Call FLRefresh()
        Return True
    End Function

    ''' <summary>File > Import > Symbol List > Browse: every list (*.otp) of the other installation's Profiles folder becomes a list of the profile.</summary>
    Public Sub ImportSymbolListByPath(ByVal sPath As String, ByVal bOT As Boolean) Implements IOTProcessCallback.ImportSymbolListByPath
        Dim sFolder As String = sPath.Replace("\"c, System.IO.Path.DirectorySeparatorChar)
        Dim nImported As Integer
        If goGlobals.gdbProfile Is Nothing Then
            MsgBox(TL("Open a profile to import symbol lists into."), MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        If System.IO.Directory.Exists(sFolder) Then
            For Each sFile As String In System.IO.Directory.GetFiles(sFolder, "*" & PROFILE_EXTENSION)
                If ValidProfileToImport(sFile, False) AndAlso ImportSymbols(sFile, enuScanList.slCustom, "") Then nImported += 1
            Next sFile
        End If
        If nImported = 0 Then MsgBox(TL("No symbol lists were found in %1.", sPath), MsgBoxStyle.Exclamation, TL("Import"))
    End Sub

    ''' <summary>A custom group of the symbol lists, or a symbol whose class is a group.</summary>
    Public Function IsGroupSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByRef nSymbolClass As enuSymbolClass, ByRef sCorrSymbol As String) As Boolean Implements IOTProcessCallback.IsGroupSymbol
        Dim tInfo As modNSDataStorage.TypeHistoryInfo
        Dim bGroup As Boolean = nSymbolType = enuSymbolType.onctGroup OrElse nSymbolType = enuSymbolType.onctWatchGroup
        If Not DordaZa.modMain.goGroupsManager Is Nothing AndAlso DordaZa.modMain.goGroupsManager.GroupExists(sSymbol) Then bGroup = True
        If Not bGroup AndAlso Not modDataGlobal.goDBCD Is Nothing AndAlso modDataGlobal.goDBCD.GetSymbolInfo(sCountry, sSymbol, tInfo) Then bGroup = (tInfo.tSymbol.nClass And enuSymbolClass.enuGroup) <> 0
        nSymbolClass = If(bGroup, enuSymbolClass.enuGroup, enuSymbolClass.Normal)
        sCorrSymbol = ""
        Return bGroup
    End Function

    ''' <summary>For a chart of a custom group the focus list shows the group's members.</summary>
    Public Sub ToggleGroup(ByVal oChart As INSChart) Implements IOTProcessCallback.ToggleGroup
        Dim oForm As frmChart = ChartForm(oChart)
        If oForm Is Nothing OrElse DordaZa.modMain.goGroupsManager Is Nothing OrElse Not DordaZa.modMain.goGroupsManager.GroupExists(oForm.Symbol) Then Exit Sub
        FLVisible = True
        mfrmFocusList.ShowList(oForm.Symbol)
    End Sub

End Class

''' <summary>
''' The data library (DordaZa CNSDataLib) that the focus list's symbol lists and its scans control work through, and its start.
''' </summary>
Friend Module modFocusList

    Friend goNSDataLib As CNSDataLib

    ''' <summary>
    ''' Starts the data library and the OmniScan symbol lists over its OmniData folder (the lists database made on a
    ''' first start); a profile opened later gets its lists through the manager's InitializeProfile.
    ''' </summary>
    Public Sub StartSymbolLists()
        ' The library's licence flags: no one authorizes them here, so the licensed parts (Group Trader) stay off.
        Dim oSecurity As New DordaZa.CSecurity
        oSecurity.Initialize()
        goNSDataLib = New CNSDataLib
        goNSDataLib.Initialize(New OTProcess2008.CDPMgr, New OTIndi2008.CIndicatorLib, oSecurity, IntPtr.Zero)
        CSymbolListManager.CreateSystemListsDatabase(CFileDatabase.GetSymbolsDatabaseName(DordaZa.modMain.gsRootPath, "US", enuSymbolType.enuStock, False))
        modDataGlobal.TerminateDataGlobals()
        modDataGlobal.gsCountry = "US"
        modDataGlobal.gnSymbolType = enuSymbolType.enuStock
        modDataGlobal.InitializeDataGlobals(False)
        modDataGlobal.InitializeOmniScans(enuSymbolType.enuStock, True, True, False)
    End Sub

End Module
