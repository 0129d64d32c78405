' Pairs a named item with an array of Single values and a separate count.
Option Explicit On

Imports System.Runtime.InteropServices

<Guid("A1BA23FF-2DB3-4983-A1E9-EB793D41F6A8")>
Public Structure TypeResult
    Dim sItem As String
    Dim nNumValues As Integer
    Dim afValues() As Single
End Structure
