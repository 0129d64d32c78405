Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

''' <summary>
''' The charts' graphical objects (trend lines, text, alerts, fulcrums ...) kept per symbol in the profile
''' database, table GraphicalObjects (Symbol, Country, Exchange, SymbolType, GOData: a CPersistenceGO blob).
''' When a chart adds, changes or deletes an object, the symbol's blob is written again from the chart's
''' objects (its Graphs list).
''' </summary>
Public Class CGraphicalObjects

    Private Const TABLE_NAME As String = "GraphicalObjects"

    ''' <summary>
    ''' Returns the profile database. On every call it first scans the TableDefs and creates the
    ''' GraphicalObjects table if none matches, so callers never need to create it themselves.
    ''' </summary>
    Private Function Database() As dao.Database
        Dim db As dao.Database = goGlobals.gdbProfile
        Dim bExists As Boolean
        For Each td As dao.TableDef In db.TableDefs
            ' CompareMethod.Text makes the name match case-insensitive, so a table named with
            ' other casing counts as existing.
            If StrComp(td.Name, TABLE_NAME, CompareMethod.Text) = 0 Then bExists = True : Exit For
        Next
        If Not bExists Then db.Execute("CREATE TABLE " & TABLE_NAME & " (Symbol TEXT(50), Country TEXT(50), Exchange TEXT(50), SymbolType LONG, GOData LONGBINARY)")
        Return db
    End Function

    ''' <summary>
    ''' Appends the four-key WHERE clause to sSQL, so sSQL must end where a WHERE can follow, as in
    ''' "SELECT GOData FROM GraphicalObjects" or "DELETE FROM GraphicalObjects". The key values are
    ''' bound as parameters, not spliced into the SQL text.
    ''' </summary>
    Private Function SymbolQuery(ByVal sSQL As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As dao.QueryDef
        Dim qd As dao.QueryDef = Database().CreateQueryDef("", "PARAMETERS pSymbol TEXT, pCountry TEXT, pExchange TEXT, pSymbolType LONG; " & sSQL & _
            " WHERE Symbol = pSymbol AND Country = pCountry AND Exchange = pExchange AND SymbolType = pSymbolType")
        qd.Parameters("pSymbol").Value = sSymbol
        qd.Parameters("pCountry").Value = sCountry
        qd.Parameters("pExchange").Value = sExchange
        qd.Parameters("pSymbolType").Value = CInt(nSymbolType)
        Return qd
    End Function

    ''' <summary>The symbol's stored objects (Nothing when none).</summary>
    Public Function LoadGO(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As Byte()
        Dim rs As dao.Recordset = SymbolQuery("SELECT GOData FROM " & TABLE_NAME, sSymbol, sCountry, sExchange, nSymbolType).OpenRecordset(dao.RecordsetTypeEnum.dbOpenSnapshot)
        Dim abyBlob() As Byte = Nothing
        ' Only the first matching row is read. A NULL GOData gives Nothing, the same as a symbol
        ' with no row.
        If Not rs.EOF AndAlso Not IsDBNull(rs.Fields("GOData").Value) Then abyBlob = CType(rs.Fields("GOData").Value, Byte())
        rs.Close()
        Return abyBlob
    End Function

    ''' <summary>Stores the symbol's objects; Nothing removes them.</summary>
    Public Sub SaveGO(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal abyBlob() As Byte)
        ' Every row with the symbol's four keys is deleted before the insert, so this path leaves
        ' at most one row per symbol, and none when abyBlob is Nothing.
        SymbolQuery("DELETE FROM " & TABLE_NAME, sSymbol, sCountry, sExchange, nSymbolType).Execute()
        If abyBlob Is Nothing Then Exit Sub
        Dim qd As dao.QueryDef = Database().CreateQueryDef("", "PARAMETERS pSymbol TEXT, pCountry TEXT, pExchange TEXT, pSymbolType LONG, pData LONGBINARY; " & _
            "INSERT INTO " & TABLE_NAME & " (Symbol, Country, Exchange, SymbolType, GOData) VALUES (pSymbol, pCountry, pExchange, pSymbolType, pData)")
        qd.Parameters("pSymbol").Value = sSymbol
        qd.Parameters("pCountry").Value = sCountry
        qd.Parameters("pExchange").Value = sExchange
        qd.Parameters("pSymbolType").Value = CInt(nSymbolType)
        qd.Parameters("pData").Value = abyBlob
        qd.Execute()
    End Sub

    ''' <summary>Writes the symbol's blob from the chart's objects, with oAdded and without oRemoved.</summary>
    Private Sub SaveFromChart(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal oChart As Object, ByVal oAdded As IOTGraph, ByVal oRemoved As IOTGraph)
        Dim oPersist As New CPersistenceGO
        Dim lstGraphs As New List(Of IOTGraph)
        ' The list is a copy of the chart's Graphs, so adding or removing below never changes the
        ' chart itself.
        For Each oGraph As IOTGraph In oChart.Graphs
            lstGraphs.Add(oGraph)
        Next
        ' The Contains check keeps the added object from being stored twice when the chart already
        ' lists it.
        If oAdded IsNot Nothing AndAlso Not lstGraphs.Contains(oAdded) Then lstGraphs.Add(oAdded)
        If oRemoved IsNot Nothing Then lstGraphs.Remove(oRemoved)
        For Each oGraph As IOTGraph In lstGraphs
            ' Tag, chart and pattern graphs are never stored, and graphs with no settings blob are
            ' skipped as well.
            If oGraph.Type = enuGraphType.enuGraphType_Tag OrElse oGraph.Type = enuGraphType.enuGraphType_Chart OrElse oGraph.Type = enuGraphType.enuPattern Then Continue For
            Dim abySettings() As Byte = CType(oGraph.GetSettings(), Byte())
            If abySettings Is Nothing Then Continue For
            ' The area key is the chart zone as integer text (zone 2 is stored as "2"). That is
            ' the value that CPersistenceGO.EnumBegin filters by.
            oPersist.AddSBlob2BBlob(abySettings, abySettings.Length, CStr(CInt(oGraph.GetProperties(enuGraphProp.enuGraphPropChartZone))))
        Next
        ' With no objects left, BBlob is still 4 bytes holding a count of 0, not Nothing. A row
        ' therefore remains for the symbol.
        SaveGO(sSymbol, sCountry, sExchange, nSymbolType, oPersist.BBlob)
    End Sub

    Public Sub AddGraph(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal oGraph As IOTGraph, ByVal oChart As Object)
        SaveFromChart(sSymbol, sCountry, sExchange, nSymbolType, oChart, oGraph, Nothing)
    End Sub

    Public Sub ChangeGraph(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal oGraph As IOTGraph, ByVal oChart As Object)
        ' Neither an added nor a removed object is passed, so the blob is rebuilt from the chart's
        ' current objects with their current settings.
        SaveFromChart(sSymbol, sCountry, sExchange, nSymbolType, oChart, Nothing, Nothing)
    End Sub

    Public Sub DeleteGraph(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal oGraph As IOTGraph, ByVal oChart As Object)
        ' oGraph is dropped from the copied list, so it is left out even while the chart still
        ' holds it.
        SaveFromChart(sSymbol, sCountry, sExchange, nSymbolType, oChart, Nothing, oGraph)
    End Sub

End Class
