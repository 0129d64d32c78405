' Declares the native Fusion.dll CreateAssemblyEnum call, which returns an HRESULT and hands back
' an IAssemblyEnum through its ByRef argument.
Option Explicit On 

Namespace AssemblyCache
Public Class Controllers
    
    ' enumerator for assemblies
    Declare Auto Function GetEnumerator Lib "Fusion.dll" Alias "CreateAssemblyEnum" ( _
        ByRef ppAsmCache As IAssemblyEnum, _
        ByVal pAppCtx As IntPtr, _
        ByVal pName As IntPtr, _
        ByVal dwFlags As CacheFlags, _
        ByVal pvReserved As IntPtr) As Integer
End Class
End Namespace
