Option Strict Off
Option Explicit On

Imports System.Reflection
Imports System.Runtime.Serialization

''' <summary>
''' Resolves the types of a binary stream by full name in the assemblies already loaded, so data
''' written by another build (another assembly version) still reads back.
''' </summary>
Public NotInheritable Class CDeserializationBinder
    Inherits SerializationBinder

    Public Overrides Function BindToType(ByVal sAssemblyName As String, ByVal sTypeName As String) As Type
        Dim oType As Type = Type.GetType(sTypeName & ", " & sAssemblyName, False)
        If oType IsNot Nothing Then Return oType
        For Each oAssembly As [Assembly] In AppDomain.CurrentDomain.GetAssemblies()
            oType = oAssembly.GetType(sTypeName, False)
            If oType IsNot Nothing Then Return oType
        Next
        Return Type.GetType(sTypeName, False)
    End Function

End Class
