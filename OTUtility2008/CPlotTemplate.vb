Option Strict Off
Option Explicit On

''' <summary>
''' One plot of a chart template: its type, the chart zone it goes in (-1 for any), the plottable
''' with its settings, and the ProgID (and sub-ProgID) of the indicator, system or strategy it shows.
''' </summary>
Public Class CPlotTemplate
    Implements IDisposable

    Private mnType As enuPlotType
    Private mnPlotArea As enuPCDChartZone = enuPCDChartZone.enuChartZoneNone
    Private moPlottable As INSPlottable
    Private msProgID As String = ""
    Private mnSubProgId As Integer

    Public Sub New(ByVal nType As enuPlotType)
        MyBase.New()
        mnType = nType
    End Sub

    Public Sub New(ByVal nPlotArea As enuPCDChartZone, ByVal nType As enuPlotType, ByVal oPlottable As INSPlottable, ByVal sProgId As String)
        Me.New(nPlotArea, nType, oPlottable, sProgId, 0)
    End Sub

    Public Sub New(ByVal nPlotArea As enuPCDChartZone, ByVal nType As enuPlotType, ByVal oPlottable As INSPlottable, ByVal sProgId As String, ByVal nSubProgId As Integer)
        MyBase.New()
        mnPlotArea = nPlotArea
        mnType = nType
        moPlottable = oPlottable
        msProgID = sProgId
        mnSubProgId = nSubProgId
    End Sub

    Public Property Type() As enuPlotType
        Get
            Return mnType
        End Get
        Set(ByVal value As enuPlotType)
            mnType = value
        End Set
    End Property

    Public Property PlotArea() As enuPCDChartZone
        Get
            Return mnPlotArea
        End Get
        Set(ByVal value As enuPCDChartZone)
            mnPlotArea = value
        End Set
    End Property

    Public Property Plottable() As INSPlottable
        Get
            Return moPlottable
        End Get
        Set(ByVal value As INSPlottable)
            moPlottable = value
        End Set
    End Property

    Public Property ProgID() As String
        Get
            Return msProgID
        End Get
        Set(ByVal value As String)
            msProgID = value
        End Set
    End Property

    Public Property SubProgId() As Integer
        Get
            Return mnSubProgId
        End Get
        Set(ByVal value As Integer)
            mnSubProgId = value
        End Set
    End Property


    ''' <summary>Makes this an empty plot of type nType: no plottable, no ProgID, any chart zone.</summary>
    Public Sub Reset(ByVal nType As enuPlotType)
        mnType = nType
        mnPlotArea = enuPCDChartZone.enuChartZoneNone
        moPlottable = Nothing
        msProgID = ""
        mnSubProgId = 0
    End Sub

    ''' <summary>A copy that shares the plottable.</summary>
    Public Function Clone() As CPlotTemplate
        Return CType(MemberwiseClone(), CPlotTemplate)
    End Function

    ''' <summary>Releases the plottable reference; the collection disposes the plottable itself.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        moPlottable = Nothing
    End Sub

End Class
