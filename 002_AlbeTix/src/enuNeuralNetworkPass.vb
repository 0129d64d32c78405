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
End Enum
