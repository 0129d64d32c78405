Imports System.IO
Imports System.Reflection
Imports System.Text
Imports Microsoft.CodeAnalysis
Imports Microsoft.CodeAnalysis.Emit
Imports Microsoft.CodeAnalysis.VisualBasic

''' <summary>
''' Compiles the Visual Basic files made from the scripts into one dll (with a portable pdb beside
''' it, so run-time errors carry the lines of those files), loads it and hands out its methods as
''' delegates. It compiles in-process with Roslyn (Microsoft.CodeAnalysis.VisualBasic).
''' </summary>
Public Class CVBCompiler

    Private Const MODULE_NAME As String = "CVBCompiler"

    ' Every dll this class compiled or loaded, and the folders it was told to search: the
    ' AssemblyResolve handler (ResolveReferences) answers from these.
    Private Shared mcolLoaded As New List(Of Assembly)
    Private Shared mcolSearchFolders As New List(Of String)
    ' The portable pdb of each dll compiled here, for GetFileLineNumber.
    Private Shared mcolPdbs As New Dictionary(Of Assembly, Byte())

    Private msNameSpaceName As String
    Private moAssembly As Assembly
    Private mbCompiled As Boolean
    Private msDLLPath As String = ""
    Private msCompileErrorString As String = ""

    Public Sub New(ByVal sNameSpaceName As String)
        msNameSpaceName = CIDE.ScriptNameFix(sNameSpaceName)
    End Sub

    ''' <summary>The root namespace of the compiled dll (and the key of CVBCompilers).</summary>
    Public ReadOnly Property NameSpaceName() As String
        Get
            Return msNameSpaceName
        End Get
    End Property

    Public ReadOnly Property Compiled() As Boolean
        Get
            Return mbCompiled
        End Get
    End Property

    Public ReadOnly Property DLLPath() As String
        Get
            Return msDLLPath
        End Get
    End Property

    ''' <summary>The errors of the last Compile, one per line, in script lines.</summary>
    Public ReadOnly Property CompileErrorString() As String
        Get
            Return msCompileErrorString
        End Get
    End Property

    Public ReadOnly Property CompiledAssembly() As Assembly
        Get
            Return moAssembly
        End Get
    End Property

    ''' <summary>Loads a dll compiled before (the up-to-date check found it current).</summary>
    Public Function LoadAssembly(ByVal sDll As String) As Boolean
        Try
            If Not File.Exists(sDll) Then Return False
            moAssembly = Assembly.LoadFrom(sDll)
            SyncLock mcolLoaded
                mcolLoaded.Add(moAssembly)
            End SyncLock
            If File.Exists(Path.ChangeExtension(sDll, ".pdb")) Then
                SyncLock mcolPdbs
                    mcolPdbs(moAssembly) = File.ReadAllBytes(Path.ChangeExtension(sDll, ".pdb"))
                End SyncLock
            End If
            msDLLPath = sDll
            mbCompiled = True
            Return True
        Catch ex As Exception
            Trace.WriteLine(MODULE_NAME & ".LoadAssembly: " & ex.Message)
            mbCompiled = False
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Compiles asSources (file paths when bFromFiles, else source texts) to sOutputDll (+ .pdb)
    ''' and loads it. References are file names (sReferences, comma separated) looked up in
    ''' asSearchFolders, the framework folder, the program's folder and the loaded assemblies;
    ''' sImports are the project-level imports. On failure sErrorText lists the errors as
    ''' "FileName: f; Line: n; message" with n the script's line (colLineTables: file name ->
    ''' SortedList of generated line -> script line), and sException any exception's message.
    ''' bInMemory compiles without writing the dll.
    ''' </summary>
    Public Function Compile(ByVal bFromFiles As Boolean, ByVal asSources() As String, ByVal bDebug As Boolean, _
            ByVal bStrict As Boolean, ByVal sReferences As String, ByVal sImports As String, _
            ByVal asSearchFolders() As String, ByVal sOutputDll As String, ByRef sException As String, _
            ByRef sErrorText As String, ByVal colLineTables As Hashtable, ByVal bInMemory As Boolean) As Boolean

        Dim colTrees As New List(Of SyntaxTree)
        Dim colReferences As New List(Of MetadataReference)
        Dim oParseOptions As New VisualBasicParseOptions(LanguageVersion.Latest)

        sException = ""
        sErrorText = ""
        mbCompiled = False
        Try
            If asSearchFolders IsNot Nothing Then
                SyncLock mcolSearchFolders
                    For Each sFolder As String In asSearchFolders
                        If Not String.IsNullOrEmpty(sFolder) AndAlso Not mcolSearchFolders.Contains(sFolder) Then mcolSearchFolders.Add(sFolder)
                    Next
                End SyncLock
            End If

            For Each sSource As String In asSources
                If String.IsNullOrEmpty(sSource) Then Continue For
                If bFromFiles Then
                    colTrees.Add(WithoutModuleOverloads(VisualBasicSyntaxTree.ParseText(File.ReadAllText(sSource), oParseOptions, Path.GetFullPath(sSource), Encoding.UTF8)))
                Else
                    colTrees.Add(WithoutModuleOverloads(VisualBasicSyntaxTree.ParseText(sSource, oParseOptions, "", Encoding.UTF8)))
                End If
            Next

            Dim colAdded As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            AddReference(colReferences, colAdded, GetType(Object).Assembly.Location)
            For Each sReference As String In Split(If(sReferences, ""), ",")
                sReference = sReference.Trim()
                If sReference.Length = 0 Then Continue For
                Dim sPath As String = FindReference(sReference, asSearchFolders)
                If sPath Is Nothing Then
                    sErrorText &= CIDE.sERRORFILENAME & CIDE.sERRORVALUESEP & " " & sReference & CIDE.sERRORITEMSEP & " " & _
                        "Reference not found" & vbCrLf
                    Continue For
                End If
                AddReference(colReferences, colAdded, sPath)
            Next
            If sErrorText.Length > 0 Then
                msCompileErrorString = sErrorText
                Return False
            End If

            Dim colImports As New List(Of GlobalImport)
            For Each sImport As String In Split(If(sImports, ""), ",")
                If sImport.Trim().Length > 0 Then colImports.Add(GlobalImport.Parse(sImport.Trim()))
            Next

            Dim oOptions As New VisualBasicCompilationOptions(OutputKind.DynamicallyLinkedLibrary, _
                rootNamespace:=msNameSpaceName, globalImports:=colImports, _
                optionStrict:=If(bStrict, OptionStrict.On, OptionStrict.Off), optionExplicit:=True, _
                optionInfer:=True, optimizationLevel:=If(bDebug, OptimizationLevel.Debug, OptimizationLevel.Release))

            Dim sAssemblyName As String = Path.GetFileNameWithoutExtension(sOutputDll)
            Dim oCompilation As VisualBasicCompilation = VisualBasicCompilation.Create(sAssemblyName, colTrees, colReferences, oOptions)

            Dim oEmitOptions As New EmitOptions(debugInformationFormat:=DebugInformationFormat.PortablePdb)
            Dim oDllStream As New MemoryStream
            Dim oPdbStream As New MemoryStream
            Dim oResult As EmitResult = oCompilation.Emit(oDllStream, oPdbStream, options:=oEmitOptions)

            If Not oResult.Success Then
                For Each oDiagnostic As Diagnostic In oResult.Diagnostics
                    If oDiagnostic.Severity <> DiagnosticSeverity.Error Then Continue For
                    sErrorText &= FormatDiagnostic(oDiagnostic, colLineTables) & vbCrLf
                Next
                msCompileErrorString = sErrorText
                Return False
            End If

            If bInMemory Then
                moAssembly = Assembly.Load(oDllStream.ToArray(), oPdbStream.ToArray())
            Else
                Dim sFolder As String = Path.GetDirectoryName(Path.GetFullPath(sOutputDll))
                If Not Directory.Exists(sFolder) Then Directory.CreateDirectory(sFolder)
                File.WriteAllBytes(sOutputDll, oDllStream.ToArray())
                File.WriteAllBytes(Path.ChangeExtension(sOutputDll, ".pdb"), oPdbStream.ToArray())
                moAssembly = Assembly.LoadFrom(sOutputDll)
                msDLLPath = sOutputDll
            End If
            SyncLock mcolLoaded
                mcolLoaded.Add(moAssembly)
            End SyncLock
            SyncLock mcolPdbs
                mcolPdbs(moAssembly) = oPdbStream.ToArray()
            End SyncLock
            msCompileErrorString = ""
            mbCompiled = True
            Return True

        Catch ex As Exception
            sException = ex.Message
            sErrorText &= ex.Message & vbCrLf
            msCompileErrorString = sErrorText
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The generated modules declare their procedures "Public Overloads"; the compiler the
    ''' program was written for took Overloads in a Module, Roslyn refuses it. The word is taken
    ''' out there, on the same lines, so the line numbers stay.
    ''' </summary>
    Private Shared Function WithoutModuleOverloads(ByVal oTree As SyntaxTree) As SyntaxTree
        Dim colSpans As New List(Of Microsoft.CodeAnalysis.Text.TextSpan)
        For Each oToken As SyntaxToken In oTree.GetRoot().DescendantTokens()
            If oToken.IsKind(SyntaxKind.OverloadsKeyword) AndAlso oToken.Parent IsNot Nothing AndAlso _
                    oToken.Parent.FirstAncestorOrSelf(Of Syntax.TypeBlockSyntax)() IsNot Nothing AndAlso _
                    TypeOf oToken.Parent.FirstAncestorOrSelf(Of Syntax.TypeBlockSyntax)() Is Syntax.ModuleBlockSyntax Then
                colSpans.Add(Microsoft.CodeAnalysis.Text.TextSpan.FromBounds(oToken.SpanStart, oToken.Span.End + oToken.TrailingTrivia.FullSpan.Length))
            End If
        Next
        If colSpans.Count = 0 Then Return oTree
        Dim sText As String = oTree.GetText().ToString()
        For nIndex As Integer = colSpans.Count - 1 To 0 Step -1
            sText = sText.Remove(colSpans(nIndex).Start, colSpans(nIndex).Length)
        Next
        Return VisualBasicSyntaxTree.ParseText(sText, CType(oTree.Options, VisualBasicParseOptions), oTree.FilePath, Encoding.UTF8)
    End Function

    Private Shared Sub AddReference(ByVal colReferences As List(Of MetadataReference), ByVal colAdded As HashSet(Of String), ByVal sPath As String)
        If colAdded.Add(Path.GetFullPath(sPath)) Then colReferences.Add(MetadataReference.CreateFromFile(sPath))
    End Sub

    ''' <summary>
    ''' The file of a reference: in the search folders, the framework's folder (and its Facades),
    ''' the program's folder, or an assembly already loaded under that name.
    ''' </summary>
    Private Shared Function FindReference(ByVal sReference As String, ByVal asSearchFolders() As String) As String
        If Path.IsPathRooted(sReference) AndAlso File.Exists(sReference) Then Return sReference
        Dim colFolders As New List(Of String)
        If asSearchFolders IsNot Nothing Then colFolders.AddRange(asSearchFolders)
        Dim sFramework As String = Path.GetDirectoryName(GetType(Object).Assembly.Location)
        colFolders.Add(sFramework)
        colFolders.Add(Path.Combine(sFramework, "Facades"))
        colFolders.Add(AppDomain.CurrentDomain.BaseDirectory)
        For Each sFolder As String In colFolders
            If String.IsNullOrEmpty(sFolder) Then Continue For
            Dim sCandidate As String = Path.Combine(sFolder, sReference)
            If File.Exists(sCandidate) Then Return sCandidate
            ' The framework folder names System.XML.dll as System.Xml.dll: match regardless of case.
            If Directory.Exists(sFolder) Then
                For Each sFile As String In Directory.GetFiles(sFolder, "*.dll")
                    If String.Compare(Path.GetFileName(sFile), sReference, StringComparison.OrdinalIgnoreCase) = 0 Then Return sFile
                Next
            End If
        Next
        Dim sName As String = Path.GetFileNameWithoutExtension(sReference)
        For Each oAssembly As Assembly In AppDomain.CurrentDomain.GetAssemblies()
            If oAssembly.IsDynamic Then Continue For
            If String.Compare(oAssembly.GetName().Name, sName, StringComparison.OrdinalIgnoreCase) = 0 AndAlso _
                    Not String.IsNullOrEmpty(oAssembly.Location) Then Return oAssembly.Location
        Next
        Return Nothing
    End Function

    ''' <summary>"FileName: f; Line: n; message", n the script's line where the file's table has it.</summary>
    Private Shared Function FormatDiagnostic(ByVal oDiagnostic As Diagnostic, ByVal colLineTables As Hashtable) As String
        Dim oSpan As FileLinePositionSpan = oDiagnostic.Location.GetLineSpan()
        Dim sFile As String = Path.GetFileName(If(oSpan.Path, ""))
        Dim nLine As Integer = oSpan.StartLinePosition.Line + 1
        If colLineTables IsNot Nothing AndAlso colLineTables.ContainsKey(sFile) Then
            Dim oListing As SortedList = TryCast(colLineTables(sFile), SortedList)
            If oListing IsNot Nothing AndAlso oListing.ContainsKey(nLine) Then nLine = CInt(oListing(nLine))
        End If
        Return CIDE.sERRORFILENAME & CIDE.sERRORVALUESEP & " " & sFile & CIDE.sERRORITEMSEP & " " & _
            CIDE.sERRORLINE & CIDE.sERRORVALUESEP & " " & nLine & CIDE.sERRORITEMSEP & " " & oDiagnostic.GetMessage()
    End Function

    ''' <summary>
    ''' The line of a stack frame in its generated file. Mono gives file lines only when started
    ''' with --debug; for a dll compiled here the line is then read from its portable pdb by the
    ''' frame's IL offset. 0 when unknown.
    ''' </summary>
    Public Shared Function GetFileLineNumber(ByVal oFrame As StackFrame) As Integer
        Dim nLine As Integer = oFrame.GetFileLineNumber()
        If nLine > 0 Then Return nLine
        Dim oMethod As MethodBase = oFrame.GetMethod()
        Dim nOffset As Integer = oFrame.GetILOffset()
        If oMethod Is Nothing OrElse nOffset < 0 Then Return 0
        Dim abPdb() As Byte = Nothing
        SyncLock mcolPdbs
            If Not mcolPdbs.TryGetValue(oMethod.Module.Assembly, abPdb) Then Return 0
        End SyncLock
        Using oProvider As System.Reflection.Metadata.MetadataReaderProvider = System.Reflection.Metadata.MetadataReaderProvider.FromPortablePdbImage(System.Collections.Immutable.ImmutableArray.Create(abPdb))
            Dim oReader As System.Reflection.Metadata.MetadataReader = oProvider.GetMetadataReader()
            Dim oHandle As System.Reflection.Metadata.MethodDebugInformationHandle = System.Reflection.Metadata.Ecma335.MetadataTokens.MethodDebugInformationHandle(oMethod.MetadataToken And &HFFFFFF)
            For Each oPoint As System.Reflection.Metadata.SequencePoint In oReader.GetMethodDebugInformation(oHandle).GetSequencePoints()
                If oPoint.IsHidden Then Continue For
                If oPoint.Offset > nOffset Then Exit For
                nLine = oPoint.StartLine
            Next
        End Using
        Return nLine
    End Function

    ''' <summary>The module (type) by its name, with or without the root namespace, any case.</summary>
    Private Function FindModule(ByVal sModuleName As String) As Type
        If moAssembly Is Nothing Then Return Nothing
        For Each oType As Type In moAssembly.GetTypes()
            If String.Compare(oType.Name, sModuleName, StringComparison.OrdinalIgnoreCase) = 0 OrElse _
                    String.Compare(oType.FullName, sModuleName, StringComparison.OrdinalIgnoreCase) = 0 Then Return oType
        Next
        Return Nothing
    End Function

    Private Function FindMethod(ByVal sModuleName As String, ByVal sMethodName As String, ByVal atParamType() As Type) As MethodInfo
        Dim oType As Type = FindModule(sModuleName)
        If oType Is Nothing Then Return Nothing
        Dim nFlags As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.IgnoreCase
        If atParamType Is Nothing Then
            For Each oMethod As MethodInfo In oType.GetMethods(nFlags)
                If String.Compare(oMethod.Name, sMethodName, StringComparison.OrdinalIgnoreCase) = 0 Then Return oMethod
            Next
            Return Nothing
        End If
        Return oType.GetMethod(sMethodName, nFlags, Nothing, atParamType, Nothing)
    End Function

    ''' <summary>A delegate of typeDelegate on Module.Method(atParamType) As tReturnType, or Nothing.</summary>
    Public Function GetDelegateFromAssembly(ByVal sModuleName As String, ByVal sMethodName As String, _
            ByVal typeDelegate As Type, ByVal atParamType() As Type, ByVal tReturnType As Type) As [Delegate]
        Dim oMethod As MethodInfo = FindMethod(sModuleName, sMethodName, If(atParamType, System.Type.EmptyTypes))
        If oMethod Is Nothing Then Return Nothing
        If tReturnType IsNot Nothing AndAlso oMethod.ReturnType IsNot tReturnType Then Return Nothing
        If tReturnType Is Nothing AndAlso oMethod.ReturnType IsNot GetType(Void) Then Return Nothing
        Return [Delegate].CreateDelegate(typeDelegate, oMethod, False)
    End Function

    Public Function MethodExistsInAssembly(ByVal sModuleName As String, ByVal sMethodName As String, ByVal atParamType() As Type) As Boolean
        Return FindMethod(sModuleName, sMethodName, atParamType) IsNot Nothing
    End Function

    ''' <summary>
    ''' Calls Module.Method with aoArguments; bMustExist throws when there is no such method,
    ''' otherwise nothing is called and Nothing returned.
    ''' </summary>
    Public Function InvokeIntoAssembly(ByVal sModuleName As String, ByVal sMethodName As String, ByVal bMustExist As Boolean, _
            ByVal aoArguments() As Object, ByVal atParamType() As Type) As Object
        If atParamType Is Nothing AndAlso aoArguments IsNot Nothing Then
            Dim atTypes(aoArguments.Length - 1) As Type
            For nIndex As Integer = 0 To aoArguments.Length - 1
                atTypes(nIndex) = If(aoArguments(nIndex) Is Nothing, GetType(Object), aoArguments(nIndex).GetType())
            Next
            atParamType = atTypes
        End If
        Dim oMethod As MethodInfo = FindMethod(sModuleName, sMethodName, If(atParamType, System.Type.EmptyTypes))
        If oMethod Is Nothing Then oMethod = FindMethod(sModuleName, sMethodName, Nothing)
        If oMethod Is Nothing Then
            If bMustExist Then Throw New MissingMethodException(sModuleName, sMethodName)
            Return Nothing
        End If
        Return oMethod.Invoke(Nothing, aoArguments)
    End Function

    ''' <summary>
    ''' AssemblyResolve handler: a compiled script dll refers to the others (Global, SDK) and to the
    ''' program's dlls by name; answer from the loaded ones, then from the search folders.
    ''' </summary>
    Public Shared Function ResolveReferences(ByVal sender As Object, ByVal args As ResolveEventArgs) As Assembly
        Dim sName As String = New AssemblyName(args.Name).Name
        SyncLock mcolLoaded
            For Each oAssembly As Assembly In mcolLoaded
                If String.Compare(oAssembly.GetName().Name, sName, StringComparison.OrdinalIgnoreCase) = 0 Then Return oAssembly
            Next
        End SyncLock
        SyncLock mcolSearchFolders
            For Each sFolder As String In mcolSearchFolders
                Dim sPath As String = Path.Combine(sFolder, sName & ".dll")
                If File.Exists(sPath) Then Return Assembly.LoadFrom(sPath)
            Next
        End SyncLock
        Return Nothing
    End Function

End Class

''' <summary>The compilers of the projects (Global, each project, the SDK wrapper), keyed by NameSpaceName.</summary>
Public Class CVBCompilers
    Implements IEnumerable

    Private mcolCompilers As New Dictionary(Of String, CVBCompiler)(StringComparer.OrdinalIgnoreCase)

    Default Public Property Item(ByVal sNameSpaceName As String) As CVBCompiler
        Get
            Dim oCompiler As CVBCompiler = Nothing
            mcolCompilers.TryGetValue(sNameSpaceName, oCompiler)
            Return oCompiler
        End Get
        Set(ByVal Value As CVBCompiler)
            mcolCompilers(sNameSpaceName) = Value
        End Set
    End Property

    Public Function ContainsKey(ByVal sNameSpaceName As String) As Boolean
        Return mcolCompilers.ContainsKey(sNameSpaceName)
    End Function

    Public Sub Add(ByVal oCompiler As CVBCompiler)
        mcolCompilers(oCompiler.NameSpaceName) = oCompiler
    End Sub

    Public Sub Remove(ByVal sNameSpaceName As String)
        mcolCompilers.Remove(sNameSpaceName)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return mcolCompilers.Count
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return mcolCompilers.Values.GetEnumerator()
    End Function
End Class
