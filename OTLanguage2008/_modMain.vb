Imports AlbeTix

''' <summary>
''' What the functions of the language read and report while a compiled script runs: the current
''' symbol's data (set by the script's runtime wrapper before each call), the failure flag, the
''' plot-flag stack of the generated procedures, and the plug-in look-ups.
''' </summary>
Public Module _modMain

    Private moSymbolData As IOTDP
    Private mbVBAFailure As Boolean
    Private ReadOnly moPlotFlags As New Stack(Of Boolean)

    ''' <summary>
    ''' The symbol the script runs on (its ArrOpen..ArrVolume, NumRec, SymbolType). Setting it makes
    ''' the indicator library ready for the functions of this dll.
    ''' </summary>
    Public Property SymbolData() As IOTDP
        Get
            Return moSymbolData
        End Get
        Set(ByVal Value As IOTDP)
            moSymbolData = Value
            InitIndicatorLibrary()
            If Value IsNot Nothing Then Signal.Initialize(Value.NumRec)
        End Set
    End Property

    ''' <summary>Raised (True) by a function whose calculation failed; read by the runtime wrapper.</summary>
    Public Sub _SetVBAFailure(ByVal bFailure As Boolean)
        mbVBAFailure = bFailure
    End Sub

    Public Function _GetVBAFailure() As Boolean
        Return mbVBAFailure
    End Function

    ''' <summary>Values that are no number (NaN, infinities) become 0, so a plot and a comparison see 0.</summary>
    Public Sub CleanData(ByRef afData() As Single)
        If afData Is Nothing Then Return
        For nIndex As Integer = 0 To afData.Length - 1
            If Single.IsNaN(afData(nIndex)) OrElse Single.IsInfinity(afData(nIndex)) Then afData(nIndex) = 0
        Next
    End Sub

    ''' <summary>The closes of another symbol, in the current symbol's country, exchange, type and period.</summary>
    Public Function GetClose(ByVal sSymbol As String) As Single()
        Dim oDP As IOTDP = moSymbolData.GetDPEx(sSymbol, moSymbolData.Country, moSymbolData.Exchange, _
            moSymbolData.SymbolType, moSymbolData.Periodicity, moSymbolData.Compression)
        Return oDP.ArrClose
    End Function

    ''' <summary>The series of a plug-in indicator by its title, with its parameter values.</summary>
    ''' <remarks>New plug-ins are the indicator dlls of the program's Plugins folder; the others are loaded already.</remarks>
    Public Function PluginData(ByVal sTitle As String, ByVal bNewPlugin As Boolean, ByVal afParams() As Single) As Single()
        Dim colAssemblies As New List(Of Reflection.Assembly)(AppDomain.CurrentDomain.GetAssemblies())
        Dim sPlugins As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(_modMain).Assembly.Location), "Plugins")
        If bNewPlugin AndAlso IO.Directory.Exists(sPlugins) Then
            For Each sFile As String In IO.Directory.GetFiles(sPlugins, "*.dll")
                colAssemblies.Add(Reflection.Assembly.LoadFrom(sFile))
            Next
        End If
        For Each oAssembly As Reflection.Assembly In colAssemblies
            Dim atTypes() As Type
            Try
                atTypes = oAssembly.GetTypes()
            Catch ex As Reflection.ReflectionTypeLoadException
                Continue For
            End Try
            For Each tType As Type In atTypes
                If tType.IsAbstract OrElse Not GetType(CIndicatorBase).IsAssignableFrom(tType) OrElse tType.GetConstructor(System.Type.EmptyTypes) Is Nothing Then Continue For
                Dim oIndicator As CIndicatorBase = DirectCast(Activator.CreateInstance(tType), CIndicatorBase)
                If String.Equals(oIndicator.Name, sTitle, StringComparison.OrdinalIgnoreCase) Then Return IndicatorSeries(oIndicator, afParams)
            Next
        Next
        _SetVBAFailure(True)
        Return Nothing
    End Function

    ''' <summary>The series of an indicator class of the library by its class name, with its parameter values.</summary>
    Public Function IndicatorData(ByVal sClassName As String, ByVal bNewPlugin As Boolean, ByVal afParams() As Single) As Single()
        Dim tType As Type = GetType(OTIndi2008.CIndicatorLib).Assembly.GetType(sClassName)
        If tType Is Nothing Then
            _SetVBAFailure(True)
            Return Nothing
        End If
        Return IndicatorSeries(DirectCast(Activator.CreateInstance(tType), CIndicatorBase), afParams)
    End Function

    ''' <summary>
    ''' The indicator's (first) line on the current symbol, its parameters set from afParams in
    ''' order (values past its parameter count are not its own and are left out).
    ''' </summary>
    Private Function IndicatorSeries(ByVal oIndicator As CIndicatorBase, ByVal afParams() As Single) As Single()
        For nIndex As Integer = 0 To Math.Min(oIndicator.NumParameters, If(afParams Is Nothing, 0, afParams.Length)) - 1
            oIndicator.ParameterValue(nIndex) = afParams(nIndex)
        Next
        Dim afLong() As Single = Nothing, afShort() As Single = Nothing, bSeparate As Boolean
        If Not oIndicator.GetEntryFilterData(TryCast(moSymbolData, INSDP), New OTIndi2008.CIndicatorLib, afLong, afShort, bSeparate) Then
            _SetVBAFailure(True)
            Return Nothing
        End If
        Return afLong
    End Function

    ''' <summary>The generated procedures push their plot flag on entry and pop it on exit.</summary>
    Public Sub PushPlotFlag(ByVal bPlot As Boolean)
        moPlotFlags.Push(bPlot)
    End Sub

    Public Sub PopPlotFlag()
        If moPlotFlags.Count > 0 Then moPlotFlags.Pop()
    End Sub

    ''' <summary>True while the innermost running script procedure was asked to plot.</summary>
    Public Function IsPlotting() As Boolean
        Return moPlotFlags.Count > 0 AndAlso moPlotFlags.Peek()
    End Function

    ''' <summary>Lets go of the symbol data and the indicator library (the IDE calls it on close).</summary>
    Public Sub _Terminate()
        moSymbolData = Nothing
        moPlotFlags.Clear()
        mbVBAFailure = False
        ReleaseIndicatorLibrary()
    End Sub

End Module

''' <summary>
''' What a compiled script's initialization Sub tells the program about itself: its plot lines,
''' its parameters (index, name, default and range values), their count, description and short name.
''' </summary>
Public Interface IVBAPlottable
    Sub InitLineNames(ByVal nCount As Integer, ByVal ParamArray asNames() As String)
    Sub PARAM(ByVal nIndex As Integer, ByVal sName As String, ByVal ParamArray aoValues() As Object)
    Sub SetNumParameters(ByVal nCount As Integer)
    Sub Description(ByVal sDescription As String)
    Sub ShortName(ByVal sShortName As String)
End Interface
