' Collects the fixed strings the library builds on: file names that are appended to folders, GUIDs
' giving each COM-visible class, interface, event set and enumeration its identity, and name
' tables for related indicator and system DLLs. Classes consume the GUIDs through attributes such
' as ComClass on frmUpdateRelease, which takes the class GUID and then the interface GUID. Option
' Strict Off permits late binding and implicit narrowing conversions in this file.
Option Strict Off
Option Explicit On

Imports AlbeTix

''' <summary>
''' Module members are shared and can be named without the module prefix anywhere in the project,
''' which is how the ComClass attribute on frmUpdateRelease refers to its two constants.
''' </summary>
Module modGUIDs
	
	''' <summary>
	''' Path to a strong-name key file (.snk). As a Friend constant it is fixed at compile time and
	''' visible only inside this assembly.
	''' </summary>
	Friend Const PROJECT_ASSEMBLY_KEY As String = "X:\VB60\Dlls\Core.snk"
	
	'database related stuff
    Friend Const OTMDB As String = "\OT.otd"
    Friend Const HELPFILENAME As String = "\OmniTrader_Help.chm"

	''' <summary>
	''' This one is Public, unlike the Friend constants around it, so code in other assemblies can
	''' read it too.
	''' </summary>
	Public Const WEBVERSION As String = "OT2008_URLs"
	
	' Assembly Guid
	Friend Const ASSEMBLY_GUID As String = "71152903-C2FF-4D7A-B517-CB4B0C6051CC"
	
	' CBook/Interface/Event IDs
	Friend Const CBookClassId As String = "064107BD-1100-4557-A374-57DF3C28C6E1"
	''' <summary>
	''' Each COM-visible class takes a class ID and an interface ID, plus an event ID only if it
	''' exposes events. Changing any value gives the class a new COM identity, so clients bound to
	''' the old one no longer find it.
	''' </summary>
	Friend Const CBookInterfaceId As String = "B024563C-72C7-4369-B5DD-5C372FD8C364"
	' CChart/Interface/Event IDs
	Friend Const CChartClassID As String = "8B926362-4C38-4b4e-BB1C-8897176B11D6"
	Friend Const CChartInterfaceID As String = "97316383-C43F-4602-86C4-3A368626E067"
	''' <summary>
	''' An event ID identifies the source interface through which COM clients receive the class's
	''' events.
	''' </summary>
	Friend Const CChartEventID As String = "D3E1B984-62EB-4d9f-8BAC-B8897AE8C933"
	' CChartTemplate/Interface/Event IDs
	Friend Const CChartTemplateClassID As String = "D3DDA1BF-D080-490F-894F-7CDC07268A46"
	Friend Const CChartTemplateInterfaceID As String = "3A4C1A79-7D22-48D8-BC60-4F528CC88075"
	Friend Const CChartTemplateEventID As String = "3081A7F7-EDE6-4F15-9906-461C74C052AD"
	' CChartTemplateMgr/Interface/Event IDs
	Friend Const CChartTemplateMgrClassID As String = "353C9395-E30D-427C-8351-D351BDBC5661"
	Friend Const CChartTemplateMgrInterfaceID As String = "760834B6-D4BC-41A3-BB29-E709BE68988F"
	'CCoreLib class ID
	Friend Const CCoreLibClassID As String = "5826C462-91DA-4123-859D-309FA58C693D"
	Friend Const CCoreLibInterfaceID As String = "FA41170F-90E9-461D-99E1-EC6669D56C97"
	' CForms/Interface/Event IDs
	Friend Const CFormsClassID As String = "D3F479C0-86AA-4A65-B65F-C40EFB4C8213"
	Friend Const CFormsInterfaceID As String = "0919D48E-1E88-48A4-B75F-B52E952EBFDC"
	' CPage/Interface/Event IDs
	Friend Const CPageClassId As String = "A96AB48B-18B2-435f-8C19-07FE2843D86E"
	Friend Const CPageInterfaceId As String = "61B792AA-025C-41ff-8F17-8FF61F495F86"
	' CTesting/Interface/Event IDs
	Friend Const CTestingClassId As String = "20F536E8-DB36-490B-AC08-5C890A50A40E"
	Friend Const CTestingInterfaceId As String = "FDD69176-B569-421D-B253-D85531EEC6E6"
	'ctlChart ID
	Friend Const ctlChartClassId As String = "AA84F262-30F4-46a1-AF67-10B278FE2299"
	Friend Const ctlChartInterfaceId As String = "5D997535-8AC1-4c70-91C6-39B8CFE3305A"
	Friend Const ctlChartEventId As String = "F9CE2764-20BF-4262-AE9F-942A82714C5E"
	' CSID/Interface/Event IDs
	Friend Const SIDClassID As String = "4633F2E4-2211-4CCE-92B0-4CAEFA48DC1C"
	Friend Const SIDinterfaceID As String = "B81D74FD-8E5C-45F6-AC23-30FD0481753F"
	Friend Const SIDEventID As String = "BA27514B-A6F6-48E2-8191-88E443804EC7"
	'toolpad MDI class
	Friend Const CToolPadMDIClassId As String = "E114F487-5FD1-444c-BC78-1E8D6642F00E"
	Friend Const CToolPadMDIInterfaceId As String = "FE0449E2-7C0B-4e9d-BED7-2EC616063269"
	
	' frm
	Friend Const frmChartClassID As String = "2E13D937-7669-48f1-B039-572B2714F829"
	Friend Const frmChartInterfaceID As String = "78E4A2E7-167B-45d3-8B3F-06CCAD7BA9CA"
	Friend Const frmChartEventID As String = "58BBED0F-2A08-4bf2-AAFE-F4056EC6B189"
	Friend Const frmDataPeriodsAddClassID As String = "027AF13C-D731-4981-B580-A61952074252"
	Friend Const frmDataPeriodsAddInterfaceID As String = "F3F5602F-8A11-43f1-A453-E028CE51D2A5"
	Friend Const frmEditNotesClassID As String = "C7589F19-F46F-42d9-97D9-49FD706A34A2"
	Friend Const frmEditNotesInterfaceID As String = "175A8958-04C6-4e8e-AA50-0F9716D05F94"
	Friend Const frmGameOptionsClassID As String = "57E1E922-07B2-418e-9070-C6DDD2B74B80"
	Friend Const frmGameOptionsInterfaceID As String = "C0A16C44-A58B-4baf-ACCC-06A39F4D9D84"
	Friend Const frmGameNewClassID As String = "F6ACC665-9644-4590-9459-18C39837F122"
	Friend Const frmGameNewInterfaceID As String = "D9C87F44-8767-4a55-B5DA-5DF11CE46AD1"
	Friend Const frmImportSettingsClassId As String = "F619CF93-C006-4D15-BB75-AEABF93FD0E8"
	Friend Const frmImportSettingsInterfaceId As String = "362CBCDD-5D98-4375-95F9-E976A3BBCEAD"
	Friend Const frmLabmodeBeginClassID As String = "79F5EF06-590E-41a7-8466-85FF2BA9EE9B"
	Friend Const frmfrmLabmodeBeginInterfaceID As String = "4E90E87E-1549-405d-A210-034656D3A633"
	Friend Const frmLabModeContinueClassID As String = "897742A2-7D81-432b-A3D9-90F813E8283E"
	Friend Const frmLabModeContinueInterfaceID As String = "1825BEFB-613F-487b-9345-08ECA9DAC56A"
	Friend Const frmMsgBoxDontShowAgainClassId As String = "95109F44-8E83-4603-9D57-393F549AC7DF"
	Friend Const frmMsgBoxDontShowAgainInterfaceId As String = "F0C632C6-5311-4144-BA86-064C09B87F87"
	Friend Const frmOptionsClassID As String = "F8526253-85EC-44b5-BE65-8E6CBE779974"
	Friend Const frmOptionsInterfaceID As String = "D2DE8D47-95BE-4bb1-9A09-0F51DF55715B"
	Friend Const frmProfileCopyClassID As String = "9599551A-F147-4805-AEA1-8D272CB5B5EB"
	Friend Const frmProfileCopyInterfaceID As String = "BECD86F9-34ED-4f2c-A338-F256DA11DD6B"
	Friend Const frmProfileDeleteClassID As String = "54002B9E-FA2A-4e5a-A863-8F61F50C4D7B"
	Friend Const frmProfileDeleteInterfaceID As String = "2119E94C-DA30-4c6a-BAEB-139B09B4BE23"
	Friend Const frmProfileNewClassID As String = "584809DD-F737-4e4e-8040-42E9401E7635"
	Friend Const frmProfileNewInterfaceID As String = "CB031412-8A0F-48ad-94C8-0C0D3631BF68"
	Friend Const frmProfileOpenClassID As String = "BAD6F9AE-0AE8-4128-BFAC-E0B997BF0CFA"
	Friend Const frmProfileOpenInterfaceID As String = "27BE87C2-FCB0-4d83-B6F4-208DAB693472"
	Friend Const frmStrategyNewClassID As String = "55BCA899-B737-46a6-A381-C921821127BE"
	Friend Const frmStrategyNewInterfaceID As String = "BF8532ED-F144-44f3-90CE-49E8681E49A1"
	Friend Const frmToDoListClassId As String = "60BC69C5-6D6A-45EF-8704-106B86A61680"
	Friend Const frmToDoListInterfaceId As String = "F688DE65-9E3D-4C92-9352-A47FDCBD12BF"
    Friend Const frmPlottableSettingsClassId As String = "8F653D23-B160-447A-9C4A-776A6945779A"
    Friend Const frmPlottableSettingsInterfaceId As String = "F51FAA85-F8D6-45ED-AF9F-F963B080033F"
	Friend Const frmPortfolioSimulationClassID As String = "1AE4BD83-BA88-4C74-96E2-F2E3150ED669"
	Friend Const frmPortfolioSimulationInterfaceID As String = "94FF09F4-64DB-406D-9EF5-D58A78A927B9"
    Friend Const CPortfolioSimulationClassID As String = "039C9BA0-499E-4D1C-BDAD-2D3E3E4D03B5"
    Friend Const CPortfolioSimulationInterfaceID As String = "33C14DCA-072E-482D-AE6B-B768B64E8E7B"
    Friend Const CHotStrategyFinderClassID As String = "22EB48CA-0373-4874-A430-DD30CA79425B"
    Friend Const CHotStrategyFinderInterfaceID As String = "2D88B26F-B028-47e4-883F-A540EC90D104"

	' control
	Friend Const CSecurityClassId As String = "2E8C43F3-1CB9-4439-BF17-278FAB547399"
	Friend Const CSecurityInterfaceId As String = "58E91B91-4A14-47CF-8106-4DBF71821AA9"
	Friend Const CSecurityEventID As String = "A97E5874-2DEC-4B41-B2B5-FE9F989DE1A6"
	
	' Directory Tree Class
	Friend Const CDirectoryTreeClassID As String = "3EF7CBFF-794F-4D58-A88D-4DB15F861051"
	Friend Const CDirectoryTreeInterfaceID As String = "0BDFE1F9-F406-4C7C-8AE5-17558C623797"
	
	' ctlcmbpattern
	Friend Const ctlCmbPC_GUID As String = "AB4668F5-729D-4545-82ED-67768743B5EF"
	
	' frm
	Friend Const frmAboutClassID As String = "A6D7B7A7-91A9-4CC9-A941-8AD1C86CA496"
	Friend Const frmAboutInterfaceID As String = "C6336354-5BBB-44FC-B491-B84DA3462C36"
	
	' frm
	Friend Const frmCustomSymbolStrategiesClassID As String = "E250E062-8844-4939-8757-EE0C1698EED2"
	Friend Const frmCustomSymbolStrategiesInterfaceID As String = "C7F5BDF7-AF75-4E77-AB5D-783D9723D26E"
	
	' mdiMain
	Friend Const mdiMainClassId As String = "DD7FF11A-DAC0-4217-BB7E-3B7F6690304F"
	Friend Const mdiMainInterfaceId As String = "375EA147-2FF0-4051-92A4-03644C53AA58"
	
	' CPlotTemplateCollectionCore
	Friend Const CPlotTemplateCollectionCoreClassId As String = "9A88451F-2E5D-4E5B-BDE1-5FC4F75DDCF4"
	Friend Const CPlotTemplateCollectionCoreInterfaceId As String = "738472E8-9E22-4128-B9E8-BAC4DF8FFFA5"
	
	
	' ctlCmbPC
	Friend Const ctlCmbPCClassId As String = "C08498BC-DDD7-4399-B73F-944DE998DD07"
	Friend Const ctlCmbPCInterfaceId As String = "B6393B19-41F9-4BAD-870C-2B6CBE2B3937"
	Friend Const ctlCmbPCEventID As String = "7BC1DFE7-DED8-4923-8548-09DB752024C1"
	
	' Forex Contract Namme Picker
	Friend Const frmForexContractClassID As String = "8E4EACEC-F2DE-4709-9589-5FC117D49D0F"
	Friend Const frmForexContractInterfaceID As String = "DE89CFDA-6240-4945-8F48-6BD96CEBCB86"
	Friend Const frmForexContractEventID As String = "FE12A643-F155-42c0-9A0B-AB7E9176A9DF"
	
    ''' <summary>
    ''' This pair is consumed by the ComClass attribute on frmUpdateRelease, class ID first and
    ''' interface ID second. No event ID is defined, so that form exposes no COM event interface.
    ''' </summary>
    Friend Const frmUpdateReleaseClassID As String = "59C74B7F-9D3C-47a8-9AA4-0DB204CC9904"
	Friend Const frmUpdateReleaseInterfaceID As String = "A69DACF1-5051-472b-8EB4-BDDD15F0D934"

    ''' <summary>
    ''' These GUIDs are for enumerations rather than classes, and they follow the same rule of
    ''' staying fixed once any client depends on them.
    ''' </summary>
    Friend Const enuEditChartGUID As String = "2CA510EC-C82C-4B81-822A-7DA89FD633D9"
    Friend Const enumQuestionStyleGUID As String = "F8806E92-3FC4-4E51-9C77-F1A67131EF51"
    Friend Const enumQuestionResultGUID As String = "DD8AEE6A-7530-4A42-9F63-BC43B14A83AC"
    Friend Const enuTemplateCategoryGUID As String = "4B33C1F7-EA81-4C13-86FD-D542E2A532A2"
    Friend Const enuTemplateUpdateGUID As String = "E0335E51-E52E-44B7-907C-E51205CDB2F6"

    ''' <summary>
    ''' ReadOnly fixes only the array reference; its single element can still be replaced at run
    ''' time. The leading backslash means the path is appended to a base folder.
    ''' </summary>
    Friend ReadOnly msLanguageDll() As String = {"\Dlls\OTLanguage2008.dll"}
    ''' <summary>
    ''' masProjectDLLs and masSystemDLLs run parallel to masProjectEnds: entry i of each list ends
    ''' with entry i of masProjectEnds. For example, index 1 pairs OTIndi2006. and OTSystems2006.
    ''' with 2006., and index 4 pairs VTIndi40. with 40. Inserting or reordering in one list without
    ''' the others breaks that match. The trailing dot leaves room for an extension to be appended.
    ''' </summary>
    Friend masProjectDLLs() As String = {"OTIndi2005.", "OTIndi2006.", "OTIndi2007.", "VTIndi30.", "VTIndi40."}
    Friend masSystemDLLs() As String = {"OTSystems2005.", "OTSystems2006.", "OTSystems2007.", "VTSystems30.", "VTSystems40."}
    ''' <summary>
    ''' There are five suffixes, one per entry of the two lists above. Removing an entry's suffix
    ''' leaves its base name; for example, OTIndi2005. minus 2005. is OTIndi.
    ''' </summary>
    Friend masProjectEnds() As String = {"2005.", "2006.", "2007.", "30.", "40."}

End Module
