''' <summary>
''' Collection of all the GUIDs used here and in the UserControls/Forms.
''' </summary>
''' <remarks></remarks>
Friend Module modGUIDs

    'ReportingEngine GUIDs
    Friend Const ASSEMBLY_GUID As String = "3AC6535E-4AA5-43D8-A3AD-7D7F6A3D488D"

    'CSecurity class GUIDs
    Friend Const CSecurityClassId As String = "AAED30AF-ADEE-4BF1-B61D-DE27D39A8929"
    ''' <summary>
    ''' Each class has its own class ID and interface ID. Only four of them, CSecurity, COrders,
    ''' CReportingEngineLib and ctlCmbPC, also have an event ID.
    ''' </summary>
    Friend Const CSecurityInterfaceId As String = "F4E26363-E981-4E68-9A95-1DAD9B28B56B"
    Friend Const CSecurityEventID As String = "7627E013-E915-4FAD-8FD7-CE4A8C6ABC34"

    'CEquity class GUIDs
    Friend Const CEquityClassId As String = "735309E3-9F6D-4F9A-B282-C23686B8257A"
    ''' <summary>
    ''' CEquity has no event ID, unlike CSecurity above.
    ''' </summary>
    Friend Const CEquityInterfaceId As String = "2006DBA9-46C9-4C35-AC9C-44BA7CFFA914"

    'CPerformanceDetail class GUIDs
    Friend Const CPerformanceDetailClassId As String = "7275882F-175F-45A4-B022-CF7C344E02BA"
    Friend Const CPerformanceDetailInterfaceId As String = "30D664FF-B2D7-4CB4-A8C6-9D5DBE24E79C"

    'CPerformanceSummary class GUIDs
    Friend Const CPerformanceSummaryClassId As String = "124DE824-6A30-4D37-A31A-9B9707AD2484"
    ''' <summary>
    ''' The summary and detail classes each keep separate IDs, though the viewer form handles both.
    ''' </summary>
    Friend Const CPerformanceSummaryInterfaceId As String = "D089B651-B12D-434F-B9C2-023222282006"

    'CPortfolio class GUIDs
    Friend Const CPortfolioClassId As String = "70580A36-C338-4A79-9FC4-F3F07D74846A"
    Friend Const CPortfolioInterfaceId As String = "1D50A557-D184-4676-B113-9985C6E584E9"

    'COrders class GUIDS
    Friend Const COrdersClassID As String = "0C1AC242-009D-479c-8293-DD10D376FBF2"
    ''' <summary>
    ''' These three use lowercase hex letters, which GUID parsing accepts the same as uppercase.
    ''' </summary>
    Friend Const COrdersInterfaceID As String = "F667FC7C-B169-48e1-A327-FD5055936113"
    ''' <summary>
    ''' The name ends in ID rather than Id; VB names are case-insensitive, so both spellings refer
    ''' to the same constant.
    ''' </summary>
    Friend Const COrdersEventID As String = "7FC55868-A49E-493a-AA6A-B9F5839CD038"

    'CVoteline class GUIDs
    Friend Const CVotelineClassId As String = "D0738916-1558-48A0-B441-2CBBA1542864"
    Friend Const CVotelineInterfaceId As String = "24F4E914-2259-47A0-AF73-5225171ED083"

    'CReportingEngineLib class GUIDs
    Friend Const CReportingEngineLibClassId As String = "D4507589-42C5-47E7-8F43-83E208460AC9"
    Friend Const CReportingEngineLibInterfaceId As String = "50B4A7A2-2524-407C-8914-B405FECED38F"
    Friend Const CReportingEngineLibEventID As String = "ED8814DF-3625-4D57-B269-0804676C24BA"

    'ctlCmbPC UserControl GUIDs
    Friend Const ctlCmbPC_GUID As String = "EAE30E0C-C921-4DAA-9D49-C51683041AB0"
    ''' <summary>
    ''' ctlCmbPC has a fourth value, ctlCmbPC_GUID, besides its class, interface and event IDs.
    ''' </summary>
    Friend Const ctlCmbPCClassId As String = "6077B71A-7184-49DB-8248-30720B21EEBC"
    Friend Const ctlCmbPCInterfaceId As String = "D02F5B94-E27F-4227-AFB4-C915A13818A6"
    Friend Const ctlCmbPCEventID As String = "2D223502-C7BD-4CFA-88AC-F1F437272744"

End Module
