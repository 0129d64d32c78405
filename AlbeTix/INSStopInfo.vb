' AddStop takes an INSPlottable and returns an Integer. The other members are read-only: NumStops
' gives the count, most are indexed by an Integer stop number, and ParamValue is indexed by a stop
' and a parameter number.
Option Strict On
Option Explicit On
<System.Runtime.InteropServices.Guid("0D65F61E-1335-408D-AAF9-69FB656A267A")> _
Public Interface INSStopInfo

    Function AddStop(ByVal oStop As INSPlottable) As Integer
    ReadOnly Property NumStops() As Integer

    ReadOnly Property UsesClose(ByVal nStop As Integer) As Boolean
    ReadOnly Property EntryCalcOption(ByVal nStop As Integer) As INSStops.enuEntryCalcOptions
    ReadOnly Property Unit(ByVal nStop As Integer) As enuPriceUnit
    ReadOnly Property NumParams(ByVal nStop As Integer) As Integer
    ReadOnly Property ParamValue(ByVal nStop As Integer, ByVal nParam As Integer) As Single
End Interface
