' Searches for good parameter values of one trading strategy, either by stepping every parameter
' through its whole range like an odometer or by a genetic algorithm over a population of random
' candidates. Callers register parameters with the Add overloads and set the search properties,
' then call Execute, which backs up the strategy's .ots file, evaluates candidates one at a time
' and restores the file afterwards. Each evaluation pushes the candidate's values to the strategy
' manager as a tree of sorted lists, runs the profile, and reads backtest and forward-test
' statistics. When statistics are available it scores a fitness and a forward/back deviation,
' raises Progress and appends one CSV row. CreateStrategy turns one logged parameter string into a
' saved copy of the strategy.
Option Explicit On

Friend Class CExperiment

#Region "GA Optimization"
	''' <summary>
	''' One GA candidate: gene values laid out in the same order as the registered parameters, plus
	''' the fitness its last evaluation wrote.
	''' </summary>
	Friend Structure TypeChromosome
        Dim anGenes() As TypeParam    'Strategy name with parameters
		Dim fFitness As Single      'Performance meassure
        ''' <summary>
        ''' An equality test, not an ordering: it returns True when every gene value matches, and
        ''' also when there are no genes. It walks the argument's gene count, so both chromosomes
        ''' must have at least that many genes; Evolve uses it to find duplicate candidates.
        ''' </summary>
        Friend Function CompareTo(ByVal tChromosome As TypeChromosome) As Boolean
            Dim i As Integer
            For i = 0 To tChromosome.anGenes.Length - 1
                If Me.anGenes(i).fValue <> tChromosome.anGenes(i).fValue Then
                    Return False
                End If
            Next
            Return True
        End Function
    End Structure
#End Region

    ''' <summary>
    ''' One searchable parameter. The string fields form the key path that AddParameterValue turns
    ''' into nested lists: strategy, unique ID, then the optional section, step, condition and first
    ''' name, ending at sParamName2. The numeric fields describe the range the search walks.
    ''' </summary>
    Friend Structure TypeParam
        Dim sStrategy As String
        Dim sUniqueID As String
        Dim sSection As String
        Dim sStep As String
        Dim sCondition As String
        Dim sParamName1 As String
        Dim sParamName2 As String
        Dim nType As AlbeTix.enuFieldType  'True or False, alpha, number
        Dim fMin As Single        'Min Value in the range
        Dim fMax As Single        'Max Value in range
        Dim fIncrement As Single       'Increment
        ''' <summary>
        ''' AddParam sets this to CInt((fMax - fMin) / fIncrement), so the parameter can take
        ''' nNumSteps + 1 values; 0 means it is fixed.
        ''' </summary>
        Dim nNumSteps As Integer    'Number of steps
        ''' <summary>
        ''' Only the exhaustive search moves this, and ApplyParameters turns it into fValue = fMin +
        ''' fIncrement * nMultiplier.
        ''' </summary>
        Dim nMultiplier As Integer       'Number of steps from Min
        Dim fValue As Single           'Current value
    End Structure

#Region " Report Event "
    ''' <summary>
    ''' LogStatistics raises this once per evaluated candidate. nIteration counts evaluations and
    ''' nGAIteration counts generations; in an exhaustive search both receive the same counter.
    ''' </summary>
    Public Event Progress(ByVal sDescription As String, ByVal sParam As String, ByVal tBTFinderResults As AlbeTix.CEquityStatistics, ByVal tFTFinderResults As AlbeTix.CEquityStatistics, ByVal fDeviation As Single, ByVal nIteration As Long, ByVal nGAIteration As Long)
    ''' <summary>
    ''' Count of entries in matParameters. AddParam and Delete keep the two in step, and every loop
    ''' uses this as the parameter count.
    ''' </summary>
    Private mnNumParam As Integer
    ''' <summary>
    ''' Registered parameters in Add order. This order fixes the CSV columns, the gene order of each
    ''' chromosome, and which parameter IncrementParam steps fastest.
    ''' </summary>
    Private matParameters() As TypeParam
    Private msStrategy As String
    Private mbAllStrategies As Boolean
    Private mnPeriodicity As AlbeTix.enuPeriodicity
    Private mnCompression As Short
    Private msCSVOutputPath As String
    Private mbAppendToFile As Boolean
    Private mbExhaustive As Boolean
    Private mnPopulationSize As Integer
    Private mnSurvivors As Integer
    Private mnReinitialize As Integer
    Private mnMutationRate As Integer
    Private mnFitnessType As Integer
    Private mnDeviationType As Integer
    Private mnMinNumTrades As Integer
    Private mfMaxDrawDown As Single
    Private mfMaxDeviation As Single
    ''' <summary>
    ''' Both search loops in Execute poll this. Setting Stopped to True, for instance from a
    ''' Progress handler, ends the search after the current candidate.
    ''' </summary>
    Private mbStopped As Boolean
    ''' <summary>
    ''' Set by CalculateStrategyPermutations and writable through Permutations; Execute never reads
    ''' it.
    ''' </summary>
    Private mfPermutations As Double
    Private mfLastFitness As Single
    ''' <summary>
    ''' Starts at -1, which matches no array index, so GetSimulationStats takes its scanning branch
    ''' unless a caller picks a method.
    ''' </summary>
    Private mnSimulationMethod As Integer = -1
