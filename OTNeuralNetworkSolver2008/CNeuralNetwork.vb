Imports System.Runtime.Serialization

''' <summary>
''' A feed-forward network with one output, one hidden layer (two with ExtraLayer) and a
''' bias on every layer, trained by back-propagation. Inputs and the target are rescaled to
''' 0..1 through the per-column grids that RescaleDataSet finds (column Inputs is the target).
''' Trained networks are kept in the strategy database (see Stored networks).
''' The settings are the ones the score block keeps in its ini file. Serializable, because the
''' score block saves its two networks with its own data.
''' </summary>
<Serializable()> _
Public Class CNeuralNetwork

    Public Enum enuTargetType
        enuProfitPctGross = 0
        enuAPR
        enuBinary
        enuSignalLoss
        enuExcursion
        enuProfitLoss
        enuRange
        enuNetRange
        enuDirectionChanges
        enuVariance
        enuHurst
        enuVBA
        enuTicks
        enuTicksPositive
    End Enum

    Public Enum enuDynamicStepType
        enuDaily = 0
        enuWeekly
        enuMonthlyFirst
        enuQuarterlyFirst
        enuSemiannualFirst
        enuYearlyFirst
    End Enum

    ''' <summary>Which sides train; the score block's ini default 0 trains both.</summary>
    Public Enum enuTrainFor
        enuTrainBoth = 0
        enuTrainLong
        enuTrainShort
        ''' <summary>frmBlockScoring's spelling of enuTrainLong.</summary>
        lngLong = enuTrainLong
    End Enum

    ''' <summary>frmBlockScore spells the three kinds enuNetwork, enuDynamic and enuCluster.</summary>
    Public Enum enuNetworkType
        kGlobalNN = 0
        kDynamicNN
        kClusteringNN
        enuNetwork = kGlobalNN
        enuDynamic = kDynamicNN
        enuCluster = kClusteringNN
    End Enum

    Public Enum enuTransferFunction
        enuSigmoid = 0
        enuTanh
    End Enum

#Region "Settings"

    Private mnInputs As Integer
    Private mbGlobal As Boolean = True
    Private mbCluster As Boolean
    Private mbDynamic As Boolean
    Private msPath As String = ""
    Private mnTrainFor As enuTrainFor
    Private mbExtraLayer As Boolean
    Private mnNumIndividuals As Integer = 1
    Private mnDynamicStep As enuDynamicStepType = enuDynamicStepType.enuQuarterlyFirst
    Private mnBarsPriorTo As Integer
    Private mnTransferFunction As enuTransferFunction
    Private mnMaxSamples As Integer = 5000
    Private mnHiddenNeurons As Integer
    Private mnHiddenNeuronsTwo As Integer
    Private mbAutomatic As Boolean = True
    Private mbManual As Boolean
    Private mnSamplesOutOfRange As Integer = 10
    Private mfPrecision As Single = 1
    Private mnEpochs As Integer = 300
    Private mdLastDate As Date
    Private mbBackTest As Boolean = True
    Private mnLongs As Integer
    Private mnShorts As Integer

    Public Property Inputs() As Integer
        Get
            Return mnInputs
        End Get
        Set(ByVal Value As Integer)
            If Value <> mnInputs Then
                mnInputs = Value
                ResetNetwork()
            End If
        End Set
    End Property

    Public Property [Global]() As Boolean
        Get
            Return mbGlobal
        End Get
        Set(ByVal Value As Boolean)
            mbGlobal = Value
        End Set
    End Property

    Public Property Cluster() As Boolean
        Get
            Return mbCluster
        End Get
        Set(ByVal Value As Boolean)
            mbCluster = Value
        End Set
    End Property

    Public Property Dynamic() As Boolean
        Get
            Return mbDynamic
        End Get
        Set(ByVal Value As Boolean)
            mbDynamic = Value
        End Set
    End Property

    Public Property Path() As String
        Get
            Return msPath
        End Get
        Set(ByVal Value As String)
            msPath = Value
        End Set
    End Property

    Public Property TrainFor() As enuTrainFor
        Get
            Return mnTrainFor
        End Get
        Set(ByVal Value As enuTrainFor)
            mnTrainFor = Value
        End Set
    End Property

    Public Property ExtraLayer() As Boolean
        Get
            Return mbExtraLayer
        End Get
        Set(ByVal Value As Boolean)
            If Value <> mbExtraLayer Then
                mbExtraLayer = Value
                ResetNetwork()
            End If
        End Set
    End Property

    Public Property NumIndividuals() As Integer
        Get
            Return mnNumIndividuals
        End Get
        Set(ByVal Value As Integer)
            mnNumIndividuals = Value
        End Set
    End Property

    Public Property DynamicStep() As enuDynamicStepType
        Get
            Return mnDynamicStep
        End Get
        Set(ByVal Value As enuDynamicStepType)
            mnDynamicStep = Value
        End Set
    End Property

    Public Property BarsPriorTo() As Integer
        Get
            Return mnBarsPriorTo
        End Get
        Set(ByVal Value As Integer)
            mnBarsPriorTo = Value
        End Set
    End Property

    Public Property TransferFunction() As enuTransferFunction
        Get
            Return mnTransferFunction
        End Get
        Set(ByVal Value As enuTransferFunction)
            mnTransferFunction = Value
        End Set
    End Property

    Public Property MaxSamples() As Integer
        Get
            Return mnMaxSamples
        End Get
        Set(ByVal Value As Integer)
            mnMaxSamples = Value
        End Set
    End Property

    Public Property HiddenNeurons() As Integer
        Get
            Return mnHiddenNeurons
        End Get
        Set(ByVal Value As Integer)
            If Value <> mnHiddenNeurons Then
                mnHiddenNeurons = Value
                ResetNetwork()
            End If
        End Set
    End Property

    Public Property HiddenNeuronsTwo() As Integer
        Get
            Return mnHiddenNeuronsTwo
        End Get
        Set(ByVal Value As Integer)
            If Value <> mnHiddenNeuronsTwo Then
                mnHiddenNeuronsTwo = Value
                ResetNetwork()
            End If
        End Set
    End Property

    Public Property Automatic() As Boolean
        Get
            Return mbAutomatic
        End Get
        Set(ByVal Value As Boolean)
            mbAutomatic = Value
        End Set
    End Property

    Public Property Manual() As Boolean
        Get
            Return mbManual
        End Get
        Set(ByVal Value As Boolean)
            mbManual = Value
        End Set
    End Property

    ''' <summary>Percent of the samples at each end of a column left out of its range.</summary>
    Public Property SamplesOutOfRange() As Integer
        Get
            Return mnSamplesOutOfRange
        End Get
        Set(ByVal Value As Integer)
            mnSamplesOutOfRange = Value
        End Set
    End Property

    ''' <summary>Training stops when the mean absolute error falls below this percent.</summary>
    Public Property Precision() As Single
        Get
            Return mfPrecision
        End Get
        Set(ByVal Value As Single)
            mfPrecision = Value
        End Set
    End Property

    Public Property Epochs() As Integer
        Get
            Return mnEpochs
        End Get
        Set(ByVal Value As Integer)
            mnEpochs = Value
        End Set
    End Property

    Public Property LastDate() As Date
        Get
            Return mdLastDate
        End Get
        Set(ByVal Value As Date)
            mdLastDate = Value
        End Set
    End Property

    Public Property BackTest() As Boolean
        Get
            Return mbBackTest
        End Get
        Set(ByVal Value As Boolean)
            mbBackTest = Value
        End Set
    End Property

    Public Property Longs() As Integer
        Get
            Return mnLongs
        End Get
        Set(ByVal Value As Integer)
            mnLongs = Value
        End Set
    End Property

    Public Property Shorts() As Integer
        Get
            Return mnShorts
        End Get
        Set(ByVal Value As Integer)
            mnShorts = Value
        End Set
    End Property

#End Region

#Region "Network"

    ' Weights: input->hidden (with bias row at index mnInputs), hidden->hidden2, ->output.
    Private mafWih(,) As Double
    Private mafWhh(,) As Double
    Private mafWho() As Double
    ' Rescaling grids (see Rescaling), one row per input and the target at index mnInputs,
    ' and whether each input is used.
    Private mafGrid(,) As Double
    Private mabPerf() As Boolean
    ' Certainty (100 - mean absolute error in percent) of each training epoch.
    Private mafTrainCertainty As New List(Of Single)
    Private mafTestCertainty As New List(Of Single)
    Private mnSeed As Integer = 1

    Private ReadOnly Property NumHidden() As Integer
        Get
            If mnHiddenNeurons > 0 Then Return mnHiddenNeurons
            Return Math.Max(2, mnInputs \ 2 + 1)
        End Get
    End Property

    Private ReadOnly Property NumHiddenTwo() As Integer
        Get
            If mnHiddenNeuronsTwo > 0 Then Return mnHiddenNeuronsTwo
            Return Math.Max(2, NumHidden \ 2 + 1)
        End Get
    End Property

    ''' <summary>Forgets the trained weights; the next training starts from small random ones.</summary>
    Public Sub ResetNetwork()
        mafWih = Nothing
        mafWhh = Nothing
        mafWho = Nothing
    End Sub

    ''' <summary>The automatic settings: hidden layer sizes from the number of inputs.</summary>
    Public Sub SetAutomaticSettings()
        mnHiddenNeurons = Math.Max(2, mnInputs \ 2 + 1)
        mnHiddenNeuronsTwo = Math.Max(2, mnHiddenNeurons \ 2 + 1)
        mbExtraLayer = False
        ResetNetwork()
    End Sub

    ''' <summary>
    ''' An untrained network with this one's settings, for one training run; nSeed picks its
    ''' starting weights (clustering networks train one individual per seed).
    ''' </summary>
    Friend Function TrainingCopy(ByVal nSeed As Integer) As CNeuralNetwork
        Dim oCopy As CNeuralNetwork = DirectCast(Me.MemberwiseClone(), CNeuralNetwork)
        oCopy.ResetNetwork()
        oCopy.mafGrid = Nothing
        oCopy.mabPerf = Nothing
        oCopy.mafTrainCertainty = New List(Of Single)
        oCopy.mafTestCertainty = New List(Of Single)
        oCopy.mnSeed = nSeed
        Return oCopy
    End Function

    Private Sub InitWeights()
        Dim oRnd As New Random(mnSeed)
        Dim i, j As Integer
        Dim nLast As Integer = NumHidden

        ReDim mafWih(mnInputs, NumHidden - 1)
        For i = 0 To mnInputs
            For j = 0 To NumHidden - 1
                mafWih(i, j) = oRnd.NextDouble - 0.5
            Next
        Next
        If mbExtraLayer Then
            ReDim mafWhh(NumHidden, NumHiddenTwo - 1)
            For i = 0 To NumHidden
                For j = 0 To NumHiddenTwo - 1
                    mafWhh(i, j) = oRnd.NextDouble - 0.5
                Next
            Next
            nLast = NumHiddenTwo
        End If
        ReDim mafWho(nLast)
        For i = 0 To nLast
            mafWho(i) = oRnd.NextDouble - 0.5
        Next
    End Sub

    Private Function Transfer(ByVal dX As Double) As Double
        If mnTransferFunction = enuTransferFunction.enuTanh Then Return (Math.Tanh(dX) + 1) / 2
        Return 1 / (1 + Math.Exp(-dX))
    End Function

    ''' <summary>Derivative of Transfer, written in terms of its output y.</summary>
    Private Function TransferSlope(ByVal dY As Double) As Double
        If mnTransferFunction = enuTransferFunction.enuTanh Then Return 2 * dY * (1 - dY)
        Return dY * (1 - dY)
    End Function

    Private Function Layer(ByVal adIn() As Double, ByVal adW(,) As Double) As Double()
        Dim nIn As Integer = adIn.Length
        Dim adOut(adW.GetLength(1) - 1) As Double
        Dim i, j As Integer
        Dim dSum As Double

        For j = 0 To adOut.Length - 1
            dSum = adW(nIn, j)
            For i = 0 To nIn - 1
                dSum += adIn(i) * adW(i, j)
            Next
            adOut(j) = Transfer(dSum)
        Next
        Return adOut
    End Function

    Private Function Output(ByVal adIn() As Double) As Double
        Dim dSum As Double = mafWho(adIn.Length)
        For i As Integer = 0 To adIn.Length - 1
            dSum += adIn(i) * mafWho(i)
        Next
        Return Transfer(dSum)
    End Function

    ''' <summary>
    ''' Runs the network on inputs already rescaled to 0..1 and returns its output (0..1, the
    ''' rescaled target). An untrained network returns 0.
    ''' </summary>
    Public Function RunNetwork(ByVal afInputs() As Single) As Single
        Dim adIn(mnInputs - 1) As Double
        Dim adHidden() As Double

        If mafWho Is Nothing Then Return 0
        For i As Integer = 0 To mnInputs - 1
            adIn(i) = afInputs(i)
        Next
        adHidden = Layer(adIn, mafWih)
        If mbExtraLayer Then adHidden = Layer(adHidden, mafWhh)
        Return CSng(Output(adHidden))
    End Function

    ''' <summary>The mean absolute error in percent of the network on samples 0 to nLast.</summary>
    Friend Function TestError(ByVal afSamples(,) As Single, ByVal afTarget() As Single, ByVal nLast As Integer) As Double
        Dim afIn(mnInputs - 1) As Single
        Dim dSum As Double

        If nLast < 0 Then Return 0
        For n As Integer = 0 To nLast
            For i As Integer = 0 To mnInputs - 1
                afIn(i) = afSamples(n, i)
            Next
            dSum += Math.Abs(afTarget(n) - RunNetwork(afIn))
        Next
        Return dSum / (nLast + 1) * 100
    End Function

    Friend ReadOnly Property Certainty(ByVal bTest As Boolean) As List(Of Single)
        Get
            Return If(bTest, mafTestCertainty, mafTrainCertainty)
        End Get
    End Property

    ''' <summary>One back-propagation pass over samples 0 to nLast; returns its mean absolute error in percent.</summary>
    Friend Function TrainEpoch(ByVal afSamples(,) As Single, ByVal afTarget() As Single, ByVal nLast As Integer) As Double
        Const LEARNING_RATE As Double = 0.5
        Dim nSample, i, j, k As Integer
        Dim adIn(mnInputs - 1) As Double
        Dim adH1(), adH2(), adTop() As Double
        Dim dOut, dErr, dDeltaOut, dSumErr As Double
        Dim adDelta1(), adDelta2() As Double

        If mafWho Is Nothing Then InitWeights()
        dSumErr = 0
        For nSample = 0 To nLast
            For i = 0 To mnInputs - 1
                adIn(i) = afSamples(nSample, i)
            Next
            adH1 = Layer(adIn, mafWih)
            adH2 = Nothing
            adTop = adH1
            If mbExtraLayer Then
                adH2 = Layer(adH1, mafWhh)
                adTop = adH2
            End If
            dOut = Output(adTop)
            dErr = afTarget(nSample) - dOut
            dSumErr += Math.Abs(dErr)
            dDeltaOut = dErr * TransferSlope(dOut)

            ' Deltas of the top hidden layer, then of the first when there are two.
            ReDim adDelta2(adTop.Length - 1)
            For j = 0 To adTop.Length - 1
                adDelta2(j) = dDeltaOut * mafWho(j) * TransferSlope(adTop(j))
            Next
            If mbExtraLayer Then
                ReDim adDelta1(adH1.Length - 1)
                For i = 0 To adH1.Length - 1
                    For k = 0 To adH2.Length - 1
                        adDelta1(i) += adDelta2(k) * mafWhh(i, k)
                    Next
                    adDelta1(i) *= TransferSlope(adH1(i))
                Next
            Else
                adDelta1 = adDelta2
            End If

            For j = 0 To adTop.Length - 1
                mafWho(j) += LEARNING_RATE * dDeltaOut * adTop(j)
            Next
            mafWho(adTop.Length) += LEARNING_RATE * dDeltaOut
            If mbExtraLayer Then
                For i = 0 To adH1.Length - 1
                    For k = 0 To adH2.Length - 1
                        mafWhh(i, k) += LEARNING_RATE * adDelta2(k) * adH1(i)
                    Next
                Next
                For k = 0 To adH2.Length - 1
                    mafWhh(adH1.Length, k) += LEARNING_RATE * adDelta2(k)
                Next
            End If
            For i = 0 To mnInputs - 1
                For j = 0 To adH1.Length - 1
                    mafWih(i, j) += LEARNING_RATE * adDelta1(j) * adIn(i)
                Next
            Next
            For j = 0 To adH1.Length - 1
                mafWih(mnInputs, j) += LEARNING_RATE * adDelta1(j)
            Next
        Next
        If nLast < 0 Then Return 0
        Return dSumErr / (nLast + 1) * 100
    End Function

#End Region

#Region "Rescaling"

    ' Every column (the inputs, then the target at index Inputs) is rescaled through a grid of
    ' 101 points: point k is the value below which k percent of the training samples lie. A
    ' value maps to its place in the grid divided by 100, so 0..1.
    Friend Const GRID_POINTS As Integer = 101

    Private Function HasRange(ByVal nIndex As Integer) As Boolean
        Return mafGrid IsNot Nothing AndAlso nIndex >= 0 AndAlso nIndex <= mafGrid.GetUpperBound(0) AndAlso mafGrid(nIndex, GRID_POINTS - 1) > mafGrid(nIndex, 0)
    End Function

    ''' <summary>Value of column nIndex (Inputs = the target) as its place in the grid, 0..1.</summary>
    Public Function Rescale(ByVal dValue As Double, ByVal nIndex As Integer) As Single
        Dim nLow, nHigh As Integer

        If Not HasRange(nIndex) Then Return CSng(dValue)
        If dValue <= mafGrid(nIndex, 0) Then Return 0
        If dValue >= mafGrid(nIndex, GRID_POINTS - 1) Then Return 1
        ' nLow: last point at or below the value; nHigh: first point at or above it. A value
        ' that several points share takes the middle of them.
        nLow = 0
        Do While nLow < GRID_POINTS - 1 AndAlso mafGrid(nIndex, nLow + 1) <= dValue
            nLow += 1
        Loop
        nHigh = GRID_POINTS - 1
        Do While nHigh > 0 AndAlso mafGrid(nIndex, nHigh - 1) >= dValue
            nHigh -= 1
        Loop
        If nHigh <= nLow Then Return CSng((nLow + nHigh) / 2.0 / (GRID_POINTS - 1))
        Return CSng((nLow + (dValue - mafGrid(nIndex, nLow)) / (mafGrid(nIndex, nHigh) - mafGrid(nIndex, nLow))) / (GRID_POINTS - 1))
    End Function

    ''' <summary>The reverse of Rescale: the grid value at place dValue (0..1).</summary>
    Public Function InvRescale(ByVal dValue As Double, ByVal nIndex As Integer) As Single
        Dim dPlace As Double
        Dim nPoint As Integer

        If Not HasRange(nIndex) Then Return CSng(dValue)
        dPlace = Math.Max(0, Math.Min(1, dValue)) * (GRID_POINTS - 1)
        nPoint = Math.Min(CInt(Math.Floor(dPlace)), GRID_POINTS - 2)
        Return CSng(mafGrid(nIndex, nPoint) + (dPlace - nPoint) * (mafGrid(nIndex, nPoint + 1) - mafGrid(nIndex, nPoint)))
    End Function

    ''' <summary>
    ''' False when the value lies in the outer nIgnoreSamples percent of the training samples at
    ''' either end of column nIndex. With nIgnoreSamples 0, or no grid, every value passes.
    ''' </summary>
    Public Function IsWithinRange(ByVal dValue As Double, ByVal nIndex As Integer, ByVal nIgnoreSamples As Integer) As Boolean
        Dim nIgnore As Integer = Math.Min(nIgnoreSamples, (GRID_POINTS - 1) \ 2)
        If nIgnore <= 0 OrElse Not HasRange(nIndex) Then Return True
        Return dValue >= mafGrid(nIndex, nIgnore) AndAlso dValue <= mafGrid(nIndex, GRID_POINTS - 1 - nIgnore)
    End Function

    ''' <summary>
    ''' Rescales samples 0 to nLast of every input column and the target into the output arrays
    ''' (which may be the input arrays). With bSetGrid the grids are first taken from this set.
    ''' The inputs' signal types do not change the rescaling.
    ''' </summary>
    Public Sub RescaleDataSet(ByVal nInputs As Integer, ByVal afSamples(,) As Single, ByVal afTarget() As Single, ByRef afSamplesOut(,) As Single, ByRef afTargetOut() As Single, ByVal nLast As Integer, ByVal anSignalTypes() As Integer, ByVal bSetGrid As Boolean)
        Dim i, n As Integer
        Dim afColumn(nLast) As Double

        If nLast < 0 Then Exit Sub
        If bSetGrid Then
            ReDim mafGrid(nInputs, GRID_POINTS - 1)
            ReDim mabPerf(nInputs)
            For i = 0 To nInputs
                For n = 0 To nLast
                    afColumn(n) = If(i = nInputs, afTarget(n), afSamples(n, i))
                Next
                Array.Sort(afColumn)
                For k As Integer = 0 To GRID_POINTS - 1
                    Dim dPlace As Double = k / (GRID_POINTS - 1.0) * nLast
                    Dim nBelow As Integer = CInt(Math.Floor(dPlace))
                    Dim nAbove As Integer = Math.Min(nBelow + 1, nLast)
                    mafGrid(i, k) = afColumn(nBelow) + (dPlace - nBelow) * (afColumn(nAbove) - afColumn(nBelow))
                Next
                mabPerf(i) = True
            Next
        End If
        If afSamplesOut Is Nothing OrElse afSamplesOut.GetUpperBound(0) < nLast Then ReDim afSamplesOut(nLast, nInputs - 1)
        If afTargetOut Is Nothing OrElse afTargetOut.GetUpperBound(0) < nLast Then ReDim afTargetOut(nLast)
        For n = 0 To nLast
            For i = 0 To nInputs - 1
                afSamplesOut(n, i) = Rescale(afSamples(n, i), i)
            Next
            afTargetOut(n) = Rescale(afTarget(n), nInputs)
        Next
    End Sub

    ''' <summary>
    ''' Makes a set of nNumSamples samples by cycling through samples 0 to nLast and returns
    ''' its last index.
    ''' </summary>
    Public Function ResizeDataSet(ByVal nInputs As Integer, ByVal afSamples(,) As Single, ByVal afTarget() As Single, ByRef afSamplesOut(,) As Single, ByRef afTargetOut() As Single, ByVal nLast As Integer, ByVal nNumSamples As Integer) As Integer
        Dim afNew(nNumSamples - 1, nInputs - 1) As Single
        Dim afNewTarget(nNumSamples - 1) As Single

        If nLast < 0 OrElse nNumSamples <= 0 Then Return nLast
        For n As Integer = 0 To nNumSamples - 1
            For i As Integer = 0 To nInputs - 1
                afNew(n, i) = afSamples(n Mod (nLast + 1), i)
            Next
            afNewTarget(n) = afTarget(n Mod (nLast + 1))
        Next
        afSamplesOut = afNew
        afTargetOut = afNewTarget
        Return nNumSamples - 1
    End Function

#End Region

#Region "Stored networks"

    ' The tables of one side ("-L" long, "-S" short) in the strategy database, each named after
    ' the block's unique ID: the weights, the grid and certainty of the trained networks, and
    ' the samples the block collected for training.
    Private Shared ReadOnly masNetworkTables() As String = {"_Winputhidden", "_Whiddenhidden", "_Whiddenoutput", "_Grid", "_Certainty"}
    Private Const DATA_TABLE As String = "_Data"

    Private Shared Function SideSuffix(ByVal bLong As Boolean) As String
        Return If(bLong, "-L", "-S")
    End Function

    Private Shared Function HasRows(ByVal oConn As OTUtility2008.CADOConnection, ByVal sTable As String) As Boolean
        If Not oConn.TableExists(sTable) Then Return False
        Return CInt(oConn.ExecuteScalar("SELECT COUNT(*) FROM [" & sTable & "]")) > 0
    End Function

    ''' <summary>
    ''' Whether a trained long and short network are stored (their input weights), and whether
    ''' samples were collected for each side.
    ''' </summary>
    Public Sub CheckNetworkExistance(ByVal oConn As OTUtility2008.CADOConnection, ByVal sUniqueID As String, ByRef bLongExists As Boolean, ByRef bShortExists As Boolean, ByRef bLongDataExists As Boolean, ByRef bShortDataExists As Boolean)
        bLongExists = HasRows(oConn, sUniqueID & masNetworkTables(0) & SideSuffix(True))
        bShortExists = HasRows(oConn, sUniqueID & masNetworkTables(0) & SideSuffix(False))
        bLongDataExists = HasRows(oConn, sUniqueID & DATA_TABLE & SideSuffix(True))
        bShortDataExists = HasRows(oConn, sUniqueID & DATA_TABLE & SideSuffix(False))
    End Sub

    ''' <summary>Whether the long network holds weights trained for the symbol.</summary>
    Public Function IsTrainedSymbol(ByVal oConn As OTUtility2008.CADOConnection, ByVal sUniqueID As String, ByVal sSymbol As String) As Boolean
        Dim sTable As String = sUniqueID & masNetworkTables(0) & SideSuffix(True)

        If Not oConn.TableExists(sTable) Then Return False
        Using oCommand = oConn.Connection.CreateCommand()
            oCommand.CommandText = "SELECT COUNT(*) FROM [" & sTable & "] WHERE [Symbol] = ?"
            oCommand.Parameters.AddWithValue("Symbol", sSymbol)
            Return CInt(oCommand.ExecuteScalar()) > 0
        End Using
    End Function

    ''' <summary>
    ''' Removes the trained networks of both sides and the collected samples of a block from the
    ''' strategy database. Dynamic networks keep the same tables, so bDynamic changes nothing.
    ''' </summary>
    Public Shared Sub DeleteResults(ByVal sPath As String, ByVal sUniqueID As String, ByVal bDynamic As Boolean)
        DropTables(sPath, sUniqueID, True, True)
        DropTables(sPath, sUniqueID, False, True)
    End Sub

    ''' <summary>Removes the trained network of one side; its samples go too only with bDeleteData.</summary>
    Public Shared Sub DeleteNetwork(ByVal sPath As String, ByVal sUniqueID As String, ByVal bLong As Boolean, ByVal bDeleteData As Boolean)
        DropTables(sPath, sUniqueID, bLong, bDeleteData)
    End Sub

    Private Shared Sub DropTables(ByVal sPath As String, ByVal sUniqueID As String, ByVal bLong As Boolean, ByVal bData As Boolean)
        Dim db As DAO.Database

        If Not System.IO.File.Exists(sPath) Then Exit Sub
        db = OTUtility2008.goDBEngine.OpenDatabase(sPath)
        Try
            For Each sTable As String In masNetworkTables
                OTUtility2008.DAODeleteTable(db, sUniqueID & sTable & SideSuffix(bLong))
            Next
            If bData Then OTUtility2008.DAODeleteTable(db, sUniqueID & DATA_TABLE & SideSuffix(bLong))
        Finally
            db.Close()
        End Try
    End Sub

    ' Layout of the network tables: [ID] numbers the rows (an input, a hidden neuron, the bias
    ' last; a grid column with the target last), then the key columns of the kind of network
    ' ([Symbol] unless global, [Date] for dynamic, [Individual] for clustering networks), then
    ' the values: [Weights] (the row's weights, blank-separated), or [Perf] and the grid points
    ' [G0]..[G100]. Certainty rows hold [Epoch], the keys, [Train] and [Test].
    Private Function KeyColumns() As String
        Dim sColumns As String = ""
        If Not mbGlobal Then sColumns &= "[Symbol] TEXT(255), "
        If mbDynamic Then sColumns &= "[Date] DATETIME, "
        If mbCluster Then sColumns &= "[Individual] INTEGER, "
        Return sColumns
    End Function

    Private Function TableDDL(ByVal sTable As String, ByVal bLong As Boolean, ByVal sUniqueID As String) As String
        Dim sDDL As String = "CREATE TABLE [" & sUniqueID & sTable & SideSuffix(bLong) & "] ("
        Select Case sTable
            Case "_Grid"
                sDDL &= "[ID] INTEGER, " & KeyColumns() & "[Perf] BIT"
                For k As Integer = 0 To GRID_POINTS - 1
                    sDDL &= ", [G" & k & "] FLOAT"
                Next
            Case "_Certainty"
                sDDL &= "[Epoch] INTEGER, " & KeyColumns() & "[Train] FLOAT, [Test] FLOAT"
            Case Else
                sDDL &= "[ID] INTEGER, " & KeyColumns() & "[Weights] MEMO"
        End Select
        Return sDDL & ")"
    End Function

    Public Sub CreateAllTables(ByVal oConn As OTUtility2008.CADOConnection, ByVal bLong As Boolean, ByVal sUniqueID As String)
        For Each sTable As String In masNetworkTables
            If Not oConn.TableExists(sUniqueID & sTable & SideSuffix(bLong)) Then oConn.ExecuteNonQuery(TableDDL(sTable, bLong, sUniqueID))
        Next
    End Sub

    Public Sub CreateGridTable(ByVal oConn As OTUtility2008.CADOConnection, ByVal bLong As Boolean, ByVal sUniqueID As String)
        If Not oConn.TableExists(sUniqueID & "_Grid" & SideSuffix(bLong)) Then oConn.ExecuteNonQuery(TableDDL("_Grid", bLong, sUniqueID))
    End Sub

    ''' <summary>Reads one side's input weights, output weights, grid and certainty tables; False without a network.</summary>
    Public Function LoadDataTables(ByVal oConn As OTUtility2008.CADOConnection, ByVal bLong As Boolean, ByVal sUniqueID As String, ByRef dtWih As DataTable, ByRef dtWho As DataTable, ByRef dtGrid As DataTable, ByRef dtCertainty As DataTable) As Boolean
        Dim sPrefix As String = sUniqueID, sSuffix As String = SideSuffix(bLong)

        If Not oConn.TableExists(sPrefix & "_Winputhidden" & sSuffix) Then Return False
        dtWih = oConn.GetDataTable("SELECT * FROM [" & sPrefix & "_Winputhidden" & sSuffix & "] ORDER BY ID ASC", sPrefix & "_Winputhidden" & sSuffix)
        dtWho = oConn.GetDataTable("SELECT * FROM [" & sPrefix & "_Whiddenoutput" & sSuffix & "] ORDER BY ID ASC", sPrefix & "_Whiddenoutput" & sSuffix)
        dtGrid = oConn.GetDataTable("SELECT * FROM [" & sPrefix & "_Grid" & sSuffix & "] ORDER BY ID ASC", sPrefix & "_Grid" & sSuffix)
        If oConn.TableExists(sPrefix & "_Certainty" & sSuffix) Then
            dtCertainty = oConn.GetDataTable("SELECT * FROM [" & sPrefix & "_Certainty" & sSuffix & "] ORDER BY Epoch ASC", sPrefix & "_Certainty" & sSuffix)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Takes the network of a symbol, date and individual from the tables LoadDataTables read
    ''' (a missing key column or an empty symbol fits every row). A network with a second hidden
    ''' layer needs its hidden-hidden table, which these tables lack: it is not loaded here.
    ''' </summary>
    Public Function LoadNetwork(ByVal dtWih As DataTable, ByVal dtWho As DataTable, ByVal dtGrid As DataTable, ByVal dtCertainty As DataTable, ByVal sSymbol As String, ByVal dDate As Date, ByVal nIndividual As Integer) As Boolean
        If mbExtraLayer Then Return False
        Return Restore(dtWih, Nothing, dtWho, dtGrid, dtCertainty, sSymbol, dDate, nIndividual)
    End Function

    ''' <summary>Loads the network of one side from the strategy database at Path.</summary>
    Public Function LoadNetwork(ByVal bLong As Boolean, ByVal sUniqueID As String, ByVal sSymbol As String, ByVal dDate As Date, ByVal nIndividual As Integer) As Boolean
        Dim db As DAO.Database
        Dim adt(4) As DataTable

        If Not System.IO.File.Exists(msPath) Then Return False
        db = OTUtility2008.goDBEngine.OpenDatabase(msPath, False, True)
        Try
            For i As Integer = 0 To masNetworkTables.Length - 1
                Dim sTable As String = sUniqueID & masNetworkTables(i) & SideSuffix(bLong)
                If OTUtility2008.DAOTableExists(db, sTable) Then adt(i) = ReadTable(db, sTable)
            Next
        Finally
            db.Close()
        End Try
        If adt(0) Is Nothing Then Return False
        Return Restore(adt(0), adt(1), adt(2), adt(3), adt(4), sSymbol, dDate, nIndividual)
    End Function

    Private Shared Function ReadTable(ByVal db As DAO.Database, ByVal sTable As String) As DataTable
        Dim rs As DAO.Recordset = db.OpenRecordset("SELECT * FROM [" & sTable & "]", DAO.RecordsetTypeEnum.dbOpenSnapshot)
        Dim dt As New DataTable(sTable)
        Dim nFields As Integer = rs.Fields.Count

        For i As Integer = 0 To nFields - 1
            dt.Columns.Add(rs.Fields(i).Name, GetType(Object))
        Next
        Do While Not rs.EOF
            Dim aoRow(nFields - 1) As Object
            For i As Integer = 0 To nFields - 1
                aoRow(i) = rs.Fields(i).Value
            Next
            dt.Rows.Add(aoRow)
            rs.MoveNext()
        Loop
        rs.Close()
        Return dt
    End Function

    Private Shared Function RowsOf(ByVal dt As DataTable, ByVal sSymbol As String, ByVal dDate As Date, ByVal nIndividual As Integer, ByVal sOrder As String) As List(Of DataRow)
        Dim colRows As New List(Of DataRow)
        If dt Is Nothing Then Return colRows
        For Each oRow As DataRow In dt.Rows
            If dt.Columns.Contains("Symbol") AndAlso Not String.IsNullOrEmpty(sSymbol) AndAlso String.Compare(CStr(oRow("Symbol")), sSymbol, True) <> 0 Then Continue For
            If dt.Columns.Contains("Date") AndAlso dDate <> Date.MinValue AndAlso CDate(oRow("Date")).Date <> dDate.Date Then Continue For
            If dt.Columns.Contains("Individual") AndAlso CInt(oRow("Individual")) <> nIndividual Then Continue For
            colRows.Add(oRow)
        Next
        colRows.Sort(Function(a, b) CInt(a(sOrder)).CompareTo(CInt(b(sOrder))))
        Return colRows
    End Function

    Private Shared Function WeightsOf(ByVal colRows As List(Of DataRow)) As Double(,)
        Dim aadRows As New List(Of Double())
        For Each oRow As DataRow In colRows
            aadRows.Add(Array.ConvertAll(CStr(oRow("Weights")).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries), Function(s) Double.Parse(s, Globalization.CultureInfo.InvariantCulture)))
        Next
        Dim adW(aadRows.Count - 1, aadRows(0).Length - 1) As Double
        For i As Integer = 0 To aadRows.Count - 1
            For j As Integer = 0 To aadRows(i).Length - 1
                adW(i, j) = aadRows(i)(j)
            Next
        Next
        Return adW
    End Function

    Private Function Restore(ByVal dtWih As DataTable, ByVal dtWhh As DataTable, ByVal dtWho As DataTable, ByVal dtGrid As DataTable, ByVal dtCertainty As DataTable, ByVal sSymbol As String, ByVal dDate As Date, ByVal nIndividual As Integer) As Boolean
        Dim colWih As List(Of DataRow) = RowsOf(dtWih, sSymbol, dDate, nIndividual, "ID")
        Dim colWhh As List(Of DataRow) = RowsOf(dtWhh, sSymbol, dDate, nIndividual, "ID")
        Dim colWho As List(Of DataRow) = RowsOf(dtWho, sSymbol, dDate, nIndividual, "ID")
        Dim colGrid As List(Of DataRow) = RowsOf(dtGrid, sSymbol, dDate, nIndividual, "ID")
        Dim adWho(,) As Double

        If colWih.Count < 2 OrElse colWho.Count = 0 OrElse (mbExtraLayer AndAlso colWhh.Count = 0) Then Return False
        mafWih = WeightsOf(colWih)
        mnInputs = colWih.Count - 1
        mnHiddenNeurons = mafWih.GetLength(1)
        If mbExtraLayer Then
            mafWhh = WeightsOf(colWhh)
            mnHiddenNeuronsTwo = mafWhh.GetLength(1)
        End If
        adWho = WeightsOf(colWho)
        ReDim mafWho(colWho.Count - 1)
        For i As Integer = 0 To colWho.Count - 1
            mafWho(i) = adWho(i, 0)
        Next
        ReDim mafGrid(mnInputs, GRID_POINTS - 1)
        ReDim mabPerf(mnInputs)
        For Each oRow As DataRow In colGrid
            Dim nID As Integer = CInt(oRow("ID"))
            If nID < 0 OrElse nID > mnInputs Then Continue For
            mabPerf(nID) = CBool(oRow("Perf"))
            For k As Integer = 0 To GRID_POINTS - 1
                mafGrid(nID, k) = CDbl(oRow("G" & k))
            Next
        Next
        mafTrainCertainty.Clear()
        mafTestCertainty.Clear()
        For Each oRow As DataRow In RowsOf(dtCertainty, sSymbol, dDate, nIndividual, "Epoch")
            mafTrainCertainty.Add(CSng(oRow("Train")))
            mafTestCertainty.Add(CSng(oRow("Test")))
        Next
        Return True
    End Function

    ''' <summary>
    ''' Stores this trained network as one side's network of a symbol, date and individual in
    ''' the strategy database at sPath, replacing the one stored under the same keys.
    ''' </summary>
    Friend Sub SaveNetwork(ByVal sPath As String, ByVal bLong As Boolean, ByVal sUniqueID As String, ByVal sSymbol As String, ByVal dDate As Date, ByVal nIndividual As Integer)
        Dim db As DAO.Database = OTUtility2008.goDBEngine.OpenDatabase(sPath)
        Dim aadWho(mafWho.Length - 1, 0) As Double

        Try
            For Each sTable As String In masNetworkTables
                If Not OTUtility2008.DAOTableExists(db, sUniqueID & sTable & SideSuffix(bLong)) Then db.Execute(TableDDL(sTable, bLong, sUniqueID))
                DeleteKeyRows(db, sUniqueID & sTable & SideSuffix(bLong), sSymbol, dDate, nIndividual)
            Next
            For i As Integer = 0 To mafWho.Length - 1
                aadWho(i, 0) = mafWho(i)
            Next
            SaveWeights(db, sUniqueID & "_Winputhidden" & SideSuffix(bLong), mafWih, sSymbol, dDate, nIndividual)
            If mbExtraLayer Then SaveWeights(db, sUniqueID & "_Whiddenhidden" & SideSuffix(bLong), mafWhh, sSymbol, dDate, nIndividual)
            SaveWeights(db, sUniqueID & "_Whiddenoutput" & SideSuffix(bLong), aadWho, sSymbol, dDate, nIndividual)

            For nID As Integer = 0 To mnInputs
                Dim qd As DAO.QueryDef = KeyQuery(db, KeyInsert(sUniqueID & "_Grid" & SideSuffix(bLong), "[ID]", "parID", ", [Perf]" & GridList("[G", "]"), ", parPerf" & GridList("parG", "")), "parID Long, parPerf Bit" & GridParameters(), sSymbol, dDate, nIndividual)
                qd.Parameters("parID").Value = nID
                qd.Parameters("parPerf").Value = mabPerf Is Nothing OrElse mabPerf(nID)
                For k As Integer = 0 To GRID_POINTS - 1
                    qd.Parameters("parG" & k).Value = If(mafGrid Is Nothing, 0, mafGrid(nID, k))
                Next
                qd.Execute(DAO.RecordsetOptionEnum.dbFailOnError)
            Next
            For nEpoch As Integer = 0 To mafTrainCertainty.Count - 1
                Dim qd As DAO.QueryDef = KeyQuery(db, KeyInsert(sUniqueID & "_Certainty" & SideSuffix(bLong), "[Epoch]", "parEpoch", ", [Train], [Test]", ", parTrain, parTest"), "parEpoch Long, parTrain IEEEDouble, parTest IEEEDouble", sSymbol, dDate, nIndividual)
                qd.Parameters("parEpoch").Value = nEpoch + 1
                qd.Parameters("parTrain").Value = mafTrainCertainty(nEpoch)
                qd.Parameters("parTest").Value = If(nEpoch < mafTestCertainty.Count, mafTestCertainty(nEpoch), 0)
                qd.Execute(DAO.RecordsetOptionEnum.dbFailOnError)
            Next
        Finally
            db.Close()
        End Try
    End Sub

    Private Shared Function GridParameters() As String
        Dim s As String = ""
        For k As Integer = 0 To GRID_POINTS - 1
            s &= ", parG" & k & " IEEEDouble"
        Next
        Return s
    End Function

    Private Shared Function GridList(ByVal sPrefix As String, ByVal sSuffix As String) As String
        Dim s As String = ""
        For k As Integer = 0 To GRID_POINTS - 1
            s &= ", " & sPrefix & k & sSuffix
        Next
        Return s
    End Function

    ''' <summary>An INSERT of one row: the columns and values (parameters) follow the key columns of this kind of network.</summary>
    Private Function KeyInsert(ByVal sTable As String, ByVal sFirstColumn As String, ByVal sFirstValue As String, ByVal sColumns As String, ByVal sValues As String) As String
        Dim sKeyColumns As String = "", sKeyValues As String = ""
        If Not mbGlobal Then sKeyColumns &= ", [Symbol]" : sKeyValues &= ", parSymbol"
        If mbDynamic Then sKeyColumns &= ", [Date]" : sKeyValues &= ", parDate"
        If mbCluster Then sKeyColumns &= ", [Individual]" : sKeyValues &= ", parIndividual"
        Return "INSERT INTO [" & sTable & "] (" & sFirstColumn & sKeyColumns & sColumns & ") VALUES (" & sFirstValue & sKeyValues & sValues & ")"
    End Function

    ''' <summary>A temporary query with the key parameters of this kind of network set, and sParameters declared.</summary>
    Private Function KeyQuery(ByVal db As DAO.Database, ByVal sSQL As String, ByVal sParameters As String, ByVal sSymbol As String, ByVal dDate As Date, ByVal nIndividual As Integer) As DAO.QueryDef
        Dim qd As DAO.QueryDef = db.CreateQueryDef("", "PARAMETERS parSymbol Text ( 255 ), parDate DateTime, parIndividual Long" & If(sParameters.Length > 0, ", " & sParameters, "") & "; " & sSQL)
        qd.Parameters("parSymbol").Value = If(sSymbol, "")
        qd.Parameters("parDate").Value = dDate
        qd.Parameters("parIndividual").Value = nIndividual
        Return qd
    End Function

    Private Function KeyWhere() As String
        Dim s As String = "1 = 1"
        If Not mbGlobal Then s &= " AND [Symbol] = parSymbol"
        If mbDynamic Then s &= " AND [Date] = parDate"
        If mbCluster Then s &= " AND [Individual] = parIndividual"
        Return s
    End Function

    Private Sub DeleteKeyRows(ByVal db As DAO.Database, ByVal sTable As String, ByVal sSymbol As String, ByVal dDate As Date, ByVal nIndividual As Integer)
        KeyQuery(db, "DELETE FROM [" & sTable & "] WHERE " & KeyWhere(), "", sSymbol, dDate, nIndividual).Execute(DAO.RecordsetOptionEnum.dbFailOnError)
    End Sub

    Private Sub SaveWeights(ByVal db As DAO.Database, ByVal sTable As String, ByVal adW(,) As Double, ByVal sSymbol As String, ByVal dDate As Date, ByVal nIndividual As Integer)
        For i As Integer = 0 To adW.GetLength(0) - 1
            Dim asWeights(adW.GetLength(1) - 1) As String
            For j As Integer = 0 To adW.GetLength(1) - 1
                asWeights(j) = adW(i, j).ToString("R", Globalization.CultureInfo.InvariantCulture)
            Next
            Dim qd As DAO.QueryDef = KeyQuery(db, KeyInsert(sTable, "[ID]", "parID", ", [Weights]", ", parWeights"), "parID Long, parWeights LongText", sSymbol, dDate, nIndividual)
            qd.Parameters("parID").Value = i
            qd.Parameters("parWeights").Value = String.Join(" ", asWeights)
            qd.Execute(DAO.RecordsetOptionEnum.dbFailOnError)
        Next
    End Sub

    ''' <summary>
    ''' The symbols (global kind: the per-symbol networks), dates (dynamic) or individuals
    ''' (clustering) that trained networks are stored for; False when there are none.
    ''' </summary>
    Public Function GetTrainedNets(ByVal oConn As OTUtility2008.CADOConnection, ByVal sUniqueID As String, ByVal nType As enuNetworkType, ByRef asSymbols() As String, ByRef adDates() As Date, ByRef anIndividuals() As Integer) As Boolean
        Dim sTable As String = sUniqueID & masNetworkTables(0) & SideSuffix(True)
        Dim dt As DataTable

        If Not oConn.TableExists(sTable) Then sTable = sUniqueID & masNetworkTables(0) & SideSuffix(False)
        If Not HasRows(oConn, sTable) Then Return False
        Select Case nType
            Case enuNetworkType.kDynamicNN
                If Not oConn.FieldExists(sTable, "Date") Then Return False
                dt = oConn.GetDataTable("SELECT DISTINCT [Date] FROM [" & sTable & "] ORDER BY [Date]", sTable)
                adDates = dt.Rows.Cast(Of DataRow).Select(Function(r) CDate(r(0))).ToArray
            Case enuNetworkType.kClusteringNN
                If Not oConn.FieldExists(sTable, "Individual") Then Return False
                dt = oConn.GetDataTable("SELECT DISTINCT [Individual] FROM [" & sTable & "] ORDER BY [Individual]", sTable)
                anIndividuals = dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))).ToArray
            Case Else
                If oConn.FieldExists(sTable, "Symbol") Then
                    dt = oConn.GetDataTable("SELECT DISTINCT [Symbol] FROM [" & sTable & "] ORDER BY [Symbol]", sTable)
                    asSymbols = dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray
                End If
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Whether the long and short networks of a symbol, date and individual are stored, and a
    ''' description of each. A network passed in is described as it is; otherwise it is loaded.
    ''' </summary>
    Public Sub GetNetworkInfo(ByVal sPath As String, ByVal sUniqueID As String, ByVal sSymbol As String, ByVal dDate As Date, ByVal nIndividual As Integer, ByRef bLongExists As Boolean, ByRef bShortExists As Boolean, ByRef sLongInfo As String, ByRef sShortInfo As String, ByVal oLongNN As CNeuralNetwork, ByVal oShortNN As CNeuralNetwork)
        For Each bLong As Boolean In New Boolean() {True, False}
            Dim oNN As CNeuralNetwork = If(bLong, oLongNN, oShortNN)
            Dim bExists As Boolean
            If oNN Is Nothing Then
                oNN = New CNeuralNetwork With {.Path = sPath, .Global = mbGlobal, .Dynamic = mbDynamic, .Cluster = mbCluster, .ExtraLayer = mbExtraLayer, .TransferFunction = mnTransferFunction}
                bExists = oNN.LoadNetwork(bLong, sUniqueID, sSymbol, dDate, nIndividual)
            Else
                bExists = oNN.mafWho IsNot Nothing
            End If
            Dim sInfo As String = If(bExists, oNN.Description, "No trained network.")
            If bLong Then
                bLongExists = bExists : sLongInfo = sInfo
            Else
                bShortExists = bExists : sShortInfo = sInfo
            End If
        Next
    End Sub

    Private ReadOnly Property Description() As String
        Get
            Dim sText As String = "Inputs: " & mnInputs & vbCrLf & "Hidden neurons: " & mnHiddenNeurons
            If mbExtraLayer Then sText &= ", " & mnHiddenNeuronsTwo
            sText &= vbCrLf & "Transfer function: " & If(mnTransferFunction = enuTransferFunction.enuTanh, "Tanh", "Sigmoid")
            sText &= vbCrLf & "Epochs trained: " & mafTrainCertainty.Count
            If mafTrainCertainty.Count > 0 Then sText &= vbCrLf & "Certainty: " & mafTrainCertainty(mafTrainCertainty.Count - 1).ToString("0.0") & "%"
            Return sText
        End Get
    End Property

    ''' <summary>The certainty of every training epoch, on the training and on the test samples.</summary>
    Public Sub GetCertainty(ByVal sPath As String, ByVal sUniqueID As String, ByVal bGlobal As Boolean, ByVal sSymbol As String, ByVal dDate As Date, ByVal nIndividual As Integer, ByRef nTrainEpochs As Integer, ByRef afTrainCertainty() As Single, ByRef nTestEpochs As Integer, ByRef afTestCertainty() As Single)
        Dim oNN As New CNeuralNetwork With {.Path = sPath, .Global = bGlobal, .Dynamic = mbDynamic, .Cluster = mbCluster, .ExtraLayer = mbExtraLayer}

        nTrainEpochs = 0
        nTestEpochs = 0
        If Not oNN.LoadNetwork(mnTrainFor <> enuTrainFor.enuTrainShort, sUniqueID, sSymbol, dDate, nIndividual) Then Exit Sub
        afTrainCertainty = oNN.mafTrainCertainty.ToArray
        afTestCertainty = oNN.mafTestCertainty.ToArray
        nTrainEpochs = afTrainCertainty.Length
        nTestEpochs = afTestCertainty.Length
    End Sub

    ''' <summary>
    ''' Number of samples collected for one side (of one symbol unless sSymbol is empty) dated
    ''' within dStartDate..dEndDate (an unset bound leaves that side open).
    ''' </summary>
    Public Function GetDataSetSize(ByVal sUniqueID As String, ByVal bLong As Boolean, ByVal sSymbol As String, ByVal dStartDate As Date, ByVal dEndDate As Date) As Integer
        Return ReadDataSet(sUniqueID, 0, Nothing, Nothing, bLong, sSymbol, dStartDate, dEndDate, False)
    End Function

    ''' <summary>Reads those samples (inputs and target) into the arrays and returns their number.</summary>
    Public Function GetDataSet(ByVal sUniqueID As String, ByVal nInputs As Integer, ByRef afSamples(,) As Single, ByRef afTarget() As Single, ByVal bLong As Boolean, ByVal sSymbol As String, ByVal dStartDate As Date, ByVal dEndDate As Date) As Integer
        Return ReadDataSet(sUniqueID, nInputs, afSamples, afTarget, bLong, sSymbol, dStartDate, dEndDate, True)
    End Function

    Private Function ReadDataSet(ByVal sUniqueID As String, ByVal nInputs As Integer, ByRef afSamples(,) As Single, ByRef afTarget() As Single, ByVal bLong As Boolean, ByVal sSymbol As String, ByVal dStartDate As Date, ByVal dEndDate As Date, ByVal bRead As Boolean) As Integer
        Dim sTable As String = sUniqueID & DATA_TABLE & SideSuffix(bLong)
        Dim db As DAO.Database
        Dim rs As DAO.Recordset
        Dim colRows As New List(Of Single())

        If Not System.IO.File.Exists(msPath) Then Return 0
        If dStartDate < #1/1/1900# Then dStartDate = #1/1/1900#
        If dEndDate < dStartDate OrElse dEndDate > #12/31/2999# Then dEndDate = #12/31/2999#
        db = OTUtility2008.goDBEngine.OpenDatabase(msPath, False, True)
        Try
            If Not OTUtility2008.DAOTableExists(db, sTable) Then Return 0
            Dim qd As DAO.QueryDef = db.CreateQueryDef("", "PARAMETERS parSymbol Text ( 255 ), parStart DateTime, parEnd DateTime; SELECT * FROM [" & sTable & "] WHERE (parSymbol = '' OR [Symbol] = parSymbol) AND [Date] >= parStart AND [Date] <= parEnd ORDER BY [Rec]")
            qd.Parameters("parSymbol").Value = If(sSymbol, "")
            qd.Parameters("parStart").Value = dStartDate
            qd.Parameters("parEnd").Value = dEndDate
            rs = qd.OpenRecordset(DAO.RecordsetTypeEnum.dbOpenSnapshot)
            Do While Not rs.EOF
                Dim afRow(nInputs) As Single
                If bRead Then
                    afRow(nInputs) = CSng(rs.Fields("Target").Value)
                    For i As Integer = 0 To nInputs - 1
                        afRow(i) = CSng(rs.Fields("Input" & (i + 1)).Value)
                    Next
                End If
                colRows.Add(afRow)
                rs.MoveNext()
            Loop
            rs.Close()
        Finally
            db.Close()
        End Try
        If bRead Then
            If afSamples Is Nothing OrElse afSamples.GetLength(0) < colRows.Count OrElse afSamples.GetLength(1) < nInputs Then ReDim afSamples(Math.Max(colRows.Count, 1) - 1, Math.Max(nInputs, 1) - 1)
            If afTarget Is Nothing OrElse afTarget.Length < colRows.Count Then ReDim afTarget(Math.Max(colRows.Count, 1) - 1)
            For n As Integer = 0 To colRows.Count - 1
                For i As Integer = 0 To nInputs - 1
                    afSamples(n, i) = colRows(n)(i)
                Next
                afTarget(n) = colRows(n)(nInputs)
            Next
        End If
        Return colRows.Count
    End Function

#End Region

End Class
