Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

''' <summary>
''' The commitments-of-traders database (Database\cot32.otd): one row per commodity in the table
''' Commodities (Commodity, Exchange, Description). CProcessLib opens it at start; the data packets of
''' futures get their commodity's record through Item.
''' </summary>
Public Class CCOTData
    Implements IDisposable

    Private mdbCOT As dao.Database
    Private msPath As String
    Private ReadOnly mcolCommodities As New Dictionary(Of String, CCOTCommodityData)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Opens the database; when bCreate and the file is absent, it is created empty.</summary>
    Public Sub New(ByVal sPath As String, ByVal bCreate As Boolean)
        msPath = sPath
        If Not IO.File.Exists(sPath) Then
            If Not bCreate Then Exit Sub
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sPath.Replace("\"c, IO.Path.DirectorySeparatorChar)))
            mdbCOT = goDBEngine.CreateDatabase(sPath, ";LANGID=0x0409;CP=1252;COUNTRY=0")
            mdbCOT.Execute("CREATE TABLE Commodities (Commodity TEXT(20) CONSTRAINT PrimaryKey PRIMARY KEY, Exchange TEXT(20), Description TEXT(100))")
        Else
            mdbCOT = goDBEngine.OpenDatabase(sPath)
        End If
    End Sub

    Public ReadOnly Property DBFileName() As String
        Get
            Return msPath
        End Get
    End Property

    ''' <summary>The commodity's record, read once and kept; Nothing when the database has none.</summary>
    Public Function Item(ByVal sCommodity As String, ByVal bLoad As Boolean) As CCOTCommodityData
        Dim oData As CCOTCommodityData = Nothing
        Dim qd As dao.QueryDef
        Dim rs As dao.Recordset

        If mcolCommodities.TryGetValue(sCommodity, oData) OrElse Not bLoad OrElse mdbCOT Is Nothing Then Return oData
        qd = mdbCOT.CreateQueryDef("", "PARAMETERS pCommodity TEXT; SELECT Commodity, Exchange, Description FROM Commodities WHERE Commodity = pCommodity")
        qd.Parameters("pCommodity").Value = sCommodity
        rs = qd.OpenRecordset(dao.RecordsetTypeEnum.dbOpenSnapshot)
        If Not rs.EOF Then
            oData = New CCOTCommodityData(CStr(rs.Fields("Commodity").Value), CStr(rs.Fields("Exchange").Value & ""), CStr(rs.Fields("Description").Value & ""))
            mcolCommodities.Add(sCommodity, oData)
        End If
        rs.Close()
        Return oData
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If mdbCOT IsNot Nothing Then mdbCOT.Close()
        mdbCOT = Nothing
        mcolCommodities.Clear()
    End Sub

End Class

''' <summary>One commodity of the commitments-of-traders database.</summary>
Public Class CCOTCommodityData
    Inherits CCOTCommodityDataBase

    Private ReadOnly msCommodity As String
    Private ReadOnly msExchange As String
    Private ReadOnly msDescription As String

    Public Sub New(ByVal sCommodity As String, ByVal sExchange As String, ByVal sDescription As String)
        msCommodity = sCommodity
        msExchange = sExchange
        msDescription = sDescription
    End Sub

    Public Overrides ReadOnly Property Commodity() As String
        Get
            Return msCommodity
        End Get
    End Property

    Public Overrides ReadOnly Property Exchange() As String
        Get
            Return msExchange
        End Get
    End Property

    Public Overrides ReadOnly Property Description() As String
        Get
            Return msDescription
        End Get
    End Property

End Class