#End Region

    ''' <summary>
    ''' Saves one evaluated candidate as a new strategy file. sParameters must be in the form
    ''' LogStatistics writes: values joined by ", " in parameter order. For "14, 2.5" the first pass
    ''' takes "14" and keeps "2.5", and the last parameter takes the remaining text whole. Returns
    ''' True after saving, and the default False when GetNewPath returns False.
    ''' </summary>
    Friend Function CreateStrategy(ByVal oStrategyMgr As OTVotingEngine2008.CStrategyManager, ByVal sParameters As String, ByVal sProfilePath As String, ByVal sResultsPath As String) As Boolean
        Dim sStrategy As String
        ' Arrays are reference types, so anParam is the same array as matParameters; the values
        ' and strategy path written below stay in the class's parameter list.
        Dim anParam() As TypeParam = matParameters
        Dim sNewStratPath As String
        Dim sStratPath As String
        Dim nIndex As Integer
        Dim i As Integer
        Dim sPath As String

        ' The new strategy's name is the searched strategy's name followed by the values in
        ' parentheses, for example "Name(14, 2.5)".
        sStrategy = msStrategy & "(" & sParameters & ")"
        If OTVotingEngine2008.CStrategyManager.GetNewPath(sStrategy, "All Strategies", sNewStratPath, sStratPath) Then
            'Set the parameters
            For i = 0 To mnNumParam - 1
                ' IndexOf finds the first separator. Right then drops that value plus the two
                ' separator characters, leaving the rest for the next parameter.
                nIndex = sParameters.IndexOf(", ")
                If nIndex <> -1 Then
                    anParam(i).fValue = CSng(Left(sParameters, nIndex))
                    sParameters = Right(sParameters, sParameters.Length - nIndex - 2)
                Else
                    anParam(i).fValue = CSng(sParameters)
                End If
                ' Points every parameter at the new strategy's key, so ApplyParameters writes the
                ' values into the copy rather than into the searched strategy.
                anParam(i).sStrategy = sStratPath
            Next

            'Create new file
            sPath = OTUtility2008.modAppUtils.AppPath & "\Strategies\" & msStrategy & ".ots"
            ' The copy starts as the searched strategy's file from the Strategies folder and only
            ' then receives the candidate's values.
            FileSystem.FileCopy(sPath, sNewStratPath)

            'Save the parameters to the right place
            oStrategyMgr.AddStrategy(sNewStratPath)
            ' The template is unloaded while the copy is configured and saved, and is loaded again
            ' below, so the manager holds the copy and the original in turn.
            oStrategyMgr.RemoveStrategy(sPath)
            ' bNoIncrement is True, so the parsed values are sent as they are instead of being
            ' rebuilt from each parameter's step multiplier.
            ApplyParameters(oStrategyMgr, anParam, True)

            'Save New Strategy
            oStrategyMgr.Strategy(sStratPath).SaveSettings(sNewStratPath, True)

            'Unload New Strategy
            oStrategyMgr.RemoveStrategy(sNewStratPath)

            'Load old strategy
            oStrategyMgr.AddStrategy(sPath)

            ' The new strategy joins the open profile (enabled there; loaded with the profile's strategies), and the
            ' searched one stays enabled (removing a strategy disables it).
            oStrategyMgr.EnableStrategy(sStratPath)
            oStrategyMgr.EnableStrategy(msStrategy)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Counts the candidates an exhaustive search will run: the product of (nNumSteps + 1) over all
    ''' parameters. A 1..10 step 1 range (9 steps) and a 0..1 step 0.5 range (2 steps) give 10 * 3 =
    ''' 30. With no parameters the result is 1.
    ''' </summary>
    Friend Function CalculateStrategyPermutations() As Double
        Dim nParam As Integer

        mfPermutations = 1
        If Not matParameters Is Nothing Then
            For nParam = 0 To matParameters.Length - 1
                mfPermutations *= matParameters(nParam).nNumSteps + 1
            Next
        End If
        Return mfPermutations
    End Function

    ''' <summary>
    ''' Runs the whole search, in a fixed order. It first checks the parameters and that the
    ''' strategy is loaded. It resets the multipliers before writing the CSV header. It copies the
    ''' strategy's .ots file to an SF_ backup before any candidate changes the strategy. After the
    ''' loop the backup replaces the working file, and the strategy reloads its settings from it.
    ''' </summary>
    Friend Sub Execute(ByVal oStrategyMgr As OTVotingEngine2008.CStrategyManager, ByVal oOT As AlbeTix.IOTWalkForward, ByVal sProfileName As String, ByVal sResultsPath As String, ByVal tSettings As AlbeTix.TypeAnalyzeSettings, ByVal nOrderType As AlbeTix.enuTradeTypes)
        Dim bStocks As Boolean
        Dim tEquityParameters As AlbeTix.CEquityParameters
        Dim oIni As OTUtility2008.CIni = New OTUtility2008.CIni(oOT.ProfileDBPath, "INI")
        Dim oEquity As OTReportingEngine2008.CEquity
        Dim dt As DataTable
        Dim sStrategy As String
        Dim fDeviation As Single
        Dim nGAIteration As Long
        Dim nIteration As Long
        Dim nMember As Integer
        Dim sProfilePath As String
        Dim sStrategyPath As String
        oEquity = New OTReportingEngine2008.CEquity

        If mnNumParam <= 0 Then
            MsgBox("No parameters were added for Strategy Finder to search", MsgBoxStyle.Exclamation, "Strategy Finder")
            Exit Sub
        End If

        ' A missing Mode entry defaults to "Stocks" and the comparison ignores case, so bStocks is
        ' True unless the profile names another mode.
        If StrComp(oIni.LoadData("Profile Description", "Mode:", "Stocks"), "Stocks", vbTextCompare) = 0 Then
            bStocks = True
        End If

        ' Equity parameters are read once here and reused for every candidate; GetSimulationStats
        ' changes only their test period before each simulation.
        tEquityParameters = oEquity.LoadEquityParameters(oIni, "EquityParameters", dt)
        tEquityParameters.sProfile = sProfileName
        oIni.Dispose()

        ' The searched strategy must be loaded in the manager, and the final LoadSettings also
        ' looks it up by this name.
        If Not oStrategyMgr.StrategyLoaded(msStrategy) Then
            MsgBox("Strategy '" & msStrategy & "' is not enabled in this profile!", MsgBoxStyle.Exclamation, "Invalid strategy")
            Exit Sub
        End If

        ' This name is what gets passed to DeleteStrategyResults after each run: empty for All
        ' Strategies, otherwise the searched strategy.
        If mbAllStrategies Then
            sStrategy = ""
        Else
            sStrategy = msStrategy
        End If

        oOT.CloseAllCharts()

        ' Every multiplier goes back to 0, so the exhaustive search starts with each parameter at
        ' fMin.
        Reset()

        LogStatisticsHeader(msCSVOutputPath, mbAppendToFile)

        'Save old strategy and Create $ file
        sStrategyPath = OTUtility2008.modAppUtils.AppPath & "\Strategies\"
        ' Backup of the searched strategy's file; the restore after the loop depends on it
        ' existing under this SF_ name.
        FileSystem.FileCopy(sStrategyPath & msStrategy & ".ots", sStrategyPath & "SF_" & msStrategy & ".ots")

        If mbExhaustive Then
            ' The current multipliers are evaluated first, then IncrementParam(0) advances them.
            ' It returns False after the last combination, so each combination counted by
            ' CalculateStrategyPermutations runs once unless Stopped is set.
            Do
                nIteration += 1
                If Not AnalyzeStrategy(oStrategyMgr, oOT, matParameters, sProfileName, sResultsPath, bStocks,
                                        sStrategy, tSettings, nOrderType, tEquityParameters,
                                        nIteration, nIteration, fDeviation) Then
                    ' A failed statistics read stops the search but still falls through to the
                    ' file restore below.
                    Exit Do
                End If
            Loop While IncrementParam(0) And Not mbStopped
        Else
            Do
                ' IEEERemainder is 0 at generation 0 and at every multiple of Reinitialize. The
                ' population is therefore built at the start, and replaced with fresh random
                ' members every Reinitialize generations.
                If System.Math.IEEERemainder(nGAIteration, mnReinitialize) = 0 Then
                    InitializePopulation()
                End If

                ' Evolve runs before each generation's evaluation, including the first. A fresh
                ' population has every fitness at 0, so that first sort leaves the order
                ' unchanged.
                Evolve()

                ' Every member, survivors included, is evaluated each generation. AnalyzeStrategy
                ' writes the new score into the member's fFitness through its ByRef argument,
                ' replacing any Single.MinValue marker Evolve left.
                For nMember = 0 To (mnPopulationSize + mnSurvivors - 1)
                    nIteration += 1
                    If Not AnalyzeStrategy(oStrategyMgr, oOT, matPopulation(nMember).anGenes, sProfileName, sResultsPath, bStocks,
                                            sStrategy, tSettings, nOrderType, tEquityParameters,
                                            nIteration, nGAIteration, matPopulation(nMember).fFitness) Then
                        Exit Do
                    End If
                    If mbStopped Then Exit For
                Next

                ' Counts generations; it drives the Reinitialize test above and is the GA
                ' iteration reported with each result.
                nGAIteration += 1
            Loop Until mbStopped
        End If

        ' Restore: the working file is deleted, the backup is copied back under the original name,
        ' and the backup is removed.
        System.IO.File.Delete(sStrategyPath & msStrategy & ".ots")
        FileSystem.FileCopy(sStrategyPath & "SF_" & msStrategy & ".ots", sStrategyPath & msStrategy & ".ots")
        System.IO.File.Delete(sStrategyPath & "SF_" & msStrategy & ".ots")
        sProfilePath = OTUtility2008.modAppUtils.AppPath & "\Profiles\"

        ' Reloads the restored file into the loaded strategy, so its in-memory settings match the
        ' file on disk again.
        oStrategyMgr.Strategy(msStrategy).LoadSettings(sStrategyPath & msStrategy & ".ots", sProfilePath & sProfileName & ".otp", sResultsPath, "")
    End Sub

#Region " Parameters "
    ''' <summary>
    ''' Rewinds the exhaustive search to its first combination; values already applied are left as
    ''' they are.
    ''' </summary>
    Public Sub Reset()
        Dim nParam As Integer
        For nParam = 0 To mnNumParam - 1
            matParameters(nParam).nMultiplier = 0
        Next
    End Sub
    ''' <summary>
    ''' The single-value overloads pass the value as both fMin and fMax with increment 1, which
    ''' gives nNumSteps 0, so the parameter stays fixed at fMin during an exhaustive search.
    ''' </summary>
    Public Sub Add(ByVal sStrategy As String, ByVal sUniqueID As String, ByVal sParamName As String, ByVal fValue As Single)
        AddParam(sStrategy, sUniqueID, Nothing, Nothing, Nothing, Nothing, sParamName, AlbeTix.enuFieldType.NumericField, fValue, fValue, 1)
    End Sub
    ''' <summary>
    ''' The Boolean overloads pass bValue into Single arguments, so True is stored as -1 and False
    ''' as 0. LogStatistics prints them back as True or False by testing fValue &lt;&gt; 0.
    ''' </summary>
    Public Sub Add(ByVal sStrategy As String, ByVal sUniqueID As String, ByVal sParamName As String, ByVal bValue As Boolean)
        AddParam(sStrategy, sUniqueID, Nothing, Nothing, Nothing, Nothing, sParamName, AlbeTix.enuFieldType.TrueFalseField, bValue, bValue, 1)
    End Sub
    ''' <summary>
    ''' Range overload: the parameter steps from fMin up to fMax by fIncrement.
    ''' </summary>
    Public Sub Add(ByVal sStrategy As String, ByVal sUniqueID As String, ByVal sParamName As String, ByVal fMin As Single, ByVal fMax As Single, ByVal fIncrement As Single)
        AddParam(sStrategy, sUniqueID, Nothing, Nothing, Nothing, Nothing, sParamName, AlbeTix.enuFieldType.NumericField, fMin, fMax, fIncrement)
    End Sub
    'Strategy Section
    Public Sub Add(ByVal sStrategy As String, ByVal sUniqueID As String, ByVal sSection As String, ByVal sParamName As String, ByVal fValue As Single)
        ' The section overloads fill one more level of the key path; the others leave that level
        ' Nothing, and AddParameterValue skips it.
        AddParam(sStrategy, sUniqueID, sSection, Nothing, Nothing, Nothing, sParamName, AlbeTix.enuFieldType.NumericField, fValue, fValue, 1)
    End Sub
    Public Sub Add(ByVal sStrategy As String, ByVal sUniqueID As String, ByVal sSection As String, ByVal sParamName As String, ByVal bValue As Boolean)
        AddParam(sStrategy, sUniqueID, sSection, Nothing, Nothing, Nothing, sParamName, AlbeTix.enuFieldType.TrueFalseField, bValue, bValue, 1)
    End Sub
    Public Sub Add(ByVal sStrategy As String, ByVal sUniqueID As String, ByVal sSection As String, ByVal sParamName As String, ByVal fMin As Single, ByVal fMax As Single, ByVal fIncrement As Single)
        AddParam(sStrategy, sUniqueID, sSection, Nothing, Nothing, Nothing, sParamName, AlbeTix.enuFieldType.NumericField, fMin, fMax, fIncrement)
    End Sub
    'Strategy Section Parameter Customization
    Public Sub Add(ByVal sStrategy As String, ByVal sUniqueID As String, ByVal sSection As String, ByVal sParamName1 As String, ByVal sParamName2 As String, ByVal fValue As Single)
        ' Here sParamName1 becomes an extra nested level under the section, and sParamName2 is the
        ' leaf name.
        AddParam(sStrategy, sUniqueID, sSection, Nothing, Nothing, sParamName1, sParamName2, AlbeTix.enuFieldType.NumericField, fValue, fValue, 1)
    End Sub
    Public Sub Add(ByVal sStrategy As String, ByVal sUniqueID As String, ByVal sSection As String, ByVal sStep As String, ByVal sParamName1 As String, ByVal sParamName2 As String, ByVal fValue As Single)
        AddParam(sStrategy, sUniqueID, sSection, sStep, Nothing, sParamName1, sParamName2, AlbeTix.enuFieldType.NumericField, fValue, fValue, 1)
    End Sub
    Public Sub Add(ByVal sStrategy As String, ByVal sUniqueID As String, ByVal sSection As String, ByVal sStep As String, ByVal sCondition As String, ByVal sParamName1 As String, ByVal sParamName2 As String, ByVal fValue As Single)
        AddParam(sStrategy, sUniqueID, sSection, sStep, sCondition, sParamName1, sParamName2, AlbeTix.enuFieldType.NumericField, fValue, fValue, 1)
    End Sub

    Public Sub Add(ByVal sStrategy As String, ByVal sUniqueID As String, ByVal sSection As String, ByVal sParamName1 As String, ByVal sParamName2 As String, ByVal bValue As Boolean)
        AddParam(sStrategy, sUniqueID, sSection, Nothing, Nothing, sParamName1, sParamName2, AlbeTix.enuFieldType.TrueFalseField, bValue, bValue, 1)
    End Sub
    Public Sub Add(ByVal sStrategy As String, ByVal sUniqueID As String, ByVal sSection As String, ByVal sStep As String, ByVal sParamName1 As String, ByVal sParamName2 As String, ByVal bValue As Boolean)
        AddParam(sStrategy, sUniqueID, sSection, sStep, Nothing, sParamName1, sParamName2, AlbeTix.enuFieldType.TrueFalseField, bValue, bValue, 1)
    End Sub
    Public Sub Add(ByVal sStrategy As String, ByVal sUniqueID As String, ByVal sSection As String, ByVal sStep As String, ByVal sCondition As String, ByVal sParamName1 As String, ByVal sParamName2 As String, ByVal bValue As Boolean)
        AddParam(sStrategy, sUniqueID, sSection, sStep, sCondition, sParamName1, sParamName2, AlbeTix.enuFieldType.TrueFalseField, bValue, bValue, 1)
    End Sub

    Public Sub Add(ByVal sStrategy As String, ByVal sUniqueID As String, ByVal sSection As String, ByVal sParamName1 As String, ByVal sParamName2 As String, ByVal fMin As Single, ByVal fMax As Single, ByVal fIncrement As Single)
        AddParam(sStrategy, sUniqueID, sSection, Nothing, Nothing, sParamName1, sParamName2, AlbeTix.enuFieldType.NumericField, fMin, fMax, fIncrement)
    End Sub
    Public Sub Add(ByVal sStrategy As String, ByVal sUniqueID As String, ByVal sSection As String, ByVal sStep As String, ByVal sParamName1 As String, ByVal sParamName2 As String, ByVal fMin As Single, ByVal fMax As Single, ByVal fIncrement As Single)
        AddParam(sStrategy, sUniqueID, sSection, sStep, Nothing, sParamName1, sParamName2, AlbeTix.enuFieldType.NumericField, fMin, fMax, fIncrement)
    End Sub
    Public Sub Add(ByVal sStrategy As String, ByVal sUniqueID As String, ByVal sSection As String, ByVal sStep As String, ByVal sCondition As String, ByVal sParamName1 As String, ByVal sParamName2 As String, ByVal fMin As Single, ByVal fMax As Single, ByVal fIncrement As Single)
        AddParam(sStrategy, sUniqueID, sSection, sStep, sCondition, sParamName1, sParamName2, AlbeTix.enuFieldType.NumericField, fMin, fMax, fIncrement)
    End Sub
    Public Sub Add(ByVal sStrategy As String, ByVal sUniqueID As String, ByVal sSection As String, ByVal sStep As String, ByVal sCondition As String, ByVal sParamName1 As String, ByVal sParamName2 As String, ByVal sParamName3 As String, ByVal fMin As Single, ByVal fMax As Single, ByVal fIncrement As Single)
        AddParam(sStrategy, sUniqueID, sSection, sStep, sCondition, sParamName1, sParamName2, AlbeTix.enuFieldType.NumericField, fMin, fMax, fIncrement)
    End Sub

    ''' <summary>
    ''' Appends one parameter, growing the array by one with ReDim Preserve, and derives nNumSteps.
    ''' CInt rounds half to even, so a range the increment does not divide gets the nearest step
    ''' count. 5..20 by 5 gives 3 steps (5, 10, 15, 20); 1..10 by 4 gives 2.25, which becomes 2
    ''' steps (1, 5, 9).
    ''' </summary>
    Private Sub AddParam(ByVal sStrategy As String, ByVal sUniqueID As String, ByVal sSection As String, ByVal sStep As String, ByVal sCondition As String, ByVal sParamName1 As String, ByVal sParamName2 As String, ByVal nType As AlbeTix.enuFieldType, ByVal fMin As Single, ByVal fMax As Single, ByVal fIncrement As Single)
        mnNumParam += 1
        ReDim Preserve matParameters(mnNumParam - 1)
        With matParameters(mnNumParam - 1)
            .sStrategy = sStrategy
            .sUniqueID = sUniqueID
            .sSection = sSection
            .sStep = sStep
            .sCondition = sCondition
            .sParamName1 = sParamName1
            .sParamName2 = sParamName2
            .nType = nType
            .fMin = fMin
            .fMax = fMax
            .fIncrement = fIncrement
            .nNumSteps = CInt((fMax - fMin) / fIncrement)
        End With
    End Sub

    ''' <summary>
    ''' Removes the parameter at nIndex by shifting later entries down one place, then shrinks the
    ''' array and the count. nIndex must be a valid index; deleting the only parameter leaves a
    ''' zero-length array.
    ''' </summary>
    Public Sub Delete(ByVal nIndex As Integer)
        Dim nParam As Integer
        For nParam = nIndex + 1 To matParameters.Length - 1
            matParameters(nParam - 1) = matParameters(nParam)
        Next
        ReDim Preserve matParameters(mnNumParam - 2)
        mnNumParam -= 1
    End Sub
#End Region

#Region " Properties "
    Public Property Strategy() As String
        Get
            Return msStrategy
        End Get
        Set(ByVal Value As String)
            msStrategy = Value
        End Set
    End Property
    Public Property AllStrategies() As Boolean
        Get
            Return mbAllStrategies
        End Get
        Set(ByVal Value As Boolean)
            mbAllStrategies = Value
        End Set
    End Property
    Public Property Stopped() As Boolean
        Get
            Return mbStopped
        End Get
        Set(ByVal Value As Boolean)
            mbStopped = Value
        End Set
    End Property
    ''' <summary>
    ''' True selects the range-stepping search in Execute. False selects the genetic algorithm,
    ''' which uses PopulationSize, Survivors, Reinitialize and MutationRate.
    ''' </summary>
    Public Property Exhaustive() As Boolean
        Get
            Return mbExhaustive
        End Get
        Set(ByVal Value As Boolean)
            mbExhaustive = Value
        End Set
    End Property
    ''' <summary>
    ''' Number of children bred each generation; the population array holds PopulationSize +
    ''' Survivors members.
    ''' </summary>
    Public Property PopulationSize() As Integer
        Get
            Return mnPopulationSize
        End Get
        Set(ByVal Value As Integer)
            mnPopulationSize = Value
        End Set
    End Property
    ''' <summary>
    ''' How many of the best-ranked members Evolve keeps unchanged at the front of the sorted
    ''' population.
    ''' </summary>
    Public Property Survivors() As Integer
        Get
            Return mnSurvivors
        End Get
        Set(ByVal Value As Integer)
            mnSurvivors = Value
        End Set
    End Property
    ''' <summary>
    ''' Generations between rebuilding the population from random values; Execute tests it with
    ''' IEEERemainder.
    ''' </summary>
    Public Property Reinitialize() As Integer
        Get
            Return mnReinitialize
        End Get
        Set(ByVal Value As Integer)
            mnReinitialize = Value
        End Set
    End Property
    ''' <summary>
    ''' Chance, in percent, that a member receives one mutated gene. Evolve mutates when
    ''' MutationRate &gt; Rnd() * 100, so 0 never mutates and 100 always does.
    ''' </summary>
    Public Property MutationRate() As Integer
        Get
            Return mnMutationRate
        End Get
        Set(ByVal Value As Integer)
            mnMutationRate = Value
        End Set
    End Property
    ''' <summary>
    ''' Selects which backtest statistic LogStatistics uses as the fitness (cases 0 to 5). Any other
    ''' value assigns nothing, leaving the fitness as passed in.
    ''' </summary>
    Public Property FitnessType() As Integer
        Get
            Return mnFitnessType
        End Get
        Set(ByVal Value As Integer)
            mnFitnessType = Value
        End Set
    End Property
    ''' <summary>
    ''' Selects the statistic compared between forward test and backtest (cases 0 to 5); any other
    ''' value gives a deviation of 0.
    ''' </summary>
    Public Property DeviationType() As Integer
        Get
            Return mnDeviationType
        End Get
        Set(ByVal Value As Integer)
            mnDeviationType = Value
        End Set
    End Property
    ''' <summary>
    ''' A backtest with fewer trades than this scores a fitness of 0.
    ''' </summary>
    Public Property MinNumTrades() As Integer
        Get
            Return mnMinNumTrades
        End Get
        Set(ByVal Value As Integer)
            mnMinNumTrades = Value
        End Set
    End Property
    ''' <summary>
    ''' Compared directly with the backtest's fMaxDrawDownPercent, the raw value that
    ''' GetResultDescription multiplies by 100 for the CSV; a larger drawdown scores 0.
    ''' </summary>
    Public Property MaxDrawDown() As Single
        Get
            Return mfMaxDrawDown
        End Get
        Set(ByVal Value As Single)
            mfMaxDrawDown = Value
        End Set
    End Property
    ''' <summary>
    ''' Limits how far the forward test may fall below the backtest. A candidate scores 0 when
    ''' -deviation exceeds this value, so 0.2 rejects a deviation of -0.25.
    ''' </summary>
    Public Property MaxDeviation() As Single
        Get
            Return mfMaxDeviation
        End Get
        Set(ByVal Value As Single)
            mfMaxDeviation = Value
        End Set
    End Property
    ''' <summary>
    ''' The file LogStatisticsHeader starts and every evaluation appends a row to.
    ''' </summary>
    Public Property CSVOutputPath() As String
        Get
            Return msCSVOutputPath
        End Get
        Set(ByVal Value As String)
            msCSVOutputPath = Value
        End Set
    End Property
    ''' <summary>
    ''' False empties the CSV file when a search starts. True keeps earlier rows and adds a new
    ''' title and header below them.
    ''' </summary>
    Public Property AppendToFile() As Boolean
        Get
            Return mbAppendToFile
        End Get
        Set(ByVal Value As Boolean)
            mbAppendToFile = Value
        End Set
    End Property
    Public Property Periodicity() As AlbeTix.enuPeriodicity
        Get
            Return mnPeriodicity
        End Get
        Set(ByVal Value As AlbeTix.enuPeriodicity)
            mnPeriodicity = Value
        End Set
    End Property
	Public Property Compression() As Short
        Get
            Return mnCompression
        End Get
		Set(ByVal Value As Short)
            mnCompression = Value
        End Set
    End Property
    ''' <summary>Fitness of the candidate last reported by Progress (0 when it missed the constraints).</summary>
    Public ReadOnly Property LastFitness() As Single
        Get
            Return mfLastFitness
        End Get
    End Property
    ''' <summary>Index of the portfolio simulation method whose statistics are read; -1 = the first method that ran.</summary>
    Public Property SimulationMethod() As Integer
        Get
            Return mnSimulationMethod
        End Get
        Set(ByVal Value As Integer)
            mnSimulationMethod = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the last CalculateStrategyPermutations result unless a caller has overwritten it.
    ''' </summary>
    Public Property Permutations() As Double
        Get
            Return mfPermutations
        End Get
        Set(ByVal Value As Double)
            mfPermutations = Value
        End Set
    End Property
