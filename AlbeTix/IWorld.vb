' Declares the world object that profile and analysis settings are read from. It exposes the
' profile mode, the minimum periodicity and compression, a list of periodicity and compression
' pairs, real-time data groups, symbol lookup, vote clicks and the indicator columns of the
' configuration database. Several methods return results through ByRef arguments, with a Boolean
' or a count as the function result. TypeSymbolInfo is a record of a symbol's description, dates
' and prices.
Imports System.Runtime.InteropServices

<Guid("D53DE3A3-2D1E-4798-95FA-DF80A945AF28")>
Public Interface IWorld
    Property Name() As String

    ReadOnly Property MinPeriodicity() As enuPeriodicity

    ReadOnly Property MinCompression() As Short

    ''' <summary>
    ''' tSettings is ByRef, so the caller's own structure variable receives the settings, and the
    ''' Boolean return reports the outcome.
    ''' </summary>
    Function GetAnalyzeSettings(ByVal nMinPeriodicity As enuPeriodicity, ByVal nMinCompression As Short, _
                                ByRef tSettings As TypeAnalyzeSettings) As Boolean

    Function GetRTDataGroup(ByVal sGroup As String) As IOTRTData

    Function GroupExists(ByVal sGroup As String) As Boolean

    ReadOnly Property ProfileMode() As enuProfileMode

    ReadOnly Property IsEODProfile() As Boolean

    ReadOnly Property IsRTProfile() As Boolean

    ReadOnly Property IsTestProfile() As Boolean

    Function PCAnalyzed(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean

    ReadOnly Property NumPCS() As Integer

    ''' <summary>
    ''' PCByIndex returns one pair and its two analysis flags through ByRef arguments, and NumPCS
    ''' gives the number of pairs.
    ''' </summary>
    Sub PCByIndex(ByVal nIndex As Integer, ByRef nPeriodicity As enuPeriodicity, ByRef nCompression As Short, _
                  ByRef bAnalyzeStrategies As Boolean, ByRef bAnalyzePatterns As Boolean)

    Sub Transform()

    Sub UpdateWorld(ByVal bForced As Boolean)

    ''' <summary>
    ''' All outputs besides the Boolean result come back through the ByRef arguments.
    ''' </summary>
    Function FindSymbolEx(ByVal sSymbol As String, ByRef sBaseSymbol As String, ByRef sName As String, _
                          ByRef sCountry As String, ByRef sExchange As String, ByRef sGroup As String, _
                          ByRef nSymbolType As enuSymbolType) As Boolean

    Sub ClickVote(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal nRec As Integer, _
                  ByVal oDP As IOTDP, ByVal oAnalyze As IAnalyze, _
                  ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)

    Sub ResetDataLoadStatistics()

    Function AddIndicatorColumnToConfigDatabase(ByVal sDatabaseField As String, ByVal sColumnName As String, _
                                                ByVal sDescription As String, ByVal nPosition As Integer, _
                                                ByVal sSettings As String, ByVal bProfile As Boolean, _
                                                ByVal bGlobal As Boolean) As Boolean

    Function RemoveColumnFromConfigDatabase(ByVal sColumnName As String, ByVal bProfile As Boolean, _
                                            ByVal bGlobal As Boolean) As Boolean

    ''' <summary>
    ''' The arrays are passed ByRef, so the implementation can size or replace the caller's arrays;
    ''' the Integer result is separate from them.
    ''' </summary>
    Function GetIndicatorColumns(ByRef asFields() As String, ByRef asSettings() As String) As Integer
End Interface

<Guid("C103FC60-3849-44A0-AD3F-2B1162A419C6")>
Public Structure TypeSymbolInfo
    ''' <summary>
    ''' BStr marshalling sends these strings to COM as BSTR values.
    ''' </summary>
    <MarshalAs(UnmanagedType.BStr)> Dim sCountry As String
    <MarshalAs(UnmanagedType.BStr)> Dim sExchange As String
    Dim nSymbolType As enuSymbolType
    <MarshalAs(UnmanagedType.BStr)> Dim sName As String
    <MarshalAs(UnmanagedType.BStr)> Dim sIndex As String
    <MarshalAs(UnmanagedType.BStr)> Dim sSector As String
    <MarshalAs(UnmanagedType.BStr)> Dim sGroup As String
    <MarshalAs(UnmanagedType.BStr)> Dim sSubGroup As String
    Dim dStartDate As Date
    Dim dEndDate As Date
    Dim fOpen As Single
    Dim fhigh As Single
    Dim fLow As Single
    Dim fClose As Single
    Dim fVOlume As Single
    Dim fPrevClose As Single
End Structure
