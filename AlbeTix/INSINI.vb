' Declares a settings store that Initialize binds to a DAO database and a path. It offers typed
' save and load pairs keyed by section and item, plus deletion of sections and items. It also has
' INI-file string and Boolean helpers that name their file on each call, and copying a table from
' an external database.
Option Strict On
Imports System.Runtime.InteropServices
''' <summary>
''' Passing False makes use of this interface a compiler warning rather than an error.
''' </summary>
<Obsolete("Please use CINI directly. INSINI is only meant to be used in VB60!", False)> _
<Guid("EA620CFE-F78C-42be-9B92-84D2A69160D4")> _
Public Interface INSINI


    ''' <summary>
    ''' Takes a DAO database and a path, while the typed calls below take only a section and an
    ''' item.
    ''' </summary>
    Sub Initialize(ByVal oDB As dao.Database, ByVal sPath As String)
    Sub DeleteSection(ByVal sSection As String)
    Sub DeleteItem(ByVal sSection As String, ByVal sItem As String)
    ''' <summary>
    ''' Dispose is declared here directly and the interface does not inherit IDisposable, so a Using
    ''' block will not accept a variable typed as INSINI.
    ''' </summary>
    Sub Dispose()

    Sub SaveDate(ByVal sSection As String, ByVal sItem As String, ByVal dData As Date)
    ''' <summary>
    ''' Each Load takes a default of its own type, mirroring the Save declared just before it.
    ''' </summary>
    Function LoadDate(ByVal sSection As String, ByVal sItem As String, ByVal dDefaultData As Date) As Date
    Sub SaveString(ByVal sSection As String, ByVal sItem As String, ByVal sData As String)
    Function LoadString(ByVal sSection As String, ByVal sItem As String, ByVal sDefaultData As String) As String
    Sub SaveBoolean(ByVal sSection As String, ByVal sItem As String, ByVal bData As Boolean)
    Function LoadBoolean(ByVal sSection As String, ByVal sItem As String, ByVal bDefaultData As Boolean) As Boolean
    Sub SaveLong(ByVal sSection As String, ByVal sItem As String, ByVal nData As Integer)
    Function LoadLong(ByVal sSection As String, ByVal sItem As String, ByVal nDefaultData As Integer) As Integer
    Sub SaveSingle(ByVal sSection As String, ByVal sItem As String, ByVal fData As Single)
    Function LoadSingle(ByVal sSection As String, ByVal sItem As String, ByVal fDefaultData As Single) As Single
    Sub SaveBlob(ByVal sSection As String, ByVal sItem As String, ByVal oBlob As Object)
    ''' <summary>
    ''' LoadBlob takes an Object argument as well as returning an Object.
    ''' </summary>
    Function LoadBlob(ByVal sSection As String, ByVal sItem As String, ByVal oBlob As Object) As Object

    ''' <summary>
    ''' These helpers take the file path as their first argument on every call.
    ''' </summary>
    Sub SaveStringToIniVB6(ByVal sPath As String, ByVal sSection As String, ByVal sItem As String, ByVal sValue As String)
    Function LoadStringFromIniVB6(ByVal sPath As String, ByVal sSection As String, ByVal sItem As String, ByVal sDefault As String) As String
    Function LoadStringBooleanFromIni(ByVal sPath As String, ByVal sSection As String, _
                                      ByVal sItem As String, ByVal bDefault As Boolean) As Boolean
    Sub SaveStringBooleanToIni(ByVal sPath As String, ByVal sSection As String, _
                               ByVal sItem As String, ByVal bNewValue As Boolean)

    ''' <summary>
    ''' Takes its destination database explicitly, along with a table, a source name and a section,
    ''' and reports through Boolean.
    ''' </summary>
    Function CopyTableDataFromExternalDB(ByVal dbDest As dao.Database, ByVal sTable As String, ByVal sSourceName As String, ByVal sSection As String) As Boolean
End Interface
