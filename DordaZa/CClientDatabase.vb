Option Strict Off
Option Explicit On

Imports System.IO
Imports AlbeTix
Imports OTUtility2008

''' <summary>
''' One list's symbols database, &lt;root&gt;\&lt;Country&gt;\&lt;List&gt;.OTD, reached through DAO:
''' the Symbols table (symbol info and history info), the FileRequests and CorruptedRecords
''' tables, and the Settings table (through CIni) with the database dates and the entitlements.
''' </summary>
Public Class CClientDatabase

    Private Const SYMBOLS_TABLE As String = "Symbols"
    Private Const FILEREQUESTS_TABLE As String = "FileRequests"
    Private Const CORRUPTED_TABLE As String = "CorruptedRecords"
    Private Const SETTINGS_TABLE As String = "Settings"
    Private Const DATABASE_SECTION As String = "Database"
    Private Const ENTITLEMENTS_SECTION As String = "Entitlements"
    ''' <summary>
    ''' Marks a date never stored. LoadDate passes it as the default, FieldDate returns it for Null,
    ''' and SetHistoryInfo keeps the stored start date when given this date or an earlier one.
    ''' </summary>
    Private Shared ReadOnly NO_DATE As Date = #1/1/1900#

    Private msDBName As String
    Private msCountry As String
    Private mnType As enuSymbolType
    ''' <summary>
    ''' Open only between OpenObjects and ReleaseObjects; the query methods use it, so calling them
    ''' after Terminate or during a compact throws NullReferenceException.
    ''' </summary>
    Private moDB As dao.Database
    Private moSettings As CIni
    ''' <summary>
    ''' Only InFundsGroup reads it, to split fund lists by the first letter of the symbol.
    ''' </summary>
    Private mnFundsGroups As enuFundsGroups

    ''' <summary>
    ''' The constructor opens the database and its settings at once, so a new object is ready for
    ''' queries. msCountry is the fallback country for SetSymbolInfo.
    ''' </summary>
    Public Sub New(ByVal sDBName As String, ByVal sCountry As String, ByVal nType As enuSymbolType)
        msDBName = sDBName
        msCountry = sCountry
        mnType = nType
        OpenObjects()
    End Sub

    Public Sub Terminate()
        ReleaseObjects()
    End Sub

    ''' <summary>
    ''' Opens the database and its settings; ReleaseObjects closes both (e.g. around a compact).
    ''' </summary>
    Public Sub OpenObjects()
        ' Each object is opened only when it is Nothing, so a second call leaves the open ones as
        ' they are. The settings are initialized with the same database file and the Settings
        ' table.
        If moDB Is Nothing Then moDB = goDBEngine.OpenDatabase(msDBName, False)
        If moSettings Is Nothing Then
            moSettings = New CIni
            moSettings.Initialize(msDBName, SETTINGS_TABLE)
        End If
    End Sub

    Public Sub ReleaseObjects()
        ' Both are set to Nothing after closing, so OpenObjects reopens them and a second
        ' ReleaseObjects does nothing.
        If Not moSettings Is Nothing Then
            moSettings.Dispose()
            moSettings = Nothing
        End If
        If Not moDB Is Nothing Then
            moDB.Close()
            moDB = Nothing
        End If
    End Sub

    Public Sub CompactDatabase()
        ' For a database "Stocks.OTD" the compacted copy is "Stocks.OTD.compact", next to it.
        Dim sTemp As String = msDBName & ".compact"
        ' Jet compacts only a closed database, so the settings and the database are released
        ' first. If a step below throws, they stay closed until OpenObjects runs.
        ReleaseObjects()
        ' DAO's CompactDatabase refuses an existing destination file, so a leftover copy from an
        ' earlier run is removed.
        If File.Exists(sTemp) Then File.Delete(sTemp)
        goDBEngine.CompactDatabase(msDBName, sTemp)
        ' The compacted copy overwrites the original; then the temporary file is removed and the
        ' objects are reopened on the new file.
        File.Copy(sTemp, msDBName, True)
        File.Delete(sTemp)
        OpenObjects()
    End Sub

    ''' <summary>
    ''' Symbol info is read from the table on every call, so there is no copy to reload.
    ''' </summary>
    Public Sub Refresh()
    End Sub

    Public ReadOnly Property Settings() As CIni
        Get
            ' Nothing between ReleaseObjects and the next OpenObjects.
            Return moSettings
        End Get
    End Property

    Public ReadOnly Property DatabaseName() As String
        Get
            Return msDBName
        End Get
    End Property

    Friend Property FundsGroups() As enuFundsGroups
        Get
            Return mnFundsGroups
        End Get
        Set(ByVal Value As enuFundsGroups)
            mnFundsGroups = Value
        End Set
    End Property

