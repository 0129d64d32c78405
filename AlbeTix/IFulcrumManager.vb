' Creates, edits, deletes and lists fulcrums. Adding or editing one takes the chart graph or
' symbol with its data object, and UpdateFulcrum and UpdateGraph take a data object and graph.
' Fulcrums returns them in a SortedList. FulcrumState fills a trade-plan state structure for a
' symbol through its ByRef argument.
Imports Livecharts.Interface

<System.Runtime.InteropServices.Guid("464E74D6-B32E-4eb0-8845-C3E87BBA6CBE")> _
Public Interface IFulcrumManager
    Inherits IDisposable
    Function ActiveFulcrumExists(ByVal sSymbol As String, ByVal sCountry As String, _
    ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As Boolean
    Sub AddFulcrum(ByVal oGraph As IOTGraph, ByVal oSymbol As INSSymbol, ByVal oDP As CNSDPBase, _
    ByVal dCreationDate As Date, ByVal sProfile As String)
    Function UpdateFulcrum(ByVal oDP As CNSDPBase, ByVal oGraph As IOTGraph) As Boolean
    Function EditFulcrum(ByVal nFulcrumID As Integer, ByVal oSymbol As INSSymbol, ByVal oDP As CNSDPBase, _
        ByVal sProfile As String) As Boolean
    Function DeleteFulcrum(ByVal nFulcrumID As Integer) As Boolean
    Function ClearFulcrums() As Boolean
    Sub ShowFulcrumList()
    Sub CloseEditSession(ByVal sSymbol As String, ByVal sCountry As String, _
                         ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
    Sub CloseAnyEditSession()
    Sub FulcrumState(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByRef tStateInfo As ITradePlan.TypeTradePlanState)
    Function UpdateGraph(ByVal oDP As CNSDPBase, ByVal oGraph As IOTGraph) As Boolean
    Function FulcrumLoaded(ByVal nFulcrumID As Integer) As Boolean
    Function Fulcrums() As System.Collections.SortedList
End Interface
