Imports AlbeTix
Imports OTUtility2008

''' <summary>The registration and translation calls DordaZa makes through the interface.</summary>
Public Interface IOTVendorUtils
    Function RegisterDatabase(ByVal sPath As String) As Integer
    Sub UnregisterDatabase(ByVal nHandle As Integer)
    Function VendorSymbol(ByVal nHandle As Integer, ByVal sVendorID As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As String
End Interface

''' <summary>
''' Translates symbols between the program's spelling and a data vendor's, over the vendors
''' database (Dlls\Vendors.otd). RegisterDatabase opens it and hands back a handle (0 when it
''' cannot be opened) that the other calls name. Table Translations holds one row per vendor
''' and symbol (VendorID, Symbol, Country, Exchange, SymbolType, VendorSymbol, Base); an empty
''' Country or Exchange, and SymbolType -1, fit every symbol. A futures symbol "ROOT rest" is
''' translated by its root when the whole symbol has no row. Tables ForexCodes and
''' ForexContributors (Code, Description) list the forex forward codes and contributors.
''' Forex symbols are spelled FIRST/SECOND, then .CONTRIBUTOR and " CONTRACT" when given.
''' A symbol without a translation comes back unchanged.
''' </summary>
Public Class OTVendorUtils
    Implements IOTVendorUtils

    Private Shared ReadOnly mcolDatabases As New Dictionary(Of Integer, DAO.Database)
    Private Shared mnNextHandle As Integer

    Public Function RegisterDatabase(ByVal sPath As String) As Integer Implements IOTVendorUtils.RegisterDatabase
        If Not System.IO.File.Exists(sPath) Then Return 0
        SyncLock mcolDatabases
            mnNextHandle += 1
            mcolDatabases.Add(mnNextHandle, goDBEngine.OpenDatabase(sPath, False, True))
            Return mnNextHandle
        End SyncLock
    End Function

    Public Sub UnregisterDatabase(ByVal nHandle As Integer) Implements IOTVendorUtils.UnregisterDatabase
        Dim db As DAO.Database = Nothing
        SyncLock mcolDatabases
            If mcolDatabases.TryGetValue(nHandle, db) Then
                mcolDatabases.Remove(nHandle)
                db.Close()
            End If
        End SyncLock
    End Sub

    Public Function VendorSymbol(ByVal nHandle As Integer, ByVal sVendorID As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As String Implements IOTVendorUtils.VendorSymbol
        Return VendorSymbolEx(nHandle, sVendorID, sSymbol, sCountry, sExchange, nSymbolType, "")
    End Function

    ''' <summary>VendorSymbol that also hands back the row's base symbol (unchanged without a row).</summary>
    Public Function VendorSymbolEx(ByVal nHandle As Integer, ByVal sVendorID As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByRef sBase As String) As String
        Dim asRow() As String

        asRow = Lookup(nHandle, sVendorID, "Symbol", sSymbol, sCountry, sExchange, nSymbolType)
        If asRow IsNot Nothing Then
            sBase = asRow(1)
            Return asRow(0)
        End If
        Dim nSpace As Integer = If(sSymbol, "").IndexOf(" "c)
        If nSpace > 0 Then
            asRow = Lookup(nHandle, sVendorID, "Symbol", sSymbol.Substring(0, nSpace), sCountry, sExchange, nSymbolType)
            If asRow IsNot Nothing Then
                sBase = asRow(1)
                Return asRow(0) & sSymbol.Substring(nSpace)
            End If
        End If
        Return sSymbol
    End Function

    ''' <summary>The program's symbol of a vendor symbol.</summary>
    Public Function GalvevanSymbol(ByVal nHandle As Integer, ByVal sVendorID As String, ByVal sVendorSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As String
        Dim asRow() As String

        asRow = Lookup(nHandle, sVendorID, "VendorSymbol", sVendorSymbol, sCountry, sExchange, nSymbolType)
        If asRow IsNot Nothing Then Return asRow(0)
        Dim nSpace As Integer = If(sVendorSymbol, "").IndexOf(" "c)
        If nSpace > 0 Then
            asRow = Lookup(nHandle, sVendorID, "VendorSymbol", sVendorSymbol.Substring(0, nSpace), sCountry, sExchange, nSymbolType)
            If asRow IsNot Nothing Then Return asRow(0) & sVendorSymbol.Substring(nSpace)
        End If
        Return sVendorSymbol
    End Function

    ''' <summary>The program's symbol of a vendor's cross-reference symbol (MelneRex's name for GalvevanSymbol).</summary>
    Public Function NirvSymbol(ByVal nHandle As Integer, ByVal sVendorID As String, ByVal sVendorSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As String
        Return GalvevanSymbol(nHandle, sVendorID, sVendorSymbol, sCountry, sExchange, nSymbolType)
    End Function

    ''' <summary>
    ''' The program's forex symbol of a vendor's currency pair ("EUR/USD", "EURUSD", "EUR.USD"),
    ''' with the contributor and contract given.
    ''' </summary>
    Public Function GalvevanSymbol_Forex(ByVal nHandle As Integer, ByVal sVendorID As String, ByVal sVendorSymbol As String, ByVal sContributor As String, ByVal sContract As String) As String
        Dim sPair As String = GalvevanSymbol(nHandle, sVendorID, sVendorSymbol, "", "", enuSymbolType.Forex)
        Dim sLetters As String = New String(sPair.ToUpperInvariant.Where(Function(c) Char.IsLetter(c)).ToArray())
        Dim sSymbol As String

        If sLetters.Length <> 6 Then Return sPair
        sSymbol = sLetters.Substring(0, 3) & "/" & sLetters.Substring(3)
        If Not String.IsNullOrEmpty(sContributor) Then sSymbol &= "." & sContributor
        If Not String.IsNullOrEmpty(sContract) Then sSymbol &= " " & sContract
        Return sSymbol
    End Function

    ''' <summary>Splits a forex symbol FIRST/SECOND[.CONTRIBUTOR][ CONTRACT]; False when it is none.</summary>
    Public Function ParseForexSymbol(ByVal sSymbol As String, ByRef sFirstCurrency As String, ByRef sSecondCurrency As String, ByRef sContributor As String, ByRef sContract As String) As Boolean
        Dim sRest As String = If(sSymbol, "").Trim
        Dim nPos As Integer

        sContract = ""
        sContributor = ""
        nPos = sRest.IndexOf(" "c)
        If nPos >= 0 Then
            sContract = sRest.Substring(nPos + 1).Trim
            sRest = sRest.Substring(0, nPos)
        End If
        nPos = sRest.IndexOf("."c)
        If nPos >= 0 Then
            sContributor = sRest.Substring(nPos + 1)
            sRest = sRest.Substring(0, nPos)
        End If
        nPos = sRest.IndexOf("/"c)
        If nPos <= 0 OrElse nPos = sRest.Length - 1 Then Return False
        sFirstCurrency = sRest.Substring(0, nPos)
        sSecondCurrency = sRest.Substring(nPos + 1)
        Return True
    End Function

    Public Function GetForexSpotForwardRateCodes(ByVal nHandle As Integer, ByRef asCodes() As String, ByRef asDescriptions() As String) As Integer
        Return ReadCodes(nHandle, "ForexCodes", asCodes, asDescriptions)
    End Function

    Public Function GetForexContributors(ByVal nHandle As Integer, ByRef asCodes() As String, ByRef asDescriptions() As String) As Integer
        Return ReadCodes(nHandle, "ForexContributors", asCodes, asDescriptions)
    End Function

#Region "Private Functions"

    Private Shared Function Database(ByVal nHandle As Integer) As DAO.Database
        Dim db As DAO.Database = Nothing
        SyncLock mcolDatabases
            If Not mcolDatabases.TryGetValue(nHandle, db) Then Throw New ArgumentException("Vendors database " & nHandle & " is not registered.")
        End SyncLock
        Return db
    End Function

    ''' <summary>
    ''' The best row of a vendor where sKeyField equals sValue: exact country, exchange and type
    ''' first, rows left open after. Returns the other side's symbol and the base, or Nothing.
    ''' </summary>
    Private Shared Function Lookup(ByVal nHandle As Integer, ByVal sVendorID As String, ByVal sKeyField As String, ByVal sValue As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As String()
        Dim qd As DAO.QueryDef
        Dim rs As DAO.Recordset
        Dim sOther As String = If(sKeyField = "Symbol", "VendorSymbol", "Symbol")
        Dim asBest() As String = Nothing
        Dim nBestScore As Integer = -1

        qd = Database(nHandle).CreateQueryDef("", "PARAMETERS parVendorID Text ( 255 ), parValue Text ( 255 ); " & _
            "SELECT * FROM [Translations] WHERE [VendorID] = parVendorID AND [" & sKeyField & "] = parValue")
        qd.Parameters("parVendorID").Value = sVendorID
        qd.Parameters("parValue").Value = sValue
        rs = qd.OpenRecordset(DAO.RecordsetTypeEnum.dbOpenSnapshot)
        Do While Not rs.EOF
            Dim sRowCountry As String = CStr(ScreenForNull(rs.Fields("Country").Value, ""))
            Dim sRowExchange As String = CStr(ScreenForNull(rs.Fields("Exchange").Value, ""))
            Dim nRowType As Integer = CInt(ScreenForNull(rs.Fields("SymbolType").Value, -1))
            If (sRowCountry.Length = 0 OrElse String.Compare(sRowCountry, sCountry, True) = 0) AndAlso _
               (sRowExchange.Length = 0 OrElse String.Compare(sRowExchange, sExchange, True) = 0) AndAlso _
               (nRowType = -1 OrElse nRowType = CInt(nSymbolType)) Then
                Dim nScore As Integer = If(sRowCountry.Length > 0, 4, 0) + If(sRowExchange.Length > 0, 2, 0) + If(nRowType <> -1, 1, 0)
                If nScore > nBestScore Then
                    nBestScore = nScore
                    asBest = New String() {CStr(ScreenForNull(rs.Fields(sOther).Value, sValue)), CStr(ScreenForNull(rs.Fields("Base").Value, ""))}
                End If
            End If
            rs.MoveNext()
        Loop
        rs.Close()
        Return asBest
    End Function

    Private Shared Function ReadCodes(ByVal nHandle As Integer, ByVal sTable As String, ByRef asCodes() As String, ByRef asDescriptions() As String) As Integer
        Dim rs As DAO.Recordset
        Dim colCodes As New List(Of String)
        Dim colDescriptions As New List(Of String)

        rs = Database(nHandle).OpenRecordset("SELECT [Code], [Description] FROM [" & sTable & "] ORDER BY [Code]", DAO.RecordsetTypeEnum.dbOpenSnapshot)
        Do While Not rs.EOF
            colCodes.Add(CStr(rs.Fields("Code").Value))
            colDescriptions.Add(CStr(ScreenForNull(rs.Fields("Description").Value, "")))
            rs.MoveNext()
        Loop
        rs.Close()
        asCodes = colCodes.ToArray
        asDescriptions = colDescriptions.ToArray
        Return colCodes.Count
    End Function

#End Region

End Class

''' <summary>The class name DordaZa creates the translator by.</summary>
Public Class OTVendorUtilsClass
    Inherits OTVendorUtils
End Class