#Region " Dates and entitlements "

    Private Function LoadDate(ByVal sItem As String) As Date
        ' Items are read from the Database section of the Settings table, with NO_DATE given to
        ' LoadData as the default value.
        Return moSettings.LoadData(DATABASE_SECTION, sItem, NO_DATE)
    End Function

    Private Sub SaveDate(ByVal sItem As String, ByVal dDate As Date)
        moSettings.SaveData(DATABASE_SECTION, sItem, dDate)
    End Sub

    ''' <summary>
    ''' Each date property reads or writes the Settings table on every access; nothing is cached in
    ''' this object.
    ''' </summary>
    Public Property LastCompleteDate() As Date
        Get
            Return LoadDate("LastCompleteDate")
        End Get
        Set(ByVal Value As Date)
            SaveDate("LastCompleteDate", Value)
        End Set
    End Property

    Public Property LastUpdatedDate() As Date
        Get
            Return LoadDate("LastUpdatedDate")
        End Get
        Set(ByVal Value As Date)
            SaveDate("LastUpdatedDate", Value)
        End Set
    End Property

    Public Property LastHistDate() As Date
        Get
            Return LoadDate("LastHistDate")
        End Get
        Set(ByVal Value As Date)
            SaveDate("LastHistDate", Value)
        End Set
    End Property

    Public Property FundamentalsDate() As Date
        Get
            Return LoadDate("FundamentalsDate")
        End Get
        Set(ByVal Value As Date)
            SaveDate("FundamentalsDate", Value)
        End Set
    End Property

    Public Property LastOmniScanEntitledDate() As Date
        Get
            Return LoadDate("LastOmniScanEntitledDate")
        End Get
        Set(ByVal Value As Date)
            SaveDate("LastOmniScanEntitledDate", Value)
        End Set
    End Property

    ''' <summary>
    ''' The product's entitlement as the download server last granted it; none stored is not
    ''' entitled.
    ''' </summary>
    Public Property IsEntitledForOmniScan(ByVal sProduct As String) As Boolean
        Get
            Return moSettings.LoadData(ENTITLEMENTS_SECTION, sProduct, False)
        End Get
        Set(ByVal Value As Boolean)
            moSettings.SaveData(ENTITLEMENTS_SECTION, sProduct, Value)
        End Set
    End Property

#End Region

