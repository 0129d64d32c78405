''' <summary>
''' Codes 0 to 3, with zero reserved as the invalid value.
''' </summary>
<System.Runtime.InteropServices.Guid("571DE844-9FDB-4AAE-BBE1-B0783C30303B")>
Public Enum enuGlobalCurrencyIndicator
    enuInvalid = &H0
    enuGlobalCurrencyBase = &H1
    enuGlobalCurrencyCounter = &H2
    enuGlobalCurrencyNotPresent = &H3
End Enum
