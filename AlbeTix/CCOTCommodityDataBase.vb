Option Strict Off
Option Explicit On

''' <summary>
''' Base of the IOTCOTCommodityData implementations: each member implements IOTCOTCommodityData and is supplied by the subclass.
''' </summary>
Public MustInherit Class CCOTCommodityDataBase
	Implements IOTCOTCommodityData

	Public MustOverride ReadOnly Property Commodity() As String Implements IOTCOTCommodityData.Commodity
	Public MustOverride ReadOnly Property Exchange() As String Implements IOTCOTCommodityData.Exchange
	Public MustOverride ReadOnly Property Description() As String Implements IOTCOTCommodityData.Description

	''' <summary>
	''' The commodity's weekly reports, oldest first (OTIndi2008's COT calculation and indicators read them): each
	''' has its date and the net long position (long minus short contracts) of the commercial (nGroup 0),
	''' non-commercial (1) and non-reportable (2) traders. None until the subclass loads them.
	''' </summary>
	Public Overridable ReadOnly Property NumReports() As Integer
		Get
			Return 0
		End Get
	End Property
	Public Overridable ReadOnly Property ReportDate(ByVal nReport As Integer) As Date
		Get
			Throw New ArgumentOutOfRangeException("nReport")
		End Get
	End Property
	Public Overridable ReadOnly Property NetLongs(ByVal nReport As Integer, ByVal nGroup As Integer) As Single
		Get
			Throw New ArgumentOutOfRangeException("nReport")
		End Get
	End Property

End Class
