''' <summary>
''' Parameter value kinds numbered 0 to 6; 0 is the floating-point kind, which is also what an unset
''' field reads as.
''' </summary>
<System.Runtime.InteropServices.Guid("718E2C5D-9FA5-491E-9090-37FB99C685E2")>
Public Enum enuParamType
    enuParamTypeFloat = 0
    enuParamTypeInteger
    enuParamTypeBoolean
    enuParamTypeString
    enuParamTypeEnum
    enuParamTypePeriod
    enuParamTypePlot
    ' Further names that callers use (added for the callers; see albetix notes).
    OTParamType_Label = 7
    OTParamType_String = enuParamTypeString
    OptionList = enuParamTypeEnum
    PARAMETER_STRING = enuParamTypeString
    Values = enuParamTypeFloat
    dtString = enuParamTypeString
    eBoolean = enuParamTypeBoolean
    eDouble = enuParamTypeFloat
    eInteger = enuParamTypeInteger
End Enum
