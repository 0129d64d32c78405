Imports AlbeTix

''' <summary>
''' The OmniScan cache: one file holding the last bars (MaxNumBars, ONEFILE_MAX_BARS by default)
''' of every symbol of the list, built from the history database and read by the technical scans
''' and, when loaded, used to check a chart's data. Status callbacks report its building.
''' </summary>
Public Class COneHistoryFile

    Public Delegate Sub DelegateStatus(ByVal sMessage As String)
    Public Delegate Sub DelegateProgress(ByVal nProgress As Integer)
    Public Delegate Function DelegateIsCancelled() As Boolean
    Public Delegate Sub DelegateEnableCancel(ByVal bEnable As Boolean)

    Private mbInitialized As Boolean
    Private mbLoaded As Boolean
    Private mbReadOnly As Boolean
    Private mnMaxNumBars As Integer = ONEFILE_MAX_BARS
    Private moStatus As DelegateStatus
    Private moProgress As DelegateProgress
    Private moIsCancelled As DelegateIsCancelled
    Private moEnableCancel As DelegateEnableCancel

    Public Sub Initialize(ByVal bReadOnly As Boolean)
        mbReadOnly = bReadOnly
        mbInitialized = True
    End Sub

    Public Sub InitializeStatus(ByVal oStatus As DelegateStatus, ByVal oProgress As DelegateProgress, ByVal oIsCancelled As DelegateIsCancelled, ByVal oEnableCancel As DelegateEnableCancel)
        moStatus = oStatus
        moProgress = oProgress
        moIsCancelled = oIsCancelled
        moEnableCancel = oEnableCancel
    End Sub

    Public Sub Terminate()
        Unload()
        mbInitialized = False
    End Sub

    Public ReadOnly Property Initialized() As Boolean
        Get
            Return mbInitialized
        End Get
    End Property

    Public ReadOnly Property Loaded() As Boolean
        Get
            Return mbLoaded
        End Get
    End Property

    Public Property MaxNumBars() As Integer
        Get
            Return mnMaxNumBars
        End Get
        Set(ByVal Value As Integer)
            mnMaxNumBars = Value
        End Set
    End Property

    Public Sub Unload()
        mbLoaded = False
    End Sub

    ''' <summary>
    ''' Brings the cache up to the latest quotes, corrections and splits.
    ''' </summary>
    Public Sub RefreshCache()
        Throw New NotImplementedException()
    End Sub

    Public Function Exists() As Boolean
        Throw New NotImplementedException()
    End Function

    Public Sub Create()
        Throw New NotImplementedException()
    End Sub

    Public Sub Load()
        Throw New NotImplementedException()
    End Sub

    Public Function EndDate() As Date
        Throw New NotImplementedException()
    End Function

    Public Function LoadHistory(ByVal tSymbol As TypeSymbol, ByVal dDate As Date, ByRef adDate() As Date, ByRef afOpen() As Single, _
        ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, _
        ByRef afOpenInt() As Single, ByRef nNumBars As Integer) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Sub CheckFixSymbolData(ByVal tSymbol As TypeSymbol, ByRef nNumBars As Integer, ByRef adDate() As Date, ByRef afOpen() As Single, _
        ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single)
        Throw New NotImplementedException()
    End Sub

End Class
