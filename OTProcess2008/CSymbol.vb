Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

''' <summary>
''' One symbol of the program and its fields. A symbol's fields start from what the end-of-day data layer
''' knows of it (goGlobals.goLSNSData.GetSymbolInfo: name, exchange, index, sector, group, last bar) and
''' take the values the program sets (SetField, SetDouble ...); all CSymbol objects of one symbol share
''' them for the session. Field names are not case sensitive.
''' </summary>
Public Class CSymbol
    Implements INSSymbol

    ''' <summary>
    ''' Store shared by every CSymbol. It is keyed by the string CProcessUtils.Key builds from
    ''' symbol and country, and each value is that symbol's field dictionary. Objects loaded under
    ''' the same key hold a reference to the same inner dictionary, so a SetField through one is
    ''' read by all the others for the session.
    ''' </summary>
    Private Shared ReadOnly mcolFields As New Dictionary(Of String, Dictionary(Of String, Object))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' One lock guards both the outer store and every inner dictionary. Field and SetField take it
    ''' around each single read or write, so concurrent callers never touch a dictionary at the same
    ''' time.
    ''' </summary>
    Private Shared ReadOnly moLock As New Object

    Private msSymbol As String = ""
    Private msCountry As String = ""
    Private msExchange As String = ""
    Private mnSymType As enuSymbolType
    Private mbInDatabase As Boolean
    ''' <summary>
    ''' This object's reference to its inner dictionary in mcolFields. It is Nothing before Load and
    ''' after Reset or Dispose; reads then give defaults, and SetField reloads first.
    ''' </summary>
    Private mcolMine As Dictionary(Of String, Object)

    ''' <summary>Clears the symbol so the object can be used for another one.</summary>
    Public Sub Reset()
        ' Only this object's state is cleared; the symbol's fields stay in the shared store for
        ' other objects and for a later Load.
        msSymbol = ""
        msCountry = ""
        msExchange = ""
        mnSymType = 0
        mbInDatabase = False
        mcolMine = Nothing
    End Sub

    Public Sub Initialize(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) Implements INSSymbol.Initialize
        ' Country, exchange and type are stored before Load because Load queries the data layer by
        ' msCountry and only fills in the values still blank.
        mnSymType = nSymbolType
        msCountry = sCountry
        msExchange = sExchange
        Load(sSymbol)
    End Sub

    ''' <summary>Setting the symbol looks it up in the data layer (country and exchange come from there when not given).</summary>
    Public Property Symbol() As String
        Get
            Return msSymbol
        End Get
        Set(ByVal sSymbol As String)
            ' Keeps the current country, exchange and type, so the new symbol is looked up and
            ' keyed with the country already set on this object.
            Load(sSymbol)
        End Set
    End Property

    Private Sub Load(ByVal sSymbol As String)
        Dim tInfo As TypeSymbolInfo
        Dim sKey As String

        ' Normalises the symbol, so " ibm " and "IBM" give the same lookup and the same store key.
        msSymbol = UCase(Trim(sSymbol))
        mbInDatabase = False
        ' With no data layer or an empty symbol, mbInDatabase stays False and the object still
        ' gets an empty field dictionary under its key.
        If goGlobals IsNot Nothing AndAlso goGlobals.goLSNSData IsNot Nothing AndAlso Len(msSymbol) > 0 Then
            mbInDatabase = goGlobals.goLSNSData.GetSymbolInfo(msCountry, msSymbol, tInfo)
        End If
        If mbInDatabase Then
            ' A store without a country or exchange for the symbol leaves them empty, as the focus list's and pattern tables' rows keep them.
            If Len(msCountry) = 0 Then msCountry = If(tInfo.sCountry, "")
            If Len(msExchange) = 0 Then msExchange = If(tInfo.sExchange, "")
            ' The data layer's type is used only when the caller passed 0.
            If mnSymType = 0 Then mnSymType = tInfo.nSymbolType
        End If

        ' Only symbol and country form the key, with exchange and type left out, so objects
        ' differing only in exchange share fields. The country is the resolved one: a symbol given
        ' with a blank country is keyed under the country the data layer returned.
        sKey = CProcessUtils.Key(msSymbol, msCountry, "", 0)
        SyncLock moLock
            ' The first object for a key creates and seeds the dictionary, and later objects reuse
            ' it. The data layer is therefore read into the store once per key, and a value
            ' written with SetField, such as "Close", is not overwritten by later loads.
            If Not mcolFields.TryGetValue(sKey, mcolMine) Then
                mcolMine = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                mcolFields.Add(sKey, mcolMine)
                ' Seeded only when the data layer knows the symbol; otherwise the dictionary
                ' starts empty and every getter returns its default.
                If mbInDatabase Then
                    With tInfo
                        mcolMine("Name") = .sName
                        mcolMine("IndexSymbol") = .sIndex
                        mcolMine("Sector") = .sSector
                        mcolMine("Group") = .sGroup
                        mcolMine("SubGroup") = .sSubGroup
                        mcolMine("StartDate") = .dStartDate
                        mcolMine("Updated") = .dEndDate
                        mcolMine("Open") = .fOpen
                        mcolMine("High") = .fhigh
                        mcolMine("Low") = .fLow
                        mcolMine("Close") = .fClose
                        mcolMine("Volume") = .fVOlume
                        mcolMine("PrevClose") = .fPrevClose
                    End With
                End If
            End If
        End SyncLock
    End Sub

    Public Property SymType() As enuSymbolType
        Get
            Return mnSymType
        End Get
        Set(ByVal nSymbolType As enuSymbolType)
            mnSymType = nSymbolType
        End Set
    End Property

    ''' <summary>True when the data layer holds the symbol.</summary>
    Public ReadOnly Property InDatabase() As Boolean
        Get
            Return mbInDatabase
        End Get
    End Property

    ''' <summary>The symbol's name from the symbols database.</summary>
    Public ReadOnly Property Name() As String
        Get
            Return GetFieldString("Name")
        End Get
    End Property

    ''' <summary>True when the symbol is in the focus list.</summary>
    Public ReadOnly Property InFocusList() As Boolean
        Get
            ' Asks the host callback on every read; nothing is cached here.
            Return SymbolExistsInFL(msSymbol, False)
        End Get
    End Property

    ''' <summary>The data format of the symbol's source ("M" for a market source, which cannot be reloaded).</summary>
    Public Function Format() As String
        ' Load never seeds "Format", so this is "" until the program sets the field.
        Return GetFieldString("Format")
    End Function

    ''' <summary>Where the data layer keeps the symbol's history ("" when it does not hold it).</summary>
    Public Function PathName() As String
        ' Returns "" without calling the data layer when the symbol was not found; otherwise it
        ' asks for the daily history path.
        If Not mbInDatabase Then Return ""
        Return goGlobals.goLSNSData.DataPath(msSymbol, msCountry, msExchange, mnSymType, "", enuPeriodicity.enuPeriodDaily, 1)
    End Function

    ''' <summary>The data source the symbol is loaded from (the one end-of-day data layer: 0).</summary>
    Public Function PathIndex() As Short
        Return 0
    End Function

    Public Shared Function ConvertSymbolTypeToString(ByVal nSymbolType As enuSymbolType) As String
        ' Returns Nothing for a value that is not a member of enuSymbolType.
        Return [Enum].GetName(GetType(enuSymbolType), nSymbolType)
    End Function

#Region " Fields "
    Private Function Field(ByVal sField As String) As Object
        Dim vValue As Object = Nothing
        ' Gives Nothing both for a missing field and for an object not yet loaded; the typed
        ' getters below turn Nothing into "", 0, False or Date.MinValue.
        If mcolMine Is Nothing Then Return Nothing
        SyncLock moLock
            mcolMine.TryGetValue(sField, vValue)
        End SyncLock
        Return vValue
    End Function

    Public Sub SetField(ByVal sField As String, ByVal vValue As Object)
        ' Loads lazily for the current msSymbol. After Reset, msSymbol is "", so a write lands
        ' under the key of the empty symbol.
        If mcolMine Is Nothing Then Load(msSymbol)
        SyncLock moLock
            mcolMine(sField) = vValue
        End SyncLock
    End Sub

    Public Function GetFieldString(ByVal sField As String) As String
        ' A stored value of another type is converted by the usual Visual Basic rules, so a number
        ' stored with SetDouble reads back as its string form here.
        Return CStr(If(Field(sField), ""))
    End Function

    Public Function GetFieldSingle(ByVal sField As String) As Single
        Return CSng(If(Field(sField), 0))
    End Function

    Public Function GetFieldDouble(ByVal sField As String) As Double
        Return CDbl(If(Field(sField), 0))
    End Function

    Public Function GetFieldDate(ByVal sField As String) As Date
        Return CDate(If(Field(sField), Date.MinValue))
    End Function

    Public Function GetDBFieldDouble(ByVal sField As String) As Double
        Return GetFieldDouble(sField)
    End Function

    Public Function FieldExists(ByVal sField As String, ByVal nType As enuFieldType) As Boolean Implements INSSymbol.FieldExists
        ' "Symbol" is answered from whether the data layer holds the symbol, not from a stored
        ' field of that name.
        If StrComp(sField, "Symbol", CompareMethod.Text) = 0 Then Return mbInDatabase
        Return Field(sField) IsNot Nothing
    End Function

    Public Function GetString(ByVal sField As String) As String Implements INSSymbol.GetString
        Return GetFieldString(sField)
    End Function

    Public Sub SetString(ByVal sField As String, ByVal sValue As String) Implements INSSymbol.SetString
        SetField(sField, sValue)
    End Sub

    Public Function GetLong(ByVal sField As String) As Integer Implements INSSymbol.GetLong
        ' CInt rounds a stored Double to the nearest even integer at .5, so 2.5 reads as 2 and 3.5
        ' as 4.
        Return CInt(If(Field(sField), 0))
    End Function

    Public Sub SetLong(ByVal sField As String, ByVal lValue As Integer) Implements INSSymbol.SetLong
        SetField(sField, lValue)
    End Sub

    Public Function GetDouble(ByVal sField As String) As Double Implements INSSymbol.GetDouble
        Return GetFieldDouble(sField)
    End Function

    Public Sub SetDouble(ByVal sField As String, ByVal dValue As Double) Implements INSSymbol.SetDouble
        SetField(sField, dValue)
    End Sub

    Public Function GetDate(ByVal sField As String, ByVal bConfirm As Boolean) As Date Implements INSSymbol.GetDate
        Return GetFieldDate(sField)
    End Function

    Public Sub SetDate(ByVal sField As String, ByVal bConfirm As Boolean, ByVal dValue As Date) Implements INSSymbol.SetDate
        SetField(sField, dValue)
    End Sub

    Public Function GetBoolean(ByVal sField As String) As Boolean Implements INSSymbol.GetBoolean
        Return CBool(If(Field(sField), False))
    End Function

    Public Sub SetBoolean(ByVal sField As String, ByVal bValue As Boolean) Implements INSSymbol.SetBoolean
        SetField(sField, bValue)
    End Sub

    ''' <summary>Field writes go straight to the shared store, so there is nothing to hold back.</summary>
    Public Sub BeginUpdate() Implements INSSymbol.BeginUpdate
    End Sub

    Public Sub EndUpdate() Implements INSSymbol.EndUpdate
    End Sub
