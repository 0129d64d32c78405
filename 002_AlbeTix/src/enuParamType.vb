<System.Runtime.InteropServices.Guid("718E2C5D-9FA5-491E-9090-37FB99C685E2")>
Public Enum enuParamType
    ''' <summary>
    ''' Float is 0, so an unset parameter type reads as float. The rest run 1 to 6.
    ''' </summary>
    enuParamTypeFloat = 0
    enuParamTypeInteger
    enuParamTypeBoolean
    enuParamTypeString
    enuParamTypeEnum
    enuParamTypePeriod
    enuParamTypePlot
End Enum
