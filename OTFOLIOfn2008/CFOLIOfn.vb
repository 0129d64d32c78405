Option Strict Off
Option Explicit On

Imports System.Collections.Specialized

''' <summary>
''' The FOLIOfn accounts of the user: folios, their holdings and target allocations, read from and
''' posted to the FOLIOfn site through CInet. The site's address is a setting ([FOLIOfn] SiteURL in
''' the program's INI); the site answers lines of tab-separated fields:
''' "F acct folio name" for a folio, "H acct folio symbol name action target date" for a holding.
''' </summary>
Public Class CFOLIOfn
    Implements IDisposable

    ''' <summary>
    ''' The values are stored as Integer in the Action column and sent to the site as those numbers.
    ''' </summary>
    Public Enum enuFolioActions
        enuHold = 0
        enuBuy = 1
        enuSell = 2
    End Enum

    ''' <summary>
    ''' This limit is used when the constructor gets zero or a negative limit.
    ''' </summary>
    Private Const C_FOLIO_SYMBOL_LIMIT As Integer = 50
    ''' <summary>
    ''' The timeout is in seconds and is handed to CInet.
    ''' </summary>
    Private Const C_TIMEOUT As Integer = 30

    Private moInet As CInet
    Private msSiteURL As String
    Private mfDefaultTarget As Single
    Private mnFolioSymbolLimit As Integer
    Private mdtFolios As DataTable
    Private mdtHoldings As DataTable

    Public Sub New(ByVal sSiteURL As String, ByVal fDefaultTarget As Single, ByVal nFolioSymbolLimit As Integer)
        msSiteURL = sSiteURL
        mfDefaultTarget = fDefaultTarget
        ' A limit of 0 or -5 gives 50, and 20 stays 20.
        mnFolioSymbolLimit = CInt(IIf(nFolioSymbolLimit > 0, nFolioSymbolLimit, C_FOLIO_SYMBOL_LIMIT))
        moInet = New CInet(C_TIMEOUT)

        mdtFolios = New DataTable("Folios")
        mdtFolios.Columns.Add("AccountNumber", GetType(String))
        mdtFolios.Columns.Add("FolioNumber", GetType(String))
        mdtFolios.Columns.Add("FolioName", GetType(String))

        ' Load and AddFolioHolding call Rows.Add with values in column order. Changing the order
        ' here changes what each value means.
        mdtHoldings = New DataTable("Holdings")
        mdtHoldings.Columns.Add("AccountNumber", GetType(String))
        mdtHoldings.Columns.Add("FolioNumber", GetType(String))
        mdtHoldings.Columns.Add("Symbol", GetType(String))
        mdtHoldings.Columns.Add("Name", GetType(String))
        mdtHoldings.Columns.Add("Action", GetType(Integer))
        mdtHoldings.Columns.Add("TargetPercent", GetType(Single))
        mdtHoldings.Columns.Add("TradeDate", GetType(Date))
    End Sub

    ''' <summary>
    ''' ConnectionError, Load and SaveFolio need moInet, so they are not for use after this.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If moInet IsNot Nothing Then moInet.Dispose()
        moInet = Nothing
    End Sub

    Public ReadOnly Property Folios() As DataTable
        Get
            Return mdtFolios
        End Get
    End Property

    Public ReadOnly Property Holdings() As DataTable
        Get
            Return mdtHoldings
        End Get
    End Property

    Public ReadOnly Property DefaultTarget() As Single
        Get
            Return mfDefaultTarget
        End Get
    End Property

    Public ReadOnly Property FolioSymbolLimit() As Integer
        Get
            Return mnFolioSymbolLimit
        End Get
    End Property

    Public ReadOnly Property ConnectionError() As Boolean
        Get
            Return moInet.ConnectionError
        End Get
    End Property

    ''' <summary>Sum of the target allocations of all folios of the account.</summary>
    Public Function PercentageAllocated(ByVal sAccountNumber As String) As Single
        ' Rows from every folio of the account count, so targets of 30 and 45 in two folios give
        ' 75. The account match is exact and case-sensitive.
        Dim fTotal As Single
        For Each oRow As DataRow In mdtHoldings.Rows
            If CStr(oRow("AccountNumber")) = sAccountNumber Then fTotal += CSng(oRow("TargetPercent"))
        Next
        Return fTotal
    End Function

    Public Function ActiveSecurities(ByVal sAccountNumber As String, ByVal sFolioNumber As String) As Integer
        ' This counts holding rows whose account and folio match exactly.
        Return FolioRows(sAccountNumber, sFolioNumber).Count
    End Function

    Public Function HoldingExists(ByVal sAccountNumber As String, ByVal sFolioNumber As String, ByVal sSymbol As String) As Boolean
        For Each oRow As DataRow In FolioRows(sAccountNumber, sFolioNumber)
            ' Only the argument is trimmed. AddFolioHolding stores symbols trimmed and in upper
            ' case, while Load stores them as received; the comparison ignores case.
            If String.Compare(CStr(oRow("Symbol")), Trim(sSymbol), True) = 0 Then Return True
        Next
        Return False
    End Function

    Public Sub AddFolioHolding(ByVal sAccountNumber As String, ByVal sFolioNumber As String, ByVal sSymbol As String, ByVal sName As String, ByVal nAction As enuFolioActions, ByVal fTargetPercent As Single, ByVal dTradeDate As Date)
        ' Nothing is checked for duplicates here; HoldingExists is the test for an existing
        ' symbol.
        mdtHoldings.Rows.Add(sAccountNumber, sFolioNumber, UCase(Trim(sSymbol)), sName, CInt(nAction), fTargetPercent, dTradeDate)
    End Sub

    ''' <summary>
    ''' FolioRows is shared by ActiveSecurities, HoldingExists and SaveFolio. It returns a new list,
    ''' so callers do not hold the table's own enumerator.
    ''' </summary>
    Private Function FolioRows(ByVal sAccountNumber As String, ByVal sFolioNumber As String) As List(Of DataRow)
        Dim lstRows As New List(Of DataRow)
        For Each oRow As DataRow In mdtHoldings.Rows
            If CStr(oRow("AccountNumber")) = sAccountNumber AndAlso CStr(oRow("FolioNumber")) = sFolioNumber Then lstRows.Add(oRow)
        Next
        Return lstRows
    End Function

    ''' <summary>Signs in to the site (its session cookie is kept by CInet) and reads the folios and holdings.</summary>
    Public Function Load(ByVal sUserID As String, ByVal sPassword As String) As Boolean
        Dim colParams As New NameValueCollection
        Dim sReply As String
        Dim asFields() As String

        colParams.Add("action", "login")
        colParams.Add("user", sUserID)
        colParams.Add("password", sPassword)
        sReply = moInet.PostData(msSiteURL, colParams)
        ' Anything but OK after trimming returns False with both tables untouched, including the
        ' "" CInet returns after a failed post.
        If Trim(sReply) <> "OK" Then Return False

        colParams = New NameValueCollection
        colParams.Add("action", "folios")
        sReply = moInet.PostData(msSiteURL, colParams)
        ' A failed post here returns before the tables are cleared, so the previous folios stay in
        ' place.
        If moInet.ConnectionError Then Return False

        mdtFolios.Rows.Clear()
        mdtHoldings.Rows.Clear()
        ' Removing CR lets both CRLF and LF replies split into lines. Blank lines, unknown tags
        ' and lines with too few fields are skipped.
        For Each sLine As String In Split(Replace(sReply, vbCr, ""), vbLf)
            asFields = Split(sLine, vbTab)
            If asFields(0) = "F" AndAlso UBound(asFields) >= 3 Then
                mdtFolios.Rows.Add(asFields(1), asFields(2), asFields(3))
            ElseIf asFields(0) = "H" AndAlso UBound(asFields) >= 7 Then
                ' Val turns non-numeric action or target text into 0. A date that Date.Parse
                ' cannot read throws out of Load after the tables have been cleared.
                mdtHoldings.Rows.Add(asFields(1), asFields(2), asFields(3), asFields(4), CInt(Val(asFields(5))), CSng(Val(asFields(6))), Date.Parse(asFields(7), Globalization.CultureInfo.InvariantCulture))
            End If
        Next
        Return True
    End Function

    ''' <summary>Posts the holdings and targets of one folio to the site.</summary>
    Public Function SaveFolio(ByVal sAccountNumber As String, ByVal sFolioNumber As String) As Boolean
        Dim colParams As New NameValueCollection
        Dim sbHoldings As New System.Text.StringBuilder

        ' Each holding becomes one line ending in LF: symbol, name, action number, target and
        ' yyyy-MM-dd date, separated by tabs. A Buy at 12.5 contributes "1", a tab, then "12.5".
        ' The invariant culture keeps "." as the decimal point in every locale. A folio with no
        ' rows posts an empty holdings value.
        For Each oRow As DataRow In FolioRows(sAccountNumber, sFolioNumber)
            sbHoldings.Append(oRow("Symbol")).Append(vbTab).Append(oRow("Name")).Append(vbTab).Append(oRow("Action")).Append(vbTab)
            sbHoldings.Append(CSng(oRow("TargetPercent")).ToString(Globalization.CultureInfo.InvariantCulture)).Append(vbTab)
            sbHoldings.Append(CDate(oRow("TradeDate")).ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)).Append(vbLf)
        Next
        colParams.Add("action", "save")
        colParams.Add("account", sAccountNumber)
        colParams.Add("folio", sFolioNumber)
        colParams.Add("holdings", sbHoldings.ToString)
        ' Success means the site answers OK after trimming. A failed post returns "" and so gives
        ' False.
        Return Trim(moInet.PostData(msSiteURL, colParams)) = "OK"
    End Function

End Class
