''' <summary>
''' Holds the project name constants, the label for all strategies, and two shared objects that the
''' whole assembly can reach.
''' </summary>
Module modMain

	Friend Const PROJECT_NAME As String = "Reporting Engine"
	Friend Const PROJECT_NAME_SHORT As String = "ReportingEngine"
    Friend Const PROJECT_NAMESPACE As String = "OTReportingEngine2008"
    Friend Const PROJECT_ASSEMBLY_KEY As String = "X:\VB60\Dlls\ReportingEngine.snk"

	Friend Const ALLSTRATEGIES As String = "All Strategies"

	Friend goReportingEngineLib As CReportingEngineLib
	Friend goSecurity As CSecurity

End Module
