' Identifies a symbol by symbol, country, exchange and type, with a record number and one Single,
' Integer and string data value.
Imports System.Runtime.InteropServices

<Guid("79234ACD-2B1A-4601-91BC-F27AC838D8FC")>
Public Structure TypeSortRecord
    <MarshalAs(UnmanagedType.BStr)> Dim sSymbol As String
    <MarshalAs(UnmanagedType.BStr)> Dim sCountry As String
    <MarshalAs(UnmanagedType.BStr)> Dim sExchange As String
    Dim nSymbolType As enuSymbolType
    Dim nRecord As Integer
    Dim fDataSingle As Single
    Dim nDataInteger As Integer
    <MarshalAs(UnmanagedType.BStr)> Dim sDataString As String
End Structure