#End Region

#Region " Private Members "
    ''' <summary>
    ''' Evaluates one candidate: it applies the values, runs the profile, and scores and logs the
    ''' result through LogStatistics. It then deletes the strategy results and forces a garbage
    ''' collection before the next candidate. Returns False only when LogStatistics could not read
    ''' simulation statistics, which ends the search in Execute; fFitness receives the score.
    ''' </summary>
    Private Function AnalyzeStrategy(ByVal oStrategyMgr As OTVotingEngine2008.CStrategyManager, _
                                    ByVal oOT As AlbeTix.IOTWalkForward, _
                                    ByVal atParameters() As TypeParam, _
                                    ByVal sProfileName As String, _
                                    ByVal sResultsPath As String, _
                                    ByVal bStocks As Boolean, _
                                    ByVal sStrategy As String, _
                                    ByVal tSettings As AlbeTix.TypeAnalyzeSettings, _
                                    ByVal nOrderType As AlbeTix.enuTradeTypes, _
                                    ByVal tEquityParameters As AlbeTix.CEquityParameters, _
                                    ByVal nIteration As Long, _
                                    ByVal nGAIteration As Long, _
                                    ByRef fFitness As Single) As Boolean

        Dim oAI As AlbeTix.IOTDPMgr

        oAI = oOT.GetDPMgr

        'Set the parameters (don't increment if already incrementing (exhaustive))
        ApplyParameters(oStrategyMgr, atParameters, Not mbExhaustive)

        ' This run must follow ApplyParameters so that it works with the candidate's values.
        oOT.RunToDo(False, False, False, False, False, False, True, True, True, False, False, False, True)

        'Log the statistics
        If Not LogStatistics(oAI, oOT, sProfileName, bStocks, sStrategy, mnPeriodicity, mnCompression, msCSVOutputPath, tSettings, nOrderType, tEquityParameters, atParameters, nIteration, nGAIteration, fFitness) Then
            Return False
        End If

        ' Results are deleted only after LogStatistics has read them, so this candidate's
        ' statistics are already logged.
        oStrategyMgr.DeleteStrategyResults(sResultsPath, sStrategy)

        ' Collect plus WaitForPendingFinalizers frees objects left from this run before the next
        ' candidate. The logged figure is the allocated bytes divided by 1,000,000.
        System.GC.Collect()
        System.GC.WaitForPendingFinalizers()

        modOTError.Log(".NET allocated memory: " & (System.GC.GetTotalMemory(False) / 1000000).ToString("0.0") & "MB")
        Return True
    End Function

    ''' <summary>
    ''' Advances the exhaustive search like an odometer, with parameter 0 turning fastest. With two
    ''' parameters of 1 and 2 steps, the multipliers go (0,0), (1,0), (0,1), (1,1), (0,2), (1,2).
    ''' The next call overflows parameter 0, resets it, overflows the last parameter and returns
    ''' False, so 2 * 3 = 6 combinations run. With no parameters it returns False at once.
    ''' </summary>
    Private Function IncrementParam(ByVal nIndex As Integer) As Boolean

        'Increment Parameters
        If mnNumParam <= 0 Then Return False

        'Increment Multiplier
        matParameters(nIndex).nMultiplier += 1
        'Check if maximum exceeded
        If matParameters(nIndex).nMultiplier > matParameters(nIndex).nNumSteps Then
            'Exceeded; reset and move to next param
            If nIndex + 1 < mnNumParam Then
                ' Resetting before carrying keeps lower parameters at step 0 for each new value of
                ' the higher one.
                matParameters(nIndex).nMultiplier = 0
                'Increment the next parameter
                Return IncrementParam(nIndex + 1)
            Else
                ' The last parameter is left past its final step, so Reset must run before another
                ' exhaustive search, as Execute does.
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Sends one candidate to the strategy manager as a newly built tree. In an exhaustive search,
    ''' with bNoIncrement False, each fValue is first rebuilt as fMin + fIncrement * nMultiplier,
    ''' for example 5 + 5 * 2 = 15. Otherwise the stored fValue is sent.
    ''' </summary>
    Private Sub ApplyParameters(ByVal oStrategyMgr As OTVotingEngine2008.CStrategyManager, ByVal atParameters() As TypeParam, ByVal bNoIncrement As Boolean)
        Dim colList As SortedList
        Dim iParam As Integer

        ' Top-level keys compare case-insensitively, matching the comparer AddParameterValue gives
        ' every nested list.
        colList = New SortedList(New CaseInsensitiveComparer)
        For iParam = 0 To mnNumParam - 1
            With atParameters(iParam)
                If mbExhaustive And Not bNoIncrement Then
                    ' In an exhaustive search atParameters is matParameters, so the rebuilt value
                    ' stays there for LogStatistics to print.
                    .fValue = .fMin + (.fIncrement * .nMultiplier)
                End If
            End With
            AddParameterValue(colList, atParameters(iParam))
        Next
        oStrategyMgr.SetParameters(colList)
    End Sub

    ''' <summary>
    ''' Adds one parameter's value to the tree, creating each missing level as a case-insensitive
    ''' SortedList. The path is strategy and unique ID, then section, step, condition and
    ''' sParamName1 when they are not Nothing, ending in sParamName2 mapped to fValue. A parameter
    ''' with only a name and the value 14 ends up as list(strategy)(uniqueID)(name) = 14.
    ''' </summary>
    Private Shared Sub AddParameterValue(ByVal colList As SortedList, ByVal tParam As TypeParam)
        Dim colStrategyList As SortedList
        Dim colStrategyIDList As SortedList
        Dim colSectionList As SortedList
        Dim colStepList As SortedList
        Dim colCondList As SortedList
        Dim colList1 As SortedList

        If Not colList.Contains(tParam.sStrategy) Then
            colList.Add(tParam.sStrategy, New SortedList(New CaseInsensitiveComparer))
        End If
        colStrategyList = colList.Item(tParam.sStrategy)
        If Not colStrategyList.Contains(tParam.sUniqueID) Then
            colStrategyList.Add(tParam.sUniqueID, New SortedList(New CaseInsensitiveComparer))

        End If
        colStrategyIDList = colStrategyList.Item(tParam.sUniqueID)

        ' A Nothing level is skipped rather than added, so the later levels hang one list higher.
        If Not tParam.sSection Is Nothing Then
            If Not colStrategyIDList.Contains(tParam.sSection) Then
                colStrategyIDList.Add(tParam.sSection, New SortedList(New CaseInsensitiveComparer))
            End If
            colSectionList = colStrategyIDList.Item(tParam.sSection)
        Else
            colSectionList = colStrategyIDList
        End If

        If Not tParam.sStep Is Nothing Then
            If Not colSectionList.Contains(tParam.sStep) Then
                colSectionList.Add(tParam.sStep, New SortedList(New CaseInsensitiveComparer))
            End If
            colStepList = colSectionList.Item(tParam.sStep)
        Else
            colStepList = colSectionList
        End If

        If Not tParam.sCondition Is Nothing Then
            If Not colStepList.Contains(tParam.sCondition) Then
                colStepList.Add(tParam.sCondition, New SortedList(New CaseInsensitiveComparer))
            End If
            colCondList = colStepList.Item(tParam.sCondition)
        Else
            colCondList = colStepList
        End If
        If Not tParam.sParamName1 Is Nothing Then
            If Not colCondList.Contains(tParam.sParamName1) Then
                colCondList.Add(tParam.sParamName1, New SortedList(New CaseInsensitiveComparer))
            End If
            colList1 = colCondList.Item(tParam.sParamName1)
        Else
            colList1 = colCondList
        End If

        ' A duplicate leaf key keeps the first value added; later values are ignored.
        If Not colList1.Contains(tParam.sParamName2) Then colList1.Add(tParam.sParamName2, tParam.fValue)
    End Sub

#Region " Genetic Algorithm "
    ''' <summary>
    ''' Current GA population of PopulationSize + Survivors members. After Evolve the best Survivors
    ''' members sit at the front and the bred children follow them.
    ''' </summary>
    Private matPopulation() As TypeChromosome
    ''' <summary>
    ''' Builds a population of random members. Each gene copies its parameter's key path and type
    ''' and takes a random step in its range; fFitness starts at 0 in the new structure.
    ''' </summary>
    Private Sub InitializePopulation()
        Dim nMember As Integer
        Dim nGene As Integer

        ReDim matPopulation(mnPopulationSize + mnSurvivors - 1)
        ' Randomize seeds Rnd from the system timer, so each rebuild draws different values.
        Randomize()

        For nMember = 0 To mnPopulationSize + mnSurvivors - 1
            matPopulation(nMember) = New TypeChromosome 'Clear the struct
            With matPopulation(nMember)
                ReDim .anGenes(mnNumParam - 1)
                For nGene = 0 To mnNumParam - 1
                    ' A fixed parameter (nNumSteps 0) gets its stored fValue instead of a random
                    ' step.
                    .anGenes(nGene).fValue = RandomizeParameter(matParameters(nGene))
                    .anGenes(nGene).sStrategy = matParameters(nGene).sStrategy
                    .anGenes(nGene).sUniqueID = matParameters(nGene).sUniqueID
                    .anGenes(nGene).sSection = matParameters(nGene).sSection
                    .anGenes(nGene).sStep = matParameters(nGene).sStep
                    .anGenes(nGene).sCondition = matParameters(nGene).sCondition
                    .anGenes(nGene).sParamName1 = matParameters(nGene).sParamName1
                    .anGenes(nGene).sParamName2 = matParameters(nGene).sParamName2
                    .anGenes(nGene).nType = matParameters(nGene).nType
                Next
            End With
        Next
    End Sub

    ''' <summary>
    ''' Picks a random step from 0 to nNumSteps and returns fMin + step * fIncrement. Rnd() lies in
    ''' [0, 1), so Rnd() * (n + 1) - 0.5 lies in [-0.5, n + 0.5), and CShort rounds it to 0..n. With
    ''' n = 3 and Rnd() = 0.6 the step is CShort(1.9) = 2. A parameter with no steps returns the
    ''' fValue passed in.
    ''' </summary>
    Private Function RandomizeParameter(ByVal tParameter As TypeParam) As Single
        If tParameter.nNumSteps > 0 Then
            Return tParameter.fMin + (CShort(Rnd() * (tParameter.nNumSteps + 1) - 0.5) * tParameter.fIncrement)
        Else
            Return tParameter.fValue
        End If
    End Function

    ''' <summary>
    ''' Breeds the next generation in place. The population is sorted best first, and consecutive
    ''' pairs are crossed at a random pivot into PopulationSize children. The children overwrite
    ''' everything after the first Survivors members, some members get one mutated gene, and
    ''' duplicate members are re-randomized. Fitness here only ranks members, because Execute scores
    ''' every member again afterwards.
    ''' </summary>
    Private Sub Evolve()
        Dim nMem1 As Integer
        Dim nMem2 As Integer
        Dim nGene As Integer
        Dim nPivot As Integer
        Dim atPopulation(mnPopulationSize - 1) As TypeChromosome
        Dim tTemp As TypeChromosome

        'Sort the population
        For nMem1 = 0 To mnPopulationSize + mnSurvivors - 2
            For nMem2 = nMem1 + 1 To mnPopulationSize + mnSurvivors - 1
                ' Exchange sort in descending order: any later member with a higher fitness swaps
                ' forward, so index 0 ends up with the best fitness. Equal scores never swap.
                If matPopulation(nMem1).fFitness < matPopulation(nMem2).fFitness Then
                    tTemp = matPopulation(nMem2)
                    matPopulation(nMem2) = matPopulation(nMem1)
                    matPopulation(nMem1) = tTemp
                End If
            Next
        Next

        'Transfer sorted population to temp
        For nMem1 = 0 To mnPopulationSize - 1
            ' Each child gets its own gene array, so crossover never writes into the parents'
            ' arrays.
            atPopulation(nMem1) = New TypeChromosome 'Clear the struct
            ReDim atPopulation(nMem1).anGenes(mnNumParam - 1)
        Next

        'Crossover
        For nMem1 = 0 To System.Math.Floor((mnPopulationSize / 2) - 1) 'Take portions of 2 sorted chromosomes
            'Pick a random pivot point along the chromosome
            nPivot = CShort(Rnd() * (mnNumParam - 1) + 0.5)
            ' Pairs are sorted members 0 with 1, 2 with 3, and so on, so the best members breed
            ' with each other. The pivot lies between 0 and n - 1 for n genes. Genes before the
            ' pivot stay with each child's own parent and the rest come from its partner. With 4
            ' genes and pivot 1, child 0 gets gene 0 from member 0 and genes 1 to 3 from member 1;
            ' pivot 0 swaps the whole chromosome.
            For nGene = 0 To mnNumParam - 1
                If (nGene < nPivot) Then
                    atPopulation(2 * nMem1).anGenes(nGene) = matPopulation(2 * nMem1).anGenes(nGene)
                    atPopulation(2 * nMem1 + 1).anGenes(nGene) = matPopulation(2 * nMem1 + 1).anGenes(nGene)
                Else
                    atPopulation(2 * nMem1).anGenes(nGene) = matPopulation(2 * nMem1 + 1).anGenes(nGene)
                    atPopulation(2 * nMem1 + 1).anGenes(nGene) = matPopulation(2 * nMem1).anGenes(nGene)
                End If
            Next
        Next
        ' With an odd population the last sorted member has no partner: its child takes its genes.
        If mnPopulationSize Mod 2 = 1 Then matPopulation(mnPopulationSize - 1).anGenes.CopyTo(atPopulation(mnPopulationSize - 1).anGenes, 0)

        'Rewrite the old members
        For nMem1 = 0 To mnPopulationSize - 1
            ' Children go to index Survivors onward, so the first Survivors sorted members are
            ' kept exactly as they were.
            matPopulation(nMem1 + mnSurvivors) = atPopulation(nMem1)
        Next
        'Mutate
        For nMem1 = mnSurvivors To mnPopulationSize - 1
            ' Each member in this range mutates with a probability of MutationRate percent.
            If mnMutationRate > Rnd() * 100 Then
                'Mutate one gene of this member
                nGene = CShort(Rnd() * mnNumParam - 0.5)
                matPopulation(nMem1).anGenes(nGene).fValue = RandomizeParameter(matParameters(nGene))
                'Force a recalculation of the fitness
                matPopulation(nMem1).fFitness = Single.MinValue
            End If
        Next

        'Eliminate similar chromosomes
        For nMem1 = 0 To mnPopulationSize + mnSurvivors - 2
            For nMem2 = nMem1 + 1 To mnPopulationSize + mnSurvivors - 1
                ' Equal values at every gene mark a duplicate. The later member gets completely
                ' new random values, making it less likely that the same candidate is evaluated
                ' twice.
                If matPopulation(nMem1).CompareTo(matPopulation(nMem2)) Then
                    For nGene = 0 To mnNumParam - 1
                        matPopulation(nMem2).anGenes(nGene).fValue = RandomizeParameter(matParameters(nGene))
                    Next
                    'Force a recalculation of the fitness
                    matPopulation(nMem1).fFitness = Single.MinValue
                End If
            Next
        Next
    End Sub
