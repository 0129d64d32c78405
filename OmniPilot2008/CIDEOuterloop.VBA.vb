Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTOmniPilotLanguage2008

Partial Friend Class CIDEOuterloop

	''' <summary>
	''' Joins the pilot language to this IDE: its control and log, the main program's start and
	''' close (OTStarted / OTClosing), and the script's event subscriptions (OmniPilot.On...), which
	''' the IDE's timers (moNotifyControl) and the main program's notifications (moNotifyOTEvents) serve.
	''' </summary>
	Private Sub InitializeVBA()
		_modOTInteraction._InitializeOmniPilotLanguage(moUserControl, AddressOf CUtil.LogActionOP)
		AddHandler _modOTInteraction.OTStartedEvent, AddressOf OTStarted
		AddHandler _modOTInteraction.OTClosingEvent, AddressOf OTClosing
		OmniPilot._InitializeOTSubscribe(AddressOf moNotifyControl.SubscribeOnTime, AddressOf moNotifyControl.SubscribeOnEvery, _
			AddressOf moNotifyOTEvents.SubscribeOnSignal, AddressOf moNotifyOTEvents.SubscribeOnOrder, AddressOf moNotifyOTEvents.SubscribeOnAlert, _
			AddressOf moNotifyOTEvents.SubscribeOnBroker, AddressOf moNotifyOTEvents.SubscribeOnPosition)
		' The main program may already run in this process.
		If _modOTInteraction.OTStarted() Then OTStarted(goSignalWatch, goWalkForward, goBrokerage)
	End Sub

	''' <summary>Runs the script routine sMethod (no arguments) of the script file sFile; False when the scripts are not built or it has none.</summary>
	Friend Function RunScript(ByVal sFile As String, ByVal sMethod As String) As Boolean
		If Not MethodExists(GetModuleName(sFile), sMethod, System.Type.EmptyTypes) Then Return False
		Return Invoke(GetModuleName(sFile), sMethod, New Object() {})
	End Function

End Class
