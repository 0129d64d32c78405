' Abstract seasonality source whose subclasses supply the commodity name, a Single array and a
' record count.
Option Strict On
Option Explicit On

Public MustInherit Class CSeasonalityBase
	Implements IOTSeasonalityData
	
	Public MustOverride ReadOnly Property Commodity() As String Implements IOTSeasonalityData.Commodity
	
	Public MustOverride ReadOnly Property Data() As Single()
	
	Public MustOverride ReadOnly Property NumRecs() As Integer
	
End Class
