<System.Runtime.InteropServices.Guid("742BD0EC-B4DD-4850-BC64-BFEE08FFE61D")>
Public Enum enuNeuralNetworkPass
    ''' <summary>
    ''' Passes take 0 to 5 in listed order, with enuAnalyze at 0.
    ''' </summary>
    enuAnalyze = 0
    enuCollectDataInitialize
    enuCollectData
    enuCollectDataFinalize
    enuTrain
    enuTrainPerSymbol
    ' Further names that callers use (added for the callers; see albetix notes).
    Complete = 6
    NONE = 7
    PASS_ERROR = 8
    PASS_SEARCH = 9
    Sample = 10
    Test = 11
    Train = enuTrain
    Training = enuTrain
    _None = 13
    enuNeuralNetwork_Analysing = 14
    enuNeuralNetwork_Optimize = 15
    enuNeuralNetwork_Training = enuTrain
    enuNeuralNetwork_TrainingAnalysing = 17
    enuNoPass = 18
    kNNCollect = 19
    kNNInitialize = 20
    kNNPrepare = 21
    kNNScore = 22
    kNNTrain = enuTrain
    kNNTrainSymbol = 23
End Enum
