' Exposes the CreateAssemblyEnum export of Fusion.dll to managed code under the name
' GetEnumerator, which hands back an assembly enumerator through a ByRef argument.
Imports System.Runtime.InteropServices


Namespace AssemblyCache
    Public Class Controllers
        ''' <summary>
        ''' The Integer result is the native status code; check it before using the enumerator.
        ''' </summary>
        Public Declare Auto Function GetEnumerator Lib "Fusion.dll" _
                               Alias "CreateAssemblyEnum" _
                             (ByRef ppAsmCache As IAssemblyEnum, _
                              ByVal pAppCtx As IntPtr, _
                              ByVal pName As IntPtr, _
                             dwFlags As CacheFlags, _
                             pvReserved As IntPtr) As Integer

    End Class
End Namespace
