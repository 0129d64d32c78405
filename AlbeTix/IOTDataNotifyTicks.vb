Option Strict On
Option Explicit On

''' <summary>
''' Interface used by classes that wish to be informed about new RT ticks
''' </summary>
<Runtime.InteropServices.Guid("57D4D812-3AE2-459B-BA61-2A56E1AEF411")> _
Public Interface IOTDataNotifyTicks
	''' <summary>
	''' afTicks and adTimes are parallel ByRef arrays of trade values and their times.
	''' </summary>
	Sub NotifyTrades(ByVal oRTData As IOTRTData, ByRef afTicks() As Single, ByRef adTimes() As Date)
	ReadOnly Property Name() As String
End Interface