#End Region

#Region " INSSymbol "
    Public Function GetSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As INSSymbol Implements INSSymbol.GetSymbol
        ' Returns a new object rather than this one; it still shares fields with any other object
        ' of the same key through the store.
        Dim oSymbol As New CSymbol
        oSymbol.Initialize(sSymbol, sCountry, sExchange, nSymbolType)
        Return oSymbol
    End Function

    Public Sub Dispose() Implements INSSymbol.Dispose
        ' Drops only this object's reference; the shared fields persist, and a later SetField
        ' reloads them.
        mcolMine = Nothing
    End Sub

    ''' <summary>
    ''' Private implementation so the interface's Symbol is read-only, while the class's own Symbol
    ''' property can also be set.
    ''' </summary>
    Private ReadOnly Property INSSymbol_Symbol() As String Implements INSSymbol.Symbol
        Get
            Return msSymbol
        End Get
    End Property

    Public ReadOnly Property Country() As String Implements INSSymbol.Country
        Get
            Return msCountry
        End Get
    End Property

    Public ReadOnly Property Exchange() As String Implements INSSymbol.Exchange
        Get
            Return msExchange
        End Get
    End Property

    Public ReadOnly Property MainExchange() As String Implements INSSymbol.MainExchange
        Get
            ' Same value as Exchange: the object keeps a single exchange.
            Return msExchange
        End Get
    End Property

    Public ReadOnly Property BrokerRoute() As String Implements INSSymbol.BrokerRoute
        Get
            Return GetFieldString("BrokerRoute")
        End Get
    End Property

    Public ReadOnly Property SymbolType() As enuSymbolType Implements INSSymbol.SymbolType
        Get
            Return mnSymType
        End Get
    End Property

    Public ReadOnly Property TickSize() As Double Implements INSSymbol.TickSize
        Get
            Return GetFieldDouble("TickSize")
        End Get
    End Property

    ''' <summary>The commodity root of a future ("Commodity" field), else the symbol.</summary>
    Public ReadOnly Property Commodity() As String Implements INSSymbol.Commodity
        Get
            Dim sCommodity As String = GetFieldString("Commodity")
            ' A "Commodity" field of "ES" returns "ES"; with no such field, the symbol itself is
            ' returned.
            Return If(Len(sCommodity) > 0, sCommodity, msSymbol)
        End Get
    End Property

    Public ReadOnly Property PriceFactor() As Double Implements INSSymbol.PriceFactor
        Get
            ' A missing field gives 1.0 but a stored 0 gives 0, since the check is for Nothing and
            ' not for zero. Leverage and CurrencyRate follow the same rule.
            Return If(Field("PriceFactor") Is Nothing, 1.0, GetFieldDouble("PriceFactor"))
        End Get
    End Property

    Public ReadOnly Property Margin() As Double Implements INSSymbol.Margin
        Get
            Return GetFieldDouble("Margin")
        End Get
    End Property

    ''' <summary>The "TypicalPrice" field, else the last close.</summary>
    Public ReadOnly Property TypicalPrice() As Single Implements INSSymbol.TypicalPrice
        Get
            ' "Close" is seeded from the data layer's last bar in Load, so an unset TypicalPrice
            ' is the last close, or 0 for a symbol the data layer did not find.
            Return If(Field("TypicalPrice") Is Nothing, GetFieldSingle("Close"), GetFieldSingle("TypicalPrice"))
        End Get
    End Property

    Public ReadOnly Property FirstNoticeDate() As Date Implements INSSymbol.FirstNoticeDate
        Get
            Return GetFieldDate("FirstNoticeDate")
        End Get
    End Property

    Public ReadOnly Property Pip() As Double Implements INSSymbol.Pip
        Get
            Return GetFieldDouble("Pip")
        End Get
    End Property

    Public ReadOnly Property Spread() As Double Implements INSSymbol.Spread
        Get
            Return GetFieldDouble("Spread")
        End Get
    End Property

    Public ReadOnly Property Leverage() As Double Implements INSSymbol.Leverage
        Get
            Return If(Field("Leverage") Is Nothing, 1.0, GetFieldDouble("Leverage"))
        End Get
    End Property

    Public ReadOnly Property GlobalCurrencyIndicator() As enuGlobalCurrencyIndicator Implements INSSymbol.GlobalCurrencyIndicator
        Get
            ' The stored number is cast to the enum without a range check; a missing field gives
            ' 0.
            Return CType(GetLong("GlobalCurrencyIndicator"), enuGlobalCurrencyIndicator)
        End Get
    End Property

    Public ReadOnly Property CurrencyRate() As Double Implements INSSymbol.CurrencyRate
        Get
            Return If(Field("CurrencyRate") Is Nothing, 1.0, GetFieldDouble("CurrencyRate"))
        End Get
    End Property

    Public Function SymbolExistsInFL(ByVal sSymbol As String, ByVal bAdd As Boolean) As Boolean Implements INSSymbol.SymbolExistsInFL
        ' Passes bAdd through to the host's focus list check; the result comes from the host, not
        ' from this object.
        Return goOTProcessCallback.frmFocusListSymbolExists(sSymbol, bAdd, "")
    End Function

    ''' <summary>The symbol object of (sSymbol, ...); tDPSymbol returns the symbol it resolved to.</summary>
    Public Function GetConfirmSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByRef tDPSymbol As tSymbol, ByVal bAddd As Boolean) As INSSymbol Implements INSSymbol.GetConfirmSymbol
        Dim oSymbol As New CSymbol
        oSymbol.Initialize(sSymbol, sCountry, sExchange, nSymbolType)
        ' Reports the resolved identity: for " aapl " with a blank country, tDPSymbol gets "AAPL"
        ' and whatever country, exchange and type the data layer filled in.
        tDPSymbol.sSymbol = oSymbol.Symbol
        tDPSymbol.sCountry = oSymbol.Country
        tDPSymbol.sExchange = oSymbol.Exchange
        tDPSymbol.nSymbolType = oSymbol.SymType
        Return oSymbol
    End Function
#End Region

End Class
