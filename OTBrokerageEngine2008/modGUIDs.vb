Option Strict Off
Option Explicit On

''' <summary>
''' These GUIDs give the COM identities of the library's types. Changing any of them makes that type
''' look new to COM clients already built against it.
''' </summary>
Module modGUIDs

    '****
    'This Is The ASSEMBLY Guid
    Friend Const ASSEMBLY_GUID As String = "1C4DC5EE-1196-4626-A21D-455ACEE101B6"

    '****
    'This Section Holds The CBrokerEngine Class Id
    Friend Const CBrokerEngineLibClassId As String = "EC5B3501-3139-4A3E-A4BA-EAFF2AB59AC9"
    Friend Const CBrokerEngineLibInterfaceId As String = "4E459CE1-2398-4D9A-BAEB-1C512FF8814C"

    '****
    'This Is The Testing Interface
    Friend Const CTestingClassId As String = "E0485B38-0EF7-48B7-979E-32EC06F00941"
    Friend Const CTestingInterfaceId As String = "AFE389B6-4418-4050-B8D5-DC8A294874A1"

    '****
    'This Is The Brokerage Setting Guid
    Friend Const CBrokerSettingsClassId As String = "E4776474-CA08-4334-B386-2DEBDFEC2B5E"
    Friend Const CBrokerSettingsInterfaceId As String = "1C4771A6-0449-4449-991C-A6995714A0AA"

    '****
    'This Section Holds The Security Class Id
    Friend Const CSecurityClassID As String = "BF0914F5-0BE8-4BFE-B871-D4DC2F20729F"
    Friend Const CSecurityInterfaceId As String = "6DE028E8-F460-4590-8F67-E2099F9D55AD"
    Friend Const CSecurityEventID As String = "ECBA4990-BD7B-4B90-BA0E-22359488BAA3"

    '****
    'This Section Holds The ctlCmbPC Class Id
    Friend Const ctlCmbPC_GUID As String = "D58D9971-71CA-4661-A0DD-A10DF313BBC6"
    Friend Const ctlCmbPCClassId As String = "20628443-4058-4762-9824-BB59AC1368CE"
    Friend Const ctlCmbPCInterfaceId As String = "40C65B1E-07E6-476F-9778-D6B82BE29887"
    Friend Const ctlCmbPCEventID As String = "12EBF5B6-A3C5-46AB-B995-763BCFBCC832"

End Module
