<System.Runtime.InteropServices.Guid("3051B191-8EA7-4437-9948-6F908B34E423")>
Public Enum enuScanList
    ''' <summary>
    ''' enuScanListAll is 0 and enuScanListFocusList is 4, in listed order.
    ''' </summary>
    enuScanListAll = 0
    enuScanListCurrent
    enuScanListMySymbols
    enuScanListSpecific
    enuScanListFocusList
    ' Further names that callers use (added for the callers; see albetix notes).
    eActiveList = 8
    eAllAlerts = 16
    eAllPositions = 24
    eFocusList = enuScanListFocusList
    eScanList = 32
    slCustom = 40
End Enum
