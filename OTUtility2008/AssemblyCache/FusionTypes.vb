Option Explicit On

Imports System.Runtime.InteropServices

Namespace AssemblyCache

    ''' <summary>Which assembly cache CreateAssemblyEnum lists (Fusion's ASM_CACHE_FLAGS).</summary>
    <Flags()> _
    Public Enum CacheFlags
        ''' <summary>
        ''' With the Flags attribute, values combine bitwise; for example, GAC Or DOWNLOAD gives
        ''' &amp;H6.
        ''' </summary>
        ZAP = &H1
        GAC = &H2
        DOWNLOAD = &H4
    End Enum

    ''' <summary>Fusion's assembly enumerator, returned by CreateAssemblyEnum (Fusion.dll; Windows only).</summary>
    <ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("21b8916c-f28e-11d2-a473-00c04f8ef448")> _
    Public Interface IAssemblyEnum
        ''' <summary>
        ''' PreserveSig returns the HRESULT as the Integer result instead of raising it as an
        ''' exception, so callers must test it; the next assembly name arrives in ppName.
        ''' </summary>
        <PreserveSig()> Function GetNextAssembly(ByVal pvReserved As IntPtr, <MarshalAs(UnmanagedType.IUnknown)> ByRef ppName As Object, ByVal dwFlags As Integer) As Integer
        <PreserveSig()> Function Reset() As Integer
        <PreserveSig()> Function Clone(ByRef ppEnum As IAssemblyEnum) As Integer
    End Interface

End Namespace
