' Holds group trader settings as one structure. Its strings marshal as BSTR and its flags as
' 4-byte Win32 BOOL values when passed to unmanaged code.
Imports System.Runtime.InteropServices

<Guid("B04372F8-506F-4d27-9D66-127963D62DE5")>
Public Structure TypeGroupTraderSettings
    <MarshalAs(UnmanagedType.BStr)> Dim sSortField As String
    <MarshalAs(UnmanagedType.BStr)> Dim sCalcField As String
    Dim nChartsPlotted As Integer
    Dim nTopCharts As Integer
    Dim nLoopBack As Integer
    Dim nVotingMethod As enuGroupVotingMethod
    Dim fPercentage As Single
    <MarshalAs(UnmanagedType.Bool)> Dim bAnalyzeAll As Boolean
    <MarshalAs(UnmanagedType.Bool)> Dim bPlotGroupChart As Boolean
    <MarshalAs(UnmanagedType.Bool)> Dim bFastPlotting As Boolean
    <MarshalAs(UnmanagedType.Bool)> Dim bRunStrategiesOnGroupSymbols As Boolean
End Structure
