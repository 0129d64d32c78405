' Describes a plot to create: its type, ProgID, plottable object and chart zone.
Imports System.Runtime.InteropServices

<Guid("088EF1BA-B537-4C36-A128-25DFDD38813B")>
Public Structure TypePlotTemplate
    Dim nType As enuPlotType
    <MarshalAs(UnmanagedType.BStr)> Dim sProgID As String
    Dim oPlottable As INSPlottable
    Dim nPlotarea As enuPCDChartZone
End Structure
