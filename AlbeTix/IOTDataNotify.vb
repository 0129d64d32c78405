Option Strict On
Option Explicit On

''' <summary>
''' Data notification interface, implemented by whom ever needed OT data to inform that 
''' those data have changed. OTDataManager calls these functions and it provides IOTRTData
''' to the caller so that he (the caller) gets the DP or data from that interface.
''' </summary>
<Runtime.InteropServices.Guid("A505672C-8884-48FA-9B94-1BFA653836C6")> _
Public Interface IOTDataNotify
	''' <summary>
	''' Each call passes its IOTRTData source, so one listener can serve several data streams and
	''' tell them apart.
	''' </summary>
	Sub NotifyTick(ByVal oRTData As IOTRTData, ByVal bTrade As Boolean, ByVal bLastTick As Boolean)
	''' <summary>
	''' nNumBars is an Integer count for the given periodicity and compression.
	''' </summary>
	Sub NotifyBars(ByVal oRTData As IOTRTData, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nNumBars As Integer)
	Sub NotifyChange(ByVal oRTData As IOTRTData, ByVal nMessage As enuDataChangedType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
	ReadOnly Property Name() As String
	ReadOnly Property IsChart() As Boolean
End Interface
