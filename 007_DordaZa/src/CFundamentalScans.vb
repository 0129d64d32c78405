Imports AlbeTix

''' <summary>
''' The fundamental side of OmniScan for one symbol type: the fundamental fields (FundamentalCriteria
''' of the symbols database) and the industry sectors, groups and subgroups (IndustryGroups).
''' FieldsUpdated tells the lists that field values changed.
''' </summary>
Public Class CFundamentalScans

    Public Event FieldsUpdated()

    Private mnSymbolType As enuSymbolType
    Private mbInitialized As Boolean

    Public Sub New(ByVal nSymbolType As enuSymbolType)
        mnSymbolType = nSymbolType
    End Sub

    Public Sub Initialize()
        mbInitialized = True
    End Sub

    Public Sub Terminate()
        mbInitialized = False
    End Sub

    Public Sub RaiseFieldsUpdatedEvent()
        RaiseEvent FieldsUpdated()
    End Sub

    Public Function GetFields(ByRef atFields() As TypeOmniField) As Integer
        Throw New NotImplementedException()
    End Function

    Public Function GetSectors(ByRef anSectorIDs() As Integer, ByRef asSectorNames() As String) As Integer
        Throw New NotImplementedException()
    End Function

    Public Function GetGroups(ByRef anGroupIDs() As Integer, ByRef asGroupNames() As String) As Integer
        Throw New NotImplementedException()
    End Function

    Public Function GetSubGroups(ByRef anSubGroupIDs() As Integer, ByRef asSubGroupNames() As String) As Integer
        Throw New NotImplementedException()
    End Function

End Class

''' <summary>
''' The batch download of end-of-day data. While it replaces database files it asks the holders of
''' open database objects to release and then reopen them.
''' </summary>
<ComClass(CBatchDownloadClassID, CBatchDownloadInterfaceID, CBatchDownloadEventID)> Public Class CBatchDownload

    Public Event ReleaseDatabaseObjects()
    Public Event ReOpenDatabaseObjects()

    Protected Sub OnReleaseDatabaseObjects()
        RaiseEvent ReleaseDatabaseObjects()
    End Sub

    Protected Sub OnReOpenDatabaseObjects()
        RaiseEvent ReOpenDatabaseObjects()
    End Sub

End Class

''' <summary>
''' The licence flags this library reads. Initialize asks the host to authorize each product
''' through its event (a fresh random key and a descriptor per product); a flag is True only when
''' the host's handler marked the descriptor authorized, so with no handler everything stays off.
''' </summary>
Public Class CSecurity

    Public Event AuthorizeGroupTrader(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)

    Private mbAuthorizedGroupTrader As Boolean

    Public Sub Initialize()
        Dim abKey(127) As Byte
        Dim oRandom As New Random()
        oRandom.NextBytes(abKey)
        Dim oSecurityDescriptor As New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeGroupTrader(abKey, oSecurityDescriptor)
        mbAuthorizedGroupTrader = oSecurityDescriptor.Authorized
    End Sub

    Friend Function AuthorizedGroupTrader() As Boolean
        Return mbAuthorizedGroupTrader
    End Function

End Class
