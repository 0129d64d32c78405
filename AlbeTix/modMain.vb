''' <summary>
''' The process-wide objects every part reaches through AlbeTix: the mouse-pointer relay and the
''' process-status window, set by the program at start.
''' </summary>
Public Module modMain
    Public goMouse As INSMouse
    Public goProcess As IOTProcessStatus
    ''' <summary>
    ''' True while an automated test drives the program: modOTError.Report then closes its message
    ''' box after one second.
    ''' </summary>
    Public gbAutoTesting As Boolean = False
End Module
