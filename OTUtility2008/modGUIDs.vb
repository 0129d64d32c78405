' Holds the fixed identifier strings for this assembly's types, one Friend string constant per
' identity, so they can be used anywhere inside the assembly but not outside it. Most entries come
' as a ClassId and InterfaceId pair named after one type. The menu, context-menu and combo-control
' groups add a third EventID string, and the remaining names carry a _GUID suffix and stand alone.
' Every value is thirty-two hex digits in the 8-4-4-4-12 grouping without braces, and the letter
' case varies between entries, which GUID parsing ignores.
Option Strict Off
Option Explicit On

Friend Module modGUIDs

    ''' <summary>
    ''' This one stands apart from the per-type constants and has no ClassId or InterfaceId partner.
    ''' </summary>
    Friend Const ASSEMBLY_GUID As String = "0D6CA2D4-EE3E-4B94-B9EF-209DFFC2ED3D"

    'Attention: The following GUID are required by public classes in this assembly that
    '           are registered (public and not noncreatable). There is no collision risk
    '           because this assembly is created by the same supplier and all GUID are unique.

    Friend Const CBusyClassId As String = "83B89642-1A01-4ece-907A-6107842F9DEC"
    Friend Const CBusyInterfaceId As String = "8499AE1A-6865-4f19-8449-D8CEEFC49845"

    Friend Const CClipBoardClassId As String = "FED14E43-B12B-4f99-AE8D-86DAF2C16A63"
    Friend Const CClipBoardInterfaceId As String = "C43B65E6-554D-4e04-A90C-AC5B20F95207"

    Friend Const CGlobalsClassId As String = "72C8CCE8-756B-4439-BBCF-E1A7E0006396"
    Friend Const CGlobalsInterfaceId As String = "32F48E81-A288-484f-A8D8-AC88DB1E928A"

    Friend Const CSignalsClassId As String = "5E2D5045-BEAE-49E3-AB76-1DB13461AD7A"
    Friend Const CSignalsInterfaceId As String = "6EDA5540-CF93-4FDA-8AAC-5B281C8ECB07"

    Friend Const CSecurityDescriptorClassId As String = "DB7A2379-8F31-46A1-8BED-22D01DE2D4FB"
    Friend Const CSecurityDescriptorInterfaceId As String = "D125142F-B796-4219-991D-C17335074444"

    Friend Const CSQLClassId As String = "35F3CAAC-9002-4182-B736-8ACA220F0F8F"
    Friend Const CSQLInterfaceId As String = "0AC7B427-5CA5-42a8-A486-BD1940AA0299"

    Friend Const CUtilityClassId As String = "58772F1B-079C-49FD-9123-B9066B0824A1"
    Friend Const CUtilityInterfaceId As String = "50D41EA8-674A-4CB9-A243-BBD5B9FADD3A"

    Friend Const CMenuItemClassId As String = "2EE2CEE5-7845-4D98-8E57-2EC11A4B70C7"
    Friend Const CMenuItemInterfaceId As String = "1CC6DF11-99F3-4654-9570-574139CB0629"
    ''' <summary>
    ''' The third constant in this group is an EventID, kept beside its class and interface pair so
    ''' all three identities of one type are edited together.
    ''' </summary>
    Friend Const CMenuItemEventID As String = "A348CB97-0D15-45C0-8BF3-16845D7BBF5A"

    Friend Const CContextMenuClassId As String = "6681C460-48BE-4267-9F2C-B3A4CDD92B95"
    Friend Const CContextMenuInterfaceId As String = "F9FB4866-1B3D-460F-9E06-CDFA8C201DEA"
    Friend Const CContextMenuEventID As String = "438FE235-1519-4C3F-9528-358867CF1FED"

    Friend Const CPeriodClassId As String = "9F49FC4B-52DC-4732-8DED-E612E5B82D38"
    Friend Const CPeriodInterfaceId As String = "47891E2C-810E-4422-8F48-447515CA51A6"

    Friend Const CPluginsClassId As String = "EC54FD06-FB0E-478d-B034-006BD6945A29"
    Friend Const CPluginsInterfaceId As String = "2FAF0D7D-5329-4a13-95AA-F384E73987AC"

    Friend Const CIniClassId As String = "A451A65A-7633-4DF2-8DE9-527437BD40BB"
    Friend Const CIniInterfaceId As String = "74031166-9F39-4D32-9F1B-811D39D15A83"

    Friend Const CPlotTemplateCollectionClassId As String = "79AB0035-37ED-4B0F-AF7D-4D613DB67E35"
    Friend Const CPlotTemplateCollectionInterfaceId As String = "7141B86E-CC7C-498F-8E44-C3A3DBF6975B"
    Friend Const CProfitDataClassId As String = "5F172E25-AE8A-4668-9E7C-FF686552A7DD"
    Friend Const CProfitDataInterfaceId As String = "AE117750-485E-40AE-8702-7CE07B548AE4"

    ''' <summary>
    ''' Names in this group start with ctl rather than C, but they follow the same ClassId,
    ''' InterfaceId and EventID layout.
    ''' </summary>
    Friend Const ctlCmbPCClassId As String = "21030106-54A7-4b39-A228-00041124FC5E"
    Friend Const ctlCmbPCInterfaceId As String = "49129F34-4667-4bde-9B8F-8340FABF6029"
    Friend Const ctlCmbPCEventID As String = "54F7B265-5BF1-48f1-ACD5-CFD628B850D8"

    ''' <summary>
    ''' From here on most constants use a single _GUID suffix instead of a pair, so each one names
    ''' only one identity.
    ''' </summary>
    Friend Const TypeProfit_GUID As String = "FD235356-6A2E-466C-9B04-152A05AD83E9"
    Friend Const TypeProfitStats_GUID As String = "FDEBEFB7-397C-4C6C-97AE-E908D5F5B8C8"

    Friend Const enuSigSign_GUID As String = "84038E6E-E661-4FC0-BC53-3194BAA49921"
    Friend Const enuMultiSelect_GUID As String = "CD8FE4CF-8743-48DB-8662-C78645E801AB"
    Friend Const enuCPeriodDescription_GUID As String = "411B7396-FEDA-4DA6-BE97-854AAC6007B4"
    Friend Const enuOSVersion_GUID As String = "0D69EE1D-603E-433A-9615-21175F3DFA9A"

    Friend Const ListItem_GUID As String = "FE98C130-836A-41D3-8CFF-46E73B6F57C5"


    Friend Const CMsgBoxClassId As String = "015C4AC0-06DA-4741-9355-7F07EACAF950"
    Friend Const CMsgBoxInterfaceId As String = "07ED17B6-B00A-4C07-8DF3-D26B26CA1E60"

    Friend Const ctlDropDownButton_GUID As String = "D17EC218-B450-4267-B9FE-A4C824FCB727"

    Friend Const ctlHistogramPlot_GUID As String = "CE80AB95-F9D3-48F3-82D8-E9B57FAA4C61"

    Friend Const ctlCurvePlot_GUID As String = "419B7B58-EBA3-4511-827F-3C8BC102555E"

    Friend Const ctlPlottableSettings_GUID As String = "3AAEC6A8-CDF9-45CA-A044-5A488B0AFF41"

    Friend Const ctlThreadSynch_GUID As String = "19F3C929-5980-475C-9CC0-4AE533B4EE6C"


    Friend Const ctlListBoxOwnerDrawn_GUID As String = "13E94591-7B36-4CF5-8A74-EF0499B04CA4"
    Friend Const enuOwnerDrawn_GUID As String = "C64F09E1-6624-4789-90AC-C5ECCD705A46"


    ''' <summary>
    ''' Here the suffix is spelled ClassID and InterfaceID with a capital D. VB name lookup ignores
    ''' case, so either spelling resolves to these constants.
    ''' </summary>
    Friend Const CProfileClassID As String = "E7DA42A6-00E6-4d17-BA23-FDE27D511AC6"
    Friend Const CProfileInterfaceID As String = "BD85FCD3-5D22-43e4-85A3-E775D2C6158D"


    Friend Const IStrategyManager_GUID As String = "F1CF21C9-E6E3-4b9c-A57B-57370A42562D"


    ''' <summary>
    ''' These two entries share a prefix but are separate identities, and both must stay distinct
    ''' from each other and from every value above.
    ''' </summary>
    Friend Const ITradePeriodMgr_GUID As String = "A4B89485-F69D-4724-89EA-1387388DC902"
    Friend Const ITradePeriodNotify_GUID As String = "EAE13412-9753-4F5E-8013-E9EA630B8222"



End Module
