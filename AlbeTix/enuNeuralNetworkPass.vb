''' <summary>
''' Pass stages numbered 0 to 5 in declaration order, enuAnalyze through enuTrainPerSymbol; each
''' later name either aliases one of these stages or takes its own value from 6 upward.
''' </summary>
<System.Runtime.InteropServices.Guid("742BD0EC-B4DD-4850-BC64-BFEE08FFE61D")>
Public Enum enuNeuralNetworkPass
    enuAnalyze = 0
    enuCollectDataInitialize
    enuCollectData
    enuCollectDataFinalize
    enuTrain
    enuTrainPerSymbol
    ' Further names that callers use (added for the callers; see albetix notes).
    Complete = 6
    ''' <summary>
    ''' NONE, _None, enuNoPass and kNNScore all share 0 with enuAnalyze, so a value of 0 cannot tell
    ''' them apart.
    ''' </summary>
    NONE = enuAnalyze
    PASS_ERROR = 8
    PASS_SEARCH = 9
    Sample = 10
    Test = 11
    Train = enuTrain
    Training = enuTrain
    _None = enuAnalyze
    enuNeuralNetwork_Analysing = 14
    enuNeuralNetwork_Optimize = 15
    enuNeuralNetwork_Training = enuTrain
    enuNeuralNetwork_TrainingAnalysing = 17
    enuNoPass = enuAnalyze
    kNNCollect = enuCollectData
    kNNInitialize = enuCollectDataInitialize
    kNNPrepare = enuCollectDataFinalize
    kNNScore = enuAnalyze
    kNNTrain = enuTrain
    kNNTrainSymbol = enuTrainPerSymbol
End Enum
