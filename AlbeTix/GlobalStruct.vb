''' <summary>
''' Declares the value types that cross the COM boundary: a symbol's descriptive strings and type, a
''' sort field with a direction, four Single extents, and a batch of real-time field changes. Each
''' structure has a fixed Guid, so its exported type identity stays the same between builds. Strings
''' are marshaled as BSTRs and the value array as a SAFEARRAY of VARIANTs. None of the structures
''' has methods, so a default instance holds Nothing strings and arrays, zero numbers and False.
''' </summary>
<System.Runtime.InteropServices.Guid("B0B59CCD-92E9-4C19-ACC4-718AED357A92")> _
Public Structure tSymbol
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)> _
    Public sSymbol As String
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)> _
    Public sCountry As String
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)> _
    Public sExchange As String
    ''' <summary>
    ''' No MarshalAs is needed here, because the enum crosses as its underlying 32-bit integer.
    ''' </summary>
    Public nSymbolType As enuSymbolType
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)> _
    Public sName As String
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)> _
    Public sSector As String
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)> _
    Public sGroup As String
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)> _
    Public sSubGroup As String
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)> _
    Public sIndex As String
End Structure

<System.Runtime.InteropServices.Guid("E22C6E73-5300-4ed5-AEDE-B1BCF733C8D8")> _
Public Structure typePortSimCompareField
    Public nField As enuPortSimCompareField
    Public bAscending As Boolean

End Structure

<System.Runtime.InteropServices.Guid("4270DF2A-665F-47BC-9C45-80D946DF154A")> _
Public Structure tScale
    Public fOriginX As Single
    Public fOriginY As Single
    Public fWidth As Single
    Public fHeight As Single
End Structure

<System.Runtime.InteropServices.Guid("5B5F7799-6227-422f-A3DA-B1552BC79078")> _
Public Structure t_RTFieldChange
    ''' <summary>
    ''' Nothing in the structure ties this count to the lengths of anFields or aoValues.
    ''' </summary>
    Public nNumFields As Short
    Public anFields() As enuField
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.SafeArray, _
        SafeArraySubType:=Runtime.InteropServices.VarEnum.VT_VARIANT)> _
    Public aoValues() As Object
    ''' <summary>
    ''' VariantBool marshals the flag as a 16-bit VARIANT_BOOL, where True is -1 rather than 1.
    ''' </summary>
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.VariantBool)> _
    Public bCorrection As Boolean
End Structure
