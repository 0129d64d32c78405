Option Strict Off
Option Explicit On

Imports System.ComponentModel

''' <summary>
''' The search settings behind frmStrategyFinder's Settings button: the genetic search (population,
''' survivors, mutation, reinitialization), the fitness and deviation measures and the constraints
''' a candidate must meet. Shown in a property grid; kept in the profile INI with the other settings.
''' </summary>
Public Class CSearchSettings

    ''' <summary>
    ''' The numeric values are what Save writes under Fitness and DeviationFunction and what
    ''' NewExperiment passes on as FitnessType and DeviationType. Renumbering a member therefore
    ''' changes the meaning of stored settings and of the value sent to the search.
    ''' </summary>
    Public Enum enuMeasure
        ROIPerWDD = 0
        ROI = 1
        PPT = 2
        HR = 3
        AvgWin = 4
        AvgWinPerAvgLoss = 5
    End Enum

    ''' <summary>
    ''' These defaults pass Validate as they stand: 5 survivors is below the population of 50, a 10
    ''' % rate is within 0 to 100, and both counts are at least 1.
    ''' </summary>
    Private mnPopulationSize As Integer = 50
    Private mnSurvivors As Integer = 5
    Private mnMutationRate As Integer = 10
    Private mnReinitialize As Integer = 1000
    Private mnFitness As enuMeasure = enuMeasure.ROIPerWDD
    Private mnDeviation As enuMeasure = enuMeasure.ROIPerWDD
    ''' <summary>
    ''' Validate checks neither this field nor MaxDrawDown, MaxDeviation or AllStrategies;
    ''' NewExperiment hands them to CExperiment as they are.
    ''' </summary>
    Private mnMinTrades As Integer = 1
    Private mfMaxDrawDown As Single = 100
    Private mfMaxDeviation As Single = 100
    Private mbAllStrategies As Boolean

    ''' <summary>
    ''' The setters store whatever the property grid enters. Range checks live only in Validate,
    ''' which the settings dialog calls on OK and ValidateUI calls before a run.
    ''' </summary>
    <Category("Fast Search"), Description("Number of candidates in each generation.")> _
    Public Property PopulationSize() As Integer
        Get
            Return mnPopulationSize
        End Get
        Set(ByVal Value As Integer)
            mnPopulationSize = Value
        End Set
    End Property

    <Category("Fast Search"), Description("Best candidates kept unchanged into the next generation (fewer than the population).")> _
    Public Property Survivors() As Integer
        Get
            Return mnSurvivors
        End Get
        Set(ByVal Value As Integer)
            mnSurvivors = Value
        End Set
    End Property

    <Category("Fast Search"), Description("Chance (0 to 100 %) that a new candidate gets one random parameter.")> _
    Public Property MutationRate() As Integer
        Get
            Return mnMutationRate
        End Get
        Set(ByVal Value As Integer)
            mnMutationRate = Value
        End Set
    End Property

    <Category("Fast Search"), Description("Generations after which the population starts afresh.")> _
    Public Property Reinitialize() As Integer
        Get
            Return mnReinitialize
        End Get
        Set(ByVal Value As Integer)
            mnReinitialize = Value
        End Set
    End Property

    <Category("Ranking"), Description("Back-test statistic the candidates are ranked by.")> _
    Public Property Fitness() As enuMeasure
        Get
            Return mnFitness
        End Get
        Set(ByVal Value As enuMeasure)
            mnFitness = Value
        End Set
    End Property

    <Category("Ranking"), Description("Statistic compared between forward test and back test.")> _
    Public Property Deviation() As enuMeasure
        Get
            Return mnDeviation
        End Get
        Set(ByVal Value As enuMeasure)
            mnDeviation = Value
        End Set
    End Property

    <Category("Constraints"), Description("Fewest back-test trades a candidate needs.")> _
    Public Property MinTrades() As Integer
        Get
            Return mnMinTrades
        End Get
        Set(ByVal Value As Integer)
            mnMinTrades = Value
        End Set
    End Property

    <Category("Constraints"), Description("Largest back-test drawdown (%) a candidate may have.")> _
    Public Property MaxDrawDown() As Single
        Get
            Return mfMaxDrawDown
        End Get
        Set(ByVal Value As Single)
            mfMaxDrawDown = Value
        End Set
    End Property

    <Category("Constraints"), Description("Largest drop (%) of the forward test against the back test.")> _
    Public Property MaxDeviation() As Single
        Get
            Return mfMaxDeviation
        End Get
        Set(ByVal Value As Single)
            mfMaxDeviation = Value
        End Set
    End Property

    <Category("Output"), Description("Log the statistics of all strategies, not only the one searched.")> _
    Public Property AllStrategies() As Boolean
        Get
            Return mbAllStrategies
        End Get
        Set(ByVal Value As Boolean)
            mbAllStrategies = Value
        End Set
    End Property

    ''' <summary>Empty when valid, else what is wrong (the same rules as the older finder's form).</summary>
    Public Function Validate() As String
        ' The rules are checked in this order and only the first failing one is reported. With
        ' population 5, survivors 5 and mutation 150, the mutation message comes back and the
        ' survivors rule is not reached until the rate is corrected.
        If mnMutationRate < 0 Or mnMutationRate > 100 Then Return AlbeTix.modLocalize.TL("The 'Mutation Rate' value needs to be between 0% and 100%.")
        If mnPopulationSize < 1 Then Return AlbeTix.modLocalize.TL("The 'Population Size' value needs to be a positive value.")
        If mnSurvivors < 1 Then Return AlbeTix.modLocalize.TL("The 'Number of Survivors' value needs to be a positive value.")
        ' Survivors must be strictly smaller than the population: 50 survivors out of 50 fails, 49
        ' passes.
        If mnSurvivors >= mnPopulationSize Then Return AlbeTix.modLocalize.TL("The 'Number of Survivors' needs to be smaller than the 'Population Size'.")
        If mnReinitialize < 1 Then Return AlbeTix.modLocalize.TL("The 'Number of iterations before reinitalization' value needs to be a positive value.")
        Return ""
    End Function

    ''' <summary>
    ''' Reads the keys Save writes. Note that Deviation is kept under DeviationFunction and
    ''' PopulationSize under Population, so renaming a property does not rename its key.
    ''' </summary>
    Public Sub Load(ByVal oIni As OTUtility2008.CIni, ByVal sSection As String)
        mnPopulationSize = oIni.LoadData(sSection, "Population", mnPopulationSize)
        mnSurvivors = oIni.LoadData(sSection, "Survivors", mnSurvivors)
        mnMutationRate = oIni.LoadData(sSection, "Mutation", mnMutationRate)
        mnReinitialize = oIni.LoadData(sSection, "Reinitialize", mnReinitialize)
        ' Enums travel through the INI as integers: CInt on save, CType back to enuMeasure here.
        mnFitness = CType(oIni.LoadData(sSection, "Fitness", CInt(mnFitness)), enuMeasure)
        mnDeviation = CType(oIni.LoadData(sSection, "DeviationFunction", CInt(mnDeviation)), enuMeasure)
        mnMinTrades = oIni.LoadData(sSection, "MinTrades", mnMinTrades)
        mfMaxDrawDown = oIni.LoadData(sSection, "MaxDrawDown", mfMaxDrawDown)
        mfMaxDeviation = oIni.LoadData(sSection, "MaxDeviation", mfMaxDeviation)
        mbAllStrategies = oIni.LoadData(sSection, "AllStrategies", mbAllStrategies)
    End Sub

    ''' <summary>
    ''' cmdEditSettings copies an instance by Saving it into one CIni and Loading another instance
    ''' from it. A field missing from either method is therefore lost in that copy as well as in the
    ''' INI.
    ''' </summary>
    Public Sub Save(ByVal oIni As OTUtility2008.CIni, ByVal sSection As String)
        oIni.SaveData(sSection, "Population", mnPopulationSize)
        oIni.SaveData(sSection, "Survivors", mnSurvivors)
        oIni.SaveData(sSection, "Mutation", mnMutationRate)
        oIni.SaveData(sSection, "Reinitialize", mnReinitialize)
        oIni.SaveData(sSection, "Fitness", CInt(mnFitness))
        oIni.SaveData(sSection, "DeviationFunction", CInt(mnDeviation))
        oIni.SaveData(sSection, "MinTrades", mnMinTrades)
        oIni.SaveData(sSection, "MaxDrawDown", mfMaxDrawDown)
        oIni.SaveData(sSection, "MaxDeviation", mfMaxDeviation)
        oIni.SaveData(sSection, "AllStrategies", mbAllStrategies)
    End Sub

End Class
