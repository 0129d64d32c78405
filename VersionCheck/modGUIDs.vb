' Declares GUID strings as Friend constants, visible only inside this assembly and grouped by the
' comments above each set. Nothing here runs, so each value takes effect only where other code
' reads the constant by name, and changing one changes that identity everywhere it is used.
Option Strict Off
Option Explicit On
Module modGUIDs

	'VCHECK.DLL (app.major.minor, ie. 3.0.1)
	Friend Const ASSEMBLY_GUID As String = "CBFCC750-26D4-44B4-AF92-BBFFC513F4AA"
	
	'WINAPI.DLL defintions
	Friend Const INSINIGUID As String = "038A0D4F-8C07-4d57-A1F0-2287BAF8A676"
	Friend Const INSDisplaySettingsGUID As String = "97B4B5B8-8AF8-42f5-8DF3-D43BA1C3343F"
	
	''' <summary>
	''' Class and interface IDs come in pairs for each type, and every GUID here must stay distinct
	''' from all the others.
	''' </summary>
	Friend Const CIniClassId As String = "4581A585-F5FC-4426-B13B-DABC7CA6D897"
	Friend Const CIniInterfaceId As String = "C7814A25-245C-42F2-AEA8-49E358F94E21"
	
	Friend Const CBusyClassId As String = "10E9F54C-6024-4e07-B245-4A61DEE9D05B"
	Friend Const CBusyInterfaceId As String = "5AC8AE04-39A4-46a8-878B-1CFEC8D5A575"
	Friend Const enuMousePointers_GUID As String = "587AA4AC-7F47-44D7-A6EA-46DB726B2308"
	Friend Const INSMouseCBGUID As String = "36CB2AD0-645D-4471-94DA-65BCC61F5BBA"
	Friend Const INSMouseGUID As String = "5301FDEB-C411-405D-A989-B23AC1257044"
	Friend Const INSMouseFormGUID As String = "6FA032BD-1995-4b8c-A6A3-9D97F58E4E19"
	Friend Const IOTProcessStatusGUID As String = "F15110C7-7969-4de1-9AE4-66B2D06ADB3C"
	
	Friend Const enuOSVersion_GUID As String = "7F1F9F8A-B379-4316-B402-3318E3A29636"
	Friend Const ListItem_GUID As String = "47BDE968-8532-4DB3-8DB8-A188DCD5FF09"
    Friend Const enuLineStyle_GUID As String = "16841EA0-0907-4bda-A0C5-201C703216EF"

End Module
