Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

''' <summary>
''' The seasonality database (Database\season32.otd): the table Seasonality (Commodity, Period, Value) holds
''' each commodity's seasonal values by period number. CProcessLib opens it at start; the data packets of
''' futures get their commodity's values through Item.
''' </summary>
Public Class CSeasonality
    Implements IDisposable

    Private mdbSeason As dao.Database
    Private ReadOnly mcolData As New Dictionary(Of String, CSeasonalityData)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Opens the database; when bCreate and the file is absent, it is created empty.</summary>
    Public Sub New(ByVal sPath As String, ByVal bCreate As Boolean)
        If Not IO.File.Exists(sPath) Then
            If Not bCreate Then Exit Sub
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sPath.Replace("\"c, IO.Path.DirectorySeparatorChar)))
            mdbSeason = goDBEngine.CreateDatabase(sPath, ";LANGID=0x0409;CP=1252;COUNTRY=0")
            mdbSeason.Execute("CREATE TABLE Seasonality (Commodity TEXT(20), Period LONG, [Value] SINGLE, CONSTRAINT PrimaryKey PRIMARY KEY (Commodity, Period))")
        Else
            mdbSeason = goDBEngine.OpenDatabase(sPath)
        End If
    End Sub

    ''' <summary>The commodity's seasonal values, read once and kept; Nothing when the database has none.</summary>
    Public Function Item(ByVal sCommodity As String, ByVal bLoad As Boolean) As CSeasonalityData
        Dim oData As CSeasonalityData = Nothing
        Dim qd As dao.QueryDef
        Dim rs As dao.Recordset
        Dim lstValues As New List(Of Single)

        If mcolData.TryGetValue(sCommodity, oData) OrElse Not bLoad OrElse mdbSeason Is Nothing Then Return oData
        qd = mdbSeason.CreateQueryDef("", "PARAMETERS pCommodity TEXT; SELECT [Value] FROM Seasonality WHERE Commodity = pCommodity ORDER BY Period")
        qd.Parameters("pCommodity").Value = sCommodity
        rs = qd.OpenRecordset(dao.RecordsetTypeEnum.dbOpenSnapshot)
        Do While Not rs.EOF
            lstValues.Add(CSng(rs.Fields("Value").Value))
            rs.MoveNext()
        Loop
        rs.Close()
        If lstValues.Count = 0 Then Return Nothing
        oData = New CSeasonalityData(sCommodity, lstValues.ToArray)
        mcolData.Add(sCommodity, oData)
        Return oData
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If mdbSeason IsNot Nothing Then mdbSeason.Close()
        mdbSeason = Nothing
        mcolData.Clear()
    End Sub

End Class

''' <summary>One commodity's seasonal values.</summary>
Public Class CSeasonalityData
    Inherits CSeasonalityBase

    Private ReadOnly msCommodity As String
    Private ReadOnly mafData() As Single

    Public Sub New(ByVal sCommodity As String, ByVal afData() As Single)
        msCommodity = sCommodity
        mafData = afData
    End Sub

    Public Overrides ReadOnly Property Commodity() As String
        Get
            Return msCommodity
        End Get
    End Property

    Public Overrides ReadOnly Property Data() As Single()
        Get
            Return mafData
        End Get
    End Property

    Public Overrides ReadOnly Property NumRecs() As Integer
        Get
            Return mafData.Length
        End Get
    End Property

End Class
