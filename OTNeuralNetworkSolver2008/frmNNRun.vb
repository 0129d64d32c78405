''' <summary>
''' Progress window of a training run: the score block shows it and calls Run, which trains the
''' long and short networks (and the dynamic or clustering ones in atNN) from the samples the
''' block collected in the strategy database, and stores them there.
''' </summary>
Public Class frmNNRun
    Inherits System.Windows.Forms.Form

    Private WithEvents lblStatus As New System.Windows.Forms.Label

    Public Sub New()
        Me.Text = "Neural Network Training"
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.ClientSize = New System.Drawing.Size(360, 60)
        lblStatus.Dock = System.Windows.Forms.DockStyle.Fill
        lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.Controls.Add(lblStatus)
    End Sub

    ''' <summary>
    ''' Trains each side that TrainFor (kept on the long network) allows: one global network, or
    ''' one for sSymbol, or one per dynamic period of atNN (its samples from StartDataCollection to
    ''' EndDataCollection, stored under that end date), or NumIndividuals clustering networks.
    ''' Without BackTest only the samples up to LastDate are used. bFlag is not used here.
    ''' </summary>
    Public Sub Run(ByVal sUniqueID As String, ByVal sSymbol As String, ByRef atNN() As CDynamicClusterNetwork, ByVal oLongNN As CNeuralNetwork, ByVal oShortNN As CNeuralNetwork, ByVal anLongInputTypes() As Integer, ByVal anShortInputTypes() As Integer, ByVal bFlag As Boolean)
        Dim bTrainSide() As Boolean = {oLongNN.TrainFor <> CNeuralNetwork.enuTrainFor.enuTrainShort, oLongNN.TrainFor <> CNeuralNetwork.enuTrainFor.enuTrainLong}

        For nSide As Integer = 0 To 1
            If Not bTrainSide(nSide) Then Continue For
            Dim bLong As Boolean = (nSide = 0)
            Dim oNN As CNeuralNetwork = If(bLong, oLongNN, oShortNN)
            Dim anTypes() As Integer = If(bLong, anLongInputTypes, anShortInputTypes)
            Dim dEnd As Date = If(oNN.BackTest, Date.MaxValue, oNN.LastDate)

            If oNN.Dynamic AndAlso atNN IsNot Nothing Then
                For Each oPeriod As CDynamicClusterNetwork In atNN
                    Dim oNet As CNeuralNetwork = TrainOne(sUniqueID, sSymbol, oNN, bLong, anTypes, oPeriod.StartDataCollection, oPeriod.EndDataCollection, 0, oPeriod.EndDataCollection, 1)
                    If bLong Then
                        oPeriod.LongNeuralNetwork = oNet
                        oPeriod.TrainedLong = oNet IsNot Nothing
                    Else
                        oPeriod.ShortNeuralNetwork = oNet
                        oPeriod.TrainedShort = oNet IsNot Nothing
                    End If
                Next
            ElseIf oNN.Cluster Then
                For nIndividual As Integer = 1 To Math.Max(1, oNN.NumIndividuals)
                    TrainOne(sUniqueID, sSymbol, oNN, bLong, anTypes, Date.MinValue, dEnd, nIndividual, Date.MinValue, nIndividual)
                Next
            Else
                TrainOne(sUniqueID, sSymbol, oNN, bLong, anTypes, Date.MinValue, dEnd, 0, Date.MinValue, 1)
            End If
        Next
        lblStatus.Text = "Training finished."
    End Sub

    ''' <summary>
    ''' Trains and stores one network on the samples of a period; every fifth sample is kept out
    ''' of training to measure the test certainty. Nothing when there are too few samples.
    ''' </summary>
    Private Function TrainOne(ByVal sUniqueID As String, ByVal sSymbol As String, ByVal oSettings As CNeuralNetwork, ByVal bLong As Boolean, ByVal anTypes() As Integer, ByVal dStart As Date, ByVal dEnd As Date, ByVal nIndividual As Integer, ByVal dNetworkDate As Date, ByVal nSeed As Integer) As CNeuralNetwork
        Dim oNet As CNeuralNetwork = oSettings.TrainingCopy(nSeed)
        Dim nInputs As Integer = oNet.Inputs
        Dim afX(,) As Single = Nothing, afY() As Single = Nothing
        Dim nCount, nFirst, nTrain, nTest As Integer

        nCount = oNet.GetDataSet(sUniqueID, nInputs, afX, afY, bLong, sSymbol, dStart, dEnd)
        If nCount < 2 OrElse nInputs < 1 Then Return Nothing
        ' Only the newest MaxSamples samples are used.
        If oNet.MaxSamples > 0 Then nFirst = Math.Max(0, nCount - oNet.MaxSamples)
        Dim afData(nCount - nFirst - 1, nInputs - 1) As Single, afTarget(nCount - nFirst - 1) As Single
        For n As Integer = nFirst To nCount - 1
            For i As Integer = 0 To nInputs - 1
                afData(n - nFirst, i) = afX(n, i)
            Next
            afTarget(n - nFirst) = afY(n)
        Next
        nCount -= nFirst
        If oNet.Automatic Then oNet.SetAutomaticSettings()
        oNet.RescaleDataSet(nInputs, afData, afTarget, afData, afTarget, nCount - 1, anTypes, True)

        Dim afTrainX(nCount - 1, nInputs - 1) As Single, afTrainY(nCount - 1) As Single
        Dim afTestX(nCount - 1, nInputs - 1) As Single, afTestY(nCount - 1) As Single
        For n As Integer = 0 To nCount - 1
            Dim bTest As Boolean = nCount >= 10 AndAlso n Mod 5 = 4
            For i As Integer = 0 To nInputs - 1
                If bTest Then afTestX(nTest, i) = afData(n, i) Else afTrainX(nTrain, i) = afData(n, i)
            Next
            If bTest Then
                afTestY(nTest) = afTarget(n) : nTest += 1
            Else
                afTrainY(nTrain) = afTarget(n) : nTrain += 1
            End If
        Next

        For nEpoch As Integer = 1 To Math.Max(1, oNet.Epochs)
            Dim dError As Double = oNet.TrainEpoch(afTrainX, afTrainY, nTrain - 1)
            oNet.Certainty(False).Add(CSng(100 - dError))
            oNet.Certainty(True).Add(CSng(100 - If(nTest > 0, oNet.TestError(afTestX, afTestY, nTest - 1), dError)))
            If nEpoch Mod 10 = 0 Then
                lblStatus.Text = If(bLong, "Long", "Short") & " network" & If(String.IsNullOrEmpty(sSymbol), "", " for " & sSymbol) & ": epoch " & nEpoch & ", certainty " & (100 - dError).ToString("0.0") & "%"
                If Me.Visible Then System.Windows.Forms.Application.DoEvents()
            End If
            If dError < oNet.Precision Then Exit For
        Next
        oNet.SaveNetwork(oSettings.Path, bLong, sUniqueID, If(oNet.Global, "", sSymbol), dNetworkDate, nIndividual)
        Return oNet
    End Function

End Class
