Option Strict Off
Option Explicit On

''' <summary>
''' The symbol manager the process library hands out (CProcessGlobals.goSymbolMgr). No caller in the program
''' uses a member of it; the symbols themselves are CSymbol objects.
''' </summary>
Public Class CSymbolMgr
End Class
