Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports AlbeTix.modRegistration
Imports AlbeTix.modGuids
Imports AlbeTix.modStructures

''' <summary>
''' Fixed COM identifiers for the Voting Engine components. Each class ID and interface ID pair
''' belongs to one component, and no value may be reused by another.
''' </summary>
Module modGUIDs

    '*****************************************************************
    '*
    '* Every ActiveX component is uniquely identified by one or more ,
    '* globally unique identifiers.   One GUID identifies the ActiveX,
    '* server, regardless of how many classes it supports.   Another,
    '* set of GUIDs identifies each object supportedby the server.
    '*
    '* MIDL produces GUIDs based on three numbers (time, space, clock).
    '*
    '* You can change these GUIDs after development.   However, doing so
    '* forces you to update the system registry on every client machine,
    '* because all the server information specified in the registry will
    '* be stale.   How you update or install your updated server depends
    '* of course on your application.
    '*
    '*****************************************************************

    'INSTANT-AUTOMATION FOR VOTINGENGINE
    Friend Const ASSEMBLY_GUID As String = "7439ACCD-2042-4E55-9ED7-FCB8C1BA90F4"

    'Security
    Friend Const CSecurityClassId As String = "193D4949-4F6E-4801-A7B6-AE8539169CA8"
    ''' <summary>
    ''' Security is the only component here with a third ID: an event ID alongside its class and
    ''' interface IDs.
    ''' </summary>
    Friend Const CSecurityInterfaceId As String = "E5CBA7D9-B683-416B-9429-51B8E1C3BBC4"
    Friend Const CSecurityEventID As String = "91F640B2-EF1F-4C58-A558-78901972A3F0"

    'CDP
    Friend Const CDPClassId As String = "835DF874-74DD-4A67-835A-C890F03CC27F"
    Friend Const CDPInterfaceId As String = "B00D8327-E1D7-44C1-A408-1813BF3F6F19"

    'VotingEngineLib
    Friend Const CVotingEngineLibClassId As String = "5B671FCB-EFEF-45EC-A010-1DC30797CA8D"
    Friend Const CVotingEngineLibInterfaceId As String = "0D4518D2-342D-4454-BA6D-AF29DA796E89"

    'ProfileImport
    Friend Const CProfileImportClassID As String = "25909014-C94F-4DD9-B941-8708FE4AEE42"
    Friend Const CProfileImportInterfaceID As String = "7BA46AFD-5C49-4F77-A3CA-FE2F20EEC09E"

    'StrategyManager
    Friend Const CStrategyManagerClassId As String = "DEEDDB94-C336-4931-8C98-37D84C6CD933"
    Friend Const CStrategyManagerInterfaceId As String = "4D0F52F8-1339-4139-9590-80365068250E"

    'StopInfo
    Friend Const CStopInfoClassId As String = "3F611A07-53F4-4917-BC0E-BB5D7FD5D6B5"
    Friend Const CStopInfoInterfaceId As String = "9C7456D1-6848-42B2-B492-45D862725928"

    'Testing
    Friend Const CTestingClassId As String = "434EB639-FB8C-4B2E-8F51-2354C23425FF"
    Friend Const CTestingInterfaceId As String = "D6A4E051-B80B-4A87-92D4-CC9C3BD4C2F3"


    '*****************************************************************************
    '*****************************************************************************
    '****************                                         ********************
    '****************          N S L   G U I D s              ********************
    '****************                                         ********************
    '*****************************************************************************
    '*****************************************************************************


    Friend Const gsINSLoadSaveGUID As String = "{CB1E9613-A46E-4822-8422-B9D939082AC1}"
    ''' <summary>
    ''' Unlike the IDs above, these three include braces, so the two groups are not interchangeable
    ''' as plain strings.
    ''' </summary>
    Friend Const gsOTBaseGUID As String = "{06A77A0C-5B15-46C0-87A8-3F52C664A888}" 'Stop sets, securities, TradePlans and other persistant objects.
    Friend Const gsINSPlottableGUID As String = "{43C466A0-9DE6-420B-9A15-44539ECDAA64}"

End Module