#End Region
#End Region

#Region " Logging "
    ''' <summary>
    ''' Opens the file for append on every call, creating it when absent, and closes it at once, so
    ''' each row is written out before the next run. FileShare.ReadWrite lets other programs keep
    ''' the file open meanwhile.
    ''' </summary>
    Private Shared Sub WriteLine(ByVal sPath As String, ByVal sLine As String)
        Dim oWriter As System.IO.StreamWriter
        oWriter = New System.IO.StreamWriter(New System.IO.FileStream(sPath, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.ReadWrite))
        oWriter.WriteLine(sLine)
        oWriter.Close()
    End Sub
    ''' <summary>
    ''' Starts the CSV. When not appending, the file is first truncated by opening it with
    ''' FileMode.Create; a title line and the column header follow. The header has the iteration,
    ''' ten backtest and ten forward-test columns in GetResultDescription's order, the deviation,
    ''' and one column per parameter named uniqueID.section[.name1].name2. A Nothing section leaves
    ''' an empty segment, as in "A1..Period".
    ''' </summary>
    Private Sub LogStatisticsHeader(ByVal sPath As String, ByVal bAppendToFile As Boolean)
        Dim nParam As Integer
        Dim sLine As String
        Dim oWriter As System.IO.StreamWriter
        If Not bAppendToFile Then 'Overwrite same file
            oWriter = New System.IO.StreamWriter(New System.IO.FileStream(sPath, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.ReadWrite))
            oWriter.Close()
        End If


        If mbAllStrategies Then
            sLine = String.Format("Optimizing {0}; Logging statistics for 'All Strategies'", msStrategy)
        Else
            sLine = String.Format("Optimizing {0}", msStrategy)
        End If
        WriteLine(sPath, sLine)

        'Write the header
        sLine = "Iteration, "
        sLine &= "BT NT, BT HR, BT PPT, BT ROI, BT WDD, BT ROI / WDD, BT Avg Win, BT Avg Loss, BT Avg Win / Avg Loss, BT St Dev, "
        sLine &= "FT NT, FT HR, FT PPT, FT ROI, FT WDD, FT ROI / WDD, FT Avg Win, FT Avg Loss, FT Avg Win / Avg Loss, FT St Dev, "
        sLine &= "FT/BT Deviation"
        For nParam = 0 To mnNumParam - 1
            sLine &= ", " & matParameters(nParam).sUniqueID & "." & matParameters(nParam).sSection
            If Not matParameters(nParam).sParamName1 Is Nothing Then
                sLine &= "." & matParameters(nParam).sParamName1
            End If
            sLine &= "." & matParameters(nParam).sParamName2
        Next

        WriteLine(sPath, sLine)
    End Sub
    ''' <summary>
    ''' Reads backtest and forward-test statistics for the run just made, scores the candidate,
    ''' raises Progress and appends one CSV row. When either set of statistics is unavailable it
    ''' shows a message box and returns False, which stops the search.
    ''' </summary>
    Private Function LogStatistics(ByVal oDPManager As AlbeTix.IOTDPMgr, ByVal oOT As AlbeTix.IOTWalkForward, ByVal sProfileName As String, ByVal bStocks As Boolean, ByVal sStrategy As String, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal sOutputPath As String, ByVal tSettings As AlbeTix.TypeAnalyzeSettings, ByVal nOrderType As AlbeTix.enuTradeTypes, ByVal tEquityParameters As AlbeTix.CEquityParameters, ByVal atParameters() As TypeParam, ByVal nIteration As Long, ByVal nGAIterations As Long, ByRef fFitness As Single) As Boolean
        Dim nParam As Integer
        Dim fDeviation As Single
        Dim sBTResults As String
        Dim sFTResults As String
        Dim sParam As String
        Dim bResult As Boolean
        Dim oDP As OTVotingEngine2008.CDP
        Dim tBTFinderResults As AlbeTix.CEquityStatistics
        Dim tFTFinderResults As AlbeTix.CEquityStatistics

        oDP = New OTVotingEngine2008.CDP
        bResult = GetSimulationStats(tEquityParameters, True, oOT, tBTFinderResults)
        If bResult Then GetResultDescription(tBTFinderResults, sBTResults)

        ' And, unlike AndAlso, evaluates both sides, so the forward-test simulation still runs
        ' after a failed backtest read; the result is False either way.
        bResult = bResult And GetSimulationStats(tEquityParameters, False, oOT, tFTFinderResults)
        If bResult Then GetResultDescription(tFTFinderResults, sFTResults)

        If bResult Then
            'Create the Param string
            For nParam = 0 To mnNumParam - 1
                If nParam > 0 Then sParam &= ", "
                If atParameters(nParam).nType = AlbeTix.enuFieldType.TrueFalseField Then
                    ' Boolean parameters print as True or False from fValue <> 0, so a stored -1
                    ' prints as True.
                    sParam &= atParameters(nParam).fValue <> 0
                Else
                    sParam &= atParameters(nParam).fValue
                End If
            Next
            ' The deviation is the forward test's change relative to the backtest, divided by the
            ' backtest's absolute value; it is 0 when the backtest value is 0. For ROI (case 1), a
            ' backtest of 0.20 and a forward test of 0.15 give (0.15 - 0.20) / 0.20 = -0.25, a 25%
            ' drop. Case 5 compares the ratios of average win to average loss.
            Select Case mnDeviationType
            Case 0
                fDeviation = IIf(tBTFinderResults.fReturnDrawDownRatio <> 0, (tFTFinderResults.fReturnDrawDownRatio - tBTFinderResults.fReturnDrawDownRatio) / Math.Abs(tBTFinderResults.fReturnDrawDownRatio), 0)
            Case 1
                fDeviation = IIf(tBTFinderResults.fROI <> 0, (tFTFinderResults.fROI - tBTFinderResults.fROI) / Math.Abs(tBTFinderResults.fROI), 0)
            Case 2
                fDeviation = IIf(tBTFinderResults.fAvgGainPercent <> 0, (tFTFinderResults.fAvgGainPercent - tBTFinderResults.fAvgGainPercent) / Math.Abs(tBTFinderResults.fAvgGainPercent), 0)
            Case 3
                fDeviation = IIf(tBTFinderResults.dblHR <> 0, (tFTFinderResults.dblHR - tBTFinderResults.dblHR) / Math.Abs(tBTFinderResults.dblHR), 0)
            Case 4
                fDeviation = IIf(tBTFinderResults.dblAvgWinDollar <> 0, (tFTFinderResults.dblAvgWinDollar - tBTFinderResults.dblAvgWinDollar) / Math.Abs(tBTFinderResults.dblAvgWinDollar), 0)
            Case 5
                fDeviation = IIf(tBTFinderResults.dblAveLossDollar <> 0 And tFTFinderResults.dblAveLossDollar <> 0 And tBTFinderResults.dblAvgWinDollar <> 0, ((tFTFinderResults.dblAvgWinDollar / tFTFinderResults.dblAveLossDollar) - (tBTFinderResults.dblAvgWinDollar / tBTFinderResults.dblAveLossDollar)) / Math.Abs(tBTFinderResults.dblAvgWinDollar / tBTFinderResults.dblAveLossDollar), 0)
            End Select

            ' The trade-count and drawdown checks use only the backtest, and the deviation check
            ' limits -deviation to MaxDeviation. With MaxDeviation 0.2, the -0.25 above gives 0.25
            ' > 0.2 and the fitness becomes 0. A forward test that improves gives a negative
            ' -deviation and always passes this check.
            If tBTFinderResults.nNumberOfTrades >= mnMinNumTrades AndAlso Not (tBTFinderResults.fMaxDrawDownPercent > mfMaxDrawDown OrElse (-1 * fDeviation) > mfMaxDeviation) Then
                ' The fitness is always a backtest figure; the forward test enters only through
                ' the deviation limit.
                Select Case mnFitnessType
                Case 0
                    fFitness = tBTFinderResults.fReturnDrawDownRatio
                    'Profit & Loss
                Case 1
                    fFitness = tBTFinderResults.fROI
                    'Avg Gain %
                Case 2
                    fFitness = tBTFinderResults.fAvgGainPercent
                    'HR
                Case 3
                    fFitness = tBTFinderResults.dblHR
                    'Avg Profitable TRD
                Case 4
                    fFitness = tBTFinderResults.dblAvgWinDollar
                Case 5
                    ' A zero average loss scores 0 rather than dividing by zero.
                    fFitness = IIf(tBTFinderResults.dblAveLossDollar <> 0, tBTFinderResults.dblAvgWinDollar / tBTFinderResults.dblAveLossDollar, 0)
                End Select
            Else
                fFitness = 0
            End If

            ' Stored before the event is raised, so a Progress handler can read LastFitness for
            ' this candidate.
            mfLastFitness = fFitness
            RaiseEvent Progress("Equity Report Results", sParam, tBTFinderResults, tFTFinderResults, fDeviation, nIteration, nGAIterations)
            'Write the results to the file
            WriteLine(sOutputPath, nIteration & ",    " & sBTResults & ",    " & sFTResults & ",    " & Format(fDeviation, "0.00") & "%,    " & sParam)
        Else
            'No methods set to TRUE
            MsgBox("No Methods enabled in the Portfolio Simulation Mode!", MsgBoxStyle.Exclamation, "Invalid portfolio simulation")
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Runs one portfolio simulation for the back or forward period and returns its statistics. The
    ''' period is written into the equity parameters, which are saved to the profile's INI and
    ''' loaded back before RunToDo. Returns False when no statistics came back or the selected
    ''' method had zero starting equity.
    ''' </summary>
    Private Function GetSimulationStats(ByVal tEquityParameters As AlbeTix.CEquityParameters, ByVal bBackTest As Boolean, ByVal oOT As AlbeTix.IOTWalkForward, ByRef tEquityStatistics As AlbeTix.CEquityStatistics) As Boolean
        Dim oIni As OTUtility2008.CIni = New OTUtility2008.CIni(oOT.ProfileDBPath, "INI")
        'Load and select the BackTest simulation statistics
        If bBackTest Then
            tEquityParameters.nTestPeriod = AlbeTix.enuSimulationPeriod.BackTest
        Else
            tEquityParameters.nTestPeriod = AlbeTix.enuSimulationPeriod.ForwardTest
        End If

        Dim oEquity As OTReportingEngine2008.CEquity
        Dim tEquityRunDetails() As AlbeTix.CEquityRunDetails
        Dim tEquityStats() As AlbeTix.CEquityStatistics
        Dim nStat As Integer
        Dim nNumStats As Integer
        Dim dt As DataTable

        oEquity = New OTReportingEngine2008.CEquity
        oEquity.SaveEquityParameters(oIni, "EquityParameters", tEquityParameters, dt)
        oEquity.LoadEquityParameters(oIni, "EquityParameters", dt)
        oIni.Dispose()

        oOT.RunToDo(False, False, False, False, False, False, False, False, False, False, False, True, True)
        nNumStats = oEquity.LoadEquityResults(OTUtility2008.modUtility.goDBResults, oEquity.SimulationMethods, tEquityRunDetails, tEquityStats)

        If Not tEquityStats Is Nothing Then
            If tEquityStats.Length > 0 Then
                ' A chosen simulation method gives its own statistics; else the first method that ran.
                If mnSimulationMethod >= 0 AndAlso mnSimulationMethod < tEquityStats.Length Then
                    tEquityStatistics = tEquityStats(mnSimulationMethod)
                    ' A selected method has no fallback: if its statistics are missing or its
                    ' starting equity is 0, the read fails.
                    Return tEquityStatistics IsNot Nothing AndAlso tEquityStatistics.dblStartingEquity <> 0
                End If
                ' Otherwise the first method with non-zero starting equity is taken, and methods
                ' with zero starting equity are skipped.
                For nStat = 0 To tEquityStats.Length - 1
                    If tEquityStats(nStat).dblStartingEquity <> 0 Then

                        tEquityStatistics = tEquityStats(nStat)
                        Return True
                    End If
                Next
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Formats ten statistics as one comma-separated CSV fragment, in the header's column order.
    ''' Hit rate, average gain, ROI and maximum drawdown are multiplied by 100 and printed with two
    ''' decimals before a percent sign, so an ROI of 0.1234 prints as 12.34%. The win/loss ratio
    ''' stays 0 when the average loss is 0.
    ''' </summary>
    Private Sub GetResultDescription(ByVal tEquityStats As AlbeTix.CEquityStatistics, ByRef sResults As String)
        Dim nNumTrades As Integer
        Dim fAvgGain As Single, fHR As Single, fROI As Single, fMaxDrawDown As Single, fROW As Single, fAvgWin As Single, fAvgLoss As Single
        Dim fWinsLosses As Single
        Dim fStDev As Single

        nNumTrades = tEquityStats.nNumberOfTrades
        fAvgGain = (tEquityStats.fAvgGainPercent)
        fHR = (tEquityStats.dblHR)
        fROI = (tEquityStats.fROI)
        fMaxDrawDown = (tEquityStats.fMaxDrawDownPercent)
        fROW = (tEquityStats.fReturnDrawDownRatio)
        fAvgWin = tEquityStats.dblAvgWinDollar
        fAvgLoss = tEquityStats.dblAveLossDollar
        If tEquityStats.dblAveLossDollar <> 0 Then fWinsLosses = tEquityStats.dblAvgWinDollar / tEquityStats.dblAveLossDollar
        fStDev = (tEquityStats.fGainStandardDeviation)

        sResults = AlbeTix.modLocalize.TL("%1, %2%, %3%, %4%, %5%, %6, $%7, $%8, %9, %10", Format(nNumTrades, "0"), Format(fHR * 100, "0.00"), Format(fAvgGain * 100, "0.00"), Format(fROI * 100, "0.00"), Format(fMaxDrawDown * 100, "0.00"), Format(fROW, "0.00"), Format(fAvgWin, "0.00"), Format(fAvgLoss, "0.00"), Format(fWinsLosses, "0.00"), Format(fStDev, "0.00"))
    End Sub
#End Region

End Class
