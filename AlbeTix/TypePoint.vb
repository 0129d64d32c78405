' Holds one point as a pair of Double coordinates.
Imports System.Runtime.InteropServices

<Guid("7911919E-E8D7-4c40-BC37-94BD5086D8EB")>
Public Structure TypePoint
    Dim dX As Double
    Dim dY As Double
End Structure