#Region " Symbols "

    ''' <summary>
    ''' A temporary query with its values passed as parameters: each "[parN]" of sSQL takes
    ''' aoValues(N), declared by its .NET type.
    ''' </summary>
    Private Function CreateQuery(ByVal sSQL As String, ByVal ParamArray aoValues() As Object) As dao.QueryDef
        ' Builds a PARAMETERS clause from the values' types. For ("... Where [FileType] = [par0]",
        ' 3) the text becomes "PARAMETERS [par0] Long; ... Where [FileType] = [par0]". Integer
        ' maps to Long, Date to DateTime, and anything else, Short and Double included, to Text.
        Dim sParams As String = ""
        Dim i As Integer
        For i = 0 To aoValues.Length - 1
            If sParams.Length > 0 Then sParams &= ", "
            If TypeOf aoValues(i) Is Integer Then
                sParams &= "[par" & i & "] Long"
            ElseIf TypeOf aoValues(i) Is Date Then
                sParams &= "[par" & i & "] DateTime"
            Else
                sParams &= "[par" & i & "] Text"
            End If
        Next i
        ' With no values the SQL is used unchanged, as ReadFileRequests does for the unfiltered
        ' list.
        If sParams.Length > 0 Then sSQL = "PARAMETERS " & sParams & "; " & sSQL
        ' An empty name makes a temporary QueryDef that is not saved in the database.
        Dim oQD As dao.QueryDef = moDB.CreateQueryDef("", sSQL)
        For i = 0 To aoValues.Length - 1
            ' Parameters are matched by the name par plus the value's index, so the placeholders
            ' in sSQL must follow the same numbering.
            oQD.Parameters("par" & i).Value = aoValues(i)
        Next i
        Return oQD
    End Function

    Private Function OpenSymbol(ByVal sSelect As String, ByVal sSymbol As String, ByVal nType As dao.RecordsetTypeEnum) As dao.Recordset
        ' sSelect must end before any Where, since the symbol condition is appended here. The
        ' symbol is passed as a parameter, not put into the SQL text.
        Return CreateQuery(sSelect & " Where [Symbol] = [par0]", sSymbol).OpenRecordset(nType)
    End Function

    Public Function Contains(ByVal sSymbol As String) As Boolean
        Dim oRS As dao.Recordset = OpenSymbol("Select [Symbol] From [" & SYMBOLS_TABLE & "]", sSymbol, dao.RecordsetTypeEnum.dbOpenForwardOnly)
        ' Only the Symbol column of a forward-only recordset is read, which is just enough to test
        ' for a row.
        Contains = Not oRS.EOF
        oRS.Close()
    End Function

    Private Shared Function FieldString(ByVal oRS As dao.Recordset, ByVal sField As String) As String
        Dim oValue As Object = oRS.Fields(sField).Value
        ' Null and Nothing read as an empty string, so ReadInfo never sees DBNull.
        If oValue Is Nothing OrElse IsDBNull(oValue) Then Return ""
        Return CStr(oValue)
    End Function

    ''' <summary>
    ''' Numeric columns, integer ones included, go through this function: Null reads as 0, and the
    ''' value is converted to Single before callers apply CInt.
    ''' </summary>
    Private Shared Function FieldSingle(ByVal oRS As dao.Recordset, ByVal sField As String) As Single
        Dim oValue As Object = oRS.Fields(sField).Value
        If oValue Is Nothing OrElse IsDBNull(oValue) Then Return 0
        Return CSng(oValue)
    End Function

    Private Shared Function FieldDate(ByVal oRS As dao.Recordset, ByVal sField As String) As Date
        Dim oValue As Object = oRS.Fields(sField).Value
        If oValue Is Nothing OrElse IsDBNull(oValue) Then Return NO_DATE
        Return CDate(oValue)
    End Function

    ''' <summary>
    ''' Maps one Symbols row onto TypeHistoryInfo. Sector, group and subgroup are stored both in the
    ''' info and in its tSymbol, so either view carries them.
    ''' </summary>
    Private Function ReadInfo(ByVal oRS As dao.Recordset) As TypeHistoryInfo
        Dim tInfo As TypeHistoryInfo
        tInfo.tSymbol.sSymbol = FieldString(oRS, "Symbol")
        tInfo.tSymbol.sName = FieldString(oRS, "Name")
        tInfo.tSymbol.sCountry = FieldString(oRS, "Country")
        tInfo.tSymbol.sExchange = FieldString(oRS, "Exchange")
        ' The Type column goes through Single and CInt, so a Null type becomes enum value 0.
        tInfo.tSymbol.nType = CType(CInt(FieldSingle(oRS, "Type")), enuSymbolType)
        tInfo.sSector = FieldString(oRS, "Sector")
        tInfo.sGroup = FieldString(oRS, "Group")
        tInfo.sSubGroup = FieldString(oRS, "SubGroup")
        tInfo.tSymbol.sSector = tInfo.sSector
        tInfo.tSymbol.sGroup = tInfo.sGroup
        tInfo.tSymbol.sSubGroup = tInfo.sSubGroup
        tInfo.sFile = FieldString(oRS, "File")
        tInfo.nNumBars = CInt(FieldSingle(oRS, "NumBars"))
        tInfo.dStartDate = FieldDate(oRS, "StartDate")
        tInfo.dEndDate = FieldDate(oRS, "EndDate")
        tInfo.tLastBar.fOpen = FieldSingle(oRS, "LastOpen")
        tInfo.tLastBar.fHigh = FieldSingle(oRS, "LastHigh")
        tInfo.tLastBar.fLow = FieldSingle(oRS, "LastLow")
        tInfo.tLastBar.fClose = FieldSingle(oRS, "LastClose")
        tInfo.tLastBar.fVolume = FieldSingle(oRS, "LastVolume")
        tInfo.fPrevClose = FieldSingle(oRS, "PrevClose")
        Return tInfo
    End Function

    Public Function GetSymbolInfo(ByVal sSymbol As String, ByRef tInfo As TypeHistoryInfo) As Boolean
        Dim oRS As dao.Recordset = OpenSymbol("Select * From [" & SYMBOLS_TABLE & "]", sSymbol, dao.RecordsetTypeEnum.dbOpenForwardOnly)
        Try
            ' Try/Finally closes the recordset both on the early False return and on the success
            ' path.
            If oRS.EOF Then Return False
            tInfo = ReadInfo(oRS)
            Return True
        Finally
            oRS.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes the symbol fields of tInfo (name, exchange, type, sector, group, subgroup), adding the
    ''' symbol as active when it is new.
    ''' </summary>
    Public Sub SetSymbolInfo(ByVal sSymbol As String, ByVal tInfo As TypeHistoryInfo, ByVal bRefresh As Boolean)
        ' A dynaset recordset is opened because rows are added or edited through it; forward-only
        ' recordsets cannot be updated.
        Dim oRS As dao.Recordset = OpenSymbol("Select * From [" & SYMBOLS_TABLE & "]", sSymbol, dao.RecordsetTypeEnum.dbOpenDynaset)
        If oRS.EOF Then
            oRS.AddNew()
            oRS.Fields("Symbol").Value = sSymbol
            ' New symbols start with status A, which ActiveWhere's active filter selects; an
            ' existing row's status is not touched.
            oRS.Fields("Status").Value = "A"
        Else
            oRS.Edit()
        End If
        oRS.Fields("Name").Value = tInfo.tSymbol.sName
        ' An empty country in tInfo falls back to the list's country given to the constructor.
        oRS.Fields("Country").Value = IIf(String.IsNullOrEmpty(tInfo.tSymbol.sCountry), msCountry, tInfo.tSymbol.sCountry)
        oRS.Fields("Exchange").Value = tInfo.tSymbol.sExchange
        oRS.Fields("Type").Value = CInt(tInfo.tSymbol.nType)
        oRS.Fields("Sector").Value = tInfo.sSector
        oRS.Fields("Group").Value = tInfo.sGroup
        oRS.Fields("SubGroup").Value = tInfo.sSubGroup
        oRS.Update()
        oRS.Close()
    End Sub

    ''' <summary>
    ''' Only the first nNumSymbols entries of both arrays are written, in order, with asSymbols(i)
    ''' paired with atInfo(i).
    ''' </summary>
    Public Sub SetSymbolInfo(ByVal asSymbols() As String, ByVal nNumSymbols As Integer, ByVal atInfo() As TypeHistoryInfo)
        For i As Integer = 0 To nNumSymbols - 1
            SetSymbolInfo(asSymbols(i), atInfo(i), False)
        Next i
    End Sub

    ''' <summary>
    ''' Writes the history fields of tInfo for a symbol of the table. A start date of 1/1/1900
    ''' keeps the stored one. False when the symbol is not in the table.
    ''' </summary>
    Public Function SetHistoryInfo(ByVal sSymbol As String, ByVal tInfo As TypeHistoryInfo, ByVal bRefresh As Boolean) As Boolean
        Dim oRS As dao.Recordset = OpenSymbol("Select * From [" & SYMBOLS_TABLE & "]", sSymbol, dao.RecordsetTypeEnum.dbOpenDynaset)
        Try
            ' Unlike SetSymbolInfo, this never adds a row.
            If oRS.EOF Then Return False
            oRS.Edit()
            ' A Nothing file name, a bar count of 0 or less, and a start date not after 1/1/1900
            ' keep the stored values. The end date, the last bar and the previous close are always
            ' overwritten.
            If tInfo.sFile IsNot Nothing Then oRS.Fields("File").Value = tInfo.sFile
            If tInfo.nNumBars > 0 Then oRS.Fields("NumBars").Value = tInfo.nNumBars
            If tInfo.dStartDate > NO_DATE Then oRS.Fields("StartDate").Value = tInfo.dStartDate
            oRS.Fields("EndDate").Value = tInfo.dEndDate
            oRS.Fields("LastOpen").Value = tInfo.tLastBar.fOpen
            oRS.Fields("LastHigh").Value = tInfo.tLastBar.fHigh
            oRS.Fields("LastLow").Value = tInfo.tLastBar.fLow
            oRS.Fields("LastClose").Value = tInfo.tLastBar.fClose
            oRS.Fields("LastVolume").Value = tInfo.tLastBar.fVolume
            oRS.Fields("PrevClose").Value = tInfo.fPrevClose
            oRS.Update()
            Return True
        Finally
            oRS.Close()
        End Try
    End Function

    Public Sub SetHistoryInfo(ByVal asSymbols() As String, ByVal nNumSymbols As Integer, ByVal atInfo() As TypeHistoryInfo)
        For i As Integer = 0 To nNumSymbols - 1
            SetHistoryInfo(asSymbols(i), atInfo(i), False)
        Next i
    End Sub

    ''' <summary>
    ''' A symbol that is not in the table is ignored without notice.
    ''' </summary>
    Public Sub SetHistoryStartDate(ByVal sSymbol As String, ByVal dStartDate As Date, ByVal bRefresh As Boolean)
        Dim oRS As dao.Recordset = OpenSymbol("Select * From [" & SYMBOLS_TABLE & "]", sSymbol, dao.RecordsetTypeEnum.dbOpenDynaset)
        If Not oRS.EOF Then
            oRS.Edit()
            oRS.Fields("StartDate").Value = dStartDate
            oRS.Update()
        End If
        oRS.Close()
    End Sub

    Public Sub DeleteSymbol(ByVal tSymbol As TypeSymbol)
        ' Only the Symbols row is deleted; the symbol's file requests and corrupted records stay.
        CreateQuery("Delete From [" & SYMBOLS_TABLE & "] Where [Symbol] = [par0]", tSymbol.sSymbol).Execute()
    End Sub

    Private Function InFundsGroup(ByVal sSymbol As String) As Boolean
        ' All, or an empty symbol, always passes. Otherwise a symbol whose upper-cased first
        ' letter is L or earlier belongs to AL. With the group set to AL, "msft" gives 'M' > 'L'
        ' and is left out, while with any other group it is kept. Digits sort before 'L' and count
        ' as AL.
        If mnFundsGroups = enuFundsGroups.All OrElse String.IsNullOrEmpty(sSymbol) Then Return True
        Dim bAL As Boolean = (Char.ToUpper(sSymbol.Chars(0)) <= "L"c)
        Return bAL = (mnFundsGroups = enuFundsGroups.AL)
    End Function

    ''' <summary>
    ''' Combines the caller's filter with the active condition: ("[Type] = 1", True) gives " Where
    ''' ([Type] = 1) AND ([Status] = 'A')". With no filter and bActiveOnly False it returns an empty
    ''' string. sFilter goes into the SQL text as it is.
    ''' </summary>
    Private Function ActiveWhere(ByVal sFilter As String, ByVal bActiveOnly As Boolean) As String
        Dim sWhere As String = ""
        If Not String.IsNullOrEmpty(sFilter) Then sWhere = "(" & sFilter & ")"
        If bActiveOnly Then sWhere = CStr(IIf(sWhere.Length > 0, sWhere & " AND ", "")) & "([Status] = 'A')"
        If sWhere.Length > 0 Then sWhere = " Where " & sWhere
        Return sWhere
    End Function

    ''' <summary>
    ''' The active symbols of the list (funds limited to the funds group), ordered by symbol.
    ''' </summary>
    Public Sub GetSymbolList(ByVal nType As enuSymbolType, ByRef atSymbols() As TypeHistoryInfo, ByRef nNumSymbols As Integer)
        Dim oList As New List(Of TypeHistoryInfo)
        Dim tInfo As TypeHistoryInfo
        ' The SQL selects every active row of the table, whatever nType is; nType only turns on
        ' the funds-group filter below.
        Dim oRS As dao.Recordset = moDB.OpenRecordset("Select * From [" & SYMBOLS_TABLE & "]" & ActiveWhere("", True) & " Order By [Symbol]", dao.RecordsetTypeEnum.dbOpenForwardOnly)
        Do While Not oRS.EOF
            tInfo = ReadInfo(oRS)
            If nType <> enuSymbolType.enuFunds OrElse InFundsGroup(tInfo.tSymbol.sSymbol) Then oList.Add(tInfo)
            oRS.MoveNext()
        Loop
        oRS.Close()
        ' The ByRef outputs are replaced; with no rows, atSymbols is an empty array and the count
        ' is 0.
        atSymbols = oList.ToArray()
        nNumSymbols = oList.Count
    End Sub

    Public Sub GetSymbolList(ByVal sFilter As String, ByVal bActiveOnly As Boolean, ByRef atSymbols() As TypeSymbol, ByRef nNumSymbols As Integer)
        Dim atInfo() As TypeHistoryInfo = Nothing
        GetHistoryInfoSQL(sFilter, bActiveOnly, atInfo, nNumSymbols)
        ' With 0 symbols the upper bound is -1, which gives an empty array.
        ReDim atSymbols(nNumSymbols - 1)
        For i As Integer = 0 To nNumSymbols - 1
            atSymbols(i) = atInfo(i).tSymbol
        Next i
    End Sub

    Public Sub GetHistoryInfoSQL(ByVal sFilter As String, ByVal bActiveOnly As Boolean, ByRef atSymbols() As TypeHistoryInfo, ByRef nNumSymbols As Integer)
        Dim oList As New List(Of TypeHistoryInfo)
        Dim oRS As dao.Recordset = moDB.OpenRecordset("Select * From [" & SYMBOLS_TABLE & "]" & ActiveWhere(sFilter, bActiveOnly) & " Order By [Symbol]", dao.RecordsetTypeEnum.dbOpenForwardOnly)
        Do While Not oRS.EOF
            oList.Add(ReadInfo(oRS))
            oRS.MoveNext()
        Loop
        oRS.Close()
        atSymbols = oList.ToArray()
        nNumSymbols = oList.Count
    End Sub

    Public Sub GetNumberOfSymbols(ByVal sFilter As String, ByVal bActiveOnly As Boolean, ByRef nNumSymbols As Integer)
        Dim oRS As dao.Recordset = moDB.OpenRecordset("Select Count(*) As [NumSymbols] From [" & SYMBOLS_TABLE & "]" & ActiveWhere(sFilter, bActiveOnly), dao.RecordsetTypeEnum.dbOpenForwardOnly)
        ' A Count query always yields one row, so the field is read without an EOF test.
        nNumSymbols = CInt(oRS.Fields("NumSymbols").Value)
        oRS.Close()
    End Sub

    ''' <summary>
    ''' A numeric field of the symbol's row (fundamentals and history columns). False when the
    ''' symbol is missing or the value is empty.
    ''' </summary>
    Public Function GetFieldDouble(ByVal tSymbol As TypeSymbol, ByVal sField As String, ByRef dValue As Double) As Boolean
        ' Closing brackets are removed from the field name so it cannot end the bracketed name
        ' early.
        Dim oRS As dao.Recordset = OpenSymbol("Select [" & sField.Replace("]", "") & "] From [" & SYMBOLS_TABLE & "]", tSymbol.sSymbol, dao.RecordsetTypeEnum.dbOpenForwardOnly)
        Try
            If oRS.EOF Then Return False
            ' Fields(0) is the one selected column. Null or a missing symbol returns False and
            ' leaves dValue unchanged.
            Dim oValue As Object = oRS.Fields(0).Value
            If oValue Is Nothing OrElse IsDBNull(oValue) Then Return False
            dValue = CDbl(oValue)
            Return True
        Finally
            oRS.Close()
        End Try
    End Function

    ''' <summary>
    ''' The rows of a query as a data reader.
    ''' </summary>
    Public Function GetDataReaderEx(ByVal sSQL As String) As IDataReader
        ' All rows are copied into a DataTable, with every column typed Object, before the
        ' recordset is closed. The returned reader therefore stays usable after DAO is done, and
        ' it holds the whole result in memory.
        Dim oTable As New DataTable
        Dim oRS As dao.Recordset = moDB.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenForwardOnly)
        Dim i As Integer
        For i = 0 To oRS.Fields.Count - 1
            oTable.Columns.Add(oRS.Fields(i).Name, GetType(Object))
        Next i
        Do While Not oRS.EOF
            Dim aoRow(oRS.Fields.Count - 1) As Object
            For i = 0 To oRS.Fields.Count - 1
                aoRow(i) = oRS.Fields(i).Value
            Next i
            oTable.Rows.Add(aoRow)
            oRS.MoveNext()
        Loop
        oRS.Close()
        Return oTable.CreateDataReader()
    End Function

    ''' <summary>
    ''' The four Update*Info methods all go through UpdateTableInfo; they differ only in the table
    ''' and ID column that callers pass.
    ''' </summary>
    Public Sub UpdateListsInfo(ByVal sInfoFile As String, ByVal sTable As String, ByVal sIDMember As String)
        UpdateTableInfo(sInfoFile, sTable, sIDMember)
    End Sub

    Public Sub UpdateIndustryGroupInfo(ByVal sInfoFile As String, ByVal sTable As String, ByVal sIDMember As String)
        UpdateTableInfo(sInfoFile, sTable, sIDMember)
    End Sub

    Public Sub UpdateFoldersInfo(ByVal sInfoFile As String, ByVal sTable As String, ByVal sIDMember As String)
        UpdateTableInfo(sInfoFile, sTable, sIDMember)
    End Sub

    Public Sub UpdateFundamentalCriteriaInfo(ByVal sInfoFile As String, ByVal sTable As String, ByVal sIDMember As String)
        UpdateTableInfo(sInfoFile, sTable, sIDMember)
    End Sub

    ''' <summary>
    ''' Reads a fundamentals text file as CFileDatabase writes it (a header line: version, then the
    ''' column names; then one tab-separated line per row) into sTable: the row with the same
    ''' sIDMember is updated, a new one added. Columns the table lacks are skipped; an empty value
    ''' is Null.
    ''' </summary>
    Private Sub UpdateTableInfo(ByVal sInfoFile As String, ByVal sTable As String, ByVal sIDMember As String)
        Dim asLines() As String = File.ReadAllLines(sInfoFile)
        Dim asColumns() As String
        Dim asValues() As String
        Dim nID As Integer = -1
        Dim oRS As dao.Recordset
        Dim oField As dao.Field
        Dim nCol As Integer
        Dim colFields As New List(Of String)

        ' An empty file, or a header without sIDMember after its first field, changes nothing.
        If asLines.Length = 0 Then Exit Sub
        asColumns = asLines(0).Split(ControlChars.Tab)
        For nCol = 1 To asColumns.Length - 1
            ' Column names match without regard to case; with duplicates, the last one wins.
            If asColumns(nCol).Equals(sIDMember, StringComparison.OrdinalIgnoreCase) Then nID = nCol
        Next nCol
        If nID < 0 Then Exit Sub

        ' Reads only the field names of sTable, upper-cased, so header columns the table lacks can
        ' be skipped below.
        oRS = moDB.OpenRecordset("Select * From [" & sTable & "]", dao.RecordsetTypeEnum.dbOpenForwardOnly)
        For Each oField In oRS.Fields
            colFields.Add(oField.Name.ToUpper)
        Next oField
        oRS.Close()

        For nLine As Integer = 1 To asLines.Length - 1
            If asLines(nLine).Length = 0 Then Continue For
            ' The header's first field is the version, so value n is column n + 1.
            asValues = asLines(nLine).Split(ControlChars.Tab)
            ' Skips lines too short to hold the ID value, which sits at index nID - 1. For the
            ' header "v1<tab>Symbol<tab>PE" and sIDMember "Symbol", nID is 1, so the line
            ' "ABC<tab>12" has ID "ABC" and its PE value "12" at index 1.
            If asValues.Length < nID Then Continue For
            ' The ID value is passed as a Text parameter. An existing row with that ID is edited;
            ' otherwise a new row is added.
            oRS = CreateQuery("Select * From [" & sTable & "] Where [" & sIDMember & "] = [par0]", asValues(nID - 1)).OpenRecordset(dao.RecordsetTypeEnum.dbOpenDynaset)
            If oRS.EOF Then oRS.AddNew() Else oRS.Edit()
            ' The upper bound stops at the shorter of header and line, so extra values or a short
            ' line never index past either array.
            For nCol = 1 To Math.Min(asColumns.Length - 1, asValues.Length)
                If colFields.Contains(asColumns(nCol).ToUpper) Then
                    oField = oRS.Fields(asColumns(nCol))
                    If asValues(nCol - 1).Length = 0 Then
                        oField.Value = DBNull.Value
                    ElseIf oField.Type = dao.DataTypeEnum.dbDate Then
                        ' Date columns must hold text in the form MM/dd/yyyy HH:mm:ss. Any other
                        ' text makes ParseExact throw FormatException and stops the whole update,
                        ' with earlier lines already written.
                        oField.Value = Date.ParseExact(asValues(nCol - 1), "MM/dd/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
                    Else
                        ' Other columns are assigned the text as read.
                        oField.Value = asValues(nCol - 1)
                    End If
                End If
            Next nCol
            oRS.Update()
            oRS.Close()
        Next nLine
    End Sub

#End Region

#Region " File requests and corrupted records "

    Public Sub AddFileRequest(ByVal nFileType As enuFileType, ByVal sFileName As String, ByVal sReason As String)
        Dim oRS As dao.Recordset = moDB.OpenRecordset("Select * From [" & FILEREQUESTS_TABLE & "]", dao.RecordsetTypeEnum.dbOpenDynaset)
        oRS.AddNew()
        ' DateRecorded sets the order in which ReadFileRequests returns the requests.
        oRS.Fields("DateRecorded").Value = Now
        oRS.Fields("FileType").Value = CInt(nFileType)
        oRS.Fields("FileName").Value = sFileName
        ' Reason is trimmed to its first 255 characters.
        oRS.Fields("Reason").Value = Left(sReason, 255)
        oRS.Update()
        oRS.Close()
    End Sub

    Public Function GetFileRequests(ByRef adDateRecorded() As Date, ByRef asFileNames() As String, ByRef anFileTypes() As enuFileType, ByRef asReasons() As String) As Integer
        Return ReadFileRequests("", adDateRecorded, asFileNames, anFileTypes, asReasons)
    End Function

    Public Function GetFileRequests(ByVal nFileType As enuFileType, ByRef adDateRecorded() As Date, ByRef asFileNames() As String, ByRef asReasons() As String) As Integer
        ' A throwaway array for the file types, which all equal nFileType.
        Dim anFileTypes() As enuFileType = Nothing
        Return ReadFileRequests(" Where [FileType] = [par0]", adDateRecorded, asFileNames, anFileTypes, asReasons, CInt(nFileType))
    End Function

    Private Function ReadFileRequests(ByVal sWhere As String, ByRef adDateRecorded() As Date, ByRef asFileNames() As String, ByRef anFileTypes() As enuFileType, ByRef asReasons() As String, ByVal ParamArray aoValues() As Object) As Integer
        ' The value array goes straight into CreateQuery's ParamArray, so an empty one leaves the
        ' SQL without a PARAMETERS clause.
        Dim oRS As dao.Recordset = CreateQuery("Select * From [" & FILEREQUESTS_TABLE & "]" & sWhere & " Order By [DateRecorded]", aoValues).OpenRecordset(dao.RecordsetTypeEnum.dbOpenForwardOnly)
        Dim n As Integer = 0
        ' The four outputs are reset to empty arrays and grown together by one element per row, so
        ' index n describes the same request in each. The return value is the row count.
        ReDim adDateRecorded(-1) : ReDim asFileNames(-1) : ReDim anFileTypes(-1) : ReDim asReasons(-1)
        Do While Not oRS.EOF
            ReDim Preserve adDateRecorded(n) : ReDim Preserve asFileNames(n) : ReDim Preserve anFileTypes(n) : ReDim Preserve asReasons(n)
            adDateRecorded(n) = FieldDate(oRS, "DateRecorded")
            asFileNames(n) = FieldString(oRS, "FileName")
            anFileTypes(n) = CType(CInt(FieldSingle(oRS, "FileType")), enuFileType)
            asReasons(n) = FieldString(oRS, "Reason")
            n += 1
            oRS.MoveNext()
        Loop
        oRS.Close()
        Return n
    End Function

    Public Sub DeleteFileRequests()
        moDB.Execute("Delete From [" & FILEREQUESTS_TABLE & "]")
    End Sub

    Public Sub DeleteFileRequests(ByVal nFileType As enuFileType)
        CreateQuery("Delete From [" & FILEREQUESTS_TABLE & "] Where [FileType] = [par0]", CInt(nFileType)).Execute()
    End Sub

    ''' <summary>
    ''' Drops the history file request of the symbol.
    ''' </summary>
    Public Sub DeleteFileRequest(ByVal tSymbol As TypeSymbol)
        ' Only history requests are removed, and only those whose FileName matches, by Like, a
        ' pattern of a wildcard, a backslash and the symbol's history file name from
        ' CFileDatabase.
        CreateQuery("Delete From [" & FILEREQUESTS_TABLE & "] Where [FileType] = [par0] AND [FileName] Like [par1]", _
                    CInt(enuFileType.enuHistory), "%\" & CFileDatabase.SymbolToFile(tSymbol.sSymbol) & CFileDatabase.HISTORY_EXT).Execute()
    End Sub

    Public Sub SetSymbolCacheCorrupted(ByVal tSymbol As TypeSymbol, ByVal nCorrupted As enuCorruptedData, ByVal sDescription As String)
        ' Any earlier record of the symbol is removed first. So enuNotCorrupted just clears it,
        ' and any other value leaves one fresh record.
        DeleteSymbolCorruptedRecord(tSymbol)
        If nCorrupted = enuCorruptedData.enuNotCorrupted Then Exit Sub
        Dim oRS As dao.Recordset = moDB.OpenRecordset("Select * From [" & CORRUPTED_TABLE & "]", dao.RecordsetTypeEnum.dbOpenDynaset)
        oRS.AddNew()
        oRS.Fields("DateRecorded").Value = Now
        oRS.Fields("Symbol").Value = tSymbol.sSymbol
        oRS.Fields("Country").Value = tSymbol.sCountry
        oRS.Fields("Exchange").Value = tSymbol.sExchange
        oRS.Fields("Type").Value = CInt(tSymbol.nType)
        oRS.Fields("Corrupted").Value = CInt(nCorrupted)
        ' Description is trimmed to 255 characters.
        oRS.Fields("Description").Value = Left(sDescription, 255)
        oRS.Update()
        oRS.Close()
    End Sub

    Public Function GetSymbolCorruptedRecords(ByRef adDateRecorded() As Date, ByRef atSymbol() As TypeSymbol, ByRef anCorruptedFlag() As enuCorruptedData, ByRef asDescription() As String) As Integer
        Dim oRS As dao.Recordset = moDB.OpenRecordset("Select * From [" & CORRUPTED_TABLE & "] Order By [DateRecorded]", dao.RecordsetTypeEnum.dbOpenForwardOnly)
        Dim n As Integer = 0
        ' Same pattern as ReadFileRequests: empty arrays grown together per row, ordered by
        ' DateRecorded, with the count returned.
        ReDim adDateRecorded(-1) : ReDim atSymbol(-1) : ReDim anCorruptedFlag(-1) : ReDim asDescription(-1)
        Do While Not oRS.EOF
            ReDim Preserve adDateRecorded(n) : ReDim Preserve atSymbol(n) : ReDim Preserve anCorruptedFlag(n) : ReDim Preserve asDescription(n)
            adDateRecorded(n) = FieldDate(oRS, "DateRecorded")
            atSymbol(n) = New TypeSymbol(FieldString(oRS, "Symbol"), FieldString(oRS, "Country"), FieldString(oRS, "Exchange"), CType(CInt(FieldSingle(oRS, "Type")), enuSymbolType))
            anCorruptedFlag(n) = CType(CInt(FieldSingle(oRS, "Corrupted")), enuCorruptedData)
            asDescription(n) = FieldString(oRS, "Description")
            n += 1
            oRS.MoveNext()
        Loop
        oRS.Close()
        Return n
    End Function

    Public Sub DeleteSymbolCorruptedRecords()
        moDB.Execute("Delete From [" & CORRUPTED_TABLE & "]")
    End Sub

    Public Sub DeleteSymbolCorruptedRecord(ByVal tSymbol As TypeSymbol)
        ' Matches by symbol only, so records with the same symbol but another country or exchange
        ' in this table are removed as well.
        CreateQuery("Delete From [" & CORRUPTED_TABLE & "] Where [Symbol] = [par0]", tSymbol.sSymbol).Execute()
    End Sub

#End Region

End Class
