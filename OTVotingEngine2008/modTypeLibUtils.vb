Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Reflection

''' <summary>
''' Finds plug-in classes in .NET libraries and makes objects by ProgID, in place of the COM type
''' library look-ups: a ProgID names a class of a loaded (or loadable) assembly by its full name or
''' by its ProgId attribute.
''' </summary>
Friend Module modTypeLibUtils

    ''' <summary>
    ''' The assembly in the file at sPath. An assembly of the same name that is already loaded is
    ''' used as it is, so the program's own libraries copied into Dlls, Plugins or SDK give the
    ''' same types the program already uses. Nothing if the file is missing or is no .NET library.
    ''' </summary>
    Friend Function LoadAssemblyFile(ByVal sPath As String) As [Assembly]
        Dim oName As AssemblyName
        If Not File.Exists(sPath) Then Return Nothing
        Try
            oName = AssemblyName.GetAssemblyName(sPath)
        Catch ex As BadImageFormatException
            Return Nothing
        End Try
        For Each oAssembly As [Assembly] In AppDomain.CurrentDomain.GetAssemblies()
            If StrComp(oAssembly.GetName().Name, oName.Name, CompareMethod.Text) = 0 Then Return oAssembly
        Next
        Return [Assembly].LoadFrom(sPath)
    End Function

    ''' <summary>
    ''' Full names of the public, creatable classes in the library at sPath that derive from oType.
    ''' False when the file is missing or is no .NET library.
    ''' </summary>
    Friend Function GetObjectsByBaseTypeNET(ByVal sPath As String, ByVal oType As Type, ByRef sPluginName() As String, ByRef iNumPlugins As Short) As Boolean
        Dim oAssembly As [Assembly] = LoadAssemblyFile(sPath)
        Dim colNames As New List(Of String)
        Dim aoTypes() As Type

        sPluginName = New String() {}
        iNumPlugins = 0
        If oAssembly Is Nothing Then Return False
        Try
            aoTypes = oAssembly.GetTypes()
        Catch ex As ReflectionTypeLoadException
            aoTypes = ex.Types
        End Try
        For Each oCandidate As Type In aoTypes
            If oCandidate Is Nothing Then Continue For
            If oCandidate.IsPublic AndAlso oCandidate.IsClass AndAlso Not oCandidate.IsAbstract AndAlso oType.IsAssignableFrom(oCandidate) _
               AndAlso oCandidate.GetConstructor(Type.EmptyTypes) IsNot Nothing Then
                colNames.Add(oCandidate.FullName)
            End If
        Next
        sPluginName = colNames.ToArray()
        iNumPlugins = CShort(colNames.Count)
        Return True
    End Function

    ''' <summary>
    ''' As GetObjectsByBaseTypeNET, for the classes of the library at sPath that implement the
    ''' persistent-object interface sGUID, whose .NET form is the base type oType.
    ''' </summary>
    Friend Function GetObjectsByInterface(ByVal sPath As String, ByVal sGUID As String, ByVal sFilter As String, ByVal oType As Type, ByVal bRegister As Boolean, ByVal bNET As Boolean, ByRef sPluginName() As String, ByRef iNumPlugins As Short) As Boolean
        Return GetObjectsByBaseTypeNET(sPath, oType, sPluginName, iNumPlugins)
    End Function

    ''' <summary>
    ''' The class named by sProgID: a full type name or a ProgId attribute, in the loaded assemblies
    ''' or in the assembly named by the ProgID's first part. Nothing if none fits.
    ''' </summary>
    Friend Function FindProgIDType(ByVal sProgID As String) As Type
        Dim oType As Type
        If String.IsNullOrEmpty(sProgID) Then Return Nothing
        For Each oAssembly As [Assembly] In AppDomain.CurrentDomain.GetAssemblies()
            oType = oAssembly.GetType(sProgID, False, True)
            If oType IsNot Nothing Then Return oType
        Next
        If sProgID.Contains(".") Then
            Try
                oType = [Assembly].Load(sProgID.Substring(0, sProgID.IndexOf("."c))).GetType(sProgID, False, True)
                If oType IsNot Nothing Then Return oType
            Catch ex As IOException
            End Try
        End If
        For Each oAssembly As [Assembly] In AppDomain.CurrentDomain.GetAssemblies()
            If oAssembly.IsDynamic Then Continue For
            Try
                For Each oCandidate As Type In oAssembly.GetExportedTypes()
                    Dim aoAttr() As Object = oCandidate.GetCustomAttributes(GetType(System.Runtime.InteropServices.ProgIdAttribute), False)
                    If aoAttr.Length > 0 AndAlso StrComp(CType(aoAttr(0), System.Runtime.InteropServices.ProgIdAttribute).Value, sProgID, CompareMethod.Text) = 0 Then Return oCandidate
                Next
            Catch ex As Exception When TypeOf ex Is ReflectionTypeLoadException OrElse TypeOf ex Is NotSupportedException OrElse TypeOf ex Is IOException
            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' GetObject(sPath, sClass) that answers Nothing instead of failing: with no path a new object
    ''' of the class named by the ProgID sClass.
    ''' </summary>
    Friend Function SafeGetObject(ByVal sPath As String, ByVal sClass As String) As Object
        Dim oType As Type = FindProgIDType(sClass)
        If oType Is Nothing OrElse Len(sPath) > 0 Then Return Nothing
        Return Activator.CreateInstance(oType)
    End Function

End Module
