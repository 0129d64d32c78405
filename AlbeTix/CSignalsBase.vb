' Abstract base for signal collections in which every member is MustOverride, so subclasses hold
' all storage and logic. Five of its seven members also serve as the IOTSignals implementation.
' AcceptableSignals and the three-argument AddSignal overload are declared only on the class, so
' callers holding only an IOTSignals reference cannot reach them.
Option Strict On
Option Explicit On

Public MustInherit Class CSignalsBase
	Implements IOTSignals
	
#Region "ENUMERATIONS"
	''' <summary>
	''' The Guid attribute gives this enum a fixed identity when it is exposed to COM.
	''' </summary>
	<System.Runtime.InteropServices.Guid("26D61E0E-B1FA-440E-8A4C-E98FF9053EE2")> _
	Public Enum enumAcceptableSignals
		enuLongs
		enuShorts
		enuBoth
	End Enum
#End Region
	
	
	
	
	Public MustOverride Property AcceptableSignals() As enumAcceptableSignals
	
	Public MustOverride Sub AddSignal(ByVal nSignal As enuSignals, ByVal nRec As Integer) Implements IOTSignals.AddSignal
	
	Public MustOverride Sub AddSignal(ByVal nSignal As enuSignals, ByVal fValue As Single, ByVal nRec As Integer)
	
	Public MustOverride Sub AddSignalToPlot(ByVal nSignal As enuSignals, ByVal nRec As Integer, ByVal fPlotAtValue As Single, ByVal nZone As enuPCDChartZone) Implements IOTSignals.AddSignalToPlot
	
	Public MustOverride Function GetNextTradeEx(ByVal nStartRec As Integer, ByRef nEntryRec As Integer, ByRef nExitRec As Integer, ByRef nNextEntryRec As Integer, ByRef nLastExitRec As Integer, ByRef fEntryValue As Single, ByRef bLong As Boolean) As Boolean Implements IOTSignals.GetNextTradeEx
	
	Public MustOverride Sub Reset() Implements IOTSignals.Reset

	Public MustOverride ReadOnly Property LastSignal() As enuSignals Implements IOTSignals.LastSignal
	
End Class
