Option Strict Off
Option Explicit On

Imports dao

Public Module modGlobals

	
	Public gsProductINI As String
	Public gsWinSysDir As String 'non-terminated C:\windows\system
	Public gsWinDir As String 'non-terminated C:\windows
	Public gsWinDrive As String 'C:\
	Public gsTempDir As String 'C:\windows\Temp
	Public gsProductDir As String 'the \Product\ directory
	Public gsAppPath As String

	Public gsCommonDir As String
	
	''' <summary>
	''' Single shared instances: every caller uses the same busy cursor, security helper and DAO
	''' engine.
	''' </summary>
	' One busy cursor for every part: AlbeTix.modMain.goMouse (which the parts reach) holds it. Friend, so that
	' files importing both AlbeTix and OTUtility2008 see one goMouse.
	Friend Property goMouse() As CBusy
		Get
			If AlbeTix.modMain.goMouse Is Nothing Then AlbeTix.modMain.goMouse = New CBusy
			Return TryCast(AlbeTix.modMain.goMouse, CBusy)
		End Get
		Set(ByVal value As CBusy)
			AlbeTix.modMain.goMouse = value
		End Set
	End Property
	Friend goSecurity As New CSecurityEx
	
	Private moDBEngine As New DBEngine
	' A property, so that callers may write goDBEngine() as well as goDBEngine.
	Public Property goDBEngine() As DBEngine
		Get
			Return moDBEngine
		End Get
		Set(ByVal value As DBEngine)
			moDBEngine = value
		End Set
	End Property
	
End Module
