''' <summary>
''' Holds Friend string constants in hyphenated GUID text form without braces, grouped per named
''' type. Each group has a class id and an interface id, and most also have an event id. The
''' constants carry no logic and are only read by name elsewhere in this assembly, because Friend
''' keeps them out of reach of other assemblies. Each value is fixed text, so editing one gives that
''' type a different identifier from the one any earlier build used; a new type should get freshly
''' generated values rather than reuse existing ones.
''' </summary>
Public Module modGUIDs
'************NSData GUIDs*************

    'This GUID is used to group assemblies that are part of the same release
    'when there are binary or project dependencies
    Friend Const ASSEMBLY_GUID As String = "13D04AE1-45E0-4FBB-83E2-0E91B2F71CA9"

''Modules:

    ''GUIDs for Public Classes, their Interface, and their Events
        Friend Const CNSDataLibClassId As String = "54BF8B46-AA95-4856-84F4-14A1F05129EE"
        ''' <summary>
        ''' This module-level set stops at the interface id; there is no event id for it.
        ''' </summary>
        Friend Const CNSDataLibInterfaceId As String = "1F55BBBB-8830-46B5-AB51-3160368769BE"

''Classes:

    Friend Const CLSNSDataClassId As String = "44D13405-A1E5-4070-B944-2C6AF556A579"
    ''' <summary>
    ''' Like the set above, CLSNSData has only a class id and an interface id. Most groups that
    ''' follow are triples that add an event id.
    ''' </summary>
    Friend Const CLSNSDataInterfaceId As String = "F717BDE1-98AF-4546-A51E-D8A3FA295A80"

    Friend Const CBatchDownloadClassID As String = "264F6133-E87B-4701-B431-61497D762F17"
    Friend Const CBatchDownloadInterfaceID As String = "5E861AAB-A3F8-4E0A-B640-33AB4D032535"
    ''' <summary>
    ''' In each triple the event id comes last. Every value in this module must differ from every
    ''' other, so no two types or roles share an identifier.
    ''' </summary>
    Friend Const CBatchDownloadEventID As String = "4F040A6D-644F-4D68-8BAA-703F2DA681DA"

    Friend Const CIniClassId As String = "B61B915C-1544-425E-86F0-259ABCD3CE17"
    ''' <summary>
    ''' CIni is the last pair-only group; no event id is declared for it.
    ''' </summary>
    Friend Const CIniInterfaceId As String = "5EF2E38C-B5ED-4AEA-872C-87CE8C574D94"

    Friend Const CEODNSDataClassId As String = "E747BABD-E2BC-4D95-AF3E-345CA22FD45C"
    Friend Const CEODNSDataInterfaceId As String = "E2A41EB8-C8A8-4CCA-82C2-B25F5C275389"
    ''' <summary>
    ''' The last member here is spelled EventsId, with an s, unlike the EventID or EventId names of
    ''' the other triples. References must use this exact name.
    ''' </summary>
    Friend Const CEODNSDataEventsId As String = "243D353E-CDEA-43A6-A762-5EF90A2807A9"

    ''' <summary>
    ''' The ctl-prefixed control and the COmniScans class below are separate types, and each gets
    ''' its own distinct triple.
    ''' </summary>
    Friend Const ctlOmniScansClassId As String = "8FF00D7B-9087-48A3-8848-ACB8B9D35680"
    Friend Const ctlOmniScansInterfaceId As String = "807392F7-AD73-4388-9269-BF5AB8D0B6DD"
    Friend Const ctlOmniScansEventID As String = "B07B1010-62B1-43E2-9C3C-D27AF943453B"

    Friend Const COmniScansClassId As String = "ADCA93A1-8E6B-4BD8-87BB-69BB563A9A0E"
    Friend Const COmniScansInterfaceId As String = "30170CD8-E9F9-4210-8FD2-236C19E1E7AE"
    Friend Const COmniScansEventID As String = "27FF48E3-FC1F-48C9-BA13-EEA2205F02FD"

    ''' <summary>
    ''' The COS_SymbolList family gives the manager, the list, the folder and the two collections
    ''' one triple each, so adding a member to the family means adding a whole new triple.
    ''' </summary>
    Friend Const COS_SymbolListMgrClassId As String = "C2BB88CC-D4C3-4C1C-8076-1A77DADE72A4"
    Friend Const COS_SymbolListMgrInterfaceId As String = "2B5A0258-3CD9-4A63-9109-B7A2F1170C8A"
    Friend Const COS_SymbolListMgrEventID As String = "45FF1EB7-5A36-473B-AB6F-33676C6E4438"

    Friend Const COS_SymbolListClassId As String = "3146DC02-1F29-4E41-99F9-DB0030440092"
    Friend Const COS_SymbolListInterfaceId As String = "28A1FF13-5428-41ED-97A8-B5865C1A8C0A"
    Friend Const COS_SymbolListEventID As String = "D0C5765A-DD60-4FE1-BF98-8C680F7AF2FA"

    Friend Const COS_SymbolListFolderClassId As String = "D867A040-4D8B-4031-B2B8-81CE681C478F"
    Friend Const COS_SymbolListFolderInterfaceId As String = "B6B5C20E-2B84-482B-9C59-B16D55DBFB46"
    Friend Const COS_SymbolListFolderEventID As String = "38D10EC5-38C9-40BE-B2E5-6BF083A176CC"

    Friend Const COS_SymbolListFolderCollClassId As String = "FA2E5E22-CA77-4B5D-8D53-AD3800DD0C4F"
    Friend Const COS_SymbolListFolderCollInterfaceId As String = "0BD01879-4457-4214-B411-2CDD5F76FCB2"
    Friend Const COS_SymbolListFolderCollEventID As String = "AEAC9F71-2689-49FF-A273-F236F7304480"

    Friend Const COS_SymbolListCollClassId As String = "932A29BD-016F-460A-B846-2E20451C62FD"
    Friend Const COS_SymbolListCollInterfaceId As String = "71C0271F-5E86-42AB-A1F8-FFD3C4041161"
    Friend Const COS_SymbolListCollEventID As String = "E80AE192-B2AC-4B43-AA8F-96CBF9901DB9"

    ''' <summary>
    ''' A criteria rule and its collection are distinct types with separate triples, as with the
    ''' other item/collection pairs in this module.
    ''' </summary>
    Friend Const COS_CriteriaRuleClassId As String = "9D9710B8-B9A1-4A05-A67F-08A0A2490708"
    Friend Const COS_CriteriaRuleInterfaceId As String = "A29DDB9F-DE75-4CDF-8043-182709696D8B"
    Friend Const COS_CriteriaRuleEventID As String = "37BF6DFA-8A6A-4452-9B05-886697FDCF60"

    Friend Const COS_CriteriaRuleCollClassId As String = "F8F04DE9-15DA-477C-9E80-52AB5EBFA09C"
    Friend Const COS_CriteriaRuleCollInterfaceId As String = "0433DD69-63D5-4860-8063-85488F940152"
    Friend Const COS_CriteriaRuleCollEventID As String = "0B66B39D-02C8-4333-A6B8-50F81E135ACC"

    ''' <summary>
    ''' The custom group item, its collection and its manager form one family of three triples.
    ''' </summary>
    Friend Const CCustomGroupClassId As String = "63FBA2D2-2E42-4B9C-9ACA-275E54BF079C"
    Friend Const CCustomGroupInterfaceId As String = "8F952BE7-1C64-480C-8AD9-DFF232F2B56E"
    Friend Const CCustomGroupEventID As String = "FD69486C-E9DE-46DF-94E4-C590B5AD8CC5"

    Friend Const CCustomGroupCollectionClassId As String = "F8C7A8D2-7FBD-4EF4-B175-FC6B11653AAC"
    Friend Const CCustomGroupCollectionInterfaceId As String = "5D1748BE-C566-413C-8A2F-7497BA120747"
    Friend Const CCustomGroupCollectionEventID As String = "94617044-4C8A-46CC-8D8F-BBE3B952C1B4"

    Friend Const CCustomGroupManagerClassId As String = "F9F0A34E-3736-432C-B405-171E871482F6"
    Friend Const CCustomGroupManagerInterfaceId As String = "FB7036CD-A7DD-4578-A2AE-A01825DE1CAF"
    Friend Const CCustomGroupManagerEventID As String = "FB7241B2-3E1B-4C8D-A799-929259CE4095"

    Friend Const CNSSymbolClassId As String = "A59851FD-8262-4139-AAE0-070143032220"
    Friend Const CNSSymbolInterfaceId As String = "B0FBB011-DAB4-4D10-9139-67BF85587830"
    Friend Const CNSSymbolEventID As String = "B5F1E556-017C-4B94-9143-A69E562ADC23"

    ''' <summary>
    ''' CSecurity's triple sits between the symbol ids and the subscription ids. Order in this
    ''' module carries no meaning, since every constant is read by name.
    ''' </summary>
    Friend Const CSecurityClassId As String = "9DBCCE83-80BC-4A08-9C93-05E8A2ACBFBB"
    Friend Const CSecurityInterfaceId As String = "2F1D5781-4E16-4253-8C33-D8F3AE3B1CA5"
    Friend Const CSecurityEventID As String = "5AAB6591-B4AA-47BC-A038-3DACE7C980EA"

    Friend Const CSubscriptionClassId As String = "E7BF2005-72E2-4B5F-9518-3B147902DCE7"
    Friend Const CSubscriptionInterfaceId As String = "779FBA0D-08B2-4776-B06B-5D5B30FE5CAC"
    Friend Const CSubscriptionEventID As String = "450C5918-562D-4B9B-BFA9-8046F162FA08"

    ''' <summary>
    ''' The subscription collection's ids differ from the single subscription's ids above, so the
    ''' two types stay distinguishable.
    ''' </summary>
    Friend Const CSubscriptionCollectionClassId As String = "03C6CF8B-251D-401A-A921-ADBB6197D4AF"
    Friend Const CSubscriptionCollectionInterfaceId As String = "133B332B-259B-4D62-8F22-3F8FB9458F58"
    Friend Const CSubscriptionCollectionEventID As String = "75074AF4-5D5C-43DF-9258-A59E974E0E10"

End Module
