Imports System.Runtime.Serialization

''' <summary>
''' A feed-forward network with one output, one hidden layer (two with ExtraLayer) and a
''' bias on every layer, trained by back-propagation. Inputs and the target are rescaled to
''' 0..1 with the per-column range that RescaleDataSet finds (column Inputs is the target).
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

    Public Enum enuTrainFor
        enuTrainLong = 0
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
    ' Column ranges for rescaling; index mnInputs is the target.
    Private mafMin() As Double
    Private mafMax() As Double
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

    ''' <summary>
    ''' Trains on rescaled samples 0 to nLast (afSamples(sample, input), afTarget(sample)) by
    ''' back-propagation, for at most Epochs passes or until the mean absolute error in percent
    ''' is below Precision. Returns that error.
    ''' </summary>
    Public Function Train(ByVal afSamples(,) As Single, ByVal afTarget() As Single, ByVal nLast As Integer) As Single
        Const LEARNING_RATE As Double = 0.5
        Dim nEpoch, nSample, i, j, k As Integer
        Dim adIn(mnInputs - 1) As Double
        Dim adH1(), adH2(), adTop() As Double
        Dim dOut, dErr, dDeltaOut, dSumErr As Double
        Dim adDelta1(), adDelta2() As Double

        If mafWho Is Nothing Then InitWeights()
        For nEpoch = 1 To Math.Max(1, mnEpochs)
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
            If nLast >= 0 AndAlso dSumErr / (nLast + 1) * 100 < mfPrecision Then Exit For
        Next
        If nLast < 0 Then Return 0
        Return CSng(dSumErr / (nLast + 1) * 100)
    End Function

#End Region

#Region "Rescaling"

    Private Function HasRange(ByVal nIndex As Integer) As Boolean
        Return mafMin IsNot Nothing AndAlso nIndex <= mafMin.GetUpperBound(0) AndAlso mafMax(nIndex) > mafMin(nIndex)
    End Function

    ''' <summary>Value of column nIndex (Inputs = the target) mapped from its range to 0..1.</summary>
    Public Function Rescale(ByVal dValue As Double, ByVal nIndex As Integer) As Single
        If Not HasRange(nIndex) Then Return CSng(dValue)
        Return CSng((dValue - mafMin(nIndex)) / (mafMax(nIndex) - mafMin(nIndex)))
    End Function

    ''' <summary>The reverse of Rescale.</summary>
    Public Function InvRescale(ByVal dValue As Double, ByVal nIndex As Integer) As Single
        If Not HasRange(nIndex) Then Return CSng(dValue)
        Return CSng(mafMin(nIndex) + dValue * (mafMax(nIndex) - mafMin(nIndex)))
    End Function

    ''' <summary>
    ''' True when the value lies within the range of column nIndex. With nIgnoreSamples 0 every
    ''' value passes.
    ''' </summary>
    Public Function IsWithinRange(ByVal dValue As Double, ByVal nIndex As Integer, ByVal nIgnoreSamples As Integer) As Boolean
        If nIgnoreSamples <= 0 OrElse Not HasRange(nIndex) Then Return True
        Return dValue >= mafMin(nIndex) AndAlso dValue <= mafMax(nIndex)
    End Function

    ''' <summary>
    ''' Rescales samples 0 to nLast of every input column and the target into the output arrays
    ''' (which may be the input arrays). With bSetRange the column ranges are first taken from
    ''' this set, leaving SamplesOutOfRange percent of the samples out at each end. Binary
    ''' inputs (signal type 2) keep their values.
    ''' </summary>
    Public Sub RescaleDataSet(ByVal nInputs As Integer, ByVal afSamples(,) As Single, ByVal afTarget() As Single, ByRef afSamplesOut(,) As Single, ByRef afTargetOut() As Single, ByVal nLast As Integer, ByVal anSignalTypes() As Integer, ByVal bSetRange As Boolean)
        Dim i, n As Integer
        Dim afColumn(nLast) As Double

        If nLast < 0 Then Exit Sub
        If bSetRange Then
            ReDim mafMin(nInputs)
            ReDim mafMax(nInputs)
            For i = 0 To nInputs
                For n = 0 To nLast
                    afColumn(n) = If(i = nInputs, afTarget(n), afSamples(n, i))
                Next
                Array.Sort(afColumn)
                Dim nSkip As Integer = CInt(Math.Floor((nLast + 1) * Math.Max(0, Math.Min(mnSamplesOutOfRange, 49)) / 100.0))
                mafMin(i) = afColumn(nSkip)
                mafMax(i) = afColumn(nLast - nSkip)
            Next
        End If
        If afSamplesOut Is Nothing OrElse afSamplesOut.GetUpperBound(0) < nLast Then ReDim afSamplesOut(nLast, nInputs - 1)
        If afTargetOut Is Nothing OrElse afTargetOut.GetUpperBound(0) < nLast Then ReDim afTargetOut(nLast)
        For n = 0 To nLast
            For i = 0 To nInputs - 1
                If anSignalTypes IsNot Nothing AndAlso i <= anSignalTypes.GetUpperBound(0) AndAlso anSignalTypes(i) = 2 Then
                    afSamplesOut(n, i) = afSamples(n, i)
                Else
                    afSamplesOut(n, i) = Math.Max(0, Math.Min(1, Rescale(afSamples(n, i), i)))
                End If
            Next
            afTargetOut(n) = Math.Max(0, Math.Min(1, Rescale(afTarget(n), nInputs)))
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

    Public Sub CheckNetworkExistance(ByVal oConn As OTUtility2008.CADOConnection, ByVal sUniqueID As String, ByRef bLongExists As Boolean, ByRef bShortExists As Boolean, ByRef bLongPrevExists As Boolean, ByRef bShortPrevExists As Boolean)
        Throw New NotImplementedException()
    End Sub

    Public Function GetTrainedNets(ByVal oConn As OTUtility2008.CADOConnection, ByVal sUniqueID As String, ByVal nType As enuNetworkType, ByRef asSymbols() As String, ByRef adDates() As Date, ByRef anIndividuals() As Integer) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Sub GetNetworkInfo(ByVal sPath As String, ByVal sUniqueID As String, ByVal sSymbol As String, ByVal dDate As Date, ByVal nIndividual As Integer, ByRef bLongExists As Boolean, ByRef bShortExists As Boolean, ByRef sLongInfo As String, ByRef sShortInfo As String, ByVal oLongNN As CNeuralNetwork, ByVal oShortNN As CNeuralNetwork)
        Throw New NotImplementedException()
    End Sub

    Public Function LoadNetwork(ByVal dtWih As DataTable, ByVal dtWho As DataTable, ByVal dtGrid As DataTable, ByVal dtCertainty As DataTable, ByVal sSymbol As String, ByVal dDate As Date, ByVal nIndividual As Integer) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Function LoadNetwork(ByVal bLong As Boolean, ByVal sUniqueID As String, ByVal sSymbol As String, ByVal dDate As Date, ByVal nIndividual As Integer) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Function LoadDataTables(ByVal oConn As OTUtility2008.CADOConnection, ByVal bLong As Boolean, ByVal sUniqueID As String, ByRef dtWih As DataTable, ByRef dtWho As DataTable, ByRef dtGrid As DataTable, ByRef dtCertainty As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Sub CreateAllTables(ByVal oConn As OTUtility2008.CADOConnection, ByVal bLong As Boolean, ByVal sUniqueID As String)
        Throw New NotImplementedException()
    End Sub

    Public Sub CreateGridTable(ByVal oConn As OTUtility2008.CADOConnection, ByVal bLong As Boolean, ByVal sUniqueID As String)
        Throw New NotImplementedException()
    End Sub

    Public Function GetDataSet(ByVal sUniqueID As String, ByVal nInputs As Integer, ByRef afSamples(,) As Single, ByRef afTarget() As Single, ByVal bLong As Boolean, ByVal sSymbol As String, ByVal dStartDate As Date, ByVal dEndDate As Date) As Integer
        Throw New NotImplementedException()
    End Function

    Public Function GetDataSetSize(ByVal sUniqueID As String, ByVal bLong As Boolean, ByVal sSymbol As String, ByVal dStartDate As Date, ByVal dEndDate As Date) As Integer
        Throw New NotImplementedException()
    End Function

    Public Function IsTrainedSymbol(ByVal oConn As OTUtility2008.CADOConnection, ByVal sUniqueID As String, ByVal sSymbol As String) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Sub GetCertainty(ByVal sPath As String, ByVal sUniqueID As String, ByVal bGlobal As Boolean, ByVal sSymbol As String, ByVal dDate As Date, ByVal nIndividual As Integer, ByRef nTrainEpochs As Integer, ByRef afTrainCertainty() As Single, ByRef nTestEpochs As Integer, ByRef afTestCertainty() As Single)
        Throw New NotImplementedException()
    End Sub

    Public Shared Sub DeleteResults(ByVal sPath As String, ByVal sUniqueID As String, ByVal bDynamic As Boolean)
        Throw New NotImplementedException()
    End Sub

    Public Shared Sub DeleteNetwork(ByVal sPath As String, ByVal sUniqueID As String, ByVal bLong As Boolean, ByVal bKeepData As Boolean)
        Throw New NotImplementedException()
    End Sub

#End Region

End Class
