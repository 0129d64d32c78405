<System.Runtime.InteropServices.Guid("49BB90A0-2D80-41FD-8056-FCF7A9F9D174")>
Public Enum enuMode
    ''' <summary>
    ''' Every mode has an explicit value from 0 to 11. STARTUP_MODE is 0, the value an unset field
    ''' holds.
    ''' </summary>
    STARTUP_MODE = 0
    REAL_MODE = 1
    LAB_MODE = 2
    GAME_MODE = 3
    AUTO_MODE = 4
    WELCOME_MODE = 5
    MARKET_MODE = 6
    SIGNALS_MODE = 7
    TRADES_MODE = 8
    REMOTE_MODE = 9
    SIMULATION_MODE = 10
    HOT_STRATEGY_FINDER_MODE = 11
End Enum
