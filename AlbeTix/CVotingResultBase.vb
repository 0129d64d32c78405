Option Strict Off
Option Explicit On

''' <summary>
''' One symbol's stored analysis results (OTDataStoreAPI2008.CResult is the implementation): named
''' items per periodicity and compression, saved and loaded as booleans, dates, floats, float
''' arrays, result records or raw bytes.
''' </summary>
Public MustInherit Class CVotingResultBase
    Implements IDisposable

    ''' <summary>
    ''' UniqueID and the four symbol properties below form the identity that GetResult takes as
    ''' arguments, so an implementation can reach another symbol's results from these values.
    ''' </summary>
    Public MustOverride ReadOnly Property UniqueID() As String
    Public MustOverride ReadOnly Property Symbol() As String
    Public MustOverride ReadOnly Property Country() As String
    Public MustOverride ReadOnly Property Exchange() As String
    Public MustOverride ReadOnly Property SymbolType() As enuSymbolType

    ''' <summary>
    ''' Every load and save addresses an item by periodicity, compression and item name together.
    ''' The scalar loads hand the value back through the ByRef argument and report with a Boolean.
    ''' The array loads fill the ByRef array and return an Integer. LoadBinary returns the bytes
    ''' themselves.
    ''' </summary>
    Public MustOverride Function LoadBoolean(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sItem As String, ByRef bData As Boolean) As Boolean
    Public MustOverride Function LoadDate(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sItem As String, ByRef dValue As Date) As Boolean
    Public MustOverride Function LoadFloat(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sItem As String, ByRef fData As Single) As Boolean
    Public MustOverride Function LoadFloatArray(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sItem As String, ByRef afValues() As Single) As Integer
    Public MustOverride Function LoadResults(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sItem As String, ByRef atResults() As TypeResult) As Integer
    Public MustOverride Function LoadBinary(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sItem As String) As Byte()

    ''' <summary>
    ''' Saves take scalars ByVal. SaveFloatArray and SaveResults take their arrays ByRef, and
    ''' SaveResults receives the number of results apart from the array.
    ''' </summary>
    Public MustOverride Sub SaveBoolean(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sItem As String, ByVal bData As Boolean)
    Public MustOverride Sub SaveDate(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sItem As String, ByVal dValue As Date)
    Public MustOverride Sub SaveFloat(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sItem As String, ByVal fData As Single)
    Public MustOverride Sub SaveFloatArray(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sItem As String, ByRef afValue() As Single)
    Public MustOverride Sub SaveResults(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sItem As String, ByVal nNumResults As Integer, ByRef atResults() As TypeResult)
    Public MustOverride Sub SaveBinary(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sItem As String, ByVal abyData() As Byte)

    ''' <summary>
    ''' DeleteItem removes one item of one periodicity and compression; DeleteAll takes no such key.
    ''' </summary>
    Public MustOverride Sub DeleteAll()
    Public MustOverride Sub DeleteItem(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sItem As String)
    ''' <summary>
    ''' An instance member that returns a CVotingResultBase for the given identity, so a caller
    ''' holding one result object can reach others through it.
    ''' </summary>
    Public MustOverride Function GetResult(ByVal sUniqueID As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As CVotingResultBase

    ''' <summary>
    ''' Dispose is abstract, so each implementation decides what it releases.
    ''' </summary>
    Public MustOverride Sub Dispose() Implements IDisposable.Dispose
End Class
