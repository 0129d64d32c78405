''' <summary>
''' Holds the project's display, short and namespace names plus a key file path as constants, and
''' two read-only properties that return the mouse/progress object and the process-status object
''' kept in AlbeTix.modMain. The properties keep no copy of their own, so each read returns whatever
''' object the program has set there at that moment.
''' </summary>
Friend Module modMain
    Friend Const PROJECT_NAME As String = "Trade Plan Engine Library"
    Friend Const PROJECT_NAME_SHORT As String = "TradePlanEngine"
    Friend Const PROJECT_NAMESPACE As String = "OTTradePlanEngine2008"
    
    Friend Const PROJECT_ASSEMBLY_KEY As String = "X:\VB60\Dlls\TradePlanEngine.snk"

    ''' <summary>The program's mouse pointer and progress display (AlbeTix.modMain's, set by the program).</summary>
    Friend ReadOnly Property goMouse() As AlbeTix.INSMouse
        Get
            Return AlbeTix.modMain.goMouse
        End Get
    End Property

    Friend ReadOnly Property goProcess() As AlbeTix.IOTProcessStatus
        Get
            Return AlbeTix.modMain.goProcess
        End Get
    End Property
End Module
