' Declares the callback a chart's menu owner receives on a right-click, naming which menu was hit
' and where.
Option Strict On
Imports System.Runtime.InteropServices

<Guid("A974A072-120D-4645-8A4C-F6857A2FE4F9")> _
Public Interface INSChartMenuEvents

    <Guid("5E3CBD4C-4938-4CF9-ACAA-DAAAAC6AA9D2")> _
    Enum enuChartRightClick
        enuChartRightClickMain = 0
        enuChartRightClickTemplates
        enuChartRightClickTimeFrame
        enuChartRightClickSymbol
        enuChartRightClickSynchronization
        enuChartRightClickAutoScale
        enuChevronRightClick
        enuStopsRightClick
    ' Further names that callers use (added for the callers; see albetix notes).
    enuMain = enuChartRightClickMain
    ''' <summary>
    ''' Members up to enuStopsRightClick count up implicitly from 0 to 7, so the explicit 8 to 13
    ''' follow on; enuMain and enuTemplate reuse 0 and 1, so a Select Case cannot tell them from the
    ''' first two members.
    ''' </summary>
    enuPalette = 8
    enuPane = 9
    enuScale = 10
    enuTemplate = enuChartRightClickTemplates
    enuXAxis = 11
    enuYAxis = 12
    enuZone = 13
    End Enum

    Sub RightClick(ByVal nMenu As enuChartRightClick, ByVal fX As Single, ByVal fY As Single)

End Interface
