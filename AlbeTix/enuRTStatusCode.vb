''' <summary>
''' Real-time connection status codes: -1 is failure, 0 is not initialized and 1 is success, and the
''' later states follow from 2 to 15.
''' </summary>
<System.Runtime.InteropServices.Guid("319AC171-6C55-4FA8-80FB-8737E52E9D47")>
Public Enum enuRTStatusCode
    enuRTFailure = -1
    enuRTNotInitialized = 0
    enuRTSuccess = 1
    enuRTServerClosed
    enuRTLogoff
    enuRTLogonFailed
    enuRTLogonOK
    enuRTMaxConnectionsReached
    enuRTUserNotFound
    enuRTPasswordNotFound
    enuRTSymbolNotFound
    enuRTTimeout
    enuRTConnectFailed
    enuRTInitializePending
    enuRTDisconnected
    enuRTReconnecting
End Enum
