Option Strict Off
Option Explicit On

Imports dao

Module modGlobals

	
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
	Public goMouse As New CBusy
	Public goSecurity As New CSecurityEx
	
	Public goDBEngine As New DBEngine
	
End Module
