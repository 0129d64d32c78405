Option Strict Off
Option Explicit On

''' <summary>
''' The project name and namespace constants are plain strings. They must be kept in step with the
''' actual namespace by hand.
''' </summary>
Module modMain

	'****
	'This is the name of our project
	'****
	Friend Const PROJECT_NAME As String = "Brokerage Engine Library"
    '****
    'This is the short name
    '****
    Friend Const PROJECT_NAME_SHORT As String = "BrokerageEngine"
    '****
    'This is the namespace we live under
    '****
    Friend Const PROJECT_NAMESPACE As String = "OTBrokerageEngine2008"
	'****
	'This holds our assembly strongname key
	'****
	Friend Const PROJECT_ASSEMBLY_KEY As String = "X:\VB60\Dlls\BrokerageKey.snk"

    '****
    'The global project security object
    '****
    Friend goSecurity As CSecurity

End Module
