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

    ''' <summary>
    ''' The fundamental fields (FundamentalCriteria, keyed by ShortName, the Symbols column of the
    ''' field), each with the sorted values of its column over the active symbols (the points of
    ''' the range finder) and their minimum and maximum.
    ''' </summary>
    Public Function GetFields(ByRef atFields() As TypeOmniField) As Integer
        Dim oDB As CClientDatabase = goDBCD.GetSymbolsDatabase("US", mnSymbolType)
        Dim oFields As New List(Of TypeOmniField)
        Dim tField As TypeOmniField
        Dim oValues As List(Of Double)

        atFields = New TypeOmniField(-1) {}
        If oDB Is Nothing Then Return 0
        Using oReader As IDataReader = oDB.GetDataReaderEx("SELECT * FROM [FundamentalCriteria] ORDER BY [ShortName]")
            Do While oReader.Read()
                tField = New TypeOmniField
                tField.sAbbreviation = ReaderText(oReader, "ShortName")
                tField.sName = ReaderText(oReader, "Name")
                If tField.sName.Length = 0 Then tField.sName = tField.sAbbreviation
                tField.sDescription = ReaderText(oReader, "Description")
                tField.nType = CType(CInt(Val(ReaderText(oReader, "FieldType"))), enuFieldType)
                tField.nDisplayType = CType(CInt(Val(ReaderText(oReader, "DisplayType"))), TypeOmniField.enuFieldDisplayType)
                tField.nWidth = CInt(Val(ReaderText(oReader, "Width")))
                oFields.Add(tField)
            Loop
        End Using
        For i As Integer = 0 To oFields.Count - 1
            tField = oFields(i)
            oValues = New List(Of Double)
            Try
                Using oReader As IDataReader = oDB.GetDataReaderEx("SELECT [" & tField.sAbbreviation.Replace("]", "") & "] FROM [Symbols] WHERE [Status] = 'A'")
                    Do While oReader.Read()
                        If Not IsDBNull(oReader(0)) AndAlso IsNumeric(oReader(0)) Then oValues.Add(CDbl(oReader(0)))
                    Loop
                End Using
            Catch ex As Exception
                ' A field without a Symbols column has no points.
            End Try
            oValues.Sort()
            tField.nNumPoints = oValues.Count
            tField.adPointValues = oValues.ToArray()
            If oValues.Count > 0 Then
                tField.decMin = CDec(oValues(0))
                tField.decMax = CDec(oValues(oValues.Count - 1))
            End If
            oFields(i) = tField
        Next i
        atFields = oFields.ToArray()
        Return oFields.Count
    End Function

    Private Shared Function ReaderText(ByVal oReader As IDataReader, ByVal sColumn As String) As String
        For i As Integer = 0 To oReader.FieldCount - 1
            If String.Compare(oReader.GetName(i), sColumn, True) = 0 Then
                If IsDBNull(oReader(i)) OrElse oReader(i) Is Nothing Then Return ""
                Return Convert.ToString(oReader(i), Globalization.CultureInfo.InvariantCulture)
            End If
        Next i
        Return ""
    End Function

    ''' <summary>
    ''' The industry codes the active symbols use in one Symbols column (MGSECT, MG_IG2, MG_IG3),
    ''' named from IndustryGroups (GroupID, GroupName; the code when it has no row).
    ''' </summary>
    Private Function GetIndustryCodes(ByVal sColumn As String, ByRef anIDs() As Integer, ByRef asNames() As String) As Integer
        Dim oDB As CClientDatabase = goDBCD.GetSymbolsDatabase("US", mnSymbolType)
        Dim colNames As New Dictionary(Of Integer, String)
        Dim oIDs As New List(Of Integer)
        Dim nID As Integer

        anIDs = New Integer(-1) {}
        asNames = New String(-1) {}
        If oDB Is Nothing Then Return 0
        Using oReader As IDataReader = oDB.GetDataReaderEx("SELECT * FROM [IndustryGroups]")
            Do While oReader.Read()
                If Integer.TryParse(ReaderText(oReader, "GroupID"), nID) Then colNames(nID) = ReaderText(oReader, "GroupName")
            Loop
        End Using
        Using oReader As IDataReader = oDB.GetDataReaderEx("SELECT DISTINCT [" & sColumn & "] FROM [Symbols] WHERE [Status] = 'A' ORDER BY [" & sColumn & "]")
            Do While oReader.Read()
                If Not IsDBNull(oReader(0)) AndAlso Integer.TryParse(CStr(oReader(0)), nID) AndAlso Not oIDs.Contains(nID) Then oIDs.Add(nID)
            Loop
        End Using
        anIDs = oIDs.ToArray()
        ReDim asNames(oIDs.Count - 1)
        For i As Integer = 0 To oIDs.Count - 1
            If colNames.ContainsKey(oIDs(i)) AndAlso colNames(oIDs(i)).Length > 0 Then asNames(i) = colNames(oIDs(i)) Else asNames(i) = CStr(oIDs(i))
        Next i
        Return oIDs.Count
    End Function

    Public Function GetSectors(ByRef anSectorIDs() As Integer, ByRef asSectorNames() As String) As Integer
        Return GetIndustryCodes("MGSECT", anSectorIDs, asSectorNames)
    End Function

    Public Function GetGroups(ByRef anGroupIDs() As Integer, ByRef asGroupNames() As String) As Integer
        Return GetIndustryCodes("MG_IG2", anGroupIDs, asGroupNames)
    End Function

    Public Function GetSubGroups(ByRef anSubGroupIDs() As Integer, ByRef asSubGroupNames() As String) As Integer
        Return GetIndustryCodes("MG_IG3", anSubGroupIDs, asSubGroupNames)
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
