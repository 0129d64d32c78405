Option Strict On
Option Explicit On
''' <summary>
''' COM identity for the load and save contract. It must stay the same while the members do.
''' </summary>
<System.Runtime.InteropServices.Guid("CB1E9613-A46E-4822-8422-B9D939082AC1")> _
Public Interface INSLoadSave
    Sub Initialize()
    Sub Terminate()
    ReadOnly Property VendorName() As String
    ''' <summary>
    ''' The brackets are needed because ReadOnly is a Visual Basic keyword.
    ''' </summary>
    ReadOnly Property [ReadOnly]() As Boolean
    ReadOnly Property DirectoryBased() As Boolean
    ''' <summary>
    ''' As the default property, it can be read as obj(type, fuzzy) without naming IsDatabaseInstalled.
    ''' </summary>
    Default ReadOnly Property IsDatabaseInstalled(ByVal nSymbolType As enuSymbolType, ByVal bFuzzyAnswer As Boolean) As Boolean

    Function VendorSymbol(ByVal sOTSymbol As String, ByVal sCountry As String, ByVal sOTExchange As String, ByVal nSymbolType As enuSymbolType) As String

    Function ValidPath(ByVal sPath As String) As Boolean
    ReadOnly Property DataPath(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sPath As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As String
    ''' <summary>
    ''' LoadData returns an Integer, not a Boolean. The seven series and dLastUpdated are ByRef, so
    ''' the implementation can size and fill the caller's arrays.
    ''' </summary>
    Function LoadData(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sPath As String, ByVal nProfileMode As enuProfileMode, ByVal lMaxNumRec As Integer, ByVal dMarketDate As System.DateTime, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef adDate() As System.DateTime, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single, ByRef dLastUpdated As System.DateTime) As Integer
    ''' <summary>
    ''' nCompression is a Short here and in DataPath and LoadData, so values beyond the Short range
    ''' cannot be passed.
    ''' </summary>
    Function SaveData(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sName As String, ByVal sPath As String, ByVal nProfileMode As enuProfileMode, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal bAppend As Boolean, ByVal lNumRec As Integer, ByRef adDate() As System.DateTime, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single, ByVal nBarsSaved As Integer) As Integer

    ' delete the symbol from the system (for backtesting purposes)
    Sub DeleteSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sPath As String, ByVal nProfileMode As enuProfileMode, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)

    ' Get a list of the countries that we have information on
    Sub GetCountries(ByRef lNumCountries As Short, ByRef asCountries() As String)
    ' Get a list of all the stock lists in our database
    Sub GetLists(ByVal nSymbolType As enuSymbolType, ByRef lNumLists As Integer, ByRef asLists() As String)
    ' Get a list of all symbols in the list
    Sub GetSymbols(ByVal sList As String, ByRef lNumSymbols As Integer, ByRef nNumFields As Short, ByRef asCaption() As String, ByRef anType() As enuFieldType, ByRef avInfo(,) As Object)

    ''' <summary>
    ''' ByRef lets the implementation write back into the caller's tSymbolInfo.
    ''' </summary>
    Function GetSymbolInfo(ByVal sPath As String, ByVal sSymbol As String, ByRef tSymbolInfo As TypeSymbolInfo) As Boolean

    Sub Refresh(ByVal nSymbolType As enuSymbolType)

    ''' <summary>
    ''' Returns the same interface, so the result can be used exactly like this object.
    ''' </summary>
    Function GetOtherFormat(ByVal sFormatName As String) As INSLoadSave
End Interface
