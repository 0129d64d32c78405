Option Explicit On 

Imports System.Runtime.InteropServices

''' <summary>
''' enuAITrainNone is zero, so a default or unset value means no training.
''' </summary>
<Guid("2391ADE9-9ACA-4141-9D3B-49CE07F6233E")>
Public Enum enuAITrain
    enuAITrainNone = 0
    enuAITrainResumeTraining = 1
    enuAITrainFull = 2
    ' Further names that callers use (added for the callers; see albetix notes).
    CanTrain = 3
    DontTrain = enuAITrainNone
    kData = 5
    kNo = enuAITrainNone
End Enum

<Guid("5842509F-965C-46E0-A695-C81B1144BCF0")>
Public Enum enuBoxStyle
    enuBoxStyleNone = 0
    enuBoxStyleSimple = 1
    enuBoxStyleX = 2
    enuBoxStyleBoth = 3
End Enum
